' Stand-in for the remote data service (see DataService.vb). Starts it with the settings of
' App.config, each of which a Key=Value argument overrides, and runs until the process is stopped.
Module Program

    Sub Main(ByVal args As String())
        Dim settings As DataServiceSettings = DataServiceSettings.Load(args)
        Dim service As New DataService(settings)
        service.Start()
        Console.WriteLine("Data service stand-in listening on {0} for {1}", service.Url, settings.ConnectionString)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
