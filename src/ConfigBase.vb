Friend Class ConfigBase
    Implements IConfigProvider


    ''' <summary>
    ''' Orders drives for probing. D:\ sorts first, C:\ second, and all others follow by
    ''' String.Compare of their root names. For example, E:\, C:\, D:\ sort to D:\, C:\, E:\.
    ''' </summary>
    Private Class DriveInfoSorter
        Implements IComparer


        ''' <summary>
        ''' Throws ArgumentException when either argument is not a DriveInfo.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim drvX As System.IO.DriveInfo = TryCast(x, System.IO.DriveInfo)
            If (drvX Is Nothing) Then
                Throw New ArgumentException("Not a DriveInfo object", "x")
            End If
            Dim drvY As System.IO.DriveInfo = TryCast(y, System.IO.DriveInfo)
            If (drvY Is Nothing) Then
                Throw New ArgumentException("Not a DriveInfo object", "y")
            End If

            Dim rootX As String = drvX.RootDirectory.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
            Dim rootY As String = drvY.RootDirectory.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture)

            If (rootX = rootY) Then
                ' Handle this such that the higher priority is < 0
                Return 0
            ElseIf (rootX = "D:\" OrElse (rootX = "C:\" AndAlso rootY <> "D:\")) Then
                Return -1
            ElseIf (rootY = "D:\" OrElse (rootY = "C:\" AndAlso rootX <> "D:\")) Then
                Return 1
            Else
                Return String.Compare(rootX, rootY)
            End If

        End Function 'Compare


    End Class 'DriveInfoSorter

    ''' <summary>
    ''' Cached once per process and shared by every instance. The first HasAppSwitch call with a
    ''' non-empty appId decides the answer for all later calls, whatever appId they pass.
    ''' </summary>
    Private Shared _hasAppSwitch As Boolean?

#Region "Ini Access"

    Friend Overridable Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal defaultValue As String) As String
        Dim fileName As String = GetIniFileName(appName)
        If (String.IsNullOrEmpty(fileName)) Then
            Return defaultValue
        End If

        ' Reads with an empty default so that an empty result means the key is missing or blank.
        ' In that case the caller's default is written back, so a first read seeds the INI file
        ' with it.
        Dim result As String = GetIniSetting(appName, section, setting, "", fileName)

        If (String.IsNullOrEmpty(result)) Then
            SetIniSetting(appName, section, setting, defaultValue, fileName)
            Return defaultValue
        Else
            Return result
        End If

    End Function

    ''' <summary>
    ''' Each interface member forwards to the Overridable member, so overrides also take effect
    ''' through IConfigProvider.
    ''' </summary>
    Private Function IConfigProvider_GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal defaultValue As String) As String Implements IConfigProvider.GetIniSetting
        Return GetIniSetting(appName, section, setting, defaultValue)
    End Function

    Protected Overridable Function GetIniFileName(ByVal appName As String) As String
        Dim iniPath As String = Nothing

        ' Get the path to the ini file - should be in Config folder under the Calrevel root path
        iniPath = GetDataPath("Config")

        ' An empty data path falls back to the app folder. A path that was found but does not
        ' exist returns String.Empty, which callers treat as "no INI file": reads return the
        ' default and writes return False.
        If (String.IsNullOrEmpty(iniPath)) Then
            ' Could not detect the Calrevel App Data Folder - attempt to put under the 'App' folder
            iniPath = GetAppPath()
        ElseIf (Not System.IO.Directory.Exists(iniPath)) Then
            ' The path detected doesn't exist - error detecting the Calrevel root folder?
            LogMessageToEventLog("Calrevel", "Failed to create Calrevel Config directory at " & iniPath, Nothing, "")
            Return String.Empty
        End If
        Dim fileName As String = System.IO.Path.Combine(iniPath, appName & ".ini")

        ' This must run before the empty file is created below. Once the target exists,
        ' CopySampleIniIfExists returns at once, and File.Copy does not overwrite.
        CopySampleIniIfExists(fileName, appName)

        If Not String.IsNullOrEmpty(fileName) AndAlso Not System.IO.File.Exists(fileName) AndAlso Not IOUtils.CreateFileSafe(fileName) Then
            LogMessageToEventLog("Calrevel", "Failed to create INI file at " & fileName, Nothing, "")
            Return String.Empty
        End If

        Return fileName
    End Function

    Friend Overridable Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal defaultValue As String, ByVal fileName As String) As String
        Dim returnValue As String = ""
        Dim length As Integer = 100
        Dim size As Integer
        If (String.IsNullOrEmpty(fileName)) Then
            Return defaultValue
        End If

        If defaultValue Is Nothing Then defaultValue = ""
        ' Grows the buffer until the value fits. The API returns length - 1 when it had to
        ' truncate. With the first buffer of 100 a cut value reports 99, and the next try uses
        ' 200, then 400. A value exactly length - 1 long also triggers one more read, which then
        ' returns it whole.
        Do
            returnValue = New String(" "c, length)
            size = NativeMethods.GetPrivateProfileString(section, _
                    setting, defaultValue, returnValue, length, fileName)

            If size = length - 1 Then
                ' The result was truncated - the API returns length - 1 if the string was truncated to fit
                length = length * 2
            Else
                ' We read the value...
                Exit Do
            End If

        Loop

        Return returnValue.Substring(0, size)

    End Function

    Private Function IConfigProvider_GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal defaultValue As String, ByVal fileName As String) As String Implements IConfigProvider.GetIniSetting
        Return GetIniSetting(appName, section, setting, defaultValue, fileName)
    End Function

    Protected Overridable Sub CopySampleIniIfExists(ByVal targetFileName As String, ByVal appName As String)

        If (System.IO.File.Exists(targetFileName)) Then
            Return
        End If

        Dim appPath As String = GetAppPath()
        Dim sampleIniFileName As String = System.IO.Path.Combine(appPath, "Sample_" & appName & ".ini")
        ' Search order for a sample file: the app folder, then the app Config folder, then the
        ' data Config folder. The first one found wins.
        If (System.IO.File.Exists(sampleIniFileName)) Then
            ' Fine - We found it
        ElseIf (System.IO.File.Exists(sampleIniFileName)) Then
            ' Also fine
        Else
            sampleIniFileName = IOUtils.AppendFolderSeparator(System.IO.Path.Combine(appPath, "Config")) & "Sample_" & appName & ".ini"
            If (Not System.IO.File.Exists(sampleIniFileName)) Then
                sampleIniFileName = System.IO.Path.Combine(GetDataPath("Config"), "Sample_" & appName & ".ini")
                If (Not System.IO.File.Exists(sampleIniFileName)) Then
                    sampleIniFileName = String.Empty
                End If
            End If
        End If

        ' Copy failures, including the target appearing in the meantime, are swallowed. The file
        ' is then created empty by the caller.
        If (Not String.IsNullOrEmpty(sampleIniFileName)) Then
            ' We found a suitable sample file! - try and copy it... (Ignore errors)
            Try
                ' Overwrite set (by default) to false
                System.IO.File.Copy(sampleIniFileName, targetFileName)
            Catch ex As System.Exception

            End Try
        End If

    End Sub

    Friend Overridable Function SetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal value As String) As Boolean
        Dim iniFileName As String = ""

        iniFileName = GetIniFileName(appName)
        'here added for new ini and cfg files
        If (iniFileName = "") Then
            Return False
        ElseIf Not System.IO.File.Exists(iniFileName) Then
            Return False
        End If
        Return SetIniSetting(appName, section, setting, value, iniFileName)
    End Function

    Private Function IConfigProvider_SetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal value As String) As Boolean Implements IConfigProvider.SetIniSetting
        Return SetIniSetting(appName, section, setting, value)
    End Function

    Friend Overridable Function SetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal value As String, ByVal fileName As String) As Boolean

        If (String.IsNullOrEmpty(fileName)) Then
            Return False
        End If

        ' Writing never creates the file; a missing file returns False. Any exception from the API
        ' call also returns False.
        If Not System.IO.File.Exists(fileName) Then
            Return False
        End If
        Try
            ' WritePrivateProfileString returns 0 on failure. The read-only flag is cleared and
            ' the write is retried exactly once.
            If (NativeMethods.WritePrivateProfileString(section, setting, value, fileName) = 0) Then
                'Error may be file is read-only, so attempt to clear that flag then retry
                IOUtils.ClearFileReadOnly(fileName)
                If (NativeMethods.WritePrivateProfileString(section, setting, value, fileName) = 0) Then
                    Return False
                End If
            End If
        Catch
            Return False
        End Try
        Return True
    End Function

    Private Function IConfigProvider_SetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal value As String, ByVal fileName As String) As Boolean Implements IConfigProvider.SetIniSetting
        Return SetIniSetting(appName, section, setting, value, fileName)
    End Function

