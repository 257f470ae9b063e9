Option Explicit On 

Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Threading
Imports Calrevel.Data.Provider
Imports Calrevel.Data.Caching

Partial Public Class DCEngine
    Implements IDcEngine
    ' class variables	

    ''' <summary>
    ''' Returns a single value from the database.
    ''' </summary>
    ''' <param name="SQLStatement">SQLStatement that returns a single value from the database.</param>
    ''' <remarks>Returns the value of the first record of the first field of the specified SQLSelect statement.</remarks>
    Public Function GetValue(ByVal SQLStatement As String, ByVal cacheProfile As CacheProfile) As Object
        Dim objResult As Object = Nothing
        Dim cmdSQL As SqlClient.SqlCommand = Nothing

        'clear any errors
        ResetErrors(True)

        ' A cache hit returns before the trace event and before any provider or database work. A
        ' cached Nothing reads as a miss, so a query whose result was Nothing is run again.
        Dim cacheValue = GetCacheValue("GetValue", SQLStatement, cacheProfile)
        If cacheValue IsNot Nothing Then
            Return cacheValue
        End If

        If m_blnEnableTraceLogEvents Then RaiseEvent TraceLogEvent(Me, New evtTraceLog(SQLStatement, "GetValue", "GETVALUE"))

        If m_ConnectionInfo.UseProvider Then
            Try
                If InitProvider() = False Then
                    'error initializing provider or provider not set - errors already logged
                    Return Nothing
                End If

                Dim resp As Provider.Response = m_dataProvider.GetValue(
                    m_ConnectionInfo.ProviderInfo,
                    SQLStatement)

                ' Only a zero ReturnCode is cached. Error responses are never stored.
                If resp.ReturnCode = ReturnCodes.NoError Then
                    'success                    
                    SetCacheValue("GetValue", SQLStatement, cacheProfile, resp.ScalarValue)
                    Return resp.ScalarValue
                Else
                    'First see if we can identify a type of error reliably
                    '(not all database/providers will identify all error types)
                    HandleProviderErrors(resp, DeadlockError, TimeoutError)

                    WriteProviderErrors(resp, "GetValue")

                    Return Nothing
                End If

            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, "GetValue", 0, ex.Message)
                Return Nothing
            Finally
                ' Runs on every exit from the provider branch, including the early return and
                ' after the catch has added its entry.
                m_logError.Clear()
            End Try
        Else        'use db connection directly
            Try
                cmdSQL = InitPrivateCMD(CommandType.Text)
                If cmdSQL Is Nothing Then
                    'error creating command
                    'already processed in initprivatecmd
                    Return Nothing
                End If

                'Set up and GO!
                cmdSQL.CommandText = SQLStatement

                ' ExecuteScalar returns Nothing when there is no row and DBNull when the first
                ' column is null. The trace below separates only the Nothing case.
                objResult = cmdSQL.ExecuteScalar()

                If m_blnEnableTraceLogEvents Then
                    If Not objResult Is Nothing Then
                        RaiseEvent TraceLogEvent(Me, New evtTraceLog("Returned : " & objResult.ToString, "GetValue", "GETVALUE"))
                    Else
                        RaiseEvent TraceLogEvent(Me, New evtTraceLog("WARNING : NOTHING WAS RETURNED", "GetValue", "GETVALUE"))
                    End If
                End If

                ' Results are cached on the direct path whatever their value, including Nothing
                ' and DBNull.
                SetCacheValue("GetValue", SQLStatement, cacheProfile, objResult)

                Return objResult

            Catch ex As SqlException
                'Connection or general error
                'First see if we can identify a type of error reliably
                '(not all database/providers will identify all error types)
                HandleSQLException(ex, DeadlockError, TimeoutError)
                ' Checked after HandleSQLException has classified the exception. On a network
                ' failure the connection is dropped, and the call still returns Nothing.
                If NetworkFailure Then
                    'Tidy up connection - don't raise error, continue
                    m_logError.Add(ERR_SOURCE, "GetValue", 0, "Network Failure")
                    DropCNN()
                End If

                WriteAdoErrors("GetValue", ex, SQLStatement)

                Return Nothing
            Catch ex As System.Exception
                m_logError.Add(ERR_SOURCE, "GetValue", 0, ex.Message)

                Return Nothing
            Finally
                ' cmdSQL is Nothing when InitPrivateCMD failed, so only a created command is
                ' disposed.
                If cmdSQL IsNot Nothing Then
                    cmdSQL.Dispose()
                End If
                m_logError.Clear()
            End Try
        End If

    End Function

    ''' <summary>
    ''' Returns a single value from the database or a specified replacement value if the value is null.
    ''' </summary>
    ''' <param name="TableName">Table Name.</param>
    ''' <param name="FieldName">The field name to retrieve.</param>
    ''' <param name="SQLFilter">Optional filter expression (Without the WHERE) for the SQLSelect statement SELECT [SelectFieldName] FROM [SelectTableName] WHERE [SQLFilter].</param>
    ''' <param name="ValueIfNull">Value to use if the value from the database is Null</param>
    ''' <returns>The value of the first record of the first field of the specified SQLSelect statement or the value provided as a parameter if the value is Null.</returns>
    ''' <remarks> Use when retrieving fields for display purposes, as opposed to business logic purposes. Do not use to set a value of a text box to "" when null.
    ''' </remarks>
    Public Function GetValueNoNull(ByVal TableName As String, ByVal FieldName As String, ByVal SQLFilter As String, ByVal ValueIfNull As Object) As Object Implements IDcEngine.GetValueNoNull
        Dim oRetVal As Object

        oRetVal = GetValue(TableName, FieldName, SQLFilter)

        ' Both Nothing (no row, or an error in GetValue) and DBNull give ValueIfNull, so a failed
        ' query is indistinguishable from a null value here.
        If oRetVal Is Nothing Then
            Return ValueIfNull
        Else
            If IsDBNull(oRetVal) Then
                Return ValueIfNull
            Else
                Return oRetVal
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns a single value from the database or a specified replacement value if the value is null.
    ''' </summary>
    ''' <param name="SQLStatement">Sql statement that returns a single value from the database.</param>
    ''' <param name="ValueIfNull">Value to use if the value from the database is Null</param>
    ''' <returns>The value of the first record of the first field of the specified SQLSelect statement or the value provided as a parameter if the value is Null.</returns>
    ''' <remarks> Use when retrieving fields for display purposes, as opposed to business logic purposes. Do not use to set a value of a text box to "" when null.
    ''' </remarks>
    Public Function GetValueNoNull(ByVal SQLStatement As String, ByVal ValueIfNull As Object) As Object Implements IDcEngine.GetValueNoNull
        Dim oRetVal As Object

        oRetVal = GetValue(SQLStatement)

        ' As in the other overload, an error and a null value both return ValueIfNull.
        If oRetVal Is Nothing Then
            Return ValueIfNull
        Else
            If IsDBNull(oRetVal) Then
                Return ValueIfNull
            Else
                Return oRetVal
            End If
        End If

    End Function

    ''' <summary>
    ''' Any missing cache, profile or UseCache flag is a miss. Callers cannot tell this apart from a
    ''' key that is not stored.
    ''' </summary>
    Private Function GetCacheValue(method As String, sql As String, cacheProfile As CacheProfile) As Object
        If Cache Is Nothing Then
            Return Nothing
        ElseIf cacheProfile Is Nothing Then
            Return Nothing
        ElseIf (cacheProfile.UseCache = False) Then
            Return Nothing
        Else
            ' The key joins method, AppId, both tokens and the exact SQL text. Results are not
            ' shared across accounts or workstations, and SQL that differs only in whitespace or
            ' case gets its own entry. Example key:
            ' GetValue|AppId|AccountToken|WorkstationToken|SELECT 1.
            Return Cache.GetCacheValue($"{method}|{AppId}|{m_ConnectionInfo.ProviderInfo.AccountToken}|{m_ConnectionInfo.ProviderInfo.WorkstationToken}|{sql}")
        End If
    End Function

    Private Sub SetCacheValue(method As String, sql As String, cacheProfile As CacheProfile, resultToSave As Object)
        If Me.Cache Is Nothing Then
            Return
        End If

        If cacheProfile Is Nothing Then
            Return
        End If

        If cacheProfile.UseCache = False Then
            Return
        End If

        ' A TimeToCache of 1 ms or less, including zero or negative, stores nothing. GetCacheValue
        ' does not check this, so such a profile always misses.
        If cacheProfile.TimeToCache.TotalMilliseconds <= 1 Then
            Return
        End If

        Cache.SetCacheValue($"{method}|{AppId}|{m_ConnectionInfo.ProviderInfo.AccountToken}|{m_ConnectionInfo.ProviderInfo.WorkstationToken}|{sql}", resultToSave, cacheProfile.TimeToCache)
    End Sub

#Region "TraceLogEvent"
    Public Delegate Sub TraceLogEventEventHandler(ByVal sender As DCEngine, ByVal evtTraceLog As evtTraceLog)
    Public Property TraceLogEventsEnabled() As Boolean
        Get
            Return m_blnEnableTraceLogEvents
        End Get
        Set(ByVal Value As Boolean)
            m_blnEnableTraceLogEvents = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Returns a data reader.
    ''' </summary>
    ''' <param name="SQLStatement">SQLStatement that returns a resultset which should be returned in a data reader.</param>
    ''' <returns>An IDCDataReader populated with the SQLStatement.</returns>       
    ''' <remarks>An IDCDataReader is identical a data reader.  It must be closed using the Close method of the DCDataReader.</remarks>
    Public Function OpenReader(ByVal SQLStatement As String) As IDCDataReader Implements IDcEngine.OpenReader

        'clear errrors
        ResetErrors(True)

        ' In disconnected mode no provider or database work is done and Nothing is returned.
        If WorkDisconnected Then
            ResetErrors(False)
            Return Nothing
        End If

        If m_ConnectionInfo.UseProvider Then
            'get list via data services provider
            Try
                If InitProvider() = False Then
                    'error initializing provider or provider not set - errors already logged
                    Return Nothing
                End If

                Dim resp As Provider.Response = m_dataProvider.GetList(
                    m_ConnectionInfo.ProviderInfo, SQLStatement)

                ' ReturnCode 0 alone is not taken as success; a DataSet is also required. If
                ' ReturnData has no tables, Tables(0) throws and the general catch logs it and
                ' returns Nothing.
                If resp.ReturnCode = ReturnCodes.NoError AndAlso Not resp.ReturnData Is Nothing AndAlso Not resp.ReturnData.Tables(0) Is Nothing Then
                    'success
                    'want to turn returned dataset into an IDcDataReader internally (normally we'd use a IDCList)

                    Dim dcTempList As New DCList
                    ' Setting BaseSet positions the list on table 0, row 0. The provider's result
                    ' is then read from memory through the same reader interface as the direct
                    ' path.
                    dcTempList.BaseSet = resp.ReturnData

                    Return New DCListReader(dcTempList)
                Else
                    'First see if we can identify a type of error reliably
                    '(not all database/providers will identify all error types)
                    HandleProviderErrors(resp, DeadlockError, TimeoutError)

                    WriteProviderErrors(resp, "OpenReader")

                    Return Nothing
                End If

            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, "OpenReader", 0, ex.Message)
                Return Nothing
            Finally
                m_logError.Clear()
            End Try
        Else
            'get list via direct db connection

            Try
                Dim sqlDR As SqlClient.SqlDataReader


                ' The shared connection is checked only so that a failed AutoConnect stops here
                ' with its error logged. The query itself does not run on it.
                If IsConnected = False Then
                    If AutoConnect() = False Then
                        ''error already logged
                        Return Nothing
                    End If
                End If

                ' The reader gets its own connection rather than m_sqlCNN. The command has no
                ' Transaction set, so the read runs outside any open m_sqlTXN.
                Dim cnnSQL As New SqlConnection
                cnnSQL.ConnectionString = m_ConnectionInfo.ConnectionString
                ' ConnectionTimeout is in seconds and the wait is in milliseconds, so 15 becomes
                ' 15000. If Open does not finish in time, ConnectionTimeoutException sends control
                ' to its own catch below.
                If Not PerformOperationWithTimeout(m_ConnectionInfo.ConnectionTimeout * 1000, Sub() cnnSQL.Open()) Then
                    Throw New ConnectionTimeoutException
                End If

                ' Only the command is disposed at End Using. With CommandBehavior.CloseConnection,
                ' the connection stays open until the caller closes the returned reader.
                Using cmdSQL As New SqlClient.SqlCommand

                    'Set up and GO!
                    cmdSQL.Connection = cnnSQL
                    cmdSQL.CommandType = CommandType.Text
                    cmdSQL.CommandText = SQLStatement
                    ' CommandTimeout is in seconds.
                    cmdSQL.CommandTimeout = m_ConnectionInfo.QueryTimeout

                    sqlDR = cmdSQL.ExecuteReader(CommandBehavior.CloseConnection)

                    'We want to return our specialised DCDataReader because it is bound to a specific
                    'connection on its creation and is non-updateable.
                    Return New DCDataReader(sqlDR, SQLStatement)
                End Using

            Catch ex As SqlException
                'First see if we can identify a type of error reliably
                '(not all database/providers will identify all error types)
                HandleSQLException(ex, DeadlockError, TimeoutError)

                If NetworkFailure Then

                    ' A reconnect and a single recursive retry are tried only when no transaction
                    ' is open. Inside a transaction the error is logged and Nothing is returned.
                    If m_sqlTXN Is Nothing Then
                        'not in a transaction - try reconnect once - ie recursive call!
                        If ResolveNetworkError() Then
                            Return OpenReader(SQLStatement)
                        End If
                    Else
                        'In a transaction so can't try to resolve.  Log error and abort
                        m_logError.Add(ERR_SOURCE, "OpenReader", 0, "Network Error Opening Resultset - " & SQLStatement & ".  In Transaction therefore Aborting.")
                        WriteAdoErrors("OpenReader", ex, SQLStatement)
                        Return Nothing
                    End If

                End If

                ' Reached for non-network errors, and for network errors when ResolveNetworkError
                ' returned False.
                WriteAdoErrors("OpenReader", ex, SQLStatement)
                Return Nothing
            Catch e As ConnectionTimeoutException
                m_logError.Add(ERR_SOURCE, "OpenReader", 0, "Timeout Error.")
                m_logError.Clear()
                ' The error type is set after the log is cleared. The Finally clears the log again
                ' but leaves m_DBErrorType as Timeout.
                m_DBErrorType = DBErrorType.Timeout
                Return Nothing
            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, "OpenReader", 0, ex.Message)
                Return Nothing
            Finally
                m_logError.Clear()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Lets an open timeout from PerformOperationWithTimeout be told apart from SqlException and
    ''' other errors in OpenReader's catch blocks.
    ''' </summary>
    Private Class ConnectionTimeoutException
        Inherits System.Exception

        Public Sub New()
        End Sub
    End Class

End Class
