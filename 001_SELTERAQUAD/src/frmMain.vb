' Main window of a data-file editor. On load it configures itself from an INI file and the command
' line, builds its menus from an XML file, and loads the file description into mDataFileContents.
' It then shows that description's sections as a folder tree beside the panels that hold their
' controls. The global gsCurrentFilePath and the dirty flag of mDataFileContents drive the New,
' Open, Save, Save As and closing flows; each flow offers to save unsaved changes first and backs
' out if the save leaves the data dirty. A mapper window is created on demand and told when the
' data is replaced, and text sent by another running instance can bring this window forward and
' open the file it names.
Option Explicit On
Option Strict On

Imports SELTERA.QUAD.QUADFileReading
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

Public Class frmMain
    ''' <summary>
    ''' Shared and created lazily by ShowMapper. The closing handler disposes it and sets it to
    ''' Nothing, and FileOpen_Click and FileNew_Click notify it only when it exists.
    ''' </summary>
    Private Shared mMapper As CMapper
    ''' <summary>
    ''' Created on the first ShowMapper call around mDataFileContents and handed to the mapper; it
    ''' is never reset afterwards.
    ''' </summary>
    Private Shared mobjApplication As CApplication
    ''' <summary>
    ''' Receives the message parameters that WndProc passes on and raises StringOK with the complete
    ''' text sent by a second instance.
    ''' </summary>
    Private WithEvents mReceivedMessage As New clsMessaging
    ''' <summary>
    ''' Holds the sections, their controls and the loaded data. It is assigned in frmMain_Load, so
    ''' the later handlers rely on startup having succeeded.
    ''' </summary>
    Private WithEvents mDataFileContents As CDataFileContents
    ''' <summary>
    ''' One entry per section node created in SetupTreeView, kept flat so GetTreeNodeForSection can
    ''' find a section's node without walking the folder hierarchy.
    ''' </summary>
    Private mSectionTreeNodes As New List(Of SectionTreeNode)
    Private mTooltipControl As ToolTip

    ''' <summary>
    ''' Tree node that remembers its section, so click handlers can tell section nodes from folder
    ''' nodes with a TryCast.
    ''' </summary>
    Private Class SectionTreeNode
        Inherits TreeNode

        Public Section As CSection

        Public Sub New(ByVal ref As CSection)
            Section = ref
            Me.Text = Section.TreeCaption
        End Sub

    End Class

    ''' <summary>
    ''' Indexes into the tree view's image list. Folder nodes use the same icon whether selected or
    ''' not, while section nodes swap icons when selected.
    ''' </summary>
    Private Enum ImageListIndexes As Integer
        FolderIcon = 0
        SelectedSectionIcon = 1
        UnselectedSectionIcon = 2
    End Enum

    ''' <summary>
    ''' Gives the user a chance to save unsaved data. Yes cancels the close if saving left the data
    ''' dirty, for example when validation failed or the Save As dialog was cancelled.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        'Save the file if necessary:-
        If mDataFileContents.IsDirty Then
            Select Case MsgBox(gRM.ExpandTranslation(10001, Generic.LongDirFix(gsCurrentFilePath, 50)), MsgBoxStyle.YesNoCancel)
                Case MsgBoxResult.Yes
                    FileSave_Click()
                    e.Cancel = mDataFileContents.IsDirty()
                Case MsgBoxResult.No
                    e.Cancel = False
                Case MsgBoxResult.Cancel
                    e.Cancel = True
            End Select
        End If

        ' Cleanup runs only when the form really closes, so a cancelled close keeps the mapper and
        ' the single-instance mutex.
        If Not e.Cancel Then
            If Not mMapper Is Nothing Then
                mMapper.Dispose()
                mMapper = Nothing
            End If

            ReleaseSingleInstanceMutex_IfNecessary()
        End If
    End Sub

    ''' <summary>
    ''' Startup order matters. The INI file is set before any INI reads, and menus and translations
    ''' come before the data file. The data file comes before the tree and the controls, and the
    ''' controls exist before ResetData and OpenFile load values into them. Any exception is shown
    ''' and traced, and then End stops the program.
    ''' </summary>
    Private Sub frmMain_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        Try
            Dim dWidthFactor, dHeightFactor As Double

            Dim nStandardWidth, nStandardHeight As Integer
            Dim sDatafileToOpenPath As String = Nothing
            Dim sINIFilePath As String = Nothing
            gnQuadMode = QuadModeEnum.gnSTANDALONE_MODE 'Until proven otherwise
            InitialiseAppProperties("", "")
            ParseCommandLine(sDatafileToOpenPath, sINIFilePath)
            ' With no /ini= argument, the INI path is built from AppPath and sAppExeName(True)
            ' plus ".ini". An explicit path that does not exist throws, and the outer Catch ends
            ' the program.
            If sINIFilePath = "" Then
                sINIFilePath = Path.Combine(AppPath, sAppExeName(True)) & ".ini"
            Else
                If Not (File.Exists(sINIFilePath)) Then
                    Throw New Exception("INI file passed on command-line could not be found." & vbCrLf & sINIFilePath & vbCrLf & "command-line was " & Command())
                End If
            End If
            SetAppINIFile(sINIFilePath)
            gMainForm = Me

            EnforceSingleInstanceApplication_IfNecessary(sDatafileToOpenPath)
            ' Both factors default to 1 and scale the designer's client size; for example, a
            ' client 800 pixels wide with WindowWidthFactor 1.25 becomes CInt(1000) = 1000 pixels.
            dWidthFactor = ReadWriteINIDouble("Appearance", "WindowWidthFactor", 1, "")
            dHeightFactor = ReadWriteINIDouble("Appearance", "WindowHeightFactor", 1, "")
            nStandardWidth = CInt(dWidthFactor * Me.ClientSize.Width)
            nStandardHeight = CInt(dHeightFactor * Me.ClientSize.Height)
            Me.ClientSize = New Size(nStandardWidth, nStandardHeight)

            ToolStripStatusLabelHelpline.Width = 1
            mTooltipControl = New ToolTip

            SetFontFromINI()
            SetIconFromINI()

            SetupMenus(MenuStrip1)
            LoadTranslations()
            Try
                ' A failure here ends the program at once, after the message is shown and traced,
                ' because every later step uses mDataFileContents.
                mDataFileContents = CDataFileContents.GetDataFile(AppINIFile)
            Catch ex As Exception
                Dim sMsg As String = "An unexpected error has occurred when reading the syntax file. The program will close." & vbCrLf & vbCrLf & ex.Message
                MsgBox(sMsg)
                Trace.WriteLine(sMsg & vbCrLf & vbCrLf & ex.ToString)
                End
            End Try

            SetupTreeView()

            ' Layout is suspended on the panels, the splitter and the form while the data file
            ' adds its controls, then resumed, so the controls are laid out once rather than after
            ' each addition.
            SplitRHS.Panel1.SuspendLayout()
            SplitRHS.Panel2.SuspendLayout()
            SplitRHS.SuspendLayout()
            Me.SuspendLayout()
            SplitRHS.SplitterWidth = 1
            mDataFileContents.CreateControls(SplitRHS.Panel2, mTooltipControl, SplitRHS.Panel1)
            SplitRHS.Panel2.ResumeLayout(False)
            SplitRHS.Panel2.PerformLayout()
            SplitRHS.Panel1.ResumeLayout(False)
            SplitRHS.Panel1.PerformLayout()
            SplitRHS.ResumeLayout(False)
            Me.ResumeLayout(False)
            Me.PerformLayout()

            ' Shows the first child of the first top-level node. Every section sits under at least
            ' one folder node, so this is normally a section; an empty tree throws here and is
            ' ignored.
            Try
                Dim startSelectedTreeViewSection As SectionTreeNode = TryCast(treeView.Nodes(0).Nodes(0), SectionTreeNode)
                If Not (startSelectedTreeViewSection Is Nothing) Then
                    mDataFileContents.ViewSection(startSelectedTreeViewSection.Section)
                End If
            Catch ex As Exception
                'Ignore; not a critical Quad feature.
            End Try

            ' Starts from the template or from empty data, so a missing or unreadable command-line
            ' file still leaves usable data.
            ResetData()

            ' A data file named on the command line is opened only if it exists; otherwise a
            ' translated message names it.
            If sDatafileToOpenPath <> "" Then
                If File.Exists(sDatafileToOpenPath) Then
                    OpenFile(sDatafileToOpenPath)
                Else
                    MsgBox(gRM.ExpandTranslation(10007, sDatafileToOpenPath))
                End If
            End If

            SetCaption()
            RegisterInGISini_IfNecessary()

            'Enforce INI file setting:-
            PutIntegerToINI(AppINIFile, "MapperInterface", "GeometryLowerBound", 0)

            ' False keeps the mapper from being brought to the front, and -1 selects no layer, the
            ' same value ShowMapperLayer uses for that case.
            If GetBooleanFromINI(AppINIFile, "MapperQUAD", "ShowMapperAtStartup", False) Then
                ShowMapper(False, -1)
            End If
        Catch ex As Exception
            ' {0} is vbCrLf, so the message and the full exception text are each set off by blank
            ' lines.
            Const sERR_UNEXPECTED As String = "An unexpected error has occurred. The program will close.{0}{0}{1}{0}{0}{2}"
            Dim sMsg As String = String.Format(sERR_UNEXPECTED, vbCrLf, ex.Message, ex.ToString)
            Trace.WriteLine(sMsg)
            MsgBox(sMsg, , "Error")
            End
        End Try
    End Sub

    ''' <summary>
    ''' Accepts /ini=path and one file to open. Path.Combine with AppPath makes a relative INI path
    ''' relative to the application folder, while a rooted path replaces AppPath; for example,
    ''' /ini="sub\a.ini" gives AppPath\sub\a.ini. A later /ini= replaces an earlier one, and a
    ''' second file argument only produces an error message.
    ''' </summary>
    Private Sub ParseCommandLine(ByRef sDatafileToOpenPath As String, ByRef sINIFilePath As String)
        sDatafileToOpenPath = Nothing
        sINIFilePath = Nothing

        For Each sToken As String In My.Application.CommandLineArgs
            ' Comparing lowercase prefixes accepts /INI=, /Ini= and any other mix of case.
            If LCase(Microsoft.VisualBasic.Left(sToken, Len("/ini="))) = LCase("/ini=") Then
                'Ini file specified on command-line; use that.
                sINIFilePath = Mid(sToken, Len("/ini=") + 1)
                sINIFilePath = Trim(sINIFilePath)
                sINIFilePath = RemoveQuotesFromPath(sINIFilePath)
                sINIFilePath = Path.Combine(Trim(AppPath), sINIFilePath)
            ElseIf sDatafileToOpenPath <> "" Then
                MsgBox("Unexpected command-line. Expected " & Chr(34) & "/ini=inipath file-to-open" & Chr(34), , "Error")
            Else
                ' Quotes are removed so that a quoted path containing spaces is stored without
                ' them.
                sDatafileToOpenPath = RemoveQuotesFromPath(sToken)
            End If
        Next sToken
    End Sub

    ''' <summary>
    ''' On Error with Resume Next means a failing resource lookup is reported and the remaining
    ''' label is still set.
    ''' </summary>
    Private Sub LoadTranslations()
        On Error GoTo ERROR_HANDLER

        With gRM
            ToolStripStatusLabelMinCaption.Text = Trim(.LoadResString(1))
            ToolStripStatusLabelMaxCaption.Text = Trim(.LoadResString(2))
        End With
        Exit Sub

ERROR_HANDLER:
        MsgBox("Error loading translations for " & Me.Name & vbCrLf & Err.Number & ", " & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Message number 1024 is handled here and not passed to the base class. Its LParam goes to
    ''' mReceivedMessage, which assembles the text sent by another instance; all other messages take
    ''' the normal path.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            Case 1024
                mReceivedMessage.BuildString(m.LParam)
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    ''' <summary>
    ''' A minimised window is restored and brought forward before the prompt appears. The path is
    ''' offered only if it is non-empty and differs from the current file, compared
    ''' case-insensitively, and FileOpen_Click then runs the usual save prompt.
    ''' </summary>
    Private Sub ReceivedMessageFromSecondInstance(ByVal Message As String) Handles mReceivedMessage.StringOK
        Trace.WriteLine("Received a message from a second instance of the QUAD: '" & Message & "'")

        Dim sPath As String = Message
        If Me.WindowState = FormWindowState.Minimized Then
            Me.WindowState = FormWindowState.Normal
        End If
        Me.BringToFront()
        WindowActivateAndRestore(Me.Handle)

        If sPath <> "" AndAlso UCase(sPath) <> UCase(gsCurrentFilePath) Then
            If MsgBox(gRM.LoadResString(10008) & vbCrLf & sPath, MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                FileOpen_Click(sPath)
            End If
        End If
    End Sub

    ''' <summary>
    ''' gsCurrentFilePath is set before reading, so when reading fails ResetData clears it again and
    ''' loads the template. Only a successful read updates the caption and the recently-used list,
    ''' and the Using block restores the cursor even when an exception reaches the Catch.
    ''' </summary>
    Private Sub OpenFile(ByVal sPath As String)
        Trace.WriteLine(">>frmMain.OpenFile(" & sPath & ")")

        Try
            Using New MouseCursorHelper(Me, Cursors.WaitCursor)
                gsCurrentFilePath = sPath
                Dim tf As New CTextFile() With {.Path = gsCurrentFilePath}
                Dim InputFile As CAbstractTextFile = tf
                Dim bFailed As Boolean
                mDataFileContents.ReadDataFromFile(InputFile, True, bFailed)
                If bFailed Then
                    ResetData()
                Else
                    SetCaption()
                    RecentlyUsedFilesMenuItem.AddFileToList(sPath)
                End If
            End Using
        Catch ex As Exception
            Trace.WriteLine("frmMain.OpenFile: Exception when opening file." & vbCrLf & sPath & vbCrLf & vbCrLf & ex.ToString)
            MsgBox(gRM.LoadResString(10009) & vbCrLf & sPath & vbCrLf & vbCrLf & ex.Message)
            ResetData()
        End Try

        Trace.WriteLine("<<frmMain.OpenFile(" & sPath & ")")
    End Sub

    ''' <summary>
    ''' The base caption comes from the INI file and defaults to the current form text. A named file
    ''' is shortened with LongDirFix(…, 30), and an unnamed one shows a translated placeholder.
    ''' </summary>
    Private Sub SetCaption()
        Dim caption As String = GetStringFromINI(AppINIFile, "Appearance", "MainCaption", Me.Text)
        If gsCurrentFilePath = "" Then
            Me.Text = caption & " - " & gRM.LoadResString(10000) 'Caption for new (unsaved) file
        Else
            Me.Text = caption & " - " & LongDirFix(gsCurrentFilePath, 30)
        End If
    End Sub

    ''' <summary>
    ''' Each section's Folder is split on backslashes, and one folder node is created per distinct
    ''' prefix, keyed in treenodes. For example, "A\B" and "A\C" give one A node with B and C below
    ''' it. An empty Folder splits into a single empty part, so such sections sit under a folder
    ''' node with an empty caption.
    ''' </summary>
    Private Sub SetupTreeView()
        Dim treenodes As Dictionary(Of String, TreeNode) = New Dictionary(Of String, TreeNode)()
        For Each section As CSection In mDataFileContents.Sections
            Dim nodes As TreeNodeCollection = treeView.Nodes
            Dim folderParts As String() = Split(section.Folder, "\")

            For j As Integer = 0 To UBound(folderParts)

                ' The key is the whole path so far rather than the single part, so same-named
                ' folders under different parents stay separate.
                Dim folderPath As String = Join(folderParts.Take(j + 1).ToArray, "\")

                Dim folderNode As TreeNode = Nothing
                If Not treenodes.TryGetValue(folderPath, folderNode) Then
                    folderNode = New TreeNode(folderParts(j))
                    folderNode.SelectedImageIndex = CInt(ImageListIndexes.FolderIcon)
                    folderNode.ImageIndex = CInt(ImageListIndexes.FolderIcon) 'Synchronise with SelectedImageIndex
                    nodes.Add(folderNode)
                    treenodes.Add(folderPath, folderNode)
                End If
                ' Descends one level, so the next part, or finally the section node itself, is
                ' added inside this folder.
                nodes = folderNode.Nodes
            Next

            Dim newNode = New SectionTreeNode(section)
            newNode.SelectedImageIndex = CInt(ImageListIndexes.SelectedSectionIcon)
            newNode.ImageIndex = CInt(ImageListIndexes.UnselectedSectionIcon)
            nodes.Add(newNode)
            mSectionTreeNodes.Add(newNode)
        Next

        ' Sorting by caption is on by default and orders folder and section nodes together at
        ' every level, after all nodes exist.
        If GetBooleanFromINI(AppINIFile, "Appearance", "SortTreeViewAlphabetically", True) Then
            treeView.Sort()
        End If
        treeView.ExpandAll()
    End Sub

    ''' <summary>
    ''' Searches linearly by reference, not by caption, and returns Nothing when the section has no
    ''' node.
    ''' </summary>
    Private Function GetTreeNodeForSection(section As CSection) As SectionTreeNode
        For Each node As SectionTreeNode In mSectionTreeNodes
            If node.Section Is section Then
                Return node
            End If
        Next
        'Shouldn't happen.
        Return Nothing

    End Function

    ''' <summary>
    ''' A single click shows the section; folder nodes fail the TryCast and are ignored.
    ''' </summary>
    Private Sub treeView_NodeMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles treeView.NodeMouseClick
        Dim nodeDoubleClicked As SectionTreeNode = TryCast(e.Node, SectionTreeNode)
        If nodeDoubleClicked IsNot Nothing Then
            mDataFileContents.ViewSection(nodeDoubleClicked.Section)
        End If

    End Sub

    ''' <summary>
    ''' A double click toggles SwitchedOn for a section node, except for AlwaysOn sections, which
    ''' stay as they are.
    ''' </summary>
    Private Sub treeView_NodeMouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles treeView.NodeMouseDoubleClick
        Dim nodeDoubleClicked As SectionTreeNode = TryCast(e.Node, SectionTreeNode)
        If nodeDoubleClicked IsNot Nothing Then
            If Not nodeDoubleClicked.Section.AlwaysOn Then
                Trace.WriteLine("Section double clicked '" & nodeDoubleClicked.Section.TreeCaption & "'")
                nodeDoubleClicked.Section.SwitchedOn = Not nodeDoubleClicked.Section.SwitchedOn
            End If
        End If
    End Sub

    ''' <summary>
    ''' Passing Nothing makes the other overload show the open dialog.
    ''' </summary>
    Friend Sub FileOpen_Click()
        FileOpen_Click(Nothing)
    End Sub

    ''' <summary>
    ''' Unsaved data is handled first: Yes saves and stops if the data is still dirty, No discards,
    ''' and Cancel stops. A Nothing path shows a dialog filtered by the INI FileFilter and starting
    ''' at the current file, and cancelling it changes nothing. After opening, an existing mapper is
    ''' told the data changed.
    ''' </summary>
    Friend Sub FileOpen_Click(ByVal sPath As String)
        If mDataFileContents.IsDirty Then
            Select Case MsgBox(gRM.ExpandTranslation(10002, Generic.LongDirFix(gsCurrentFilePath, 50)), MsgBoxStyle.YesNoCancel)
                Case MsgBoxResult.Yes
                    FileSave_Click()
                    If mDataFileContents.IsDirty Then Exit Sub 'Error while trying to save file.
                Case MsgBoxResult.No
                    'Do nothing
                Case MsgBoxResult.Cancel
                    Exit Sub
            End Select
        End If

        Dim bOK As Boolean
        If sPath Is Nothing Then
            Dim sFileFilter As String = GetStringFromINI(AppINIFile, "Appearance", "FileFilter", "")
            OpenDialog(sPath, bOK, sFileFilter, gsCurrentFilePath)
            If Not bOK Then Exit Sub
        End If

        OpenFile(sPath)
        If mMapper IsNot Nothing Then mMapper.OnDataChanged()
    End Sub

    ''' <summary>
    ''' Returns the current path, or "" when the caller should not go on. With bSaveIfNecessary and
    ''' dirty data, OK saves and still yields "" if the data stays dirty. Clean data without a name
    ''' yields "", with a warning only when bSaveIfNecessary is set. A named file otherwise yields
    ''' its path, even if it is dirty and bSaveIfNecessary is False.
    ''' </summary>
    Public Function GetCurrentFilenamePromptForSaveIfNecessary(ByVal bSaveIfNecessary As Boolean) As String
        Dim msgRsp As MsgBoxResult

        If (bSaveIfNecessary And mDataFileContents.IsDirty) Then
            Dim messageText As String
            If gsCurrentFilePath = "" Then
                messageText = gRM.LoadResString(10010)
            Else
                messageText = gRM.ExpandTranslation(10003, Trim(gsCurrentFilePath))
            End If
            msgRsp = MsgBox(messageText, MsgBoxStyle.OkCancel Or MsgBoxStyle.Question)

            If msgRsp = MsgBoxResult.Ok Then
                FileSave_Click()
                If mDataFileContents.IsDirty Then
                    msgRsp = MsgBoxResult.Cancel
                End If
            End If
        ElseIf gsCurrentFilePath = "" Then
            If bSaveIfNecessary Then MsgBox(gRM.LoadResString(10011), MsgBoxStyle.Exclamation)
            msgRsp = MsgBoxResult.Cancel
        Else
            msgRsp = MsgBoxResult.Ok
        End If
        If msgRsp = MsgBoxResult.Ok Then
            GetCurrentFilenamePromptForSaveIfNecessary = gsCurrentFilePath
        Else
            GetCurrentFilenamePromptForSaveIfNecessary = ""
        End If
    End Function

    ''' <summary>
    ''' Uses the same save prompt as opening, then ResetData loads the template or empty data, and
    ''' an existing mapper is told the data changed.
    ''' </summary>
    Friend Sub FileNew_Click()
        If mDataFileContents.IsDirty Then
            Select Case MsgBox(gRM.ExpandTranslation(10004, Trim(Generic.LongDirFix(gsCurrentFilePath, 50))), MsgBoxStyle.YesNoCancel)
                Case MsgBoxResult.Yes
                    FileSave_Click()
                    If mDataFileContents.IsDirty Then Exit Sub
                Case MsgBoxResult.No
                    'Do nothing
                Case MsgBoxResult.Cancel
                    Exit Sub
            End Select
        End If

        ResetData()
        If mMapper IsNot Nothing Then mMapper.OnDataChanged()
    End Sub

    ''' <summary>
    ''' Clears the path first, so the caption and later saves treat the data as unnamed.
    ''' "%NO_TEMPLATE%" means empty data. A template that fails to load is reported, and the setting
    ''' is switched to that value so it is not tried again.
    ''' </summary>
    Private Sub ResetData()
        Using New MouseCursorHelper(Me, Cursors.WaitCursor)
            gsCurrentFilePath = ""
            Dim sTemplateFile As String = GetTemplateFile()
            If sTemplateFile = "%NO_TEMPLATE%" Then
                Trace.WriteLine("frmMain.ResetData: No template file has been specified")
                mDataFileContents.ResetData()
            Else
                Trace.WriteLine("frmMain.ResetData: Reading template file '" & sTemplateFile & "'")
                Try
                    mDataFileContents.ReadDataFromFile(sTemplateFile)
                Catch ex As Exception
                    Trace.WriteLine("Unable to open template file." & vbCrLf & ex.ToString)
                    MsgBox(gRM.ExpandTranslation(10012, sTemplateFile) & vbCrLf & vbCrLf & ex.Message)
                    SetTemplateFile("%NO_TEMPLATE%")
                    mDataFileContents.ResetData()
                End Try
            End If
            SetCaption()
        End Using
    End Sub

    ''' <summary>
    ''' A minimised window is restored so the offending control can be shown. IsValid returns the
    ''' message, section and control of the failure; the section is shown, scrolled to the control,
    ''' the message displayed and focus moved there.
    ''' </summary>
    Private Function bReadyToSave() As Boolean
        If Me.WindowState = FormWindowState.Minimized Then Me.WindowState = FormWindowState.Normal
        Dim bControlIsInvalid As Boolean = IsCurrentControlInvalid()

        Dim bOK As Boolean
        Dim sMsg As String = ""
        Dim invalidSection As CSection = Nothing
        Dim invalidControl As Control = Nothing
        Using New MouseCursorHelper(Me, Cursors.WaitCursor)
            bOK = mDataFileContents.IsValid(sMsg, invalidSection, invalidControl)
        End Using
        If bOK Then
            Return True
        Else
            mDataFileContents.ViewSection(invalidSection)
            invalidSection.EnsureControlOnScreen(invalidControl)
            MsgBox(sMsg)
            SafeSetFocus(invalidControl, False)
            Return False
        End If
    End Function

    ''' <summary>
    ''' When the section's node is already selected, nothing changes, including treeView.Tag.
    ''' </summary>
    Public Sub SelectSectionInTreeView(ByVal objSection As CSection)
        Dim existingSelectedNode As TreeNode = treeView.SelectedNode
        Dim thisNode As SectionTreeNode = Me.GetTreeNodeForSection(objSection)
        If thisNode Is existingSelectedNode Then
            Return
        End If

        treeView.SelectedNode = GetTreeNodeForSection(objSection)
        treeView.Tag = objSection.TreeTag
    End Sub

    Public Sub ViewSection(ByRef objSection As CSection)
        mDataFileContents.ViewSection(objSection)
    End Sub

    ''' <summary>
    ''' ShowMapper must have run first, because mMapper is created only there.
    ''' </summary>
    Public Function MapperGetFileLayer() As SELTERAMapper.FileLayer
        Return mMapper.GetFileLayer()
    End Function

    ''' <summary>
    ''' Creates the application object and the mapper on first use and reuses them afterwards. Each
    ''' call then shows the mapper, optionally brought to the front, with a layer to select (-1 for
    ''' none) and an item to show information for.
    ''' </summary>
    Public Sub ShowMapper(Optional ByVal BringMapperToFront As Boolean = True, Optional ByVal layerTypeToSelect As Short = -1, Optional ByVal mapperItemIDToGetInfo As String = "")
        If mobjApplication Is Nothing Then
            Trace.WriteLine("Creating mobjApplication object")
            mobjApplication = New CApplication(mDataFileContents)
        End If

        If mMapper Is Nothing Then
            Trace.WriteLine("Creating CMapper object")
            mMapper = New CMapper(mobjApplication)
        End If
        mMapper.Show(BringMapperToFront, layerTypeToSelect, mapperItemIDToGetInfo)
    End Sub

    ''' <summary>
    ''' SelectLayerOnMapperButtonClick, default True, decides whether a click selects its layer. For
    ''' example, False, layer 3 and no item give ShowMapper(True, -1, ""), while a non-empty item ID
    ''' keeps layer 3.
    ''' </summary>
    Public Sub ShowMapperLayer(ByVal layerTypeToSelect As Short, Optional ByVal sMapperItemIDToGetInfo As String = "")
        Dim bSelectLayerOnButtonClick As Boolean = True
        bSelectLayerOnButtonClick = ReadWriteINIBoolean("MapperQUAD", "SelectLayerOnMapperButtonClick", bSelectLayerOnButtonClick, "")
        If (Not bSelectLayerOnButtonClick) And (sMapperItemIDToGetInfo = "") Then
            layerTypeToSelect = -1
        End If
        ShowMapper(True, layerTypeToSelect, sMapperItemIDToGetInfo)
    End Sub

    ''' <summary>
    ''' An unnamed file goes through Save As, which validates the data and asks for a name; a named
    ''' one is validated and written in place. Callers check IsDirty afterwards to see whether
    ''' saving succeeded.
    ''' </summary>
    Friend Sub FileSave_Click()
        Trace.WriteLine("Saving")
        If gsCurrentFilePath = "" Then
            FileSaveAs_Click()
        Else
            If Not bReadyToSave() Then Exit Sub
            SaveFile_Worker()
        End If
    End Sub

    ''' <summary>
    ''' Validation comes before the dialog, so invalid data is never written. Cancelling the dialog
    ''' leaves gsCurrentFilePath unchanged.
    ''' </summary>
    Friend Sub FileSaveAs_Click()
        If Not bReadyToSave() Then Exit Sub

        Dim sSavePath As String

        Dim bOK As Boolean
        Dim sFileFilter As String = GetStringFromINI(AppINIFile, "Appearance", "FileFilter", "")
        Dim sDefaultExt As String = GetStringFromINI(AppINIFile, "Appearance", "DefaultExt", "AAI")
        sSavePath = gsCurrentFilePath
        SaveAsDialog(sSavePath, bOK, gsCurrentFilePath, sFileFilter, gRM.LoadResString(10006), gsCurrentFilePath, "", 256)
        If Not bOK Then Exit Sub

        ' The chosen path becomes current before writing, so it stays current even if the write
        ' fails.
        gsCurrentFilePath = sSavePath
        SaveFile_Worker()
    End Sub

    ''' <summary>
    ''' Kill removes any existing file first, so the output holds only what WriteDataToFile writes.
    ''' On an exception the error is reported and SetDirty marks the data unsaved, which is what
    ''' callers' IsDirty checks detect; the recently-used list is updated only on success.
    ''' </summary>
    Private Sub SaveFile_Worker()
        ' Make sure the file is empty.
        Try
            Using New MouseCursorHelper(Me, Cursors.WaitCursor)
                Dim ft As New CTextFile() With {.Path = gsCurrentFilePath}
                ft.Kill()
                Dim OutputFile As CAbstractTextFile = ft
                mDataFileContents.WriteDataToFile(OutputFile)
                SetCaption()
            End Using
            RecentlyUsedFilesMenuItem.AddFileToList(gsCurrentFilePath)
        Catch ex As Exception
            Trace.WriteLine("SaveFile_Worker: Exception when saving file." & vbCrLf & gsCurrentFilePath & vbCrLf & vbCrLf & ex.ToString)
            MsgBox(gRM.LoadResString(10013) & vbCrLf & gsCurrentFilePath & vbCrLf & vbCrLf & ex.Message)
            mDataFileContents.SetDirty()
        End Try

    End Sub

    ''' <summary>
    ''' Bolds the node of a switched-on section and unbolds a switched-off one, changing the node
    ''' only when its font differs. The bold font is built once from the tree font and kept in a
    ''' Static variable for all calls. Calls made before the tree has nodes, or for a section
    ''' without a node, do nothing.
    ''' </summary>
    Private Sub mDataFileContents_SectionStatusChanged(section As CSection) Handles mDataFileContents.SectionStatusChanged
        Static mSectionFont As Font

        If treeView.Nodes.Count = 0 Then
            Exit Sub
        End If

        Dim sectionNode As SectionTreeNode = GetTreeNodeForSection(section)
        If sectionNode Is Nothing Then Exit Sub

        If section.SwitchedOn Then
            If mSectionFont Is Nothing Then
                mSectionFont = New Font(treeView.Font, FontStyle.Bold)
            End If
            If sectionNode.NodeFont Is Nothing OrElse Not sectionNode.NodeFont.Bold Then
                sectionNode.NodeFont = mSectionFont
                ' Reassigning the same caption after changing NodeFont makes the tree refresh the
                ' node with the new font.
                sectionNode.Text = sectionNode.Text
            End If
        Else
            If (sectionNode.NodeFont IsNot Nothing) AndAlso (sectionNode.NodeFont.Bold) Then
                sectionNode.NodeFont = Nothing
                sectionNode.Text = sectionNode.Text
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each tick shows the help for whichever control has focus. Exceptions are swallowed so one
    ''' bad tag does not break later ticks.
    ''' </summary>
    Private Sub timerHelpline_Tick(sender As Object, e As EventArgs) Handles timerHelpline.Tick
        Try
            Dim ctr As Control = FindFocussedControl(Me)
            If ctr Is Nothing Then
                'No control has the focus
                Exit Sub
            End If
            SetHelpline(ctr)
        Catch ex As Exception
            'ignore
        End Try
    End Sub

    ''' <summary>
    ''' The control's Tag carries the minimum, maximum and help texts, which ParseTag splits into
    ''' the three status labels.
    ''' </summary>
    Private Sub SetHelpline(ByVal ctr As Control)
        Dim sMinText As String = ""
        Dim sMaxText As String = ""
        Dim sHelpText As String = ""

        ParseTag(ctr.Tag, sMinText, sMaxText, sHelpText)

        ToolStripStatusLabelHelpline.Text = sHelpText
        ToolStripStatusLabelMin.Text = sMinText
        ToolStripStatusLabelMax.Text = sMaxText
    End Sub

    ''' <summary>
    ''' The menu file name comes from the INI file, defaulting to Menus.xml, and is resolved by
    ''' FixPathFromAppINI. Each deserialised menu becomes a top-level item. A failure here
    ''' propagates to frmMain_Load, which ends the program.
    ''' </summary>
    Private Sub SetupMenus(ByVal strip As MenuStrip)
        Dim sMenuXMLFile As String = GetStringFromINI(AppINIFile, "Menus", "MenuXMLFileName", "Menus.xml")
        sMenuXMLFile = FixPathFromAppINI(sMenuXMLFile)
        Dim menuStructure As SELTERA.QUAD.Menus = DeserializeFromXMLFile(Of SELTERA.QUAD.Menus)(sMenuXMLFile)

        For Each mnu As Menu In menuStructure
            MenuStrip1.Items.Add(mnu.ToolStripMenuItem())
        Next
    End Sub

    ''' <summary>
    ''' An empty IconPath keeps the existing icon. Otherwise the path goes through ReplaceInstallDir
    ''' and FixPathFromAppINI, and an icon that cannot be loaded is reported but not fatal.
    ''' </summary>
    Private Sub SetIconFromINI()
        Dim sIconPath As String = GetStringFromINI(AppINIFile, "Appearance", "IconPath", "")
        If sIconPath = "" Then Exit Sub 'Default icon is okay.
        sIconPath = ReplaceInstallDir(sIconPath)
        sIconPath = FixPathFromAppINI(sIconPath)
        Try
            Me.Icon = New Drawing.Icon(sIconPath)
        Catch ex As Exception
            MsgBox("Unable to set form icon." & vbCrLf & vbCrLf & sIconPath & vbCrLf & vbCrLf & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Name and size default to the form's current font. An invalid font is only traced, and the
    ''' existing font stays. One font object is shared by the form, the status strip and the menu
    ''' strip.
    ''' </summary>
    Private Sub SetFontFromINI()
        Dim sFontName As String = GetStringFromINI(AppINIFile, "Appearance", "FontName", Me.Font.Name)
        Dim fFontSize As Single = CSng(GetDoubleFromINI(AppINIFile, "Appearance", "FontSize", Me.Font.Size))
        Try
            Dim newFont As New Font(sFontName, fFontSize)
            Me.Font = newFont
            statusStripHelpline.Font = newFont
            MenuStrip1.Font = newFont
        Catch ex As Exception
            Trace.WriteLine("frmMain.SetFontFromINI. Unable to set font to " & sFontName & ", " & Str(fFontSize))
            Trace.WriteLine("  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Closing runs frmMain_FormClosing, so the usual save prompt applies.
    ''' </summary>
    Friend Sub FileExit_Click()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Unless the INI setting RegisterInGISini (default True) is False, writes this executable's
    ''' name under DDE and the display caption under Display into GIS.INI in the application folder.
    ''' </summary>
    Private Sub RegisterInGISini_IfNecessary()
        Dim bRegisterInGISini As Boolean
        bRegisterInGISini = ReadWriteINIBoolean("Behaviour", "RegisterInGISini", True, "")
        If Not bRegisterInGISini Then
            Trace.WriteLine("Not registering in GIS.INI since Quad INI setting RegisterInGISini is False")
            Exit Sub
        End If

        Dim sGISini As String
        Dim sAppDisplayName As String
        Dim sAppExeName As String
        sGISini = PathWithBackslash(My.Application.Info.DirectoryPath) & "GIS.INI"
        sAppExeName = Generic.sAppExeName(False) 'SELTERA.QUAD.exe (Not .ini)
        Generic.PutStringToINI(sGISini, "DDE", "ApplicationExeName", sAppExeName)
        sAppDisplayName = GetStringFromINI(AppINIFile, "Appearance", "MainCaption", Me.Text)
        Generic.PutStringToINI(sGISini, "Display", "ModelDisplayName", sAppDisplayName)
    End Sub
End Class
