' Holds the settings for one database connection and keeps the provider-related ones in step with
' a Provider.Info object that the constructor creates. Each setter for the app id, the web service
' flag, the URL, the service timeout and the endpoint server id writes both its own field and the
' matching Info member. UseProvider and UseStormProvider read that Info to decide whether a
' provider route applies. GetConnectionStringForLog gives a copy of the connection string with
' credentials masked for logging.
Imports Calrevel.Data.Provider

Public Class ConnectionInfo
    Implements ICloneable

    ''' <summary>
    ''' The clone gets a copy of ProviderInfo as well, so a web service setter or a token on the
    ''' clone does not change the original's provider.
    ''' </summary>
    Function Clone() As Object Implements System.ICloneable.Clone
        ' The shallow copy shares the Info reference until the next line replaces it; the string
        ' and number fields need no more copying because strings are immutable.
        Dim copy As ConnectionInfo = CType(Me.MemberwiseClone(), ConnectionInfo)
        copy.ProviderInfo = Me.ProviderInfo.Clone()
        Return copy
    End Function

    Private m_strConnectString As String = ""
    Private m_strDBAppId As String = ""
    Private m_blnUseINI As Boolean = True
    Private m_blnUseWebService As Boolean = False
    Private m_strWebServiceURL As String = ""
    ''' <summary>
    ''' Timeouts and the pool size start at -1; the constructor passes this web service value on to
    ''' the new Info.
    ''' </summary>
    Private m_intWebServiceTimeout As Int32 = -1
    Private m_strWebServiceEndpointServerId As String = String.Empty
    Private m_intConnectionTimeout As Int32 = -1
    Private m_intQueryTimeout As Int32 = -1
    Private m_blnIntegratedSecurity As Boolean = False
    Private m_strServer As String = ""
    Private m_strDBDatabase As String = ""
    Private m_strUserId As String = ""
    Private m_strPassword As String = ""
    Private m_intMaxConnectionPoolSize As Int32 = -1

    Sub New()

        ' The Info must exist before any setter runs, because DBAppId, UseWebService,
        ' WebServiceURL, WebServiceTimeout and WebServiceEndpointServerId all write into it.
        Me.ProviderInfo = New Provider.Info
        Me.ProviderInfo.ServiceTimeout = m_intWebServiceTimeout

    End Sub

    Public Property ConnectionString() As String
        Get
            Return m_strConnectString
        End Get
        Set(ByVal Value As String)
            m_strConnectString = Value
            ' Only a non-empty value switches UseINI off; assigning "" or Nothing later leaves
            ' UseINI as it was and does not turn it back on.
            If Not String.IsNullOrEmpty(m_strConnectString) Then UseINI = False
        End Set
    End Property

    Public Property DBAppId() As String
        Get
            Return m_strDBAppId
        End Get
        Set(ByVal Value As String)
            m_strDBAppId = Value
            ' The provider keeps its own copy of the app id, so the two are only in step when they
            ' are set through this property.
            Me.ProviderInfo.DBAppId = Value
        End Set
    End Property

    Public Property UseINI() As Boolean
        Get
            Return m_blnUseINI
        End Get
        Set(ByVal Value As Boolean)
            m_blnUseINI = Value
        End Set
    End Property

    Public Property UseWebService() As Boolean
        Get
            Return m_blnUseWebService
        End Get
        Set(ByVal Value As Boolean)
            m_blnUseWebService = Value
            ' Together with the tokens, this flag decides UseProvider.
            Me.ProviderInfo.UseWebService = Value
        End Set
    End Property
    Public Property WebServiceURL() As String
        Get
            Return m_strWebServiceURL
        End Get
        Set(ByVal Value As String)
            m_strWebServiceURL = Value
            Me.ProviderInfo.EndpointAddress = Value
        End Set
    End Property
    Public Property WebServiceTimeout() As Int32
        Get
            Return m_intWebServiceTimeout
        End Get
        Set(ByVal Value As Int32)
            m_intWebServiceTimeout = Value
            Me.ProviderInfo.ServiceTimeout = Value
        End Set
    End Property
    Public Property WebServiceEndpointServerId() As String
        Get
            Return m_strWebServiceEndpointServerId
        End Get
        Set(ByVal value As String)
            m_strWebServiceEndpointServerId = value
            Me.ProviderInfo.EndpointRelayId = value
        End Set
    End Property

    Public Property ConnectionTimeout() As Int32
        Get
            Return m_intConnectionTimeout
        End Get
        Set(ByVal Value As Int32)
            m_intConnectionTimeout = Value
        End Set
    End Property
    Public Property QueryTimeout() As Int32
        Get
            Return m_intQueryTimeout
        End Get
        Set(ByVal Value As Int32)
            m_intQueryTimeout = Value
        End Set
    End Property
    Public Property IntegratedSecurity() As Boolean
        Get
            Return m_blnIntegratedSecurity
        End Get
        Set(ByVal Value As Boolean)
            m_blnIntegratedSecurity = Value
        End Set
    End Property
    Public Property Server() As String
        Get
            Return m_strServer
        End Get
        Set(ByVal Value As String)
            m_strServer = Value
        End Set
    End Property
    Public Property Database() As String
        Get
            Return m_strDBDatabase
        End Get
        Set(ByVal Value As String)
            m_strDBDatabase = Value
        End Set
    End Property
    Public Property UserId() As String
        Get
            Return m_strUserId
        End Get
        Set(ByVal Value As String)
            m_strUserId = Value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return m_strPassword
        End Get
        Set(ByVal Value As String)
            m_strPassword = Value
        End Set
    End Property
    Public Property MaxConnectionPoolSize() As Int32
        Get
            Return m_intMaxConnectionPoolSize
        End Get
        Set(ByVal Value As Int32)
            m_intMaxConnectionPoolSize = Value
        End Set
    End Property

    ''' <summary>
    ''' The string is rebuilt part by part. Parts without "=" are dropped, and every kept part gets
    ''' a trailing ";". For example, "Server=a;UID=bob;PWD=x" becomes
    ''' "Server=a;UID=***;PWD=********;".
    ''' </summary>
    Public Function GetConnectionStringForLog() As String

        Dim strSplitConnection() As String
        Dim lngConnectionPart As Int16
        Dim lngEqualPosition As Int16
        Dim strConnectString As String = ""
        Dim strConnectPart As String = ""
        Dim strConnectPartName As String = ""

        Try
            ' An empty connection string splits into a single empty part, which has no "=", so the
            ' result is "".
            strSplitConnection = Split(m_strConnectString, ";")
            For lngConnectionPart = 0 To UBound(strSplitConnection)
                ' InStr is 1-based and finds the first "=" only. A value that itself contains "="
                ' is therefore kept whole by the Mid call that follows.
                lngEqualPosition = InStr(1, strSplitConnection(lngConnectionPart), "=")
                If lngEqualPosition > 0 Then
                    strConnectPartName = Mid(strSplitConnection(lngConnectionPart), 1, lngEqualPosition - 1)
                    strConnectPart = Mid(strSplitConnection(lngConnectionPart), lngEqualPosition + 1)
                    ' Names are compared after upper-casing, so "pwd" and "Pwd" are both masked,
                    ' but a name with surrounding spaces is not matched.
                    Select Case UCase(strConnectPartName)
                        Case "UID", "USER", "USERID", "USER ID"
                            ' User names keep their length as asterisks, and an empty user value
                            ' stays empty. Passwords always become eight asterisks, so their
                            ' length is hidden.
                            If Not String.IsNullOrEmpty(strConnectPart) Then strConnectPart = New String("*"c, Len(strConnectPart))
                        Case "PWD", "PASSWORD"
                            strConnectPart = "********"
                    End Select
                    strConnectString = strConnectString & strConnectPartName & "=" & strConnectPart & ";"
                End If
            Next

            Return strConnectString

        Catch
            ' On any error the parts built so far are returned, so the result may be partial.
            Return strConnectString
        End Try

    End Function
    Public ReadOnly Property UseProvider() As Boolean
        Get
            ' A web service route counts as a provider even when no token is set.
            If Me.UseWebService Then Return True
            If UseStormProvider Then Return True
            Return False
        End Get
    End Property
    Public ReadOnly Property UseStormProvider() As Boolean
        Get
            Dim blnUseStormProvider As Boolean
            ' Either token on its own is enough; both are read from the Info rather than from any
            ' field of this class.
            If Not String.IsNullOrEmpty(Me.ProviderInfo.AccessToken) Then blnUseStormProvider = True
            If Not String.IsNullOrEmpty(Me.ProviderInfo.AccountToken) Then blnUseStormProvider = True
            Return blnUseStormProvider
        End Get
    End Property


    ''' <summary>
    ''' Internal to the assembly. It is filled by the constructor, written by the setters above, and
    ''' replaced with a copy in Clone.
    ''' </summary>
    Friend Property ProviderInfo() As Provider.Info

End Class
