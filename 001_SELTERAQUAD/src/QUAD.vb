Imports System.Text.RegularExpressions

''' <summary>
''' Shared helpers for the editor: run mode, single-instance startup, message boxes, syntax-file
''' parsing, fonts, the template file, and the InstallDir and CurrentFile placeholders.
''' </summary>
Public Module QUAD

#Region "gnQuadMode"

	' Used by QRegistry and frmCommand
	Public gnQuadMode As QuadModeEnum = QuadModeEnum.gnAPI_MODE


	Public Enum QuadModeEnum
		gnAPI_MODE
		gnSTANDALONE_MODE
	End Enum
#End Region


#Region "Single instance"
	Private mSingleInstanceMutex As System.Threading.Mutex = Nothing
	''' <summary>
	''' Returns normally only in the first instance, or when the ini file allows several instances.
	''' A second instance hands sDatafileToOpenPath to the first and ends the process. In the first
	''' instance gMainForm must already exist, because its handle is stored at the end.
	''' </summary>
	Public Sub EnforceSingleInstanceApplication_IfNecessary(sDatafileToOpenPath As String)
		Dim bEnforced As Boolean
		' A missing key means one instance is enforced.
		bEnforced = ReadWriteINIBoolean("Behaviour", "SingleInstanceApplication", True, "")

		If Not bEnforced Then
			Trace.WriteLine("QUAD ini file says multiple instances are allowed. SingleInstanceApplication=False")
			Return
		End If


		Dim sSingleInstanceMutex As String
		' We cannot include directory separators in the mutex name because it is a kernel object name.
		' Using the ini file ensures that we serialize access if the user has multiple runtime versions of QUAD installed.   
		sSingleInstanceMutex = "CERCQUAD/" & AppINIFile()
		sSingleInstanceMutex = Replace(sSingleInstanceMutex, "\", "/")
		' Windows kernel object names are case-sensitive, so normalise the case.
		sSingleInstanceMutex = UCase(sSingleInstanceMutex)

		Trace.WriteLine("EnforceSingleInstanceApplication_IfNecessary: about to attempt to create and own mutex '" & sSingleInstanceMutex & "'")

		Dim bAcquired As Boolean
		bAcquired = False
		' bAcquired is True only when this call created the mutex and owns it. The mutex is held
		' in a module field for the life of the process, so the name stays taken until
		' ReleaseSingleInstanceMutex_IfNecessary runs.
		mSingleInstanceMutex = New System.Threading.Mutex(True, sSingleInstanceMutex, bAcquired)
		If Not bAcquired Then
			Trace.WriteLine("EnforceSingleInstanceApplication_IfNecessary: failed to create and own mutex. We are a second instance.")
			mSingleInstanceMutex.Close()
			mSingleInstanceMutex = Nothing

			' We are not required to wait for the GUI to actually open the data file and finish initializing,
			' we are just required to give the main form enough time to respond to a message.
			' Therefore, we don't need a mutex property and the showing form doesn't need to release itself.
			' All it needs to do is keep the message pump alive and ensure that only one instance of itself is
			' ever open so all the instances can send the same hwnd for the main form.

			Dim hWnd As Integer
			Dim sMessage As String
			' This handle is the one the first instance wrote at the end of this routine; 0 when
			' the key is absent.
			hWnd = GetIntegerFromINI(AppINIFile(), "Behaviour", "MainWindowHandle", 0)
			Dim msg As New clsMessaging
			sMessage = sDatafileToOpenPath
			Trace.WriteLine("EnforceSingleInstanceApplication_IfNecessary: sending message. hWnd=" & CStr(hWnd) & ", message is '" & sMessage & "'")
			msg.PostString(hWnd, 1024, 0, sMessage)
			' We are going to sleep because if we end the process before the other process has a chance
			' to parse the message we just posted, it will cease to exist to the windows system.
			Threading.Thread.Sleep(1000)
			Trace.WriteLine("EnforceSingleInstanceApplication_IfNecessary: ending the second instance")
			End   ' (There is no graceful exit available outside the main form)
		End If
		Trace.WriteLine("EnforceSingleInstanceApplication_IfNecessary: mutex created successfully.")

		' This value must be initialized each time on startup, it is not remembered.
		PutIntegerToINI(AppINIFile(), "Behaviour", "MainWindowHandle", gMainForm.Handle.ToInt32)

	End Sub


	''' <summary>
	''' The field is non-null only in the first instance, and clearing it makes a second call do
	''' nothing. ReleaseMutex must run on the thread that created the mutex.
	''' </summary>
	Public Sub ReleaseSingleInstanceMutex_IfNecessary()
		If mSingleInstanceMutex IsNot Nothing Then
			mSingleInstanceMutex.ReleaseMutex()
			mSingleInstanceMutex.Dispose()
			mSingleInstanceMutex = Nothing
		End If
	End Sub
#End Region

#Region "Central custom MSGBOX"
	''' <summary>
	''' Replaces Interaction.MsgBox inside this namespace so boxes without a title get the
	''' application caption.
	''' </summary>
	Friend Function MsgBox(ByVal Prompt As Object, Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly,
			   Optional ByVal Title As Object = Nothing) As MsgBoxResult
		' Caches the caption the first time it is read once the ini file is known. Later changes
		' to MainCaption are not seen until restart.
		Static s As String = Nothing

		If Title Is Nothing Then
			If Not bAppINIFileKnown() Then
				Title = gRM.LoadResString(10612)
			Else
				If s Is Nothing Then
					s = GetStringFromINI(AppINIFile(), "Appearance", "MainCaption", "")
				End If
				Title = s
			End If
		End If

		Return Interaction.MsgBox(Prompt, Buttons, Title)
	End Function
#End Region


#Region "Object properties"
	''' <summary>
	''' The lookup ignores case and covers only public instance properties. On success sPropertyName
	''' is rewritten to the declared spelling, which the later CallByName relies on. Two public
	''' properties whose names differ only in case make GetProperty throw AmbiguousMatchException.
	''' </summary>
	Public Function bObjectHasProperty(obj As Object, ByRef sPropertyName As String, ByRef propertyType As Type) As Boolean
		Dim typ As Type
		Dim prp As System.Reflection.PropertyInfo

		typ = obj.GetType
		prp = typ.GetProperty(sPropertyName, Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
		If prp Is Nothing Then
			propertyType = Nothing
			Return False
		Else
			sPropertyName = prp.Name
			propertyType = prp.PropertyType
			Return True
		End If
	End Function
#End Region


#Region "Syntax file"
	''' <summary>
	''' Returns "" for comment lines, which start with an apostrophe after leading spaces and tabs
	''' are removed, and for blank lines.
	''' </summary>
	Friend Function ReadSyntaxFileLine(fil As CAbstractTextFile) As String
		Dim str As String

		str = Trim(fil.ReadNextLine)
		str = str.TrimStart(vbTab & " ")
		If Left(str, 1) = "'" Then
			str = ""
		End If

		Return str
	End Function


	''' <summary>
	''' Sets one property of objCurrent from a "name = value" line, converting the text to the
	''' property's type. Any failure throws with the line number. The split is at the first "=", so
	''' the value may itself contain "=".
	''' </summary>
	Friend Sub ReadSyntaxFile_PropertyValueLine(sNextLine As String, objCurrent As Object, fil As CAbstractTextFile)
		' Format of line is <propertyname> = <value>
		' Comment lines are already filtered out. This code only receives keyword lines.


		Dim nEqualsPosition As Integer
		Dim sProperty As String
		Dim sValue As String
		Dim bPropertyOK As Boolean
		Dim propertyType As Type = Nothing
		Dim bErr As Boolean
		Dim sErr As String
		Dim value As Object

		nEqualsPosition = InStr(sNextLine, "=")
		If nEqualsPosition < 1 Then
			Throw New System.Exception("Unexpected member keyword in syntax file: line #" & TrimStr(fil.NumberOfLastLineRead()) & " '" & sNextLine & "'")
		End If
		sProperty = Left(sNextLine, nEqualsPosition - 1)
		sProperty = Trim(sProperty)
		sValue = Mid(sNextLine, nEqualsPosition + 1)
		sValue = RemoveQuotesFromPath(sValue)

		' Look for the property
		bPropertyOK = bObjectHasProperty(objCurrent, sProperty, propertyType)

		If Not bPropertyOK Then
			' Real pain to recover from this, because we don't know which object type followed;
			Throw New System.Exception("Unrecognised keyword in syntax file: line #" & TrimStr(fil.NumberOfLastLineRead()) & " '" & sNextLine & "'")
		End If

		Debug.Assert(propertyType IsNot Nothing, "Property check failed to return a propertyType.")

		If propertyType.IsEnum Then
			On Error Resume Next
			sErr = ""
			Err.Clear()
			' Case-insensitive. Member names and numeric strings are both accepted.
			value = [Enum].Parse(propertyType, sValue, True)
			bErr = (Err.Number <> 0)
			sErr = Str(Err.Number) & ", " & Err.Description
			On Error GoTo 0
			If bErr Then
				Throw New System.Exception("Unable to set value: bad line in syntax file: line #" & TrimStr(fil.NumberOfLastLineRead()) & " '" & sNextLine & "', Error " & sErr)
			End If
		Else
			Select Case propertyType
			Case Type.GetType("System.String")
				' A value of ">>>" opens a block that runs until a line reading "<<<".
				If Trim(sValue) = ">>>" Then
					' Read until finished
					value = ReadMultilineValue(fil)
				Else
					value = sValue
				End If
			Case Type.GetType("System.Double"), Type.GetType("System.Single")
				On Error Resume Next
				sErr = ""
				Err.Clear()
				' Val takes the leading number and gives 0 when there is none. For example "2.5 m"
				' gives 2.5 and "abc" gives 0.
				value = Val(sValue)
				bErr = (Err.Number <> 0)
				sErr = Str(Err.Number) & ", " & Err.Description
				On Error GoTo 0
				If bErr Then
					Throw New System.Exception("Expected number: bad line in syntax file: line #" & TrimStr(fil.NumberOfLastLineRead()) & " '" & sNextLine & "'")
				End If
			Case Type.GetType("System.Int16"), Type.GetType("System.Int32")
				On Error Resume Next
				sErr = ""
				Err.Clear()
				' CLng rounds halves to even, so "2.5" gives 2 and "3.5" gives 4.
				value = CLng(Val(sValue))
				bErr = (Err.Number <> 0)
				sErr = Str(Err.Number) & ", " & Err.Description
				On Error GoTo 0
				If bErr Then
					Throw New System.Exception("Expected number: bad line in syntax file: line #" & TrimStr(fil.NumberOfLastLineRead()) & " '" & sNextLine & "'")
				End If
			Case Type.GetType("System.Boolean")
				' Only True, False, Y and N are accepted, in any case. "Yes" and "1" are rejected.
				Select Case UCase(sValue)
				Case "TRUE", "Y"
					value = True
				Case "FALSE", "N"
					value = False
				Case Else
					Throw New System.Exception("Expected True or False: bad line in syntax file: line #" & TrimStr(fil.NumberOfLastLineRead()) & " '" & sNextLine & "'")
				End Select
			Case Else
				Throw New System.Exception("Unexpected propertyType: bad line in syntax file: line #" & TrimStr(fil.NumberOfLastLineRead()) & " '" & sNextLine & "'")
			End Select
		End If

		On Error Resume Next
		sErr = ""
		Err.Clear()
		' sProperty holds the exact-case name found by bObjectHasProperty.
		CallByName(objCurrent, sProperty, CallType.Let, value)
		bErr = (Err.Number <> 0)
		sErr = Str(Err.Number) & ", " & Err.Description
		On Error GoTo 0
		If bErr Then
			Throw New System.Exception("Unable to set value: bad line in syntax file: line #" & TrimStr(fil.NumberOfLastLineRead()) & " '" & sNextLine & "', Error " & sErr)
		End If
	End Sub


	''' <summary>
	''' Lines are kept verbatim, untrimmed, and each gets a trailing vbCrLf. For example the lines
	''' "a", "b", "&lt;&lt;&lt;" give "a" &amp; vbCrLf &amp; "b" &amp; vbCrLf, while an immediate
	''' "&lt;&lt;&lt;" gives "". Reaching end of file first throws.
	''' </summary>
	Private Function ReadMultilineValue(fil As CAbstractTextFile) As String
		Dim str As String
		Dim sLine As String

		str = ""
		Do
			If fil.bEndOfFile Then
				Throw New System.Exception("Unexpected end of file before end of multiline property in syntax file: line #" & TrimStr(fil.NumberOfLastLineRead()))
			End If

			sLine = fil.ReadNextLine

			If Trim(sLine) = "<<<" Then
				Return str
			End If

			str = str & sLine & vbCrLf

		Loop

	End Function

#End Region


#Region "Font"
	''' <summary>
	''' The size is the main form's font size plus the ini increment; a form size of 8.25 with
	''' increment 1.5 gives 9.75. A negative increment that brings the size to zero or below makes
	''' the Font constructor throw.
	''' </summary>
	Public Function GetFontFromINI(sSectionName As String, sFontSizeIncrementVariable As String, sItalicVariable As String, sBoldVariable As String, sUnderlineVariable As String, fFontSizeIncrementDefault As Single, bItalicDefault As Boolean, bBoldDefault As Boolean, bUnderlineDefault As Boolean) As Drawing.Font
		Dim nItalic As Drawing.FontStyle
		Dim nBold As Drawing.FontStyle
		Dim nUnderline As Drawing.FontStyle
		nItalic = Drawing.FontStyle.Italic
		nBold = Drawing.FontStyle.Bold
		nUnderline = Drawing.FontStyle.Underline
		Dim nCombined As System.Drawing.FontStyle
		Dim nEmpty As System.Drawing.FontStyle

		Dim sz As Double

		nEmpty = Drawing.FontStyle.Regular
		sz = ReadWriteINIDouble(sSectionName, sFontSizeIncrementVariable, fFontSizeIncrementDefault, "")
		nCombined = nEmpty
		If ReadWriteINIBoolean(sSectionName, sItalicVariable, bItalicDefault, "") Then
			nCombined = (nCombined Or nItalic)
		End If
		If ReadWriteINIBoolean(sSectionName, sBoldVariable, bBoldDefault, "") Then
			nCombined = (nCombined Or nBold)
		End If
		If ReadWriteINIBoolean(sSectionName, sUnderlineVariable, bUnderlineDefault, "") Then
			nCombined = (nCombined Or nUnderline)
		End If

		Return New Drawing.Font(gMainForm.Font.FontFamily, gMainForm.Font.Size + sz, nCombined)
	End Function
#End Region


#Region "current template file"

	''' <summary>
	''' Returned when the ini file has no TemplateFile entry.
	''' </summary>
	Public Const gsNO_TEMPLATE_FILE As String = "%NO_TEMPLATE%"

	Public Function GetTemplateFile() As String
		Return ReadWriteINIString("Behaviour", "TemplateFile", gsNO_TEMPLATE_FILE, "")
	End Function

	''' <summary>
	''' Throws when the ini write fails, so callers never carry on with an unsaved setting.
	''' </summary>
	Public Sub SetTemplateFile(sTemplateFile As String)
		Dim b As Boolean
		b = PutStringToINI(AppINIFile, "Behaviour", "TemplateFile", sTemplateFile)
		If Not b Then
			Trace.WriteLine("SetTemplateFile: PutStringToINI failed")
			Throw New System.Exception("SetTemplateFile: PutStringToINI failed")
		End If
	End Sub

#End Region

#Region "InstallDir"

	''' <summary>
	''' The forms followed by a backslash must be replaced first, since sInstallDir already ends in
	''' one. For example "%InstallDir%\a.ico" then gets a single separator. Matching is
	''' case-sensitive.
	''' </summary>
	Public Function ReplaceInstallDir(sTemplate As String) As String
		Dim sInstallDir As String
		Dim s As String

		sInstallDir = PathWithBackslash(My.Application.Info.DirectoryPath)

		s = sTemplate
		s = Replace(s, "%InstallDir%\", sInstallDir)
		s = Replace(s, "%InstallDir%", sInstallDir)
		s = Replace(s, "%InstallDirWithBackslash%\", sInstallDir)
		s = Replace(s, "%InstallDirWithBackslash%", sInstallDir)

		Return s
	End Function

#End Region


#Region "control's IconFile property"


	Public Function GetImageFromSyntaxFileIconString(sIconString As String) As Image
		' Returns a drawable image for an icon specified in the syntax file.
		' The value of most of the icon properties (e.g. icon under cursor, icon for error dialog) starts and ends with a percent sign.
		' e.g. Icon under cursor=%SEARCH%
		' In this case we load the image from an embedded resource.
		'
		' Otherwise the value is the full path name of an icon on disk.

		If Left(sIconString, 1) = "%" And Right(sIconString, 1) = "%" Then
			Dim sEmbeddedResourceName As String
			Dim o As Object
			sEmbeddedResourceName = Mid(sIconString, 2, Len(sIconString) - 2)
			' This setting stays on the shared ResourceManager for every later lookup.
			My.Resources.ResourceManager.IgnoreCase = True
			o = My.Resources.ResourceManager.GetObject(sEmbeddedResourceName)
			If o Is Nothing Then
				Throw New System.Exception("Unexpected Icon value '" & sIconString & "'")
			ElseIf TypeOf o Is Image Then
				Return CType(o, Image)
			ElseIf TypeOf o Is Icon Then
				' Icons are converted so callers always receive an Image.
				Return CType(o, Icon).ToBitmap()
			Else
				Throw New System.Exception("Unexpected type of embedded resource for Icon value '" & sIconString & "'")
			End If
		Else
			Dim sImageFileName As String
			sImageFileName = sIconString
			' Any icon from %InstallDir% specified must exist in the installation directory.
			sImageFileName = ReplaceInstallDir(sImageFileName)
			' Image.FromFile keeps the file locked until the image is disposed.
			Return Image.FromFile(sImageFileName)
		End If
	End Function
#End Region

#Region "Values source"
	''' <summary>
	''' For example "Inputs|Grid1|2" looks up section Inputs, member Grid1, and gives column 2. An
	''' empty string leaves all three ByRef outputs untouched. The column goes through Val, so a
	''' non-numeric column becomes 0.
	''' </summary>
	Public Sub ParseValuesSource(CallingControl As CSectionMember, ValuesSourceString As String, ByRef SourceSection As CSection, ByRef SourceArray As CArray, ByRef SourceColumn As Integer)
		' Values sources are specified using the magic value "SourceSection | SourceArray | Column number". Column numbers are 1-indexed.
		' Sections are referred to by their section keywords. Arrays are referred to by their member ID.
		Dim SourceParts() As String
		Dim SourceSectionKeyword As String, SourceArrayMemberID As String
		Dim e As KeyNotFoundException

		If ValuesSourceString <> "" Then
			SourceParts = Split(ValuesSourceString, "|")
			' Exactly two "|" separators are required.
			If SourceParts.GetUpperBound(0) <> 2 Then
				InternalError("ValuesSource in " & CallingControl.ID & " is in the wrong format." & vbNewLine & "ValuesSource must have three delimited parts: <Section Keyword>|<Array Member ID>|<Column number>")
			End If

			SourceSectionKeyword = SourceParts(0)
			SourceArrayMemberID = SourceParts(1)
			SourceColumn = CInt(Val(SourceParts(2)))
			Try
				SourceSection = CallingControl.ParentSection.ParentDataFileContents.GetSection(SourceSectionKeyword)
			Catch ee As KeyNotFoundException
				e = ee
				InternalError("ValuesSource in " & CallingControl.ID & " is invalid" & vbNewLine & e.Message)
			End Try

			Try
				SourceArray = SourceSection.GetMember(SourceArrayMemberID)
			Catch ee As KeyNotFoundException
				e = ee
				InternalError("ValuesSource in " & CallingControl.ID & " is invalid" & vbNewLine & e.Message)
			End Try
		End If
	End Sub
#End Region


#Region "suppress validation message"
	Private mbSuppressValidationMsgBox As Boolean
	Private mbInvalidValueFound As Boolean

	''' <summary>
	''' Returns True if any validation handler reported an invalid value during this call, with its
	''' message box suppressed. DoEvents lets the Validating events raised by the focus change run
	''' before the flag is read.
	''' </summary>
	Public Function IsCurrentControlInvalid() As Boolean
		' This function is called by frmMain menu code, e.g. Run, Exit.
		' It focuses the tree, which triggers validation of the current control, which will call
		'   ReportInvalidValueFromValidatingEvent if its value is invalid.

		Try
			mbSuppressValidationMsgBox = True
			mbInvalidValueFound = False

			' If the control currently focused has invalid input, then its validation event handler
			' will call ReportInvalidValueFromValidatingEvent if appropriate.
			gMainForm.treeView.Focus()
			Application.DoEvents()
			Return mbInvalidValueFound
		Finally
			' Reset even on an exception, so later validation failures show their box again.
			mbSuppressValidationMsgBox = False
		End Try
	End Function

	Public Sub ReportInvalidValueFromValidatingEvent(sMessage As String)
		If Not mbSuppressValidationMsgBox Then
			QUAD.MsgBox(sMessage)
		Else
			Trace.WriteLine("Suppressed validation warning: " & sMessage)
		End If
		' Set whether or not the box was shown, so IsCurrentControlInvalid sees every report.
		mbInvalidValueFound = True
	End Sub
#End Region

#Region "optional extension-only specification in current commandline."
	' The extension override code is kept here, centralized with basic string replacement concerns like InstallDir.
	' %CurrentFile:ext=.xyz% is replaced by the current data file with its extension changed to .xyz.

	Private Const CURRENT_FILE_NAME_PLACEHOLDER_NAME As String = "CurrentFile"
	''' <summary>
	''' newext takes everything up to the next space or "%". For example "%CurrentFile:ext=.out%"
	''' gives ".out".
	''' </summary>
	Private Const OVERRIDE_EXTENSION As String = ":ext=(?<newext>.[^ %]*)"
	''' <summary>
	''' The optional quotes on either side belong to the match, so they are replaced together with
	''' the placeholder.
	''' </summary>
	Private Const CURRENT_FILE_WITH_OR_WITHOUT_NEW_EXTENSION_PLACEHOLDER As String = "(" & """" & ")?" & "%" & CURRENT_FILE_NAME_PLACEHOLDER_NAME & "(" & OVERRIDE_EXTENSION & ")?" & "%" & "(" & """" & ")?"
	''' <summary>
	''' Same pattern with the ":ext=" part required. It is used only to detect an extension
	''' override.
	''' </summary>
	Private Const CURRENT_FILE_WITH_NEW_EXTENSION_PLACEHOLDER As String = "(" & """" & ")?" & "%" & CURRENT_FILE_NAME_PLACEHOLDER_NAME & OVERRIDE_EXTENSION & "%" & "(" & """" & ")?"
	' MAGIC %AppIniFile% : I should only use this in a run custom buttons menu.
	Private Const APP_INI_FILE_PLACEHOLDER As String = "%AppINIFile%"

	''' <summary>
	''' Returns the quoted path of the file the command line refers to, or "" when that file does
	''' not exist. With an extension override the save prompt gets False whatever bSaveCheck is, and
	''' only the first override's extension is used.
	''' </summary>
	Public Function GetCurrentDataFilenameForMenuIfFileExists_PromptForSaveIfNecessary(sCommandLine As String, bSaveCheck As Boolean) As String
		Dim sFurtherMunging As String
		Dim sCurrentDataFilename As String
		sCurrentDataFilename = ""
		If Regex.IsMatch(sCommandLine, CURRENT_FILE_WITH_NEW_EXTENSION_PLACEHOLDER, RegexOptions.IgnoreCase) Then
			sCurrentDataFilename = gMainForm.GetCurrentFilenamePromptForSaveIfNecessary(False)
			sFurtherMunging = Regex.Match(sCommandLine, CURRENT_FILE_WITH_NEW_EXTENSION_PLACEHOLDER, RegexOptions.IgnoreCase).Result("${newext}")
			sCurrentDataFilename = IO.Path.ChangeExtension(sCurrentDataFilename, sFurtherMunging)
		Else
			sCurrentDataFilename = gMainForm.GetCurrentFilenamePromptForSaveIfNecessary(bSaveCheck)
		End If
		If Not IO.File.Exists(sCurrentDataFilename) Then
			sCurrentDataFilename = ""
		Else
			sCurrentDataFilename = AddQuotesToPath(sCurrentDataFilename)
		End If
		Return sCurrentDataFilename
	End Function

	Public Function ReplaceCurrentDataFilename(sCommandLine As String, sFilePath As String) As String
		' Every occurrence, with or without an extension override, receives the same sFilePath.
		Return Regex.Replace(sCommandLine, CURRENT_FILE_WITH_OR_WITHOUT_NEW_EXTENSION_PLACEHOLDER, sFilePath, RegexOptions.IgnoreCase)
	End Function

	Public Function UsesCurrentDataFile(sCommandLine As String) As Boolean
		Return Regex.IsMatch(sCommandLine, CURRENT_FILE_WITH_OR_WITHOUT_NEW_EXTENSION_PLACEHOLDER, RegexOptions.IgnoreCase)
	End Function

	Public Function ReplaceAppIniFilename(sCommandLine As String) As String
		' Only used at one point, so not in the contains check.
		Return Regex.Replace(sCommandLine, APP_INI_FILE_PLACEHOLDER, AppINIFile(), RegexOptions.IgnoreCase)
	End Function

#End Region

End Module
