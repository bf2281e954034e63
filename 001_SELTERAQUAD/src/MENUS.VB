Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml.Serialization

Public Class CommandLineMenuItem
    Inherits MenuItem

    Public Property CommandLine As String = ""
    Public Property CurrentFileBehaviour As CurrentFileBehaviourEnum = CurrentFileBehaviourEnum.PromptToSaveIfNecessary

    Protected Overrides Sub OnClick(sender As Object, e As EventArgs)
        Dim sCommandLine As String

        sCommandLine = CommandLine
        sCommandLine = ReplaceInstallDir(sCommandLine)
        If UsesCurrentDataFile(sCommandLine) Then
            Dim sCurrentDataFilename As String
            sCurrentDataFilename = GetCurrentDataFilenameForMenuIfFileExists_PromptForSaveIfNecessary(sCommandLine,
                    (CurrentFileBehaviour = CurrentFileBehaviourEnum.PromptToSaveIfNecessary))
            If String.IsNullOrEmpty(sCurrentDataFilename) And CurrentFileBehaviour <> CurrentFileBehaviourEnum.OmitFileIfNoMatchingFile Then ' For historical reasons, user must have selected Cancel
                Exit Sub
            End If
            sCommandLine = ReplaceCurrentDataFilename(sCommandLine, sCurrentDataFilename)
        End If
        sCommandLine = ReplaceAppIniFilename(sCommandLine)
        Trace.WriteLine("CommandLineMenuItem.OnClick about to execute '" & sCommandLine & "'")
        Try
            Shell(sCommandLine, AppWinStyle.NormalFocus, False)
        Catch ex As Exception
            Dim sMessage As String
            sMessage = "Error when trying to execute command line." & vbCrLf & sCommandLine & vbCrLf & "CommandLineMenuItem.OnClick" & vbCrLf & ex.ToString()
            Trace.WriteLine(sMessage)
            MsgBox(sMessage, MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

    Public Overrides Function OnShouldBeDisabled() As Boolean
        OnShouldBeDisabled = False

        Dim sCommandLine As String
        sCommandLine = CommandLine
        If UsesCurrentDataFile(sCommandLine) Then
            Dim sCurrentDataFilename As String
            sCurrentDataFilename = GetCurrentDataFilenameForMenuIfFileExists_PromptForSaveIfNecessary(sCommandLine,
                    False)
            If (sCurrentDataFilename = "") And (CurrentFileBehaviour = CurrentFileBehaviourEnum.DisableMenuIfNoMatchingFile) Then
                OnShouldBeDisabled = True
            End If
        End If
    End Function

End Class

Public Class FileAssociationMenuItem
    Inherits MenuItem

    Public Property FilePath As String

    Protected Overrides Sub OnClick(sender As Object, e As EventArgs)
        Dim sFilePath As String
        sFilePath = FilePath

        ' Replace "$(InstallDir)", "$(AppIniFilename)", etc.
        sFilePath = ReplaceInstallDir(sFilePath)
        Try
            Call Process.Start(sFilePath)
        Catch ex As Exception
            Dim sMessage As String
            sMessage = "Error when trying to open file:" & vbCrLf & sFilePath &
                    vbCrLf & "FileAssociationMenuItem.OnClick" & vbCrLf & ex.ToString()
            Trace.WriteLine(sMessage)
            sMessage = Translations.gRM().LoadResString(10611) & vbCrLf & sFilePath & vbCrLf & vbCrLf & ex.Message.ToString
            MsgBox(sMessage, MsgBoxStyle.OkOnly, Nothing)
        End Try

    End Sub

End Class

Public Class FileNewMenuItem
    Inherits MenuItem

    Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)
        gMainForm.FileNew_Click()
    End Sub

    Public Sub New()
        Me.ShortcutKeys = Keys.Control Or Keys.N
    End Sub

End Class

Public Class FileOpenMenuItem
    Inherits MenuItem

    Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)
        gMainForm.FileOpen_Click()
    End Sub

    Public Sub New()
        Me.ShortcutKeys = Keys.Control Or Keys.O
    End Sub
End Class

Public Class FileSaveMenuItem
    Inherits MenuItem

    Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)
        gMainForm.FileSave_Click()
    End Sub

    Public Sub New()
        Me.ShortcutKeys = Keys.Control Or Keys.S
    End Sub

