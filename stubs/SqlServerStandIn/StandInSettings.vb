' Part of the stand-in for Microsoft SQL Server (see TdsServer.vb).
''' <summary>
''' The stand-in's settings: the port on 127.0.0.1 (0 takes a free one), the SQLite database
''' file, the one login it accepts, the name @@SERVERNAME gives and how long a write waits for
''' another connection's lock before it fails as a deadlock victim.
''' </summary>
Public Class StandInSettings
    Public Property Port As Integer
    Public Property DatabaseFile As String
    Public Property Login As String
    Public Property Password As String
    Public Property ServerName As String
    Public Property LockWaitSeconds As Integer = 2

    ''' <summary>
    ''' App.config's appSettings, then Key=Value arguments over them.
    ''' </summary>
    Public Shared Function Load(ByVal args As String()) As StandInSettings
        Dim values As Dictionary(Of String, String) = SettingValues.Load(args)
        Return New StandInSettings With {
            .Port = CInt(values("Port")),
            .DatabaseFile = values("DatabaseFile"),
            .Login = values("Login"),
            .Password = values("Password"),
            .ServerName = values("ServerName"),
            .LockWaitSeconds = CInt(values("LockWaitSeconds"))}
    End Function
End Class
