Imports System.Data.SqlClient
Imports System.Threading
Imports System.IO
Imports Calrevel.Data.Caching

Partial Public Class DCEngine
    Implements IDcEngine, IDisposable, ICloneable

    'define the error source for this class

#Region "Exposed Functions"
    ''' <summary>
    ''' Rollback the current transaction
    ''' </summary>
    ''' <remarks>
    ''' If the connection was open, a rollback was attempted and the transaction was
    ''' no longer valid then the function will return true, if the connection has been lost then it will
    ''' attempt a reconnect and return true.
    ''' </remarks>
    Public Function RollBackTransaction() As Boolean

        Dim objResponse As Provider.Response
        If m_ConnectionInfo.UseProvider Then
            Try
                If Not InitProvider() Then Return False
                objResponse = m_dataProvider.InvokeCommand(m_ConnectionInfo.ProviderInfo, "ROLLBACKTRANSACTION")
                If objResponse.ReturnCode = Provider.ReturnCodes.NoError Then
                    Return True
                Else
                    HandleProviderErrors(objResponse, DeadlockError, TimeoutError)
                    WriteProviderErrors(objResponse, "RollBackTransaction")
                    Return False
                End If
            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, "RollBackTransaction", 0, ex.Message)
                Return False
            Finally
                m_logError.Clear()
            End Try
        Else
            Try
                If Not IsConnected Then
                    AutoConnect()
                    'if the transaction has already been rolled back
                    'don't throw an error, just tell the user that a rollback was successfull
                    Return True
                End If

                If m_sqlTXN Is Nothing Then
                    Return True
                Else
                    m_sqlTXN.Rollback()
                    m_sqlTXN = Nothing
                    Return True
                End If
            Catch oSQLEx As SqlException
                HandleSQLException(oSQLEx, DeadlockError, TimeoutError)
                If NetworkFailure Then
                    DropCNN()
                    Return False
                End If
                'Write errors if we get a SQLException and return
                WriteAdoErrors("RollBackTransaction", oSQLEx, "")
                Return False

            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, "RollBackTransaction", 0, ex.Message)
                Return False
            Finally
                'Clear the Error
                m_logError.Clear()
            End Try
        End If
    End Function

    Public Function ExecBufferGet() As System.Collections.ArrayList
        Try

            If m_arrlistExecBufferSQLStmts Is Nothing Then
                m_logError.Add(ERR_SOURCE, "ExecBufferGet", 0,
                            "ExecBuffer List not Initialised")
                m_logError.Clear()
            Else
                Return m_arrlistExecBufferSQLStmts
            End If

            'list not initialised yet - return nothing
            Return Nothing

        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "ExecBufferGet", 0, "Unexpected Error: " & ex.Message)
            m_logError.Clear()
            Return Nothing
        End Try
    End Function


    Public Function ExecBufferSet(Buffer As System.Collections.ArrayList) As Boolean
        Try

            If Buffer Is Nothing Then
                Exit Try
            Else
                ' Set the list
                m_arrlistExecBufferSQLStmts = Buffer
                Return True
            End If

        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "ExecBufferSet", 0, "Unexpected Error: " & ex.Message)
            m_logError.Clear()
        End Try

    End Function

    Public Property TimeoutError As Boolean
        Get
            Return m_blnIsTimeoutError
        End Get
        Private Set(value As Boolean)
            m_blnIsTimeoutError = value
        End Set
    End Property

    Public Property WorkDisconnected As Boolean
        Get
            Return m_blnWorkDisconnected
        End Get
        Set(Value As Boolean)
            m_blnWorkDisconnected = Value
        End Set
    End Property

#End Region

