' Stand-in for the remote data service that the library's provider mode calls (the web service
' and the Storm provider). It is not that service: an HTTP listener on 127.0.0.1 that runs each
' call through a DCEngine in direct mode (CalledFromWebService) against SQL Server, one engine per
' caller session, and answers a Response. Storm callers are checked against the access tokens of
' its settings; sign-in itself is not rebuilt. Settings: DataServiceSettings (App.config, or
' Key=Value arguments).
Imports System.Net
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Listen takes each request on a background thread and hands it to the thread pool, so calls from
''' different callers run in parallel. Answer reads {session, method, info, arguments}, runs the
''' token check, and then finds or creates the session's engine under a lock on the session table. A
''' second lock on the engine keeps two calls of one session from running at once. A "Dispose" call
''' drops the session and answers an empty Response. Execute maps each method name to the engine's
''' calls, and Classify turns the engine's error state into one ErrorInfo per error number. Each
''' reply pairs the Response with the Info, carrying any site details the token check filled in. An
''' exception in Answer is written to the console and sets status 500.
''' </summary>
Public Class DataService
    Implements IDisposable

    Private ReadOnly m_settings As DataServiceSettings
    Private ReadOnly m_sessions As New Dictionary(Of String, DCEngine)
    Private m_listener As HttpListener

    Public Sub New(ByVal settings As DataServiceSettings)
        m_settings = settings
    End Sub

    Public ReadOnly Property Url As String
        Get
            Return "http://127.0.0.1:" & m_settings.Port & "/DataService/"
        End Get
    End Property

    Public Sub Start()
        m_listener = New HttpListener
        m_listener.Prefixes.Add(Url)
        m_listener.Start()
        Dim listenThread As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        listenThread.Start()
    End Sub

    Private Sub Listen()
        Do
            Dim context As HttpListenerContext
            Try
                context = m_listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Threading.ThreadPool.QueueUserWorkItem(Sub() Answer(context))
        Loop
    End Sub

    ''' <summary>
    ''' Stops listening and drops every session's engine.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_listener.Close()
        SyncLock m_sessions
            For Each engine As DCEngine In m_sessions.Values
                engine.Dispose()
            Next
            m_sessions.Clear()
        End SyncLock
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim formatter As New BinaryFormatter
        Try
            Dim request As Object() = DirectCast(formatter.Deserialize(context.Request.InputStream), Object())
            Dim session As String = CStr(request(0))
            Dim method As String = CStr(request(1))
            Dim info As Info = DirectCast(request(2), Info)
            Dim args As Object() = DirectCast(request(3), Object())

            Dim response As Response = CheckAccessToken(info)
            If response Is Nothing Then
                Dim engine As DCEngine
                SyncLock m_sessions
                    If method = "Dispose" Then
                        If m_sessions.TryGetValue(session, engine) Then engine.Dispose()
                        m_sessions.Remove(session)
                        engine = Nothing
                    ElseIf Not m_sessions.TryGetValue(session, engine) Then
                        engine = New DCEngine With {.CalledFromWebService = True, .ConnectionString = m_settings.ConnectionString}
                        m_sessions(session) = engine
                    End If
                End SyncLock
                If engine Is Nothing Then
                    response = New Response
                Else
                    SyncLock engine
                        response = Execute(engine, method, args)
                    End SyncLock
                End If
            End If
            context.Response.ContentType = "application/octet-stream"
            formatter.Serialize(context.Response.OutputStream, New Object() {response, info})
        Catch ex As Exception
            Console.Error.WriteLine("Data service: " & ex.Message)
            context.Response.StatusCode = 500
        Finally
            context.Response.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A Storm caller (one with an access or account token) needs a known access token that has
    ''' not expired; its site details go back in the Info. Nothing when the caller may go on.
    ''' </summary>
    Private Function CheckAccessToken(ByVal info As Info) As Response
        If String.IsNullOrEmpty(info.AccessToken) AndAlso String.IsNullOrEmpty(info.AccountToken) Then Return Nothing
        Dim token As DataServiceSettings.AccessTokenInfo = Nothing
        If info.AccessToken Is Nothing OrElse Not m_settings.AccessTokens.TryGetValue(info.AccessToken, token) OrElse token.Expires <= DateTime.UtcNow Then
            Return New Response With {.ReturnCode = ReturnCodes.Error, .Errors = {New ErrorInfo With {
                .ErrorType = ErrorType.WebServiceVRSAccessTokenExpiredError, .Message = "The access token is unknown or has expired."}}}
        End If
        info.SiteId = token.SiteId
        info.WorkstationId = token.WorkstationId
        info.SiteTimeZone = token.SiteTimeZone
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs one call on the session's engine. A failed call answers its errors, classified from
    ''' the engine's DBErrorType and DBErrorNumbers, and every answer carries the engine's log.
    ''' </summary>
    Private Shared Function Execute(ByVal engine As DCEngine, ByVal method As String, ByVal args As Object()) As Response
        Dim response As New Response
        Dim ok As Boolean
        Dim list As DCList = Nothing
        Select Case method
            Case "OpenConnection", "RetryBrokenConnection"
                ok = engine.IsConnected OrElse engine.OpenConnection()
            Case "Exec"
                ok = engine.Exec(CStr(args(0)))
                response.RowsAffected = engine.ExecRowsAffected
            Case "ExecBuffer"
                engine.ExecBufferSet(New ArrayList(DirectCast(args(0), String())))
                ok = engine.ExecBuffer(If(CBool(args(1)), 1, 0))
                response.RowsAffected = engine.ExecBufferRowsAffected
            Case "ExecSP"
                Dim values As Object() = DirectCast(args(1), Object())
                ok = engine.ExecSPInit(CStr(args(0)), values.Length)
                For Each value As Object In values
                    ok = ok AndAlso engine.ExecSPSetNextParam("", value)
                Next
                ok = ok AndAlso engine.ExecSP()
                If ok Then
                    response.ReturnParams = engine.ExecSPGetReturnParamArray()
                    response.SPReturnCode = engine.ExecSPGetReturn()
                End If
            Case "ExecSPNamed", "GetListProcedure"
                Dim parameters As DCProcedureParam() = DirectCast(args(1), Param()).Select(
                    Function(p) If(p.ValueIsDBNull, New DCProcedureParam(p.Name, Nothing), New DCProcedureParam(p.Name, p.Value))).ToArray()
                If method = "ExecSPNamed" Then
                    Dim returnValue As Integer
                    ok = engine.ExecSP(CStr(args(0)), parameters, returnValue)
                    response.SPReturnCode = returnValue
                Else
                    ok = engine.GetList(CStr(args(0)), parameters, list)
                End If
                response.NamedParams = parameters.Select(Function(p) New Param With {.Name = p.Name, .Value = If(p.ValueIsDBNull, Nothing, p.Value), .ValueIsDBNull = p.ValueIsDBNull}).ToArray()
            Case "GetList"
                ok = engine.GetList(CStr(args(0)), list)
            Case "GetValue"
                response.ScalarValue = engine.GetValue(CStr(args(0)))
                ok = engine.DBErrorType = DBErrorType.NoErrors
            Case "InvokeCommand"
                Select Case CStr(args(0))
                    Case "BEGINTRANSACTION" : ok = engine.BeginTransaction()
                    Case "COMMITTRANSACTION" : ok = engine.CommitTransaction()
                    Case "ROLLBACKTRANSACTION" : ok = engine.RollBackTransaction()
                End Select
        End Select
        If ok AndAlso list IsNot Nothing Then response.ReturnData = list.DataTable.DataSet
        If Not ok Then
            response.ReturnCode = ReturnCodes.Error
            response.Errors = Classify(engine)
        End If
        response.LogEntries = engine.GetLogEntryList()
        Return response
    End Function

    Private Shared Function Classify(ByVal engine As DCEngine) As ErrorInfo()
        Dim type As ErrorType
        Select Case engine.DBErrorType
            Case DBErrorType.Deadlock : type = ErrorType.WebServiceDBDeadlockError
            Case DBErrorType.Timeout : type = ErrorType.WebServiceDBTimeoutError
            Case DBErrorType.DBConstraint : type = ErrorType.WebServiceDBConstraintError
            Case DBErrorType.NetworkError : type = ErrorType.WebServiceNetworkError
            Case Else : type = ErrorType.WebServiceDBError
        End Select
        Dim subType As ErrorSubType
        If engine.NetworkErrorType = NetworkErrorType.Internet Then subType = ErrorSubType.ConnectionToInternetFailed
        If engine.NetworkErrorType = NetworkErrorType.Datacentre Then subType = ErrorSubType.ConnectionToDatacentreFailed
        Dim numbers As New List(Of Integer)(engine.DBErrorNumbers)
        If numbers.Count = 0 Then numbers.Add(0)
        Return numbers.Select(Function(n) New ErrorInfo With {.ErrorType = type, .ErrorSubType = subType, .SQLErrorNumber = n.ToString(), .Message = engine.DBErrorType.ToString()}).ToArray()
    End Function

End Class
