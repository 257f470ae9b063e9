''' <summary>
''' Collects database errors in memory and, when Clear is called, reports them as one message and
''' then empties the list. Add records each error as a DBError. Clear makes sure the copy list
''' exists, then WriteLog builds a header from the first error plus one line per error, passes the
''' text to Config.LogMessage and may show it in a message box. WriteLog also appends a short line
''' per error to a copy list, which LogCopy hands out and resets. UseAppPathAsRoot is passed to the
''' settings and log calls, and ShowErrorsOnScreen reads its setting once and caches it.
''' </summary>
Friend Class ErrorLog
	Private Const INI_NAME As String = "visDBEngine"
	Private msClientProg As String
	Private mlistErrors As List(Of DBError)
	Private mlistErrorCopy As List(Of String)

	Private m_strShowErrorsOnScreen As String = ""
	Private m_blnUseAppPathAsRoot As Boolean = False

	''' <summary>
	''' Holds one recorded error; every property takes and returns strings, with the number stored
	''' as a Long.
	''' </summary>
	Private Class DBError
		Private mDateStamp As String = "", mSource As String = "", mMethod As String = "", mDesc As String = "", mNum As Long = 0

		Public Property DateStamp() As String
			Get
				Return (mDateStamp)
			End Get
			Set(ByVal value As String)
				mDateStamp = value
			End Set
		End Property

		Public Property ErrMethod() As String
			Get
				Return (mMethod)
			End Get
			Set(ByVal value As String)
				mMethod = value
			End Set
		End Property

		Public Property ErrSource() As String
			Get
				Return (mSource)
			End Get
			Set(ByVal value As String)
				mSource = value
			End Set
		End Property

		Public Property ErrDesc() As String
			Get
				Return (mDesc)
			End Get
			Set(ByVal value As String)
				mDesc = value
			End Set
		End Property

		Public Property ErrNum() As String
			Get
				Return CStr(mNum)
			End Get
			Set(ByVal value As String)
				' CLng throws on a non-numeric string such as "abc"; Add catches that, so such an
				' error is not recorded.
				mNum = CLng(value)
			End Set
		End Property
	End Class

	Private Function GetExeName() As String
		Return (System.Reflection.Assembly.GetExecutingAssembly().Location)
	End Function

	Private Function GetExeVersion() As String
		Return (System.Diagnostics.FileVersionInfo.GetVersionInfo(GetExeName()).FileVersion)
	End Function

	Friend ReadOnly Property Count() As Integer
		Get
			Return (mlistErrors.Count)
		End Get
	End Property

	Private Sub Init()
		msClientProg = ""
		mlistErrors = New List(Of DBError)
	End Sub

	Public Sub New()
		Init()
	End Sub

	Private Sub DropResources()
		mlistErrors = Nothing
	End Sub

	Friend Property ShowErrorsOnScreen() As String
		Get
			' Empty means the setting has not been read yet: it is loaded once and cached, so
			' assigning "" forces a fresh read on the next get.
			If m_strShowErrorsOnScreen = "" Then
				Try
					Dim strNo As String = Config.GetIniSetting(INI_NAME, "Database", "ShowErrorsOnScreen", UseAppPathAsRoot, "NO")
					' An empty setting makes Substring throw, and the Catch turns that into "N";
					' otherwise only the first letter counts, so "yes" and "Y" both give "Y".
					Dim strShort As String = strNo.ToUpper.Substring(0, 1)

					If strShort = "Y" Then
						m_strShowErrorsOnScreen = "Y"
					Else
						m_strShowErrorsOnScreen = "N"
					End If
				Catch
					m_strShowErrorsOnScreen = "N"
				End Try
			End If

			Return m_strShowErrorsOnScreen
		End Get
		Set(ByVal value As String)
			m_strShowErrorsOnScreen = value
		End Set
	End Property

	Public Property UseAppPathAsRoot() As Boolean
		Get
			Return (m_blnUseAppPathAsRoot)
		End Get
		Set(ByVal value As Boolean)
			m_blnUseAppPathAsRoot = value
		End Set
	End Property

	''' <summary>
	''' Any failure while filling the record, including a non-numeric ErrNo, is caught and nothing
	''' is added.
	''' </summary>
	Friend Sub Add(ByRef ErrSource As String, ByRef ErrMethod As String, ByRef ErrNo As String, ByRef ErrDesc As String)
		Dim perr As New DBError

		Try
			With perr
				.DateStamp = DateTime.Now.ToLongDateString
				.ErrSource = ErrSource
				.ErrMethod = ErrMethod
				.ErrNum = ErrNo
				.ErrDesc = ErrDesc
			End With

			mlistErrors.Add(perr)
		Catch ex As Exception

		End Try
	End Sub

	Friend Sub Clear()
		' WriteLog appends to the copy list, so it must exist before that call; LogCopy returns
		' Nothing until this has run once.
		If mlistErrorCopy Is Nothing Then
			mlistErrorCopy = New List(Of String)
		End If

		WriteLog()
		' The pending errors are dropped whether or not WriteLog succeeded.
		mlistErrors = New List(Of DBError)
	End Sub

	Friend ReadOnly Property LogCopy() As String()
		Get
			' Each read drains the copy: Finally replaces the list after the array has been built,
			' so a second read returns an empty array.
			Try
				If mlistErrorCopy Is Nothing = False Then

					Return (mlistErrorCopy.ToArray)
				Else
					Return (Nothing)
				End If
			Catch
				Return (Nothing)
			Finally
				mlistErrorCopy = New List(Of String) 'clear
			End Try
		End Get
	End Property


	Private Function WriteLog() As Boolean
		If Me.Count = 0 Then
			Return (True)
		Else
			Dim sbMessage As New System.Text.StringBuilder
			Dim sbList As New System.Text.StringBuilder
			Dim iIndex As Integer
			Dim blnHasStarted As Boolean
			Dim perr As DBError

			Try
				blnHasStarted = Nothing

				For iIndex = 0 To mlistErrors.Count - 1 Step 1
					perr = mlistErrors.Item(iIndex)

					With sbMessage
						' Only the first error supplies ClassName and MethodName for the header;
						' later errors add just their number and description.
						If blnHasStarted = False Then
							.Append("Logging Application: visData.dll v")
							.Append(" " & GetExeVersion() & " ")
							.Append(System.Reflection.Assembly.GetExecutingAssembly().Location & vbCrLf)
							.Append("  ClassName=")
							.Append(perr.ErrSource)
							.Append(", MethodName=")
							.Append(perr.ErrMethod & vbCrLf)

							blnHasStarted = True
						End If

						.Append("  ")
						.Append("ErrorNo=")
						.Append(perr.ErrNum)
						.Append(", Description: ")
						.Append(perr.ErrDesc)
						.Append(vbCrLf)
					End With

					With sbList
						' Reset for each error, so each copy entry holds one error, such as
						' "Source=Open, ErrorNo=5, Description=Timeout", with the method name
						' after Source=.
						.Length = 0
						.Append("Source=")
						.Append(perr.ErrMethod)
						.Append(", ErrorNo=")
						.Append(perr.ErrNum)
						.Append(", Description=")
						.Append(perr.ErrDesc)
					End With

					mlistErrorCopy.Add(sbList.ToString)
				Next iIndex
			Catch
				Return (False)
			End Try

			Try
				' Both branches hand the same text to Config.LogMessage; UseAppPathAsRoot picks
				' which overload is called.
				If UseAppPathAsRoot = True Then
					Config.LogMessage(INI_NAME, sbMessage.ToString, True, Nothing)
				Else
					Config.LogMessage(INI_NAME, sbMessage.ToString, Nothing)
				End If

				DisplayErr(sbMessage.ToString)

				Return (True)
			Catch ex As Exception

				Return (False)
			Finally

			End Try

		End If
	End Function

	Private Sub DisplayErr(ByVal ErrMsg As String)
		' The box appears only when the cached value is exactly "Y" and the process is
		' interactive, so a non-interactive process shows nothing.
		If ShowErrorsOnScreen = "Y" AndAlso Environment.UserInteractive Then
			MsgBox(ErrMsg, MsgBoxStyle.Critical, "CALREVEL: Managed DB Engine - " + "On Screen Log")
		End If
	End Sub
End Class
