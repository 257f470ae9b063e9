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
                If resp.ReturnCode = 0 Then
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
                If resp.ReturnCode = 0 AndAlso Not resp.ReturnData Is Nothing AndAlso Not resp.ReturnData.Tables(0) Is Nothing Then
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
                If PerformOperationWithTimeout(m_ConnectionInfo.ConnectionTimeout * 1000, Sub() cnnSQL.Open()) Then
                Else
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

Public Class evtTraceLog
    Private m_strMessage As String = ""
    Private m_strMethod As String = ""
    Private m_strCategory As String = ""

    Public Sub New(ByVal strMessage As String, ByVal strMethod As String, ByVal strCategory As String)
        m_strMessage = strMessage
        m_strMethod = strMethod
        m_strCategory = strCategory
    End Sub

    ''' <summary>
    ''' Holds the SQL text when tracing a statement, and a result or warning message when tracing a
    ''' returned value.
    ''' </summary>
    Public ReadOnly Property Command() As String
        Get
            Return m_strMessage
        End Get
    End Property

    Public ReadOnly Property Method() As String
        Get
            Return m_strMethod
        End Get
    End Property

    Public ReadOnly Property Category() As String
        Get
            Return m_strCategory
        End Get
    End Property
End Class


''' <summary>
''' A single field from a Dc List.
''' </summary>
Public Class DCField
    Private msName As String = ""
    Private mvValue As Object = Nothing
    Private msColumnTypeName As String = ""

    ''' <summary>
    ''' The name of the field.
    ''' </summary>
    Public Property Name() As String
        Get
            Return msName
        End Get
        Friend Set(ByVal Value As String)
            msName = Value
        End Set
    End Property

    ''' <summary>
    ''' The current value of the field.
    ''' </summary>
    Public Property Value() As Object
        Get
            Return mvValue
        End Get
        Friend Set(ByVal Value As Object)
            mvValue = Value
        End Set
    End Property

    ''' <summary>
    ''' The current value of the field. If the value is null, null or an empty string is returned
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ValueNoNull() As Object
        If mvValue Is Nothing Then
            ' The default comes from ColumnTypeName, which DCFields fills from the column's
            ' DataType.Name.
            Return DCEngine.DefaultCLRValue(msColumnTypeName)
        End If
        If IsDBNull(mvValue) Then
            Return DCEngine.DefaultCLRValue(msColumnTypeName)
        End If
        Return mvValue
    End Function

    ''' <summary>
    ''' The current value of the field. If the value is null, then the specified replacement value is returned instead.
    ''' </summary>
    ''' <param name="ValueIfNull">Value to return if value is null.</param>
    ''' <returns>The current value is returned unless the value is null. If the value is null, then the value passed as a parameter is returned.</returns>
    ''' <remarks></remarks>
    Public Function ValueNoNull(ByVal ValueIfNull As Object) As Object
        If mvValue Is Nothing Then
            Return ValueIfNull
        ElseIf IsDBNull(mvValue) Then
            Return ValueIfNull
        Else
            Return mvValue
        End If
    End Function

    ''' <summary>
    ''' The .NET type of the current value of the field.
    ''' </summary>
    ''' <remarks>This is the CLR type of the value, not the column type</remarks>
    Public ReadOnly Property DataTypeName() As String
        Get
            ' This is the type of the current value, so it can change row to row. A null database
            ' value gives DBNULL, and Nothing gives NOTHING.
            Return TypeName(mvValue).ToUpper()
        End Get
    End Property

    ''' <summary>
    ''' SQL column type of column (Only applies to DCLists of type ADO_RowSet)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ColumnTypeName() As String
        Get
            Return msColumnTypeName
        End Get
        Friend Set(ByVal value As String)
            msColumnTypeName = value
        End Set
    End Property

End Class

Public Class DCFields

    Private moParentList As DCList
    Private moParentRow As DCRow
    Private mbParentIsList As Boolean
    Private mbParentIsRow As Boolean
    Private moDataTable As DataTable
    Private maFields() As DCField

    ''' <summary>
    ''' Clearing moDataTable makes SetDataSource re-read the table and re-size the field array on
    ''' next access. NextTable relies on this when it moves to another table.
    ''' </summary>
    Public WriteOnly Property ParentList() As DCList
        Set(ByVal Value As DCList)
            moParentList = Value
            moParentRow = Nothing
            mbParentIsList = True
            mbParentIsRow = False
            moDataTable = Nothing
        End Set
    End Property

    Friend WriteOnly Property ParentRow() As DCRow
        Set(ByVal Value As DCRow)
            moParentList = Nothing
            moParentRow = Value
            mbParentIsList = False
            mbParentIsRow = True
        End Set
    End Property

    ''' <summary>
    ''' Get a field by index.
    ''' </summary>
    ''' <value>A Field Index Number</value>
    ''' <returns>The field requested</returns>
    Default Public ReadOnly Property Field(ByVal index As Integer) As DCField
        Get
            ' Each column's DCField object is created once and reused for every row, and its Value
            ' is overwritten on each access. A DCField a caller kept from an earlier row therefore
            ' shows the row most recently read through this collection.
            SetDataSource()

            Dim oField As New DCField
            Dim nRow As Integer

            Try
                If Not moParentList Is Nothing Then
                    ' A list supplies its current row. A row parent always reads row 0 of its own
                    ' DataTable.
                    nRow = moParentList.CurrentRow
                Else
                    nRow = 0
                End If

                If Not maFields(index) Is Nothing Then
                    'We've already created this field object, so don't recreate it.
                    oField = maFields(index)
                Else
                    'Else need to create new field object
                    With oField
                        .Name = moDataTable.Columns.Item(index).ColumnName
                        .ColumnTypeName = moDataTable.Columns.Item(index).DataType.Name
                    End With
                    'Save field object for future use, so we can retrieve value from saved
                    'object rather than going back to the database each time.
                    maFields(index) = oField
                End If
                oField.Value = moDataTable.Rows.Item(nRow).Item(index)
                Return oField
            Catch
                ' Any failure, such as a bad index or an empty table with no row 0, is rethrown as
                ' this general exception.
                Throw New Exception("Requested Field '" & index & "' or Current Record does not exist")
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Get a field by name.
    ''' </summary>
    ''' <value>A Field Name</value>
    ''' <returns>The field requested.</returns>
    Default Public ReadOnly Property Field(ByVal name As String) As DCField
        Get
            SetDataSource()
            Dim intColIndex As Integer

            intColIndex = moDataTable.Columns.IndexOf(name)
            ' IndexOf returns -1 for an unknown name. The name form is not accepted for missing
            ' columns.
            If intColIndex = -1 Then
                Throw New Exception("Requested Field '" & name & "' does not exist")
            End If

            Return Field(intColIndex)
        End Get
    End Property

    ''' <summary>
    ''' Get a field by field index or field name.
    ''' </summary>
    ''' <value>field index or name.</value>
    ''' <returns>The field requested</returns>
    Default Public ReadOnly Property Field(ByVal index As Object) As DCField
        Get
            SetDataSource()
            ' A numeric string such as "2" is taken as column index 2, so a column whose name is
            ' numeric cannot be reached by name through this overload.
            If IsNumeric(index) Then
                'Get by column index
                Return Field(CInt(index))

            Else
                'Get by column name
                Return Field(index.ToString())
            End If
        End Get
    End Property

    Public ReadOnly Property ContainsField(ByVal Name As String) As Boolean
        Get
            SetDataSource()
            Return moDataTable.Columns.Contains(Name)
        End Get
    End Property

    Private Sub SetDataSource()
        If moDataTable Is Nothing Then
            If Not moParentList Is Nothing Then
                moDataTable = moParentList.DataTable
            Else
                moDataTable = moParentRow.DataTable
            End If
            ' Sized to the current table's column count. Fields cached from a previous table are
            ' discarded.
            ReDim maFields(moDataTable.Columns.Count - 1)
        End If
    End Sub

