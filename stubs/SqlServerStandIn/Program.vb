' Stand-in for Microsoft SQL Server (see TdsServer.vb). Starts the server with the settings of
' App.config, each of which a Key=Value argument overrides, and runs until the process is stopped.
Module Program

    Sub Main(ByVal args As String())
        Dim settings As StandInSettings = StandInSettings.Load(args)
        Dim server As New TdsServer(settings)
        server.Start()
        Console.WriteLine("SQL Server stand-in '{0}' listening on 127.0.0.1:{1}, database file {2}", settings.ServerName, server.Port, IO.Path.GetFullPath(settings.DatabaseFile))
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module
