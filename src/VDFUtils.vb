Imports System.IO

Friend NotInheritable Class VDFUtils

#Region " Constants "

    Friend Const CLASSNAME As String = "CalrevelConfigUtility."
    Friend Const THIS_APP_NAME As String = "CalrevelConfigUtility"

#End Region

#Region " Constructors "

    ''' <summary>
    ''' No instance methods.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region " Methods Encrypt "

    Friend Shared Function Encrypt(ByVal sourceData As String) As String

        Dim encryptData As String = "CalrevelConfig"
        Dim destString As String = Space(Len(sourceData))
        Dim index As Integer

        ' Check string lengths, return zero for empty strings.
        ' NOTE: Do not convert the lengths to integers externally, as it
        '       defeats the purpose of the validation.
        If Len(destString) = 0 Then
            Return ""
        End If

        ' Very crude, but will do for now
        For i As Integer = 1 To Len(destString)

            ' Cycle the index across the length of the encryption string,
            index = index + 1

            If index > Len(encryptData) Then
                index = 1
            End If

            ' The MID function substitutes characters into the string, 
            ' returning a different character based on a combination of 
            ' the encryption string and the string to be encrypted.
            Mid(destString, i, 1) = Chr(Asc(Mid(sourceData, i, 1)) Xor Asc(Mid(encryptData, index, 1)))

        Next i

        Return destString

    End Function

#End Region

#Region " Methods Decrypt "

    Friend Shared Function Decrypt(ByVal encryptedData As String) As String

        ' Decrypt and encrypt are the same in ASCII
        Return Encrypt(encryptedData)

    End Function

    Friend Shared Function DecryptH(ByVal encryptedData As String) As String

        Dim tempString As String
        Dim tempStringH As String
        Dim position As Integer

        tempString = ""
        tempStringH = ""
        position = 0

        If Len(encryptedData) > 1 Then
            position = 1
            Do
                tempStringH = "&H" & Mid(encryptedData, position, 2).TrimEnd({})
                tempString = tempString & Chr(CInt(tempStringH))
                position = position + 2
            Loop While position < Len(encryptedData)

        End If

        Return Decrypt(tempString)

    End Function

#End Region

#Region " Methods Encrypt Hex "

    Friend Shared Function EncryptH(ByVal encryptedData As String) As String

        Dim tempString As String = Encrypt(encryptedData)
        Dim returnValue As String = Space(Len(tempString) * 2)
        Dim j As Integer = 1
        Dim i As Integer

        For i = 1 To Len(tempString)
            ' Convert to Hex
            Mid(returnValue, j, 2) = Hex(Asc(Mid(tempString, i, 1)))
            j = j + 2
        Next i

        Return returnValue

    End Function

#End Region

