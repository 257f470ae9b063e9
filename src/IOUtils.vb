Imports System.IO

Friend NotInheritable Class IOUtils

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the directory path containing the currently executing entry assembly, with a trailing backslash.
    ''' </summary>
    Friend Shared Function GetExecutingAppPath() As String

        ' IMPORTANT: don't use System.Windows.Forms.Application.ProductName or ApplicationBase
        ' as they return a value based on the assembly with the entry point.  We need to return
        ' the path of the executing assembly as we can have scenarios where the same base
        ' framework assembly (this wrapper) is used by more than one package (eg. a Domain
        ' for Mental Health and a web site.  The Entry Point might point to the WebSite assembly
        ' (when executing web method in web service framework) and assume .Net code exists elsewhere!

        Dim retVal As String = ""

        Try
            If (System.Reflection.Assembly.GetEntryAssembly() IsNot Nothing) Then
                retVal = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly().GetName().CodeBase)
            ElseIf (System.Reflection.Assembly.GetCallingAssembly() IsNot Nothing) Then
                retVal = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetCallingAssembly().GetName().CodeBase)
            Else
                retVal = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase)
            End If

            If retVal.ToLower().StartsWith("file:\") Then
                retVal = retVal.Substring("file:\".Length)
            End If

            If System.IO.Directory.Exists(retVal) Then
                Return AppendFolderSeparator(retVal)
            End If
        Catch
        End Try

        ' If anything at any point goes wrong... just return an empty string instead!
        Return String.Empty

    End Function

    ''' <summary>
    ''' Gets the root of a drive from a path.
    ''' </summary>
    Friend Shared Function GetPathRootDrive(ByVal path As String) As String

        If String.IsNullOrEmpty(path) Then
            Return String.Empty
        Else
            Return System.IO.Path.GetPathRoot(path)
        End If

    End Function

    ''' <summary>
    ''' Create a file only if it doesn't exist.
    ''' </summary>
    ''' <param name="file">File path.</param>
    ''' <returns>A boolean value indicating if the function has successfully created the file.</returns>
    Friend Shared Function CreateFileSafe(ByVal file As String) As Boolean

        If System.IO.File.Exists(file) = False Then
            Dim bResult As Boolean

            Dim fs As FileStream = Nothing
            Try
                fs = System.IO.File.Create(file)
                bResult = True
            Catch ex As Exception
                bResult = False
            Finally
                If fs IsNot Nothing Then
                    fs.Close()
                    fs = Nothing
                End If
            End Try

            Return bResult
        End If

        Return True

    End Function

    ''' <summary>
    ''' Allows the caller to move a file to a different, specified directory.
    ''' </summary>
    Friend Shared Function ArchiveFileSafe(ByVal fromFile As String, ByVal toFilePath As String, ByVal toFileName As String, ByVal toFileExtension As String) As Boolean
        Try
            ' Attempt to move the file as specified by the caller.

            Dim toFileNamePath As String = Path.Combine(toFilePath, toFileName & toFileExtension)
            Try
                File.Move(fromFile, toFileNamePath)
                Return True
            Catch
                ' The fromFile may no longer exist due to the way we're moving a
                ' file within a potential multi-threaded environment.
                If File.Exists(fromFile) = False Then
                    Return True
                End If

                ' An error occured, perhaps the file specified above already exists with the given name ...
                ' Add milliseconds field to time ...
                toFileNamePath = Path.Combine(toFilePath, String.Format("{0}.{1}{2}", toFileName, DateTime.Now.Millisecond, toFileExtension))
                Try
                    File.Move(fromFile, toFileNamePath)
                    Return True
                Catch
                    ' The fromFile may no longer exist due to the way we're moving a
                    ' file within a potential multi-threaded environment.
                    If File.Exists(fromFile) = False Then
                        Return True
                    End If

                    ' Add an arbitrary GUID.
                    toFileNamePath = Path.Combine(toFilePath, String.Format("{0}.{1}{2}", toFileName, Guid.NewGuid.ToString("N"), toFileExtension))
                    Try
                        File.Move(fromFile, toFileNamePath)
                        Return True
                    Catch
                        Return False
                    End Try
                End Try
            End Try
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds a folder delimiter to a path if it doesn't exist.
    ''' </summary>
    ''' <param name="filePath">File path.</param>
    ''' <returns>A string representing the modified file path.</returns>
    Friend Shared Function AppendFolderSeparator(ByVal filePath As String) As String

        If Len(filePath) = 0 Then
            Return String.Empty
        End If

        If Right(filePath, 1) <> System.IO.Path.DirectorySeparatorChar Then
            Return filePath & System.IO.Path.DirectorySeparatorChar
        Else
            Return filePath
        End If

    End Function

    ''' <summary>
    ''' Removes a folder delimiter from a path if it exists.
    ''' </summary>
    ''' <param name="filePath">File path.</param>
    ''' <returns>A string representing the modified file path.</returns>
    Friend Shared Function RemoveFolderSeparator(ByVal filePath As String) As String
        If Right(filePath, 1) = System.IO.Path.DirectorySeparatorChar Then
            Return filePath.Substring(0, filePath.Length - 1)
        Else
            Return filePath
        End If
    End Function

    ''' <summary>
    ''' Creates a folder if it does not exist.
    ''' </summary>
    ''' <param name="directoryPath">The directory path to the folder.</param>
    Friend Shared Sub CreateFolderIfNotExists(ByVal directoryPath As String)
        If System.IO.Directory.Exists(directoryPath) = False Then
            System.IO.Directory.CreateDirectory(directoryPath)
        End If
    End Sub

    ''' <summary>
    ''' Opens an output stream for writing. If we can't open it (eg. because the file
    ''' is locked by another process), we attempt to retry for up to 5 seconds, at which
    ''' point we just give up.
    ''' </summary>
    Friend Shared Function OpenStreamWriter(ByVal filePath As String, ByRef errorMessage As String) As StreamWriter
        Const RETRY_FOR_SECONDS As Integer = 5

        Dim retValue As StreamWriter
        Dim theWriter As System.IO.TextWriter = Nothing
        Dim startTime As Date = Now
        Dim diff As TimeSpan

        Do
            Try
                theWriter = System.IO.File.AppendText(filePath)
                retValue = theWriter
                Exit Do
            Catch ex As Exception
                errorMessage = ex.Message

                ' Give the file system 5 seconds to let it go ...
                diff = Now.Subtract(startTime)
                If diff.Seconds > RETRY_FOR_SECONDS Then
                    retValue = Nothing
                    Exit Do
                End If
            End Try
        Loop

        Return retValue

    End Function

    ''' <summary>
    ''' Clears the file readonly property.
    ''' </summary>
    ''' <param name="path">Specifies the path of the file in question.</param>
    Friend Shared Sub ClearFileReadOnly(ByVal path As String)
        Dim fi As New System.IO.FileInfo(path)
        If (fi.Attributes And IO.FileAttributes.ReadOnly) <> 0 Then
            fi.Attributes = fi.Attributes Xor IO.FileAttributes.ReadOnly
        End If
    End Sub

    ''' <summary>
    ''' Returns the string that represents the current log file. For example: Appname + ".log"
    ''' </summary>
    ''' <param name="logPath">Path for the log files.</param>
    ''' <param name="appName">The name of the client application.</param>
    ''' <returns>A string containing the log filename.</returns>
    Friend Shared Function GetLogFileName(ByVal logPath As String, ByVal appName As String) As String
        Return GetLogFileName(logPath, appName, False)
    End Function

    ''' <summary>
    ''' Returns the string that represents the current log file.
    ''' </summary>
    ''' <param name="logPath">Path for the log files.</param>
    ''' <param name="appName">The name of the client application.</param>
    ''' <returns>A string containing the log filename.</returns>
    Friend Shared Function GetLogFileName(ByVal logPath As String, ByVal appName As String, ByVal isTraceLog As Boolean) As String
        Return GetLogFileName(logPath, appName, isTraceLog, False)
    End Function

    ''' <summary>
    ''' Returns the string that represents the current log file.
    ''' </summary>
    ''' <param name="logPath">Path for the log files.</param>
    ''' <param name="appName">The name of the client application.</param>
    ''' <returns>A string containing the log filename.</returns>
    Friend Shared Function GetLogFileName(ByVal logPath As String, ByVal appName As String, ByVal isTraceLog As Boolean, ByVal useAppPathAsRoot As Boolean) As String

        ' Every logging from a specified application will have the same base log file name
        Dim fullLogFileName As String = String.Empty
        Dim archiveFilename As String = String.Empty

        ' Check if a trace log needs to be created
        If isTraceLog Then
            fullLogFileName = String.Format("{0}{1}{2}", AppendFolderSeparator(logPath), appName, ".Trace.log")
        Else
            fullLogFileName = String.Format("{0}{1}{2}", AppendFolderSeparator(logPath), appName, ".log")
        End If

        If File.Exists(fullLogFileName) = False Then
            CreateFileSafe(fullLogFileName)
        Else
            Dim fileInfo As New FileInfo(fullLogFileName)

            If fileInfo.Length > 500000L Then
                Try
                    If isTraceLog Then
                        archiveFilename = String.Format("{0}{1}{2}", appName, ".Trace_", Now.ToString("yyyyMMddHHmmss"))
                    Else
                        archiveFilename = String.Format("{0}{1}{2}", appName, "_", Now.ToString("yyyyMMddHHmmss"))
                    End If

                    ArchiveFileSafe(fullLogFileName, logPath, archiveFilename, ".log")

                    ' Create a new log file
                    CreateFileSafe(fullLogFileName)
                Catch
                    Return String.Empty
                End Try
            End If
        End If

        Return fullLogFileName

    End Function

End Class
