Imports SqlServerStandIn

''' <summary>
''' Starts the SQL Server stand-in in this process on a free port, with a fresh database file, for
''' the tests of the "SqlServer" collection.
''' </summary>
Public Class SqlServerFixture
    Implements IDisposable

    Public Const Password As String = "StandIn#1"
    Public ReadOnly Settings As StandInSettings
    Public ReadOnly Server As TdsServer

    Public Sub New()
        Settings = New StandInSettings With {
            .Port = 0,
            .DatabaseFile = IO.Path.Combine(IO.Path.GetTempPath(), "calrevel-" & Guid.NewGuid().ToString("N") & ".db"),
            .Login = "sa",
            .Password = Password,
            .ServerName = "STANDIN\SQL"}
        Server = New TdsServer(Settings)
        Server.Start()
    End Sub

    Public ReadOnly Property ServerAddress As String
        Get
            Return "127.0.0.1," & Server.Port
        End Get
    End Property

    Public ReadOnly Property ConnectionString As String
        Get
            Return "Server=" & ServerAddress & ";Database=cinema;User Id=sa;Password=" & Password & ";"
        End Get
    End Property

    ''' <summary>
    ''' A port on 127.0.0.1 that nothing listens on.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Public Function NewEngine() As DCEngine
        Return New DCEngine With {.ConnectionString = ConnectionString}
    End Function

    ''' <summary>
    ''' A table of its own for each test, so that tests do not see each other's rows.
    ''' </summary>
    Public Function NewFilmTable(ByVal engine As DCEngine) As String
        Dim name As String = "Film" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Assert.True(engine.Exec("CREATE TABLE " & name & " (Id INT PRIMARY KEY, Title NVARCHAR(50) NOT NULL, Price MONEY, Opened DATETIME, Seen BIT)"))
        Assert.True(engine.Exec("INSERT INTO " & name & " VALUES (1, N'Up', 12.5, '05/29/2009 00:00:00', 1); INSERT INTO " & name & " VALUES (2, N'Cars', NULL, NULL, NULL)"))
        Return name
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
        For Each suffix As String In {"", "-wal", "-shm"}
            IO.File.Delete(Settings.DatabaseFile & suffix)
        Next
    End Sub

End Class

<CollectionDefinition("SqlServer")>
Public Class SqlServerCollection
    Implements ICollectionFixture(Of SqlServerFixture)
End Class
