Imports System.Data.SqlClient

Partial Public Class DCEngine
    Implements IDcEngine

#Region " Private Variables "

#End Region

#Region " Private Methods "
	''' <summary>
	''' Returns Nothing if no connection can be made or the command cannot be built; callers must
	''' check. The command inherits the current transaction and the configured query timeout.
	''' </summary>
	Private Function InitCMD(ByVal CmdType As CommandType) As SqlCommand
		Dim sqlTCMD As New SqlCommand
		
		Try
			If IsConnected = False AndAlso AutoConnect() = False Then
				m_logError.Add(ERR_SOURCE, "InitCMD", 0, "Could Not Create Connection to DB")
				Return Nothing
			End If
            With sqlTCMD
                .Connection = m_sqlCNN
                ' A command on a connection with a pending transaction must carry that
                ' transaction, or SqlClient refuses to execute it.
                If Not m_sqlTXN Is Nothing Then
                    .Transaction = m_sqlTXN
                End If
                .CommandTimeout = m_ConnectionInfo.QueryTimeout
                .CommandType = CmdType
            End With
            Return (sqlTCMD)

		Catch ex As Exception
			m_logError.Add(ERR_SOURCE, "InitCMD", 0, ex.Message)
			m_logError.Clear
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' Same as InitCMD, except that a failed connection is not logged.
	''' </summary>
	Private Function InitPrivateCMD(ByVal CmdType As CommandType) As SqlCommand
		Dim sqlTCMD As New SqlCommand
		
		Try
			If IsConnected = False AndAlso AutoConnect() = False Then
				Return Nothing
			End If
			With sqlTCMD
				.Connection = m_sqlCNN
				If Not m_sqlTXN Is Nothing Then
					.Transaction = m_sqlTXN
				End If
				.CommandTimeout = m_ConnectionInfo.QueryTimeout
				.CommandType = CmdType
			End With
            Return (sqlTCMD)

		Catch ex As Exception
			m_logError.Add(ERR_SOURCE, "InitPrivateCMD", 0, ex.Message)
			m_logError.Clear
			Return Nothing
		End Try
	End Function
	Private Function IsResultSetLoaded(ByVal METHOD As String) As Boolean
		If m_dataTable Is Nothing Then
			m_logError.Add(ERR_SOURCE, METHOD, 0, ERR_MSG_NOTABLE)
			m_logError.Clear
			Return False
		End If
		Return True
	End Function
	''' <summary>
	''' Assumes m_dataTable is set, so call IsResultSetLoaded first. An empty table is logged with
	''' the same "not opened" message.
	''' </summary>
	Private Function CheckResultSetHasRows(ByVal METHOD As String) As Boolean
		If m_dataTable.Rows.Count = 0 Then
			m_logError.Add(ERR_SOURCE, METHOD, 0, ERR_MSG_NOTABLE)
			m_logError.Clear
			Return False
		End If
		Return True
	End Function

    Private Function InitStoredProcCmd(ByVal StoredProcedureName As String, ByVal Parameters() As DCProcedureParam) As SqlCommand

        Dim storedProcCmd As SqlCommand
        Dim param As DCProcedureParam
        Dim strParam As String = ""
        Dim i As Integer

        'sets the storedProcCmd variable to the SqlCommand that's created when the InitCMD method is called
        storedProcCmd = InitCMD(CommandType.StoredProcedure)

        'set the name of the stored procedure to be called
        storedProcCmd.CommandText = StoredProcedureName

        'discover the parameters of the stored procedure and attach them to the SqlCommand variable.
        SqlCommandBuilder.DeriveParameters(storedProcCmd)

        'default all parameters to be null when executing the stored procedure
        'notice that this is done from item '1' rather than '0' - item zero of the collection
        'is the return value of the stored procedure
        For i = 1 To storedProcCmd.Parameters.Count - 1
            ' DeriveParameters lists every parameter of the procedure. Any parameter the caller
            ' does not supply is therefore sent as NULL, not left to the procedure's own default.
            storedProcCmd.Parameters(i).Value = DBNull.Value
        Next
        'with the parameter array in the function header, loop through each parameter and set it by name
        If Not Parameters Is Nothing Then
            For Each param In Parameters
                If Not param Is Nothing Then
                    strParam = param.Name
                    ' Names are accepted with or without the leading "@", so "CustomerId" matches
                    ' "@CustomerId".
                    If Not strParam.StartsWith("@") Then strParam = "@" & strParam
                    ' Supplied names that the procedure does not declare are ignored silently.
                    If storedProcCmd.Parameters.Contains(strParam) Then
                        If param.ValueIsDBNull Then
                            storedProcCmd.Parameters(strParam).Value = DBNull.Value
                        Else
                            storedProcCmd.Parameters(strParam).Value = param.Value
                        End If
                    End If
                End If
            Next
        End If
        Return (storedProcCmd)
	End Function

#End Region

	Private Function ConvertToProviderParams(ByVal params() As DCProcedureParam) As Calrevel.Data.Provider.Param()
		Dim converted() As Provider.Param
		Dim i As Integer
		
		If Not params Is Nothing Then
			' A zero-length array gives ReDim(-1), which produces an empty result array.
			ReDim converted(params.Length - 1)
			For i = 0 To params.Length - 1
				converted(i) = New Provider.Param
				converted(i).Name = params(i).Name
				If params(i).ValueIsDBNull Then
					converted(i).ValueIsDBNull = True
				Else
					converted(i).Value = params(i).Value
				End If
			Next i
		Else
			' When no parameters are given, the provider still receives one empty Param rather
			' than an empty or null array.
			ReDim converted(0)
			converted(0) = New Provider.Param
		End If
		Return converted
	End Function

	''' <summary>
	''' Returns Nothing for Nothing input, so the caller's parameters become Nothing too.
	''' </summary>
	Private Shared Function ConvertFromProviderParams(ByVal svcParams() As Provider.Param) As DCProcedureParam()
		Dim converted() As DCProcedureParam = Nothing
		Dim i As Integer
		
		If Not svcParams Is Nothing Then
			ReDim converted(svcParams.Length - 1)
			For i = 0 To svcParams.Length - 1
                converted(i) = New DCProcedureParam
				converted(i).Name = svcParams(i).Name
				If svcParams(i).ValueIsDBNull Then
					converted(i).ValueIsDBNull = True
				Else
					converted(i).Value = svcParams(i).Value
				End If
			Next i
		End If
		Return converted
	End Function

    Private Function ExecSp_Impl(ByVal storedProcedureName As String, ByRef parameters As IEnumerable(Of DCProcedureParam), ByRef returnValue As Integer) As Boolean Implements IDcEngine.ExecSp
        Dim i As Integer = 0
        Dim strParam As String = ""
        ' The parameters may come as any sequence; the calls below take them as an array of the
        ' same objects.
        Dim parameterArray As DCProcedureParam() = If(parameters Is Nothing, Nothing, parameters.ToArray())

        ' Clears all error state left over from the previous call, including network failures.
        ResetErrors(True)

        'Check whether we should be accessing data via the provider or whether we're accessing the data directly
        'from within the engine itself?  If we're using the provider then get the provider to connect to and execute
        'a given stored procedure on our behalf.
        If m_ConnectionInfo.UseProvider Then
            'access the data via the data provider service
            Try
                If InitProvider() = False Then Return False
                ' The provider path hands back new parameter objects, which replace the caller's
                ' collection. The direct path instead updates the caller's own objects in place.
                Dim response As Provider.Response = m_dataProvider.ExecSPNamed(m_ConnectionInfo.ProviderInfo, storedProcedureName, ConvertToProviderParams(parameterArray))
                ' A ReturnCode of 0 is the provider's success signal. The procedure's own return
                ' code is recorded on both branches.
                If response.ReturnCode = Provider.ReturnCodes.NoError Then
                    'no errors were encountered - so turn the returned parameters back into the type that our client is expecting
                    parameters = ConvertFromProviderParams(response.NamedParams)
                    m_intExecSPReturnCode = response.SPReturnCode
                    returnValue = m_intExecSPReturnCode
                    Return True
                Else
                    m_intExecSPReturnCode = response.SPReturnCode
                    returnValue = m_intExecSPReturnCode

                    'handles identification of deadlock / timeout error codes returned from the provider
                    HandleProviderErrors(response, Me.DeadlockError, Me.TimeoutError)

                    WriteProviderErrors(response, "ExecSPNamed")
                    Return False
                End If
            Catch ex As System.Exception
                m_logError.Add(ERR_SOURCE, "ExecSPNamed", 0, "Error Executing (via Web Service) Procedure - " & m_strExecSPName & ". " & ex.Message)
            Finally
                ' Nothing is returned from the catch block, so an exception here makes the
                ' function return False.
                m_logError.Clear()
            End Try

        Else
            ' accessing the data directly from within the engine
            Try
                If IsConnected = False AndAlso AutoConnect() = False Then Return False
                m_sqlCMD = InitStoredProcCmd(storedProcedureName, parameterArray)

                ' Rows affected are kept so they can be read after the call.
                m_intExecRowsAffected = m_sqlCMD.ExecuteNonQuery

                ' loop through the parameters and copy the values of the command's parameters back into them
                If Not parameters Is Nothing Then
                    ' Every matched parameter gets the command's value back, inputs included, so
                    ' output parameters reach the caller through the same objects.
                    For Each dcParam As DCProcedureParam In parameters
                        If Not dcParam Is Nothing Then
                            strParam = dcParam.Name
                            If Not strParam.StartsWith("@") Then strParam = "@" & strParam
                            If m_sqlCMD.Parameters.Contains(strParam) Then
                                dcParam.Value = m_sqlCMD.Parameters(strParam).Value
                            End If
                        End If
                    Next
                End If

                ' Index 0 is the return value added by DeriveParameters. If it is DBNull or
                ' missing, the conversion throws and returnValue keeps its incoming value.
                Try
                    'item zero of the command's parameters holds the return value of the stored procedure
                    returnValue = CInt(m_sqlCMD.Parameters(0).Value)
                Catch
                    ' do nothing since a stored procedure is not required to have a return value
                End Try

                Return True

            Catch ex As SqlClient.SqlException
                HandleSQLException(ex, DeadlockError, TimeoutError)
                WriteAdoErrors("ExecSPNamed", ex, storedProcedureName)
                ' Any open transaction is rolled back before returning, so after an SQL error the
                ' caller cannot continue that transaction.
                RollbackOpenTransaction()
                ' After a network failure the command and connection are discarded rather than
                ' reused for the next call.
                If Me.NetworkFailure Then
                    DropCMD()
                    DropCNN()
                    Return False
                Else
                    Return False
                End If

            Catch ex As System.Exception
                m_logError.Add(ERR_SOURCE, "ExecSPNamed", 0, ex.Message)
                Return False
            Finally
                m_logError.Clear()
            End Try
        End If
    End Function

    Private Function IDcEngine_GetList(ByVal sqlStatement As String, ByRef dataList As IDcList) As Boolean Implements IDcEngine.GetList
        Return GetList_Impl(sqlStatement, dataList, Nothing)
    End Function

    Private Function GetList_Impl(ByVal sqlStatement As String, ByRef dataList As IDcList, cacheProfile As Caching.CacheProfile) As Boolean Implements IDcEngine.GetList
        Dim resultSet As DataSet
        Dim cdrCollection As DCList

        ResetErrors(True)

        If m_blnEnableTraceLogEvents Then
            RaiseEvent TraceLogEvent(Me, New evtTraceLog(sqlStatement, "GetList", "GETLIST"))
        End If

        ' We should look here to see if we can avoid a DB call by checking our cache for the results of this for us already
        cdrCollection = CType(GetCacheValue("GetList", sqlStatement, cacheProfile), DCList)

        ' A cache hit returns without touching the database or the provider.
        If cdrCollection IsNot Nothing Then
            dataList = cdrCollection
            Return True
        Else

            'Check whether we should be accessing data via the provider or whether we're accessing the data directly
            'from within the engine itself?
            If m_ConnectionInfo.UseProvider Then
                'access the data via the data provider service
                Try
                    If InitProvider() = False Then Return False

                    Dim response As Provider.Response = m_dataProvider.GetList(m_ConnectionInfo.ProviderInfo, sqlStatement)
                    If response.ReturnCode = Provider.ReturnCodes.NoError Then
                        ' A ReturnCode of 0 without a result table still falls through to the
                        ' error handling below. A missing table raises an exception, which is
                        ' logged by the general catch.
                        If Not response.ReturnData Is Nothing Then
                            If Not response.ReturnData.Tables(0) Is Nothing Then
                                'no errors were encountered - so turn the returned data into the object type that our client is expecting
                                dataList = New DCList With {.BaseSet = response.ReturnData}

                                SetCacheValue("GetList", sqlStatement, cacheProfile, dataList)
                                Return True
                            End If
                        End If
                    End If

                    'handles deadlock / timeout error codes returned from the data provider
                    HandleProviderErrors(response, Me.DeadlockError, Me.TimeoutError)
                    WriteProviderErrors(response, "GetList")
                    Return False
                Catch ex As System.Exception
                    m_logError.Add(ERR_SOURCE, "GetList", 0, ex.Message)
                    Return False
                Finally
                    m_logError.Clear()
                End Try
            Else

                ' accessing the data directly from within the engine
                Try
                    ' initialise the 'resultSet' variable with the returned data
                    resultSet = InitPrivateDataset(sqlStatement)
                    ' if the dataset was not populated correctly then return from the function
                    If resultSet Is Nothing Then
                        Return False
                    End If

                    ' no errors to deal with - so wrap the dataset in a new list
                    dataList = New DCList With {.BaseSet = resultSet}
                    SetCacheValue("GetList", sqlStatement, cacheProfile, dataList)
                    Return True

                Catch ex As SqlClient.SqlException
                    HandleSQLException(ex, DeadlockError, TimeoutError)
                    ' On a network failure only the connection is dropped here, and the failure is
                    ' logged before the ADO error details.
                    If Me.NetworkFailure Then
                        m_logError.Add(ERR_SOURCE, "GetList", 0, "Network Failure")
                        DropCNN()
                    End If
                    WriteAdoErrors("GetList", ex, sqlStatement)
                    Return False
                Catch ex As System.Exception
                    m_logError.Add(ERR_SOURCE, "GetList", 0, ex.Message)
                    Return False
                Finally
                    m_logError.Clear()
                End Try

            End If
        End If
    End Function

    Private Function IDcEngine_SqlServerStr(ByVal valueToFormat As Object) As String Implements IDcEngine.SqlServerStr
        Return SQLServerStr(valueToFormat)
    End Function

    Private Function IDcEngine_GetList(ByVal parameterisedQuery As DCParameterisedQuery, ByRef dataList As IDcList) As Boolean Implements IDcEngine.GetList
        Return GetList_Impl(parameterisedQuery, dataList, Nothing)
    End Function

    Private Function GetList_Impl(parameterisedQuery As DCParameterisedQuery, ByRef dataList As IDcList, cacheProfile As Caching.CacheProfile) As Boolean Implements IDcEngine.GetList
        Dim resultList As DCList = Nothing
        Dim nonParameterisedSql As String

        ' The cache key is the fully escaped statement. The same SQL with different parameter
        ' values is therefore cached under separate keys.
        If cacheProfile IsNot Nothing AndAlso cacheProfile.UseCache Then

            ' Need to use a non-parameterised query to make use of the cache, so that the results are stored against a
            ' key that is the full statement

            nonParameterisedSql = parameterisedQuery.AsNonParameterised(New DCParameterisedQuery.EscapeFunctionDelegate(AddressOf SQLServerStr))
            resultList = CType(GetCacheValue("GetList", nonParameterisedSql, cacheProfile), DCList)

            ' If we've stored this query before, don't hit the database for the data

            If resultList IsNot Nothing Then
                dataList = resultList
                Return True
            End If

        End If

        ' We have to execute the SQL against the database

        If m_ConnectionInfo.UseProvider Then
            ' The provider only accepts plain sql statements, so convert the parameterised query to an escaped
            ' statement and execute the GetList(string, list) method of the engine against this

            Dim success As Boolean = GetList(parameterisedQuery.AsNonParameterised(New DCParameterisedQuery.EscapeFunctionDelegate(AddressOf SQLServerStr)), dataList)

            If success AndAlso cacheProfile IsNot Nothing AndAlso cacheProfile.UseCache Then
                ' nonParameterisedSql is only assigned when caching is on, which is why this uses
                ' the same guard. A failed list is not cached.
                SetCacheValue("GetList", nonParameterisedSql, cacheProfile, dataList)
            End If
            Return success
        End If

        ' We've not called this method with the provider. We have a parameterised query to execute, so we need to thread
        ' through the parameters of that query object into our executing SqlCommand object

        dataList = Nothing
        resultList = Nothing

        ' ExecuteParameterisedQuery returns True only when the action ran without throwing, and
        ' only then has resultList been assigned.
        If ExecuteParameterisedQuery(parameterisedQuery, "GetListParameterised", Sub(command) resultList = command.GetDcList()) Then
            ' Store the results to the local client side cache 
            If cacheProfile IsNot Nothing AndAlso cacheProfile.UseCache Then
                SetCacheValue("GetList", nonParameterisedSql, cacheProfile, resultList)
            End If

            dataList = resultList
            Return True
        Else
            ' Indicate an error has occurred
            Return False
        End If
    End Function

    Private Function IDcEngine_Exec(ByVal parameterisedQuery As DCParameterisedQuery) As Boolean Implements IDcEngine.Exec
        If m_ConnectionInfo.UseProvider Then
            Return Exec(parameterisedQuery.AsNonParameterised(New DCParameterisedQuery.EscapeFunctionDelegate(AddressOf SQLServerStr)))
        Else
            Return ExecuteParameterisedQuery(parameterisedQuery, "Exec", Sub(command) command.ExecuteNonQuery())
        End If
    End Function

    Private Function IDcEngine_GetValueNoNull(ByVal parameterisedQuery As DCParameterisedQuery, valueIfNull As Object) As Object Implements IDcEngine.GetValueNoNull
        Dim querySucceeded As Boolean
        Dim result As Object

        If m_ConnectionInfo.UseProvider Then
            ' Need to use a non-parameterised query to use the provider

            Return GetValueNoNull(parameterisedQuery.AsNonParameterised(New DCParameterisedQuery.EscapeFunctionDelegate(AddressOf SQLServerStr)), valueIfNull)
        End If

        ' We've not called this method with the provider. We have a parameterised query to execute, so we need to thread
        ' through the parameters of that query object into our executing SqlCommand object

        result = valueIfNull
        querySucceeded = ExecuteParameterisedQuery(parameterisedQuery, "GetValueNoNull", Sub(command) result = command.GetValueNoNull(valueIfNull))

        If querySucceeded Then
            ' We've got a valid result, so return it...
            Return result
        Else
            ' Indicate an error has occurred in getting the scalar
            Return valueIfNull
        End If
    End Function

    Private Function IDcEngine_OpenReader(ByVal parameterisedQuery As DCParameterisedQuery) As IDCDataReader Implements IDcEngine.OpenReader

        If m_ConnectionInfo.UseProvider Then
            Return OpenReader(parameterisedQuery.AsNonParameterised(New DCParameterisedQuery.EscapeFunctionDelegate(AddressOf SQLServerStr)))
        End If

        ' We've not called this method with the provider. We have a parameterised query to execute, so we need to thread
        ' through the parameters of that query object into our executing SqlCommand object

        Dim result As IDCDataReader = Nothing
        Dim queryAction As Action(Of SqlCommand) = Sub(command) result = command.OpenReader()

        If ExecuteParameterisedQuery(parameterisedQuery, "OpenReader", queryAction) Then
            ' We've got a valid result, so return it...
            Return result
        Else
            ' Indicate an error has occurred in opening the reader
            Return Nothing
        End If
    End Function

    Private Function ExecuteParameterisedQuery(ByVal parameterisedQuery As DCParameterisedQuery, ByVal executingMethodName As String, ByVal executeQueryAction As Action(Of SqlCommand)) As Boolean
        Dim command As SqlCommand = Nothing

        ' Error state is reset before argument checks. The checks throw outside the Try, so they
        ' reach the caller unlogged.
        ResetErrors(True)

        If parameterisedQuery Is Nothing Then
            Throw New ArgumentNullException("parameterisedQuery")
        End If

        If String.IsNullOrEmpty(executingMethodName) Then
            Throw New ArgumentNullException("executingMethodName", "An executing method name is required to provide context for log entries.")
        End If

        If executeQueryAction Is Nothing Then
            Throw New ArgumentNullException("executeQueryAction", "The command requires an action to execute the query.")
        End If


        Try
            ' Initialise a SqlCommand object to be used to execute this section of SQL

            command = InitCMD(CommandType.Text)

            ' InitCMD has already logged the reason.
            If command Is Nothing Then
                ' We've reported the error in putting a Sql Command together, so just exit
                Return False
            End If

            command.CommandText = parameterisedQuery.SqlStatement

            ' Add the named parameters along with their values

            For Each sourceParameter In parameterisedQuery.Parameters
                AddCommandParameter(command, sourceParameter)
            Next

            ' We've set up the query, now execute it

            executeQueryAction(command)

            ' We have successfully executed the query against the database
            Return True

        Catch sysException As SqlException
            HandleSQLException(sysException, DeadlockError, TimeoutError)
            WriteAdoErrors(executingMethodName, sysException, parameterisedQuery.ToString())
            RollbackOpenTransaction()

            If Me.NetworkFailure Then
                DropCMD()
                DropCNN()
            End If

            Return False

        Catch sysDataException As SqlTypes.SqlTypeException
            ' Type conversion failures log the full query text to show which value was rejected.
            m_logError.Add(ERR_SOURCE, executingMethodName, 0, sysDataException.Message & Environment.NewLine & "Query:" & Environment.NewLine & parameterisedQuery.ToString())
            Return False

        Catch sysException As Exception
            m_logError.Add(ERR_SOURCE, executingMethodName, 0, sysException.Message)
            Return False

        Finally
            ' The command is disposed on every path, success or failure.
            If command IsNot Nothing Then
                command.Dispose()
            End If

            m_logError.Clear()
        End Try
    End Function

    Private Sub AddCommandParameter(ByVal command As SqlCommand, ByVal parameterToAdd As DCProcedureParam)
        Dim addedParameter As SqlParameter

        addedParameter = command.Parameters.AddWithValue(parameterToAdd.Name, If(parameterToAdd.ValueIsDBNull, DBNull.Value, parameterToAdd.Value))
        If addedParameter.SqlDbType = SqlDbType.VarChar OrElse addedParameter.SqlDbType = SqlDbType.NVarChar Then
            ' attach an explicit size to the string parameter so that longer values don't get truncated
            ' when executed in the database.
            addedParameter.Size = If(addedParameter.SqlDbType = SqlDbType.VarChar, 8000, 4000) ' max len for varchar is 8000
            ' A size of -1 sends the value as (max) length.
            If Not parameterToAdd.ValueIsDBNull AndAlso parameterToAdd.Value IsNot Nothing Then
                If parameterToAdd.Value.ToString().Length > addedParameter.Size Then
                    ' if size is greater than the maximum then set to -1 which means use max
                    addedParameter.Size = -1
                End If
            End If
        ElseIf addedParameter.SqlDbType = SqlDbType.DateTime Then
            If Not parameterToAdd.ValueIsDBNull AndAlso parameterToAdd.Value IsNot Nothing Then
                Dim paramDate As Date = CType(parameterToAdd.Value, Date)
                ' SQL Server datetime cannot hold years before 1753, so any year below 1900 is
                ' moved to 1900 and the month, day and time are kept. For example, 0001-03-15
                ' 10:30:00 is sent as 1900-03-15 10:30:00. Milliseconds are not carried over, and
                ' 29 February becomes 28 February, since 1900 is not a leap year.
                If paramDate.Year > 0 And paramDate.Year < 1900 Then
                    addedParameter.Value = New Date(1900, paramDate.Month, Math.Min(paramDate.Day, Date.DaysInMonth(1900, paramDate.Month)), paramDate.Hour, paramDate.Minute, paramDate.Second)
                End If
            End If
        End If
    End Sub

	''' <summary>
	''' Passing False keeps the network failure flag and the network error type. It also keeps a
	''' NetworkError DB type, so callers can still tell which kind of network failure happened.
	''' Timeout and deadlock flags and the collected error numbers are always cleared.
	''' </summary>
	Private Sub ResetErrors(ByVal resetNetworkFailure As Boolean)
		TimeoutError = False
		DeadlockError = False
		If resetNetworkFailure Then
			m_NetworkErrorType = NetworkErrorType.NoErrors
			m_DBErrorType = DBErrorType.NoErrors
			m_blnIsNetworkFailure = False
		Else
            ' if the error is not a network error then set error type as NoError, otherwise leave it since we need to know
            ' what kind of network error we have had
            If m_DBErrorType <> DBErrorType.NetworkError Then
                m_DBErrorType = DBErrorType.NoErrors
            End If
		End If
		m_listDBErrorNumbers.Clear()
		
	End Sub

	''' <summary>
	''' Classifies every provider error into the engine's error state. The type starts as
	''' GeneralError, and each later matching entry overwrites it, so the last classified error in
	''' the list wins. The two flags are only ever set True here; clearing them is left to
	''' ResetErrors. Callers pass properties ByRef, and VB copies the values back into the
	''' properties after the call.
	''' </summary>
	Private Sub HandleProviderErrors(ByVal response As Provider.Response, ByRef ContainsDeadlock As Boolean, ByRef ContainsTimeoutError As Boolean)
		Dim dbErrorNumber As Integer
		Dim importantError As Calrevel.Data.Provider.ErrorInfo
		
		' resets the return members and DBErrorNumber list
		m_listDBErrorNumbers.Clear()
		m_DBErrorType = DBErrorType.GeneralError
		For Each importantError In response.Errors
			Select Case importantError.ErrorType
				Case Provider.ErrorType.WebServiceDBDeadlockError
					ContainsDeadlock = True
					m_DBErrorType = DBErrorType.Deadlock
				Case Provider.ErrorType.WebServiceDBError
					' Plain DB errors only record their number and do not change the type. An
					' entry whose number does not parse as an integer is skipped.
					If Integer.TryParse(importantError.SQLErrorNumber, dbErrorNumber) Then
						m_listDBErrorNumbers.Add(CInt(importantError.SQLErrorNumber))
					End If
				Case Provider.ErrorType.WebServiceDBConstraintError
					m_DBErrorType = DBErrorType.DBConstraint
				Case Provider.ErrorType.WebServiceNetworkError, Provider.ErrorType.ConnectionError, Provider.ErrorType.WebServiceConnectionError
				    Select Case importantError.ErrorSubType
				        Case Provider.ErrorSubType.ConnectionToInternetFailed
				            ' specific error for when the client cannot connect to the internet / network
				            SetNetworkFailState(True, NetworkErrorType.Internet)
				        Case Provider.ErrorSubType.ConnectionToDatacentreFailed
				            ' specific error for when the client cannot connect to the application server
				            SetNetworkFailState(True, NetworkErrorType.Datacentre)
				        Case Else
				            ' the general network error type
				            SetNetworkFailState(True, NetworkErrorType.General)
				    End Select
				Case Provider.ErrorType.WebServiceDBTimeoutError
					ContainsTimeoutError = True
					m_DBErrorType = DBErrorType.Timeout
				Case Provider.ErrorType.WebServiceVRSAccessTokenExpiredError
					m_DBErrorType = DBErrorType.ProviderAccessTokenExpired
				Case Else
						If Integer.TryParse(importantError.SQLErrorNumber, dbErrorNumber) Then
							' These are the SQL Server numbers this engine treats specially: 1205
							' is a deadlock victim, -2 is a client timeout and 547 is a constraint
							' conflict. Any other number leaves the type at GeneralError.
							Select Case dbErrorNumber
								Case 1205
									ContainsDeadlock = True
									m_DBErrorType = DBErrorType.Deadlock
								Case (-2)
									ContainsTimeoutError = True
									m_DBErrorType = DBErrorType.Timeout
								Case 547
									m_DBErrorType = DBErrorType.DBConstraint
							End Select
						End If
			End Select
		Next
		
	End Sub

End Class