#Region " Methods VDFUtils "

    ''' <summary>
    ''' The user may provide a VDF override file in the path where the executable is located.
    ''' </summary>
    ''' <returns>The overridden file name.</returns>
    ''' <remarks>It checks to see if there's an {AppName}.vdf file.  If not, it
    ''' checks to see if there's a CALREVEL.vdf file.  If not, it returns a zero
    ''' length string.</remarks>
    Friend Shared Function GetOverrideVDFName(ByVal filePath As String, ByVal appName As String) As String

        Dim result As String
        Dim foundFile As String

        ' Everything is in the EXE path (app-specific ini files).
        foundFile = appName & ".vdf"

        result = IOUtils.AppendFolderSeparator(filePath) & foundFile

        Try
            If System.IO.File.Exists(result) = False Then

                foundFile = "CALREVEL.vdf"
                result = IOUtils.AppendFolderSeparator(filePath) & foundFile

                If System.IO.File.Exists(result) = False Then
                    foundFile = ""
                End If
            End If
        Catch ex As Exception
            foundFile = ""
        End Try

        Return foundFile

    End Function

    ''' <summary>
    ''' Given a string containing dataserver information, this function
    ''' disassociates each parameter.
    ''' </summary>
    ''' <param name="inputData">The input string.</param>
    ''' <param name="dbServer">The database server.</param>
    ''' <param name="dbPassword">The database password.</param>
    ''' <param name="dbName">The database name.</param>
    ''' <param name="dbUser">The database user.</param>
    ''' <param name="dbProvider">The database provider.
    ''' </param>
    Friend Shared Function ParseDBOutput(ByVal inputData As String, _
                                         ByRef dbServer As String, _
                                         ByRef dbPassword As String, _
                                         ByRef dbName As String, _
                                         ByRef dbUser As String, _
                                         ByRef dbProvider As String, _
      ByRef integratedSecurity As Boolean) As Boolean

        ' Check string lengths, return zero for empty strings.
        ' NOTE: Do not convert the lengths to integers externally, as it
        '       defeats the purpose of the validation.
        If Len(inputData) < 2 Then
            Return False
        End If

        Dim tempData, separator, name, value As String
        Dim separatorPos, equalsPos As Integer

        separator = Microsoft.VisualBasic.Left(inputData, 1)
        tempData = Mid(inputData, 2)

        separatorPos = InStr(1, tempData, separator)
        equalsPos = InStr(1, tempData, "=")

        Do

            If equalsPos > 0 Then
                name = Mid(tempData, 1, equalsPos - 1)
                value = Mid(tempData, equalsPos + 1, separatorPos - equalsPos - 1)

                Select Case name

                    Case "S"
                        dbServer = value

                    Case "P"
                        dbPassword = value

                    Case "D"
                        dbName = value

                    Case "U"
                        dbUser = value

                    Case "R"
                        dbProvider = value

                    Case "I"
                        integratedSecurity = (value = "Y")

                End Select
            End If
            tempData = Mid(tempData, separatorPos + 1)
            separatorPos = InStr(1, tempData, separator)
            equalsPos = InStr(1, tempData, "=")
        Loop While separatorPos > 0

        Return True

    End Function

    Friend Shared Function WrapConfigData(ByVal dbServer As String, ByVal dbName As String, _
                                          ByVal dbUser As String, ByVal dbPassword As String, ByVal integratedSecurity As Boolean) As String

        Dim separator As String = ConfigSeparator(dbServer & dbName & dbUser & dbPassword)
        Dim destString As String = separator

        destString &= "S=" & dbServer & separator
        destString &= "D=" & dbName & separator
        destString &= "R=SQLOLEDB" & separator
        destString &= "U=" & dbUser & separator
        destString &= "P=" & dbPassword & separator
        destString &= "I=" & IIf(integratedSecurity, "Y", "N") & separator

        Return destString
    End Function

    ''' <summary>
    ''' The first of these separators that the values do not hold, so that each value reads back
    ''' whole: the readers take the separator from the first character of the data.
    ''' </summary>
    Private Shared Function ConfigSeparator(ByVal values As String) As String
        For Each separator As Char In "|~^#!`"
            If values.IndexOf(separator) < 0 Then Return separator
        Next
        Return "|"
    End Function

    Friend Shared Function WriteConfig(ByVal appName As String, ByVal inputData As String, ByVal overrideFile As String) As Boolean

        Dim tempData, separator As String
        Dim separatorPos, equalsPos As Integer

        Dim binW As BinaryWriter = Nothing
        Dim data As ConfigInfo
        Dim vdfName As String = String.Empty

        Try

            ' Check string lengths, return zero for empty strings.
            If Len(inputData) < 2 Then
                Return False
            End If

            separator = Microsoft.VisualBasic.Left(inputData, 1)
            tempData = Mid(inputData, 2)

            separatorPos = InStr(1, tempData, separator)
            equalsPos = InStr(1, tempData, "=")

            ' [BUG 3627] We need to override the filename and see if the file exists in case of multi-language settings.
            If overrideFile = "" Then
                Return False
            End If

            vdfName = overrideFile

            If System.IO.File.Exists(vdfName) = False Then
                If IOUtils.CreateFileSafe(vdfName) = False Then
                    Return False
                End If
            Else
                Dim fs As FileStream
                fs = New FileStream(vdfName, FileMode.Truncate, IO.FileAccess.ReadWrite, FileShare.None)
                fs.Close()
            End If

            binW = New BinaryWriter(IO.File.Open(vdfName, FileMode.OpenOrCreate, IO.FileAccess.Write, IO.FileShare.Read))

            ' Now, load data from string to memory structure
            Do

                If equalsPos > 0 Then

                    Dim dName, dValue As String

                    dName = Mid(tempData, 1, equalsPos - 1)
                    dValue = Mid(tempData, equalsPos + 1, separatorPos - equalsPos - 1)

                    data = Nothing

                    data.Name = Encrypt(dName)
                    data.Value = Encrypt(dValue)

                    binW.Write(CShort(data.Name.Length))
                    binW.Write(data.Name.ToCharArray)
                    binW.Write(CShort(data.Value.Length))
                    binW.Write(data.Value.ToCharArray)

                End If

                tempData = Mid(tempData, separatorPos + 1)
                separatorPos = InStr(1, tempData, separator)
                equalsPos = InStr(1, tempData, "=")

            Loop While separatorPos > 0

            Return True

        Finally
            If binW IsNot Nothing Then
                binW.Flush()
                binW.Close()
            End If
        End Try

    End Function

    Friend Shared Function ReadConfig(ByVal configFile As String, ByRef output As String) As Boolean

        Dim binR As BinaryReader = Nothing
        Dim data As New ConfigInfo
        Dim size As Short
        Dim entry As String

        ' Clean buffer for each iteration
        output = ""

        Try
            ReadConfig = False

            If IO.File.Exists(configFile) = False Then
                ReadConfig = False
                Exit Function
            End If

            binR = New BinaryReader(IO.File.Open(configFile, FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))

            ' We  loop until the bin pointer reacher the max length.
            Do While binR.BaseStream.Position < binR.BaseStream.Length

                ' Read the first size
                size = binR.ReadInt16()
                data.Name = New String(binR.ReadChars(size))

                ' Read the data size
                size = binR.ReadInt16()
                data.Value = New String(binR.ReadChars(size))

                If Len(output) = 0 Then output = "|"

                If data.Name <> "" Then
                    entry = Decrypt(data.Name) & "=" & Decrypt(data.Value)
                    ' A value that holds the separator would read back split, so the output moves
                    ' to a separator that neither holds.
                    If entry.Contains(output.Substring(0, 1)) Then output = output.Replace(output.Substring(0, 1), ConfigSeparator(output & entry))
                    output &= (entry & output.Substring(0, 1))
                End If

            Loop

            ReadConfig = True

        Catch
            ReadConfig = False

        Finally
            If (binR IsNot Nothing) Then
                binR.Close()
            End If

        End Try

    End Function

    Friend Shared Function IsLocalConfigRefreshRequired(ByVal localFilePath As String, ByVal localConfigData As String) As Boolean

        Dim now As DateTime = DateTime.Now

        If (File.Exists(localFilePath) = False) OrElse (localConfigData = "") Then
            Return True
        ElseIf (File.GetLastWriteTime(localFilePath) <= now.AddHours(-24)) Then
            Return True
        End If

        Return False

    End Function

#End Region

End Class