#Region "Promoted Methods/Functions"

    Public Function RetryBrokenConnection(TimeoutSecs As Integer) As Boolean

        If m_ConnectionInfo.UseProvider Then
            Dim oldNetErrorType = NetworkErrorType
            If Not InitProvider() Then Return False
            Dim objResponse As Provider.Response
            objResponse = m_dataProvider.RetryBrokenConnection(m_ConnectionInfo.ProviderInfo, TimeoutSecs)
            If objResponse.ReturnCode = Provider.ReturnCodes.NoError Then
                ResetErrors(True)
                Return True
            Else
                SetNetworkFailState(True, oldNetErrorType)
                Return False
            End If
        Else
            Dim strCNN As String = BuildConnectString(m_ConnectionInfo.Server, m_ConnectionInfo.Database,
                                                      m_ConnectionInfo.UserId, m_ConnectionInfo.Password,
                                                      TimeoutSecs, m_ConnectionInfo.IntegratedSecurity)
            Try
                If m_sqlCNN IsNot Nothing Then m_sqlCNN.Dispose()
                m_sqlCNN = New SqlConnection
                m_sqlCNN.ConnectionString = strCNN
                If Not PerformOperationWithTimeout(TimeoutSecs * 1000, Sub() m_sqlCNN.Open()) Then Throw New Exception
                ResetErrors(True)
                Return True
            Catch x As Exception
                m_sqlCNN = Nothing
                SetNetworkFailState(True, NetworkErrorType.General)
                Return False
            End Try

        End If

    End Function

    ''' <summary>
    ''' Opens m_sqlCNN; OpenConnection runs it through PerformOperationWithTimeout.
    ''' </summary>
    Private Sub OpenCNN()
        m_sqlCNN.Open()
    End Sub

    Private Function PerformOperationWithTimeout(timeoutMilliseconds As Integer, operation As [Delegate]) As Boolean
        Dim anExceptionOccured As Exception
        Dim operationExecuted As Boolean = False
        If (timeoutMilliseconds < 0) Then
            timeoutMilliseconds = 15000
        End If
        ' the operation will be removed from the calling thread and started as a worker thread
        Dim workerStart As New ThreadStart(
            Sub()
                ' perform an operation
                Try
                    operation.DynamicInvoke()
                    operationExecuted = True
                Catch x As Exception
                    ' may be runtime error during communication; DynamicInvoke wraps it
                    anExceptionOccured = If(TypeOf x Is Reflection.TargetInvocationException, x.InnerException, x)
                End Try
            End Sub)
        Dim workerThread As New Thread(workerStart)
        ' working thread is marked as 'background', so it does not keep the process alive if it didn't return after the timeout
        workerThread.IsBackground = True
        ' start working thread, so the operation is done in the backgroud
        workerThread.Start()
        ' wait if operation is performed inside timeout
        workerThread.Join(timeoutMilliseconds)
        If Not operationExecuted AndAlso Not anExceptionOccured Is Nothing Then
            'an error occured inside operation
            ' forward real exception, so soon we know our problem
            Throw anExceptionOccured
        End If
        ' Return False if the operation did not finish within the timeout
        Return operationExecuted
    End Function

    ''' <summary>
    ''' Open a cached Disconnected Recordset from a File created by DataWork.PersistResultSet()
    ''' The caller must create a fresh instance of the DCRecordset object each time they
    ''' retrieve a Cached DC RS.
    ''' </summary>
    ''' <param name="FileName"></param>
    Private Function OpenRsFromFile(FileName As String) As Boolean

        Dim stream As FileStream = Nothing
        Try
            'Re-init the private table.
            m_dataTable = New System.Data.DataTable
            m_dataTable.TableName = "d"

            'Check the file exists
            If Not System.IO.File.Exists(FileName) Then
                m_logError.Add(ERR_SOURCE, "OpenRsFromFile", 0,
                   "Requested RS File does not exist: " & FileName)
                Return False
            End If

            m_dataTable.RemotingFormat = SerializationFormat.Binary

            'Set up a stream and load the datatable (with its schema) from the file
            stream = New FileStream(FileName, FileMode.Open)
            m_dataTable.ReadXml(stream)
            m_blnIsFirstRow = True
            m_lngCurrentRow = 0
            Return True
        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "OpenRsFromFile", 0, "Error Opening Resultset from File - " & FileName)
            m_logError.Add(ERR_SOURCE, "OpenRsFromFile", 0, ex.Message)
            m_logError.Clear()
            ' Return false if an exception occurs
            Return False
        Finally
            If stream IsNot Nothing Then
                stream.Close()
                stream = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' This function persists the current resultset to a file so that it
    ''' can be used later by any object by using PerformOpen(ResultSet,Filename)
    ''' </summary>
    ''' <param name="FileName">The full path name to save the Recordset to</param>
    ''' <remarks>The Filename passed to this function must be unique in the current
    ''' application as PeristResultSet() has no way of knowing whether or not another
    ''' object has already persisted it and hence can overwrite existing files
    ''' </remarks>
    Public Function PersistResultSet(FileName As String) As Boolean

        Dim stream As FileStream = Nothing

        Try
            If m_dataTable Is Nothing Then
                Return False
            End If

            'Make sure the supplied File is available for use
            If Not CheckRSFile(FileName) Then
                Return False
            End If

            m_dataTable.TableName = "d"
            If m_dataTable.DataSet IsNot Nothing Then
                m_dataTable.DataSet.RemotingFormat = SerializationFormat.Binary
            End If
            m_dataTable.RemotingFormat = SerializationFormat.Binary

            'Set up a stream and persist the current table (with its schema) to the file
            stream = New FileStream(FileName, FileMode.Create)
            m_dataTable.WriteXml(stream, XmlWriteMode.WriteSchema)
            Return True
        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "PersistResultSet", 0, "File: " & FileName & " " & ex.Message)
            m_logError.Clear()
            Return False
        Finally
            If stream IsNot Nothing Then
                stream.Close()
                stream = Nothing
            End If
        End Try
    End Function

    Private Function CheckRSFile(FileName As String) As Boolean

        CheckRSFile = False

        Try
            Dim strParentDir As String
            strParentDir = GetParentDir(FileName)
            If Not IO.Directory.Exists(strParentDir) Then
                If Mid(strParentDir, Len(strParentDir) - 1, 1) <> ":" Then
                    IO.Directory.CreateDirectory(strParentDir)
                End If
            End If

            If IO.File.Exists(FileName) Then
                'Delete the file to re-create it
                IO.File.Delete(FileName)
            End If

            CheckRSFile = True
        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "CheckRSFile", 0, ex.Message)
            m_logError.Clear()
        End Try

    End Function
