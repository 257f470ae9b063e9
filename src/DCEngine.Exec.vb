Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Diagnostics
Imports System.Data.SqlClient


Imports Calrevel.Data.Provider

Partial Public Class DCEngine
    Implements IDcEngine, IDisposable, ICloneable


    ''' <summary>
    ''' Exec SQL specific variables...
    ''' </summary>
    ''' <remarks></remarks>



#Region "IDcEngine"


    Public Function OpenConnection(ByVal DBUserId As String, ByVal DBPassword As String, ByVal DBDriver As String, ByVal DBServer As String, ByVal DBDatabase As String) As Short

        Try

            If m_ConnectionInfo.UseProvider Then

                'Throw an exception if calling parameters are passed
                If DBUserId <> String.Empty Or DBPassword <> String.Empty Or DBServer <> String.Empty Or DBDatabase <> String.Empty Then
                    Throw New InvalidOperationException("OpenConnection does not accept connection parameters when initialising using a Data Provider such as the DCEngineService or the Storm Providers")
                End If

                If InitProvider() Then
                    Dim RetVal As Provider.Response = m_dataProvider.OpenConnection(m_ConnectionInfo.ProviderInfo)
                    ' Any non-zero ReturnCode is treated as failure, and its deadlock and timeout
                    ' flags are set from the response.
                    If RetVal.ReturnCode <> ReturnCodes.NoError Then
                        WriteProviderErrors(RetVal, "OpenConnection")
                        HandleProviderErrors(RetVal, DeadlockError, TimeoutError)
                        Return 0
                    Else
                        Return 1
                    End If
                Else
                    Return 0
                End If

            Else

                ' An empty connection string means one is built from settings plus the supplied
                ' arguments. Otherwise the stored string is parsed and the arguments are ignored.
                If m_ConnectionInfo.ConnectionString = "" Then

                    If Not InitDefaultConnectionSettings() Then
                        Return 0
                    End If

                    DropCNN()

                    ' Only non-empty arguments override the settings just loaded. Empty ones keep
                    ' the configured values.
                    If DBServer <> "" Then m_ConnectionInfo.Server = DBServer   'Note incoming values are likely coming from Calling ASP's or VB6 apps
                    If DBDatabase <> "" Then m_ConnectionInfo.Database = DBDatabase
                    If DBDriver <> "" Then m_strDBDriver = DBDriver
                    If DBUserId <> "" Then
                        ' The comparison ignores case. This value switches to Windows
                        ' authentication and clears any stored user and password.
                        If DBUserId.ToLower = "integrated security" Then
                            m_ConnectionInfo.UserId = ""
                            m_ConnectionInfo.Password = ""
                            m_ConnectionInfo.IntegratedSecurity = True
                        Else
                            m_ConnectionInfo.UserId = DBUserId
                            m_ConnectionInfo.Password = DBPassword
                            m_ConnectionInfo.IntegratedSecurity = False
                        End If
                    End If

                    ' The check runs after the overrides, so either the settings or the arguments
                    ' may supply the server and database.
                    If m_ConnectionInfo.Server = "" Or m_ConnectionInfo.Database = "" Then
                        m_logError.Add(ERR_SOURCE, "OpenConnection", 0, "Invalid Connection Configuration: Server (" & m_ConnectionInfo.Server & ")/Database (" & m_ConnectionInfo.Database & ") cannot be empty.")
                        Return 0
                    Else
                        m_ConnectionInfo.ConnectionString = BuildConnectString(m_ConnectionInfo.Server, m_ConnectionInfo.Database, m_ConnectionInfo.UserId, m_ConnectionInfo.Password, m_ConnectionInfo.ConnectionTimeout, m_ConnectionInfo.IntegratedSecurity)
                    End If

                Else

                    ParseConnectString()

                    ' Val returns 0 for non-numeric text, so a malformed or zero INI value also
                    ' ends up as 30 seconds.
                    If m_ConnectionInfo.QueryTimeout = -1 Then  ' -1 means undefined so use default query timeout from INI FILE:
                        Dim strQT As String = Config.GetIniSetting(INI_NAME, "Database", "QueryTimeout", UseAppPathAsRoot, "30")
                        m_ConnectionInfo.QueryTimeout = CInt(Val(strQT))
                        If m_ConnectionInfo.QueryTimeout < 1 Then m_ConnectionInfo.QueryTimeout = 30
                    End If

                End If

                m_sqlCNN = New SqlConnection()
                m_sqlCNN.ConnectionString = m_ConnectionInfo.ConnectionString

                ' ConnectionTimeout is in seconds and is converted to milliseconds here, so 15
                ' becomes 15000.
                If Not PerformOperationWithTimeout(m_ConnectionInfo.ConnectionTimeout * 1000, New ThreadStart(AddressOf OpenCNN)) Then
                    Throw New ConnectionTimeoutException
                End If

                ' If the session settings cannot be applied, the connection is dropped rather than
                ' left open without them.
                If SetSQLServerBehaviour() Then
                    Return 1
                Else
                    DropCNN()
                    Return 0
                End If

            End If

        Catch exSQL As SqlException
            ' After a SqlException the function reaches its end without a Return, so it yields 0.
            HandleSQLException(exSQL, DeadlockError, TimeoutError)  'Need to detect Deadlock on connect (as per M2000)
            If NetworkFailure Then
                m_logError.Add(ERR_SOURCE, "OpenConnection", 0, "Network Failure - Can't open connection: " & m_ConnectionInfo.GetConnectionStringForLog)
            Else
                m_logError.Add(ERR_SOURCE, "OpenConnection", 0, "Can't open connection: " & m_ConnectionInfo.GetConnectionStringForLog)
            End If
            WriteAdoErrors("OpenConnection", exSQL, "")
            DropCNN()
        Catch exTimeout As ConnectionTimeoutException
            m_logError.Add(ERR_SOURCE, "OpenConnection", 0, "Timeout error. Can't open connection: " & m_ConnectionInfo.GetConnectionStringForLog)
            m_DBErrorType = DBErrorType.Timeout
            DropCNN()
            Return 0
        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "OpenConnection", 0, ex.Message)
            DropCNN()
            Return 0
        Finally
            m_logError.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Execute a SQL Statement.  The returned RowsAffected value (accessible through the DCEngine properties) can be 0 (Zero).
    ''' Zero return value can be caused by an incorrect WHERE clause ORa SQL statement acting on rows that do not yet exist ORa syntax error in the SQL
    ''' </summary>
    ''' <param name="SQLStatement">The SQL String. Can be DDL or DML</param>
    ''' <returns>True or False</returns>
    ''' <remarks>Note that SessionID and ActionId are accessible through the DCEngine properties.</remarks>
    Public Overloads Function Exec(ByVal SQLStatement As String) As Boolean Implements IDcEngine.Exec
        ' Zero affected rows is not treated as a failure through this overload.
        Return Exec(SQLStatement, 0)
    End Function

    ''' <summary>
    ''' Execute a SQL Statement. Optionally Fail if 0 (ZERO) rows are affected by the SQL
    ''' </summary>
    ''' <param name="SQLStatement">The SQL Statement String. Can be DDL or DML</param>
    ''' <param name="FailOnZeroRowAffected">If 1 then return false if the SQL changes no rows (i.e. no row exists with the specified Primary Key value)</param>
    ''' <returns>True or False</returns>
    ''' <remarks>Note that SessionID and ActionId are accessible through the DCEngine Properties</remarks>
    Public Overloads Function Exec(ByVal SQLStatement As String, ByVal FailOnZeroRowAffected As Long) As Boolean

        Dim blnFailDueToZeroRows As Boolean
        Dim objCMD As SqlCommand = Nothing
        Dim ExecRowsAffected As Int32

        ' -999 marks that no row count has been recorded. It remains when the method returns
        ' before a count is stored.
        m_intExecRowsAffected = -999

        Call ResetErrors(True)

        If m_blnEnableTraceLogEvents Then
            Dim evt As New evtTraceLog(SQLStatement, "Exec", "EXEC")
            RaiseEvent TraceLogEvent(Me, evt)
        End If

        If Me.m_ConnectionInfo.UseProvider Then

            Try

                If InitProvider() Then

                    Dim RetVal As Provider.Response = m_dataProvider.Exec(m_ConnectionInfo.ProviderInfo, SQLStatement)
                    If RetVal.ReturnCode = ReturnCodes.NoError Then
                        m_intExecRowsAffected = RetVal.RowsAffected
                        Return True
                    Else
                        HandleProviderErrors(RetVal, DeadlockError, TimeoutError)
                        WriteProviderErrors(RetVal, "Exec")
                        Return False
                    End If
                Else
                    Return False
                End If

            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, "Exec", 0, "Error Executing (via Provider) - " & SQLStatement)
                m_logError.Add(ERR_SOURCE, "Exec", 0, ex.Message)
            Finally
                m_logError.Clear()
            End Try

        Else

            Try
                ' Check if we are connected to the database if not, try to auto recover...
                If Not (IsConnected) Then
                    ' Try to recover connection to the database
                    If Not AutoConnect() Then
                        ' Clear the log errors to avoid leaving conenctivity errors in the DCEngine
                        ' The User is not interested in these but rolling transactions back instead.
                        m_logError.Clear()
                        Return False
                        ' Connection canot be re-established, return false
                    End If
                End If

                objCMD = InitCMD(CommandType.Text)

                If objCMD Is Nothing Then
                    Return False
                End If

                Try
                    objCMD.CommandText = SQLStatement
                    ExecRowsAffected = objCMD.ExecuteNonQuery()
                Catch ex As SqlException
                    ' SQL ERRORS: 
                    HandleSQLException(ex, DeadlockError, TimeoutError)
                    If NetworkFailure Then
                        ' Outside a transaction the statement can be re-run once the network error
                        ' is resolved. If it is not resolved, execution falls through to the
                        ' normal failure path.
                        If m_sqlTXN Is Nothing Then
                            If ResolveNetworkError() Then
                                ' recursive function call, allowing any potential errors to log appropriately in the end
                                Return Exec(SQLStatement, FailOnZeroRowAffected)
                            End If
                        Else
                            ' Inside a transaction the work done so far on this connection is
                            ' lost, so the statement is not retried here.
                            DropCNN()   'Drop the CNN - This way the outermost Rollback will reopen a complete new CNN to go against
                            m_logError.Add(ERR_SOURCE, "Exec", 0, "Network error - unable to Exec using: " & SQLStatement & ". In Transaction Therefore Aborting.")
                            WriteAdoErrors("Exec", ex, objCMD.CommandText)
                            m_logError.Clear()
                            Return False
                        End If

                    End If

                    ' This flag is also set for execution errors. The zero-row check below is then
                    ' skipped and the method returns False.
                    blnFailDueToZeroRows = True
                    RollbackOpenTransaction()
                    WriteAdoErrors("Exec", ex, objCMD.CommandText)
                Catch excp As Exception
                    blnFailDueToZeroRows = True
                    m_logError.Add(ERR_SOURCE, "Exec", 0, excp.Message)
                End Try

                If Not blnFailDueToZeroRows Then
                    ' Only the exact value 1 turns on the zero-row check. Any other value accepts
                    ' zero rows.
                    If (ExecRowsAffected = 0 And FailOnZeroRowAffected = 1) Then
                        'Log failure as explicitly indicated we should fail on zero row affected
                        blnFailDueToZeroRows = True
                        m_logError.Add(ERR_SOURCE, "Exec", 0, "LOGICAL ERROR - SQL affected ZERO rows, expected to affect 1. SQL Statement '" & SQLStatement & "' ")
                    End If
                End If

                'Store Rows affected
                m_intExecRowsAffected = ExecRowsAffected

                Return Not blnFailDueToZeroRows

            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, "Exec", 0, "Error executing - " & SQLStatement)
                m_logError.Add(ERR_SOURCE, "Exec", 0, ex.Message)
            Finally
                'dispose of command object if we had one
                If objCMD IsNot Nothing Then
                    objCMD.Dispose()
                End If
                m_logError.Clear()
            End Try

        End If

    End Function


    ''' <summary>
    ''' Add a SQL Statement to the SQL Statement Buffer.  
    ''' NOTE THIS STATEMENT DOES NOT EXECUTE the actual execbuffer which is done by calling the execbuffer method.
    ''' Buffered SQL statements are executed in order.
    ''' </summary>
    ''' <param name="SQLStatement">The SQL Statement String. Can be DML or DDL</param>
    ''' <returns>True or False.</returns>
    ''' <remarks>Note that SessionID and ActionId are accessible through the DCEngine properties.</remarks>
    Public Function ExecBufferAdd(ByRef SQLStatement As String) As Boolean

        Try

            Call ResetErrors(False)

            ' If the old batch cannot be cleared, the new statement is refused rather than
            ' appended to the previous batch.
            If m_blnExecBufferNeedsClearing Then
                If ExecBufferClear() = False Then
                    Return False
                End If
            End If

            m_arrlistExecBufferSQLStmts.Add(SQLStatement)
            ExecBufferAdd = True

        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "ExecBufferAdd", 0, ex.Message)
            m_logError.Clear()
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Execute any statements in the SQB Statement Buffer.  
    ''' Buffered SQL statements are executed in order.
    ''' If any one SQL fails then the entire batch of SQL statements will be rolled back.
    ''' </summary>
    ''' <returns>True or False.</returns>
    ''' <remarks> 
    ''' Note that SessionID and ActionId are accessible through the DCEngine properties.
    ''' 
    ''' [DCEngine BUG] This method does not obey the QueryTimeout value (default 30 secs). The QueryTimeout for execbuffer is 10 mins hard coded.
    ''' 
    ''' </remarks>
    Public Overloads Function ExecBuffer() As Boolean
        ' Zero affected rows in any statement is not treated as a failure through this overload.
        Return ExecBuffer(0)
    End Function

    Public Overloads Function ExecBuffer(ByVal FailOnZeroRowAffected As Long) As Boolean

        Dim i As Integer
        Dim blnError As Boolean
        Dim blnErrorAfterExec As Boolean
        Dim objCMD As SqlCommand = Nothing
        Dim objTXN As SqlTransaction = Nothing

        Dim lngDeadlockRetryCount As Long = 0

        Dim sngStartTime As Single
        Dim sngNow As Single


        ' -999 marks that no row count has been recorded. It is set again on every failure path
        ' that reaches the rollback below.
        m_intExecBufferRowsAffected = -999
        ' The buffer is kept after this call, including on failure, so its contents can still be
        ' logged or inspected. The next ExecBufferAdd clears it before appending.
        m_blnExecBufferNeedsClearing = True     'flags that we are done with the buffer and need to clear it explicitly

        Dim SQLStatement As String
        If Me.m_ConnectionInfo.UseProvider Then

            Try

                If InitProvider() Then

                    ' The Long flag becomes a Boolean for the provider, and only the value 1 means
                    ' true.
                    Dim RetVal As Provider.Response = m_dataProvider.ExecBuffer(m_ConnectionInfo.ProviderInfo, DirectCast(m_arrlistExecBufferSQLStmts.ToArray(GetType(String)), String()), FailOnZeroRowAffected = 1)
                    If RetVal.ReturnCode = ReturnCodes.NoError Then
                        m_intExecBufferRowsAffected = RetVal.RowsAffected
                        Return True
                    Else
                        HandleProviderErrors(RetVal, DeadlockError, TimeoutError)
                        WriteProviderErrors(RetVal, "ExecBuffer")
                        Return False
                    End If
                Else
                    Return False
                End If

            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, "ExecBuffer", 0, "Unexpected Error Processing ExecBuffer via Provider: " & ex.Message)
                Return False
            Finally
                m_logError.Clear()
            End Try

        Else

            '-----------------------------------------------------------------------
            '   1. SETUP THE CONNECTION

            Try

                'for deadlock retry processing, track time taken by SQL execution (excludes any ADO overhead)
                sngNow = 0

                ' Check if we are connected to the database if not, try to auto recover...
                If Not (IsConnected) Then
                    ' Try to recover connection to the database
                    If Not AutoConnect() Then
                        ' Clear the log errors to avoid leaving conenctivity errors in the DCEngine
                        ' The User is not interested in these but rolling transactions back instead.
                        m_logError.Clear()
                        Return False
                        ' Connection canot be re-established, return false
                    End If
                End If

                objCMD = InitCMD(CommandType.Text)

                If objCMD Is Nothing Then
                    Return False
                End If

                ''THIS LOOP MODELS THE OLD ADO BUFFER PROCESSING LOGIC, neatening the need to break out of two loops to nake a clean exit strategy
                sngStartTime = CSng(DateAndTime.Timer)
                ' Each pass starts a new transaction and replays the whole buffer from the first
                ' statement. A deadlock rolls back everything done in the previous pass, so no
                ' statement can be resumed on its own.
                Do

                    'Reset error variables
                    Call ResetErrors(True)


                    blnError = False
                    blnErrorAfterExec = False    'should be updated after all SQL exec commands are complete and used if resulting rows affected doesn't match expected presets
                    ' Reset on every pass so that counts from a rolled-back attempt are not added
                    ' to the retry's total.
                    m_intExecBufferRowsAffected = 0     'reset buffer  values (addition is post Exec)

                    Try
                        ' If the transaction cannot be started, the method returns at once. No
                        ' statement has run and there is nothing to roll back.
                        objTXN = m_sqlCNN.BeginTransaction()
                    Catch ex As SqlException
                        HandleSQLException(ex, DeadlockError, TimeoutError)  'Need to detect Deadlock on connect (as per M2000)
                        WriteAdoErrors("ExecBuffer", ex, "")
                        If NetworkFailure Then
                            m_logError.Add(ERR_SOURCE, "ExecBuffer", 0, "Network Failure creating ExecBuffer Transaction.")
                        End If
                        Return False
                    End Try

                    ' With an empty buffer the loop does not run, and the empty transaction is
                    ' committed with True returned and zero rows affected.
                    For i = 0 To m_arrlistExecBufferSQLStmts.Count - 1 ' Loop thru the buffers and execute in order..
                        SQLStatement = CStr(m_arrlistExecBufferSQLStmts(i))
                        ' ExecuteNonQuery returns -1 for statements that report no row count, such
                        ' as DDL. Only positive counts are added, and -1 does not trigger the
                        ' zero-row failure.
                        Dim ExecRowsAffected As Integer = 0
                        Try

                            If m_blnEnableTraceLogEvents Then
                                Dim evt As New evtTraceLog(SQLStatement, "ExecBuffer", "EXEC")
                                RaiseEvent TraceLogEvent(Me, evt)
                            End If

                            objCMD.CommandText = SQLStatement   'cant step back to the ADO buffer execution process with an additional property (not needed)
                            ' A new transaction is created on every retry pass, so the reused
                            ' command must be attached to the current one before each statement.
                            objCMD.Transaction = objTXN
                            ExecRowsAffected = objCMD.ExecuteNonQuery()

                        Catch ex As SqlException
                            blnError = True

                            m_logError.Add(ERR_SOURCE, "ExecBuffer", 0, "Exec Buffer Error Encountered at Buffer Point: " & i.ToString())
                            HandleSQLException(ex, DeadlockError, TimeoutError)
                            WriteAdoErrors("ExecBuffer", ex, objCMD.CommandText)

                            'DEADLOCK retry logic... if original ADO CODE (VBP) is used as a model then LOSE ALL YOUR WORK ON THE CNN and REDO THE TXN
                            If DeadlockError Then
                                lngDeadlockRetryCount = lngDeadlockRetryCount + 1
                                m_logError.Add(ERR_SOURCE, "ExecBuffer", 0, "Deadlock Error Encountered.. Deadlock Retry Count in Current Buffer = " & lngDeadlockRetryCount & ". Will Rollback Transaction and Retry for 30 secs.")
                                ' The buffer is written to the log only on the first deadlock, so
                                ' repeated retries do not log the same batch each time.
                                If lngDeadlockRetryCount = 1 Then LogBufferContent("ExecBuffer")
                                Delay(1)
                                sngNow = CSng(DateAndTime.Timer) - sngStartTime
                                ' DateAndTime.Timer counts seconds since midnight, so a run that
                                ' crosses midnight gives a negative difference. Adding the 86400
                                ' seconds of a day corrects it: a start at 86395 and a reading of
                                ' 3 gives -86392, which becomes 8.
                                If sngNow < 0 Then sngNow = sngNow + 86400
                            ElseIf NetworkFailure Then
                                m_logError.Add(ERR_SOURCE, "ExecBuffer", 0, "Network Failure during ExecBuffer Transaction - Rollback will be attempted.")
                            End If

                        Catch ex2 As Exception
                            m_logError.Add(ERR_SOURCE, "ExecBuffer", 0, "Unexpected Error in ExecBuffer SQL Exec: " & ex2.Message)
                            blnError = True
                        End Try

                        If blnError Then

                            'RollBack on any Execution Error within ExecBuffer (SP Not only DDL allowed)
                            '--------------------------------------------
                            Try
                                ' The transaction is rolled back and set to Nothing here. The
                                ' rollback after the loop and the Finally block then skip it
                                ' rather than acting on a disposed object.
                                objTXN.Rollback()
                            Catch ex As Exception
                            Finally
                                objTXN.Dispose()
                                objTXN = Nothing
                            End Try

                            ' The elapsed time is only measured after a deadlock, so this and the
                            ' loop condition below abandon retrying once deadlocks have kept the
                            ' batch going for more than 30 seconds.
                            If (DeadlockError And (sngNow > 30)) Then
                                m_logError.Add(ERR_SOURCE, "ExecBuffer", 0, "Deadlock Retry Execution Time Exceed.  ExecBuffer Transaction Abandonded.")
                            End If

                            Exit For

                        Else

                            If (ExecRowsAffected = 0 And FailOnZeroRowAffected = 1) Then

                                'Log failure as explicitly indicated we should fail on zero row affected
                                blnError = True
                                ' This exit leaves objTXN open, unlike the SQL error path above.
                                ' The rollback after the loop is what undoes the earlier
                                ' statements in this case.
                                blnErrorAfterExec = True

                                m_logError.Add(ERR_SOURCE, "ExecBuffer", 0, "LOGICAL ERROR - SQL affected ZERO rows, expected to affect 1.  Buffer Point: " & i.ToString() & "SQL Statement '" & SQLStatement & "' Buffer Contents:")

                                Exit For

                            Else

                                'Store Rows Affected
                                If ExecRowsAffected > 0 Then m_intExecBufferRowsAffected = m_intExecBufferRowsAffected + ExecRowsAffected

                            End If


                        End If

                    Next i

                    'will loop thru the buffer and exec SQL again if DEADLOCK error happens.
                Loop Until Not (DeadlockError) Or sngNow > 30

                'Rollback Transaction on any caught error
                '-------------------------------------
                If blnError Then

                    If Not (objTXN Is Nothing) Then
                        Try
                            objTXN.Rollback()
                            m_logError.Add(ERR_SOURCE, "ExecBuffer", 0, "Transaction ROLLBACK Successful")
                        Catch ex As Exception
                            m_logError.Add(ERR_SOURCE, "ExecBuffer", 0, "Error - COULD NOT ROLLBACK Transaction")

                        End Try
                    End If

                    LogBufferContent("ExecBuffer")
                    m_logError.Clear()
                    m_intExecBufferRowsAffected = -999
                    Return False   'this is the ONLY EXIT IN THE ERROR PATH wherein execution continuation behaviour is specified

                Else

                    'Commit text clause
                    '------------------
                    Try
                        objTXN.Commit()
                    Catch excpNonSQL As Exception
                        m_logError.Add(ERR_SOURCE, "ExecBuffer", 0, "Error - Failed to Commit Transaction.")
                        Return False
                    Finally
                        ' This runs even when Commit throws, so a batch that failed to commit is
                        ' also discarded.
                        ExecBufferClear()
                    End Try
                End If

            Catch excpNonSQL As Exception

                ' Delayed Transaction Rollback due to DB errors thus never got to Commit part of the Transaction
                ' Rollback Transaction, the VB error handler should do that....so I have a good reason to top always
                ' when toplevel transaction has finished
                If objTXN IsNot Nothing Then
                    Try
                        objTXN.Rollback()
                    Catch
                        'No Action needed - was just a precautionary Rollback
                    End Try
                End If

                m_logError.Add(ERR_SOURCE, "ExecBuffer", 0, "Unexpected Error Processing ExecBuffer: " & excpNonSQL.Message)
                Return False

            Finally

                If Not objCMD Is Nothing Then
                    objCMD.Dispose()
                    objCMD = Nothing
                End If
                If Not objTXN Is Nothing Then
                    objTXN.Dispose()
                    objTXN = Nothing
                End If

                m_logError.Clear()

            End Try

            'Clean up and Exit with Success
            Return True

        End If

    End Function

    ''' <summary>
    ''' Clear down the execbuffer (so that you can repopulate it and make use of it again)
    ''' </summary>
    ''' <returns>True or False</returns>
    ''' <remarks>This method is used to clear the SQL statement buffer so that a new set of SQL Statements can be part of the execbuffer</remarks>
    Public Function ExecBufferClear() As Boolean

        Try
            ' The flag is raised before the list is replaced. If this block throws, the flag stays
            ' set and the next ExecBufferAdd tries the clear again.
            m_blnExecBufferNeedsClearing = True
            ResetErrors(False)
            m_arrlistExecBufferSQLStmts = New ArrayList()
            m_blnExecBufferNeedsClearing = False
            Return True
        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "ExecBufferClear", 0, ex.Message)
            m_logError.Clear()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Prepare the Exec SP (Stored Procedure Execution) procedure with the stored procedure name and a count of the number of parameters used by this stored procedure
    ''' </summary>
    ''' <param name="StoredProcedureName">The name of the stored procedure</param>
    ''' <param name="ParamCount">The number of parameters used by this sp</param>
    ''' <returns>True or False</returns>
    ''' <remarks>
    ''' This method unpacks the parameter information about this stored procedure name, and stores the parameter information in the DCEngine object
    ''' ready for the stored procedure to be executed via the execsp method.  Calls such as ExecSPInit, ExecSPSetNextParam, ExecSP should be atomic per thread on the dcengine.
    ''' </remarks>
    Public Function ExecSPInit(ByRef StoredProcedureName As String, ByRef ParamCount As Integer) As Boolean

        If m_blnEnableTraceLogEvents Then
            Dim evt As New evtTraceLog(StoredProcedureName, "ExecSPInit", "SP")
            RaiseEvent TraceLogEvent(Me, evt)
        End If

        Call ResetErrors(False)

        ' The parameter position is reset so that ExecSPSetNextParam starts from the first
        ' parameter of this procedure.
        m_intExecSPParam = 0
        m_intExecSPNumRHSParams = ParamCount

        If Me.m_ConnectionInfo.UseProvider Then

            ' Stored Procedures not yet supported through the data provider.
            ' Just store the SP name and parameters to be passed to the Provider Proc in ExecSP.
            ReDim m_arrExecSPParams(0)
            m_strExecSPName = StoredProcedureName
            m_arrExecSPReturnParams = Nothing
            Return True

        Else

            'At present we will assume the SQL Library since we are going against SQL Server

            Try
                ' Check if we are connected to the database if not, try to auto recover...
                If Not (IsConnected) Then
                    ' Try to recover connection to the database
                    If Not AutoConnect() Then
                        ' Connection canot be re-established, return false
                        Return False
                    End If
                End If

                ''-------------------------------------------------------------------
                ''  1. SETUP THE CONNECTION
                If Not InitCMD() Then Return False

                With m_sqlCMD
                    .CommandText = StoredProcedureName
                    ' DeriveParameters asks the server for the procedure's parameter list,
                    ' including the return value, and replaces the command's Parameters
                    ' collection. This costs a round trip on every init.
                    SqlCommandBuilder.DeriveParameters(m_sqlCMD)
                End With

                Return True

            Catch ex As SqlException
                ' SQL ERRORS: 
                HandleSQLException(ex, DeadlockError, TimeoutError)  'Need to detect Deadlock on connect (as per M2000)
                If NetworkFailure Then
                    DropCMD()   'Must drop the CMD since its now pointing to a broken (i.e bad) connection
                    DropCNN()   'Must drop the CNN since its now broken
                End If

                WriteAdoErrors("ExecSPInit", ex, StoredProcedureName)
                ' Exit Function returns the default False.
                Exit Function

            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, "ExecSPInit", 0, ex.Message)
                Exit Function
            Finally
                m_logError.Clear()
            End Try


        End If

    End Function

    Public Overloads Function ExecSPSetNextParam(ByVal vsDirection As String) As Boolean
        ' A parameter set with only a direction is passed Nothing as its value.
        Return ExecSPSetNextParam(vsDirection, Nothing)
    End Function

#End Region

End Class
