Option Explicit On 

Imports System.IO
Imports System.Globalization

'''*******************************************************************************
''' <summary>
''' Configuration whose data, cache and config DB paths are rooted at the application path.
''' </summary>
Friend Class ConfigAppPathRoot
    Inherits ConfigBase

#Region " Constructors "
    '''*******************************************************************************
    ''' <summary>Initializes a new instance of the <see cref="ConfigAppPathRoot"></see> class.</summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region " IConfigProvider Implementation "

    ''' -----------------------------------------------------------------------------
    ''' <summary>Get Application Data Path.  In this case, the
    ''' path to the application executable.</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Friend Overrides Function GetDataPath(ByVal subdirectoryName As String) As String
        ' subdirectoryName is ignored here; no subfolder is added or created.
        Return MyBase.GetAppPath()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>Given an appName ('Calrevel2.ini') return the contents of the ini file
    '''  or other application config file found from the root path of the application.</summary>
    ''' <remarks>When the config file doesn't exist the result may simply
    '''   be String.Empty.</remarks>
    ''' -----------------------------------------------------------------------------
    Friend Overrides Function GetConfigData(ByVal appName As String) As String
        Dim iniPath As String = VDFUtils.GetOverrideVDFName(MyBase.GetAppPath(), appName)
        Dim sResult As String = ""
        VDFUtils.ReadConfig(iniPath, sResult)
        Return sResult
    End Function

#End Region

#Region " Protected Methods "
    '''*******************************************************************************
    ''' <summary>Gets the local config folder path.</summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetLocalConfigCachePath() As String
        ' The cache, the config DB and the data all share the application folder in this class.
        Return MyBase.GetAppPath()
    End Function

    '''*******************************************************************************
    ''' <summary>Gets the local config DB folder path.</summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetLocalConfigDBPath() As String
        Return MyBase.GetAppPath()
    End Function

#End Region

End Class

''' <summary>
''' Return configurations for applications running with full (system, admin-level)
''' rights on the machine.
''' </summary>
''' <remarks></remarks>
Friend Class ConfigProgFiles
    Inherits ConfigBase