#End Region

#Region "Get Method Functions"

    ''' <summary>
    ''' Same as GetList() but this function populates an Array of Objects
    ''' rather than a DC List object. The array has one column per field
    ''' and one row per record, both starting at zero. This function is therefore useful for getting a simple
    ''' range of values / vector
    ''' </summary>
    ''' <param name="strSQL">A SQL Select statement</param>
    ''' <param name="arrList">An Array of Objects</param>
    ''' <returns>True - RS Opened, arrList contains the returned data
    ''' False - RS not Opened (no data or Error) - check ErrorLog object within DataWork</returns>
    Public Function GetArray(strSQL As String, ByRef arrList As Object) As Boolean

        Dim objLocalList As DCList = Nothing

        arrList = Nothing

        Try

            If GetList(strSQL, objLocalList) = False Then
                Return False
            End If

            arrList = New Object(objLocalList.FieldCount - 1, objLocalList.RowCount - 1) {}

            Dim datarowno As Integer = 0
            While objLocalList.MoveNext()
                For I As Integer = 0 To objLocalList.FieldCount - 1
                    arrList(I, datarowno) = objLocalList.FieldValue(I)
                Next
                datarowno = datarowno + 1
            End While

            Return True

        Finally
            If Not (objLocalList Is Nothing) Then
                objLocalList.Dispose()
                objLocalList = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' This function opens a Resultset for the supplied SQL select statement and populates a
    ''' local DCList object ready for reading.
    ''' The .CurrentFieldValue and .ItemArray properties in the DCList
    ''' are therefore ideal for array based processing.
    ''' </summary>
    ''' <param name="SQLStatement">Valid SQL statement (select statement)</param>
    ''' <param name="DataList">Contains the returned DCList object</param>
    ''' <returns>TRUE - Resultset opened
    ''' FALSE - No data or SQL error - check the associated ErrorLog</returns>
    Public Function GetList(SQLStatement As String, ByRef DataList As DCList) As Boolean
        Return GetList_Impl(SQLStatement, DataList, Nothing)
    End Function

    ''' <summary>
    ''' This function opens a Resultset for the supplied SQL select statement and populates a
    ''' local DCList object ready for reading, using the supplied cache profile.
    ''' The .CurrentFieldValue and .ItemArray properties in the DCList
    ''' are therefore ideal for array based processing.
    ''' </summary>
    ''' <param name="SQLStatement">Valid SQL statement (select statement)</param>
    ''' <param name="DataList">Contains the returned DCList object</param>
    ''' <param name="cacheProfile"></param>
    ''' <returns>TRUE - Resultset opened
    ''' FALSE - No data or SQL error - check the associated ErrorLog</returns>
    Public Function GetList(SQLStatement As String, ByRef DataList As DCList, cacheProfile As CacheProfile) As Boolean
        Return GetList_Impl(SQLStatement, DataList, cacheProfile)
    End Function

    Public Function GetList(StoredProcedureName As String, ByRef Parameters As DCProcedureParam(), ByRef DataList As DCList) As Boolean
        ' Initialise variables
        Dim objCMD As SqlCommand
        Dim oDa As SqlDataAdapter
        Dim ds As New DataSet
        Dim strParamName As String = ""

        ResetErrors(True)

        If m_blnEnableTraceLogEvents Then
            RaiseEvent TraceLogEvent(Me, New evtTraceLog(StoredProcedureName, "GetListProcedure", "GetListProcedure"))
        End If

        ' Execute stored procedure with output parameters
        If m_ConnectionInfo.UseProvider Then
            Try
                ' Verify the connection is Open
                If Not InitProvider() Then Return False

                Dim objResponse As Provider.Response
                objResponse = m_dataProvider.GetListProcedure(m_ConnectionInfo.ProviderInfo, StoredProcedureName, ConvertToProviderParams(Parameters))
                If objResponse.ReturnCode = Provider.ReturnCodes.NoError Then
                    If Not objResponse.NamedParams Is Nothing Then
                        Parameters = ConvertFromProviderParams(objResponse.NamedParams)
                    End If
                    If Not objResponse.ReturnData Is Nothing AndAlso objResponse.ReturnData.Tables.Count > 0 Then
                        DataList = New DCList
                        DataList.BaseSet = objResponse.ReturnData
                    End If
                    Return True
                Else
                    HandleProviderErrors(objResponse, DeadlockError, TimeoutError)
                    WriteProviderErrors(objResponse, "GetListProcedure")
                    Return False
                End If

            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, "GetListProcedure", 0, ex.Message)
                Return False
            Finally
                ' Clear the Error
                m_logError.Clear()
            End Try
        Else
            Try
                'verify the connection is Open
                If Not IsConnected() Then
                    AutoConnect()
                End If

                'Create the initialised SPROC command object from the Stored Procedure Name and Parameters array provided by client
                objCMD = InitStoredProcCmd(StoredProcedureName, Parameters)

                ' Fill the data so that return parameters are retrieved correctly
                oDa = New SqlDataAdapter
                oDa.SelectCommand = objCMD
                oDa.Fill(ds)

                'verify we have a filled RS object
                If ds Is Nothing Then
                    Return False
                End If

                ' Set the DataList; a procedure that gives only output values has no table for it
                If ds.Tables.Count > 0 Then
                    DataList = New DCList
                    DataList.BaseSet = ds

                    m_intExecRowsAffected = ds.Tables(0).Rows.Count
                End If

                ' Include any output parameters from SPROC in the collection
                If Not Parameters Is Nothing Then

                    For Each arrParam As DCProcedureParam In Parameters
                        If Not arrParam Is Nothing Then
                            strParamName = arrParam.Name

                            'make sure param name is preceded with an @ symbol
                            If Not strParamName.StartsWith("@") Then
                                strParamName = "@" & strParamName
                            End If

                            ' If the stored procedure returned the value in the object replace the supplied value
                            If objCMD.Parameters.Contains(strParamName) Then
                                arrParam.Value = objCMD.Parameters.Item(strParamName).Value
                            End If
                        End If
                    Next
                End If

                Return True

            Catch oSQLEx As SqlException
                HandleSQLException(oSQLEx, DeadlockError, TimeoutError)
                If NetworkFailure Then
                    m_logError.Add(ERR_SOURCE, "GetListProcedure", 0, "Network Failure")
                    DropCNN()
                End If
                'Write errors if we get a SQLException and return
                WriteAdoErrors("GetListProcedure", oSQLEx, StoredProcedureName)
                Return False

            Catch oEx As Exception
                m_logError.Add(ERR_SOURCE, "GetListProcedure", 0, oEx.Message)
                Return False
            Finally
                ' Clear the Error
                m_logError.Clear()
            End Try
        End If
    End Function

    ''' <summary>
    ''' This function populates a local DCList object ready for reading from XML.
    ''' The XML Schema and XML Content can be for any number of tables.
    ''' </summary>
    ''' <param name="XMLSchema">Valid XML schema of the data to be opened</param>
    ''' <param name="XMLContent">Valid XML data to be opened across a 1-n tables described in the schema</param>
    ''' <param name="DataList">DataList that is populated with the contents of the XMLContent parameter. Contains returned DCList object</param>
    ''' <returns>True - Resultset opened
    ''' False - No data or error</returns>
    Public Function GetList(XMLSchema As String, XMLContent As String, ByRef DataList As DCList) As Boolean

        Dim objRS As DataSet = New DataSet
        Dim objTRDR As System.IO.TextReader = New System.IO.StringReader(XMLSchema)

        ResetErrors(True)

        Try

            ' read the xml schema into the dataset
            objRS.ReadXmlSchema(objTRDR)
            objTRDR = New System.IO.StringReader(XMLContent)
            'read in the data
            objRS.ReadXml(objTRDR)
            ' Verify data was retrieved
            If objRS Is Nothing Then
                Return False
            End If

            ' Create the DCList 
            Dim objList As New DCList
            objList.BaseSet = objRS

            ' Set the parent DataGet list 
            DataList = objList

            Return True

        Catch oSQLEx As SqlException
            HandleSQLException(oSQLEx, DeadlockError, TimeoutError)
            If NetworkFailure Then
                m_logError.Add(ERR_SOURCE, "GetListFromXML", 0, "Network Failure")
                DropCNN()
            End If
            'Write errors if we get a SQLException and return
            WriteAdoErrors("GetListFromXML", oSQLEx, "")
            Return False
        Catch oEx As Exception
            m_logError.Add(ERR_SOURCE, "GetListFromXML", 0, oEx.Message)
            Return False
        Finally
            If Not objTRDR Is Nothing Then
                objTRDR.Close()
            End If
            'Clear the Error
            m_logError.Clear()
        End Try

    End Function

    Public Function GetList(ByRef ds As DataSet, ByRef DataList As DCList) As Boolean
 
        ResetErrors(False)

        Try
            'assume that a valid DS is provided by the client
            Dim objList As New DCList
            objList.BaseSet = ds

            ' Set the parent DataGet list 
            DataList = objList

            Return True

        Catch oSQLEx As SqlException
            HandleSQLException(oSQLEx, DeadlockError, TimeoutError)
            If NetworkFailure Then
                m_logError.Add(ERR_SOURCE, "GetListFromDS", 0, "Network Failure")
                DropCNN()
            End If
            'Write errors if we get a SQLException and return
            WriteAdoErrors("GetListFromDS", oSQLEx, "")
            Return False
        Catch oEx As Exception
            m_logError.Add(ERR_SOURCE, "GetListFromDS", 0, oEx.Message)
            Return False
        Finally
            'Clear the Error
            m_logError.Clear()
        End Try

    End Function

    Public Function GetList(ByRef dt As DataTable, ByRef DataList As DCList) As Boolean

        Dim ds As DataSet = New DataSet

        ResetErrors(True)

        Try

            'assume that a valid DT is provided by the client
            Dim objList As New DCList
            ds.Tables.Add(dt.Copy)
            objList.BaseSet = ds

            ' Set the parent DataGet list 
            DataList = objList

            Return True

        Catch oSQLEx As SqlException
            HandleSQLException(oSQLEx, DeadlockError, TimeoutError)
            If NetworkFailure Then
                m_logError.Add(ERR_SOURCE, "GetListFromDS", 0, "Network Failure")
                DropCNN()
            End If
            'Write errors if we get a SQLException and return
            WriteAdoErrors("GetListFromDS", oSQLEx, "")
            Return False
        Catch oEx As Exception
            m_logError.Add(ERR_SOURCE, "GetListFromDS", 0, oEx.Message)
            Return False
        Finally
            'Clear the Error
            m_logError.Clear()
        End Try


    End Function

    Public Function GetRow(TableName As String, SQLFilter As String, ByRef DataRow As DCRow) As Boolean

        'initialise the sqlSelect statement
        Dim strSQL As String = "SELECT * FROM " & TableName

        Dim objRS As DataTable

        ResetErrors(True)
        If Not String.IsNullOrEmpty(SQLFilter) Then
            'if the size is greater than 0 add a WHERE to the filter if it does not already exist
            SQLFilter = SQLFilter.TrimStart()
            If Not SQLFilter.ToUpper.StartsWith("WHERE") Then
                SQLFilter = "WHERE " & SQLFilter
            End If

            'add the filter to the SQL String for this DCRow
            strSQL &= " " & SQLFilter
        End If

        If m_blnEnableTraceLogEvents Then
            RaiseEvent TraceLogEvent(Me, New evtTraceLog(strSQL, "GetRow", "GETLIST"))
        End If

        If m_ConnectionInfo.UseProvider Then
            Try
                ' Verify the connection is Open
                If Not InitProvider() Then Return False
                Dim objResponse As Provider.Response
                objResponse = m_dataProvider.GetList(m_ConnectionInfo.ProviderInfo, strSQL)
                If objResponse.ReturnCode = Provider.ReturnCodes.NoError AndAlso Not objResponse.ReturnData Is Nothing AndAlso Not objResponse.ReturnData.Tables(0) Is Nothing Then
                    DataRow = New DCRow
                    DataRow.DataTable = objResponse.ReturnData.Tables(0)
                    Return True
                Else
                    HandleProviderErrors(objResponse, DeadlockError, TimeoutError)
                    WriteProviderErrors(objResponse, "GetRow")
                    Return False
                End If

            Catch ex As Exception
                m_logError.Add(ERR_SOURCE, "GetRow", 0, ex.Message)
                Return False
            Finally
                ' Clear the Error
                m_logError.Clear()
            End Try
        Else
            Try
                objRS = InitPrivateTable(strSQL)
                'verify we have a filled RS object
                If objRS Is Nothing Then
                    Return False
                End If
                'if we got zero rows return false
                If objRS.Rows.Count = 0 Then
                    Return False
                End If

                DataRow = New DCRow
                DataRow.DataTable = objRS
                Return True

            Catch oSQLEx As SqlException
                HandleSQLException(oSQLEx, DeadlockError, TimeoutError)
                If NetworkFailure Then
                    m_logError.Add(ERR_SOURCE, "GetRow", 0, "Network Failure")
                    DropCNN()
                End If
                'Write errors if we get a SQLException and return
                WriteAdoErrors("GetRow", oSQLEx, strSQL)
                Return False

            Catch oEx As Exception
                m_logError.Add(ERR_SOURCE, "GetRow", 0, oEx.Message)
                Return False
            Finally
                'Clear the Error
                m_logError.Clear()
            End Try
        End If
    End Function

    ''' <summary>
    ''' This method returns a single field value from the database. It builds a
    ''' select statement from the field name, the table name and the where part
    ''' and returns the value of the first occurrence.
    ''' </summary>
    ''' <param name="TableName">Table to select from (optional)</param>
    ''' <param name="FieldName">Field to select</param>
    ''' <param name="SQLFilter">Where part of the select statement</param>
    ''' <returns>Field value (properly typed object)
    ''' Nothing - No value selected or an error occurred.  Check errorlog of DataWork</returns>
    Public Function GetValue(TableName As String, FieldName As String, SQLFilter As String) As Object
        Dim strSQL As String = "SELECT " & FieldName
        If TableName <> "" Then
            strSQL &= " FROM " & TableName
        End If

        If Not String.IsNullOrEmpty(SQLFilter) Then
            'if the size is greater than 0 add a WHERE to the filter if it does not already exist
            SQLFilter = SQLFilter.TrimStart()
            If Not SQLFilter.ToUpper.StartsWith("WHERE") Then
                SQLFilter = "WHERE " & SQLFilter
            End If

            'add the filter to the SQL String for this DCRow
            strSQL &= " " & SQLFilter
        End If

        Return GetValue(strSQL)
    End Function

    ''' <summary>
    ''' This method returns a single field value from the database for the supplied
    ''' SQL statement. If more than one value is selected due to the filter etc,
    ''' then only the value from the first occurrence is returned.
    ''' </summary>
    ''' <param name="SQLStatement">Valid SQL select statement</param>
    ''' <returns>Field value (properly typed object)
    ''' Nothing - No value selected or an error occurred.  Check errorlog of DataWork</returns>
    Public Function GetValue(SQLStatement As String) As Object
        Return GetValue(SQLStatement, CType(Nothing, CacheProfile))
    End Function

    #End Region

End Class
