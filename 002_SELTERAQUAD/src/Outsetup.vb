Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Diagnostics
Imports System.Windows.Forms
Imports Microsoft.Win32

Friend Module Outsetup
	' This include file contains code related to opening output files for viewing. All
	' potentially viewable output files should be opened via one of the routines in
	' this module, thus allowing the user to choose which viewer they want to use.

	Private Const msINISection As String = "ViewOutputSetup"

	' Note: the defined values of these enums may be persisted to INI files,
	'  and should not be changed.
	Public Enum gViewerEnum
		VIEWER_UNSPECIFIED = -1
		VIEWER_NOTEPAD = 0
		VIEWER_WRITE = 1
		VIEWER_USER = 2
		VIEWER_EXCEL = 3
	End Enum

	' Module-level private variables. Values of these variables are read from
	' the .INI file and modified by SetViewerPreferences. If modifying or adding
	' variables, make sure to update all necessary code related to setting and
	' reading from the .INI file.
	Private msUserViewer As String
	Private mnViewer As gViewerEnum
	Private mbViewerPreferencesSet As Boolean


	' Returns the 'simple command name' of the specified Viewer program
	'  (e.g. Notepad.Exe). If Viewer is VIEWER_UNSPECIFIED, then the currently selected
	'  Viewer is returned.
	Private Function GetViewerName(Optional ByVal nRequestedViewer As gViewerEnum = gViewerEnum.VIEWER_UNSPECIFIED) As String
		Dim nViewer As gViewerEnum
		Dim sUserViewer As String = Nothing

		' Retrieve current preferences
		GetViewerPreferences(nViewer, sUserViewer)

		' If argument 'nRequestedViewer' is specified, return the name of the program associated
		' with it, ignoring the currently selected viewer prefrence
		If (nRequestedViewer <> gViewerEnum.VIEWER_UNSPECIFIED) Then
			nViewer = nRequestedViewer
		End If

		Select Case (nViewer)
			Case gViewerEnum.VIEWER_NOTEPAD
				GetViewerName = "Notepad.Exe"
			' Returns an empty name after reporting the error, so callers must route Excel through
			' OpenInExcel instead.
			Case gViewerEnum.VIEWER_EXCEL
				GetViewerName = ""
				' Should never get here - routines that might use Excel check to make
				' sure that the viewer is set to Excel before proceeding.
				InternalError("Program error (GetViewerName): routine is being used to launch Excel")
			Case gViewerEnum.VIEWER_WRITE
				GetViewerName = "Write.Exe"
			Case gViewerEnum.VIEWER_USER
				If sUserViewer = "" Then
					' If a user viewer is set but the program name is blank, default to Notepad
					GetViewerName = "Notepad.Exe"
				Else
					GetViewerName = sUserViewer
				End If
			' The INI value is cast to the enum without validation, so any unknown number ends up
			' here and falls back to Notepad.
			Case Else
				Trace.WriteLine("Warning: unexpected nViewer in GetViewerName")
				GetViewerName = "Notepad.Exe"
		End Select
	End Function

	' Returns the current viewer preferences, reading them from the .INI file first if
	' values have not yet been set. See ReadINIViewerSetup for details.
	Public Sub GetViewerPreferences(ByRef nViewer As gViewerEnum, ByRef sUserViewer As String)
		' Preferences are read from the INI file once. After that the cached values are used, and
		' later edits to the file are ignored until restart.
		If (Not mbViewerPreferencesSet) Then
			ReadINIViewerSetup()
		End If
		nViewer = mnViewer
		sUserViewer = msUserViewer
	End Sub

	' Loads the specified output file into the application specified by the viewer
	'  preferences, using default settings. If the viewer preferences have not yet
	' been set, they are read from the .INI file.
	Public Sub OpenInViewer(ByVal sFile As String, Optional ByVal sFieldDelimiter As String = ",", Optional ByVal bUSFormat As Boolean = True, Optional bExcludeExcel As Boolean = False)
		Try
			' A blank or whitespace-only name is rejected before checking the file system.
			If Trim(sFile) = "" Then
				MsgBox(Translations.gRM().LoadResString(1213), MsgBoxStyle.Information, Nothing)
				Exit Sub
			End If
			If Not File.Exists(sFile) Then
				MsgBox(Translations.gRM().ExpandTranslation(1214, sFile), MsgBoxStyle.Information, Nothing)
				Exit Sub
			End If


			' Before the first INI read, mnViewer still holds its default of Notepad, so this only
			' acts on preferences already loaded or set. The downgrade is written back so the INI
			' stops requesting Excel.
			If (Not bExcelInstalled()) And (mnViewer = gViewerEnum.VIEWER_EXCEL) Then
				mnViewer = gViewerEnum.VIEWER_NOTEPAD

				Call WriteINIViewerSetup()
			End If

			If (Not mbViewerPreferencesSet) Then
				ReadINIViewerSetup()
			End If

			If (mnViewer = gViewerEnum.VIEWER_EXCEL) And (Not bExcludeExcel) Then
				Call OpenInExcel(sFile, sFieldDelimiter, bUSFormat, False, True, VBRUN.FormWindowStateConstants.vbNormal)
			Else
				Dim sViewer As String
				' With Excel excluded, the fallback is always Notepad and never the user viewer.
				' GetViewerName cannot resolve Excel.
				If (mnViewer = gViewerEnum.VIEWER_EXCEL) And (bExcludeExcel) Then
					sViewer = GetViewerName(gViewerEnum.VIEWER_NOTEPAD)
				Else
					sViewer = GetViewerName()
				End If

				' Shell takes a single command string, so both paths must be enclosed for a path
				' with spaces to reach the viewer as one argument.
				Dim sCommand As String = AddQuotesToPath(sViewer) & " " & AddQuotesToPath(sFile)

				' Launch failures are reported with the full command text, separately from the
				' generic error below.
				Try
					Shell(sCommand, AppWinStyle.NormalFocus)
				Catch ex As Exception
					MsgBox(Translations.gRM().ExpandTranslation(1212, sCommand) & vbCrLf & vbCrLf & _
						If(gbShowExceptionStackTrace, ex.ToString(), ex.Message), MsgBoxStyle.OkOnly, Nothing)
				End Try
			End If

		Catch ex As Exception

			MsgBox("OpenInViewer error" & vbCrLf & vbCrLf & _
				If(gbShowExceptionStackTrace, ex.ToString(), ex.Message), MsgBoxStyle.OkOnly, Nothing)

		End Try

	End Sub

	' Reads the viewer preferences from the .INI file.
	' If ViewerType is not specified, we default to Notepad.
	' If ViewerType is VIEWER_EXCEL and Excel is not installed, or if ViewerType is
	'  VIEWER_USER and the UserViewer is not specified, or is blank, we again set
	'  ViewerType to VIEWER_NOTEPAD.
	Private Sub ReadINIViewerSetup()
		Dim sINIFile As String = AppINIFile()
		Dim sKeyName As String = "ViewerType"

		' A missing key yields Notepad.
		mnViewer = CType(GetIntegerFromINI(sINIFile, msINISection, sKeyName, gViewerEnum.VIEWER_NOTEPAD), gViewerEnum)
		' This downgrade stays in memory only, and the INI file keeps the Excel setting.
		If (mnViewer = gViewerEnum.VIEWER_EXCEL) And Not bExcelInstalled() Then
			mnViewer = gViewerEnum.VIEWER_NOTEPAD
		End If

		sKeyName = "UserViewer"
		msUserViewer = GetStringFromINI(sINIFile, msINISection, sKeyName, "")

		' Default to Notepad if the user-defined program name is blank
		If (mnViewer = gViewerEnum.VIEWER_USER) And msUserViewer = "" Then
			mnViewer = gViewerEnum.VIEWER_NOTEPAD
		End If

		' Set only after both values are loaded.
		mbViewerPreferencesSet = True
	End Sub

	' Stores the supplied viewer preferences to the .INI file and variables.
	Public Sub SetViewerPreferences(ByVal nViewer As gViewerEnum, ByVal sUserViewer As String)
		' No validation happens here; a VIEWER_USER choice with a blank name is kept and resolved
		' to Notepad only at launch.
		mnViewer = nViewer
		msUserViewer = sUserViewer

		Call WriteINIViewerSetup()
	End Sub

	' Writes mnViewer and msUserViewer to the .INI file.

	Private Sub WriteINIViewerSetup()
		Dim sINIFile As String = AppINIFile()
		Dim sKeyName As String = "UserViewer"
		Dim sKeyValue As String = msUserViewer

		Call PutStringToINI(sINIFile, msINISection, sKeyName, sKeyValue)

		sKeyName = "ViewerType"

		' Stored as its integer value, which is why the enum values must not change.
		Call PutIntegerToINI(sINIFile, msINISection, sKeyName, mnViewer)
	End Sub


End Module
