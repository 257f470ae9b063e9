''' <summary>
''' Static entry point for configuration text, database connection strings, INI settings, diagnostic
''' logging, data paths and application or database type lookups. Nearly every public member gets a
''' provider from GetProvider and forwards the call to it. GetProvider chooses the provider from the
''' useAppPathAsRoot flag, from whether the registry install path is under Program Files, and from
''' whether the appId has app switches. It builds a fresh instance on each call, so no state is kept
''' between calls. Invoke dispatches operations named by string and packed in an object array, and
''' the connection-string builders parse the text returned by GetConfigData. Logging entry points
''' pass their text through the card masker before any provider sees it, and the type lookups map
''' strings onto two enums whose numbers differ for the same member names.
''' </summary>
Friend NotInheritable Class Config

    ''' <summary>
    ''' Subdirectory names handed to GetDataPath by the path getters further down; an empty name
    ''' there asks for the data root itself.
    ''' </summary>
    Friend Const DIR_LOG As String = "Log"
    Friend Const DIR_CONFIG As String = "Config"
    Friend Const DIR_CACHE As String = "Cache"
    Friend Const DIR_TEMP As String = "Temp"

    ''' <summary>
    ''' Private constructor so the class cannot be instantiated; every member is Shared and reached
    ''' through the type name.
    ''' </summary>
    Private Sub New()
    End Sub

#Region " GENERAL STUFF ---------------------------------------------- "

#Region " Operation Switching -------------------------------------- "

    ''' <summary>
    ''' Defaults useAppPathAsRoot to False, so configuration comes through the provider that
    ''' GetProvider picks from the registry install path and the app switches.
    ''' </summary>
    Public Shared Function Invoke(ByVal inputData As Object) As String
        Return Invoke(inputData, False)
    End Function

    ''' <summary>
    ''' Element 0 of the array names the operation and later elements are its arguments. Element 1
    ''' is the app name, the config name, or the text to encrypt or decrypt, and WriteConfigOverride
    ''' also reads elements 2 and 3. Nothing or a non-array returns an empty string, and an unknown
    ''' name throws InvalidOperationException. An array too short for the chosen operation fails on
    ''' the element access.
    ''' </summary>
    Public Shared Function Invoke(ByVal inputData As Object, ByVal useAppPathAsRoot As Boolean) As String
        Dim inputArray As Object()
        Dim appName As String = ""
        Dim configName As String
        Dim returnVal As String = ""

        configName = ""

        If IsNothing(inputData) OrElse Not IsArray(inputData) Then
            Return String.Empty
        End If

        ' IsArray admits any array, but this cast needs an Object() or an array of a reference
        ' type such as String(); an Integer() array passes the check above and then fails here
        ' with InvalidCastException.
        inputArray = CType(inputData, Object())

        Dim operation As String
        operation = CStr(inputArray(0))
        Select Case operation
            Case "GetADOConnectString"
                appName = CStr(inputArray(1))
                returnVal = GetAdoConnectString(appName, useAppPathAsRoot)
                Return returnVal

            Case "GetRDOConnectString"
                appName = CStr(inputArray(1))
                returnVal = GetRdoConnectString(appName, useAppPathAsRoot)
                Return returnVal

            Case "WriteConfig"
                ' Returns an empty string without writing anything; only WriteConfigOverride
                ' reaches VDFUtils.WriteConfig.
                Return String.Empty

            Case "WriteConfigOverride"
                appName = CStr(inputArray(1))
                returnVal = CStr(inputArray(3))
                ' Element 2 goes in as the second argument and element 3 as the value. "OK" marks
                ' success and an empty string marks failure, so callers test the returned text
                ' rather than a Boolean.
                If VDFUtils.WriteConfig(appName, CStr(inputArray(2)), returnVal) Then
                    Return "OK"
                Else
                    Return String.Empty
                End If

            Case "ReadConfig"
                appName = CStr(inputArray(1))
                ' Uses the same provider selection as the connection-string builders, so
                ' ReadConfig returns the raw text that they parse.
                Return GetConfigData(appName, useAppPathAsRoot)

            Case "EncryptString"
                returnVal = CStr(inputArray(1))
                Return VDFUtils.Encrypt(returnVal)

            Case "DecryptString"
                returnVal = CStr(inputArray(1))
                Return VDFUtils.Decrypt(returnVal)

            Case "EncryptStringH"
                returnVal = CStr(inputArray(1))
                Return VDFUtils.EncryptH(returnVal)

            Case "DecryptStringH"
                returnVal = CStr(inputArray(1))
                Return VDFUtils.DecryptH(returnVal)

            Case "ReadConfigOverride"
                configName = CStr(inputArray(1))
                ' On True the text left in returnVal is returned; on False control drops out of
                ' the Select to the empty-string return at the end.
                If VDFUtils.ReadConfig(configName, returnVal) Then
                    Return returnVal
                End If
            Case Else
                Throw New InvalidOperationException("The requested operation " & CStr(inputArray(0)) & " is not supported by the Config class")
        End Select

        ' Reached only by ReadConfigOverride when VDFUtils.ReadConfig returns False, since every
        ' other case returns or throws inside the Select.
        Return String.Empty

    End Function

    Private Shared Function GetConfigData(ByVal appName As String, ByVal useAppPathAsRoot As Boolean) As String
        Dim provider As IConfigProvider

        ' The appName also goes to GetProvider, so app switches found for that app can route the
        ' read to ConfigUser.
        provider = GetProvider(appName, useAppPathAsRoot)
        GetConfigData = provider.GetConfigData(appName)

    End Function ' GetConfigData

    ''' <summary>
    ''' Builds a Server/Database string with either Trusted_Connection or UID/PWD. The data provider
    ''' is parsed but not written into the result, unlike GetAdoConnectString.
    ''' </summary>
    Private Shared Function GetRdoConnectString(ByVal appName As String, ByVal useAppPathAsRoot As Boolean) As String
        Dim configOutput As String
        Dim serverName As String
        Dim databaseName As String
        Dim userId As String
        Dim password As String
        Dim useNT As Boolean
        Dim connectString As String = ""
        Dim dataProvider As String

        databaseName = ""
        serverName = ""
        dataProvider = ""
        userId = ""
        password = ""
        ' The locals start empty and are passed with the raw config text to
        ' VDFUtils.ParseDBOutput, whose Boolean result says whether the text parsed.
        configOutput = GetConfigData(appName, useAppPathAsRoot)

        If Not VDFUtils.ParseDBOutput(configOutput, serverName, _
                                   password, databaseName, _
                                   userId, dataProvider, useNT) Then
            ' A failed parse yields an empty string rather than a partial connection string.
            Return ""
        End If
        '
        'Create the connection string. Do not include
        'the authentication parameters unless needed.
        '
        connectString = "Server=" & serverName & ";"
        connectString &= "Database=" & databaseName & ";"

        ' Example: server S1, database D1 and useNT True give
        ' "Server=S1;Database=D1;Trusted_Connection=Yes;". With useNT False, user U and password
        ' P, the tail is "UID=U;PWD=P;" instead.
        If useNT Then
            connectString &= "Trusted_Connection=Yes;"
        Else
            connectString &= "UID=" & userId & ";"
            connectString &= "PWD=" & password & ";"
        End If

        Return connectString

    End Function

    ''' <summary>
    ''' Same parse as GetRdoConnectString, but the result starts with the parsed Provider and uses
    ''' the Integrated Security keyword for Windows authentication.
    ''' </summary>
    Private Shared Function GetAdoConnectString(ByVal appName As String, ByVal useAppPathAsRoot As Boolean) As String

        Dim configOutput As String
        Dim serverName As String
        Dim databaseName As String
        Dim userId As String
        Dim password As String
        Dim useNT As Boolean
        Dim connectString As String = ""
        Dim dataProvider As String

        databaseName = ""
        serverName = ""
        dataProvider = ""
        userId = ""
        password = ""
        configOutput = GetConfigData(appName, useAppPathAsRoot)

        If Not VDFUtils.ParseDBOutput(configOutput, _
                                   serverName, _
                                   password, _
                                   databaseName, _
                                   userId, _
                                   dataProvider, _
                                   useNT) Then
            Return ""
        End If
        '
        'Create the connection string for MSADO. Do not include
        'the authentication parameters unless needed.
        '
        connectString = "Provider=" & dataProvider & ";"
        connectString &= "Server=" & serverName & ";"
        connectString &= "Database=" & databaseName & ";"

        ' Example: provider X, server S1, database D1 and useNT True give
        ' "Provider=X;Server=S1;Database=D1;Integrated Security=SSPI;". With useNT False, the
        ' credentials follow as UID and PWD pairs.
        If useNT Then
            connectString &= "Integrated Security=SSPI;"
        Else
            connectString &= "UID=" & userId & ";"
            connectString &= "PWD=" & password & ";"
        End If

        Return connectString

    End Function

