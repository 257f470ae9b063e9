''' <summary>
''' Lists, rows, readers and the result set cursor, against the SQL Server stand-in.
''' </summary>
<Collection("SqlServer")>
Public Class ListAndReaderTests
    Private ReadOnly m_sql As SqlServerFixture

    Public Sub New(ByVal sql As SqlServerFixture)
        m_sql = sql
    End Sub

    <Fact>
    Public Sub GetList_ReadsEveryRowWithNullDefaults()
        Using engine As DCEngine = m_sql.NewEngine()
            Dim film As String = m_sql.NewFilmTable(engine)
            Dim list As DCList = Nothing
            ' GetList fills the ByRef list and returns True on success; ORDER BY fixes the row
            ' order the assertions depend on.
            Assert.True(engine.GetList("SELECT * FROM " & film & " ORDER BY Id", list))
            Assert.Equal(2, list.RowCount)
            ' The list starts before its first row, so MoveNext must run before FieldValue can
            ' read row 1.
            Assert.True(list.MoveNext())
            Assert.Equal(New DateTime(2009, 5, 29), list.FieldValue("Opened"))
            Assert.True(list.MoveNext())
            ' Ordinals follow the table's column order, in which 1 is Title.
            Assert.Equal("Cars", list.FieldValue(1))
            ' Row 2 has NULL Price and Seen. With no replacement given, FieldValueNoNull yields 0
            ' for the money column and False for the bit column.
            Assert.Equal(0D, CDec(list.FieldValueNoNull("Price")))
            Assert.Equal(False, list.FieldValueNoNull("Seen"))
            ' GetXML writes each field as an element named after its column.
            Assert.Contains("<Title>Cars</Title>", list.GetXML())
        End Using
    End Sub

    <Fact>
    Public Sub IDcEngineGetList_TakesSqlAndParameterisedQueries()
        Using engine As DCEngine = m_sql.NewEngine()
            Dim film As String = m_sql.NewFilmTable(engine)
            Dim dc As IDcEngine = engine
            Dim list As IDcList = Nothing
            Assert.True(dc.GetList("SELECT Title FROM " & film & " WHERE Id = 2", list))
            Assert.Equal("Cars", list.FieldValue("Title"))

            Dim query As New DCParameterisedQuery("SELECT Id FROM " & film & " WHERE Title = @Title", New DCProcedureParam() {New DCProcedureParam("Title", "Up")})
            Assert.True(dc.GetList(query, list))
            Assert.Equal(1, list.RowCount)
            Assert.Equal(1, list.FieldValue(0))
            ' An unknown column makes GetList return False instead of throwing.
            Assert.False(dc.GetList("SELECT Nope FROM " & film, list))
        End Using
    End Sub

    <Fact>
    Public Sub GetArrayAndGetRow_ReadTheRows()
        Using engine As DCEngine = m_sql.NewEngine()
            Dim film As String = m_sql.NewFilmTable(engine)
            Dim values As Object = Nothing
            ' GetArray fills a two-dimensional array indexed by column first, then row. Thus
            ' values(1, 0) is the first row's Title and values(0, 1) the second row's Id.
            Assert.True(engine.GetArray("SELECT Id, Title FROM " & film & " ORDER BY Id", values))
            Assert.Equal("Up", values(1, 0))
            Assert.Equal(2, values(0, 1))
            ' The array has two columns by two rows.
            Assert.Equal({2, 2}, {values.GetLength(0), values.GetLength(1)})

            Dim row As DCRow = Nothing
            ' GetRow fills the row that the table and filter select.
            Assert.True(engine.GetRow(film, "Id = 2", row))
            Assert.Equal("Cars", row.FieldValue("Title"))
            ' Row 2's Price is NULL, so the supplied -1 comes back.
            Assert.Equal(-1D, CDec(row.FieldValueNoNull("Price", -1D)))
            ' With no row for Id 9, GetRow returns False.
            Assert.False(engine.GetRow(film, "WHERE Id = 9", row))
        End Using
    End Sub

    <Fact>
    Public Sub OpenReader_GivesTypedValuesWithNullDefaults()
        Using engine As DCEngine = m_sql.NewEngine()
            Dim film As String = m_sql.NewFilmTable(engine)
            ' The reader is disposed by its own Using, inside the engine's.
            Using reader As IDCDataReader = engine.OpenReader("SELECT * FROM " & film & " ORDER BY Id")
                Assert.True(reader.Read())
                Assert.Equal(1, reader.GetInt32("Id"))
                Assert.Equal("Up", reader.GetString(1))
                Assert.Equal(12.5D, reader.GetDecimal("Price"))
                Assert.True(reader.GetBoolean("Seen"))
                Assert.True(reader.Read())
                ' On row 2, Price and Opened (ordinal 3) are NULL, so each typed getter returns
                ' the default passed to it.
                Assert.Equal(-1D, reader.GetDecimal("Price", -1D))
                Assert.Equal(New DateTime(2000, 1, 1), reader.GetDateTime(3, New DateTime(2000, 1, 1)))
                ' Without a default, GetBoolean gives False for a NULL bit.
                Assert.False(reader.GetBoolean("Seen"))
                ' Read returns False after the second and last row.
                Assert.False(reader.Read())
            End Using

            Dim query As New DCParameterisedQuery("SELECT Title FROM " & film & " WHERE Id = @Id", New DCProcedureParam() {New DCProcedureParam("Id", 2)})
            Using reader As IDCDataReader = DirectCast(engine, IDcEngine).OpenReader(query)
                Assert.True(reader.Read())
                Assert.Equal("Cars", reader.GetString("Title"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub OpenResultSet_MovesACursorOverTheRows()
        Using engine As DCEngine = m_sql.NewEngine()
            Dim film As String = m_sql.NewFilmTable(engine)
            ' ResultsCount is -1 while no result set is open, before OpenResultSet and again after
            ' ResultsClear.
            Assert.Equal(-1, engine.ResultsCount())
            Assert.True(engine.OpenResultSet("SELECT Id, Title, Price FROM " & film & " ORDER BY Id"))
            Assert.Equal(2, engine.ResultsCount())
            ' ResultsNumCols returns a Short, hence the 3S.
            Assert.Equal(3S, engine.ResultsNumCols())
            Assert.Equal("Title", engine.ResultsColName(1))
            ' ResultsColDataTypeName gives the column's declared .NET type, Decimal for MONEY.
            Assert.Equal("System.Decimal", engine.ResultsColDataTypeName(2))

            Dim titles As New List(Of Object)
            ' The cursor starts before the first row, and ResultsMoveNextRow returns False once it
            ' has passed the last.
            While engine.ResultsMoveNextRow()
                titles.Add(engine.ResultsValue("Title"))
            End While
            Assert.Equal(New Object() {"Up", "Cars"}, titles.ToArray())
            ' The cursor rests on the last row, Cars, whose Price is NULL. So ResultsColTypeName
            ' reports the value's type DBNull, while the column's data type stays Decimal.
            Assert.Equal("DBNull", engine.ResultsColTypeName(2))
            Assert.Equal(0D, CDec(engine.ResultsValueNoNull("Price")))
            Assert.Equal(5D, CDec(engine.ResultsValueNoNull(2, 5D)))

            ' ResultsMoveFirstRow puts the cursor back before the first row, so the next move
            ' lands on Id 1, not Id 2.
            Assert.True(engine.ResultsMoveFirstRow())
            Assert.True(engine.ResultsMoveNextRow())
            Assert.Equal(1, engine.ResultsValue(0))
            engine.ResultsClear()
            Assert.Equal(-1, engine.ResultsCount())
        End Using
    End Sub

    <Fact>
    Public Sub PersistResultSet_ThenWorkDisconnectedReadsTheFile()
        ' The engine takes a Windows path: under Mono its folder and file names keep the backslash.
        Dim file As String = "PersistedResultSets\" & Guid.NewGuid().ToString("N") & ".xml"
        Try
            Using engine As DCEngine = m_sql.NewEngine()
                Dim film As String = m_sql.NewFilmTable(engine)
                Assert.True(engine.OpenResultSet("SELECT Id, Title FROM " & film & " ORDER BY Id"))
                ' PersistResultSet writes the open result set to the file while the connected
                ' engine still holds it.
                Assert.True(engine.PersistResultSet(file))
            End Using
            ' This engine has no connection string. In disconnected mode OpenResultSet reads the
            ' named file and ignores the SQL text.
            Using engine As New DCEngine With {.WorkDisconnected = True}
                Assert.True(engine.OpenResultSet("SELECT ignored", file))
                Assert.Equal(2, engine.ResultsCount())
                Assert.True(engine.ResultsMoveNextRow())
                Assert.Equal("Up", engine.ResultsValue("Title"))
                ' A file that does not exist makes OpenResultSet return False.
                Assert.False(engine.OpenResultSet("SELECT ignored", file & ".missing"))
            End Using
        Finally
            ' Finally removes the file even when an assertion has failed.
            IO.File.Delete(file)
        End Try
    End Sub

End Class