#Region " Constructors "
    '''*******************************************************************************
    ''' <summary>Initializes a new instance of the <see cref="ConfigProgFiles"></see> class.</summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region " Overrides "
    '''*******************************************************************************
    ''' <summary>Copies the sample INI file to the configs folder if it doesn't already exist.
    ''' Looks in 'ProgFiles\Calrevel\Config\Sample_(appName).ini'. Otherwise defers to the
    ''' base implementation.</summary>
    ''' <param name="targetFileName"></param>
    ''' <param name="appName"></param>
    ''' <remarks>Since more than one process/thread can access this function 
    ''' simultaneously it is possible that the copy operation fails, in which case
    ''' the base implementation is used.</remarks>
    Protected Overrides Sub CopySampleIniIfExists(ByVal targetFileName As String, ByVal appName As String)
        ' An existing target is never overwritten, and the base implementation is not called
        ' either.
        If Not File.Exists(targetFileName) Then
            ' Environment.SpecialFolder.ProgramFiles gives the x86 folder for a 32-bit process on
            ' 64-bit Windows, so the sample is looked up there in that case. For appName "Calrevel2"
            ' the file is Sample_Calrevel2.ini under Calrevel\Config.
            Dim iniPathFileName As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Calrevel\Config\Sample_" & appName & ".ini"
            If File.Exists(iniPathFileName) Then
                Try
                    File.Copy(iniPathFileName, targetFileName)
                Catch ex As Exception
                    ' Fall back to the base implementation
                    MyBase.CopySampleIniIfExists(targetFileName, appName)
                End Try
            Else
                MyBase.CopySampleIniIfExists(targetFileName, appName)
            End If
        End If
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>Returns the CALREVEL root directory path.
    ''' Tries the parent folder of the application path if it is named 'Calrevel', then
    ''' <c>SpecialFolder.ProgramFiles</c> with 'Calrevel' appended, then the application path.
    ''' </summary>
    ''' <param name="onlyIfExists"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------- 
    Friend Overrides Function GetCalrevelRootPath(ByVal onlyIfExists As Boolean, ByVal excludeSharePaths As Boolean) As String
        ' Try to find the root folder from the parent folder of the application path
        ' The root is expected to be either:
        '   (a) the parent folder if it is named 'Calrevel'
        '   (b) ProgramFiles\Calrevel if that folder exists
        '   (c) the application path otherwise
        '
        Dim configPath As String = GetAppPath()

        ' Parent is Nothing when the application path is a drive root, which is why the IsNot
        ' Nothing test comes first.
        Dim parentFolder As DirectoryInfo = New DirectoryInfo(configPath).Parent

        ' The name test ignores case, so an application in ...\CALREVEL\Bin resolves to the
        ' ...\CALREVEL\ folder above it.
        If parentFolder IsNot Nothing AndAlso
                 parentFolder.Name.ToLower = "calrevel" Then
            Return IOUtils.AppendFolderSeparator(parentFolder.FullName)
        Else
            Dim calrevelRootPath As String
            calrevelRootPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Calrevel")
            If Directory.Exists(calrevelRootPath) Then
                Return IOUtils.AppendFolderSeparator(calrevelRootPath)
            Else
                Return IOUtils.AppendFolderSeparator(configPath)
            End If
        End If
    End Function

    '''*******************************************************************************
    ''' <summary>Returns the CALREVEL Application data path. On a <c>System</c> 
    ''' machine, data is stored in <c>SpecialFolder.CommonApplicationData</c>.</summary>
    ''' <param name="subdirectoryName">If specified, the path is appended with the 
    ''' subdirectory name, which is created if it doesn't exist.</param>
    ''' <returns>String.Empty if the directory doesn't exist.</returns>
    ''' <remarks>
    ''' The data folder is (CommonApplicationData)\Calrevel, e.g. C:\ProgramData\Calrevel.
    ''' </remarks>
    Friend Overrides Function GetDataPath(ByVal subdirectoryName As String) As String
        Dim dataDirectory As String
        dataDirectory = GetAppDataDirectory()

        ' GetAppDataDirectory has already created the Calrevel folder; this also covers a subfolder
        ' being added below.
        IOUtils.CreateFolderIfNotExists(dataDirectory)
        If Not String.IsNullOrEmpty(subdirectoryName) Then
            dataDirectory = IO.Path.Combine(dataDirectory, subdirectoryName)
            IOUtils.CreateFolderIfNotExists(dataDirectory)
        End If

        Try
            ' String.Empty is returned rather than a path to a folder that does not exist, so
            ' callers must test for empty.
            If Not String.IsNullOrEmpty(dataDirectory) AndAlso Directory.Exists(dataDirectory) Then
                Return IOUtils.AppendFolderSeparator(dataDirectory)
            Else
                Return String.Empty
            End If
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns the data folder if this machine is a system or server machine
    ''' e.g. C:\ProgramData\Calrevel\
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetAppDataDirectory() As String
        Dim applicationDataPath As String
        applicationDataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        applicationDataPath = IO.Path.Combine(applicationDataPath, "Calrevel")

        IOUtils.CreateFolderIfNotExists(applicationDataPath)

        Return IOUtils.AppendFolderSeparator(applicationDataPath)
    End Function

#End Region
End Class

''' <summary>
''' Every path and config member returns String.Empty and GetAppSwitch returns Nothing, so callers
''' must handle empty results from this provider.
''' </summary>
Friend Class ConfigAzure
    Implements IConfigProvider

#Region " Constructors "
    '''*******************************************************************************
    ''' <summary>Initializes a new instance of the <see cref="ConfigAzure"></see> class.</summary>
    ''' <remarks></remarks>
    Public Sub New()

    End Sub
#End Region

