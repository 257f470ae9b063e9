Imports DataServiceStandIn

''' <summary>
''' Starts the data service stand-in in this process on a free port, in front of the SQL Server
''' stand-in of the collection, with one valid and one expired Storm access token.
''' </summary>
Public Class DataServiceFixture
    Implements IDisposable

    Public Const StormToken As String = "storm-valid"
    Public Const ExpiredToken As String = "storm-expired"
    Public Settings As DataServiceSettings
    Public Service As DataService

    Public Sub Start(ByVal sql As SqlServerFixture)
        If Service IsNot Nothing Then Return
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Settings = New DataServiceSettings With {.Port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port, .ConnectionString = sql.ConnectionString}
        listener.Stop()
        Settings.AccessTokens(StormToken) = New DataServiceSettings.AccessTokenInfo With {.SiteId = "SITE01", .WorkstationId = "WS07", .SiteTimeZone = "Pacific/Auckland", .Expires = DateTime.UtcNow.AddDays(1)}
        Settings.AccessTokens(ExpiredToken) = New DataServiceSettings.AccessTokenInfo With {.SiteId = "SITE02", .WorkstationId = "WS01", .SiteTimeZone = "UTC", .Expires = DateTime.UtcNow.AddDays(-1)}
        Service = New DataService(Settings)
        Service.Start()
    End Sub

    ''' <summary>
    ''' Stops the service and starts a new one on the same port.
    ''' </summary>
    Public Sub StopService()
        Service.Dispose()
    End Sub

    Public Sub RestartService()
        Service = New DataService(Settings)
        Service.Start()
    End Sub

    Public Function NewWebServiceEngine() As DCEngine
        Return New DCEngine With {.UseWebService = True, .WebServiceURL = Service.Url}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Service IsNot Nothing Then Service.Dispose()
    End Sub

End Class
