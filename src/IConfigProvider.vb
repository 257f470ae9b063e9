Friend Interface IConfigProvider

    ''' <summary>
    ''' Returns the configuration data for a specific app.
    ''' </summary>
    ''' <param name="appName">App name</param>
    ''' <returns>App configuration data</returns>
    Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal defaultValue As String) As String

    ''' <summary>
    ''' Returns the configuration data for a specific app.
    ''' </summary>
    ''' <param name="appName">App name</param>
    ''' <returns>App configuration data</returns>
    ''' <remarks>If the file does not exist, it will be created.</remarks>
    Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal defaultValue As String, ByVal fileName As String) As String

    Function SetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal value As String) As Boolean

    Function SetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal value As String, ByVal fileName As String) As Boolean

    Function GetIniSection(ByRef sectionName As String, ByRef iniFile As String) As String

    Function LogMessage(ByVal appName As String, ByVal message As String, ByVal messageArray As Object) As Boolean

    Sub LogTraceMessage(ByVal appName As String, ByVal codeMember As String, ByVal codeStage As String, ByVal detail As String)

    ''' <summary>
    ''' Returns path to the config data folder
    ''' </summary>
    ''' <returns>Path</returns>
    Function GetDataPath(ByVal subdirectoryName As String) As String

    ''' <summary>
    ''' Returns path to the log file folder
    ''' </summary>
    ''' <returns>Path</returns>
    Function GetCalrevelRootPath(ByVal onlyIfExists As Boolean, ByVal excludeSharePaths As Boolean) As String

    Function GetAppPath() As String

    Function GetCalrevelInstallPathFromReg() As String

    ''' <summary>
    ''' Returns the configuration data for a specific app.
    ''' </summary>
    ''' <param name="appName">App name</param>
    ''' <returns>App configuration data</returns>
    Function GetConfigData(ByVal appName As String) As String

    Function GetCOMRegPath(ByVal progId As String, ByVal progType As Config.COMType) As String

    Function GetDBTypeFromAppId(ByVal appId As String) As String

    Function HasAppSwitch(ByVal appId As String) As Boolean

    Function GetAppSwitch(ByVal appId As String) As List(Of String)

    ''' <summary>
    ''' When setting appConnection to string.Empty, any entry in the
    ''' Windows registry will be removed for the supplied appId parameter.
    ''' </summary>
    Function SetAppConnection(ByVal appId As String, ByVal appConnection As String) As Boolean

End Interface
