' Holds the engine's connection settings in a connection-info object and exposes them as
' properties, and reads the INI and application config data that fills in whatever the caller has
' not set. Most setters that change where or how to connect call DropCNN, so the next database use
' opens a fresh connection. Several also blank the connection string, which makes
' InitDefaultConnectionSettings read config data again instead of parsing a supplied string.
' InitProvider creates the data provider once, after InitDefaultConnectionSettings has filled
' defaults, and IsConnected relies on it in provider mode. Errors are recorded with m_logError.Add
' followed by m_logError.Clear.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Threading
Imports System.ComponentModel
Imports System.IO
Imports Calrevel.Data.caching
Imports System.Reflection
Imports Calrevel.Data.Provider
Imports System.Timers
Imports System.Net.NetworkInformation

Partial Public Class DCEngine
    Implements IDcEngine, IDisposable, ICloneable

    Private WithEvents mTimer As Timers.Timer
    ''' <summary>
    ''' INI name passed to every Config.GetIniSetting call in InitDefaultConnectionSettings.
    ''' </summary>
    Private Const INI_NAME As String = "visDBEngine"

    Private m_sqlCNN As SqlClient.SqlConnection
    ''' <summary>
    ''' The QueryTimeout setter pushes its value onto this command when one exists, so the change
    ''' applies without rebuilding the command.
    ''' </summary>
    Private m_sqlCMD As SqlClient.SqlCommand
    Private m_sqlTXN As SqlClient.SqlTransaction

    Private m_dataTable As DataTable

    Private m_dataProvider As IDataProvider
    Private m_inrTraceLogSizeKb As Short
    ''' <summary>
    ''' Name/value separator used by both ParseConnectString and ParseConfigOutput; each splits on
    ''' the first occurrence found.
    ''' </summary>
    Private Const EQUAL As String = "="

    ''' <summary>
    ''' ReplaceQuotes doubles this character to escape it inside SQL string literals.
    ''' </summary>
    Private Const QUOTE As String = "'"

    'SQL Server cursor enumeration.
    '0 = Forward-only
    '1 = Keyset
    '2 = Dynamic
    '3 = Static
    Private m_intCursorType As Integer

    Private m_intExecSPNumRHSParams As Integer
    Private m_intExecSPParam As Integer

    Private m_blnResultsClear As Boolean

    ''' <summary>
    ''' Init resets this to False, and InitDefaultConnectionSettings sets it True only on a
    ''' successful pass.
    ''' </summary>
    Private m_blnEngineInitialised As Boolean
    ''' <summary>
    ''' Init sets this to -999, so a read before any statement has run returns that value rather
    ''' than a row count.
    ''' </summary>
    Private m_intExecRowsAffected As Integer
    Private m_arrlistExecBufferSQLStmts As ArrayList
    Private m_intExecBufferRowsAffected As Integer
    Private m_blnExecBufferNeedsClearing As Boolean
    Private m_arrExecSPReturnParams() As Object


    Private Const ERR_SOURCE As String = "DCEngine"
    Private Const ERR_MSG_NOTABLE As String = "The resultset has not been opened successfully."

#Region "Custom Config Settings"

    Private m_blnWorkDisconnected As Boolean
    Private m_blnIsTimeoutError As Boolean

