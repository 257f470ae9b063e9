''' <summary>
''' Error classification and logging, trace events, and the caller's cache, against the SQL Server
''' stand-in.
''' </summary>
<Collection("SqlServer")>
Public Class ErrorTraceCacheTests
    Private ReadOnly m_sql As SqlServerFixture

    Public Sub New(ByVal sql As SqlServerFixture)
        m_sql = sql
    End Sub

    <Fact>
    Public Sub ConstraintError_IsClassifiedAndLogged()
        Using engine As DCEngine = m_sql.NewEngine()
            Dim film As String = m_sql.NewFilmTable(engine)
            ' The Show table's FilmId references the film table, so a missing parent row breaks
            ' the insert.
            Assert.True(engine.Exec("CREATE TABLE Show" & film & " (Id INT PRIMARY KEY, FilmId INT NOT NULL REFERENCES " & film & " (Id))"))
            ' FilmId 99 has no parent row, so SQL Server raises error 547, which the engine
            ' classifies as DBConstraint.
            Assert.False(engine.Exec("INSERT INTO Show" & film & " VALUES (1, 99)"))
            Assert.Equal(DBErrorType.DBConstraint, engine.DBErrorType)
            Assert.Equal(New List(Of Integer) From {547}, engine.DBErrorNumbers)
            Dim log As String() = engine.GetLogEntryList()
            Assert.Contains(log, Function(entry) entry.StartsWith("Source=Exec, ErrorNo=547"))
            ' Reading the log empties it, so a second read returns nothing.
            Assert.Empty(engine.GetLogEntryList())

            ' A successful Exec resets both the error type and the error numbers.
            Assert.True(engine.Exec("INSERT INTO Show" & film & " VALUES (1, 1)"))
            Assert.Equal(DBErrorType.NoErrors, engine.DBErrorType)
            Assert.Empty(engine.DBErrorNumbers)
        End Using
    End Sub

    <Fact>
    Public Sub WriteBlockedByAnotherTransaction_IsADeadlock()
        ' Two engines mean two connections: the holder keeps its write locks open inside a
        ' transaction.
        Using holder As DCEngine = m_sql.NewEngine(), victim As DCEngine = m_sql.NewEngine()
            Dim film As String = m_sql.NewFilmTable(holder)
            Assert.True(holder.BeginTransaction())
            Assert.True(holder.Exec("UPDATE " & film & " SET Seen = 1"))
            ' The victim's write is blocked by those locks; the asserts show it fails with
            ' DeadlockError set, type Deadlock, and 1205 among the numbers.
            Assert.False(victim.Exec("UPDATE " & film & " SET Seen = 0"))
            Assert.True(victim.DeadlockError)
            Assert.Equal(DBErrorType.Deadlock, victim.DBErrorType)
            Assert.Contains(1205, victim.DBErrorNumbers)
            ' Committing releases the holder's locks before both engines are disposed.
            Assert.True(holder.CommitTransaction())
        End Using
    End Sub

    <Fact>
    Public Sub ErrorLogFile_MasksCardNumbers()
        ' No table has this name, so each UPDATE fails with error 208, and its SQL goes into the
        ' error log file.
        Dim table As String = "NoTable" & Guid.NewGuid().ToString("N")
        Using engine As DCEngine = m_sql.NewEngine()
            Assert.False(engine.Exec("UPDATE " & table & " SET Card = '4111111111111111'"))
            Assert.Equal(New List(Of Integer) From {208}, engine.DBErrorNumbers)
            ' Two card-like numbers sit in one statement, and each is masked on its own.
            Assert.False(engine.Exec("UPDATE " & table & " SET Card = '5555555555554444 4111111111111111'"))
        End Using
        ' The log is archived once it outgrows its limit, which may fall between the two entries.
        Dim logText As String = String.Concat(IO.Directory.GetFiles(Config.GetCalrevelLogPath(), "visDBEngine*.log").Select(AddressOf IO.File.ReadAllText))
        ' The log keeps the first six and last four digits and replaces the middle six with x;
        ' every visDBEngine*.log file is read, archived ones included.
        Assert.Contains(table & " SET Card = '411111xxxxxx1111'", logText)
        Assert.Contains(table & " SET Card = '555555xxxxxx4444 411111xxxxxx1111'", logText)
        Assert.DoesNotContain("4111111111111111", logText)
    End Sub

    <Fact>
    Public Sub TraceLogEvents_ReportEachCallWhenEnabled()
        Using engine As DCEngine = m_sql.NewEngine()
            Dim film As String = m_sql.NewFilmTable(engine)
            Dim events As New List(Of evtTraceLog)
            ' Each raised event's arguments are collected in order.
            AddHandler engine.TraceLogEvent, Sub(sender, e) events.Add(e)
            engine.GetValue("SELECT COUNT(*) FROM " & film)
            ' Trace events are off until enabled, so this call raised none.
            Assert.Empty(events)

            engine.TraceLogEventsEnabled = True
            engine.Exec("DELETE FROM " & film & " WHERE Id = 2")
            engine.GetValue("SELECT COUNT(*) FROM " & film)
            ' Exec raises one event and each GetValue two, one with the command and one with its
            ' result, yet only three arrive, so one GetValue yielded a single event.
            Assert.Equal({"EXEC", "GETVALUE", "GETVALUE"}, events.Select(Function(e) e.Category))
            Assert.Equal("DELETE FROM " & film & " WHERE Id = 2", events(0).Command)
            ' The third event reports the returned count of 1, the row left after the delete.
            Assert.Equal("Returned : 1", events(2).Command)
        End Using
    End Sub

    ''' <summary>
    ''' A cache as a caller hands one in.
    ''' </summary>
    Friend Class DictionaryCache
        Implements Caching.IDcCache
        ''' <summary>
        ''' The store is public so the test can count what the engine put in it.
        ''' </summary>
        Public ReadOnly Values As New Dictionary(Of String, Object)

        Public Function GetCacheValue(ByVal key As String) As Object Implements Caching.IDcCache.GetCacheValue
            Dim value As Object = Nothing
            Values.TryGetValue(key, value)
            Return value
        End Function

        ''' <summary>
        ''' The cache time is ignored, so entries never expire here.
        ''' </summary>
        Public Sub SetCacheValue(ByVal key As String, ByVal value As Object, ByVal cacheTime As TimeSpan) Implements Caching.IDcCache.SetCacheValue
            Values(key) = value
        End Sub
    End Class

    <Fact>
    Public Sub Cache_AnswersRepeatedCallsWithoutTheDatabase()
        Dim cache As New DictionaryCache
        Dim profile As New Caching.CacheProfile With {.UseCache = True, .TimeToCache = TimeSpan.FromMinutes(1)}
        Dim film As String
        Using engine As DCEngine = m_sql.NewEngine()
            engine.Cache = cache
            film = m_sql.NewFilmTable(engine)
            Assert.Equal("Up", engine.GetValue("SELECT Title FROM " & film & " WHERE Id = 1", profile))
            Dim list As DCList = Nothing
            Assert.True(engine.GetList("SELECT * FROM " & film, list, profile))
            Assert.True(engine.OpenResultSet("SELECT Id FROM " & film, profile))
            ' A profile whose time is too short stores nothing.
            engine.GetValue("SELECT Title FROM " & film & " WHERE Id = 2", New Caching.CacheProfile With {.UseCache = True})
            ' Each of the three calls made with the one-minute profile stored one entry under its
            ' own key.
            Assert.Equal(3, cache.Values.Count)
        End Using

        ' This engine's server does not exist: only the cache can answer it.
        Using engine As New DCEngine With {.ConnectionString = "Server=127.0.0.1,1;Database=none;User Id=sa;Password=x;Connect Timeout=1;", .Cache = cache}
            ' The same SQL and profile reach the same entry, so the title comes back although the
            ' server cannot be reached.
            Assert.Equal("Up", engine.GetValue("SELECT Title FROM " & film & " WHERE Id = 1", profile))
            Dim list As DCList = Nothing
            Assert.True(engine.GetList("SELECT * FROM " & film, list, profile))
            ' The cached list holds the two rows the fresh table had when it was stored.
            Assert.Equal(2, list.RowCount)
            Assert.True(engine.OpenResultSet("SELECT Id FROM " & film, profile))
            Assert.Equal(2, engine.ResultsCount())
            ' Without a profile the cache is not consulted, so the call goes to the missing server
            ' and returns Nothing.
            Assert.Null(engine.GetValue("SELECT Title FROM " & film & " WHERE Id = 1"))
        End Using
    End Sub

End Class
