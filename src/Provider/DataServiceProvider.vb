Namespace Provider

    ''' <summary>
    ''' The data provider of both the web service and the Storm provider: it posts each call to
    ''' the data service at Info.EndpointAddress, within Info.ServiceTimeout seconds, and returns
    ''' the service's Response. A call carries the whole Info (application id, relay id and
    ''' tokens) and this provider's session, in which the service keeps one engine, so that a
    ''' transaction holds across calls. Request and answer are object arrays in the binary
    ''' formatter: {session, method, info, arguments} and {response, info as the service filled
    ''' it}.
    ''' </summary>
    Friend Class DataServiceProvider
        Implements IDataProvider

        Private ReadOnly m_sessionId As String = Guid.NewGuid().ToString("N")
        Private m_isOffline As Boolean
        Private m_lastInfo As Info

        ''' <summary>
        ''' True from a call that could not reach the service until one gets through.
        ''' </summary>
        Public ReadOnly Property IsOffline As Boolean Implements IDataProvider.IsOffline
            Get
                Return m_isOffline
            End Get
        End Property

        Private Function Send(ByVal info As Info, ByVal timeoutSecs As Integer, ByVal method As String, ByVal ParamArray args As Object()) As Response
            Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            m_lastInfo = info
            Try
                Dim request As Net.HttpWebRequest = DirectCast(Net.WebRequest.Create(info.EndpointAddress), Net.HttpWebRequest)
                request.Method = "POST"
                request.ContentType = "application/octet-stream"
                If timeoutSecs > 0 Then
                    request.Timeout = timeoutSecs * 1000
                    request.ReadWriteTimeout = request.Timeout
                End If
                Using body As IO.Stream = request.GetRequestStream()
                    formatter.Serialize(body, New Object() {m_sessionId, method, info, args})
                End Using
                Dim reply As Object()
                Using answer As Net.WebResponse = request.GetResponse(), stream As IO.Stream = answer.GetResponseStream()
                    reply = DirectCast(formatter.Deserialize(stream), Object())
                End Using
                m_isOffline = False
                Dim served As Info = DirectCast(reply(1), Info)
                info.SiteId = served.SiteId
                info.WorkstationId = served.WorkstationId
                info.SiteTimeZone = served.SiteTimeZone
                Return DirectCast(reply(0), Response)
            Catch ex As Net.WebException
                m_isOffline = True
                Dim lost As New ErrorInfo With {.ErrorType = ErrorType.ConnectionError, .Message = ex.Message}
                lost.ErrorSubType = If(Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable(), ErrorSubType.ConnectionToDatacentreFailed, ErrorSubType.ConnectionToInternetFailed)
                Return New Response With {.ReturnCode = ReturnCodes.Error, .Errors = {lost}}
            End Try
        End Function

        Public Function OpenConnection(ByVal info As Info) As Response Implements IDataProvider.OpenConnection
            Return Send(info, info.ServiceTimeout, "OpenConnection")
        End Function

        Public Function Exec(ByVal info As Info, ByVal sqlStatement As String) As Response Implements IDataProvider.Exec
            Return Send(info, info.ServiceTimeout, "Exec", sqlStatement)
        End Function

        Public Function ExecBuffer(ByVal info As Info, ByVal sqlStatements As String(), ByVal failOnZeroRowAffected As Boolean) As Response Implements IDataProvider.ExecBuffer
            Return Send(info, info.ServiceTimeout, "ExecBuffer", sqlStatements, failOnZeroRowAffected)
        End Function

        Public Function ExecSP(ByVal info As Info, ByVal storedProcedureName As String, ByVal parameterValues As Object()) As Response Implements IDataProvider.ExecSP
            Return Send(info, info.ServiceTimeout, "ExecSP", storedProcedureName, parameterValues)
        End Function

        Public Function ExecSPNamed(ByVal info As Info, ByVal storedProcedureName As String, ByVal parameters As Param()) As Response Implements IDataProvider.ExecSPNamed
            Return Send(info, info.ServiceTimeout, "ExecSPNamed", storedProcedureName, parameters)
        End Function

        Public Function GetList(ByVal info As Info, ByVal sqlStatement As String) As Response Implements IDataProvider.GetList
            Return Send(info, info.ServiceTimeout, "GetList", sqlStatement)
        End Function

        Public Function GetListProcedure(ByVal info As Info, ByVal storedProcedureName As String, ByVal parameters As Param()) As Response Implements IDataProvider.GetListProcedure
            Return Send(info, info.ServiceTimeout, "GetListProcedure", storedProcedureName, parameters)
        End Function

        Public Function GetValue(ByVal info As Info, ByVal sqlStatement As String) As Response Implements IDataProvider.GetValue
            Return Send(info, info.ServiceTimeout, "GetValue", sqlStatement)
        End Function

        Public Function InvokeCommand(ByVal info As Info, ByVal command As String) As Response Implements IDataProvider.InvokeCommand
            Return Send(info, info.ServiceTimeout, "InvokeCommand", command)
        End Function

        Public Function RetryBrokenConnection(ByVal info As Info, ByVal timeoutSecs As Integer) As Response Implements IDataProvider.RetryBrokenConnection
            Return Send(info, timeoutSecs, "RetryBrokenConnection")
        End Function

        ''' <summary>
        ''' Ends this provider's session in the service, which drops its engine and rolls back a
        ''' transaction left open.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If m_lastInfo IsNot Nothing AndAlso Not m_isOffline Then Send(m_lastInfo, m_lastInfo.ServiceTimeout, "Dispose")
        End Sub

    End Class

End Namespace
