Namespace Provider

    ''' <summary>
    ''' Runs the engine's work through a remote data service instead of a direct connection.
    ''' </summary>
    Public Interface IDataProvider
        Inherits IDisposable

        ''' <summary>
        ''' True while the service cannot be reached.
        ''' </summary>
        ReadOnly Property IsOffline As Boolean

        Function OpenConnection(ByVal info As Info) As Response
        Function Exec(ByVal info As Info, ByVal sqlStatement As String) As Response
        Function ExecBuffer(ByVal info As Info, ByVal sqlStatements As String(), ByVal failOnZeroRowAffected As Boolean) As Response
        Function ExecSP(ByVal info As Info, ByVal storedProcedureName As String, ByVal parameterValues As Object()) As Response
        Function ExecSPNamed(ByVal info As Info, ByVal storedProcedureName As String, ByVal parameters As Param()) As Response
        Function GetList(ByVal info As Info, ByVal sqlStatement As String) As Response
        Function GetListProcedure(ByVal info As Info, ByVal storedProcedureName As String, ByVal parameters As Param()) As Response
        Function GetValue(ByVal info As Info, ByVal sqlStatement As String) As Response
        ''' <summary>
        ''' BEGINTRANSACTION, COMMITTRANSACTION or ROLLBACKTRANSACTION.
        ''' </summary>
        Function InvokeCommand(ByVal info As Info, ByVal command As String) As Response
        Function RetryBrokenConnection(ByVal info As Info, ByVal timeoutSecs As Integer) As Response
    End Interface

End Namespace
