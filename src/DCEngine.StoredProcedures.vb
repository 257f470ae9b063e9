' Runs stored procedures and their transactions either through an external data provider or
' directly through a SqlCommand, choosing the path on each call from m_ConnectionInfo.UseProvider.
' A caller sets input values one at a time with ExecSPSetNextParam, runs ExecSP, then reads
' results with ExecSPGetReturn, ExecSPGetNextOutParam or ExecSPGetReturnParamArray. All of these
' share the m_intExecSPParam cursor, which ExecSP sets back to 0 so the out-parameter readers
' start from the beginning. On the direct path, m_sqlCMD and m_sqlTXN hold the prepared command
' and the open transaction between calls.
Imports System.Data.SqlClient
Imports Calrevel.Data.Provider

Partial Public Class DCEngine
    Implements IDcEngine, IDisposable, ICloneable

    Public Overloads Function ExecSPSetNextParam(ByVal ParamDirection As String, ByVal ParamValue As Object) As Boolean

        ' Trace events carry the value's text, or the literal "Nothing" because ToString cannot be
        ' called on a null value.
        If m_blnEnableTraceLogEvents Then
            If ParamValue IsNot Nothing Then
                RaiseEvent TraceLogEvent(Me, New evtTraceLog(ParamValue.ToString, NameOf(ExecSPSetNextParam), "SP"))
            Else
                RaiseEvent TraceLogEvent(Me, New evtTraceLog("Nothing", NameOf(ExecSPSetNextParam), "SP"))
            End If
        End If

        ResetErrors(True)
        ' The cursor is 1-based after this increment, and the two paths use it differently: the
        ' provider array takes slot cursor-1, while the direct path writes Parameters(cursor)
        ' because slot 0 holds the return code. For example, the first call after a reset moves
        ' the cursor to 1, which fills array slot 0 or Parameters(1).
        m_intExecSPParam = m_intExecSPParam + 1

        If m_ConnectionInfo.UseProvider Then
            ' The array grows by one element on each call, keeping earlier values, so its length
            ' always equals the number of values set so far.
            ReDim Preserve m_arrExecSPParams(m_intExecSPParam - 1)
            m_arrExecSPParams(m_intExecSPParam - 1) = ParamValue
            ExecSPSetNextParam = True

        Else
            ' Direct database access code
            Dim sqlParam As New SqlParameter

            Try
                ' A SqlParameter whose Value is Nothing is not sent as SQL NULL, so a null input
                ' is turned into DBNull.Value first.
                If ParamValue Is Nothing Then ParamValue = DBNull.Value
                ' If there are more calls than the command has parameters, the index is out of
                ' range and the general handler below returns False.
                m_sqlCMD.Parameters(m_intExecSPParam).Value = ParamValue
                Return True

            Catch ex As SqlException
                HandleSQLException(ex, DeadlockError, TimeoutError)

                ' After a network failure the command and connection are dropped, so they can be
                ' rebuilt on the next use.
                If NetworkFailure Then
                    DropCMD()
                    DropCNN()
                Else
                    m_logError.Add(ERR_SOURCE, NameOf(ExecSPSetNextParam), 0, "Procedure: " & m_sqlCMD.CommandText & ". Current Param: " & CStr(m_intExecSPParam) & ". " & ex.Message)
                End If

                WriteAdoErrors(NameOf(ExecSPSetNextParam), ex, "")

                Return False

            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, NameOf(ExecSPSetNextParam), 0, ex.Message)
                Return False

            Finally
                m_logError.Clear()
            End Try
        End If
    End Function

    Public Function ExecSP() As Boolean

        If m_blnEnableTraceLogEvents Then RaiseEvent TraceLogEvent(Me, New evtTraceLog("Execute Stored Procedure", NameOf(ExecSP), "SP"))

        ' Resetting the cursor here lets ExecSPGetNextOutParam start again from the first
        ' parameter once the procedure has run.
        m_intExecSPParam = 0 ' reset any parameters.
        ResetErrors(True)

        If m_ConnectionInfo.UseProvider Then
            ' Provider access code
            Dim objProvResponse As Response

            Try
                If InitProvider() = False Then Return False

                ' The provider gets the name and the values collected by ExecSPSetNextParam, and
                ' sends back the output values and return code, which are kept for the getter
                ' methods.
                objProvResponse = m_dataProvider.ExecSP(m_ConnectionInfo.ProviderInfo,
                                                        m_strExecSPName, m_arrExecSPParams)
                If objProvResponse.ReturnCode = ReturnCodes.NoError Then
                    m_arrExecSPReturnParams = objProvResponse.ReturnParams
                    m_intExecSPReturnCode = objProvResponse.SPReturnCode
                    Return True
                Else
                    HandleProviderErrors(objProvResponse, DeadlockError, TimeoutError)
                    WriteProviderErrors(objProvResponse, NameOf(ExecSP))
                    Return False
                End If
            Catch ex As Exception
                ' This handler returns nothing, so the function ends with the default Boolean
                ' value, False.
                m_logError.Add(ERR_SOURCE, NameOf(ExecSP), 0, "Error Executing Procedure [via Provider] - " & m_strExecSPName & ". " & ex.Message)

            Finally
                m_logError.Clear()
            End Try

        Else
            Try
                If IsConnected = False Then
                    If AutoConnect() = False Then Return False
                End If

                ' The command must already have been prepared elsewhere; this method only binds it
                ' to the transaction and runs it.
                If m_sqlCMD Is Nothing Then
                    m_logError.Add(ERR_SOURCE, NameOf(ExecSP), 0, "ExecSP not initialised correctly")
                    Return False
                End If

                ' set the command transaction
                If m_sqlTXN IsNot Nothing Then m_sqlCMD.Transaction = m_sqlTXN

                ' execute the sp
                m_intExecRowsAffected = m_sqlCMD.ExecuteNonQuery()

                Return True

            Catch ex As SqlException
                ' On a SQL failure, any transaction the procedure left open is rolled back before
                ' the network check. A network failure drops the command and connection and then
                ' falls out of the handler, so the result is again the default False.
                HandleSQLException(ex, DeadlockError, TimeoutError)
                WriteAdoErrors(NameOf(ExecSP), ex, m_sqlCMD.CommandText)
                RollbackOpenTransaction()
                If NetworkFailure Then
                    DropCMD()
                    DropCNN()
                Else
                    Return False
                End If

            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, NameOf(ExecSP), 0, "Procedure: " & m_sqlCMD.CommandText & ". " & ex.Message)
                Return False

            Finally
                m_logError.Clear()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Forwards to ExecSp_Impl, which handles the form where the name and parameter array come in
    ''' together.
    ''' </summary>
    Public Function ExecSP(ByVal StoredProcedureName As String, ByRef Parameters As DCProcedureParam(), ByRef ReturnValue As Integer) As Boolean
        Return ExecSp_Impl(StoredProcedureName, Parameters, ReturnValue)
    End Function

    Private Sub RollbackOpenTransaction()
        If m_sqlCNN Is Nothing Then Return

        ' The batch itself checks @@TRANCOUNT, so it rolls back only when something is open, and
        ' it returns 1 if it rolled back and 0 if there was nothing to roll back.
        Dim rollbackCommand As New SqlCommand("IF @@TRANCOUNT > 0 BEGIN ROLLBACK TRANSACTION SELECT 1 END ELSE BEGIN SELECT 0 END", m_sqlCNN)

        ' As in ExecSP, the command must be enlisted in the pending transaction, or ADO.NET will
        ' refuse to run it.
        If m_sqlTXN IsNot Nothing Then rollbackCommand.Transaction = m_sqlTXN
        Try
            Dim v = rollbackCommand.ExecuteScalar()
            If IsNumeric(v) AndAlso Integer.Parse(v) = 1 Then
                ' A transaction begun with BeginTransaction is gone too, so its handle is dropped.
                m_sqlTXN = Nothing
                m_logError.Add(ERR_SOURCE, NameOf(RollbackOpenTransaction), 0, vbCrLf & "The SP execution finished leaving an open transaction state which was rolled back.")
            End If
        Catch ex As Exception
            ' Cleanup failures are logged and not thrown again, so the original SQL error stays
            ' the one the caller sees.
            m_logError.Add(ERR_SOURCE, NameOf(RollbackOpenTransaction), 0, vbCrLf & "A failure occured while trying to cleanup the SP transaction state. The connection might be left in an active open transaction state." & vbCrLf & "Exception: " & ex.Message)
        End Try
    End Sub

    Public Function ExecSPGetReturn() As Integer
        ' This function returns the value of the return code parameter

        ' for SP executions that have completed successfully, but return a code, call ExecSPGetReturn
        ' to load the return code into a string or variable.
        ' This function comes straight after a successful execution of ExecSP.

        ResetErrors(True)

        ' On the provider path the code was saved by ExecSP, so no database call is made here.
        If m_ConnectionInfo.UseProvider Then
            Return m_intExecSPReturnCode

        Else
            Try
                ' take the first parameter from the collection.
                ' This is by convention - the SP return code must be the FIRST parameter in the SP.

                Return CInt(m_sqlCMD.Parameters(0).Value)

            Catch ex As SqlException
                HandleSQLException(ex, DeadlockError, TimeoutError)
                WriteAdoErrors(NameOf(ExecSPGetReturn), ex, "")
                If NetworkFailure Then
                    DropCMD()
                    DropCNN()
                End If
                Return -1

            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, NameOf(ExecSPGetReturn), 0, "Procedure: " & m_sqlCMD.CommandText & ". " & ex.Message)
                Return -1

            Finally
                m_logError.Clear()
            End Try
        End If
    End Function

    Public Function ExecSPGetNextOutParam() As Object

        ResetErrors(True)

        ' Moves the cursor forward from where the last call left it; the direct path's loop can
        ' move it further, past any non-output parameters.
        m_intExecSPParam = m_intExecSPParam + 1

        If m_ConnectionInfo.UseProvider Then
            ' Provider access code
            If m_intExecSPParam - 1 > m_intExecSPNumRHSParams Then
                m_logError.Add(ERR_SOURCE, NameOf(ExecSPGetNextOutParam), 0, "Procedure: " & m_strExecSPName & ". Current Param: " & CStr(m_intExecSPParam) & ". No more OUT params found. Expected Param count: " & CStr(m_intExecSPNumRHSParams))
                Return Nothing
            ElseIf m_intExecSPParam - 1 > m_arrExecSPReturnParams.GetUpperBound(0) Then
                m_logError.Add(ERR_SOURCE, NameOf(ExecSPGetNextOutParam), 0, "Procedure: " & m_strExecSPName & ". Current Param: " & CStr(m_intExecSPParam) & ". No more OUT params found. Expected Param count: " & CStr(m_intExecSPNumRHSParams))
                Return Nothing
            Else
                Return m_arrExecSPReturnParams(m_intExecSPParam - 1)
            End If

        Else
            ' Direct database access code
            If m_intExecSPParam > m_intExecSPNumRHSParams Then
                m_logError.Add(ERR_SOURCE, NameOf(ExecSPGetNextOutParam), 0, "Procedure: " & m_sqlCMD.CommandText & ". Current Param: " & CStr(m_intExecSPParam) & ". No more OUT params found. Expected Param count: " & CStr(m_intExecSPNumRHSParams))
                Return Nothing
            ElseIf m_intExecSPParam > m_sqlCMD.Parameters.Count - 1 Then
                m_logError.Add(ERR_SOURCE, NameOf(ExecSPGetNextOutParam), 0, "Procedure: " & m_sqlCMD.CommandText & ". Current Param: " & CStr(m_intExecSPParam) & ". No more OUT params found. Expected Param count: " & CStr(m_intExecSPNumRHSParams))
                Return Nothing
            End If

            Try
                ' Scans forward and returns the first Output or InputOutput value, leaving the
                ' cursor on it so the next call starts after it. For example, with parameters 0 =
                ' return code, 1 = input, 2 and 3 = output, and m_intExecSPNumRHSParams = 3, the
                ' calls return parameter 2, then 3, and then Nothing with an error logged.
                While m_intExecSPParam <= m_intExecSPNumRHSParams
                    If m_sqlCMD.Parameters(m_intExecSPParam).Direction = ParameterDirection.Output _
                               Or m_sqlCMD.Parameters(m_intExecSPParam).Direction = ParameterDirection.InputOutput Then
                        Return m_sqlCMD.Parameters(m_intExecSPParam).Value
                    End If

                    m_intExecSPParam = m_intExecSPParam + 1

                End While

                ' Reached when only input parameters remain up to the expected count.
                Return Nothing

            Catch ex As SqlException
                HandleSQLException(ex, DeadlockError, TimeoutError)
                m_logError.Add(ERR_SOURCE, NameOf(ExecSPGetNextOutParam), 0, "Procedure: " & m_sqlCMD.CommandText & ". Current Param: " & CStr(m_intExecSPParam) & ". " & ex.Message)
                WriteAdoErrors(NameOf(ExecSPGetNextOutParam), ex, "")

                If NetworkFailure Then
                    DropCMD()
                    DropCNN()
                    m_logError.Add(ERR_SOURCE, NameOf(ExecSPGetNextOutParam), 0, "Network Error - Abandon")
                End If

                Return Nothing

            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, NameOf(ExecSPGetNextOutParam), 0, "Procedure: " & m_sqlCMD.CommandText & ". Current Param: " & CStr(m_intExecSPParam) & ". " & ex.Message)
                Return Nothing

            Finally
                m_logError.Clear()
            End Try

        End If
    End Function

    Public Function ExecSPGetReturnParamArray() As Object()

        ResetErrors(True)

        If m_ConnectionInfo.UseProvider Then
            ' This is the same array that ExecSPGetNextOutParam indexes, so both readers see the
            ' provider's values in the same order.
            Return Me.m_arrExecSPReturnParams

        Else
            ' Direct database access code
            Dim intCount As Integer = 0
            ' The shared array is re-created first. If the command has no output parameters, the
            ' result is a one-element array holding Nothing, not an empty array.
            ReDim m_arrExecSPReturnParams(intCount)

            Try
                For Each sqlParam As SqlParameter In m_sqlCMD.Parameters
                    ' Only Output and InputOutput parameters are copied, in collection order, so
                    ' the return-code parameter and input-only parameters are left out.
                    If sqlParam.Direction = ParameterDirection.Output Or sqlParam.Direction = ParameterDirection.InputOutput Then
                        ReDim Preserve m_arrExecSPReturnParams(intCount)
                        m_arrExecSPReturnParams(intCount) = sqlParam.Value
                        intCount = intCount + 1

                    End If
                Next

                Return m_arrExecSPReturnParams

            Catch ex As SqlException
                HandleSQLException(ex, DeadlockError, TimeoutError)
                m_logError.Add(ERR_SOURCE, NameOf(ExecSPGetReturnParamArray), 0, "Failed to retrieve SQLParameter collection data from ADO Command: " & m_sqlCMD.CommandText)
                WriteAdoErrors(NameOf(ExecSPGetReturnParamArray), ex, "")
                If NetworkFailure Then
                    DropCMD()
                    DropCNN()
                    m_logError.Add(ERR_SOURCE, NameOf(ExecSPGetReturnParamArray), 0, "Network Error - Abandon")
                End If
                Return Nothing

            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, NameOf(ExecSPGetReturnParamArray), 0, "Procedure: " & m_sqlCMD.CommandText & ". " & ex.Message)
                Return Nothing

            Finally
                m_logError.Clear()
            End Try
        End If
    End Function

    Public Function BeginTransaction() As Boolean

        ResetErrors(True)

        If m_ConnectionInfo.UseProvider Then
            ' Provider access code
            Dim objProvResponse As Response

            Try
                If InitProvider() = False Then Return False

                ' On the provider path a transaction is started by sending a named command, and
                ' the local m_sqlTXN is not used.
                objProvResponse = m_dataProvider.InvokeCommand(m_ConnectionInfo.ProviderInfo, "BEGINTRANSACTION")
                If objProvResponse.ReturnCode = ReturnCodes.NoError Then
                    Return True
                Else
                    HandleProviderErrors(objProvResponse, DeadlockError, TimeoutError)
                    WriteProviderErrors(objProvResponse, NameOf(BeginTransaction))
                    Return False
                End If

            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, NameOf(BeginTransaction), 0, ex.Message)

            Finally
                m_logError.Clear()
            End Try

        Else
            ' Direct database access code
            Try
                If IsConnected = False Then
                    If AutoConnect() = False Then Return False
                End If

                ' now commences the transaction, on the connection
                m_sqlTXN = m_sqlCNN.BeginTransaction

                Return True

            Catch ex As SqlException
                ' This handler does not return, so the function ends with the default False.
                WriteAdoErrors(NameOf(BeginTransaction), ex, "")

            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, NameOf(BeginTransaction), 0, ex.Message)
                Return False

            Finally
                m_logError.Clear()
            End Try
        End If
    End Function

    Public Function CommitTransaction() As Boolean

        ResetErrors(True)

        If m_ConnectionInfo.UseProvider Then
            ' Provider access code
            Dim objProvResponse As Response

            Try
                If InitProvider() = False Then Return False

                objProvResponse = m_dataProvider.InvokeCommand(m_ConnectionInfo.ProviderInfo, "COMMITTRANSACTION")
                If objProvResponse.ReturnCode = ReturnCodes.NoError Then
                    Return True
                Else
                    HandleProviderErrors(objProvResponse, DeadlockError, TimeoutError)
                    WriteProviderErrors(objProvResponse, NameOf(CommitTransaction))
                    Return False
                End If

            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, NameOf(CommitTransaction), 0, ex.Message)

            Finally
                m_logError.Clear()
            End Try

        Else
            ' Direct database access code
            Try
                ' Even if the reconnect works, False is returned, because the transaction belonged
                ' to the old connection and was not committed.
                If IsConnected = False Then
                    AutoConnect() ' reconnect
                    Return False
                End If

                ' don't attempt to commit txn if there isn't one!
                If m_sqlTXN Is Nothing Then Return False

                ' commit txn
                m_sqlTXN.Commit()
                ' Clearing the handle stops later ExecSP calls from enlisting commands in a
                ' transaction that has already finished.
                m_sqlTXN = Nothing  ' cleanup

                Return True

            Catch ex As SqlException
                HandleSQLException(ex, DeadlockError, TimeoutError)
                ' On a network failure only the connection is dropped. Other SQL errors are
                ' written out, and m_sqlTXN stays set in both cases.
                If NetworkFailure Then
                    DropCNN()
                    Return False
                Else
                    WriteAdoErrors(NameOf(CommitTransaction), ex, "")
                    Return False
                End If

            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, NameOf(CommitTransaction), 0, ex.Message)
                Return False

            Finally
                m_logError.Clear()
            End Try
        End If
    End Function
End Class