#End Region

#End Region

#Region " Registry Functions ---------------------------------------------- "

    ''' <summary>
    ''' Forwards with useAppPathAsRoot False, so the read goes through the registry-based provider
    ''' choice.
    ''' </summary>
    Public Shared Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, Optional ByVal defaultValue As String = "") As String
        Return GetIniSetting(appName, section, setting, False, defaultValue)
    End Function

    ''' <summary>
    ''' A Nothing default becomes an empty string before it reaches the provider. The provider is
    ''' chosen without an appId, so app switches are looked up for the empty id.
    ''' </summary>
    Public Shared Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal useAppPathAsRoot As Boolean, Optional ByVal defaultValue As String = "") As String
        If defaultValue Is Nothing Then defaultValue = String.Empty
        Dim provider As IConfigProvider
        provider = GetProvider(useAppPathAsRoot)
        Return provider.GetIniSetting(appName, section, setting, defaultValue)
    End Function

    Public Shared Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal defaultValue As String, ByVal fileName As String) As String
        ' An empty or Nothing fileName returns defaultValue as passed, before the Nothing-to-empty
        ' substitution below, so a Nothing default comes back as Nothing.
        If String.IsNullOrEmpty(fileName) Then Return defaultValue

        If defaultValue Is Nothing Then defaultValue = String.Empty
        ' The explicit-file overloads always use GetProvider(False), never the app-path root
        ' provider.
        Dim provider As IConfigProvider = GetProvider(False)
        Return provider.GetIniSetting(appName, section, setting, defaultValue, fileName)
    End Function

    Public Shared Function SetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal value As String) As Boolean
        Return SetIniSetting(appName, section, setting, value, False)
    End Function

    ''' <summary>
    ''' Uses the same provider selection as the GetIniSetting overload of the same shape, with no
    ''' appId passed.
    ''' </summary>
    Public Shared Function SetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal value As String, ByVal useAppPathAsRoot As Boolean) As Boolean
        Dim provider As IConfigProvider
        provider = GetProvider(useAppPathAsRoot)
        Return provider.SetIniSetting(appName, section, setting, value)
    End Function

    ''' <summary>
    ''' Visible only inside this assembly; writes to an explicit file through GetProvider(False).
    ''' </summary>
    Friend Shared Function SetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal value As String, ByVal fileName As String) As Boolean
        Dim provider As IConfigProvider = GetProvider(False)
        Return provider.SetIniSetting(appName, section, setting, value, fileName)
    End Function

    ''' <summary>
    ''' Both arguments are ByRef and go straight to the provider, which is always chosen with
    ''' useAppPathAsRoot False.
    ''' </summary>
    Public Shared Function GetIniSection(ByRef sectionName As String, ByRef fileName As String) As String
        Dim provider As IConfigProvider = GetProvider(False)
        Return provider.GetIniSection(sectionName, fileName)
    End Function


#End Region

#Region " Diagnostic Logging ---------------------------------------------- "

    ''' <summary>
    ''' Forwards with useAppPathAsRoot False; the masking happens in the overload below.
    ''' </summary>
    Public Shared Function LogMessage(ByVal appName As String, ByVal message As String, Optional ByVal messageArray As Object = Nothing) As Boolean
        Return LogMessage(appName, message, False, messageArray)
    End Function

    Public Shared Function LogMessage(ByVal appName As String, ByVal message As String, ByVal useAppPathAsRoot As Boolean, Optional ByVal messageArray As Object = Nothing) As Boolean
        ' Masking runs before the provider is chosen, so every provider receives only cleaned
        ' text. Any new logging path needs the same RemoveCardContent step.
        Dim cleanMessage As String = RemoveCardContent(message)
        Dim cleanMessageArray As Object = RemoveCardContentFromArray(messageArray)
        Dim provider As IConfigProvider
        provider = GetProvider(useAppPathAsRoot)
        ' The cleaned array is a new String() built from the caller's array, so the caller's own
        ' array keeps its original, unmasked values.
        Return provider.LogMessage(appName, cleanMessage, cleanMessageArray)
    End Function

    Public Shared Sub LogTraceMessage(ByVal appName As String, ByVal codeMember As String, ByVal codeStage As String, ByVal detail As String)
        LogTraceMessage(appName, codeMember, codeStage, detail, False)
    End Sub

    ''' <summary>
    ''' The appName is logged as given; only the member, stage and detail texts pass through
    ''' RemoveCardContent.
    ''' </summary>
    Public Shared Sub LogTraceMessage(ByVal appName As String, ByVal codeMember As String, ByVal codeStage As String, ByVal detail As String, ByVal useAppPathAsRoot As Boolean)
        Dim cleanDetail As String
        Dim cleanCodeMember As String
        Dim cleanCodeStage As String
        Dim provider As IConfigProvider
        provider = GetProvider(useAppPathAsRoot)
        cleanCodeMember = RemoveCardContent(codeMember)
        cleanCodeStage = RemoveCardContent(codeStage)
        cleanDetail = RemoveCardContent(detail)
        provider.LogTraceMessage(appName, cleanCodeMember, cleanCodeStage, cleanDetail)
    End Sub

    ''' <summary>
    ''' Nothing and empty strings are returned unchanged without calling PCICardMasker.CleanString;
    ''' any other text is replaced by that call's result.
    ''' </summary>
    Public Shared Function RemoveCardContent(ByVal message As String) As String
        If Not String.IsNullOrEmpty(message) Then
            Return PCICardMasker.CleanString(message)
        Else
            Return message
        End If
    End Function

    ''' <summary>
    ''' A value that is Nothing or not an array, including a lone String, is returned as is and is
    ''' not masked. An array becomes a new String() of the same length, with each element masked.
    ''' </summary>
    Public Shared Function RemoveCardContentFromArray(ByVal messageArray As Object) As Object

        If Not IsNothing(messageArray) AndAlso IsArray(messageArray) Then
            ' Same cast rule as in Invoke: an Integer() array passes IsArray but fails the cast to
            ' Object().
            Dim ma As String() = ConvertMessageArray(CType(messageArray, Object()))
            For I As Integer = LBound(ma) To UBound(ma)
                If ma(I) IsNot Nothing Then
                    ma(I) = RemoveCardContent(ma(I))
                End If
            Next
            Return ma
        Else : Return messageArray
        End If
    End Function

    ''' <summary>
    ''' A Nothing element becomes an empty string and any other element becomes its ToString text,
    ''' so the result holds no Nothing entries.
    ''' </summary>
    Private Shared Function ConvertMessageArray(ByVal messageArray As Object()) As String()
        ' get a pristine/abbreviated parameter array to log
        Dim safeMessageArray As String()

        ' safely convert the incoming array to the required messageArray
        If messageArray IsNot Nothing Then
            ' VB array sizes are given as upper bounds, so an upper bound of 2 gives three slots,
            ' matching a three-element input. An empty input has upper bound -1, which gives an
            ' empty array and a loop that never runs.
            safeMessageArray = New String(messageArray.GetUpperBound(0)) {}
            For index As Integer = 0 To messageArray.GetUpperBound(0)
                If messageArray(index) IsNot Nothing Then
                    safeMessageArray(index) = messageArray(index).ToString()
                Else
                    safeMessageArray(index) = String.Empty
                End If
            Next
        Else
            safeMessageArray = Nothing
        End If

        Return safeMessageArray
    End Function