#End Region

    Friend Overridable Function GetIniSection(ByRef sectionName As String, ByRef iniFile As String) As String
        Dim returnValue As String

        returnValue = ""
        ' Changing from 255 to higher value since this section can be longer
        Dim retLen As Integer = 1024
        Dim iRetLen As Integer

        Dim tempArray As String

        ' Grows the buffer until the whole section fits. The API reports retLen - 2 when the
        ' section was cut off. The result keeps the Chr(0) between entries but not the final
        ' terminator. For example, "A=1", "B=2" come back as "A=1" & Chr(0) & "B=2" & Chr(0),
        ' which is 8 characters.
        Do
            tempArray = New String(ControlChars.NullChar, retLen)
            iRetLen = NativeMethods.GetPrivateProfileSection(sectionName, tempArray, retLen, iniFile)
            ' Return value is the length of the string
            ' Value returned doesn't include terminating NULL
            ' So if string termated by 2 null chars, return value is 2 smaller than length of string

            If iRetLen = retLen - 2 Then
                retLen = retLen * 2
            Else
                tempArray = Left(tempArray, iRetLen)
                returnValue = tempArray
                Exit Do
            End If
        Loop

        Return returnValue

    End Function

    Private Function IConfigProvider_GetIniSection(ByRef sectionName As String, ByRef iniFile As String) As String Implements IConfigProvider.GetIniSection
        Return GetIniSection(sectionName, iniFile)
    End Function

#Region "Calrevel Install Location Detection"
    ''' <summary>
    ''' The native key is tried before the Wow6432Node key. Both are opened for QueryValues only and
    ''' closed in Finally.
    ''' </summary>
    Friend Overridable Function GetCalrevelInstallPathFromReg() As String

        Dim key As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\ValvaRenClient"
        Dim keyX64 As String = "Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\ValvaRenClient"
        Dim valueName As String = "InstallLocation"


        Dim returnValue As String = ""
        Dim regKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            ' If run under 32-bit platform, will always get correct key provided platform is set to 32 bit
            ' If run under 64 bit platform (with 32 bit bit enabled - it won't (default config) 
            '  Calling 32 bit Calrevel app under 64 bit puts it in the Wow6432Node
            '  If the 64 bit version was installed, as it registers to both locations, then the Install Path
            '  would be the same for the Wow6432Node (32 bit) version and the 64 bit version
            regKey = OpenRegKey(key)
            If regKey IsNot Nothing Then
                returnValue = CType(regKey.GetValue(valueName), String)
            Else
                ' DId we find the Wow6432Node (32 bit) version?
                regKey = OpenRegKey(keyX64)
                If regKey IsNot Nothing Then
                    returnValue = CType(regKey.GetValue(valueName), String)
                End If
            End If
        Catch ex As System.Exception
            LogMessageToEventLog("Calrevel", ex.ToString(), Nothing, "Failed to access the Calrevel install registry keys.")
        Finally
            If regKey IsNot Nothing Then
                regKey.Close()
                regKey = Nothing
            End If
        End Try

        ' An existing folder is returned with a trailing separator. A missing folder, or an
        ' exception while checking it, clears the result.
        If Not String.IsNullOrEmpty(returnValue) Then

            Try
                If (System.IO.Directory.Exists(returnValue)) Then
                    Return IOUtils.AppendFolderSeparator(returnValue)
                End If
                returnValue = ""
            Catch ex As System.Exception
                ' For some reason, the stored path doesn't resolve, or the platform blocked access to it
                ' Try the file system probing method
                returnValue = ""
            End Try

        Else
            LogMessageToEventLog("Calrevel", "The Calrevel install path returned an empty value.", Nothing, "Failed to access the Calrevel Install registry keys.")
        End If

        Return returnValue
    End Function

    Private Function IConfigProvider_GetCalrevelInstallPathFromReg() As String Implements IConfigProvider.GetCalrevelInstallPathFromReg
        Return GetCalrevelInstallPathFromReg()
    End Function

    Protected Overridable Function OpenRegKey(ByVal key As String) As Microsoft.Win32.RegistryKey
        Return Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key, _
            Microsoft.Win32.RegistryKeyPermissionCheck.Default, _
            System.Security.AccessControl.RegistryRights.QueryValues)
    End Function
#End Region

