' Builds the main program's menu items and a base layer class that an external mapper component
' calls. Each mapper call on CMapperLayer runs through InvokeIfRequired on the main form's thread.
' Edit calls check the layer's permission flags and bIsQUADReadyForMapper before reaching the
' subclass's protected overrides. The recently used files items share one static drop-down whose
' slots are saved to the application INI file. Each other menu item expands path tokens or calls a
' main-form handler when clicked, and its OnShouldBeDisabled decides whether it can be used.
Imports System.IO
Imports SELTERAMapper

''' <summary>
''' The mapper reaches only the private ILayer_* members, and subclasses fill in the protected
''' MustOverride members. With the default flags (all Can* False, Hidden True), a subclass that
''' overrides nothing rejects every edit and reports no items and a count of zero.
''' </summary>
Public MustInherit Class CMapperLayer
	Implements SELTERAMapper.ILayer

	Property GeometryType() As SELTERAMapper.gEnumLayerGeometryType _
	Implements SELTERAMapper._ILayer.GeometryType

	Property LayerType() As Short _
	Implements SELTERAMapper._ILayer.LayerType

	Public Property LayerName As String _
	Implements _ILayer.Name


	''' <summary>
	''' Warnings and the geometry are copied into locals because Visual Basic cannot capture ByRef
	''' parameters in a lambda. The lambda writes to the locals, and they are copied back after the
	''' invoke returns.
	''' </summary>
	Private Sub ILayer_Add(ByRef Geometry As SELTERAGeometry, ByRef Warning As String) _
	Implements _ILayer.Add
		Dim sWarning As String = ""
		Dim oGeometry As SELTERAGeometry = Geometry
		If Not CanAdd Or Hidden Then
			Warning = gRM.LoadResString(10700)	'"Mapper layer does not allow objects to be added."
			Exit Sub
		End If
		' Control.Invoke blocks until the lambda has run on the UI thread, so sWarning already
		' holds its final value when it is copied out below.
		Call InvokeIfRequired(New Action(
			Sub()
				Try
					' If the form is not ready, Add is skipped and the readiness warning reaches
					' the caller through sWarning.
					If bIsQUADReadyForMapper(sWarning) Then
						Call Add(oGeometry, sWarning)
					End If
				Catch ex As Exception
					Trace.TraceError("Error in CMapperLayer.Add(" & Str(LayerType) & ") " & ex.ToString)
					' The error is logged with the layer type so the failing layer can be
					' identified, then rethrown so the mapper caller still sees the failure.
					Throw
				End Try
			End Sub))
		Warning = sWarning
	End Sub

	Private Function ILayer_Count() As Integer _
	Implements _ILayer.Count
		Dim nCount As Integer
		Call InvokeIfRequired(New Action(
			Sub()
				Try
					' A hidden layer reports zero items without calling the subclass.
					If Not Hidden Then
						nCount = Count()
					Else
						nCount = 0
					End If
				Catch ex As Exception
					Trace.TraceError("Error in CMapperLayer.Count(" & Str(LayerType) & ") " & ex.ToString)
					Throw
				End Try
			End Sub))
		Return nCount
	End Function

	Private Function ILayer_Delete(ByVal ID As String, ByRef Warning As String) As Boolean _
	Implements _ILayer.Delete
		Dim sWarning As String = ""
		Dim bResult As Boolean
		If Not CanDelete Or Hidden Then
			Warning = gRM.LoadResString(10701)	'"Mapper layer does not allow objects to be deleted."
			Return False
		End If
		Call InvokeIfRequired(New Action(
			Sub()
				Try
					If bIsQUADReadyForMapper(sWarning) Then
						bResult = Delete(ID, sWarning)
					Else
						bResult = False
					End If
				Catch ex As Exception
					Trace.TraceError("Error in CMapperLayer.Delete(" & Str(LayerType) & ") " & ex.ToString)
					Throw
				End Try
			End Sub))
		Warning = sWarning
		Return bResult
	End Function

	Private Function ILayer_GetItems(ByRef LayerItems As Array, ByRef Warning As String) As Integer _
	Implements _ILayer.GetItems
		' The list is created here and filled by the subclass inside the UI-thread call. It is
		' then converted to the untyped Array the mapper interface expects.
		Dim itemlist As List(Of SELTERALayerItem)
		Dim nItems As Integer
		Dim sWarning As String = ""
		itemlist = New List(Of SELTERALayerItem)
		Call InvokeIfRequired(New Action(
			Sub()
				Try
					If Not Hidden Then
						nItems = GetItems(itemlist, sWarning)
					Else
						nItems = 0
					End If
				Catch ex As Exception
					Trace.TraceError("Error in CMapperLayer.GetItems(" & Str(LayerType) & ") " & ex.ToString)
					Throw
				End Try
			End Sub))
		Warning = sWarning
		LayerItems = itemlist.ToArray
		Return nItems
	End Function

	Private Function ILayer_Item(ByVal ID As String, ByRef Warning As String) As SELTERALayerItem _
	Implements _ILayer.Item
		Dim sWarning As String = ""
		Dim oItem As SELTERALayerItem = Nothing
		' Item does not check Hidden or any Can* flag, so it reaches the subclass even for hidden
		' layers.
		Call InvokeIfRequired(New Action(
			Sub()
				Try
					oItem = Item(ID, sWarning)
				Catch ex As Exception
					Trace.TraceError("Error in CMapperLayer.Item(" & Str(LayerType) & ") " & ex.ToString)
					Throw
				End Try
			End Sub))
		Warning = sWarning
		Return oItem
	End Function

	Private Sub ILayer_ModifyGeometry(ByVal ID As String, ByRef Geometry As SELTERAGeometry, ByRef Warning As String) _
	Implements _ILayer.ModifyGeometry
		Dim sWarning As String = ""
		Dim oGeometry As SELTERAGeometry = Geometry
		If Not CanModifyGeometry Or Hidden Then
			Warning = gRM.LoadResString(10702)	'"Mapper layer does not allow modification of an object's geometry."
			Exit Sub
		End If
		Call InvokeIfRequired(New Action(
			Sub()
				Try
					If bIsQUADReadyForMapper(sWarning) Then
						Call ModifyGeometry(ID, oGeometry, sWarning)
					End If
				Catch ex As Exception
					Trace.TraceError("Error in CMapperLayer.ModifyGeometry(" & Str(LayerType) & ") " & ex.ToString)
					Throw
				End Try
			End Sub))
		' The subclass may replace the geometry through its ByRef parameter, so the possibly
		' changed object is passed back to the caller.
		Geometry = oGeometry
		Warning = sWarning
	End Sub

	Private Function ILayer_ShowItem(ByVal ID As String, ByRef Warning As String) As Boolean _
	Implements _ILayer.ShowItem
		Dim sWarning As String = ""
		Dim bResult As Boolean
		If Not CanShowItem Or Hidden Then
			Warning = gRM.LoadResString(10703)	'"Mapper layer does not allow the user to select an object in the layer."
			Return False
		End If
		Call InvokeIfRequired(New Action(
			Sub()
				Try
					If bIsQUADReadyForMapper(sWarning) Then
						bResult = ShowItem(ID, sWarning)
					Else
						bResult = False
					End If
				Catch ex As Exception
					Trace.TraceError("Error in CMapperLayer.ShowItem(" & Str(LayerType) & ") " & ex.ToString)
					Throw
				End Try
			End Sub))
		Warning = sWarning
		Return bResult
	End Function

	''' <summary>
	''' The checks run in a fixed order: the main form must have a focused control, no popup may be
	''' open, and only then is the window restored. The current control is checked for validity
	''' after the restore. Any failure returns False with a resource message in sWarning, and
	''' success clears the warning.
	''' </summary>
	Private Function bIsQUADReadyForMapper(ByRef sWarning As String) As Boolean
		If FindFocussedControl(gMainForm) Is Nothing Then
			sWarning = gRM.LoadResString(10704)
			Return False
		ElseIf IsAPopupWindowOpen() Then
			sWarning = gRM.LoadResString(10705)
			Return False
		Else
			RestoreWindow(gMainForm.Handle)
			If IsCurrentControlInvalid() Then
				' The warning text is expanded with the main caption taken from the INI file's
				' Appearance section.
				sWarning = gRM.ExpandTranslation(10706, GetStringFromINI(AppINIFile, "Appearance", "MainCaption", ""))
				Return False
			Else
				sWarning = ""
				Return True
			End If
		End If
	End Function

	Protected MustOverride Sub Add(ByVal Geometry As SELTERAGeometry, ByRef Warning As String)
	Protected MustOverride Function Count() As Integer
	Protected MustOverride Function Delete(ByVal ID As String, ByRef Warning As String) As Boolean
	Protected MustOverride Function GetItems(ByVal LayerItems As List(Of SELTERALayerItem), ByRef Warning As String) As Integer
	Protected MustOverride Function Item(ByVal ID As String, ByRef Warning As String) As SELTERALayerItem
	Protected MustOverride Sub ModifyGeometry(ByVal ID As String, ByRef Geometry As SELTERAGeometry, ByRef Warning As String)
	Protected MustOverride Function ShowItem(ByVal ID As String, ByRef Warning As String) As Boolean

	Public Overridable ReadOnly Property CanAdd() As Boolean
		Get
			Return False
		End Get
	End Property

	Public Overridable ReadOnly Property CanDelete() As Boolean
		Get
			Return False
		End Get
	End Property

	Public Overridable ReadOnly Property CanModifyGeometry() As Boolean
		Get
			Return False
		End Get
	End Property

	Public Overridable ReadOnly Property CanShowItem() As Boolean
		Get
			Return False
		End Get
	End Property

	Public Overridable ReadOnly Property Hidden() As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overridable ReadOnly Property ShowCount() As Boolean
		Get
			Return True
		End Get
	End Property

	''' <summary>
	''' Always returns True, so the mapper is told that data changed on every query.
	''' </summary>
	Function DataChanged() As Boolean _
	Implements _ILayer.DataChanged
		Return True
	End Function

	''' <summary>
	''' Rounds both coordinates to two decimal places using CInt. For example, 1.236 becomes 123.6,
	''' then 124, then 1.24.
	''' </summary>
	Protected Shared Sub RoundVertexCoordinates(ByRef dX As Double, ByRef dY As Double)
		dX = CInt(dX * 100) / 100
		dY = CInt(dY * 100) / 100
	End Sub

	''' <summary>
	''' When called off the UI thread, the delegate is marshalled with Control.Invoke. Otherwise it
	''' runs directly through DynamicInvoke on the current thread.
	''' </summary>
	Private Function InvokeIfRequired(del As [Delegate]) As Object
		If gMainForm.InvokeRequired Then
			Return gMainForm.Invoke(del)
		Else
			Return del.DynamicInvoke()
		End If
	End Function

End Class

Public Class MapperMenuItem
	Inherits MenuItem

	Protected Overrides Sub OnClick(sender As Object, e As EventArgs)
		gMainForm.ShowMapper(True, -1, "")
	End Sub
End Class

Public Class RecentlyUsedFilesMenuItem
	Inherits MenuItem
	''' <summary>
	''' The drop-down is shared by every instance and built only once, by the first ToolStripItem
	''' call. MenuItem and AddFileToList both depend on it existing.
	''' </summary>
	Private Shared mToolStripDropdown As ToolStripDropDown = Nothing
	Public Shared mnMaxNumLastDataFiles As Integer
	Public Shared mnMaxFileDisplayWidth As Integer
	Public Const msINISection As String = "LastDataFiles"

	Public Sub New()
		'Nothing here
	End Sub

	Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)
		'Nothing here.  (Handled by CreateToolstripMenuItem - see below)
	End Sub

	''' <summary>
	''' Enabled as soon as any slot holds a path. This indexes the shared drop-down, so
	''' ToolStripItem must already have built it.
	''' </summary>
	Public Overrides Function OnShouldBeDisabled() As Boolean
		Dim i As Integer

		For i = 0 To mnMaxNumLastDataFiles - 1
			If MenuItem(i).FilePath <> "" Then
				Return False
			End If
		Next i

		Return True
	End Function

	Public Overrides Function ToolStripItem() As System.Windows.Forms.ToolStripItem
		Dim t As ToolStripMenuItem
		Dim i As Integer

		ToolStripItem = MyBase.ToolStripItem

		' On the first call only, the base item is given the shared drop-down, with one
		' RecentlyUsedFileMenuItem per slot. Each slot loads its path from the INI file as it is
		' constructed.
		If mToolStripDropdown Is Nothing Then
			mToolStripDropdown = New ToolStripDropDown
			t = CType(ToolStripItem, ToolStripMenuItem)
			If t.Text = "" Then t.Text = gRM.LoadResString(10023) '"Recently Used Files"
			t.DropDown = mToolStripDropdown
			For i = 0 To mnMaxNumLastDataFiles - 1
				mToolStripDropdown.Items.Add(New RecentlyUsedFileMenuItem(i))
			Next i
		End If

		Return ToolStripItem
	End Function

	''' <summary>
	''' Both limits are read once per process from the LastDataFiles section, with defaults of 60
	''' characters and 12 slots.
	''' </summary>
	Shared Sub New()
		mnMaxFileDisplayWidth = ReadWriteINIInteger(msINISection, "MaxFileDisplayWidth", 60, "")
		mnMaxNumLastDataFiles = ReadWriteINIInteger(msINISection, "MaxNumLastDataFiles", 12, "")
	End Sub

	Public Shared Function MenuItem(ByVal Index As Integer) As RecentlyUsedFileMenuItem
		Return CType(mToolStripDropdown.Items(Index), RecentlyUsedFileMenuItem)
	End Function

	''' <summary>
	''' If the user clicks anything in the QUAD Display area,
	''' then make sure the current data file has the highest
	''' priority in the recently used files list.
	''' </summary>
	''' <param name="sNewFilePath"></param>
	''' <remarks></remarks>
	Public Shared Sub AddFileToList(sNewFilePath As String)
		Dim menuIndex As Integer
		Dim i As Integer
		' Nothing is recorded in subscreen mode, for an empty path, when there are no slots, or
		' before the drop-down exists.
		If gnQuadMode = QuadModeEnum.gnDLLSUBSCREEN_MODE Then Return
		If sNewFilePath = "" Then Return
		If mnMaxNumLastDataFiles < 1 Then Return					'avoid accessing "MenuItem(0)" if mnMaxNumLastDataFiles < 1 
		If mToolStripDropdown Is Nothing Then Return
		menuIndex = IndexOfFileInLocalList(sNewFilePath)
		' A new file shifts every slot down by one and goes to slot 0, and the last path is
		' dropped. With slots [A,B,C,D], adding E gives [E,A,B,C]. Every FilePath assignment also
		' rewrites its INI key.
		If menuIndex = -1 Then
			'new file
			For i = (mnMaxNumLastDataFiles - 2) To 0 Step -1
				MenuItem(i + 1).FilePath = MenuItem(i).FilePath
			Next
			MenuItem(0).FilePath = sNewFilePath
		ElseIf menuIndex <> 0 Then
			'current file
			For i = menuIndex To 1 Step -1
				MenuItem(i).FilePath = MenuItem(i - 1).FilePath
			Next
			MenuItem(0).FilePath = sNewFilePath
		End If
	End Sub

	Private Shared Function IndexOfFileInLocalList(sTestFilePath As String) As Integer
		Dim mnIndex As Integer
		For mnIndex = 0 To mnMaxNumLastDataFiles - 1
			'NOTE:  Had to change this to be NON case-sensitive
			'to workaround a problem where SolutionSetManager would
			'consider BestMix solution sets to be "case-insensitively
			'different".  See ticket #1992.  Files in the same 
			'directory should NOT be considered "case sensitively" 
			'different!
			If UCase(sTestFilePath) = UCase(MenuItem(mnIndex).FilePath) Then
				Return mnIndex
			End If
		Next mnIndex

		'The file was not found in the list.
		Return -1
	End Function


	End Class