#End Region

    ''' <summary>
    ''' A generic list of numbers representing the DB error numbers to be trapped.
    ''' This is set by the calling program.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_listDBErrorNumbers As List(Of Integer)

    ''' <summary>
    ''' This event is set when the TraceLog is enabled.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event TraceLogEvent As TraceLogEventEventHandler

    ''' <summary>
    ''' This method returns a copy of the connection information.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetConnectionInfo() As ConnectionInfo
        ' Returns the result of ConnectionInfo.Clone rather than the live field, so changes the
        ' caller makes to the result go through that object and not through this engine's property
        ' setters.
        Return CType(m_ConnectionInfo.Clone, ConnectionInfo)
    End Function

    ''' <summary>
    ''' The new engine receives only connection settings. SetConnectionInfo drops its connection,
    ''' and its cache, error state and buffers come from its own construction rather than from this
    ''' instance.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim dce As New DCEngine
        dce.SetConnectionInfo(GetConnectionInfo)
        Return dce
    End Function

    ''' <summary>
    ''' Disconnect from the database
    ''' </summary>
    ''' <remarks>Method can be considered to be "SaveWork"</remarks>
    Public Sub Disconnect()
        DropCNN()
    End Sub

    ''' <summary>
    ''' Stores the reference as given, so later changes to the object the caller passed are seen by
    ''' this engine. Clone avoids that sharing by passing in a clone.
    ''' </summary>
    Public Sub SetConnectionInfo(c As ConnectionInfo)
        m_ConnectionInfo = c
        DropCNN()
    End Sub

    Public Property Cache As Caching.IDcCache Implements IDcEngine.Cache

    Public Property AppId() As String Implements IDcEngine.AppId
        Get
            Return m_ConnectionInfo.DBAppId
        End Get
        Set(ByVal Value As String)
            ' Assigning the same id returns early, so the connection is not dropped needlessly.
            If m_ConnectionInfo.DBAppId = Value Then Exit Property

            m_ConnectionInfo.DBAppId = Value
            DropCNN()
            ' Blanking these is required because ParseConfigOutput only fills fields that are
            ' empty. Without it, the previous application's server and credentials would survive
            ' the switch.
            m_ConnectionInfo.Server = ""
            m_ConnectionInfo.Database = ""
            m_ConnectionInfo.Password = ""
            m_ConnectionInfo.UserId = ""
            m_ConnectionInfo.ConnectionString = ""
            ' An empty id leaves UseINI as it was. InitDefaultConnectionSettings will later
            ' substitute "DEFAULT" if config is read.
            If Not Value = "" Then
                m_ConnectionInfo.UseINI = True
            End If
        End Set
    End Property

    Public Function GetConnectedServerName() As String
        Try
            ' Asks the connected server for its own name. Nothing, DBNull or any exception falls
            ' back to the configured ServerName property.
            Dim o As Object = GetValue("SELECT @@SERVERNAME")
            If o Is Nothing Then Return ServerName
            If IsDBNull(o) Then Return ServerName
            Return o.ToString
        Catch
            Return ServerName
        End Try
    End Function

    Public Property AccountToken As String
        Get
            Return m_ConnectionInfo.ProviderInfo.AccountToken
        End Get
        Set(value As String)
            ' Each token setter drops the connection only when the value actually changes, so
            ' repeated assignments of the same token keep the current session.
            If m_ConnectionInfo.ProviderInfo.AccountToken <> value Then
                m_ConnectionInfo.ProviderInfo.AccountToken = value
                DropCNN()
            End If
        End Set
    End Property

    Public Property WorkstationToken As String
        Get
            Return m_ConnectionInfo.ProviderInfo.WorkstationToken
        End Get
        Set(value As String)
            If m_ConnectionInfo.ProviderInfo.WorkstationToken <> value Then
                m_ConnectionInfo.ProviderInfo.WorkstationToken = value
                DropCNN()
            End If
        End Set
    End Property

    Public Property AccessToken() As String
        Get
            Return m_ConnectionInfo.ProviderInfo.AccessToken
        End Get
        Set(Value As String)
            If m_ConnectionInfo.ProviderInfo.AccessToken <> Value Then
                m_ConnectionInfo.ProviderInfo.AccessToken = Value
                DropCNN()
            End If
        End Set
    End Property

    Public Property AccessTokenKey() As String
        Get
            Return m_ConnectionInfo.ProviderInfo.AccessTokenKey
        End Get
        Set(Value As String)
            If m_ConnectionInfo.ProviderInfo.AccessTokenKey <> Value Then
                m_ConnectionInfo.ProviderInfo.AccessTokenKey = Value
                DropCNN()
            End If
        End Set
    End Property

    Public Function GetProviderInfo(ByVal propertyName As String) As String
        If m_ConnectionInfo Is Nothing Then Return Nothing
        If m_ConnectionInfo.ProviderInfo Is Nothing Then Return Nothing
        ' Matching is case-insensitive through ToLower, so "SiteId" and "siteid" both work.
        ' Unknown names return Nothing, and a Nothing propertyName throws at ToLower.
        Select Case propertyName.ToLower
            Case "siteid"
                Return m_ConnectionInfo.ProviderInfo.SiteId
            Case "workstationid"
                Return m_ConnectionInfo.ProviderInfo.WorkstationId
            Case "sitetimezone"
                Return m_ConnectionInfo.ProviderInfo.SiteTimeZone
            Case Else
                Return Nothing
        End Select
    End Function


    ''' <summary>
    ''' Returns the type of the last DB error.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property DBErrorType() As DBErrorType
        Get
            Return m_DBErrorType
        End Get
    End Property

    ''' <summary>
    ''' Returns the type of the last network error.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property NetworkErrorType() As NetworkErrorType
        Get
            Return m_NetworkErrorType
        End Get
    End Property

    Public Property UseINI() As Boolean
        Get
            Return m_ConnectionInfo.UseINI
        End Get
        Set(ByVal Value As Boolean)
            ' The drop happens before the flag changes and only on a real change.
            If Not m_ConnectionInfo.UseINI = Value Then DropCNN()
            m_ConnectionInfo.UseINI = Value
        End Set
    End Property

    Public Property ConnectionString() As String
        Get
            Return m_ConnectionInfo.ConnectionString
        End Get
        Set(ByVal Value As String)
            If m_ConnectionInfo.ConnectionString <> Value Then DropCNN()
            m_ConnectionInfo.ConnectionString = Value
        End Set
    End Property

    Public ReadOnly Property ADOCompatibleConnectString() As String
        Get
            Dim sConnStr As String = ""

            ' Built from the current properties, not from ConnectionString. For example, server
            ' "srv", database "db" and integrated security give "provider=SQLOLEDB;driver={SQL
            ' Server};server=srv;database=db;Integrated Security=SSPI;".
            sConnStr = "provider=SQLOLEDB;driver={SQL Server};server=" & ServerName & ";database=" & DatabaseName & ";"
            If IntegratedSecurity Then
                sConnStr = sConnStr & "Integrated Security=SSPI;"
            Else
                sConnStr = sConnStr & "uid=" & UserID & ";pwd=" & Password & ";"
            End If

            Return sConnStr
        End Get
    End Property

    'Purpose - Need to be able to handle .NET data connections.
    'Example SERVER=localhost;DATABASE=northwind;Trusted_Connection=Yes
    Public ReadOnly Property RDOCompatibleConnectString() As String
        Get
            ' Same inputs as the ADO form but with different keywords: server "srv", database "db"
            ' and integrated security give "Server=srv;Database=db;Trusted_Connection=Yes;".
            Dim strRDOConnectString As String = "Server=" + ServerName + ";"
            strRDOConnectString += "Database=" + DatabaseName + ";"
            If IntegratedSecurity Then
                strRDOConnectString += "Trusted_Connection=Yes;"
            Else
                strRDOConnectString += "UID=" + UserID + ";"
                strRDOConnectString += "PWD=" + Password + ";"
            End If
            Return strRDOConnectString
        End Get
    End Property

    Public Property ShowErrorsOnScreen() As Boolean
        Get
            ' Only the exact string "Y" reads as True. InitDefaultConnectionSettings stores "NO"
            ' in provider mode, which therefore reads back as False.
            Return m_logError.ShowErrorsOnScreen = "Y"
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                m_logError.ShowErrorsOnScreen = "Y"
            Else
                m_logError.ShowErrorsOnScreen = "N"
            End If
        End Set
    End Property

    Public Property QueryTimeout() As Short
        Get
            ' CShort throws OverflowException if the stored timeout, which may come from config
            ' via CInt, exceeds 32767.
            Return CShort(m_ConnectionInfo.QueryTimeout)
        End Get
        Set(ByVal Value As Short)
            If Not m_sqlCMD Is Nothing Then
                m_sqlCMD.CommandTimeout = Value
            End If
            m_ConnectionInfo.QueryTimeout = Value
        End Set
    End Property

    Public Property LoginTimeout() As Short
        Get
            Return CShort(m_ConnectionInfo.ConnectionTimeout)
        End Get
        Set(ByVal lngLoginTimeout As Short)
            'execute the lines below in the order that they are in
            'to allow for cascaded deleting depending on the used of the property.
            DropCNN()
            ' Unlike the other setters, this drops the connection and command and clears the
            ' connection string on every assignment, even when the value is unchanged.
            DropCMD()
            m_ConnectionInfo.ConnectionTimeout = lngLoginTimeout
            m_ConnectionInfo.ConnectionString = ""
        End Set
    End Property

    Public Property ServerName() As String
        Get
            Return m_ConnectionInfo.Server
        End Get
        Set(ByVal Value As String)
            If m_ConnectionInfo.Server <> Value Then
                ' Clearing the connection string sends the next InitDefaultConnectionSettings down
                ' the config path. The value set here is kept there because ParseConfigOutput only
                ' fills empty fields.
                DropCNN()
                m_ConnectionInfo.ConnectionString = ""
            End If
            m_ConnectionInfo.Server = Value
        End Set
    End Property

    Public Property DatabaseName() As String
        Get
            Return m_ConnectionInfo.Database
        End Get
        Set(ByVal Value As String)
            If m_ConnectionInfo.Database <> Value Then
                ' Same pattern as ServerName: drop and clear only on a real change, then store the
                ' value.
                DropCNN()
                m_ConnectionInfo.ConnectionString = ""
            End If
            m_ConnectionInfo.Database = Value
        End Set
    End Property

    Public Property UserID() As String
        Get
            Return m_ConnectionInfo.UserId
        End Get
        Set(ByVal Value As String)
            If m_ConnectionInfo.UserId <> Value Then
                DropCNN()
                m_ConnectionInfo.ConnectionString = ""
            End If
            m_ConnectionInfo.UserId = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return m_ConnectionInfo.Password
        End Get
        Set(ByVal Value As String)
            If m_ConnectionInfo.Password <> Value Then
                DropCNN()
                m_ConnectionInfo.ConnectionString = ""
            End If
            m_ConnectionInfo.Password = Value
        End Set
    End Property

    Public Property IntegratedSecurity() As Boolean
        Get
            Return m_ConnectionInfo.IntegratedSecurity
        End Get
        Set(ByVal Value As Boolean)
            'Disconnect cnn and clear the connection string to force refresh of the information using config data (ini,vdf).
            If Value <> m_ConnectionInfo.IntegratedSecurity Then
                ' Unlike the server, database and user fields, an "I" entry in config data
                ' overwrites this flag unconditionally when config is read again.
                DropCNN()
                m_ConnectionInfo.ConnectionString = ""
            End If
            m_ConnectionInfo.IntegratedSecurity = Value
        End Set
    End Property

    Public ReadOnly Property ExecRowsAffected() As Integer
        Get
            Return m_intExecRowsAffected
        End Get
    End Property

    Public ReadOnly Property ExecBufferRowsAffected() As Integer
        Get
            Return m_intExecBufferRowsAffected
        End Get
    End Property

    Public Property DeadlockError() As Boolean
        Get
            Return m_blnIsDeadlock
        End Get
        Private Set(ByVal blnValue As Boolean)
            ' Only code inside this class can set the flag; callers can only read it.
            m_blnIsDeadlock = blnValue
        End Set
    End Property

    'this would be true if just the call to find out the network exists. 
    Public ReadOnly Property NetworkFailure() As Boolean
        Get
            ' Once True, the flag stays True for every later read. This getter never clears it and
            ' only queries NetworkInterface.GetIsNetworkAvailable while the flag is still False.
            If m_blnIsNetworkFailure = True Then
                Return True
            Else
                If NetworkInterface.GetIsNetworkAvailable = False Then
                    m_blnIsNetworkFailure = True
                End If

                Return m_blnIsNetworkFailure
            End If 'Net check
        End Get
    End Property

    Public Property UseWebService As Boolean
        Get
            Return m_ConnectionInfo.UseWebService
        End Get
        Set(value As Boolean)
            ' Drops the connection on every assignment, even when the value is unchanged.
            DropCNN()
            m_ConnectionInfo.UseWebService = value
        End Set
    End Property

    Public Property CalledFromWebService As Boolean
        Get
            Return m_blnCalledFromWebSvc
        End Get
        Set(value As Boolean)
            ' Any assignment, including False, turns web-service use off (which drops the
            ' connection); the flag takes the value given.
            UseWebService = False
            ' Going through the UseWebService property, rather than the field, is what triggers
            ' DropCNN.
            m_blnCalledFromWebSvc = value
        End Set
    End Property

    Public Property WebServiceURL As String
        Get
            Return m_ConnectionInfo.WebServiceURL
        End Get
        Set(value As String)
            ' This setter and the two web-service setters that follow drop the connection
            ' unconditionally before storing the new value.
            DropCNN()
            m_ConnectionInfo.WebServiceURL = value
        End Set
    End Property

    Public Property WebServiceTimeout As Integer
        Get
            Return m_ConnectionInfo.WebServiceTimeout
        End Get
        Set(value As Integer)
            DropCNN()
            m_ConnectionInfo.WebServiceTimeout = value
        End Set
    End Property

    Public Property WebServiceEndpointServerId As String
        Get
            Return m_ConnectionInfo.WebServiceEndpointServerId
        End Get
        Set(value As String)
            DropCNN()
            m_ConnectionInfo.WebServiceEndpointServerId = value
        End Set
    End Property

    Private m_blnIsDisposed As Boolean
    Public Property UseAppPathAsRoot As Boolean
        Get
            Return m_blnUseAppPathAsRoot
        End Get
        Set(value As Boolean)
            m_blnUseAppPathAsRoot = value
            ' Keeps the error log's path root in step with the root passed to every Config call.
            m_logError.UseAppPathAsRoot = value
        End Set
    End Property

    Public ReadOnly Property DBErrorNumbers() As List(Of Integer)
        Get
            ' Returns the live list, so callers add error numbers to trap directly into it. It is
            ' Nothing after DropResources.
            Return m_listDBErrorNumbers
        End Get
    End Property

    ''' <summary>
    ''' Resets execution bookkeeping and error state to a just-constructed condition. Engine
    ''' initialisation is marked as not yet done, so settings are read afresh.
    ''' </summary>
    Private Sub Init()
        m_blnResultsClear = True
        m_blnEngineInitialised = False
        m_intExecSPParam = 0
        m_intExecRowsAffected = -999
        m_arrlistExecBufferSQLStmts = New ArrayList
        m_intExecBufferRowsAffected = -999
        m_blnExecBufferNeedsClearing = False
        m_listDBErrorNumbers = New List(Of Integer)
        ResetErrors(True)
    End Sub

    Private Shared Function ReplaceQuotes(ByRef sStr As String) As String
        ' Doubles every single quote so the text can sit inside a SQL literal; for example, "it's"
        ' becomes "it''s".
        Return sStr.Replace(QUOTE, QUOTE + QUOTE)
    End Function

    ''' <summary> 
    ''' Returns True if connected to the database 
    ''' </summary> 
    Public ReadOnly Property IsConnected() As Boolean
        Get

            ' Provider mode creates the provider on first call. A provider that cannot be created
            ' reports False, while an exception from creation or from IsOffline is reported as
            ' True.
            If m_ConnectionInfo.UseProvider Then
                Try
                    If Not InitProvider() Then Return False
                    Return Not m_dataProvider.IsOffline
                Catch
                    Return True
                End Try
            Else

                ' In direct SQL mode, a connection that was never created counts as disconnected.
                ' Any state not listed below falls out of the Select and returns the default
                ' False.
                If m_sqlCNN Is Nothing Then Return False

                Select Case m_sqlCNN.State
                    'All four correspond to being connected                 
                    Case ConnectionState.Open
                        Return True
                    Case ConnectionState.Connecting
                        Return True
                    Case ConnectionState.Executing
                        Return True
                    Case ConnectionState.Fetching
                        Return True

                        'Both correspond to being disconnected                 
                    Case ConnectionState.Closed
                        Return False
                    Case ConnectionState.Broken
                        Return False
                End Select

            End If

        End Get
    End Property

    ''' <summary>
    ''' Releases the internal resources of the engine.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DropResources()
        ' After this, the error log, statement buffer and error-number list are Nothing, so
        ' members that use them, such as InitProvider's logging or DBErrorNumbers, find Nothing.
        m_logError = Nothing
        m_arrlistExecBufferSQLStmts = Nothing
        DropCNN()
        DropRS()
        DropCMD()
        m_listDBErrorNumbers = Nothing
    End Sub