End Class

''' <summary>
''' A DC List object.
''' </summary>
''' <remarks>This should be created only by the engine - never by consuming code.</remarks>
Public Class DCList
    Implements IDcList
    Implements IDisposable

    Private moDS As DataSet
    Private moFields As DCFields
    Private mbInit As Boolean = False
    ''' <summary>
    ''' Starts at -1 so the first NextTable, run from BaseSet, lands on table 0.
    ''' </summary>
    Private mnTableIndex As Integer = -1
    Private mnRowCount As Integer = 0
    Private mnFieldCount As Integer = 0
    Private mnCurrentRow As Integer = -1
    Private m_blnIsDisposed As Boolean

    Protected Friend Sub New()
        moFields = New DCFields
        moFields.ParentList = Me
    End Sub

    ''' <summary>
    ''' Returns the underlying data as XML
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetXML() As String
        Return moDS.GetXml
    End Function

    ''' <summary>
    ''' Returns the schema of the underlying data as XML Schema
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetXMLSchema() As String
        Return moDS.GetXmlSchema
    End Function

    Protected Friend Property BaseSet() As DataSet
        Get
            Return moDS
        End Get
        Set(ByVal Value As DataSet)
            moDS = Value
            NextTable()
        End Set
    End Property

    ''' <summary>
    ''' Moves to the following table and resets the row to 0 with mbInit set. It throws when no
    ''' table exists at the new index, including a DataSet with no tables.
    ''' </summary>
    Friend Sub NextTable()
        mnTableIndex += 1
        mnRowCount = moDS.Tables.Item(mnTableIndex).Rows.Count
        mnFieldCount = moDS.Tables.Item(mnTableIndex).Columns.Count
        ' Reassigning ParentList drops the DCFields cached table and field objects from the
        ' previous table.
        moFields.ParentList = Me
        mbInit = True
        mnCurrentRow = 0
    End Sub

    ''' <summary>
    ''' Returns the underlying datatable for more functionality/expansion.
    ''' </summary>
    ''' <remarks>In general, this should not be used.</remarks>
    Public ReadOnly Property DataTable() As System.Data.DataTable Implements IDcList.DataTable
        Get
            Return moDS.Tables.Item(mnTableIndex)
        End Get
    End Property

    ''' <summary>
    ''' Returns the current row number in the table. (This is not particularly useful to consuming code.)
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property CurrentRow() As Integer Implements IDcList.CurrentRow
        Get
            Return mnCurrentRow
        End Get
    End Property

    ''' <summary>
    ''' Returns the field collection for the list.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Fields() As DCFields
        Get
            Return moFields
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of rows in the list.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property RowCount() As Integer Implements IDcList.RowCount
        Get
            Return mnRowCount
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of fields per row in the list.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property FieldCount() As Integer Implements IDcList.FieldCount
        Get
            Return mnFieldCount
        End Get
    End Property

    ''' <summary>
    ''' Move to a specific row in the list, or reset the pointer to the beginning of the list.
    ''' </summary>
    ''' <param name="RowIndex">The row to move to.  0 is a valid value.</param>
    ''' <returns>Returns True if successful, false otherwise (Not enough rows, the query returned nothing)</returns>
    ''' <remarks></remarks>
    Public Function MoveTo(ByVal RowIndex As Integer) As Boolean Implements IDcList.MoveTo
        ' Returns False for an empty list or an index past the last row, leaving the position
        ' unchanged.
        If mnRowCount < 1 Then
            Return False
        End If
        If RowIndex >= mnRowCount Then
            Return False
        End If

        ' MoveTo(0) sets mbInit so the next MoveNext stays on row 0. For any other row, the next
        ' MoveNext advances past it.
        If RowIndex = 0 Then
            mbInit = True
        Else
            mbInit = False
        End If
        mnCurrentRow = RowIndex
        MoveTo = True
    End Function

    ''' <summary>
    ''' Move to the next row in the list
    ''' </summary>
    ''' <returns>Returns True if a row exists to move to, </returns>
    ''' <remarks></remarks>
    Public Function MoveNext() As Boolean Implements IDcList.MoveNext
        ' mbInit means the cursor is already on row 0 but the first MoveNext must not advance.
        ' With 3 rows, MoveNext returns True (row 0), True (row 1), True (row 2), then False.
        If mbInit Then
            If mnRowCount < 1 Then
                Return False
            End If
            mbInit = False
            Return True
        Else
            ' At the end of the list MoveNext returns False and the current row stays on the last
            ' row.
            If mnCurrentRow + 1 > (mnRowCount - 1) Then
                Return False
            Else
                mnCurrentRow = mnCurrentRow + 1
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Resets the pointer to the start of the list.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetPointer()
        ' On an empty list this does nothing.
        If mnRowCount > 0 Then
            mnCurrentRow = 0
            mbInit = True
        End If
    End Sub

    Public Function FieldValue(ByVal Index As Object) As Object
        Return Fields(Index).Value
    End Function
    ''' <summary>
    ''' The Integer is passed as Object. Field(Object) then sees it as numeric and looks it up by
    ''' index.
    ''' </summary>
    Private Function IDcList_FieldValue(index As Integer) As Object Implements IDcList.FieldValue
        Return FieldValue(index)
    End Function

    Private Function IDcList_FieldValue(name As String) As Object Implements IDcList.FieldValue
        Return FieldValue(name)
    End Function

    Public Function FieldValueNoNull(ByVal Index As Object) As Object
        Return Fields(Index).ValueNoNull()
    End Function

    Public Function FieldValueNoNull(ByVal Index As Object, ByVal ValueIfNull As Object) As Object
        Return Fields(Index).ValueNoNull(ValueIfNull)
    End Function
    Private Function IDcList_FieldValueNoNull(index As Integer, valueIfNull As Object) As Object Implements IDcList.FieldValueNoNull
        Return FieldValueNoNull(index, valueIfNull)
    End Function

    Private Function IDcList_FieldValueNoNull(name As String, valueIfNull As Object) As Object Implements IDcList.FieldValueNoNull
        Return FieldValueNoNull(name, valueIfNull)
    End Function
    ''' <summary>
    ''' Creates a DCList from a generic IEnumerable. Similar to using ToList().
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="backingData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateFromEnumerable(Of T)(backingData As System.Collections.Generic.IEnumerable(Of T)) As DCList
        ' Columns come from T's public instance properties, and the table is named after T.
        ' DataTable does not accept Nullable(Of ...) column types, so such a property gets a
        ' column of its underlying type, where a null value is DBNull.
        Dim dt As New System.Data.DataTable(GetType(T).Name)
        Dim props As Reflection.PropertyInfo() = GetType(T).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
        For Each prop As Reflection.PropertyInfo In props
            dt.Columns.Add(prop.Name, If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType))
        Next

        For Each item In backingData
            Dim values(props.Length - 1) As Object

            For i As Integer = 0 To props.Length - 1
                ' Column and value order both come from the same props array, so they line up
                ' whatever order GetProperties returns.
                values(i) = props(i).GetValue(item, Nothing)
            Next

            Dim row As System.Data.DataRow = dt.NewRow
            row.ItemArray = values

            dt.Rows.Add(row)
        Next

        Dim ds As New System.Data.DataSet
        ds.Tables.Add(dt)

        Dim newList As New DCList
        ' Positions the new list on its single table at row 0.
        newList.BaseSet = ds

        Return newList
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True) 'Call our Overload
        GC.SuppressFinalize(Me) 'Tell GC to remove us from the finalization queue
    End Sub

    ''' <summary>
    ''' The disposed flag is set even when Disposing is False, but resources are released only on
    ''' the True path. A later call does nothing either way.
    ''' </summary>
    Public Sub Dispose(ByVal Disposing As Boolean)
        If Not m_blnIsDisposed Then
            If Disposing Then
                DisposeResources()
            End If
        End If
        m_blnIsDisposed = True
    End Sub

    Protected Overridable Sub DisposeResources()
        If moDS IsNot Nothing Then
            moDS.Dispose()
        End If
    End Sub
End Class