End Class

Public Class FileSaveAsMenuItem
    Inherits MenuItem
    Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)
        gMainForm.FileSaveAs_Click()
    End Sub
End Class

Public Class PreferencesMenuItem
    Inherits MenuItem
    Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Using Prefs As New frmPreferences()
            Prefs.ShowDialog(gMainForm)
        End Using
    End Sub
End Class

Public Class FileExitMenuItem
    Inherits MenuItem

    Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)
        gMainForm.FileExit_Click()
    End Sub

    Public Sub New()
        Me.ShortcutKeys = Keys.Alt Or Keys.F4
    End Sub

End Class

Public Class HelpAboutMenuItem
    Inherits MenuItem

    Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim Q As String
        Dim sProjectRevision As String
        Dim nPosn As Integer
        Dim nPosn2 As Integer
        Dim sTitle As String
        Dim sCaption As String

        sTitle = GetStringFromINI(AppINIFile(), "Appearance", "MainCaption", "")
        sCaption = ReadWriteINIString("Appearance", "HelpAboutCaption", sTitle, AppINIFile())
        Q = sCaption & vbCr & vbLf & vbCr & vbLf

        Q = Q & GetAssemblyCopyright(Nothing) & vbCr & vbLf & vbCr & vbLf & vbCr & vbLf

        Q = Q & "QUAD.Net " & GetAssemblyVersionString(Nothing)
        sProjectRevision = "$ProjectRevision: SVN 1881 (2016-01-13) $"
        sProjectRevision = sProjectRevision.Replace("$ProjectRevision: SVN", "")
        nPosn = InStr(sProjectRevision, "(")
        If nPosn > 0 Then
            sProjectRevision = Left(sProjectRevision, (nPosn - 1))
        End If
        nPosn2 = InStr(sProjectRevision, "$")
        If nPosn2 > 0 Then
            sProjectRevision = Left(sProjectRevision, (nPosn2 - 1))
        End If
        Q = Q & " (Build " & Trim(sProjectRevision) & ")"

        MsgBox(Q, MsgBoxStyle.OkOnly, "About " & sTitle)

    End Sub

End Class

Public Class MapperMenuItem
    Inherits MenuItem

    Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)
        gMainForm.ShowMapper(True, -1, "")
    End Sub

End Class

Public Class Menu

    <XmlArrayItem(GetType(MapperMenuItem)),
    XmlArrayItem(GetType(FileOpenMenuItem)),
    XmlArrayItem(GetType(FileNewMenuItem)),
    XmlArrayItem(GetType(HelpAboutMenuItem)),
    XmlArrayItem(GetType(SeparatorMenuItem)),
    XmlArrayItem(GetType(FileSaveMenuItem)),
    XmlArrayItem(GetType(RecentlyUsedFilesMenuItem)),
    XmlArrayItem(GetType(FileAssociationMenuItem)),
    XmlArrayItem(GetType(CommandLineMenuItem)),
   XmlArrayItem(GetType(FileExitMenuItem)),
        XmlArrayItem(GetType(PreferencesMenuItem)),
   XmlArrayItem(GetType(ViewFileMenuItem)),
   XmlArrayItem(GetType(FileSaveAsMenuItem))>
    Public Property MenuItems() As List(Of MenuItem) = New List(Of MenuItem)

    Public Property Text As String
    Private menuControl As ToolStripMenuItem

    Protected Overridable Sub GreyOutDisabledMenuOptions(ByVal sender As Object, ByVal e As System.EventArgs)

        For Each menuItem As MenuItem In Me.MenuItems
            menuItem.ToolStripItem().Enabled = Not menuItem.ShouldBeDisabled()
        Next

    End Sub

    Public Sub Add(ByVal newMenuItem As MenuItem)
        Me.MenuItems.Add(newMenuItem)
    End Sub

    Public Function ToolStripMenuItem() As ToolStripMenuItem
        menuControl = New ToolStripMenuItem
        menuControl.Text = Me.Text
        menuControl.Size = New Size(37, 20) 'The same as for the standard items

        For Each menuItem As MenuItem In Me.MenuItems
            menuControl.DropDownItems.Add(menuItem.ToolStripItem())
        Next

        AddHandler menuControl.DropDownOpening, AddressOf GreyOutDisabledMenuOptions
        ToolStripMenuItem = menuControl
    End Function