#Region "Calrevel Config Data Access"

    Friend Overridable Function GetConfigData(ByVal appName As String) As String

        Dim msg As String
        Dim localCacheFileName As String = ""
        Dim serverCacheFileName As String = ""
        Dim dbControlPath As String = ""
        Dim localCachePath As String = ""
        Dim errorCode As Integer = 0
        Dim errorText As String = ""
        Dim serverContent As String = ""
        Dim localContent As String = ""
        Dim forceRefresh As Boolean = False

        dbControlPath = GetConfigServerPath(appName)

        ' With no server control path, the ConfigDB folder under the root is read directly and the
        ' server cache is bypassed.
        If String.IsNullOrEmpty(dbControlPath) Then
            ' We cannot access the server config path - if local config file exists use that
            localCachePath = GetLocalConfigDBPath()
            localCacheFileName = VDFUtils.GetOverrideVDFName(localCachePath, appName)

            If localCacheFileName = "" Then
                LogMessage("CalrevelConfigUtility", "The local file CALREVEL.vdf at '" & localCachePath & "' does not exist - Legacy configuration mode cannot be used.", Nothing)
                Return ""
            Else
                LogMessage("CalrevelConfigUtility", "Local configuration mode is being used with file '" & localCacheFileName & "'.  To avoid local config mode ensure the Calrevel Client Common Components are installed.", Nothing)
                VDFUtils.ReadConfig(localCachePath & localCacheFileName, localContent)
                Return localContent
            End If
        End If

        localCachePath = GetLocalCachePathFromServerPath(dbControlPath)
        localCacheFileName = VDFUtils.GetOverrideVDFName(localCachePath, appName)


        Call VDFUtils.ReadConfig(localCachePath & localCacheFileName, localContent)

        forceRefresh = VDFUtils.IsLocalConfigRefreshRequired(localCachePath & localCacheFileName, localContent)

        ' The server copy is read only when the local cache needs refreshing. Otherwise the local
        ' cache content is returned without touching the server.
        If forceRefresh = True Then

            Try

                If Not System.IO.Directory.Exists(dbControlPath) Then
                    LogMessage("CalrevelConfigUtility", "Error reading server vdf content. The file derived via VDF Probing: '" & _
                    serverCacheFileName & "' for AppId: '" & appName & "' does not exist or is inaccessible. " & _
                    "Error: " & errorCode & " Desc: " & errorText & ControlChars.CrLf & _
                    ". Local Cache will not be refreshed ", Nothing)
                Else
                    serverCacheFileName = VDFUtils.GetOverrideVDFName(dbControlPath, appName)

                    VDFUtils.ReadConfig(dbControlPath & serverCacheFileName, serverContent)


                End If


            Catch
            End Try
        End If

        If (serverContent = "") And (localContent = "") Then
            ' Couldn't access anything!
            msg = "Error reading server and local vdf content for AppId: '" & appName & _
                "'. Local file: '" & localCacheFileName & "'. " & _
                "Server file: '" & serverCacheFileName & "'"
            LogMessage("CalrevelConfigUtility", msg, Nothing)
            Return ""
        ElseIf (serverContent = "") Then
            ' Failed to get the Server Content - return the local content
            If forceRefresh Then
                VDFUtils.WriteConfig(appName, localContent, localCachePath & localCacheFileName)
            End If
            Return localContent
        Else
            ' The server content was updated (Successfully) So copy the contents of it 
            ' directly into the local cache (Even if the contents are the same, we can still update the time)
            ' Only update the local cache file if the timestamp needs updating or the content has changed
            ' Fixes Reported Bug #120 : Will prevent locking out access if a user has the config window open in an administrator tool.
            If (localContent <> serverContent) Or (forceRefresh) Then
                VDFUtils.WriteConfig(appName, serverContent, localCachePath & serverCacheFileName)
            End If
            Return serverContent
        End If

    End Function

    Private Function IConfigProvider_GetConfigData(ByVal appName As String) As String Implements IConfigProvider.GetConfigData
        Return GetConfigData(appName)
    End Function

    ''' <summary>
    ''' Creates Config\Cache under the root when it is missing.
    ''' </summary>
    Protected Overridable Function GetLocalConfigCachePath() As String
        ' Return the path to the local "Cache" Directory
        ' (Configuration files that we have detected from the server path are copied here)
        Dim configPath As String
        configPath = GetDataPath("Config")
        configPath = System.IO.Path.Combine(configPath, "Cache")
        IOUtils.CreateFolderIfNotExists(configPath)
        Return IOUtils.AppendFolderSeparator(configPath)
    End Function

    ''' <summary>
    ''' Creates the root and its ConfigDB folder when missing.
    ''' </summary>
    Protected Overridable Function GetLocalConfigDBPath() As String
        ' Return the path to the local "config file"
        Dim configPath As String
        configPath = GetCalrevelRootPath(False, False)
        IOUtils.CreateFolderIfNotExists(configPath)
        configPath = System.IO.Path.Combine(configPath, "ConfigDB")
        IOUtils.CreateFolderIfNotExists(configPath)
        Return IOUtils.AppendFolderSeparator(configPath)
    End Function

    Private Function GetLocalCachePathFromServerPath(ByVal serverPath As String) As String
        ' Return the path to the local directory that matches that of the server path
        ' Calrevel directory
        ' Calrevel\<Server Name>
        ' Calrevel\<Server Name>\\<Physical Data Directory>

        ' For example - the server config path is:
        '  P:\Calrevel\
        ' The local path used will be:
        '  C:\Calrevel\Config\Data\Cache\p\ConfigDB\    (for Desktop 2009)

        Dim serverName As String
        Dim dbName As String
        Dim cachePath As String = ""
        Dim serverPath2 As String

        ' A path shorter than three characters yields "", which has no server name to mirror.
        If Len(serverPath) < 3 Then
            ' The server path isn't long enough for there to be a valid server
            Return ""
        End If

        If Right(serverPath, 1) = "\" Then
            serverPath2 = Mid(serverPath, 1, Len(serverPath) - 1)
        Else
            serverPath2 = serverPath
        End If

        ' Builds Cache\<server>\<last folder>\ under the local Config folder.
        ' "\\srv\share\ConfigDB\" gives server "srv" and folder "ConfigDB". "P:\Calrevel\" gives
        ' server "P" and folder "Calrevel", because the trailing "\" is removed first.
        If Left(serverPath2, 2) = "\\" Then
            ' Deal with Network servers
            ' \\servername\share\path
            serverName = Mid(serverPath2, 3, InStr(3, serverPath2, "\", CompareMethod.Text) - 3)
        ElseIf InStr(1, serverPath2, ":", CompareMethod.Text) Then
            ' Local, or mapped network drives
            serverName = Mid(serverPath2, 1, InStr(1, serverPath2, ":", CompareMethod.Text) - 1)
        Else
            ' Server Only contains the server name
            serverName = Mid(serverPath2, 1, InStr(1, serverPath2, "\", CompareMethod.Text) - 1)
        End If

        dbName = Mid(serverPath2, InStrRev(serverPath2, "\") + 1)
        ' Get the config server path
        cachePath = IOUtils.AppendFolderSeparator(GetLocalConfigCachePath()) & serverName
        ' Each level is created separately so the returned path exists.
        IOUtils.CreateFolderIfNotExists(cachePath)
        cachePath = IOUtils.AppendFolderSeparator(cachePath) & dbName
        IOUtils.CreateFolderIfNotExists(cachePath)
        Return IOUtils.AppendFolderSeparator(cachePath)

    End Function

    Protected Overridable Function GetConfigServerPath(ByVal appName As String) As String
        Dim dbControlPath As String
        Try
            dbControlPath = GetDBControlFolder(appName)
            ' The first attempt maps the app id to a database type. The second uses the name
            ' itself as the database type.
            If (dbControlPath = "") Then
                dbControlPath = GetDBControlFolderForDBType(appName)
            End If

            If dbControlPath <> String.Empty Then
                Return IOUtils.AppendFolderSeparator(dbControlPath)
            Else
                LogMessage("CalrevelConfigUtility", "No DBControl Folder path returned using VDF probing for AppName: " & appName & ". Consult associated error logs for more detail.", Nothing)
            End If
            Return ""

        Catch
            Return ""

        Finally

        End Try
    End Function

    Private Function GetDBControlFolderForDBType(ByVal databaseType As String) As String
        'Get DBControlfolder via legacy registry method
        Return GetDBControlFolderName(databaseType)
    End Function

    Protected Overridable Function GetDBControlFolder(ByVal appId As String) As String

        Dim databaseType As String = ""

        ' Get the database type stored for this app id
        databaseType = GetDBTypeFromAppId(appId)
        Return GetDBControlFolderName(databaseType)

    End Function

    Friend Overridable Function GetDBTypeFromAppId(ByVal appId As String) As String
        ' Get the name of the database server that contains the Config details (visConfig etc)
        ' for the given App Id

        ' We'll be reading the DBCONTROL files this time - they'll be in the control folder as setup on installation
        ' We then need to move on to using the data folder


        Dim controlFilePath As String = ""
        Dim localControlFilePath As String = ""
        Dim databaseType As String = ""

        ' Read the dbcontrol file from the path detected (also make copy to local cache if required)

        ' Evaluate the DBControl Path - If accessible and set correctly, use it...
        controlFilePath = GetCalrevelRootPath(False, False)
        controlFilePath = System.IO.Path.Combine(controlFilePath, "Control\AppControl.ini")

        'Get the database type if exists
        If System.IO.File.Exists(controlFilePath) Then

            'Get the database type
            databaseType = GetIniSetting("", "APPDATABASETYPE", appId, "", controlFilePath).Trim()

            If Not databaseType = "" Then
                Return databaseType
            End If

        End If

        'If DBControlPath doesn't resolve, try and take AppControl.ini from _INSTALL folder
        Try
            localControlFilePath = GetAppUpgradeSourceFolder() & "_INSTALL\AppControl.ini"
            ' Fallback to the copy in the upgrade source folder's _INSTALL. A hit is written back
            ' to the control file so later reads find it there. The write is skipped when the
            ' control file does not exist.
            databaseType = GetIniSetting("", "APPDATABASETYPE", appId, "", localControlFilePath).Trim()
            If Not databaseType = "" Then
                SetIniSetting("", "APPDATABASETYPE", appId, databaseType, controlFilePath)
                Return databaseType
            End If
        Catch ex As System.Exception
            'default not found so just return the appid. This was just in case not found in control folder - and it wasnt found
            ' in the _INSTALL folder that should always exist....
        End Try

        'Default not found so just return the appid.
        Return appId

    End Function

    Private Function IConfigProvider_GetDBTypeFromAppId(ByVal appId As String) As String Implements IConfigProvider.GetDBTypeFromAppId
        Return GetDBTypeFromAppId(appId)
    End Function

#Region "APP SWITCH CONNECTION"

    ''' <summary>
    ''' Returns False for an empty appId without touching the cache.
    ''' </summary>
    Public Function HasAppSwitch(ByVal appId As String) As Boolean Implements IConfigProvider.HasAppSwitch
        If String.IsNullOrEmpty(appId) Then
            Return False
        End If

        If (Not _hasAppSwitch.HasValue) Then
            ' Only need to check in the AppControl.ini for the first access
            appId = GetDBTypeFromAppId(appId)
            Dim sServerConfigPath As String = GetAppSwitchIniSection(appId)
            _hasAppSwitch = Not String.IsNullOrEmpty(sServerConfigPath)
        End If

        If (Not _hasAppSwitch.HasValue) Then
            Return False
        Else
            Return _hasAppSwitch.Value
        End If

    End Function


    Friend Function GetAppSwitch(ByVal appId As String) As List(Of String)
        Return GetAppSwitch(appId, False)
    End Function

    Private Function IConfigProvider_GetAppSwitch(ByVal appId As String) As List(Of String) Implements IConfigProvider.GetAppSwitch
        Return GetAppSwitch(appId)
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty appId or when no matching section exists.
    ''' </summary>
    Friend Function GetAppSwitch(ByVal appId As String, ByVal getSwitchConnection As Boolean) As List(Of String)
        If String.IsNullOrEmpty(appId) Then
            Return Nothing
        End If

        appId = GetDBTypeFromAppId(appId)
        Dim serverConfigPath As String = GetAppSwitchIniSection(appId)
        Dim returnedList As List(Of String)
        If Not String.IsNullOrEmpty(serverConfigPath) Then
            ' The section text is Chr(0)-separated. The trailing Chr(0) is trimmed first so Split
            ' does not add an empty last entry. "A=1" & Chr(0) & "B=2" & Chr(0) becomes {"A=1",
            ' "B=2"}.
            returnedList = New List(Of String)(serverConfigPath.TrimEnd(ControlChars.NullChar).Split(ControlChars.NullChar))
            Dim appIndex As Integer = 0
            ' Without getSwitchConnection only the part before "=" is kept, so "A=1" becomes "A".
            ' Entries with no "=", or that start with "=", are left whole.
            If Not getSwitchConnection Then
                For appIndex = 0 To returnedList.Count - 1
                    If (returnedList(appIndex).IndexOf("=") > 0) Then
                        returnedList(appIndex) = returnedList(appIndex).Split("="c)(0).Trim()
                    End If
                Next
            End If

            Return returnedList
        End If

        Return Nothing
    End Function

    Private Function GetAppSwitchIniSection(ByVal appId As String) As String
        If String.IsNullOrEmpty(appId) Then
            Return Nothing
        End If

        Dim databaseType As String = GetDBTypeFromAppId(appId)
        If String.IsNullOrEmpty(databaseType) Then
            Return Nothing
        End If

        ' We'll be reading the DBCONTROL files this time - they'll be in the control folder as setup on installation
        ' We then need to move on to using the data folder
        Dim controlFilePath As String = ""
        Dim sectionName As String
        Dim sResult As String

        ' Get the DBCONTROL parameter from the VDF files
        controlFilePath = GetCalrevelRootPath(False, False)
        controlFilePath = System.IO.Path.Combine(controlFilePath, "Control\AppControl.ini")


        sResult = ""
        If System.IO.File.Exists(controlFilePath) Then
            ' The section name is the database type plus "DATABASES", so type "FIN" reads
            ' [FINDATABASES].
            sectionName = databaseType & "DATABASES"
            sResult = GetIniSection(sectionName, controlFilePath).Trim()
        End If

        'If DBControlPath doesn't resolve, try and take AppControl.ini from _INSTALL folder
        If String.IsNullOrEmpty(sResult) Then
            Try
                Dim sLocalAppControlpath As String = ""

                sLocalAppControlpath = GetAppUpgradeSourceFolder() & "_INSTALL\AppControl.ini"
                sectionName = databaseType & "DATABASES"
                sResult = GetIniSection(sectionName, sLocalAppControlpath).Trim()
            Catch ex As Exception
            End Try
        End If
        Return sResult
    End Function

    ''' <summary>
    ''' This base version always returns False. It is Overridable so a derived provider can supply
    ''' the behaviour.
    ''' </summary>
    Public Overridable Function SetAppConnection(ByVal appId As String, ByVal appConnection As String) As Boolean Implements IConfigProvider.SetAppConnection
        Return False
    End Function


    ''' <summary>
    ''' Reads APPUPGRADESOURCEFOLDER from [CONTROL] in LocalControl.ini. Callers append
    ''' "_INSTALL\AppControl.ini" to it.
    ''' </summary>
    Private Function GetAppUpgradeSourceFolder() As String
        Dim localControlFilePath As String

        ' Get the Folder for the _INSTALL files...

        localControlFilePath = GetCalrevelRootPath(False, False)
        localControlFilePath = System.IO.Path.Combine(localControlFilePath, "Control\LocalControl.ini")

        Dim sSourceUpgradeFolder As String
        sSourceUpgradeFolder = GetIniSetting("", "CONTROL", "APPUPGRADESOURCEFOLDER", "", localControlFilePath).Trim()
        Return IOUtils.AppendFolderSeparator(sSourceUpgradeFolder)

    End Function


#End Region

#Region "DB CONTROL FOLDER"

    ''' <summary>
    ''' Returns String.Empty for an empty type, a missing LocalControl.ini or a missing key. Any
    ''' found path ends with a separator.
    ''' </summary>
    Protected Overridable Function GetDBControlFolderName(ByVal databaseType As String) As String

        If String.IsNullOrEmpty(databaseType) Then
            Return String.Empty
        End If

        Dim localControlFilePath As String
        Dim dbControlPathItem As String
        Dim dbControlPath As String


        localControlFilePath = GetCalrevelRootPath(False, False)
        localControlFilePath = System.IO.Path.Combine(localControlFilePath, "Control\LocalControl.ini")

        If Not System.IO.File.Exists(localControlFilePath) Then
            Return String.Empty
        End If

        ' The key name is built from the trimmed, upper-cased type. " fin" reads
        ' DBCONTROLFOLDER_FIN from [CONTROL] in LocalControl.ini.
        dbControlPathItem = "DBCONTROLFOLDER_" & databaseType.Trim().ToUpper(System.Globalization.CultureInfo.InvariantCulture)

        dbControlPath = GetIniSetting("", "CONTROL", dbControlPathItem, "", localControlFilePath)

        ' Check for a value - return an empty string if we got nothing back!
        If dbControlPath = "" Then
            Return String.Empty
        End If

        ' Have the path - make sure it has a terminating "\" (This module will also need it)
        dbControlPath = IOUtils.AppendFolderSeparator(dbControlPath)

        Return dbControlPath

    End Function

#End Region

#End Region

#Region "Calrevel Path Detection"
    ''' <summary>
    ''' Nothing is cached, so every call repeats the registry read and, failing that, the drive
    ''' probe. Logging inside this method goes straight to the event log. Going through LogMessage
    ''' would call GetDataPath and re-enter this method.
    ''' </summary>
    Friend Overridable Function GetCalrevelRootPath(ByVal onlyIfExists As Boolean, ByVal excludeSharePaths As Boolean) As String

        ' Get the root path for Calrevel - starting with the local path
        ' specified in the registry and then checking from this to see
        ' if it's valid.  Also does the same for config data.

        Dim root As String
        Dim localCalrevel As String
        Dim fi As System.IO.FileInfo

        ' First, attempt to detect via registry method
        root = GetCalrevelInstallPathFromReg()
        If Not String.IsNullOrEmpty(root) Then
            localCalrevel = root
        Else
            Try

                Dim pathsChecked As New List(Of String)()
                Dim pathsCheckedString As String = String.Empty

                ' No registery entry found - fallback on file system probing
                root = IOUtils.AppendFolderSeparator(ProbeCalrevelDirectories(pathsChecked, excludeSharePaths))
                ' When probing fails, every path tried is logged in a single event entry.
                If String.IsNullOrEmpty(root) Then
                    For Each path As String In pathsChecked
                        pathsCheckedString = String.Concat(pathsCheckedString, path, Environment.NewLine)
                    Next
                    LogMessageToEventLog("Calrevel", "Paths Checked: " + pathsCheckedString, Nothing, "Failed to probe for Calrevel Install location using file system probing")

                    ' Uses the registered path of the COM server's file. Its folder is taken as
                    ' the root only when that folder exists.
                    root = GetCOMRegPath("visVersionChk.control", Config.COMType.DLL)
                    If Not (String.IsNullOrEmpty(root)) Then
                        fi = New System.IO.FileInfo(root)
                        If (fi IsNot Nothing) Then

                            'Get the Install path from the COM object/program path
                            root = fi.DirectoryName
                            If Not (String.IsNullOrEmpty(root)) Then
                                If System.IO.Directory.Exists(root) = True Then
                                    localCalrevel = IOUtils.AppendFolderSeparator(root)
                                    Exit Try
                                End If
                            End If
                        End If
                    End If

                    ' Path wasn't found yet - if we only want it if it exists set - return empty string!
                    If (onlyIfExists) Then
                        localCalrevel = ""
                        Exit Try
                    End If


                    ' Path wasn't found still... not much we can do before defaulting....
                    LogMessageToEventLog("Calrevel", "Failed to probe for Calrevel Install location using visVersionChk registry path", Nothing, "")
                    root = IOUtils.GetPathRootDrive(GetAppPath())
                    If Not (String.IsNullOrEmpty(root)) Then
                        root = System.IO.Path.Combine(root, "Calrevel")
                        root = IOUtils.AppendFolderSeparator(root)
                        LogMessageToEventLog("Calrevel", "Path used: " + root, Nothing, "Failed to probe for Calrevel Install location - defaulting to application root path.")
                    End If

                End If

                ' Keeps the result non-Nothing even when every fallback fails.
                If root Is Nothing Then
                    root = String.Empty
                End If

                localCalrevel = root

            Catch ex As System.Exception
                LogMessageToEventLog("Calrevel", ex.ToString(), Nothing, "Unexpected exception encountered detecting Calrevel Install location")
                localCalrevel = ""
            End Try
        End If
        Return localCalrevel
    End Function

    Private Function IConfigProvider_GetCalrevelRootPath(ByVal onlyIfExists As Boolean, ByVal excludeSharePaths As Boolean) As String Implements IConfigProvider.GetCalrevelRootPath
        Return GetCalrevelRootPath(onlyIfExists, excludeSharePaths)
    End Function

    ''' <summary>
    ''' Each preference runs over every drive before the next one starts. A LocalControl.ini on any
    ''' drive therefore wins over a bare Control folder on D:. pathsChecked collects every candidate
    ''' for the event log.
    ''' </summary>
    Private Function ProbeCalrevelDirectories(ByRef pathsChecked As List(Of String), ByVal localDriveOnly As Boolean) As String
        ' Return nothing if the directory was not found.

        Dim drives() As System.IO.DriveInfo = GetLogicalDrives()
        ' Sort the drives so that C: comes before D: etc
        ' We enumerate the local drives before network shares in case the network probe for local file name fails the
        ' first time (possibly a machine restart causes the shares to be slow) and we go from network to local and
        ' find a potentially older version of the files on the local drivce!
        Dim path As String = String.Empty

        ' First preference - a drive where we find the drive the vdf control file directly
        ' Normally is D:\Calrevel\Control\LocalControl.Ini
        path = ProbeCalrevelDirectory("Control\LocalControl.ini", "", pathsChecked, localDriveOnly, drives)

        If path <> "" Then
            Return path
        End If

        ' Second Preference is the Control Folder by itself in case the LocalControl.ini is not setup or accessible
        path = ProbeCalrevelDirectory("", "Control", pathsChecked, localDriveOnly, drives)

        If path <> "" Then
            Return path
        End If

        ' Third preference is the visVersionChk.dll file - control federation version control and allows for custom folder spec
        path = ProbeCalrevelDirectory("visVersionChk.dll", "", pathsChecked, localDriveOnly, drives)
        If path <> "" Then
            Return path
        End If


        ' Fourth preference is the ConfigDB Folder by itself in case the LocalControl.ini is not setup or accessible
        path = ProbeCalrevelDirectory("", "ConfigDB", pathsChecked, localDriveOnly, drives)

        If path <> "" Then
            Return path
        End If

        Return ""
    End Function

    Protected Overridable Function GetLogicalDrives() As System.IO.DriveInfo()
        Return System.IO.DriveInfo.GetDrives()
    End Function

    Private Shared Function ProbeCalrevelDirectory(ByVal fileName As String, _
        ByVal directoryName As String, ByRef pathsChecked As List(Of String), _
        ByVal localDriveOnly As Boolean, ByVal drives() As System.IO.DriveInfo) As String

        Dim directory As String
        ' For controlled installations, if this code is executing then we must have been unable to find the VCI entry in the registry.
        ' This may be able to lead to us picking up a directory "incorrectly" (possibly being the server instead of the user directory).
        ' The reason for going to the filesystem...
        ' A) this code may be executing in debug mode where the Calrevel app path != Calrevel install path.
        ' B) this code may be redistributed in another product where instead of a local/network version of Calrevel the end user/client has another product installed.
        ' C) the registry key was deleted inadvertently or some other corruption.
        ' The reason why the Calrevel app path may be incorrect for a controlled install
        ' A) the user has a version of Calrevel installed locally and a networked version. The mapped drive letter may be correct or incorrect which will misdirect the app path.
        ' B) the user has never installed Calrevel locally and only has it installed on a network or path (say the Calrevel path is 10 directories back from the app path - (then may need to set by registry or think of new code).

        ' Check the path to see if we can find the following

        ' One of the following control files exists
        '    <root>/Control/LocalControl.Ini    = Pointers to the control folder has been found
        '    <root>/visVersionChk.dll        = The EXE of the version checker has been found

        ' Or one of the following folders exists
        '    <root>/Control        = The Control folder has been found
        '    <root>/ConfigDB        = The ConfigDB folder has been found

        ' Using this technique, if we didn't find a match through the local registry, search
        ' For the root of the "\\<servername>\Calrevel" on the network,
        ' (never searches for the local drive for the network version;
        ' the local version is assumed to exist only under \\<host>\Calrevel

        directory = String.Empty

        ' Unless local drives only are requested, the share \\<this host>\Calrevel\ is tried before
        ' any drive letter.
        If Not localDriveOnly Then
            directory = "\\" + System.Net.Dns.GetHostName() + "\Calrevel\"

            ' fileName takes precedence over directoryName. When both are empty, the Calrevel folder
            ' itself is tested.
            If fileName <> "" Then
                pathsChecked.Add(System.IO.Path.Combine(directory, fileName))
                If (System.IO.File.Exists(System.IO.Path.Combine(directory, fileName))) Then
                    Return directory
                End If
            ElseIf directoryName <> "" Then
                pathsChecked.Add(System.IO.Path.Combine(directory, directoryName))
                If (System.IO.Directory.Exists(System.IO.Path.Combine(directory, directoryName))) Then
                    Return directory
                End If
            Else
                pathsChecked.Add(directory)
                If (System.IO.Directory.Exists(directory)) Then
                    Return directory
                End If
            End If
        End If

        ' Sorts the caller's array in place, putting D: first, then C:, then the rest.
        Array.Sort(drives, 0, drives.Length, New DriveInfoSorter())

        ' In the case where the above fails or does not include the Network
        ' search for root of the \\<servername>\Calrevel path on the local drive
        ' (in case no network is in place currently).
        ' Else, search to see if the root folder of the local drive has the calrevel root folder
        ' Do this in alphabetical order, back from C (underneath). In cases where the local computer
        ' decided to dual-boot with multiple partitions, use the first one first.

        For Each drive As System.IO.DriveInfo In drives
            ' Drive root "d:\" combined with "Calrevel\" gives "D:\Calrevel\".
            directory = System.IO.Path.Combine(drive.RootDirectory.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture), "Calrevel\")

            If Not (String.IsNullOrEmpty(fileName)) Then
                pathsChecked.Add(System.IO.Path.Combine(directory, fileName))
                If (System.IO.File.Exists(System.IO.Path.Combine(directory, fileName))) Then
                    Return directory
                End If
            ElseIf Not (String.IsNullOrEmpty(directoryName)) Then
                pathsChecked.Add(System.IO.Path.Combine(directory, directoryName))
                If (System.IO.Directory.Exists(System.IO.Path.Combine(directory, directoryName))) Then
                    Return directory
                End If
            Else
                pathsChecked.Add(directory)
                If (System.IO.Directory.Exists(directory)) Then
                    Return directory
                End If
            End If
        Next

        Return String.Empty
    End Function

    Friend Overridable Function GetAppPath() As String
        Return IOUtils.GetExecutingAppPath()
    End Function


    Private Function IConfigProvider_GetAppPath() As String Implements IConfigProvider.GetAppPath
        Return GetAppPath()
    End Function

    ''' <summary>
    ''' Creates the subfolder when one is named. The path is returned with a trailing separator only
    ''' if the folder exists, and String.Empty otherwise.
    ''' </summary>
    Friend Overridable Function GetDataPath(ByVal subdirectoryName As String) As String
        ' Get the path to be used for DATA storage from the data folder (under Calrevel)
        Dim dataPath As String

        dataPath = ""
        ' Always use the 'config directory'
        dataPath = GetCalrevelRootPath(False, False)

        If Not String.IsNullOrEmpty(subdirectoryName) Then
            ' If the sub directory name is spefified - use it!
            dataPath = System.IO.Path.Combine(dataPath, subdirectoryName)

            ' Make sure that the path for the data folder exists
            IOUtils.CreateFolderIfNotExists(dataPath)
        End If

        ' Return data path if it exists (or path to Calrevel if nothing...)
        Try
            If Not String.IsNullOrEmpty(dataPath) AndAlso _
                System.IO.Directory.Exists(dataPath) Then
                Return IOUtils.AppendFolderSeparator(dataPath)
            End If
            Return String.Empty

        Catch ex As System.Exception
            ' Trapped error
            Return String.Empty
        End Try
    End Function

    Private Function IConfigProvider_GetDataPath(ByVal subdirectoryName As String) As String Implements IConfigProvider.GetDataPath
        Return GetDataPath(subdirectoryName)
    End Function
#End Region

#Region "LOGGING"
    Friend Overridable Function LogMessage(ByVal appName As String, ByVal message As String, _
        ByVal messageArray As Object) As Boolean

        ' Log the given messages from Calrevel
        Dim logFile As String
        Dim logFileStream As System.IO.StreamWriter
        Dim errMsg As String

        logFileStream = Nothing
        errMsg = Nothing

        Dim messageTime As DateTime = Date.Now()
        Dim success As Boolean = False
        Dim logPath As String

        ' Get the path to use from the data path
        logPath = GetDataPath("Log")
        ' Get the name of the log file to write to
        logFile = IOUtils.GetLogFileName(logPath, appName, False)

        ' When there is no log file, or it cannot be opened, the message goes to the event log and
        ' False is returned.
        If String.IsNullOrEmpty(logFile) Then
            ' No log file found - log all messages to the event log
            LogMessageToEventLog(appName, message, ConvertMessageArray(CType(messageArray, Object())), errMsg)

            Return False
        End If

        Try
            ' Open the log file and write the message...
            logFileStream = IOUtils.OpenStreamWriter(logFile, errMsg)
            If (logFileStream Is Nothing) Then
                ' We couldn't access the log file - write messages to the event log
                LogMessageToEventLog(appName, message, ConvertMessageArray(CType(messageArray, Object())), errMsg)

                Return False
            End If

            Dim lLBoundMsg As Integer
            Dim lUBoundMsg As Integer
            Dim aTempString() As String

            ' The millisecond count is joined into the format pattern, so it comes out as literal
            ' digits after the seconds.
            logFileStream.WriteLine("Log Date: " & messageTime.ToString("ddd dd MMM yyyy HH:mm:ss " & messageTime.Millisecond))

            ' When an array is given, its elements are written one per line in place of message.
            If Not IsNothing(messageArray) AndAlso IsArray(messageArray) Then
                aTempString = ConvertMessageArray(CType(messageArray, Object()))
                lLBoundMsg = LBound(aTempString)
                lUBoundMsg = UBound(aTempString)

                ' Write each element in the array as part of the log message
                For i As Integer = lLBoundMsg To lUBoundMsg
                    If (aTempString(i) IsNot Nothing) Then
                        logFileStream.WriteLine(aTempString(i).ToString())
                    Else
                        logFileStream.WriteLine(String.Empty)
                    End If
                Next i
            Else
                logFileStream.WriteLine(message)
            End If

            ' The blank line separates one entry from the next.
            logFileStream.WriteLine("")

            success = True

        Catch ex As System.Exception

            ' Log the error detected to the event log
            LogMessageToEventLog(appName, message, ConvertMessageArray(CType(messageArray, Object())), ex.Message)

            ' Continue normal error handling processing (to work out what happened
            success = False

        Finally
            ' Flush and Close run on every path once the writer is open, including after a failed
            ' write.
            If Not (logFileStream Is Nothing) Then
                logFileStream.Flush()
                logFileStream.Close()
            End If

        End Try

        Return success

    End Function

    Private Function IConfigProvider_LogMessage(ByVal appName As String, ByVal message As String, ByVal messageArray As Object) As Boolean Implements IConfigProvider.LogMessage
        Return LogMessage(appName, message, messageArray)
    End Function

    ''' <summary>
    ''' Trace output is written only to the trace log file. Every failure is silent and never
    ''' reaches the event log.
    ''' </summary>
    Friend Overridable Sub LogTraceMessage(ByVal appName As String, ByVal codeMember As String, ByVal codeStage As String, ByVal detail As String)
        ' Log the given trace message from a Non-Visual Calrevel Component
        Dim logFileStream As System.IO.StreamWriter = Nothing
        Dim errMsg As String = ""

        Dim traceMessage As New System.Text.StringBuilder() ' String
        Dim dateTimeOfTrace As DateTime = Nothing

        Dim logPath As String
        Dim logFile As String

        Try

            dateTimeOfTrace = Date.Now()


            logPath = GetDataPath("Log")

            logFile = IOUtils.GetLogFileName(logPath, appName, True)
            If logFile = String.Empty Then Exit Sub

            logFileStream = IOUtils.OpenStreamWriter(logFile, errMsg)
            If (logFileStream Is Nothing) Then Exit Sub

            traceMessage.Append("Time: " & dateTimeOfTrace.ToString("yyyy-MM-dd HH:mm:ss:" & dateTimeOfTrace.Millisecond))
            traceMessage.Append("  Member: " & codeMember & "  Stage: " & codeStage & "  Detail: " & detail)

            ' The extra NewLine plus WriteLine leaves a blank line after each trace entry.
            traceMessage.Append(Environment.NewLine)
            logFileStream.WriteLine(traceMessage.ToString())

        Catch ex As System.Exception
            ' Trapped error
            ' Trace is not written to the event log as too spammy!
        Finally
            If Not (logFileStream Is Nothing) Then
                logFileStream.Flush()
                logFileStream.Close()
            End If
        End Try

    End Sub

    Private Sub IConfigProvider_LogTraceMessage(ByVal appName As String, ByVal codeMember As String, ByVal codeStage As String, ByVal detail As String) Implements IConfigProvider.LogTraceMessage
        LogTraceMessage(appName, codeMember, codeStage, detail)
    End Sub

    ''' <summary>
    ''' Turns each element to text, with Nothing elements becoming String.Empty. A Nothing array
    ''' returns Nothing. VB array bounds are upper bounds, so three elements give GetUpperBound 2
    ''' and New String(2) holds three slots. An empty array gives GetUpperBound -1 and an empty
    ''' result.
    ''' </summary>
    Private Shared Function ConvertMessageArray(ByVal messageArray As Object()) As String()
        Dim stringArray As String()

        If messageArray IsNot Nothing Then
            stringArray = New String(messageArray.GetUpperBound(0)) {}
            For i As Integer = 0 To messageArray.GetUpperBound(0)
                If (messageArray(i) IsNot Nothing) Then
                    stringArray(i) = messageArray(i).ToString()
                Else
                    stringArray(i) = String.Empty
                End If
            Next i
        Else
            stringArray = Nothing
        End If

        Return stringArray
    End Function

    ''' <summary>
    ''' Every failure is swallowed. If the event log cannot be reached, the message is lost.
    ''' </summary>
    Private Sub LogMessageToEventLog(ByVal appName As String, ByVal message As String, ByVal messageArray As String(), ByVal headerMessage As String)
        ' Log the given message from Calrevel into the event log - this should only be in the event that the
        ' given log files cannot be accessed.  

        ' We only work out the details as to which log files are accessed if we can also write to the event log
        ' Otherwise no logging occurs

        Dim lLBoundMsg As Integer
        Dim lUBoundMsg As Integer
        Dim eventLog As System.Diagnostics.EventLog = Nothing
        Dim entryMessage As String

        Try
            ' Continue only if we can access the event log
            eventLog = CType(GetEventLog(), System.Diagnostics.EventLog)
            If (eventLog Is Nothing) Then
                Exit Try
            End If

            entryMessage = "The following error or information Log(s) could not be written to the Log file for App '" & appName & "' - the Log files may not be accessible or the logs were generated while detecting the Calrevel install location."
            If Not String.IsNullOrEmpty(headerMessage) Then
                entryMessage = entryMessage & Environment.NewLine & headerMessage
            End If

            'If there is an entry message, then take it out of the array and write it as an error.  
            If Not IsNothing(messageArray) AndAlso IsArray(messageArray) Then
                eventLog.WriteEntry(entryMessage, System.Diagnostics.EventLogEntryType.[Error])

                lLBoundMsg = LBound(messageArray)
                lUBoundMsg = UBound(messageArray)
                For lIndex As Integer = lLBoundMsg To lUBoundMsg
                    If (messageArray(lIndex) IsNot Nothing) Then
                        eventLog.WriteEntry(messageArray(lIndex).ToString(), System.Diagnostics.EventLogEntryType.Error)
                    End If
                Next lIndex
            Else
                eventLog.WriteEntry(entryMessage & Environment.NewLine & message, System.Diagnostics.EventLogEntryType.[Error])
            End If

        Catch ex As System.Exception
            ' Continue the over-arching error handling and do nothing here
        Finally
            If eventLog IsNot Nothing Then eventLog.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the local Application log with source "Calrevel Log". It is Overridable so the log
    ''' target can be replaced.
    ''' </summary>
    Protected Overridable Function GetEventLog() As Object
        Return New System.Diagnostics.EventLog("Application", ".", "Calrevel Log")
    End Function

#End Region

#Region "COM Object Registry Detection"

    ''' <summary>
    ''' Resolves the ProgID in HKEY_CLASSES_ROOT to its CLSID. That CLSID's LocalServer32 (EXE) or
    ''' InprocServer32 (DLL) default value is returned. Any missing step or exception returns "".
    ''' </summary>
    Friend Overridable Function GetCOMRegPath(ByVal progId As String, ByVal progType As Config.COMType) As String
        Dim returnvalue As String = ""
        Dim clsid As String = ""

        Dim progKey As Microsoft.Win32.RegistryKey = Nothing
        Dim clsidKey As Microsoft.Win32.RegistryKey = Nothing

        Dim regComType As String = ""

        Try
            progKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(progId & "\Clsid")
            If progKey Is Nothing Then
                Return ""
            Else
                clsid = CType(progKey.GetValue("", ""), String)

                If String.IsNullOrEmpty(clsid) Then
                    Return ""
                End If
            End If

            If progType = Config.COMType.EXE Then
                regComType = "\LocalServer32"
            Else
                regComType = "\InprocServer32"
            End If

            ' Fall back to the Wow6432Node key if the first one doesn't resolve
            clsidKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("CLSID\" & clsid & regComType)
            If (clsidKey Is Nothing) Then
                clsidKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("Wow6432Node\CLSID\" & clsid & regComType)
            End If

            If clsidKey Is Nothing Then
                Return ""
            End If

            returnvalue = CType(clsidKey.GetValue("", ""), String)

            Return returnvalue
        Catch ex As Exception

            Return ""

        Finally
            ' This runs even after the early Returns, so both keys are always closed.
            If progKey IsNot Nothing Then
                progKey.Close()
                progKey = Nothing
            End If
            If clsidKey IsNot Nothing Then
                clsidKey.Close()
                clsidKey = Nothing
            End If

        End Try

    End Function

    Private Function IConfigProvider_GetCOMRegPath(ByVal progId As String, ByVal progType As Config.COMType) As String Implements IConfigProvider.GetCOMRegPath
        Return GetCOMRegPath(progId, progType)
    End Function

#End Region

#Region "Interop Methods"
    ''' <summary>
    ''' ANSI kernel32 profile functions. VBByRefStr lets the API fill the preallocated VB string
    ''' buffers. Sizes are passed in characters.
    ''' </summary>
    Private NotInheritable Class NativeMethods

        ''' <summary>
        ''' The private constructor prevents instances; only the Shared declarations are used.
        ''' </summary>
        Private Sub New()

        End Sub

        <System.Runtime.InteropServices.DllImport("kernel32", EntryPoint:="GetPrivateProfileStringA", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, ExactSpelling:=True, _
          SetLastError:=True)> _
        Public Shared Function _
        GetPrivateProfileString( _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef applicationName As String, _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef keyName As String, _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef defaultValue As String, _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef returnedString As String, _
        ByVal size As Integer, _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef fileName As String) _
        As Integer
        End Function


        <System.Runtime.InteropServices.DllImport("kernel32", EntryPoint:="WritePrivateProfileStringA", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, ExactSpelling:=True, _
          SetLastError:=True)> _
        Public Shared Function _
        WritePrivateProfileString( _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef applicationName As String, _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef keyName As String, _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef defaultValue As String, _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef fileName As String) _
        As Integer
        End Function


        ' ===================================================================================================+
        ' kernel32 prototypes
        ' ===================================================================================================+

        <System.Runtime.InteropServices.DllImport("kernel32", EntryPoint:="GetPrivateProfileSectionA", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, ExactSpelling:=True, _
          SetLastError:=True)> _
        Public Shared Function _
        GetPrivateProfileSection( _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef applicationName As String, _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef returnedString As String, _
        ByVal size As Integer, _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef fileName As String) _
        As Integer
        End Function
    End Class 'NativeMethods


#End Region

End Class
