' Loads query results into an in-memory DataTable and walks it one row at a time with a cursor,
' and also classifies and logs SQL Server and provider errors, formats values as SQL Server
' literals, and provides disposal and connection entry points. OpenResultSet first tries the
' cache, then disconnected mode, then either a remote data provider or a direct connection,
' leaving the rows in m_dataTable with the cursor reset. The Results* readers then use that table
' together with m_lngCurrentRow and m_blnIsFirstRow. Each of them calls ResetErrors(False) first,
' except ResultsMoveFirstRow and ResultsCount. Failures are written to m_logError and reported as
' False, Nothing or an empty string rather than thrown.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Globalization
Imports System.Collections.Generic
Imports Calrevel.Data.Provider

Imports Calrevel.Data.Caching

Partial Public Class DCEngine
    Implements IDcEngine, IDisposable, ICloneable
    ''' <summary>
    ''' Zero-based index of the row that ResultsValue and its relatives read. It works with
    ''' m_blnIsFirstRow so that the first ResultsMoveNextRow call lands on row 0 instead of skipping
    ''' it.
    ''' </summary>
    Private m_lngCurrentRow As Long = 0
    ''' <summary>
    ''' Set to True by each successful load and by ResultsMoveFirstRow. The next ResultsMoveNextRow
    ''' clears it and stays on row 0, so a "while move next" loop visits the first row too.
    ''' </summary>
    Private m_blnIsFirstRow As Boolean = True

    Private m_logError As New ErrorLog
    Private m_strAppIniFile As String = ""

    Private m_strDBDriver As String = ""
    Private m_strDBProvider As String = ""
    Private m_ConnectionInfo As New ConnectionInfo

    ' Remote Provider related data layer stuff 
    ' All variables, objects, methods are prepended by the provider prefix
    ' to help ident provider access code.

    Private m_blnIsNetworkFailure As Boolean = False
    Private m_blnIsDeadlock As Boolean = False

    Private m_blnCalledFromWebSvc As Boolean = False


    ' Keeps the stored procedure parameters from being re-sized on a reconnect.
    Private m_arrExecSPParams As Object() = Nothing

    Private m_strExecSPName As String = ""
    Private m_intExecSPReturnCode As Integer = 0

#Region "Member Vars"

    Private NEW_LINE As String = Environment.NewLine

    ''' <summary>
    ''' When True, WriteAdoErrors also raises TraceLogEvent with each SQL error message.
    ''' </summary>
    Private m_blnEnableTraceLogEvents As Boolean = False

    ''' <summary>
    ''' HandleSQLException sets this to GeneralError for any SQL exception, then narrows it for
    ''' deadlock, timeout or constraint numbers. When several errors match, the last one in the
    ''' collection wins.
    ''' </summary>
    Private m_DBErrorType As DBErrorType = Calrevel.Data.DBErrorType.NoErrors
    Private m_NetworkErrorType As NetworkErrorType = Calrevel.Data.NetworkErrorType.NoErrors

    Private m_blnUseAppPathAsRoot As Boolean = False
#End Region

#Region "Events"

#End Region

    ''' <summary>
    ''' Records every error number in m_listDBErrorNumbers, which is emptied first, and classifies
    ''' each error. For example, errors 1205 then 547 give ContainsDeadlock True, while
    ''' m_DBErrorType ends as DBConstraint because later matches overwrite earlier ones.
    ''' ContainsDeadlock is reset at the start, but ContainsTimeoutError is only ever set to True,
    ''' so the caller's value is kept when no timeout is found.
    ''' </summary>
    Private Sub HandleSQLException(ByVal exSQL As SqlException, ByRef ContainsDeadlock As Boolean, ByRef ContainsTimeoutError As Boolean)
        ContainsDeadlock = False
        m_listDBErrorNumbers.Clear()


        m_DBErrorType = Calrevel.Data.DBErrorType.GeneralError

        Try
            Dim sqlErr As SqlError

            For Each sqlErr In exSQL.Errors
                Dim intNumber As Integer = sqlErr.Number

                m_listDBErrorNumbers.Add(intNumber)

                Select Case intNumber
                    Case 1205   'DeadLock
                        ContainsDeadlock = True
                        m_logError.Add(ERR_SOURCE, "HandleSQLException", 0, "Deadlock Error.")
                        m_logError.Clear()
                        m_DBErrorType = Calrevel.Data.DBErrorType.Deadlock
                    ' SqlClient reports a client-side command timeout with number -2.
                    Case -2
                        ContainsTimeoutError = True
                        m_logError.Add(ERR_SOURCE, "HandleSQLException", 0, "Timeout Error.")
                        m_logError.Clear()
                        m_DBErrorType = Calrevel.Data.DBErrorType.Timeout


                    ' These numbers only raise the network failure state through
                    ' SetNetworkFailState. They leave m_DBErrorType at GeneralError unless another
                    ' error in the list changes it.
                    Case 11, 2, 233, 53
                        SetNetworkFailState(True, Calrevel.Data.NetworkErrorType.General)
                        m_logError.Add(ERR_SOURCE, "HandleSQLException", 0, "Network Error.")
                        m_logError.Clear()
                    Case 55, 64, 121, 1231, 10054
                        SetNetworkFailState(True, Calrevel.Data.NetworkErrorType.General)
                        m_logError.Add(ERR_SOURCE, "HandleSQLException", 0, "Network Error.")
                        m_logError.Clear()
                    Case 547
                        m_logError.Add(ERR_SOURCE, "HandleSQLException", 0, "Database Constraint.")
                        m_logError.Clear()
                        m_DBErrorType = Calrevel.Data.DBErrorType.DBConstraint
                    Case Else
                        ' The message test lowercases the text first, so the match on "server does
                        ' not exist" ignores case.
                        If sqlErr.State.ToString = "08S01" Or InStr(1, LCase(sqlErr.Message), "server does not exist") <> 0 Then
                            SetNetworkFailState(True, Calrevel.Data.NetworkErrorType.General)
                            m_logError.Add(ERR_SOURCE, "HandleSQLException", 0, "Network Error.")
                            m_logError.Clear()
                        End If
                End Select
            Next
        Catch ex As Exception
            ' If classification fails partway, the flags and error numbers already set stay as
            ' they are.
            m_logError.Add(ERR_SOURCE, "HandleSQLException", 0, "VB Exception: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Writes one log entry per SqlError with its message, procedure, line, class and state, keyed
    ''' by the error number as text. When SQLStmt is not empty, a header entry with the statement
    ''' comes first. Any message starting with "login failed" in any case, or any error numbered
    ''' 18456, is logged as just "Login Failed".
    ''' </summary>
    Private Sub WriteAdoErrors(ByVal METHOD As String, ByVal exSQL As SqlException, ByVal SQLStmt As String)

        Dim strError As String = ""
        Dim strProcessedError As String = ""
        Dim sqlErr As SqlError

        If SQLStmt <> "" Then
            m_logError.Add(ERR_SOURCE, METHOD, 0, "The following Error(s) were generated executing or processing the following statement: " & ControlChars.NewLine & SQLStmt)
        End If

        For Each sqlErr In exSQL.Errors

            'Handle some typical and annoying errors so that they do not clutter up the log
            If sqlErr.Message.ToUpper.StartsWith("LOGIN FAILED") Or sqlErr.Number = 18456 Then
                strProcessedError = "Login Failed"
            Else
                strProcessedError = sqlErr.Message
            End If

            strError = ControlChars.Tab & "Error: " & strProcessedError & ControlChars.NewLine & ControlChars.Tab & "Procedure: " & sqlErr.Procedure & ControlChars.NewLine & ControlChars.Tab & "Line: " & CStr(sqlErr.LineNumber) & ", Class: " & CStr(sqlErr.Class) & ", State: " & CStr(sqlErr.State) & "----"
            m_logError.Add(ERR_SOURCE, METHOD, CStr(sqlErr.Number), strError)

            If m_blnEnableTraceLogEvents Then
                RaiseEvent TraceLogEvent(Me, New evtTraceLog(sqlErr.Message, "WriteAdoErrors", "ERROR"))
            End If
        Next

    End Sub

    ''' <summary>
    ''' Logs the provider return code, then one entry per ErrorInfo with its type name resolved from
    ''' ErrorType. Each remote log line is added only when the response carries a non-empty
    ''' LogEntries array.
    ''' </summary>
    Private Sub WriteProviderErrors(ByVal r As Response, ByVal METHOD As String)
        Dim re As ErrorInfo
        Dim LogEntry As String

        m_logError.Add(ERR_SOURCE, METHOD, 0, "Unexpected or Failed Return from Data Provider: " & r.ReturnCode)

        For Each re In r.Errors
            m_logError.Add(ERR_SOURCE, METHOD, 0, "Provider Error: Type: " & [Enum].GetName(GetType(ErrorType), re.ErrorType) & ". SQLErrorNumber: " & re.SQLErrorNumber & ". Message: " & re.Message)
        Next

        ' Remote logging
        If (r.LogEntries IsNot Nothing AndAlso r.LogEntries.Length > 0) Then
            For Each LogEntry In r.LogEntries
                m_logError.Add(ERR_SOURCE, METHOD, 0, " RemoteLogEntry[ " & LogEntry & " ]")
            Next
        End If
    End Sub


    ''' <summary>
    ''' Clears error state without ResetErrors(True) and drops the current result set, leaving the
    ''' readers to report that nothing is loaded.
    ''' </summary>
    Public Sub ResultsClear()
        ResetErrors(False)
        DropRS()
    End Sub

    ''' <summary>
    ''' The convenience overloads all delegate to the four-argument form, using "" for no file and
    ''' Nothing for no cache profile.
    ''' </summary>
    Public Function OpenResultSet(ByVal SQLString As String) As Boolean
        Return OpenResultSet(SQLString, "", Nothing)
    End Function

    Public Function OpenResultSet(ByVal SQLString As String, ByVal cacheProfile As CacheProfile) As Boolean
        Return OpenResultSet(SQLString, "", cacheProfile)
    End Function
    Public Function OpenResultSet(ByVal SQLString As String, ByVal FileName As String) As Boolean
        Return OpenResultSet(SQLString, FileName, Nothing)
    End Function

    ''' <summary>
    ''' DropRS runs first, so a failed open never leaves the previous table readable. A cache hit
    ''' returns True before any error reset or connection attempt. In disconnected mode the rows
    ''' come from FileName when it is given. With no file, the method returns True with no table
    ''' loaded, so the readers later report that no result set is loaded.
    ''' </summary>
    Public Function OpenResultSet(ByVal SQLString As String, ByVal FileName As String, ByVal cacheProfile As CacheProfile) As Boolean

        DropRS()
        Dim dt As DataTable = DirectCast(GetCacheValue("OpenResultSet", SQLString, cacheProfile), DataTable)

        If dt IsNot Nothing Then
            m_dataTable = dt
            m_blnIsFirstRow = True
            m_lngCurrentRow = 0

            Return True
        End If

        If WorkDisconnected Then
            ResetErrors(False)

            If FileName <> "" Then
                Return OpenRsFromFile(FileName)
            End If

            Return True
        End If

        ResetErrors(True)

        ' The provider path accepts only a NoError return with a first table. Otherwise it records
        ' deadlock and timeout state through HandleProviderErrors before logging the details.
        If m_ConnectionInfo.UseProvider Then
            Try
                If Not InitProvider() Then Return False

                Dim providerResponse As Response = m_dataProvider.GetList(m_ConnectionInfo.ProviderInfo, SQLString)
                ' A response whose DataSet has no tables throws on Item(0), which ends in the
                ' Catch and returns False.
                If providerResponse.ReturnCode = ReturnCodes.NoError AndAlso providerResponse.ReturnData IsNot Nothing AndAlso providerResponse.ReturnData.Tables.Item(0) IsNot Nothing Then
                    m_dataTable = providerResponse.ReturnData.Tables(0)
                    SetCacheValue("OpenResultSet", SQLString, cacheProfile, m_dataTable)
                    m_blnIsFirstRow = True
                    m_lngCurrentRow = 0
                    Return True
                Else
                    HandleProviderErrors(providerResponse, DeadlockError, TimeoutError)
                    WriteProviderErrors(providerResponse, "OpenResultSet")
                    Return False
                End If
            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, "OpenResultSet", 0, ex.Message)
                Return False
            Finally
                m_logError.Clear()
            End Try
        Else
            Try
                ' Connects on demand, and gives up with False when AutoConnect fails.
                If Not IsConnected Then
                    If Not AutoConnect() Then
                        Return False
                    End If
                End If

                Dim result As Boolean = OpenRS(SQLString)

                SetCacheValue("OpenResultSet", SQLString, cacheProfile, m_dataTable)
                Return result
            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, "OpenResultSet", 0, ex.Message)
                Return False
            Finally
                m_logError.Clear()
            End Try
        End If

    End Function

    ''' <summary>
    ''' CShort overflows for more than 32767 columns, which lands in the Catch and returns 0.
    ''' </summary>
    Public Function ResultsNumCols() As Short
        Try
            ResetErrors(False)

            If IsResultSetLoaded("ResultsNumCols") = False Then
                Return 0
            Else
                Return CShort(m_dataTable.Columns.Count)
            End If
        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "ResultsNumCols", 0, ex.Message)
            m_logError.Clear()
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' ColumnNo is zero-based. An out-of-range index is caught, logged and returned as "".
    ''' </summary>
    Public Function ResultsColName(ByVal ColumnNo As Integer) As String
        Try
            ResetErrors(False)

            If IsResultSetLoaded("ResultsColName") = False Then
                Return ""
            Else
                Return m_dataTable.Columns(ColumnNo).ColumnName
            End If
        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "ResultsColName", 0, ex.Message)
            m_logError.Clear()
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Returns the VB type name of the current row's value as read through ResultsValue, for
    ''' example "Integer" for an Int32 column, "DBNull" for a null field, or "String" when
    ''' ResultsValue returned "" after an error. Its errors are logged under the name
    ''' "ResultsDataType".
    ''' </summary>
    Public Function ResultsColTypeName(ByVal ColumnRef As Object) As String
        Try
            ResetErrors(False)

            If IsResultSetLoaded("ResultsDataType") = False Then
                Return ""
            Else
                Dim o As Object = ResultsValue(ColumnRef)

                Return TypeName(o)
            End If
        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "ResultsDataType", 0, ex.Message)
            m_logError.Clear()
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Returns the column's .NET type full name, such as "System.Int32", regardless of the current
    ''' row.
    ''' </summary>
    Public Function ResultsColDataTypeName(ByVal ColumnNo As Integer) As String
        Try
            ResetErrors(False)

            If IsResultSetLoaded("ResultsColType") = False Then
                Return ""
            Else
                Return m_dataTable.Columns(ColumnNo).DataType.ToString
            End If
        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "ResultsColType", 0, ex.Message)
            m_logError.Clear()
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The kind of ColumnRef decides the lookup. A String or Char is a column name, and an Integer,
    ''' Long or Short is a zero-based ordinal. Any other type, such as Byte or Decimal, returns "".
    ''' A null field comes back as DBNull.Value. The method returns Nothing when no table is loaded
    ''' or it has no rows, and "" when the lookup throws.
    ''' </summary>
    Public Function ResultsValue(ByVal ColumnRef As Object) As Object
        Dim strColName As String = ""
        Dim lngColOrdinal As Integer = -1

        Try
            ResetErrors(False)

            If IsResultSetLoaded("ResultsValue") = False Then
                Return Nothing
            ElseIf CheckResultSetHasRows("ResultsValue") = False Then
                Return Nothing
            End If

            Select Case TypeName(ColumnRef).ToUpperInvariant()
                Case "STRING", "CHAR"
                    strColName = CStr(ColumnRef)
                Case "INTEGER", "LONG", "SHORT"
                    lngColOrdinal = CInt(ColumnRef)
                Case Else
                    Return ""
            End Select

            Dim obj As Object
            ' An empty column name falls to the ordinal branch with -1, which throws and is
            ' returned as "".
            If strColName <> "" Then
                obj = m_dataTable.Rows(CInt(m_lngCurrentRow))(strColName)
            Else
                obj = m_dataTable.Rows(CInt(m_lngCurrentRow)).Item(lngColOrdinal)
            End If

            Return obj
        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "ResultsValue", 0, ex.Message & " : " & CStr(ColumnRef))
            m_logError.Clear()
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Replaces DBNull with ValueIfNull, or with DefaultCLRValue of the column's DataType.Name (for
    ''' example "Int32") when ValueIfNull is Nothing. Because Nothing selects the type default, a
    ''' caller cannot ask for Nothing as the replacement.
    ''' </summary>
    Public Function ResultsValueNoNull(ByVal ColumnRef As Object, ByVal ValueIfNull As Object) As Object
        Dim strColName As String = ""
        Dim lngColOrdinal As Integer = -1

        Try
            ResetErrors(False)

            If IsResultSetLoaded("ResultsValueNoNull") = False Then
                Return Nothing
            ElseIf CheckResultSetHasRows("ResultsValueNoNull") = False Then
                Return Nothing
            End If

            Dim obj As Object = ResultsValue(ColumnRef)

            If obj Is Nothing OrElse IsDBNull(obj) Then
                ' If Nothing or DBNull - DBNull.Value - check if a non-null value should be returned if DBNull

                If ValueIfNull Is Nothing Then
                    ' If DBNull and ValueIfNull was Nothing - use the default value for the ColumnType

                    Dim colType As DataColumn = m_dataTable.Columns(ColumnRef)
                    obj = DefaultCLRValue(colType.DataType.Name)
                Else
                    ' If DBNull and ValueIfNull was not-Nothing - use the provided ValueIfNull instead

                    obj = ValueIfNull
                End If
            End If

            m_logError.Clear()
            Return obj
        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "ResultsValueNoNull", 0, ex.Message & " : " & CStr(ColumnRef))
            m_logError.Clear()
            Return ""
        End Try
    End Function

    Public Function ResultsValueNoNull(ByVal ColumnRef As Object) As Object
        Return ResultsValueNoNull(ColumnRef, Nothing)
    End Function

    ''' <summary>
    ''' Trace with 3 rows. The first call after a load returns True on row 0, and the next calls
    ''' move to rows 1 and 2. The following call finds 2 + 1 &gt; 2 and returns False, with the
    ''' cursor left on row 2. An empty table always returns False.
    ''' </summary>
    Public Function ResultsMoveNextRow() As Boolean
        Try
            ResetErrors(False)

            If IsResultSetLoaded("ResultsMoveNextRow") = False Then
                Return False
            Else
                With m_dataTable
                    If .Rows.Count > 0 Then
                        If m_blnIsFirstRow Then
                            m_blnIsFirstRow = False
                            m_lngCurrentRow = 0
                            Return True
                        Else
                            If (m_lngCurrentRow + 1) > (m_dataTable.Rows.Count - 1) Then
                                Return False
                            Else
                                m_lngCurrentRow += 1
                                Return True
                            End If
                        End If
                    Else
                        Return False
                    End If
                End With
            End If

        Catch ex As SqlClient.SqlException
            WriteAdoErrors("ResultsMoveNextRow", ex, "")
            m_logError.Clear()
            Return False
        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "ResultsMoveNextRow", 0, ex.Message)
            m_logError.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requires a loaded table with rows. Resetting m_blnIsFirstRow means the following
    ''' ResultsMoveNextRow stays on row 0 instead of moving to row 1.
    ''' </summary>
    Public Function ResultsMoveFirstRow() As Boolean
        If IsResultSetLoaded("ResultsMoveFirstRow") = False Then
            Return False
        ElseIf CheckResultSetHasRows("ResultsMoveFirstRow") = False Then
            Return False
        End If

        m_lngCurrentRow = 0
        m_blnIsFirstRow = True

        Return True
    End Function


    ''' <summary>
    ''' Returns -1 when no table is loaded, which keeps that case apart from a loaded table with 0
    ''' rows.
    ''' </summary>
    Public Function ResultsCount() As Integer
        If IsResultSetLoaded("ResultsCount") = False Then
            Return -1
        Else
            Return m_dataTable.Rows.Count
        End If
    End Function


    '//**********************************************************************
    '// IDisposable implementation
    '//**********************************************************************

    Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
        ' SuppressFinalize follows Dispose(True) because DropResources has already released what a
        ' finalizer would.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


    ''' <summary>
    ''' Only a Disposing call releases resources, and only once. The disposed flag is set in both
    ''' cases, so a later Dispose(True) after Dispose(False) does nothing.
    ''' </summary>
    Public Overloads Sub Dispose(ByVal Disposing As Boolean)
        If Not m_blnIsDisposed Then
            If Disposing Then
                DropResources()
            End If
        End If
        m_blnIsDisposed = True
    End Sub


    Public Sub New()
        Init()
    End Sub


    ''' <summary>
    ''' Init runs before SetConnectionInfo, so the supplied settings are applied on top of the
    ''' defaults.
    ''' </summary>
    Public Sub New(ByVal c As ConnectionInfo)
        Init()
        SetConnectionInfo(c)
    End Sub

    ''' <summary>
    ''' Builds a SQL Server literal from a VB value. Nothing and DBNull become NULL. A String is
    ''' wrapped as N'...' after ReplaceQuotes. A Boolean becomes -1 or 0, and numbers are formatted
    ''' with en-US rules, so 1234.5 becomes 1234.5 with a dot under any current culture. A byte
    ''' array becomes hex, so {1, 171} becomes 0x01AB. Any other type throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Shared Function SQLServerStr(ByVal ValueToFormat As Object) As String
        Dim ci As New CultureInfo("en-US", False)

        If ValueToFormat Is Nothing Then
            Return "NULL"
        ElseIf ValueToFormat Is DBNull.Value Then
            Return "NULL"
        Else
            Dim dtmValue As DateTime

            Select Case TypeName(ValueToFormat).ToUpperInvariant()
                Case "STRING", "CHAR"
                    Return "N'" & ReplaceQuotes(CStr(ValueToFormat)) & "'"
                Case "BOOLEAN"
                    If CBool(ValueToFormat) Then
                        Return "-1"
                    Else
                        Return "0"
                    End If
                Case "INTEGER", "LONG", "SHORT", "BYTE"
                    Return CStr(ValueToFormat)
                Case "SINGLE", "DOUBLE", "CURRENCY", "DECIMAL"
                    ' Single and Double go through CDec, so values beyond Decimal's range throw
                    ' OverflowException.
                    Return CDec(ValueToFormat).ToString(ci.NumberFormat)
                Case "DBNULL", "NOTHING"
                    Return "NULL"
                Case "DATE"
                    dtmValue = CDate(ValueToFormat)
                    ' Years before 1900 are moved to 1900, keeping the month, day and time. A
                    ' 29 February in such a year becomes 28 February, since 1900 is not a leap
                    ' year. Milliseconds are dropped by the format below.
                    If dtmValue.Year > 0 And dtmValue.Year < 1900 Then
                        dtmValue = New DateTime(1900, dtmValue.Month, Math.Min(dtmValue.Day, DateTime.DaysInMonth(1900, dtmValue.Month)), dtmValue.Hour, dtmValue.Minute, dtmValue.Second)
                    End If
                    ' Example: 1850-02-28 10:05:09 gives '02/28/1900 10:05:09'.
                    Return "'" & dtmValue.ToString("MM/dd/yyyy HH:mm:ss", ci.DateTimeFormat) & "'"
                Case "BYTE()"
                    Return "0x" & BitConverter.ToString(DirectCast(ValueToFormat, Byte())).Replace("-", "")
                Case Else
                    Throw New ArgumentOutOfRangeException("ValueToFormat", String.Format("No known conversion exists for type {0}", ValueToFormat.GetType().Name))
            End Select
        End If
    End Function

    ''' <summary>
    ''' Strips the leading N from SQLServerStr's output, so "abc" becomes 'abc' and Nothing becomes
    ''' ''.
    ''' </summary>
    Public Shared Function SqlKeyStr(ByVal key As String) As String
        Return SQLServerStr(If(key Is Nothing, String.Empty, key)).Substring(1)
    End Function

    ''' <summary>
    ''' Returns the log's LogCopy array.
    ''' </summary>
    Public Function GetLogEntryList() As String()
        Return m_logError.LogCopy
    End Function

    ''' <summary>
    ''' The five-string overload reports success as 1, and only that value maps to True.
    ''' </summary>
    Public Function OpenConnection() As Boolean
        Return OpenConnection("", "", "", "", "") = 1
    End Function

    ''' <summary>
    ''' Sets UseINI and AppId before delegating, so the parameterless overload reads its settings
    ''' through the INI path.
    ''' </summary>
    Public Function OpenConnection(ByVal AppId As String) As Boolean
        UseINI = True  ' Force to using the INI file when passed an AppId
        Me.AppId = AppId
        Return OpenConnection()
    End Function

    ''' <summary>
    ''' The engine keeps a clone of info, so later changes to the caller's ConnectionInfo object do
    ''' not reach this engine.
    ''' </summary>
    Public Function OpenConnection(ByVal info As ConnectionInfo) As Boolean
        SetConnectionInfo(DirectCast(info.Clone(), ConnectionInfo))
        Return OpenConnection()
    End Function

End Class