Public Class RecentlyUsedFileMenuItem
	Inherits ToolStripMenuItem
	''' <summary>
	''' Index must be set before FilePath, because the FilePath setter uses Index to choose both the
	''' INI key and the display number.
	''' </summary>
	Private msFilePath As String = ""
	Public Property Index() As Integer
	Public Property FilePath() As String
		Get
			Return msFilePath
		End Get
		Set(value As String)
			Dim s As String

			msFilePath = value

			'Save the chosen file to the last data files INI file section
			PutStringToINI(AppINIFile, RecentlyUsedFilesMenuItem.msINISection, TrimStr(Index + 1), FilePath)

			s = TrimStr(Index + 1)
			' Slots 0 to 8 get an access-key prefix "&1" to "&9". Later slots show a plain number,
			' so slot 9 is shown as "10 " followed by the shortened path.
			If Index <= 8 Then s = "&" & s & "  " Else s = s & " "
			s = s & LongDirFix(msFilePath, RecentlyUsedFilesMenuItem.mnMaxFileDisplayWidth)

			Me.Text = s
			' Empty slots are hidden rather than removed, so the drop-down always keeps its fixed
			' number of items.
			Me.Visible = msFilePath <> ""
		End Set
	End Property

	''' <summary>
	''' Handles shortcut keys AND mouse click
	''' </summary>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Protected Overrides Sub OnClick(e As System.EventArgs)
		' The trace uses the zero-based Index, while the menu text shows Index + 1.
		Trace.WriteLine("Recently used file #" & TrimStr(Index) & " was clicked.")
		'use the HELPER function here.  It will automatically prompt for changes, etc.
		gMainForm.FileOpen_Click(FilePath)
	End Sub

	Public Sub New(iIndex As Integer)
		Me.Index = iIndex
		' The path read from the INI file is assigned through the property, which also builds the
		' text and visibility and writes the value back to the same key.
		Me.FilePath = GetStringFromINI(AppINIFile, RecentlyUsedFilesMenuItem.msINISection, TrimStr(iIndex + 1), "")
	End Sub
End Class

Public Class ViewFileMenuItem
	Inherits MenuItem

	Public Property FilePath() As String = ""
	Public Property ExcludeExcel() As Boolean = False

	Public Sub New()
		'Nothing here
	End Sub

	Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)
		Dim sFilePath As String

		' The stored path is never changed. Each click expands the tokens again on a local copy.
		sFilePath = FilePath

		'Replace the ${InstallDir} variable with the current QUAD install directory (if any).
		sFilePath = ReplaceInstallDir(sFilePath)

		If UsesCurrentDataFile(sFilePath) Then
			' False is passed, so no save prompt is requested here. An empty result ends the click
			' without opening anything.
			sFilePath = GetCurrentDataFilenameForMenuIfFileExists_PromptForSaveIfNecessary(sFilePath, False)
			If String.IsNullOrEmpty(sFilePath) Then Exit Sub
		End If

		'Change the menu item to use the AppIni file full path name.
		sFilePath = ReplaceAppIniFilename(sFilePath)

		' Quotes are removed before the path is handed to the viewer, with a comma as the
		' separator.
		OpenInViewer(RemoveQuotesFromPath(sFilePath), ",", True, ExcludeExcel)
	End Sub

	Public Overrides Function OnShouldBeDisabled() As Boolean
		Dim bDisable As Boolean
		Dim sFilePath As String

		bDisable = False

		' Tokens are expanded in the same way as in OnClick, so the enabled state matches what a
		' click would open.
		sFilePath = FilePath

		'Replace the ${InstallDir} variable with the current QUAD install directory (if any).
		sFilePath = ReplaceInstallDir(sFilePath)

		'Replace the ${AppINIFile} variable with the current application INI file path.
		sFilePath = ReplaceAppIniFilename(sFilePath)

		If UsesCurrentDataFile(sFilePath) Then
			'If file path uses ${CurrentDataFilename} token, then check if the current data file / path exists.
			If GetCurrentDataFilenameForMenuIfFileExists_PromptForSaveIfNecessary(sFilePath, False) = "" Then
				bDisable = True
			End If
		Else
			'If file path does NOT use ${CurrentDataFilename} token, then just check if the regular file path exists.
			If Not File.Exists(RemoveQuotesFromPath(sFilePath)) Then
				bDisable = True
			End If
		End If

		OnShouldBeDisabled = bDisable
	End Function

End Class

Public Class CommandLineMenuItem
	Inherits MenuItem

	Public Property CommandLine() As String = ""
	Public Property CurrentFileBehaviour As CurrentFileBehaviourEnum = CurrentFileBehaviourEnum.PromptToSaveIfNecessary

	Public Sub New()
		'Nothing here
	End Sub

	Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)
		Dim sCommandLine As String

		'Set to the original command line (if we can't run it, we will display it in a message box).
		sCommandLine = CommandLine

		'Replace the ${InstallDir} variable with the current QUAD install directory (if any).
		sCommandLine = ReplaceInstallDir(sCommandLine)

		'Save the currently selected solution (if necessary).
		If UsesCurrentDataFile(sCommandLine) Then
			Dim sDataFile As String
			' The save prompt is requested only in the PromptToSaveIfNecessary mode.
			Dim bPromptForSave As Boolean = (CurrentFileBehaviour = CurrentFileBehaviourEnum.PromptToSaveIfNecessary)
			sDataFile = GetCurrentDataFilenameForMenuIfFileExists_PromptForSaveIfNecessary(sCommandLine, bPromptForSave)

			' If no data file is found, the click stops. In OmitFileIfNoMatchingFile mode it
			' continues instead, and the empty name is substituted into the command line.
			If String.IsNullOrEmpty(sDataFile) _
			And Not CurrentFileBehaviour = CurrentFileBehaviourEnum.OmitFileIfNoMatchingFile Then
				Exit Sub
			End If

			sCommandLine = ReplaceCurrentDataFilename(sCommandLine, sDataFile)
		End If

		'Change the menu item to use the AppIni file full path name.
		sCommandLine = ReplaceAppIniFilename(sCommandLine)

		Trace.WriteLine("CommandLineMenuItem.OnClick about to execute '" & sCommandLine & "'")
		Try
			'Launch the command line (if possible)
			Shell(sCommandLine, AppWinStyle.NormalFocus, Wait:=False)
		Catch ex As Exception
			Dim sErrorMsg As String = "Error when trying to execute command line." & vbNewLine & sCommandLine & vbNewLine & "CommandLineMenuItem.OnClick" & vbNewLine
			Trace.WriteLine(sErrorMsg & ex.ToString)
			' gbShowExceptionStackTrace chooses between the full exception text and just its
			' message.
			MsgBox(sErrorMsg & If(gbShowExceptionStackTrace, ex.ToString, ex.Message))
		End Try
	End Sub

	''' <summary>
	''' Disabling happens only in DisableMenuIfNoMatchingFile mode when the data-file token cannot
	''' be resolved. In every other case the item stays enabled.
	''' </summary>
	Public Overrides Function OnShouldBeDisabled() As Boolean
		Dim bDisable As Boolean
		Dim sCommandLine As String

		bDisable = False

		sCommandLine = CommandLine

		If UsesCurrentDataFile(sCommandLine) Then
			If GetCurrentDataFilenameForMenuIfFileExists_PromptForSaveIfNecessary(sCommandLine, False) = "" _
			And CurrentFileBehaviour = CurrentFileBehaviourEnum.DisableMenuIfNoMatchingFile Then
				bDisable = True
			End If
		End If

		OnShouldBeDisabled = bDisable
	End Function

End Class

Public Class FileAssociationMenuItem
	Inherits MenuItem

	Public Property FilePath() As String

	Public Sub New()
		'Nothing here
	End Sub

	Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As EventArgs)
		Dim sFilePath As String

		sFilePath = FilePath

		'Replace the ${InstallDir} variable with the current QUAD install directory (if any).
		sFilePath = ReplaceInstallDir(sFilePath)

		Try
			' Process.Start hands the expanded path to the shell, so the application associated
			' with its file type opens it.
			Process.Start(sFilePath)
		Catch ex As Exception
			Trace.WriteLine("Error when trying to open file:" & vbNewLine & sFilePath & vbNewLine & "FileAssociationMenuItem.OnClick" & vbNewLine & ex.ToString)
			MsgBox(gRM.LoadResString(10611) & vbNewLine & sFilePath & vbNewLine & vbNewLine & If(gbShowExceptionStackTrace, ex.ToString, ex.Message.ToString))
		End Try
	End Sub

End Class

Public Class FileNewMenuItem
	Inherits MenuItem

	Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)
		gMainForm.FileNew_Click()
	End Sub
	Public Sub New()
		' Each of these items only sets its shortcut and localized text, then passes the click on
		' to the main form's handler.
		ShortcutKeys = Keys.N Or Keys.Control
		Text = gRM.LoadResString(107)	'"&New..."
	End Sub
End Class

Public Class FileOpenMenuItem
	Inherits MenuItem
	Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)
		gMainForm.FileOpen_Click()
	End Sub

	Public Sub New()
		ShortcutKeys = Keys.O Or Keys.Control
		Text = gRM.LoadResString(10019)	'"&Open..."
	End Sub
End Class

Public Class FileSaveMenuItem
	Inherits MenuItem
	Protected Overrides Sub OnClick(sender As Object, e As EventArgs)
		gMainForm.FileSave_Click()
	End Sub
	Public Sub New()
		ShortcutKeys = Keys.S Or Keys.Control
		Text = gRM.LoadResString(10020)	'"&Save"
	End Sub
End Class

Public Class FileSaveAsMenuItem
	Inherits MenuItem

	Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)
		gMainForm.FileSaveAs_Click()
	End Sub

	Public Sub New()
		Text = gRM.LoadResString(10021)	'"Save &As..."
	End Sub
End Class

Public Class PreferencesMenuItem
	Inherits MenuItem

	Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)
		' The dialog is modal and owned by the main form, and Using disposes it once it closes.
		Using frm = New frmPreferences
			frm.ShowDialog(gMainForm)
		End Using
	End Sub
	Public Sub New()
		Text = gRM.LoadResString(10022)	'"Pre&ferences..."
	End Sub
End Class

Public Class FileExitMenuItem
	Inherits MenuItem

	Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)
		gMainForm.FileExit_Click()
	End Sub
	Public Sub New()
		ShortcutKeys = Keys.Alt Or Keys.F4
		Text = gRM.LoadResString(902)	'"E&xit QUAD"
	End Sub
End Class

Public Class HelpAboutMenuItem
	Inherits MenuItem

	Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)
		Dim sDescName As String
		Dim sRevision As String
		Dim nRevPos As Integer

		' The INI main caption is used as the default About caption and as the message box title.
		sDescName = GetStringFromINI(AppINIFile, "Appearance", "MainCaption", "")

		Dim sMsg As String
		sMsg = ReadWriteINIString("Appearance", "HelpAboutCaption", sDescName, AppINIFile) & vbNewLine & vbNewLine
		sMsg &= GetAssemblyCopyright(Nothing) & vbNewLine & vbNewLine & vbNewLine & vbNewLine
		sMsg &= "QUAD.Net " & GetAssemblyVersionString(Nothing)
		sRevision = "$ProjectRevision: SVN 8175 (2022-11-21) $"
		' The fixed prefix is removed, then the text is cut at the first "(" and at the first "$".
		' Only the trimmed build identifier is left for the message.
		sRevision = sRevision.Replace("$ProjectRevision: SVN", "")
		nRevPos = InStr(sRevision, "(")
		If nRevPos > 0 Then sRevision = Left(sRevision, nRevPos - 1)

		nRevPos = InStr(sRevision, "$")
		If nRevPos > 0 Then sRevision = Left(sRevision, nRevPos - 1)
		MsgBox(sMsg & " (Build " & Trim(sRevision) & ")",, sDescName)
	End Sub
	Public Sub New()
		Text = gRM.LoadResString(905)	'"A&bout QUAD.Net"
	End Sub
End Class