End Class

Public MustInherit Class MenuItem

    Public Property Text As String
    Public Property ShortcutKeys As Keys
    Public Property ShowShortcutKeys As Boolean = True
    Public Property RequiresExcel As Boolean = False
    Public Property RequiresSurfer As Boolean = False
    Protected MustOverride Sub OnClick(sender As Object, e As EventArgs)

    Private mToolStripItem As ToolStripMenuItem

    Public Overridable Function ToolStripItem() As ToolStripItem
        If mToolStripItem Is Nothing Then
            mToolStripItem = New ToolStripMenuItem
            mToolStripItem.Text = Text
            mToolStripItem.Size = New Size(123, 22)
            mToolStripItem.ShortcutKeys = ShortcutKeys
            mToolStripItem.ShowShortcutKeys = ShowShortcutKeys
            AddHandler mToolStripItem.Click, AddressOf OnClick
        End If
        Return mToolStripItem
    End Function

    Public Function ShouldBeDisabled() As Boolean
        If (RequiresExcel = True AndAlso bExcelInstalled() = False) _
                OrElse (RequiresSurfer = True AndAlso bSurferInstalled() = False) Then
            Return True
        Else
            Return OnShouldBeDisabled()
        End If
    End Function

    Public Overridable Function OnShouldBeDisabled() As Boolean
        Return False
    End Function

End Class

Public Class Menus
    Inherits List(Of Menu)
End Class

Public Class RecentlyUsedFilesMenuItem
    Inherits MenuItem

    Private Shared mToolStripDropdown As ToolStripDropDown
    Public Shared mnMaxNumLastDataFiles As Integer
    Public Shared mnMaxFileDisplayWidth As Integer
    Public Const msINISection As String = "LastDataFiles"

    Shared Sub New()
        mToolStripDropdown = Nothing
        mnMaxFileDisplayWidth = ReadWriteINIInteger(msINISection, "MaxFileDisplayWidth", 60, "")
        mnMaxNumLastDataFiles = ReadWriteINIInteger(msINISection, "MaxNumLastDataFiles", 12, "")
    End Sub

    Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    Public Overrides Function OnShouldBeDisabled() As Boolean
        For i As Integer = 0 To mnMaxNumLastDataFiles - 1
            If MenuItem(i).FilePath <> "" Then
                Return False
            End If
        Next
        Return True
    End Function

    Public Overrides Function ToolStripItem() As ToolStripItem
        ToolStripItem = MyBase.ToolStripItem()
        If mToolStripDropdown Is Nothing Then
            mToolStripDropdown = New ToolStripDropDown()
            CType(ToolStripItem, ToolStripMenuItem).DropDown = mToolStripDropdown

            For i As Integer = 0 To mnMaxNumLastDataFiles - 1
                mToolStripDropdown.Items.Add(New RecentlyUsedFileMenuItem(i))
            Next
        End If
    End Function

    Public Shared Function MenuItem(ByVal Index As Integer) As RecentlyUsedFileMenuItem
        Return CType(mToolStripDropdown.Items(Index), RecentlyUsedFileMenuItem)
    End Function

    Public Shared Sub AddFileToList(ByVal sNewFilePath As String)
        Dim i As Integer
        Dim nIndex As Integer

        If sNewFilePath = "" Then
            Exit Sub
        End If

        If mnMaxNumLastDataFiles < 1 Then
            Exit Sub
        End If

        If mToolStripDropdown Is Nothing Then
            Exit Sub
        End If

        ' First see whether the file was already on the list
        nIndex = IndexOfFileInLocalList(sNewFilePath)

        If nIndex = -1 Then
            ' File wasn't there before - Shuffle all of the old filenames down one and add the new one
            For i = mnMaxNumLastDataFiles - 2 To 0 Step -1
                MenuItem(i + 1).FilePath = MenuItem(i).FilePath
            Next i
            MenuItem(0).FilePath = sNewFilePath

        ElseIf nIndex <> 0 Then
            ' File was there, but not in first position - Shuffle the files up to where it used to be 
            ' and put the new one in the first position
            For i = nIndex To 1 Step -1
                MenuItem(i).FilePath = MenuItem(i - 1).FilePath
            Next i
            MenuItem(0).FilePath = sNewFilePath

        End If

    End Sub

    Private Shared Function IndexOfFileInLocalList(ByVal sTestFilePath As String) As Integer
        Dim i As Integer
        For i = 0 To mnMaxNumLastDataFiles - 1
            If UCase(sTestFilePath) = UCase(MenuItem(i).FilePath) Then
                Return i
            End If
        Next i
        Return -1
    End Function
