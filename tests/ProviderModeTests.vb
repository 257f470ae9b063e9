''' <summary>
''' The engine's work in provider mode, through the data service stand-in in front of the SQL
''' Server stand-in.
''' </summary>
<Collection("SqlServer")>
Public Class ProviderModeTests
    Implements IClassFixture(Of DataServiceFixture)

    Private ReadOnly m_sql As SqlServerFixture
    ''' <summary>
    ''' The service fixture is shared by this class only, through IClassFixture, while the SQL
    ''' fixture is shared by the whole collection.
    ''' </summary>
    Private ReadOnly m_service As DataServiceFixture

    Public Sub New(ByVal sql As SqlServerFixture, ByVal service As DataServiceFixture)
        m_sql = sql
        m_service = service
        ' xUnit builds this class anew for each test, so Start runs before every test on the one
        ' shared service fixture, handing it the SQL fixture.
        m_service.Start(sql)
    End Sub

    ''' <summary>
    ''' The table is made over a direct connection that is disposed at once; the provider engine
    ''' then reaches the same database through the service.
    ''' </summary>
    Private Function NewFilmTable() As String
        Using direct As DCEngine = m_sql.NewEngine()
            Return m_sql.NewFilmTable(direct)
        End Using
    End Function

    <Fact>
    Public Sub Provider_ConnectsAndReadsAndWrites()
        Dim film As String = NewFilmTable()
        Using engine As DCEngine = m_service.NewWebServiceEngine()
            ' The other tests here call Exec, GetValue or ExecSPInit without calling
            ' OpenConnection first.
            Assert.True(engine.OpenConnection())
            Assert.True(engine.IsConnected)
            ' The N prefix makes the literal Unicode for the NVARCHAR Title column.
            Assert.True(engine.Exec("INSERT INTO " & film & " (Id, Title, Price) VALUES (3, N'Coco', 7.5)"))
            Assert.Equal(1, engine.ExecRowsAffected)
            ' The count is the two fixture rows plus the one just inserted, so 3.
            Assert.Equal(3, engine.GetValue("SELECT COUNT(*) FROM " & film))
            Assert.Equal("none", engine.GetValueNoNull(film, "Title", "Id = 9", "none"))

            Dim list As DCList = Nothing
            Assert.True(engine.GetList("SELECT Id, Title FROM " & film & " ORDER BY Id", list))
            Assert.Equal(3, list.RowCount)
            Dim row As DCRow = Nothing
            Assert.True(engine.GetRow(film, "Id = 3", row))
            Assert.Equal("Coco", row.FieldValue("Title"))

            Using reader As IDCDataReader = engine.OpenReader("SELECT Id, Title, Price FROM " & film & " ORDER BY Id")
                Assert.True(reader.Read())
                Assert.Equal(1, reader.GetInt32("Id"))
                Assert.True(reader.Read())
                ' Ordered by Id the rows are Up, Cars and Coco, so the second Read is on Cars,
                ' whose NULL Price gives the default.
                Assert.Equal(-1D, reader.GetDecimal("Price", -1D))
                Assert.Equal("Cars", reader.GetString(1))
            End Using

            Assert.True(engine.OpenResultSet("SELECT Title FROM " & film & " ORDER BY Id"))
            Assert.Equal(3, engine.ResultsCount())
            Assert.True(engine.ResultsMoveNextRow())
            Assert.Equal("Up", engine.ResultsValue(0))
        End Using
    End Sub

    <Fact>
    Public Sub Provider_ExecBufferAndTransactionsHoldAcrossCalls()
        Dim film As String = NewFilmTable()
        Using engine As DCEngine = m_service.NewWebServiceEngine()
            ' The second insert repeats Id 1, a primary key clash. ExecBuffer returns False and
            ' the count stays 2, so the Coco insert that came first is not kept either.
            engine.ExecBufferAdd("INSERT INTO " & film & " (Id, Title) VALUES (3, N'Coco')")
            engine.ExecBufferAdd("INSERT INTO " & film & " (Id, Title) VALUES (1, N'Duplicate')")
            Assert.False(engine.ExecBuffer())
            Assert.Equal(2, engine.GetValue("SELECT COUNT(*) FROM " & film))
            ' Only the UPDATE's two rows are counted after this run, so the failed statements no
            ' longer sit in the buffer.
            engine.ExecBufferAdd("UPDATE " & film & " SET Seen = 0")
            Assert.True(engine.ExecBuffer())
            Assert.Equal(2, engine.ExecBufferRowsAffected)

            ' The transaction holds across separate calls through the service. The DELETE shows 0
            ' rows inside it, and the rollback brings back both.
            Assert.True(engine.BeginTransaction())
            Assert.True(engine.Exec("DELETE FROM " & film))
            Assert.Equal(0, engine.GetValue("SELECT COUNT(*) FROM " & film))
            Assert.True(engine.RollBackTransaction())
            Assert.Equal(2, engine.GetValue("SELECT COUNT(*) FROM " & film))
            Assert.True(engine.BeginTransaction())
            Assert.True(engine.Exec("DELETE FROM " & film & " WHERE Id = 2"))
            ' The commit keeps the delete of Id 2, leaving one row.
            Assert.True(engine.CommitTransaction())
            Assert.Equal(1, engine.GetValue("SELECT COUNT(*) FROM " & film))
        End Using
    End Sub

    <Fact>
    Public Sub Provider_CallsStoredProcedures()
        Dim film As String = NewFilmTable()
        Using direct As DCEngine = m_sql.NewEngine()
            ' The procedure sets @Title from the given Id, returns all Ids as a row set, and ends
            ' with status 5; it is made over a direct connection.
            Assert.True(direct.Exec("CREATE PROCEDURE Title" & film & " @Id INT, @Title NVARCHAR(50) OUTPUT AS SELECT @Title = Title FROM " & film & " WHERE Id = @Id; SELECT Id FROM " & film & "; RETURN 5"))
        End Using
        Using engine As DCEngine = m_service.NewWebServiceEngine()
            ' ExecSPInit takes the procedure name and its parameter count; the parameters are then
            ' set in declaration order, Id first and Title second.
            Assert.True(engine.ExecSPInit("Title" & film, 2))
            Assert.True(engine.ExecSPSetNextParam("IN", 2))
            ' "OUT" with no value marks an output parameter.
            Assert.True(engine.ExecSPSetNextParam("OUT"))
            Assert.True(engine.ExecSP())
            Assert.Equal(5, engine.ExecSPGetReturn())
            ' ExecSPGetNextOutParam steps through the outputs in order and gives Nothing after the
            ' last.
            Assert.Equal("Cars", engine.ExecSPGetNextOutParam())
            Assert.Null(engine.ExecSPGetNextOutParam())
            Assert.Equal({"Cars"}, engine.ExecSPGetReturnParamArray())

            Dim parameters As DCProcedureParam() = {New DCProcedureParam("Id", 1), New DCProcedureParam("Title", Nothing)}
            Dim returnValue As Integer
            ' In the named form, outputs are written back into the caller's array: for Id 1 the
            ' Title element becomes "Up".
            Assert.True(engine.ExecSP("Title" & film, parameters, returnValue))
            Assert.Equal(5, returnValue)
            Assert.Equal("Up", parameters(1).Value)
            Dim asList As IEnumerable(Of DCProcedureParam) = New List(Of DCProcedureParam) From {New DCProcedureParam("Id", 2), New DCProcedureParam("Title", Nothing)}
            ' The IDcEngine overload takes an IEnumerable, and the List's own elements get the
            ' output values.
            Assert.True(DirectCast(engine, IDcEngine).ExecSp("Title" & film, asList, returnValue))
            Assert.Equal("Cars", asList(1).Value)

            Dim list As DCList = Nothing
            parameters = {New DCProcedureParam("Id", 2), New DCProcedureParam("Title", Nothing)}
            ' GetList on a procedure gives its row set, both Ids, and also fills the output
            ' parameter.
            Assert.True(engine.GetList("Title" & film, parameters, list))
            Assert.Equal(2, list.RowCount)
            Assert.Equal("Cars", parameters(1).Value)
        End Using
    End Sub

    <Fact>
    Public Sub Provider_CachesOnlyTheListsItGot()
        Dim film As String = NewFilmTable()
        ' DictionaryCache exposes its stored Values, so the test can count what GetList put in the
        ' cache.
        Dim cache As New ErrorTraceCacheTests.DictionaryCache
        Dim profile As New Caching.CacheProfile With {.UseCache = True, .TimeToCache = TimeSpan.FromMinutes(1)}
        Using engine As DCEngine = m_service.NewWebServiceEngine()
            engine.Cache = cache
            Dim list As IDcList = Nothing
            Dim byId As New DCParameterisedQuery("SELECT Title FROM " & film & " WHERE Id = @Id", {New DCProcedureParam("Id", 1)})
            ' The first query succeeds and its list is cached under the profile.
            Assert.True(DirectCast(engine, IDcEngine).GetList(byId, list, profile))
            Dim broken As New DCParameterisedQuery("SELECT Nope FROM " & film & " WHERE Id = @Id", {New DCProcedureParam("Id", 1)})
            ' The broken query fails twice; neither failure adds a cache entry, so only the one
            ' successful list is there.
            Assert.False(DirectCast(engine, IDcEngine).GetList(broken, list, profile))
            Assert.False(DirectCast(engine, IDcEngine).GetList(broken, list, profile))
            Assert.Equal(1, cache.Values.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Provider_ConstraintErrorIsClassified()
        Dim film As String = NewFilmTable()
        Using engine As DCEngine = m_service.NewWebServiceEngine()
            ' NULL into the NOT NULL Title column raises error 515, which is classed as a
            ' GeneralError.
            Assert.False(engine.Exec("INSERT INTO " & film & " (Id, Title) VALUES (3, NULL)"))
            Assert.Equal(DBErrorType.GeneralError, engine.DBErrorType)
            Assert.Contains(515, engine.DBErrorNumbers)

            Assert.True(engine.Exec("CREATE TABLE Show" & film & " (Id INT PRIMARY KEY, FilmId INT REFERENCES " & film & " (Id))"))
            ' FilmId 99 has no film row, so the foreign key check raises 547. It is classed as
            ' DBConstraint and logged as a remote entry with source Exec.
            Assert.False(engine.Exec("INSERT INTO Show" & film & " VALUES (1, 99)"))
            Assert.Equal(DBErrorType.DBConstraint, engine.DBErrorType)
            Assert.Contains(engine.GetLogEntryList(), Function(entry) entry.Contains("RemoteLogEntry[ Source=Exec, ErrorNo=547"))
        End Using
    End Sub

    <Fact>
    Public Sub Storm_ConnectsWithAKnownTokenAndGivesTheSiteDetails()
        ' With the token the fixture knows, OpenConnection succeeds and GetProviderInfo returns
        ' the site details the service sent for each key.
        Using engine As New DCEngine With {.AccessToken = DataServiceFixture.StormToken, .AccountToken = "account", .WebServiceURL = m_service.Service.Url}
            Assert.True(engine.OpenConnection())
            Assert.Equal("SITE01", engine.GetProviderInfo("SiteId"))
            Assert.Equal("WS07", engine.GetProviderInfo("workstationid"))
            Assert.Equal("Pacific/Auckland", engine.GetProviderInfo("SiteTimeZone"))
            Assert.Equal(1, engine.GetValue("SELECT 1"))
        End Using
        ' With an expired token, OpenConnection fails with ProviderAccessTokenExpired, and
        ' GetProviderInfo returns Nothing.
        Using engine As New DCEngine With {.AccessToken = DataServiceFixture.ExpiredToken, .WebServiceURL = m_service.Service.Url}
            Assert.False(engine.OpenConnection())
            Assert.Equal(DBErrorType.ProviderAccessTokenExpired, engine.DBErrorType)
            Assert.Null(engine.GetProviderInfo("SiteId"))
        End Using
    End Sub

    <Fact>
    Public Sub Provider_ServiceStopped_IsANetworkFailureUntilRetried()
        Using engine As DCEngine = m_service.NewWebServiceEngine()
            Assert.True(engine.OpenConnection())
            ' Stopping the service after a connection exists makes the next call fail as a network
            ' failure classed Datacentre, and the engine drops to not connected.
            m_service.StopService()
            Try
                Assert.False(engine.Exec("SELECT 1"))
                Assert.True(engine.NetworkFailure)
                Assert.Equal(NetworkErrorType.Datacentre, engine.NetworkErrorType)
                Assert.Equal(DBErrorType.NetworkError, engine.DBErrorType)
                Assert.False(engine.IsConnected)
                ' While the service is down, RetryBrokenConnection returns False.
                Assert.False(engine.RetryBrokenConnection(2))
            Finally
                ' Finally restarts the service even when an assertion fails, so later tests in
                ' this class find it running.
                m_service.RestartService()
            End Try
            ' Once the service is back, a retry reconnects and clears NetworkFailure, and calls
            ' work again.
            Assert.True(engine.RetryBrokenConnection(5))
            Assert.False(engine.NetworkFailure)
            Assert.True(engine.IsConnected)
            Assert.Equal(1, engine.GetValue("SELECT 1"))
        End Using
    End Sub

End Class
