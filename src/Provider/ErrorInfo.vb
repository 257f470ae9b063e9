Namespace Provider

    ''' <summary>
    ''' DataServiceProvider reports ConnectionError, and sets IsOffline, when its request to the
    ''' service throws a WebException.
    ''' </summary>
    Public Enum ErrorType As Integer
        ConnectionError = 1
        WebServiceConnectionError = 2
        WebServiceNetworkError = 3
        WebServiceDBError = 4
        WebServiceDBDeadlockError = 5
        WebServiceDBTimeoutError = 6
        WebServiceDBConstraintError = 7
        WebServiceVRSAccessTokenExpiredError = 8
    End Enum

    ''' <summary>
    ''' For a ConnectionError: Datacentre when the machine reports a network available, Internet
    ''' when it reports none.
    ''' </summary>
    Public Enum ErrorSubType As Integer
        ConnectionToInternetFailed = 1
        ConnectionToDatacentreFailed = 2
    End Enum

    ''' <summary>
    ''' One error reported by a data provider call.
    ''' </summary>
    <Serializable()>
    Public Class ErrorInfo
        Public Property ErrorType As ErrorType
        ''' <summary>
        ''' Stays 0, which no member names, unless set.
        ''' </summary>
        Public Property ErrorSubType As ErrorSubType
        Public Property SQLErrorNumber As String = ""
        Public Property Message As String = ""
    End Class

End Namespace