#End Region

#Region " Application Information "

    ''' <summary>
    ''' Known codes match after invariant upper-casing, so the match ignores case, and a Nothing
    ''' code throws on that call. Unknown codes are lower-cased and then title-cased with the
    ''' current culture: "MY TOOL" becomes "My Tool" and "NEWAPP" becomes "Newapp".
    ''' </summary>
    Public Shared Function GetProductDisplayName(ByVal productCode As String) As String

        Dim displayName As String
        Select Case productCode.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
            Case "AIRCONDITIONING" : displayName = "Air Conditioning"
            Case "APPPORTALCENTRAL" : displayName = "Application Portal"
            Case "APPPORTALCINEMA" : displayName = "Application Portal Cinema addin"
            Case "CARDPROMOTIONS" : displayName = "Card Promotions"
            Case "CASHDESK" : displayName = "Cashdesk"
            Case "CALLCENTRE" : displayName = "Call Centre"
            Case "CHINACOUNTRYPACK" : displayName = "China Country Pack addin"
            Case "CHINACOUNTRYPACKHO" : displayName = "China Country Pack Head Office addin"
            Case "CINEMA" : displayName = "Cinexa Cinema"
            Case "CIRCUITMANAGER" : displayName = "Circuit Manager"
            Case "FACEBOOK" : displayName = "Facebook Ticketing"
            Case "FILMPROGCINEMA" : displayName = "Film Programming Cinema addin"
            Case "FILMPROGRAMMING" : displayName = "Film Programming"
            Case "FRANCECOUNTRYPACK" : displayName = "France Country Pack addin"
            Case "FRANCECOUNTRYPACKHO" : displayName = "France Country Pack Head Office addin"
            Case "GATEKEEPER" : displayName = "Gatekeeper"
            Case "GROUPSALES" : displayName = "Group Sales"
            Case "HEADOFFICE" : displayName = "Head Office"
            Case "HOCINEMA" : displayName = "Head Office Cinema addin"
            Case "INTERNETTICKETING" : displayName = "Cinexa Web"
            Case "INTERNETTICKETINGMOBILE" : displayName = "Cinexa Web Mobile"
            Case "INTOUCH" : displayName = "Intouch (Smartphone)"
            Case "IVRCONNECT" : displayName = "Telephone Ticketing Connect addin"
            Case "IVRTICKETING" : displayName = "Telephone Ticketing"
            Case "NOTIFIER" : displayName = "Cinexa Notifier"
            Case "MOBILEPOS" : displayName = "Mobile POS"
            Case "MOBILESTOCKCOUNT" : displayName = "Mobile Stockcount"
            Case "OVVCINEMA" : displayName = "Vouchers & Gift Cards Cinema addin"
            Case "PAYMENTSERVER" : displayName = "Store and Forward"
            Case "PREREQUISITES" : displayName = "Prerequisites"
            Case "SALESSERVER" : displayName = "Sales Server"
            Case "SIGNS-LED" : displayName = "Digital Signage - LED"
            Case "SIGNS-PLASMA" : displayName = "Digital Signage"
            Case "SIGNS-PLASMATEMPLATE" : displayName = "Digital Signage Templates"
            Case "STAFFSCHEDULINGHOCINEMA" : displayName = "Staff Scheduling Head Office Cinema addin"
            Case "STAFFSCHEDULINGWEB" : displayName = "Staff Scheduling Web"
            Case "TASKSERVICE" : displayName = "Task Scheduler"
            Case "USHERPOINT" : displayName = "Usherpoint"
            Case "USHERPOINTPDA" : displayName = "Usherpoint PDA"
            Case "VERACINEMA" : displayName = "Cinexa Employee Rostering - Cinema"
            ' VERAHEADOFFICE and HEADOFFICEVERA share one display name, while VERAHO has its own.
            Case "VERAHEADOFFICE", "HEADOFFICEVERA" : displayName = "Cinexa Employee Rostering - HeadOffice"
            Case "VERAHO" : displayName = "Staff Scheduling Head Office"
            Case "VERASITE" : displayName = "Staff Scheduling"
            Case "VGCHO" : displayName = "Vouchers & Gift Cards Head Office addin"
            Case "VISTAKIOSK" : displayName = "Kiosk"
            Case "VISTALOYALTYCENTRAL" : displayName = "Loyalty"
            Case "VISTALOYALTYCINEMA" : displayName = "Loyalty Cinema addin"
            Case "VOUCHERMANAGEMENT" : displayName = "Vouchers & Gift Cards"
            Case "WEBFRAMEWORK" : displayName = "Cinexa Connect"
            Case Else
                displayName = Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(productCode.ToLower())
        End Select
        Return displayName

    End Function

    ''' <summary>
    ''' Prefix tests run in order and the first match wins. For example, "VISTAHO2" is HeadOffice
    ''' and "VISTALOYALTYCINEMA" is Loyalty. Cinema needs an exact "CALREVEL", "VISTAV4" or "VISTAVX",
    ''' so "CALREVEL1" is Unknown. Never returns CallCentre, IVR or CardPromotions. A Nothing appId
    ''' throws.
    ''' </summary>
    Public Shared Function GetApplicationType(ByVal appId As String) As Config.ApplicationType
        ' Invariant upper-casing makes every test below ignore case; for example, "veraho1" gives
        ' StaffSchedulingHeadOffice.
        Dim upperAppId As String = appId.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
        If upperAppId.StartsWith("VERAHO") Then
            Return Config.ApplicationType.StaffSchedulingHeadOffice
        ElseIf upperAppId.StartsWith("VERASITE") Then
            Return Config.ApplicationType.StaffSchedulingCinema
        ElseIf upperAppId.StartsWith("VISTAVM") Then
            Return Config.ApplicationType.VoucherManagement
        ElseIf upperAppId.StartsWith("VISTAFS") Then
            Return Config.ApplicationType.FilmProgramming
        ElseIf upperAppId.StartsWith("VISTAHO") Then
            Return Config.ApplicationType.HeadOffice
        ElseIf upperAppId.StartsWith("VISTAIT") Then
            Return Config.ApplicationType.InternetTicketing
        ElseIf upperAppId.StartsWith("VISTALOYALTY") Then
            Return Config.ApplicationType.Loyalty
        ElseIf upperAppId.StartsWith("VISTACRECHE") Then
            Return Config.ApplicationType.Creche
        ElseIf upperAppId.StartsWith("STAFFTIMECLOCK") Then
            Return Config.ApplicationType.StaffTimeClock
        ElseIf upperAppId.StartsWith("VISTACASHDESK") Then
            Return Config.ApplicationType.CashDesk
        ElseIf upperAppId.StartsWith("WEBFRAMEWORK") Then
            Return Config.ApplicationType.WebFramework
        ElseIf upperAppId.StartsWith("VISTAGS") Then
            Return Config.ApplicationType.GroupSales
        ElseIf upperAppId.StartsWith("NOTIFIER") Then
            Return Config.ApplicationType.Notifier
        Else
            ' catch cinema last!
            Select Case upperAppId
                Case "CALREVEL", "VISTAV4", "VISTAVX"
                    Return Config.ApplicationType.Cinema
            End Select
            Return Config.ApplicationType.Unknown
        End If
    End Function

    ''' <summary>
    ''' Asks the provider for the database type string behind the upper-cased appId and then
    ''' classifies it by prefix. Unlike GetDatabaseType, this accepts suffixed names: "VISTAHO_2"
    ''' gives HeadOffice and "VISTACP1" gives CardPromotions.
    ''' </summary>
    Public Shared Function GetAppDatabaseType(ByVal appId As String) As Config.DatabaseType
        Dim dbType As String
        Dim provider As IConfigProvider

        ' The provider is chosen without the appId, so app switches for that app do not change
        ' which provider performs the lookup.
        provider = GetProvider(False)
        dbType = provider.GetDBTypeFromAppId(appId.ToUpper(System.Globalization.CultureInfo.InvariantCulture)).ToUpper(System.Globalization.CultureInfo.InvariantCulture)

        If dbType.StartsWith("VERAHO") Then
            Return Config.DatabaseType.StaffSchedulingHeadOffice
        ElseIf dbType.StartsWith("VERASITE") Then
            Return Config.DatabaseType.StaffSchedulingCinema
        ElseIf dbType.StartsWith("VISTAVM") Then
            Return Config.DatabaseType.VoucherManagement
        ElseIf dbType.StartsWith("VISTAFS") Then
            Return Config.DatabaseType.FilmProgramming
        ElseIf dbType.StartsWith("VISTAHO") Then
            Return Config.DatabaseType.HeadOffice
        ElseIf dbType.StartsWith("VISTAIT") Then
            ' A VISTAIT type maps to WebFramework here, while GetApplicationType maps a VISTAIT
            ' appId to InternetTicketing.
            Return Config.DatabaseType.WebFramework
        ElseIf dbType.StartsWith("VISTALOYALTY") Then
            Return Config.DatabaseType.Loyalty
        ElseIf dbType.StartsWith("VISTACRECHE") Then
            Return Config.DatabaseType.Creche
        ElseIf dbType.StartsWith("VISTASTF") Then
            Return Config.DatabaseType.StoreAndForward
        ElseIf dbType.StartsWith("VISTAAP") Then
            Return Config.DatabaseType.ApplicationPortal
        Else
            ' catch cinema last!
            Select Case dbType
                ' Exact names only: "CALREVEL2" fails here, also fails the CALREVEL_ test below,
                ' and ends as Unknown.
                Case "CALREVEL", "VISTAV4", "VISTAVX"
                    Return Config.DatabaseType.Cinema
            End Select
            ' Any type beginning "CALREVEL_" counts as Cinema. This is checked before the nonstandard
            ' prefixes below. Those begin "VISTAC" and "VISTAN", so they cannot collide with it.
            If dbType.StartsWith("CALREVEL_") Then
                Return Config.DatabaseType.Cinema
            End If
            ' nonstandard db types
            If dbType.StartsWith("VISTACP") Then
                Return Config.DatabaseType.CardPromotions
            ElseIf dbType.StartsWith("VISTANF") Then
                Return Config.DatabaseType.Notifier
            Else
                Return Config.DatabaseType.Unknown
            End If
        End If
    End Function

    ''' <summary>
    ''' Exact match after invariant upper-casing, so "VISTAHO_2" and "VISTAV4" are Unknown here,
    ''' although GetAppDatabaseType classifies the same strings as HeadOffice and Cinema. A Nothing
    ''' dbType throws.
    ''' </summary>
    Public Shared Function GetDatabaseType(ByVal dbType As String) As Config.DatabaseType
        Select Case dbType.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
            Case "CALREVEL" : Return Config.DatabaseType.Cinema
            Case "VISTAHO" : Return Config.DatabaseType.HeadOffice
            Case "VISTAFS" : Return Config.DatabaseType.FilmProgramming
            Case "VISTAVM" : Return Config.DatabaseType.VoucherManagement
            Case "VERASITE" : Return Config.DatabaseType.StaffSchedulingCinema
            Case "VERAHO" : Return Config.DatabaseType.StaffSchedulingHeadOffice
            Case "VISTAIT" : Return Config.DatabaseType.WebFramework
            Case "VISTALOYALTY" : Return Config.DatabaseType.Loyalty
            Case "VISTACRECHE" : Return Config.DatabaseType.Creche
            Case "VISTASTF" : Return Config.DatabaseType.StoreAndForward
            Case "VISTAAP" : Return Config.DatabaseType.ApplicationPortal
            Case "VISTACP" : Return Config.DatabaseType.CardPromotions
            Case "VISTANF" : Return Config.DatabaseType.Notifier
            Case Else : Return Config.DatabaseType.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Unknown, and any value outside the listed members, gives an empty string.
    ''' </summary>
    Public Shared Function GetApplicationName(ByVal applicationType As Config.ApplicationType) As String
        Select Case applicationType
            Case Config.ApplicationType.CallCentre : Return "Call Centre"
            Case Config.ApplicationType.CardPromotions : Return "Card Promotions"
            Case Config.ApplicationType.CashDesk : Return "CashDesk"
            Case Config.ApplicationType.Cinema : Return "Cinema"
            Case Config.ApplicationType.Creche : Return "Crèche"
            Case Config.ApplicationType.FilmProgramming : Return "Film Programming"
            Case Config.ApplicationType.HeadOffice : Return "Head Office"
            Case Config.ApplicationType.InternetTicketing : Return "Internet Ticketing"
            Case Config.ApplicationType.IVR : Return "IVR"
            Case Config.ApplicationType.Loyalty : Return "Loyalty"
            Case Config.ApplicationType.StaffSchedulingCinema : Return "Staff Scheduling"
            Case Config.ApplicationType.StaffSchedulingHeadOffice : Return "Staff Scheduling Head Office"
            Case Config.ApplicationType.StaffTimeClock : Return "Staff Clock"
            Case Config.ApplicationType.VoucherManagement : Return "Vouchers and Gift Cards"
            Case Config.ApplicationType.WebFramework : Return "Connect"
            Case Config.ApplicationType.GroupSales : Return "Group Sales"
            Case Config.ApplicationType.Notifier : Return "Notifier"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Chains the prefix classification with the name table; for example, "VISTAHO2" gives "Head
    ''' Office" and "CALREVEL1" gives an empty string.
    ''' </summary>
    Public Shared Function GetApplicationName(ByVal appId As String) As String
        Return GetApplicationName(GetApplicationType(appId))
    End Function

    ''' <summary>
    ''' Unknown is not listed, so it falls through the Select to the empty-string return.
    ''' </summary>
    Public Shared Function GetDatabaseTypeName(ByVal databaseType As Config.DatabaseType) As String
        Select Case databaseType
            Case Config.DatabaseType.Cinema : Return "Cinema"
            Case Config.DatabaseType.HeadOffice : Return "Head Office"
            Case Config.DatabaseType.FilmProgramming : Return "Film Programming"
            Case Config.DatabaseType.VoucherManagement : Return "Vouchers and Gift Cards"
            Case Config.DatabaseType.StaffSchedulingCinema : Return "Staff Scheduling"
            Case Config.DatabaseType.StaffSchedulingHeadOffice : Return "Staff Scheduling Head Office"
            Case Config.DatabaseType.WebFramework : Return "Connect"
            Case Config.DatabaseType.Loyalty : Return "Loyalty"
            Case Config.DatabaseType.Creche : Return "Crèche"
            Case Config.DatabaseType.StoreAndForward : Return "Store and Forward"
            Case Config.DatabaseType.ApplicationPortal : Return "Application Portal"
            Case Config.DatabaseType.CardPromotions : Return "Card Promotions"
            Case Config.DatabaseType.Notifier : Return "Notifier"
        End Select
        Return String.Empty
    End Function

    ''' <summary>
    ''' Goes through the exact-match GetDatabaseType, so "VISTAHO_2" yields an empty name.
    ''' </summary>
    Public Shared Function GetDatabaseTypeName(ByVal dbType As String) As String
        Return GetDatabaseTypeName(GetDatabaseType(dbType))
    End Function

    ''' <summary>
    ''' Passes appId into provider selection as well, so the query runs on ConfigUser when
    ''' ConfigBase reports switches for that app, unless the registry install path is under Program
    ''' Files.
    ''' </summary>
    Public Shared Function HasAppSwitch(ByVal appId As String) As Boolean
        Dim provider As IConfigProvider
        provider = GetProvider(appId, False)
        Return provider.HasAppSwitch(appId)
    End Function

    Public Shared Function GetAppSwitch(ByVal appId As String) As List(Of String)
        Dim provider As IConfigProvider
        provider = GetProvider(appId, False)
        Return provider.GetAppSwitch(appId)
    End Function

    ''' <summary>
    ''' Uses the same appId-aware provider selection as HasAppSwitch.
    ''' </summary>
    Public Shared Function SetAppConnection(ByVal appId As String, ByVal appConnection As String) As Boolean
        Dim provider As IConfigProvider
        provider = GetProvider(appId, False)
        Return provider.SetAppConnection(appId, appConnection)
    End Function

    Public Shared Function GetAppPath() As String
        Dim provider As IConfigProvider
        provider = GetProvider(False)
        Return provider.GetAppPath()
    End Function

    ''' <summary>
    ''' Takes the root drive of the provider's application path through IOUtils.GetPathRootDrive.
    ''' </summary>
    Public Shared Function GetExecDrive() As String
        Return IOUtils.GetPathRootDrive(GetAppPath())
    End Function

    Public Shared Function GetCalrevelInstallPathFromReg() As String
        Dim provider As IConfigProvider
        provider = GetProvider(False)
        Return provider.GetCalrevelInstallPathFromReg()
    End Function

#End Region

    Public Shared Function GetCalrevelRootPath() As String
        Return GetCalrevelRootPath(False, False)
    End Function


    ''' <summary>
    ''' Both flags go to the provider unchanged; the parameterless overload sets both to False.
    ''' </summary>
    Public Shared Function GetCalrevelRootPath(ByVal onlyIfExists As Boolean, ByVal excludeSharePaths As Boolean) As String
        Dim provider As IConfigProvider
        provider = GetProvider(False)
        Return provider.GetCalrevelRootPath(onlyIfExists, excludeSharePaths)

    End Function


    Public Shared Function GetCalrevelDataPath() As String
        Return GetCalrevelDataPath(False)
    End Function

    ''' <summary>
    ''' An empty subdirectory name asks the provider for the data root itself; the Config, Log and
    ''' Temp getters below pass the constants instead.
    ''' </summary>
    Public Shared Function GetCalrevelDataPath(ByVal useAppPathAsRoot As Boolean) As String
        Return GetDataPath("", useAppPathAsRoot)
    End Function

    Public Shared Function GetCalrevelConfigPath() As String
        Return GetCalrevelConfigPath(False)
    End Function

    Public Shared Function GetCalrevelConfigPath(ByVal useAppPathAsRoot As Boolean) As String
        Return GetDataPath(DIR_CONFIG, useAppPathAsRoot)
    End Function

    Public Shared Function GetCalrevelLogPath() As String
        Return GetCalrevelLogPath(False)
    End Function

    Public Shared Function GetCalrevelLogPath(ByVal useAppPathAsRoot As Boolean) As String
        Return GetDataPath(DIR_LOG, useAppPathAsRoot)
    End Function

    Public Shared Function GetCalrevelTempPath() As String
        Return GetCalrevelTempPath(False)
    End Function

    Public Shared Function GetCalrevelTempPath(ByVal useAppPathAsRoot As Boolean) As String
        Return GetDataPath(DIR_TEMP, useAppPathAsRoot)
    End Function

