' Part of the stand-in for the remote data service (see DataService.vb).
''' <summary>
''' The data service stand-in's settings: its port on 127.0.0.1, the connection string of the
''' SQL Server its engines use, and the Storm access tokens it knows, each with the site id,
''' workstation id and site time zone it stands for and the time (UTC) it expires.
''' </summary>
Public Class DataServiceSettings
    Public Property Port As Integer
    Public Property ConnectionString As String
    Public ReadOnly Property AccessTokens As New Dictionary(Of String, AccessTokenInfo)

    Public Class AccessTokenInfo
        Public SiteId As String
        Public WorkstationId As String
        Public SiteTimeZone As String
        Public Expires As DateTime
    End Class

    ''' <summary>
    ''' A token is the setting "AccessToken.token" with the value "site id|workstation id|site
    ''' time zone|expiry".
    ''' </summary>
    Public Shared Function Load(ByVal args As String()) As DataServiceSettings
        Dim values As Dictionary(Of String, String) = SettingValues.Load(args)
        Dim settings As New DataServiceSettings With {.Port = CInt(values("Port")), .ConnectionString = values("ConnectionString")}
        For Each entry As KeyValuePair(Of String, String) In values
            If entry.Key.StartsWith("AccessToken.", StringComparison.OrdinalIgnoreCase) Then
                Dim parts As String() = entry.Value.Split("|"c)
                settings.AccessTokens(entry.Key.Substring("AccessToken.".Length)) = New AccessTokenInfo With {
                    .SiteId = parts(0), .WorkstationId = parts(1), .SiteTimeZone = parts(2),
                    .Expires = DateTime.Parse(parts(3), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal)}
            End If
        Next
        Return settings
    End Function
End Class
