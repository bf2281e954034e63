' Opens a data file in the viewer the user chose, either handing it to an Excel helper or running
' a text viewer through Shell with the quoted file path. The choice lives in module fields that
' are loaded from the "ViewOutputSetup" section of the application INI file the first time they
' are needed. They are written back whenever they change, or when a saved Excel choice is
' downgraded to Notepad. OpenInViewer picks the viewer, and GetViewerName turns a non-Excel choice
' into an executable name.
Imports System.Reflection

Module Outsetup

#Region "seltera_dlls wrapper Dataviewer"

	Public Enum gViewerEnum
		VIEWER_UNSPECIFIED = -1
		VIEWER_NOTEPAD = 0
		VIEWER_WRITE = 1
		VIEWER_USER = 2
		VIEWER_EXCEL = 3
	End Enum

	Public Sub OpenInViewer(sFile As String, Optional sFieldDelimiter As String = ",",
							Optional bUSFormat As Boolean = True, Optional bExcludeExcel As Boolean = False)

		Dim str As String
		Dim sViewer As String
		Dim vIgnoreResult As Object

		Try
			If Trim(sFile) = "" Then
				QUAD.MsgBox(gRM.LoadResString(1213), MsgBoxStyle.Information)
				Return
			End If
			If Not IO.File.Exists(sFile) Then
				QUAD.MsgBox(gRM.ExpandTranslation(1214, sFile), MsgBoxStyle.Information)
				Return
			End If

			' If Excel is no longer installed, fall back to Notepad.
			If Not bExcelInstalled() And (mnViewer = gViewerEnum.VIEWER_EXCEL) Then
				mnViewer = gViewerEnum.VIEWER_NOTEPAD
				WriteINIViewerSetup()
			End If

			' The viewer setup may not have been read yet
			If Not mbViewerPreferencesSet Then
				ReadINIViewerSetup()
			End If

			' Excel opens the file itself and returns early; with bExcludeExcel, an Excel
			' preference falls back to Notepad, because GetViewerName cannot launch Excel.
			If mnViewer = gViewerEnum.VIEWER_EXCEL And Not bExcludeExcel Then
				Generic.OpenInExcel(sFile, sFieldDelimiter, bUSFormat, False, True, VBRUN.FormWindowStateConstants.vbNormal)
				Return
			ElseIf mnViewer = gViewerEnum.VIEWER_EXCEL And bExcludeExcel Then
				sViewer = GetViewerName(gViewerEnum.VIEWER_NOTEPAD)
			Else
				sViewer = GetViewerName()
			End If

			' Both parts are quoted so that spaces in the viewer or file path do not split the
			' command line.
			str = AddQuotesToPath(sViewer) & " " & AddQuotesToPath(sFile)

			Try
				' A failure to launch, such as a missing custom viewer, is reported with the full
				' command line rather than reaching the outer handler.
				vIgnoreResult = Shell(str, vbNormalFocus)
			Catch ee As Exception
				QUAD.MsgBox(gRM.ExpandTranslation(1212, str) & vbNewLine & vbNewLine & ee.ToString)
			End Try
		Catch ee As Exception
			QUAD.MsgBox("OpenInViewer error" & vbNewLine & vbNewLine & ee.ToString)
		End Try

	End Sub

	''' <summary>
	''' A requested viewer overrides the stored preference, as when Notepad replaces an excluded
	''' Excel.
	''' </summary>
	Private Function GetViewerName(Optional ByVal nRequestedViewer As gViewerEnum = gViewerEnum.VIEWER_UNSPECIFIED) As String

		Dim sProgram As String
		Dim useParamViewer As gViewerEnum
		Dim sUserViewer As String = Nothing
		' mnViewer is not populated until the preferences have been read, so read them here.
		GetViewerPreferences(useParamViewer, sUserViewer)

		If nRequestedViewer <> gViewerEnum.VIEWER_UNSPECIFIED Then
			useParamViewer = nRequestedViewer
		End If

		Select Case useParamViewer
			Case gViewerEnum.VIEWER_NOTEPAD
				sProgram = "Notepad.Exe"
			Case gViewerEnum.VIEWER_EXCEL
				sProgram = ""
				InternalError("Program error (GetViewerName): routine is being used to launch Excel")
			Case gViewerEnum.VIEWER_WRITE
				sProgram = "Write.Exe"
			Case gViewerEnum.VIEWER_USER
				' Matches the load rule: a custom viewer with no path behaves as Notepad.
				If sUserViewer = "" Then
					sProgram = "Notepad.Exe"
				Else
					sProgram = sUserViewer
				End If
			Case Else
				Trace.WriteLine("Warning: unexpected nViewer in GetViewerName")
				sProgram = "Notepad.Exe"
		End Select
		Return sProgram
	End Function


#Region "dataviewer stuff"
	''' <summary>
	''' Only ReadINIViewerSetup sets this flag, so the INI file is read once unless the flag is
	''' cleared.
	''' </summary>
	Private mbViewerPreferencesSet As Boolean
	Private mnViewer As gViewerEnum
	Private msUserViewer As String
	Private Const msINISection As String = "ViewOutputSetup"

	Public Sub GetViewerPreferences(ByRef nViewer As gViewerEnum, ByRef sUserViewer As String)
		If Not mbViewerPreferencesSet Then ReadINIViewerSetup()
		nViewer = mnViewer
		sUserViewer = msUserViewer
	End Sub

	''' <summary>
	''' The preferences are saved as given; the Excel and empty-path checks only happen on the next
	''' read.
	''' </summary>
	Public Sub SetViewerPreferences(ByVal nViewer As gViewerEnum, ByVal sUserViewer As String)
		mnViewer = nViewer
		msUserViewer = sUserViewer
		WriteINIViewerSetup()
	End Sub

	Private Sub ReadINIViewerSetup()
		Dim sAppIniFile As String
		Dim sKeyword As String

		sAppIniFile = AppINIFile()
		sKeyword = "ViewerType"
		' A missing ViewerType key gives Notepad.
		mnViewer = CType(GetIntegerFromINI(sAppIniFile, msINISection, sKeyword, CInt(gViewerEnum.VIEWER_NOTEPAD)), gViewerEnum)
		If (mnViewer = gViewerEnum.VIEWER_EXCEL) And Not bExcelInstalled() Then
			mnViewer = gViewerEnum.VIEWER_NOTEPAD
		End If

		sKeyword = "UserViewer"
		msUserViewer = GetStringFromINI(sAppIniFile, msINISection, sKeyword, "")
		' If user viewer is selected, but there is no path, choose notepad.
		If (mnViewer = gViewerEnum.VIEWER_USER) And (msUserViewer = "") Then
			mnViewer = gViewerEnum.VIEWER_NOTEPAD
		End If

		mbViewerPreferencesSet = True
	End Sub

	Private Sub WriteINIViewerSetup()
		Dim sAppIniFile As String
		Dim sKeyword As String
		Dim sValue As String

		sAppIniFile = AppINIFile()

		sKeyword = "UserViewer"
		sValue = msUserViewer
		PutStringToINI(sAppIniFile, msINISection, sKeyword, sValue)

		sKeyword = "ViewerType"
		PutIntegerToINI(sAppIniFile, msINISection, sKeyword, CInt(mnViewer))
	End Sub
#End Region
#End Region

End Module
