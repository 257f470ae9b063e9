''' <summary>
''' Stored procedures called positionally, by name, through IDcEngine and as a list, against the SQL
''' Server stand-in.
''' </summary>
<Collection("SqlServer")>
Public Class StoredProcedureTests
    Private ReadOnly m_sql As SqlServerFixture

    Public Sub New(ByVal sql As SqlServerFixture)
        m_sql = sql
    End Sub

    ''' <summary>
    ''' A film table and a procedure over it that returns the other films, gives the title and
    ''' the price plus a markup back, and ends with status 7.
    ''' </summary>
    Private Function NewPriceProcedure(ByVal engine As DCEngine) As String
        ' The procedure takes a @Markup that defaults to 1 and two outputs. It returns the rows
        ' whose Id differs from the one given and ends with status 7.
        Dim film As String = m_sql.NewFilmTable(engine)
        Assert.True(engine.Exec("CREATE PROCEDURE dbo.Price" & film & " @Id INT, @Markup DECIMAL(10,2) = 1, @Title NVARCHAR(50) OUTPUT, @Price MONEY OUTPUT AS" & vbLf &
            "SELECT @Title = Title FROM " & film & " WHERE Id = @Id;" & vbLf &
            "SET @Price = (SELECT Price FROM " & film & " WHERE Id = @Id) + @Markup;" & vbLf &
            "SELECT Id, Title FROM " & film & " WHERE Id <> @Id;" & vbLf &
            "RETURN 7"))
        ' Callers get the name without the dbo. prefix and call it that way.
        Return "Price" & film
    End Function

    <Fact>
    Public Sub ExecSP_Positional_GivesTheReturnAndOutputValues()
        Using engine As DCEngine = m_sql.NewEngine()
            Dim procedure As String = NewPriceProcedure(engine)
            ' The four parameters are set in declaration order: Id, Markup, Title, Price.
            Assert.True(engine.ExecSPInit(procedure, 4))
            Assert.True(engine.ExecSPSetNextParam("IN", 1))
            ' Markup 0.5 replaces the default, so Price comes back 12.5 + 0.5 = 13.
            Assert.True(engine.ExecSPSetNextParam("IN", 0.5D))
            Assert.True(engine.ExecSPSetNextParam("OUT"))
            Assert.True(engine.ExecSPSetNextParam("OUT"))
            Assert.True(engine.ExecSP())
            Assert.Equal(7, engine.ExecSPGetReturn())
            Assert.Equal("Up", engine.ExecSPGetNextOutParam())
            Assert.Equal(13D, CDec(engine.ExecSPGetNextOutParam()))
            ' Both outputs have been read, so Nothing comes next.
            Assert.Null(engine.ExecSPGetNextOutParam())
            ' The array holds every output at once, whatever the stepping cursor has reached.
            Dim outputs As Object() = engine.ExecSPGetReturnParamArray()
            Assert.Equal(2, outputs.Length)
            Assert.Equal("Up", outputs(0))
        End Using
    End Sub

    <Fact>
    Public Sub ExecSP_Named_UpdatesTheCallersParameters()
        Using engine As DCEngine = m_sql.NewEngine()
            Dim procedure As String = NewPriceProcedure(engine)
            ' "@Title" with its prefix is matched as well as "Title"; Markup is left out.
            Dim parameters As DCProcedureParam() = {New DCProcedureParam("Id", 1), New DCProcedureParam("@Title", Nothing), New DCProcedureParam("Price", Nothing)}
            Dim returnValue As Integer
            Assert.True(engine.ExecSP(procedure, parameters, returnValue))
            ' The named call returns the procedure's status through the ByRef returnValue.
            Assert.Equal(7, returnValue)
            Assert.Equal("Up", parameters(1).Value)
            ' The caller's parameters go in as given, those it leaves out as NULL, not the default.
            Assert.Equal(DBNull.Value, parameters(2).Value)

            ' Markup is given this time, and Price is not passed at all; for Id 2, Title becomes
            ' "Cars".
            Dim asEnumerable As IEnumerable(Of DCProcedureParam) = {New DCProcedureParam("Id", 2), New DCProcedureParam("Markup", 2D), New DCProcedureParam("Title", Nothing)}
            returnValue = 0
            ' The array is passed as an IEnumerable, and its elements receive the outputs.
            Assert.True(DirectCast(engine, IDcEngine).ExecSp(procedure, asEnumerable, returnValue))
            Assert.Equal(7, returnValue)
            Assert.Equal("Cars", asEnumerable(2).Value)
            Dim asList As IEnumerable(Of DCProcedureParam) = New List(Of DCProcedureParam) From {New DCProcedureParam("Id", 1), New DCProcedureParam("Title", Nothing)}
            Assert.True(DirectCast(engine, IDcEngine).ExecSp(procedure, asList, returnValue))
            Assert.Equal("Up", asList(1).Value)

            ' An unknown procedure makes ExecSP return False, and the log entry names it.
            Assert.False(engine.ExecSP("NoSuch" & procedure, parameters, returnValue))
            Assert.Contains(engine.GetLogEntryList(), Function(entry) entry.Contains("NoSuch" & procedure))
        End Using
    End Sub

    <Fact>
    Public Sub GetList_OfAProcedure_GivesItsRowsAndOutputs()
        Using engine As DCEngine = m_sql.NewEngine()
            Dim procedure As String = NewPriceProcedure(engine)
            ' Id 2 is left out of the row set, so the list holds only row 1, "Up".
            Dim parameters As DCProcedureParam() = {New DCProcedureParam("Id", 2), New DCProcedureParam("Markup", 0D), New DCProcedureParam("Title", Nothing)}
            Dim list As DCList = Nothing
            ' The list has the row set, and the output Title is written back into parameters(2).
            Assert.True(engine.GetList(procedure, parameters, list))
            Assert.Equal(1, list.RowCount)
            Assert.Equal("Up", list.FieldValue("Title"))
            Assert.Equal("Cars", parameters(2).Value)

            ' A procedure that gives its outputs and no rows.
            Assert.True(engine.Exec("CREATE PROCEDURE Title" & procedure & " @Id INT, @Title NVARCHAR(50) OUTPUT AS SELECT @Title = Title FROM " & procedure.Substring(5) & " WHERE Id = @Id"))
            parameters = {New DCProcedureParam("Id", 1), New DCProcedureParam("Title", Nothing)}
            ' Substring(5) drops "Price" to leave the film table's name. GetList still succeeds on
            ' a procedure that returns no rows, and it fills the output.
            Assert.True(engine.GetList("Title" & procedure, parameters, list))
            Assert.Equal("Up", parameters(1).Value)
        End Using
    End Sub

    <Fact>
    Public Sub ErrorInsideAProcedure_IsLoggedAndItsTransactionRolledBack()
        Using engine As DCEngine = m_sql.NewEngine()
            Dim film As String = m_sql.NewFilmTable(engine)
            ' The procedure opens a transaction, deletes Id 2, then inserts Id 1, which exists,
            ' raising 2627 and leaving the transaction open.
            Assert.True(engine.Exec("CREATE PROCEDURE Add" & film & " @Id INT AS BEGIN TRANSACTION; DELETE FROM " & film & " WHERE Id = 2; INSERT INTO " & film & " (Id, Title) VALUES (@Id, N'Duplicate')"))
            Dim returnValue As Integer
            Assert.False(engine.ExecSP("Add" & film, {New DCProcedureParam("Id", 1)}, returnValue))
            ' Only the primary key error number 2627 is recorded.
            Assert.Equal(New List(Of Integer) From {2627}, engine.DBErrorNumbers)
            Dim log As String() = engine.GetLogEntryList()
            Assert.Contains(log, Function(entry) entry.Contains("ErrorNo=2627"))
            Assert.Contains(log, Function(entry) entry.Contains("open transaction state which was rolled back"))
            ' The rollback restores the deleted Id 2, so both rows remain.
            Assert.Equal(2, engine.GetValue("SELECT COUNT(*) FROM " & film))
        End Using
    End Sub

End Class