#Region " IConfigProvider Implementation "

    Friend Function GetAppPath() As String Implements IConfigProvider.GetAppPath
        Return String.Empty
    End Function

    Friend Function GetDataPath(ByVal subdirectoryName As String) As String Implements IConfigProvider.GetDataPath
        Return String.Empty
    End Function

    Friend Function GetCalrevelRootPath(ByVal onlyIfExists As Boolean, excludeSharePaths As Boolean) As String Implements IConfigProvider.GetCalrevelRootPath
        Return String.Empty
    End Function

    Friend Function GetCalrevelInstallPathFromReg() As String Implements IConfigProvider.GetCalrevelInstallPathFromReg
        Return String.Empty
    End Function

    Friend Function GetDBTypeFromAppId(ByVal appId As String) As String Implements IConfigProvider.GetDBTypeFromAppId
        ' The appId is passed back unchanged as the database type.
        Return appId
    End Function

    Public Function HasAppSwitch(ByVal appId As String) As Boolean Implements IConfigProvider.HasAppSwitch
        Return False
    End Function

    Public Function GetAppSwitch(ByVal appId As String) As System.Collections.Generic.List(Of String) Implements IConfigProvider.GetAppSwitch
        ' This is Nothing, not an empty list; callers that call Find or Count on the result must
        ' check first.
        Return Nothing
    End Function

    Public Function SetAppConnection(ByVal appId As String, ByVal appConnection As String) As Boolean Implements IConfigProvider.SetAppConnection
        Return False
    End Function

    Public Function GetCOMRegPath(ByVal progId As String, ByVal progType As Config.COMType) As String Implements IConfigProvider.GetCOMRegPath
        Return String.Empty
    End Function

    Friend Function GetConfigData(ByVal appName As String) As String Implements IConfigProvider.GetConfigData
        Return String.Empty
    End Function

    Friend Function GetIniSection(ByRef sectionName As String, ByRef iniFile As String) As String Implements IConfigProvider.GetIniSection
        Return String.Empty
    End Function

    Private Shared Function GetSettingKey(ByVal appName As String, _
                                   ByVal section As String, _
                                   ByVal setting As String) As String
        ' For ("App", "Sec", "Key") the result is "App_Sec_Key".
        Return String.Format("{0}_{1}_{2}", appName, section, setting)
    End Function

    Friend Function SetIniSetting(ByVal appName As String, _
                          ByVal section As String, _
                          ByVal setting As String, _
                          ByVal value As String, _
                          ByVal fileName As String) As Boolean Implements IConfigProvider.SetIniSetting
        ' fileName is not used; the call goes to the four-argument overload.
        Return SetIniSetting(appName, section, setting, value)
    End Function

    ''' <summary>
    ''' Sets the IniSetting.
    ''' </summary>
    ''' <param name="appName"></param>
    ''' <param name="section"></param>
    ''' <param name="setting"></param>
    ''' <param name="value"></param>
    ''' <returns>True unless there is an exception.</returns>
    Friend Function SetIniSetting(ByVal appName As String, _
                          ByVal section As String, _
                          ByVal setting As String, _
                          ByVal value As String) As Boolean Implements IConfigProvider.SetIniSetting

        Try

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Retrieves the IniSetting for (appName, section, setting).
    ''' </summary>
    ''' <param name="appName"></param>
    ''' <param name="section"></param>
    ''' <param name="setting"></param>
    ''' <param name="defaultValue"></param>
    ''' <returns>defaultValue.</returns>
    Friend Overridable Function GetIniSetting(ByVal appName As String, _
                          ByVal section As String, _
                          ByVal setting As String, _
                          ByVal defaultValue As String, _
                          ByVal fileName As String) As String Implements IConfigProvider.GetIniSetting

        ' fileName is not used; the call goes to the four-argument overload.
        Return GetIniSetting(appName, section, setting, defaultValue)

    End Function

    Friend Function GetIniSetting(ByVal appName As String, _
                          ByVal section As String, _
                          ByVal setting As String, _
                          ByVal defaultValue As String) As String Implements IConfigProvider.GetIniSetting

        Return defaultValue
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Writes the string array to the log assigned to the specified application.
    ''' </summary>
    ''' <param name="appName">Name of the application object</param>
    ''' <param name="message">Default message if Message is not an array</param>
    ''' <param name="messageArray">Array of log messages</param>
    ''' <returns>true unless an exception occurs.</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Friend Function LogMessage(ByVal appName As String, _
                                   ByVal message As String, _
                                   ByVal messageArray As Object) As Boolean Implements IConfigProvider.LogMessage
        Dim currentDate As Date = Date.Now()
        ' Build a string that holds the text to log.
        Dim activityLog As New Text.StringBuilder
        Dim arrSize, i As Integer

        Try

            ' Put date and time in log
            activityLog.AppendFormat(CultureInfo.CurrentUICulture, "Log Date: {0}:{1} ", currentDate.ToString("ddd dd MMM yyyy HH:mm:ss"), currentDate.Millisecond)

            ' When an array is given, message is ignored. An array of value types such as
            ' Integer() cannot be cast to Object(), so the cast throws and the method returns
            ' False.
            If Not IsNothing(messageArray) AndAlso IsArray(messageArray) Then

                ' Loop thru array and write each element
                Dim messageStringArray As Object() = CType(messageArray, Object())
                arrSize = UBound(messageStringArray)
                For i = LBound(messageStringArray) To arrSize
                    activityLog.Append(messageStringArray(i) & Environment.NewLine)
                Next i

            Else
                ' not an array so just write the string 
                activityLog.Append(message & Environment.NewLine)
            End If

            ' Save string to log.
            WriteLog(appName, activityLog.ToString())

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>Write any trace messages to a trace log for an app as needed.</summary>
    ''' <param name="appName">Name of the app whose trace log filename is LogTrace.appName.</param>
    ''' <param name="codeMember">Code member '.Instance.Method'</param>
    ''' <param name="codeStage">Code stage - Begin, Middle, End etc.</param>
    ''' <param name="detail">Any details.</param>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Friend Sub LogTraceMessage(ByVal appName As String, _
                                   ByVal codeMember As String, _
                                   ByVal codeStage As String, _
                                   ByVal detail As String) Implements IConfigProvider.LogTraceMessage
        ' Build a string that holds the text to log.
        Dim traceMessage As New Text.StringBuilder
        Dim messageDate As Date = Date.Now()

        ' Exceptions are swallowed here, so a failed trace never reaches the caller.
        Try
            ' Put date and time in log
            traceMessage.AppendFormat(CultureInfo.CurrentUICulture, "TraceLog.{0}", appName)
            ' Milliseconds are unpadded here as well, so the times do not sort as text.
            traceMessage.Append(String.Format(" Time: {0}:{1}{2}", messageDate.ToString("yyyy-MM-dd HH:mm:ss"), messageDate.Millisecond, Environment.NewLine))
            traceMessage.Append(String.Format(" Member: {0}  Stage: {1}  Detail: {2}{3}", codeMember, codeStage, detail, Environment.NewLine))

            ' Save string to log.
            WriteLog(appName, traceMessage.ToString())
        Catch
        End Try
    End Sub

    Private Sub WriteLog(ByVal fileName As String, _
                 ByVal content As String)
        Try
        Catch
            ' do nothing
        End Try
    End Sub

#End Region

End Class

''' <summary>
''' Configuration reading and writing INI files directly, with the event log and
''' registry of the local machine.
''' </summary>
Friend Class ConfigCompactFx
    Inherits ConfigBase

#Region " Constructors "

    '''*******************************************************************************
    ''' <summary>Initializes a new instance of the <see cref="ConfigCompactFx"></see> class.</summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region " Overrides "

    ''' <summary>
    ''' Keys and section names are compared case-insensitively after trimming. The first matching
    ''' key in any section with that name wins, including a repeated section later in the file.
    ''' </summary>
    Friend Overrides Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal defaultValue As String, ByVal fileName As String) As String
        Dim inSection As Boolean = False
        Dim iniReader As System.IO.TextReader = Nothing

        Try
            iniReader = System.IO.TextReader.Synchronized(New System.IO.StreamReader(fileName))

            Dim line As String
            Dim posEquals As Integer

            While iniReader.Peek <> -1
                line = iniReader.ReadLine().Trim

                posEquals = line.IndexOf("=")
                ' posEquals > 0 rejects lines that start with "=", so they are never treated as a
                ' key.
                If inSection AndAlso posEquals > 0 AndAlso posEquals <= line.Length - 1 Then
                    ' We are in the section. Look for the Setting
                    If String.Compare(setting, line.Substring(0, posEquals).TrimEnd, True) = 0 Then
                        ' Everything after the first "=" is the value, with leading spaces
                        ' removed. For example, "Path = a=b" gives "a=b".
                        Return line.Substring(posEquals + 1, line.Length - posEquals - 1).TrimStart
                    End If

                ElseIf line.Length > 2 AndAlso line(0) = "[" AndAlso line(line.Length - 1) = "]" Then
                    ' We have found a new section
                    inSection = (String.Compare(section, line.Substring(1, line.Length - 2).Trim, True) = 0)
                End If
            End While
        Catch e As System.IO.FileNotFoundException
            ' ok if file isn't found
        Catch e As System.IO.DirectoryNotFoundException
            ' ok if file isn't found
        Catch ex As IO.IOException
            ' ok at times
        Finally
            If iniReader IsNot Nothing Then iniReader.Close()
        End Try

        ' A missing file or folder, an I/O error, or a missing section or key all give the
        ' caller's default.
        Return defaultValue
    End Function

    ''' <summary>
    ''' Only FileNotFoundException and DirectoryNotFoundException are absorbed; any other I/O error
    ''' reaches the caller.
    ''' </summary>
    Friend Overrides Function GetIniSection(ByRef sectionName As String, ByRef iniFile As String) As String
        Dim mySectionContents As System.IO.StreamReader
        Dim inSection As Boolean = False

        ' Build the result string
        Dim myResults As String = String.Empty

        mySectionContents = Nothing
        Try
            mySectionContents = IO.File.OpenText(iniFile)

            ' loop thru file and save all lines of section as one string
            While mySectionContents.Peek <> -1
                Dim line As String = mySectionContents.ReadLine().Trim

                If line.Length > 2 AndAlso line(0) = "[" AndAlso line(line.Length - 1) = "]" Then
                    ' We have found a new section
                    inSection = (String.Compare(sectionName, line.Substring(1, line.Length - 2).Trim, True) = 0)

                ElseIf inSection AndAlso Not String.IsNullOrEmpty(line) AndAlso Not line.TrimStart.StartsWith(";") Then
                    ' We are in the section, add the current line to the result and ignore all lines starting with ";"
                    myResults = myResults & line.Trim & ControlChars.NullChar
                End If
            End While
        Catch ex As System.IO.FileNotFoundException
        Catch ex As System.IO.DirectoryNotFoundException
        Finally
            If mySectionContents IsNot Nothing Then
                'Clean up the objects
                mySectionContents.Close()
            End If
        End Try

        Return myResults
    End Function

    Friend Overrides Function GetDataPath(ByVal subdirectoryName As String) As String
        Return IOUtils.RemoveFolderSeparator(MyBase.GetDataPath(subdirectoryName))
    End Function

    Protected Overrides Function GetEventLog() As Object
        Return New Diagnostics.EventLog("Application", ".", "Calrevel Log")
    End Function

    Protected Overrides Function OpenRegKey(ByVal key As String) As Microsoft.Win32.RegistryKey
        ' Keys are opened read-only under HKEY_LOCAL_MACHINE, so the returned key cannot be used
        ' for writing.
        Return Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key, False)
    End Function

    ''' <summary>
    ''' Sets the IniSetting in the specified file name.
    ''' </summary>
    ''' <param name="appName"></param>
    ''' <param name="section"></param>
    ''' <param name="setting"></param>
    ''' <param name="value"></param>
    ''' <param name="fileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overrides Function SetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal value As String, ByVal fileName As String) As Boolean
        Try
            ' This runs before the file is read so that the rewrite below can open it for writing.
            IOUtils.ClearFileReadOnly(fileName)

            Dim inSection As Boolean = False
            Dim iniReader As System.IO.TextReader
            Dim lastSectionLine As String = Nothing
            Dim settingLine As String = Nothing

            iniReader = Nothing
            Try
                Try
                    Dim line As String
                    Dim posEquals As Integer

                    iniReader = System.IO.TextReader.Synchronized(New System.IO.StreamReader(fileName))

                    While iniReader.Peek() <> -1
                        line = iniReader.ReadLine().Trim

                        posEquals = line.IndexOf("=")
                        If inSection AndAlso posEquals > 0 AndAlso posEquals <= line.Length - 1 Then
                            ' We are in the section. Look for the Setting
                            If String.Compare(setting, line.Substring(0, posEquals).TrimEnd, True) = 0 Then
                                ' We already have the setting, break the loop
                                settingLine = line
                                ' The scan stops at the first matching key. lastSectionLine then
                                ' holds the trimmed header of the section that contains it.
                                Exit While
                            End If

                        ElseIf line.Length > 2 AndAlso line(0) = "[" AndAlso line(line.Length - 1) = "]" Then
                            ' We have found a new section
                            inSection = (String.Compare(section, line.Substring(1, line.Length - 2).Trim, True) = 0)
                            If inSection Then lastSectionLine = line
                        End If
                    End While

                    ' The reader is closed and cleared here so the file is released before it is
                    ' reopened. It also keeps the outer Finally from closing it a second time.
                    iniReader.Close()
                    iniReader = Nothing

                Catch e As System.IO.FileNotFoundException
                Catch e As System.IO.DirectoryNotFoundException
                End Try

                ' No matching header was found, or the file is missing. A new section is appended,
                ' and StreamWriter in append mode creates the file if needed.
                If String.IsNullOrEmpty(lastSectionLine) Then
                    Dim iniWriter As System.IO.TextWriter = Nothing
                    Try
                        iniWriter = System.IO.TextWriter.Synchronized(New System.IO.StreamWriter(fileName, True))

                        ' The length is read before the buffered lines are flushed, so the blank
                        ' separator line is added only when the file already had content.
                        If New IO.FileInfo(fileName).Length > 0 Then iniWriter.WriteLine(String.Empty)
                        iniWriter.WriteLine("[" & section & "]")
                        iniWriter.WriteLine(setting & "=" & value)

                    Finally
                        If iniWriter IsNot Nothing Then
                            iniWriter.Flush()
                            iniWriter.Close()
                        End If
                    End Try

                Else
                    ' Read the file as one string.
                    iniReader = System.IO.TextReader.Synchronized(New System.IO.StreamReader(fileName))

                    Dim fileContents As String = iniReader.ReadToEnd
                    iniReader.Close()
                    iniReader = Nothing

                    ' The start value makes the first search begin at 0 (-len + len).
                    Dim lastSectionLinePos As Integer = -lastSectionLine.Length
                    Do
                        ' An occurrence is skipped while a ";" follows the last newline before it,
                        ' meaning it sits on a comment line. If no uncommented occurrence remains,
                        ' IndexOf returns -1 and Substring throws, which the outer Catch turns
                        ' into False.
                        lastSectionLinePos = fileContents.IndexOf(lastSectionLine, lastSectionLinePos + lastSectionLine.Length, StringComparison.OrdinalIgnoreCase)
                    Loop While (fileContents.Substring(0, lastSectionLinePos).LastIndexOf(";") > fileContents.Substring(0, lastSectionLinePos).LastIndexOf(Environment.NewLine))

                    If String.IsNullOrEmpty(settingLine) Then
                        ' add the setting at the end of the section
                        Dim nextSectionStart As Integer = fileContents.IndexOf(Environment.NewLine & "[", lastSectionLinePos + lastSectionLine.Length)

                        ' If the section is the last section, nextSectionStart = -1. In this case, add it on the next line.
                        If nextSectionStart = -1 Then
                            ' The section is last in the file, so the setting goes on a new line
                            ' at the end.
                            If Not fileContents.EndsWith(Environment.NewLine) Then fileContents &= Environment.NewLine
                            fileContents &= setting & "=" & value
                        Else
                            ' move position to the start line of the next section
                            nextSectionStart += Environment.NewLine.Length

                            ' This is the text from the end of the header line up to the start of
                            ' the next header, including its leading and trailing newlines.
                            Dim nextSection As String = fileContents.Substring(lastSectionLinePos + lastSectionLine.Length, nextSectionStart - lastSectionLinePos - lastSectionLine.Length)

                            ' read the last line of the section
                            Dim lastLine As String = String.Empty
                            Do
                                ' Each pass steps back one line from the end, so lastLine grows to
                                ' run from the last line that is not blank or a comment through to
                                ' the end. For "\r\na=1\r\n;c\r\n\r\n" it ends as
                                ' "a=1\r\n;c\r\n\r\n".
                                lastLine = nextSection.Substring(nextSection.Substring(0, nextSection.Length - lastLine.Length - Environment.NewLine.Length).LastIndexOf(Environment.NewLine) + Environment.NewLine.Length)
                            Loop While String.IsNullOrEmpty(lastLine) OrElse lastLine.StartsWith(Environment.NewLine) OrElse lastLine.StartsWith(";")

                            ' add the setting at the end of the section
                            Dim addSettingStart As Integer = nextSectionStart - lastLine.Length + lastLine.IndexOf(Environment.NewLine) + Environment.NewLine.Length
                            ' The new line goes right after the last real setting, before any
                            ' trailing comments or blank lines of the section.
                            fileContents = fileContents.Insert(addSettingStart, setting & "=" & value & Environment.NewLine)
                        End If

                    Else
                        ' set the setting in the settings section
                        Dim settingLinePos As Integer = lastSectionLinePos
                        Do
                            Dim lines As String()
                            ' ".*^" in Multiline mode matches the empty position at the start of
                            ' every line, so each piece keeps its own newline. The piece at index
                            ' 0 is always empty, which is why the loop starts at 1. For example,
                            ' "a\r\nb" splits into {"", "a\r\n", "b"}.
                            lines = System.Text.RegularExpressions.Regex.Split(fileContents.Substring(lastSectionLinePos), ".*^", Text.RegularExpressions.RegexOptions.Multiline)

                            For i As Integer = 1 To lines.Length - 1
                                ' This comparison is exact and case-sensitive. settingLine was
                                ' trimmed when read, so only trailing whitespace is ignored here.
                                If settingLine = lines(i).TrimEnd Then
                                    Exit For
                                Else
                                    settingLinePos = settingLinePos + lines(i).Length
                                End If
                            Next

                            Dim nextSectionPos As Integer = fileContents.IndexOf(Environment.NewLine & "[", lastSectionLinePos + lastSectionLine.Length)
                            ' A match past the next header belongs to a later section with the
                            ' same header. The search moves to the next occurrence of that header
                            ' and tries again.
                            If nextSectionPos <> -1 AndAlso settingLinePos > nextSectionPos Then
                                lastSectionLinePos = fileContents.IndexOf(lastSectionLine, lastSectionLinePos + lastSectionLine.Length, StringComparison.OrdinalIgnoreCase)
                                settingLinePos = lastSectionLinePos
                            Else
                                Exit Do
                            End If
                        Loop

                        ' Remove the original setting line
                        fileContents = fileContents.Remove(settingLinePos, settingLine.Length)

                        ' Insert the updated setting line
                        fileContents = fileContents.Insert(settingLinePos, setting & "=" & value)
                    End If

                    ' write the file back
                    Dim iniWriter As System.IO.TextWriter = Nothing
                    Try
                        iniWriter = System.IO.TextWriter.Synchronized(New System.IO.StreamWriter(fileName, False))

                        Dim lines As String()
                        ' Writing pieces 1 onward reproduces fileContents exactly, because piece 0
                        ' is always empty.
                        lines = System.Text.RegularExpressions.Regex.Split(fileContents, ".*^", Text.RegularExpressions.RegexOptions.Multiline)

                        For i As Integer = 1 To lines.Length - 1
                            iniWriter.Write(lines(i))
                        Next

                    Finally
                        If iniWriter IsNot Nothing Then
                            iniWriter.Flush()
                            iniWriter.Close()
                        End If
                    End Try
                End If
            Finally
                If iniReader IsNot Nothing Then iniReader.Close()
            End Try

            Return True
        Catch
            Return False
        End Try
    End Function

    Protected Overrides Function GetLogicalDrives() As IO.DriveInfo()
        ' removes network drives that are not reachable from the list of drives because
        ' they cause the DriveInfo constructor to wait for 30 seconds before returning
        ' an error.
        Dim ldi As New List(Of IO.DriveInfo)
        For Each drv As String In System.Environment.GetLogicalDrives
            Try
                ' A drive whose DriveInfo constructor throws Win32Exception is left out of the
                ' list; any other exception propagates.
                ldi.Add(New IO.DriveInfo(drv))
            Catch ex As System.ComponentModel.Win32Exception

            End Try
        Next
        Return ldi.ToArray
    End Function

#End Region

End Class

Friend Class ConfigUser
    Inherits ConfigBase

#Region " Constructors "
    '''*******************************************************************************
    ''' <summary>Initializes a new instance of the <see cref="ConfigUser"></see> class.</summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region " Overrides "

    ''' <summary>
    ''' Both the folder and the folder name go through the user's LocalControl lookup below.
    ''' </summary>
    Protected Overrides Function GetDBControlFolder(ByVal appId As String) As String
        Return GetDBControlFolderName(appId)
    End Function

    Protected Overrides Function GetDBControlFolderName(ByVal appId As String) As String
        ' An empty appId returns String.Empty without consulting the base.
        If String.IsNullOrEmpty(appId) Then Return String.Empty

        Dim controlPath As String
        Dim dbType As String = ""
        dbType = GetDBTypeFromAppId(appId)

        ' Upper-casing with the invariant culture keeps the key the same on every locale. For
        ' example, dbType "sql " gives "DBCONTROLFOLDER_SQL", the same name SetAppConnection
        ' writes.
        Dim settingName As String = "DBCONTROLFOLDER_" & dbType.Trim.ToUpper(CultureInfo.InvariantCulture)

        controlPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

        If Not String.IsNullOrEmpty(controlPath) Then

            ' A per-application file such as X_LocalControl.ini for appId "X" is preferred over
            ' the shared LocalControl.ini in the same folder.
            Dim fileName As String = IO.Path.Combine(controlPath, "Calrevel\Control\" & appId & "_LocalControl.ini")
            If Not IO.File.Exists(fileName) Then
                fileName = IO.Path.Combine(controlPath, "Calrevel\Control\LocalControl.ini")
            End If

            If IO.File.Exists(fileName) Then
                ' The value is read from section CONTROL. An empty result falls through to the
                ' base lookup.
                controlPath = GetIniSetting("", "CONTROL", settingName, "", fileName)
                If Not String.IsNullOrEmpty(controlPath) Then
                    Return IOUtils.AppendFolderSeparator(controlPath)
                End If
            End If

        End If

        ' The base lookup receives dbType, not appId.
        Return MyBase.GetDBControlFolderName(dbType)

    End Function

    '''*******************************************************************************
    ''' <summary>Sets up the connection setting for the specified appId/dbType in the 
    ''' user's (appId)_LocalControl.ini file in the %LocalAppData%\Calrevel\Control folder
    ''' from the app switch matching the specified appConnection.</summary>
    ''' <param name="appId">The application Id</param>
    ''' <param name="appConnection">The application connection.</param>
    ''' <returns>False if appId or dbType is empty, the app switch is not found, the Calrevel
    ''' LocalControl.ini doesn't exist or an exception is thrown.</returns>
    ''' <remarks></remarks>
    Public Overrides Function SetAppConnection(ByVal appId As String, ByVal appConnection As String) As Boolean
        If String.IsNullOrEmpty(appId) Then Return False

        ' Get dbType and return if it is empty
        Dim dbType As String
        dbType = GetDBTypeFromAppId(appId)
        If String.IsNullOrEmpty(dbType) Then Return False

        Dim userDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

        If String.IsNullOrEmpty(userDataPath) Then Return False
        Dim userdirPath As String = IO.Path.Combine(userDataPath, "Calrevel\Control")

        ' This runs outside the Try, so a failure creating the folder propagates to the caller
        ' instead of returning False.
        If Not Directory.Exists(userdirPath) Then System.IO.Directory.CreateDirectory(userdirPath)
        userdirPath = IO.Path.Combine(userdirPath, appId & "_LocalControl.ini")

        Dim appInfo As Object
        Try
            Dim appSwitches As List(Of String) = GetAppSwitch(appId, True)
            ' Entries have the form "name=value". The name before the first "=" must equal
            ' appConnection exactly, including case.
            appInfo = appSwitches.Find(Function(s As String) s.Split("="c)(0) = appConnection)

            If String.IsNullOrEmpty(appInfo) OrElse Not appInfo.IndexOf("=") > 0 Then Return False

            ' Reaching here implies that the appConnection is found in the app switches
            appInfo = appInfo.Split("=")(1).Trim

            ' Copy the Calrevel Local Control file into the user's Control folder
            Dim calrevelControlFileName As String
            calrevelControlFileName = GetCalrevelRootPath(False, False)
            calrevelControlFileName = IO.Path.Combine(calrevelControlFileName, "Control\LocalControl.ini")

            If Not System.IO.File.Exists(calrevelControlFileName) Then Return False
            ' The user's file is replaced by a fresh copy of the shared LocalControl.ini each
            ' time. Earlier edits in it are lost, and only the one key below is then changed.
            System.IO.File.Copy(calrevelControlFileName, userdirPath, True)

            ' Only reset that specific setting.
            Dim settingName As String
            ' This is the key name inside section CONTROL. It must match the name
            ' GetDBControlFolderName reads.
            settingName = String.Concat("DBCONTROLFOLDER_", dbType.Trim().ToUpper(CultureInfo.InvariantCulture))

            Return SetIniSetting("", "CONTROL", settingName, CType(appInfo, String), userdirPath)

        Catch ex As Exception
            ' Log Unexpected Exception.
            LogMessage("CalrevelConfigUtility", String.Format("Unable to set App Switch in '{0}' - {1}.", userdirPath, ex.Message), Nothing)
            ' The failure is logged first, so the False result is not silent.
            Return False
        End Try
    End Function

#End Region


End Class