#Region "Config Management "

    Private Function InitProvider() As Boolean
        ' The provider is created once and reused. A failed attempt leaves the field Nothing, so
        ' the next call retries.
        If Not m_dataProvider Is Nothing Then Return True

        ' Fills defaults first; its Boolean result is not checked here. In provider mode it
        ' returns at once after setting fixed defaults.
        InitDefaultConnectionSettings()
        Dim errMsg As String = ""
        m_dataProvider = ProviderFactory.CreateProvider(m_ConnectionInfo.UseWebService, m_ConnectionInfo.UseStormProvider, errMsg)
        If m_dataProvider Is Nothing Then
            ' The factory's message is logged and the log cleared; callers only see the False
            ' result.
            m_logError.Add(ERR_SOURCE, "InitProvider", 0, errMsg)
            m_logError.Clear()
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fills every setting still at -1 and loads server, database and credential fields before the
    ''' first connection. Returns False when config data cannot be read or parsed; exceptions are
    ''' logged and also give False.
    ''' </summary>
    Private Function InitDefaultConnectionSettings() As Boolean
        Dim strConfigData As String = ""
        Dim arrValues As Object = Nothing
        Dim StringValue As String = ""  ' keep a string value temporarily before it is used in another way

        ' Provider mode skips all INI and config reads and applies fixed defaults to any value
        ' still at -1: 15 seconds login, 30 query, 30 web service.
        If m_ConnectionInfo.UseProvider Then
            If m_strDBDriver = "" Then
                m_strDBDriver = "{SQL Server}"
            End If
            If m_ConnectionInfo.ConnectionTimeout = -1 Then
                'Set default for lngLoginTimeout (in seconds)
                m_ConnectionInfo.ConnectionTimeout = 15
            End If

            If m_ConnectionInfo.QueryTimeout = -1 Then
                m_ConnectionInfo.QueryTimeout = 30
            End If

            If m_ConnectionInfo.WebServiceTimeout = -1 Then
                m_ConnectionInfo.WebServiceTimeout = 30
            End If

            m_logError.ShowErrorsOnScreen = "NO"
            m_blnEngineInitialised = True
            Return True
        End If

        Try

            ' The driver is re-read on every call, whether or not it was already set, with "{SQL
            ' Server}" as the fallback.
            m_strDBDriver = Trim(Config.GetIniSetting(INI_NAME, "Database", "Driver", UseAppPathAsRoot, "{SQL Server}"))
            'THIS IS WHERE THE CALL TO config CALREVEL CONFIG TO RETRIEVE DATA

            If m_ConnectionInfo.ConnectionTimeout = -1 Then
                StringValue = Config.GetIniSetting(INI_NAME, "Database", "LoginTimeout", UseAppPathAsRoot, (15).ToString)
                ' Val takes the leading number, so "20s" gives 20 and "abc" gives 0. A login
                ' timeout of 0 is kept as is, unlike the query timeout below.
                m_ConnectionInfo.ConnectionTimeout = CInt(Val(StringValue))
            End If

            If m_ConnectionInfo.QueryTimeout = -1 Then
                StringValue = Config.GetIniSetting(INI_NAME, "Database", "QueryTimeout", UseAppPathAsRoot, (30).ToString)
                m_ConnectionInfo.QueryTimeout = CInt(Val(StringValue))
                'lngQueryTimeout has to be at least 1, so we need to change 0 to 1. 
                If m_ConnectionInfo.QueryTimeout < 1 Then
                    m_ConnectionInfo.QueryTimeout = 30
                End If
            End If

            If m_ConnectionInfo.WebServiceTimeout = -1 Then
                StringValue = Config.GetIniSetting(INI_NAME, "Database", "WebServiceTimeout", UseAppPathAsRoot, (30).ToString)
                ' No lower bound is applied here, so 0 or a negative value is kept.
                m_ConnectionInfo.WebServiceTimeout = CInt(Val(StringValue))
            End If

            If m_ConnectionInfo.MaxConnectionPoolSize = -1 Then
                StringValue = Config.GetIniSetting(INI_NAME, "Database", "MaxConnectionPoolSize", UseAppPathAsRoot, "")
                ' A missing or non-numeric value leaves the size at -1, so this INI lookup repeats
                ' on every call.
                If StringValue <> "" AndAlso IsNumeric(StringValue) Then
                    m_ConnectionInfo.MaxConnectionPoolSize = CInt(Val(StringValue))
                Else
                    m_ConnectionInfo.MaxConnectionPoolSize = -1
                End If
            End If

            ' Config data is read when UseINI is set or no connection string exists. Otherwise the
            ' supplied connection string is parsed for its parts.
            If m_ConnectionInfo.UseINI Or m_ConnectionInfo.ConnectionString = "" Then

                If m_ConnectionInfo.DBAppId = "" Then
                    m_ConnectionInfo.DBAppId = "DEFAULT"
                End If

                ' Two-element request: the "ReadConfig" command and the application id. An empty
                ' reply is treated as failure.
                arrValues = New Object(1) {}
                arrValues(0) = "ReadConfig"
                arrValues(1) = m_ConnectionInfo.DBAppId
                strConfigData = Config.Invoke(arrValues, UseAppPathAsRoot)

                If strConfigData = "" Then
                    'Note: there was an error with config.. it should have already been logged.

                    m_logError.Add(ERR_SOURCE, "InitDefaultConnectionSettings", 0, _
                        "The Configuration(vdf) data for the requested application '" & _
                        m_ConnectionInfo.DBAppId & _
                        "' could not be retrieved.  Check the CalrevelConfigUtility.log file for more detail.")
                    Return False
                End If

                ' Parsing fills only fields still empty, so values set earlier through properties
                ' take precedence over config data.
                If Not ParseConfigOutput(strConfigData) Then
                    m_logError.Add(ERR_SOURCE, "InitDefaultConnectionSettings", 0, _
                        "The Configuration(vdf) data for the requested application '" & _
                        m_ConnectionInfo.DBAppId & "' could not be parsed.")
                    Return False
                End If

            ElseIf m_ConnectionInfo.ConnectionString <> "" Then

                ParseConnectString()

            End If 'UseINI OR Flag is set

            ' Reached only when the chosen branch did not return False. A ParseConnectString
            ' failure is logged inside that method and does not stop this success.
            m_blnEngineInitialised = True
            Return True

        Catch ex As Exception

            m_logError.Add(ERR_SOURCE, "InitDefaultConnectionSettings", 0, ex.Message)
            Return False

        Finally

            ' Runs after every non-provider path, including the successful ones and the early
            ' Return False exits.
            m_logError.Clear()

        End Try

    End Function

    'copy from module.
    Private Sub ParseConnectString()

        ' Splits the connection string on ";" and each part on its first "=". Recognised keys are
        ' copied into the connection fields, and a rebuilt string without Provider and Driver is
        ' stored. For example, "Server=srv;Database=db;Provider=SQLOLEDB;Trusted_Connection=Yes"
        ' sets server "srv", database "db" and integrated security, and becomes
        ' "Server=srv;Database=db;Trusted_Connection=Yes;".
        Dim intPosition As Integer
        Dim intPos As Integer
        Dim strTemp As String
        Dim strName As String
        Dim strValue As String
        Dim strNewConnectionString As String

        strTemp = Me.m_ConnectionInfo.ConnectionString
        strNewConnectionString = ""

        Try

            ' An empty string leaves all fields untouched.
            If strTemp.Length = 0 Then
                Exit Sub
            End If

            Do
                ' A trailing ";" ends the loop because the remainder becomes empty. A part with no
                ' "=", such as the empty part in ";;", is dropped from the rebuilt string.
                intPosition = strTemp.IndexOf(";")
                If intPosition <> -1 Then
                    strName = strTemp.Substring(0, intPosition)
                    strTemp = strTemp.Substring(intPosition + 1)
                Else
                    strName = strTemp
                    strTemp = ""
                End If

                ' Splitting at the first "=" keeps later ones in the value, so "PWD=a=b" yields
                ' the password "a=b".
                intPos = strName.IndexOf(EQUAL)
                If intPos <> -1 Then
                    strValue = strName.Substring(intPos + 1)
                    'Get the name and value of the connection string

                    strName = strName.Substring(0, intPos)
                    ' Keys are upper-cased for matching but not trimmed, so "Server = x" matches
                    ' no case. Such a pair is still carried into the rebuilt string.
                    Select Case UCase(strName)
                        Case "DATABASE", "CATALOG", "CATALOGUE", "INITIAL CATALOG"
                            Me.m_ConnectionInfo.Database = strValue
                        Case "SERVER", "SERVERNAME", "SERVER NAME", "DATASOURCE", "DATA SOURCE", "HOST"
                            Me.m_ConnectionInfo.Server = strValue
                        Case "UID", "USER", "USERID", "USER ID"
                            Me.m_ConnectionInfo.UserId = strValue
                        Case "PWD", "PASSWORD"
                            Me.m_ConnectionInfo.Password = strValue
                        Case "MAX POOL SIZE", "MAXPOOLSIZE"
                            ' A non-numeric pool size throws here. The outer Catch logs it, the
                            ' remaining parts are skipped and the stored connection string stays
                            ' unchanged.
                            Me.m_ConnectionInfo.MaxConnectionPoolSize = CInt(strValue)
                        Case "TRUSTED_CONNECTION"
                            If strValue.Length > 0 Then
                                ' Only the first letter counts, so "True", "t", "Yes" and "y" all
                                ' enable integrated security and anything else disables it.
                                If strValue.Substring(0, 1).ToLower() = "t" Or strValue.Substring(0, 1).ToLower() = "y" Then
                                    Me.m_ConnectionInfo.IntegratedSecurity = True
                                Else
                                    Me.m_ConnectionInfo.IntegratedSecurity = False
                                End If
                            Else
                                Me.m_ConnectionInfo.IntegratedSecurity = False
                            End If
                        Case "INTEGRATED SECURITY"


                            If strValue.Length > 0 Then
                                ' Also accepts "sspi" in any case, the usual SqlClient value for
                                ' this key.
                                If strValue.Substring(0, 1).ToLower() = "t" Or strValue.Substring(0, 1).ToLower() = "y" Or strValue.ToLower() = "sspi" Then
                                    Me.m_ConnectionInfo.IntegratedSecurity = True
                                Else
                                    Me.m_ConnectionInfo.IntegratedSecurity = False
                                End If
                            Else
                                Me.m_ConnectionInfo.IntegratedSecurity = False
                            End If
                    End Select

                    ' Provider and Driver belong to OLE DB and ODBC strings, so they are left out.
                    ' Continue Do goes straight to the loop's end test.
                    If strName.ToUpper = "PROVIDER" Or strName.ToUpper = "DRIVER" Then
                        Continue Do
                    Else
                        strNewConnectionString = strNewConnectionString & strName & EQUAL & strValue & ";"
                    End If
                End If

            Loop Until strTemp.Length <= 0

            ' The stored string is replaced only if at least one pair survived and the result
            ' differs.
            If strNewConnectionString <> "" Then
                If Me.m_ConnectionInfo.ConnectionString <> strNewConnectionString Then
                    Me.m_ConnectionInfo.ConnectionString = strNewConnectionString 'save the new length
                End If
            End If

        Catch ex As Exception
            m_logError.Add(ERR_SOURCE, "ParseConnectString", 0, ex.Message)
            m_logError.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Parse a string for connection information
    '''</summary>
    ''' <param name="InputData">  the String to parse</param>
    ''' <remarks></remarks>
    Private Function ParseConfigOutput(ByVal InputData As String) As Boolean
        ' Expects the first character to be the delimiter, followed by "name=value" blocks each
        ' ending in that delimiter. For example, with "|" the input "|S=srv|D=db|I=Y|" sets server
        ' "srv" and database "db" when empty, and turns on integrated security.
        Dim delimiter As String
        Dim blockEndPos As Integer, nameValueSeparatorPos As Integer
        Dim blockData As String, blockName As String, blockValue As String
        Try
            ' With fewer than two characters, Exit Try skips to the end and the function returns
            ' its default False.
            If InputData.Length < 2 Then Exit Try

            delimiter = InputData.Substring(0, 1)
            blockData = InputData.Substring(1)
            blockEndPos = blockData.IndexOf(delimiter)
            ' Both positions are measured across the whole remainder. A block without "=" before
            ' its delimiter gives a negative Substring length, which throws, and the Catch makes
            ' the result False.
            nameValueSeparatorPos = blockData.IndexOf(EQUAL)

            Do

                If nameValueSeparatorPos <> -1 Then

                    blockName = blockData.Substring(0, nameValueSeparatorPos)
                    ' The value runs from just after "=" up to the block's delimiter. In
                    ' "S=srv|..." the separator is at 1 and the end at 5, giving Substring(2, 3) =
                    ' "srv".
                    blockValue = blockData.Substring(nameValueSeparatorPos + 1, blockEndPos - nameValueSeparatorPos - 1)

                    ' Block names are case-sensitive single letters; any name not listed is
                    ' skipped.
                    Select Case blockName
                        Case "S"
                            ' Fills the field only when it is empty, so an explicitly set
                            ' ServerName survives a config read.
                            If m_ConnectionInfo.Server = "" Then m_ConnectionInfo.Server = Trim(blockValue)
                        Case "P"
                            If m_ConnectionInfo.Password = "" Then m_ConnectionInfo.Password = Trim(blockValue)
                        Case "D"
                            If m_ConnectionInfo.Database = "" Then m_ConnectionInfo.Database = Trim(blockValue)
                        Case "U"
                            If m_ConnectionInfo.UserId = "" Then m_ConnectionInfo.UserId = Trim(blockValue)
                        Case "I"
                            ' Always overwrites, and only the exact value "Y" after trimming
                            ' enables integrated security.
                            m_ConnectionInfo.IntegratedSecurity = Trim(blockValue) = "Y"
                        Case "R"
                            'some other database reference
                    End Select
                End If

                ' Moves past the current delimiter and finds the next block.
                blockData = blockData.Substring(blockEndPos + 1)
                blockEndPos = blockData.IndexOf(delimiter)
                nameValueSeparatorPos = blockData.IndexOf(EQUAL)

            Loop While blockEndPos > 0

            ' Reached whenever the loop ends without an exception, even if no block name matched.
            Return True

        Catch
        End Try

    End Function

#End Region

End Class
