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
        Settings = New DataServiceSettings With {.Port = SqlServerFixture.FreePort(), .ConnectionString = sql.ConnectionString}
        Settings.AccessTokens(StormToken) = New DataServiceSettings.AccessTokenInfo With {.SiteId = "SITE01", .WorkstationId = "WS07", .SiteTimeZone = "Pacific/Auckland", .Expires = DateTime.UtcNow.AddDays(1)}
        Settings.AccessTokens(ExpiredToken) = New DataServiceSettings.AccessTokenInfo With {.SiteId = "SITE02", .WorkstationId = "WS01", .SiteTimeZone = "UTC", .Expires = DateTime.UtcNow.AddDays(-1)}
        Service = New DataService(Settings)
        Service.Start()
    End Sub

    Public Sub StopService()
        Service.Dispose()
    End Sub

    ''' <summary>
    ''' A new service on the stopped one's port.
    ''' </summary>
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