#Region " ActiveX Interop Component ---------------------------------------------- "

    ''' <summary>
    ''' The COMType value goes to the provider unchanged, and the provider is always chosen with
    ''' useAppPathAsRoot False.
    ''' </summary>
    Public Shared Function GetCOMRegPath(ByVal progId As String, ByVal progType As COMType) As String
        Dim provider As IConfigProvider
        provider = GetProvider(False)
        Return provider.GetCOMRegPath(progId, progType)
    End Function

#End Region

#Region " Data Path Functions "

    ''' <summary>
    ''' Shared helper for every data-path getter; it forwards the flag to GetProvider with no appId
    ''' and the subdirectory name to the provider.
    ''' </summary>
    Private Shared Function GetDataPath(ByVal subdirectoryName As String, ByVal useAppPathAsRoot As Boolean) As String
        Dim provider As IConfigProvider
        provider = GetProvider(useAppPathAsRoot)
        Return provider.GetDataPath(subdirectoryName)
    End Function

    ''' <summary>
    ''' A substring test that ignores case, not a prefix test, against the Program Files and Common
    ''' Program Files folders. For example, if ProgramFiles resolves to "C:\Program Files", then
    ''' "C:\Program Files (x86)\App" also matches. An empty or Nothing path falls back to the
    ''' executing application's path.
    ''' </summary>
    Private Shared Function IsModeProgramFiles(ByVal currentFilePath As String) As Boolean
        ' if no file path is provided, assume the executing application's path
        If String.IsNullOrEmpty(currentFilePath) Then currentFilePath = IOUtils.GetExecutingAppPath

        ' installed under Program Files or Common Program Files
        If currentFilePath.IndexOf(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), StringComparison.OrdinalIgnoreCase) <> -1 _
        OrElse currentFilePath.IndexOf(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles), StringComparison.OrdinalIgnoreCase) <> -1 _
            Then
            Return True

        End If

        Return False

    End Function


    Private Shared Function IsModeCompactFx() As Boolean

        Return False

    End Function


    Private Shared Function IsModeAzure() As Boolean
        Return False
    End Function

    ' END mode-related switches

    Private Shared Function GetProvider(ByVal useAppPathAsRoot As Boolean) As IConfigProvider
        ' No appId is given, so the app-switch test in the overload below runs for an empty id.
        Return GetProvider("", useAppPathAsRoot)
    End Function

    ''' <summary>
    ''' The checks run in order and the first hit wins: app-path rooting, then an install path under
    ''' Program Files, then app switches for appId, and otherwise the ConfigBase instance used for
    ''' the checks. A new provider is built on every call with no caching, so each public call
    ''' repeats the registry and switch lookups.
    ''' </summary>
    Private Shared Function GetProvider(ByVal appId As String, ByVal useAppPathAsRoot As Boolean) As IConfigProvider
        ' this function manages the invocation based on a provider switch

        If IsModeCompactFx() Then Return New ConfigCompactFx()

        If IsModeAzure() Then Return New ConfigAzure()

        If useAppPathAsRoot Then Return New ConfigAppPathRoot()

        ' This instance answers the install-path and app-switch questions and is itself the result
        ' when neither applies.
        Dim provider As IConfigProvider = New ConfigBase()

        ' ConfigProgFiles is selected when installed under Program Files
        If IsModeProgramFiles(provider.GetCalrevelInstallPathFromReg()) Then Return New ConfigProgFiles()

        ' ConfigUser is selected on the basis of the presence of app switches
        If provider.HasAppSwitch(appId) Then Return New ConfigUser()

        Return provider

    End Function