End Class

Public Class RecentlyUsedFileMenuItem
    Inherits ToolStripMenuItem

    Dim msFilePath As String = ""
    Public Property Index As Integer

    Public Property FilePath() As String
        Get
            Return msFilePath
        End Get
        Set(ByVal Value As String)
            Dim sCaption As String

            msFilePath = Value
            Call PutStringToINI(AppINIFile(), RecentlyUsedFilesMenuItem.msINISection, TrimStr(Index + 1), FilePath)
            sCaption = TrimStr(Index + 1)
            If Index <= 8 Then
                sCaption = "&" & sCaption & "  "  ' E.g. "&4  " .  Pressing Alt-4 has the same effect as clicking the menu item
            Else
                sCaption = sCaption & " "
            End If
            sCaption = sCaption & LongDirFix(msFilePath, CShort(RecentlyUsedFilesMenuItem.mnMaxFileDisplayWidth))
            Me.Text = sCaption
            Me.Visible = (msFilePath <> "")

        End Set
    End Property

    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        Trace.WriteLine("Recently used file #" & TrimStr(Index) & " was clicked.")
        gMainForm.FileOpen_Click(FilePath)
    End Sub

    Public Sub New(ByVal iIndex As Integer)
        Index = iIndex
        FilePath = GetStringFromINI(AppINIFile(), RecentlyUsedFilesMenuItem.msINISection, TrimStr(iIndex + 1), "")
    End Sub

End Class

Public Class SeparatorMenuItem
    Inherits MenuItem

    Private mToolStripSeparator As ToolStripSeparator

    Public Sub New()
        mToolStripSeparator = New ToolStripSeparator
    End Sub

    Protected Overrides Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    Public Overrides Function ToolStripItem() As ToolStripItem
        Return (mToolStripSeparator)
    End Function

End Class

Public Class ViewFileMenuItem
    Inherits MenuItem

    Public Property FilePath As String = ""
    Public Property ExcludeExcel As Boolean = False

    Protected Overrides Sub OnClick(sender As Object, e As EventArgs)
        Dim sFilePath As String
        sFilePath = FilePath

        ' Replace "$(InstallDir)", "$(AppIniFilename)", etc.
        sFilePath = ReplaceInstallDir(sFilePath)
        If UsesCurrentDataFile(sFilePath) Then
            sFilePath = GetCurrentDataFilenameForMenuIfFileExists_PromptForSaveIfNecessary(sFilePath, False)
            If String.IsNullOrEmpty(sFilePath) Then ' For historical reasons, user must have selected Cancel
                Exit Sub
            End If
        End If
        sFilePath = ReplaceAppIniFilename(sFilePath)

        Call OpenInViewer(RemoveQuotesFromPath(sFilePath), ",", True, ExcludeExcel)

    End Sub

    Public Overrides Function OnShouldBeDisabled() As Boolean
        OnShouldBeDisabled = False

        Dim sFilePath As String
        sFilePath = FilePath
        ' Replace "$(InstallDir)", "$(AppIniFilename)", etc.
        sFilePath = ReplaceInstallDir(sFilePath)
        sFilePath = ReplaceAppIniFilename(sFilePath)
        If UsesCurrentDataFile(sFilePath) Then
            If GetCurrentDataFilenameForMenuIfFileExists_PromptForSaveIfNecessary(sFilePath, False) = "" Then
                OnShouldBeDisabled = True
            End If
        ElseIf Not System.IO.File.Exists(RemoveQuotesFromPath(sFilePath)) Then
            OnShouldBeDisabled = True
        End If

        Return OnShouldBeDisabled
    End Function

End Class
