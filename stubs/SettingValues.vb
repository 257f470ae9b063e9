' Part of the stand-ins for SQL Server and the remote data service: their settings.
''' <summary>
''' A stand-in's settings: App.config's appSettings, then Key=Value arguments over them. Both
''' stand-ins compile this file.
''' </summary>
Friend Module SettingValues

    Friend Function Load(ByVal args As String()) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each key As String In Configuration.ConfigurationManager.AppSettings.AllKeys
            values(key) = Configuration.ConfigurationManager.AppSettings(key)
        Next
        For Each arg As String In args
            Dim pos As Integer = arg.IndexOf("="c)
            If pos > 0 Then values(arg.Substring(0, pos)) = arg.Substring(pos + 1)
        Next
        Return values
    End Function

End Module
