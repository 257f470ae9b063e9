''' <summary>
''' Statements, single values and built SQL, against the SQL Server stand-in.
''' </summary>
<Collection("SqlServer")>
Public Class ExecAndValueTests
    ''' <summary>
    ''' xUnit injects the one fixture instance shared by the "SqlServer" collection, so its server
    ''' and database outlive each test while each test still gets its own table.
    ''' </summary>
    Private ReadOnly m_sql As SqlServerFixture

    Public Sub New(ByVal sql As SqlServerFixture)
        m_sql = sql
    End Sub

    <Fact>
    Public Sub Exec_RunsAStatementAndKeepsItsRowCount()
        ' Each test disposes its own engine through Using, and NewFilmTable gives it a fresh table
        ' holding two rows: Id 1 "Up" with every column set, and Id 2 "Cars" with Price, Opened
        ' and Seen NULL.
        Using engine As DCEngine = m_sql.NewEngine()
            Dim film As String = m_sql.NewFilmTable(engine)
            ' With no WHERE the UPDATE touches both fixture rows, so ExecRowsAffected reads 2
            ' after Exec returns.
            Assert.True(engine.Exec("UPDATE " & film & " SET Seen = 0"))
            Assert.Equal(2, engine.ExecRowsAffected)
        End Using
    End Sub

    <Fact>
    Public Sub Exec_FailOnZeroRowAffected_FailsWhenNothingChanged()
        Using engine As DCEngine = m_sql.NewEngine()
            Dim film As String = m_sql.NewFilmTable(engine)
            ' With a required count of 0 the delete of the absent Id 9 still counts as success;
            ' with 1 the same zero-row result makes Exec return False and log a "LOGICAL ERROR",
            ' although the SQL itself ran without error.
            Assert.True(engine.Exec("DELETE FROM " & film & " WHERE Id = 9", 0))
            Assert.False(engine.Exec("DELETE FROM " & film & " WHERE Id = 9", 1))
            Assert.Equal(0, engine.ExecRowsAffected)
            Assert.Contains(engine.GetLogEntryList(), Function(entry) entry.Contains("LOGICAL ERROR"))
            ' Id 2 exists, so exactly one row goes and the required count of 1 is met.
            Assert.True(engine.Exec("DELETE FROM " & film & " WHERE Id = 2", 1))
        End Using
    End Sub

    <Fact>
    Public Sub ExecParameterised_BindsValuesAndNulls()
        Using engine As DCEngine = m_sql.NewEngine()
            Dim film As String = m_sql.NewFilmTable(engine)
            ' Parameter names go in without the @ that the SQL text uses; Title carries an
            ' apostrophe and Seen is Nothing, to check quoting and NULL binding.
            Dim query As New DCParameterisedQuery("INSERT INTO " & film & " (Id, Title, Price, Opened, Seen) VALUES (@Id, @Title, @Price, @Opened, @Seen)",
                New DCProcedureParam() {New DCProcedureParam("Id", 3), New DCProcedureParam("Title", "O'Brien"), New DCProcedureParam("Price", 9.75D),
                                        New DCProcedureParam("Opened", New DateTime(1850, 7, 4, 20, 15, 0)), New DCProcedureParam("Seen", Nothing)})
            ' The cast picks the IDcEngine overload of Exec that takes a DCParameterisedQuery.
            Assert.True(DirectCast(engine, IDcEngine).Exec(query))

            ' GetValue with a table, a field and a filter accepts the filter with or without a
            ' leading WHERE, as the Opened lookup below shows.
            Assert.Equal("O'Brien", engine.GetValue(film, "Title", "Id = 3"))
            ' Price is a MONEY column, so the value is converted with CDec before it is compared
            ' with a Decimal.
            Assert.Equal(9.75D, CDec(engine.GetValue("SELECT Price FROM " & film & " WHERE Id = 3")))
            ' SQL Server's datetime starts in 1753: earlier years go to 1900.
            Assert.Equal(New DateTime(1900, 7, 4, 20, 15, 0), engine.GetValue(film, "Opened", "WHERE Id = 3"))
            ' A parameter bound as Nothing is stored as NULL and read back as DBNull.Value, not as
            ' Nothing.
            Assert.Equal(DBNull.Value, engine.GetValue(film, "Seen", "Id = 3"))
        End Using
    End Sub

    <Fact>
    Public Sub GetValueNoNull_GivesTheReplacementForNullAndNoRow()
        Using engine As DCEngine = m_sql.NewEngine()
            Dim film As String = m_sql.NewFilmTable(engine)
            ' Row 1 has Price 12.5, so the replacement 0 is not used.
            Assert.Equal(12.5D, CDec(engine.GetValueNoNull("SELECT Price FROM " & film & " WHERE Id = 1", 0D)))
            ' Row 2's Price is NULL, so the replacement -1 is returned in its place.
            Assert.Equal(-1D, engine.GetValueNoNull("SELECT Price FROM " & film & " WHERE Id = 2", -1D))
            ' No row has Id 99, so a missing row also yields the replacement.
            Assert.Equal("none", engine.GetValueNoNull(film, "Title", "Id = 99", "none"))

            Dim byId As New DCParameterisedQuery("SELECT Title FROM " & film & " WHERE Id = @Id", New DCProcedureParam() {New DCProcedureParam("Id", 2)})
            Assert.Equal("Cars", DirectCast(engine, IDcEngine).GetValueNoNull(byId, "none"))
            Dim missing As New DCParameterisedQuery("SELECT Title FROM " & film & " WHERE Id = @Id", New DCProcedureParam() {New DCProcedureParam("Id", 99)})
            Assert.Equal("none", DirectCast(engine, IDcEngine).GetValueNoNull(missing, "none"))
            ' A 5000-character parameter must come back whole, with all 5000 characters.
            Dim longText As New DCParameterisedQuery("SELECT @Text", New DCProcedureParam() {New DCProcedureParam("Text", New String("x"c, 5000))})
            Assert.Equal(5000, CStr(DirectCast(engine, IDcEngine).GetValueNoNull(longText, "")).Length)
        End Using
    End Sub

    <Fact>
    Public Sub Builders_StatementsRunThroughExec()
        Using engine As DCEngine = m_sql.NewEngine()
            Dim film As String = m_sql.NewFilmTable(engine)
            ' The builder collects field and value pairs and writes the INSERT through ToString,
            ' formatting each value as a literal.
            Dim insert As New SQLInsertBuilder(film)
            insert.SetFieldValue("Id", 5)
            insert.SetFieldValue("Title", "Coco")
            insert.SetFieldValue("Opened", New DateTime(2017, 11, 22, 18, 30, 0))
            insert.SetFieldValue("Seen", True)
            insert.SetFieldValue("Price", 7.5D)
            Assert.True(engine.Exec(insert.ToString()))

            Dim update As New SQLUpdateBuilder(film)
            update.SetFieldValue("Title", "Coco!")
            ' Only the new 2017 row is later than 2010: row 1 opened in 2009 and row 2's Opened is
            ' NULL. That makes exactly one row match the required count of 1.
            update.AddWhereFilter("Opened", SQLBaseBuilder.ComparisonOperator.GreaterThan, New DateTime(2010, 1, 1))
            Assert.True(engine.Exec(update.ToString(), 1))
            Assert.Equal(1, engine.ExecRowsAffected)
            Assert.Equal("Coco!", engine.GetValue(film, "Title", "Id = 5"))
            ' The builder writes True as the literal -1, which the BIT column stores and reads
            ' back as True.
            Assert.Equal(True, engine.GetValue(film, "Seen", "Id = 5"))

            Dim delete As New SQLDeleteBuilder(film)
            ' Of "Up", "Cars" and "Coco!", only "Coco!" matches 'Co%', so one row goes and the
            ' fixture's two remain.
            delete.AddWhereFilter("Title", SQLBaseBuilder.ComparisonOperator.LikeString, "Co%")
            Assert.True(engine.Exec(delete.ToString(), 1))
            Assert.Equal(2, engine.GetValue("SELECT COUNT(*) FROM " & film))
        End Using
    End Sub

End Class