#End Region

    ''' <summary>
    ''' Numbers differ from DatabaseType for the same names (WebFramework is 14 here and 7 there),
    ''' so casting a value from one enum to the other lands on the wrong member.
    ''' </summary>
    Public Enum ApplicationType As Integer
        Unknown = 0
        Cinema = 1
        HeadOffice = 2
        FilmProgramming = 3
        VoucherManagement = 4
        StaffSchedulingCinema = 5
        StaffSchedulingHeadOffice = 6
        InternetTicketing = 7
        CallCentre = 8
        IVR = 9
        Loyalty = 10
        Creche = 11
        StaffTimeClock = 12
        CashDesk = 13
        WebFramework = 14
        GroupSales = 15
        CardPromotions = 16
        Notifier = 17
    End Enum

    Public Enum COMType As Integer
        DLL = 0
        EXE = 2
    End Enum

    ''' <summary>
    ''' Returned by GetAppDatabaseType and GetDatabaseType, with Unknown (0) as the result for any
    ''' type string that matches nothing.
    ''' </summary>
    Public Enum DatabaseType As Integer
        Unknown = 0
        Cinema = 1
        HeadOffice = 2
        FilmProgramming = 3
        VoucherManagement = 4
        StaffSchedulingCinema = 5
        StaffSchedulingHeadOffice = 6
        WebFramework = 7
        Loyalty = 8
        Creche = 9
        StoreAndForward = 10
        ApplicationPortal = 11
        CardPromotions = 12
        Notifier = 13
    End Enum

End Class
