' Private helpers of DCEngine that open and repair the SQL Server connection, run SELECT text into
' DataTables and DataSets, and map type names to placeholder values. AutoConnect loads default
' settings and opens the connection. The query helpers call it when no connection is open, then
' bind their command to the shared m_sqlCNN and, when present, the open transaction m_sqlTXN. A
' SqlException is first classified by HandleSQLException; on a network failure,
' ResolveNetworkError waits and reconnects, and only OpenRS retries the query. DropCNN, DropCMD
' and DropRS tear down the shared connection, transaction, command and result table, rolling back
' any open transaction first.
Option Strict Off
Option Explicit On 

Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Text
Imports Calrevel.Data.Provider

Partial Public Class DCEngine
    Implements IDcEngine, IDisposable, ICloneable

#Region "Class Mem Vars"

    'Classic VB type database query variables

    'Misc variables

    'Enterprise library member variables
    ''Indicates the network failure state of the connection engine
    'An array of SQL statements to be executed; used for Execute and then ExecuteBuffer

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Upper-cases the CLR type name and returns a placeholder: "" for string-like and unlisted
    ''' names, False for Boolean, Integer 0 for every numeric name (so "Double" also yields a boxed
    ''' Integer), a year-100 date for date names, and Nothing for "BYTE[]". A Nothing name makes
    ''' ToUpper throw, and the catch returns 0.
    ''' </summary>
    Friend Shared Function DefaultCLRValue(ByRef CLRDataTypeName As String) As Object
        Try
            Select Case CLRDataTypeName.ToUpper()
                Case "STRING", "CHAR"
                    Return ""
                Case "BOOLEAN"
                    Return False
                Case "DECIMAL", "INTEGER", "DOUBLE", "LONG", "SHORT", "SINGLE", "INT16", "INT32", "INT64", "UINT16", "UINT32", "UINT64", "BYTE", "SBYTE", "USHORT"
                    Return 0
                Case "DATE", "DATETIME", "SMALLDATETIME"
                    ' Fixed sentinel date, 1 January of year 100, used wherever a date placeholder
                    ' is needed; the other default helpers return the same value.
                    Return New DateTime(100, 1, 1)
                Case "BYTE[]"
                    Return Nothing
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Chooses the default from the runtime type of the value, as reported by VB's TypeName, not
    ''' from a declared type. A boxed Int32 reports "Integer" and gives 0; DBNull gives Nothing.
    ''' Types not listed, such as Byte, fall to "". A Nothing argument reports "Nothing", which also
    ''' falls to "".
    ''' </summary>
    Private Function DefaultValue(ByRef DataIn As Object) As Object
        Try
            Select Case TypeName(DataIn).ToUpper()
                Case "DBNULL"
                    Return Nothing
                Case "STRING", "CHAR"
                    Return ""
                Case "BOOLEAN"
                    Return False
                Case "DECIMAL", "INTEGER", "DOUBLE", "LONG", "SHORT", "SINGLE"
                    Return 0
                Case "DATE"
                    Return New DateTime(100, 1, 1)
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "DefaultValue", 0, ex.Message)
            m_logError.Clear()
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Same idea keyed on SQL Server type names: character types give "", numeric and money types
    ''' give 0, bit gives False, and datetime types give the sentinel date. Unlisted names such as
    ''' uniqueidentifier fall to "". A Nothing name throws in ToUpper and is logged before returning
    ''' 0.
    ''' </summary>
    Private Function SQLDefaultValue(ByRef SQLTypeName As String) As Object
        Try
            Select Case SQLTypeName.ToUpper()
                Case "CHAR", "VARCHAR", "NVARCHAR", "TEXT", "NCHAR", "NTEXT"
                    Return ""
                Case "INT", "TINYINT", "SMALLINT", "BIGINT", "MONEY", "DECIMAL", "FLOAT", "REAL", "CURRENCY", "SMALLCURRENCY"
                    Return 0
                Case "BIT"
                    Return False
                Case "DATETIME", "SMALLDATETIME"
                    Return New DateTime(100, 1, 1)
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "SQLDefaultValue", 0, ex.Message)
            m_logError.Clear()
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns False at once if default settings cannot be loaded. The separate server, database
    ''' and credential fields are passed when UseINI is set or no connection string is configured.
    ''' Otherwise all five arguments are empty. Success means OpenConnection returned exactly 1.
    ''' </summary>
    Private Function AutoConnect() As Boolean

        Dim intRC As Short
        If Not InitDefaultConnectionSettings() Then Return False
        ' Appending "" makes a Nothing connection string measure as length 0.
        If (m_ConnectionInfo.UseINI Or Len(m_ConnectionInfo.ConnectionString & "") = 0) Then
            intRC = OpenConnection(m_ConnectionInfo.UserId, m_ConnectionInfo.Password, m_strDBDriver, m_ConnectionInfo.Server, m_ConnectionInfo.Database)
        Else
            intRC = OpenConnection("", "", "", "", "")
        End If
        Return intRC = 1
    End Function
    ''' -----------------------------------------------------------------------------
    ''' <summary>Build a connection string</summary>
    ''' <param name="Server">Database server instance</param>
    ''' <param name="DB">Database to be connected to</param>
    ''' <param name="UserID">SQL Login or user name for SQL Server</param>
    ''' <param name="Pwd">Password that goes with UserID</param>
    ''' <returns>ConnectString of type String that may be submitted to connection pool</returns>
    ''' -----------------------------------------------------------------------------
    Private Function BuildConnectString(ByVal Server As String, ByVal DB As String, ByVal UserID As String, ByVal Pwd As String, ByVal ConnectTimeOut As Integer, ByVal IntegratedSecurity As Boolean) As String
        ' Joins key=value pairs, each ending in a semicolon. With integrated security, User Id and
        ' Password are omitted entirely. Example: Server "S1", DB "D", timeout 15, integrated
        ' gives "Server=S1;Database=D;Connect Timeout=15;Persist Security Info=False;Application
        ' Name=…;Workstation ID=<machine>;Integrated Security=SSPI;".
        Dim sb As New StringBuilder
        With sb
            .Append("Server=" & Server & ";")
            .Append("Database=" & DB & ";")
            .Append("Connect Timeout=" & ConnectTimeOut & ";")
            .Append("Persist Security Info=False;")
            .Append("Application Name=" & m_ConnectionInfo.DBAppId & ";")
            .Append("Workstation ID=" & System.Environment.MachineName.ToString() & ";")
            If IntegratedSecurity Then
                .Append("Integrated Security=SSPI;")
            Else
                .Append("User Id=" & UserID & ";")
                .Append("Password=" & Pwd & ";")
            End If
            ' A pool size of -1 leaves Max Pool Size out, so the client library default applies.
            If m_ConnectionInfo.MaxConnectionPoolSize <> -1 Then
                .Append("Max Pool Size=" & m_ConnectionInfo.MaxConnectionPoolSize & ";")
            End If
        End With
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Provider mode skips this and reports success. Otherwise a live connection is required, and
    ''' the SET ARITHABORT OFF statement applies to that session. After a network failure, success
    ''' is reported once ResolveNetworkError reconnects. The Finally disposes the temporary command
    ''' on every path.
    ''' </summary>
    Private Function SetSQLServerBehaviour() As Boolean

        Dim sqlCMD As SqlClient.SqlCommand = Nothing
        If m_ConnectionInfo.UseProvider Then Return True
        If Not IsConnected Then Return False
        Try
            sqlCMD = InitCMD(CommandType.Text)
            If sqlCMD Is Nothing Then Return False
            sqlCMD.CommandText = "SET ARITHABORT OFF"
            sqlCMD.ExecuteNonQuery()
            Return True
        Catch objADOError As SqlClient.SqlException
            HandleSQLException(objADOError, DeadlockError, TimeoutError)
            If NetworkFailure Then
                If ResolveNetworkError() Then Return True
            End If
            m_logError.Add(ERR_SOURCE, "SetSQLServerBehaviour", 0, "Network Error - Unable to Set Behaviour")
            WriteAdoErrors("SetSQLServerBehaviour", objADOError, If(sqlCMD IsNot Nothing, sqlCMD.CommandText, ""))
            Return False
        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "SetSQLServerBehaviour", 0, ex.Message)
            Return False
        Finally
            If sqlCMD IsNot Nothing Then sqlCMD.Dispose()
            m_logError.Clear()
        End Try
    End Function
    ''' <summary>
    ''' Sleeps for the given seconds, converted to milliseconds; 0 is raised to 1 second, and 0.5
    ''' sleeps 500 ms.
    ''' </summary>
    Private Function Delay(ByVal WaitSecs As Single) As Boolean
        If WaitSecs = 0 Then WaitSecs = 1
        Threading.Thread.Sleep(WaitSecs * 1000)
    End Function
    Private Function ResolveNetworkError() As Boolean
        'This method will wait for one second and then attempt to re-establish
        'a network connection.  If the network connection is reestablished then
        'the calling procedure is requested to retry its operation.

        Delay(1)
        ' Provider mode retries with the configured connection timeout and clears the failure flag
        ' on success. The direct path retries with a 2-second argument and then also needs
        ' AutoConnect to succeed. Any failure, including an exception, marks a general network
        ' failure.
        If m_ConnectionInfo.UseProvider Then
            If RetryBrokenConnection(m_ConnectionInfo.ConnectionTimeout) Then
                SetNetworkFailState(False, NetworkErrorType.NoErrors)
                Return True
            Else
                Return False
            End If
        Else
            Try
                m_logError.Add(ERR_SOURCE, "ResolveNetworkError", 0, "Network Error - Attempting Reconnect")
                If RetryBrokenConnection(2) Then
                    If Not AutoConnect() Then
                        m_logError.Add(ERR_SOURCE, "ResolveNetworkError", 0, "Network Reconnect Failed - Aborting")
                        SetNetworkFailState(True, NetworkErrorType.General)
                        Return False
                    Else
                        m_logError.Add(ERR_SOURCE, "ResolveNetworkError", 0, "Network Reconnect Succeeded - Resuming Calling Program")
                        Return True
                    End If
                Else
                    m_logError.Add(ERR_SOURCE, "ResolveNetworkError", 0, "Network Reconnect Failed - Aborting")
                    SetNetworkFailState(True, NetworkErrorType.General)
                    Return False
                End If

            Catch
                SetNetworkFailState(True, NetworkErrorType.General)
                Return False
            Finally
                m_logError.Clear()
            End Try
        End If
    End Function

    ''' <summary>
    ''' The flag is stored first so the NetworkFailure check below sees the new state. A failure is
    ''' never stored as NoErrors: it is upgraded to General and the DB error type becomes
    ''' NetworkError. Clearing resets only the network error type and leaves m_DBErrorType
    ''' unchanged.
    ''' </summary>
    Private Sub SetNetworkFailState(ByVal isNetworkError As Boolean, ByVal errorType As NetworkErrorType)
        m_blnIsNetworkFailure = isNetworkError
        If NetworkFailure Then
            m_NetworkErrorType = errorType
            If errorType = NetworkErrorType.NoErrors Then errorType = NetworkErrorType.General
            m_NetworkErrorType = errorType
            m_DBErrorType = DBErrorType.NetworkError
        Else
            m_NetworkErrorType = NetworkErrorType.NoErrors
        End If
    End Sub

    ''' <summary>
    ''' Resets the row cursor to the first row, then rolls back and disposes any transaction before
    ''' closing the connection. Errors from either step are swallowed so teardown always continues.
    ''' The connection field is nulled in the Finally even when Close throws, and the data provider
    ''' is disposed last.
    ''' </summary>
    Private Sub DropCNN()

        If m_dataTable IsNot Nothing Then
            m_dataTable = Nothing
        End If
        m_blnIsFirstRow = True : m_lngCurrentRow = 0
        If m_sqlTXN IsNot Nothing Then
            Try : m_sqlTXN.Rollback() : m_sqlTXN.Dispose()
            Catch : End Try
            m_sqlTXN = Nothing
        End If
        If m_sqlCNN IsNot Nothing Then
            Try : m_sqlCNN.Close() : m_sqlCNN.Dispose()
            Catch : Finally : m_sqlCNN = Nothing
            End Try
        End If
        If m_dataProvider IsNot Nothing Then
            m_dataProvider.Dispose()
            m_dataProvider = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Rollback errors are ignored, but the transaction is still disposed and cleared, followed by
    ''' the command.
    ''' </summary>
    Private Sub DropCMD()

        If m_sqlTXN IsNot Nothing Then
            Try : m_sqlTXN.Rollback() : Catch : End Try
            m_sqlTXN.Dispose() : m_sqlTXN = Nothing
        End If
        If m_sqlCMD IsNot Nothing Then
            m_sqlCMD.Dispose()
            m_sqlCMD = Nothing
        End If
    End Sub
    ''' -----------------------------------------------------------------------------
    ''' <summary>releases the result table for subsequent DB activity</summary>
    ''' -----------------------------------------------------------------------------
    Private Sub DropRS()

        ' Disposes the shared result table so OpenRS can replace it without holding the previous
        ' rows.
        If m_dataTable IsNot Nothing Then
            m_dataTable.Dispose()
            m_dataTable = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Fills a new standalone table without touching m_dataTable or the row cursor, and joins the
    ''' current transaction if one is open. Every failure returns Nothing, so callers must test for
    ''' it. A network failure drops the connection so a later call starts fresh, with no retry here.
    ''' </summary>
    Private Function InitPrivateTable(ByVal SQLString As String) As DataTable

        Dim cmd As SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter
        Dim dt As New DataTable
        cmd = New SqlClient.SqlCommand
        da = New SqlClient.SqlDataAdapter

        Try
            If Not IsConnected Then
                If Not AutoConnect() Then Return Nothing
            End If
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SQLString
            cmd.Connection = m_sqlCNN
            If m_sqlTXN IsNot Nothing Then cmd.Transaction = m_sqlTXN
            cmd.CommandTimeout = m_ConnectionInfo.QueryTimeout
            da.SelectCommand = cmd
            da.Fill(dt)
            Return dt
        Catch objADOError As SqlClient.SqlException
            HandleSQLException(objADOError, DeadlockError, TimeoutError)
            If NetworkFailure Then
                m_logError.Add(ERR_SOURCE, "InitPrivateTable", 0, "Network Failure")
                DropCNN()
            End If
            WriteAdoErrors("InitPrivateTable", objADOError, SQLString)
            Return Nothing
        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "InitPrivateTable", 0, ex.Message)
            Return Nothing
        Finally
            cmd.Dispose() : da.Dispose()
            m_logError.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Like InitPrivateTable, but fills a DataSet, so a batch that returns several result sets
    ''' yields one table per set. Unlike InitPrivateTable, a SqlException is only logged: it is not
    ''' classified and the connection is not dropped.
    ''' </summary>
    Private Function InitPrivateDataset(ByVal SQLString As String) As DataSet

        Dim cmd As SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        cmd = New SqlClient.SqlCommand
        da = New SqlClient.SqlDataAdapter

        Try
            If Not IsConnected Then
                If Not AutoConnect() Then Return Nothing
            End If
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SQLString
            cmd.Connection = m_sqlCNN
            If m_sqlTXN IsNot Nothing Then cmd.Transaction = m_sqlTXN
            cmd.CommandTimeout = m_ConnectionInfo.QueryTimeout
            da.SelectCommand = cmd
            da.Fill(ds)
            Return ds
        Catch objADOError As SqlClient.SqlException
            WriteAdoErrors("InitPrivateDataset", objADOError, cmd.CommandText)
            Return Nothing
        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "InitPrivateDataset", 0, ex.Message)
            Return Nothing
        Finally
            cmd.Dispose() : da.Dispose()
            m_logError.Clear()
        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>Opens a Resultset</summary>
    ''' <returns>Boolean - Success state of Resultset open request</returns>
    ''' -----------------------------------------------------------------------------
    Private Function OpenRS(ByRef strSQL As String) As Boolean


        Dim da As New SqlClient.SqlDataAdapter()
        Dim dbcmd As New SqlClient.SqlCommand

        ' The trace event fires before any connection attempt, so the SQL is logged even if
        ' connecting fails.
        If m_blnEnableTraceLogEvents Then RaiseEvent TraceLogEvent(Me, New evtTraceLog("OpenRS : " & strSQL, "openrs", "OPENRS"))

        Try
            If Not IsConnected Then
                If Not AutoConnect() Then Return False
            End If

            ' The previous result table is released before the new fill, so after a failure
            ' m_dataTable holds no stale rows from the last query.
            DropRS()

            With dbcmd
                .CommandTimeout = m_ConnectionInfo.QueryTimeout
                .CommandType = CommandType.Text
                .CommandText = strSQL

                'set active connection
                .Connection = m_sqlCNN
                If m_sqlTXN IsNot Nothing Then .Transaction = m_sqlTXN
            End With
            m_dataTable = New DataTable
            da.SelectCommand = dbcmd
            da.Fill(m_dataTable)

            'Note that you can assign this Data Source to any .NET object that uses the IList interface such as combo & list boxes

            m_blnIsFirstRow = True 'Initialize an indicator that signals the first row
            ' Resetting the cursor here ties the new m_dataTable to row 0 and the first-row flag,
            ' which row-reading code relies on.
            m_lngCurrentRow = 0   'Initialize the current row variable for the resultset
            Return True
        Catch objADOError As SqlClient.SqlException
            HandleSQLException(objADOError, DeadlockError, TimeoutError)
            If NetworkFailure Then
                ' The query is retried only outside a transaction, since a reconnected session
                ' cannot continue the old transaction. Retrying is recursive and stops when the
                ' query succeeds or ResolveNetworkError returns False, and each attempt waits at
                ' least one second. Inside a transaction, DropCMD and DropCNN roll back and
                ' discard everything instead.
                If m_sqlTXN Is Nothing Then
                    If ResolveNetworkError() Then Return OpenRS(strSQL) 'Network connection re-established - resume
                Else
                    m_logError.Add(ERR_SOURCE, "OpenRS", 0, "Network Error Opening Resultset - " & strSQL & ".  In Transaction therefore Aborting.")
                    DropCMD() : DropCNN() 'Close down the transaction
                End If
            End If
            WriteAdoErrors("OpenRS", objADOError, dbcmd.CommandText)
            Return False
        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "OpenRS", 0, ex.Message)
            Return False
        Finally
            dbcmd.Dispose() : da.Dispose()
            m_logError.Clear()
        End Try

    End Function
    ''' -----------------------------------------------------------------------------
    ''' <summary>Returns the Server name or server instance Network computer name</summary>
    ''' <returns>String - Network name of the connected server instance</returns>
    ''' -----------------------------------------------------------------------------

    Public Function GetServerNetworkName() As String

        ' @@ServerName returns "host\instance" for a named instance, and only the host part is
        ' kept. For "DBHOST\SQL01", InStr gives 7 and Left(…, 6) returns "DBHOST". An empty result
        ' throws an ApplicationException instead of returning "".
        Dim strSQL As String = ""
        Dim i As Short = 0
        Dim strServerName As String = ""
        strSQL = "SELECT @@ServerName As Srvr"
        strServerName = CType(GetValueNoNull(strSQL, ServerName), String)
        If strServerName = "" Then Throw New ApplicationException( _
                    "The application database connection could not be established or the Server Name property is unavailable.")
        i = InStr(strServerName, "\")
        If i > 0 Then strServerName = Left(strServerName, i - 1)
        Return strServerName

    End Function
    ''' <summary>
    ''' Scans backward for the last backslash and returns everything up to and including it.
    ''' "C:\app\cfg.ini" gives "C:\app\"; a name with no backslash gives "".
    ''' </summary>
    Private Function GetParentDir(ByVal FileName As String) As String
        Dim i As Integer
        Dim strParent As String = ""
        For i = Len(FileName) To 1 Step -1
            If Mid(FileName, i, 1) = "\" Then
                strParent = Mid(FileName, 1, i)
                Exit For
            End If
        Next
        Return strParent
    End Function

    ''' <summary>
    ''' Writes the whole execute buffer as one log entry under the caller's method name, with one
    ''' numbered line per statement in buffer order. An empty buffer logs the header alone.
    ''' </summary>
    Private Sub LogBufferContent(ByVal METHOD As String)
        Dim i As Long
        Dim sb As New Text.StringBuilder
        For i = 0 To m_arrlistExecBufferSQLStmts.Count - 1
            sb.Append("  Buffer Item: " & i & ":  " & m_arrlistExecBufferSQLStmts(CInt(i)) & NEW_LINE)
        Next
        m_logError.Add(ERR_SOURCE, METHOD, 0, "Complete Exec Buffer Contents Follows: " & NEW_LINE & sb.ToString)
    End Sub
    ''' <summary>
    ''' Parameterless overload that stores a new stored-procedure command from the CommandType
    ''' overload in m_sqlCMD. It reports False if that overload returns Nothing or throws.
    ''' </summary>
    Private Function InitCMD() As Boolean

        Dim ex As Exception

        Try
            m_sqlCMD = InitCMD(CommandType.StoredProcedure)
            If m_sqlCMD Is Nothing Then Return False
            Return True
        Catch ex
            m_logError.Add(ERR_SOURCE, "InitCMD", 0, ex.Message)
            m_logError.Clear()
            Return False
        End Try

    End Function

#End Region

End Class
