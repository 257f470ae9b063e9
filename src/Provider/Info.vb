Namespace Provider

    ''' <summary>
    ''' What a data provider needs to reach the data service for one engine: the service's
    ''' address and timeout, the application id and the caller's tokens. OpenConnection fills
    ''' the site details that the service hands back.
    ''' </summary>
    <Serializable()>
    Public Class Info
        Public Property DBAppId As String = ""
        Public Property UseWebService As Boolean
        Public Property EndpointAddress As String = ""
        Public Property EndpointRelayId As String = ""
        ''' <summary>
        ''' In seconds.
        ''' </summary>
        Public Property ServiceTimeout As Integer
        Public Property AccountToken As String = ""
        Public Property WorkstationToken As String = ""
        Public Property AccessToken As String = ""
        Public Property AccessTokenKey As String = ""
        Public Property SiteId As String
        Public Property WorkstationId As String
        Public Property SiteTimeZone As String

        Friend Function Clone() As Info
            Return CType(MemberwiseClone(), Info)
        End Function
    End Class

End Namespace
