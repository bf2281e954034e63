Imports System.IO

''' <summary>
''' Main window of the application: it loads the syntax file into mDataFileContents, builds the
''' section tree from it, and opens, validates and saves data files through it. It also starts the
''' shared mapper on demand and reacts to paths sent by another running instance. Most members
''' assume frmMain_Load has already set mDataFileContents and gMainForm.
''' </summary>
Public Class frmMain
    Inherits Form

#Region "MEMBER VARIABLES"
    ''' <summary>
    ''' Shared by the whole process. ShowMapper creates it on first use. FileOpen_Click and
    ''' FileNew_Click notify it of new data, and FormClosing disposes it and sets it back to Nothing
    ''' once the close goes ahead.
    ''' </summary>
    Private Shared mMapper As CMapper
    ''' <summary>
    ''' Created by ShowMapper just before the first CMapper, because the CMapper constructor takes
    ''' it; it wraps the mDataFileContents of the form that was showing at that time.
    ''' </summary>
    Private Shared mobjApplication As CApplication

#End Region 'MEMBER VARIABLES

#Region "PROPERTIES"
    ''' <summary>
    ''' WndProc passes every 1024 message's LParam to BuildString; the StringOK event it raises is
    ''' handled by ReceivedMessageFromSecondInstance.
    ''' </summary>
    Private WithEvents mReceivedMessage As New clsMessaging

#Region "Private Properties"
    ''' <summary>
    ''' Built in frmMain_Load from the syntax file named by AppINIFile(). It is declared WithEvents
    ''' so that SectionStatusChanged can restyle tree nodes, and nearly every method here reads or
    ''' writes data through it.
    ''' </summary>
    Private WithEvents mDataFileContents As CDataFileContents
    ''' <summary>
    ''' A list of SectionTreeNodes corresponding to each Section returned by mDataFileContents.Sections
    ''' </summary>
    Private mSectionTreeNodes As New List(Of SectionTreeNode)
    ''' <summary>
    ''' A list of RepeatingSectionManagerTreeNodes corresponding to each RepeatingSectionManager returned by mDataFileContents.RepeatingSectionManagers
    ''' </summary>
    Private mRepeatingSectionManagerTreeNodes As New List(Of RepeatingSectionManagerTreeNode)
    ''' <summary>
    ''' Created in frmMain_Load and handed to CreateControls, so the data controls share this one
    ''' ToolTip.
    ''' </summary>
    Private mTooltipControl As ToolTip
    Private msDefaultCaption As String 'The form's own caption, before SetCaption first adds the file to it
#End Region 'Private properties
#Region "Public properties"

    ''' <summary>
    ''' Read only once, at the end of frmMain_Load, and only outside DLL-subscreen mode; an empty
    ''' value opens nothing, and a path to a missing file shows a message instead.
    ''' </summary>
    Public Property DatafileToOpenPath As String = Nothing

    ''' <summary>
    ''' Becomes True only when frmMain_Load reaches its last step without an exception, and False
    ''' again when a close is not cancelled.
    ''' </summary>
    Public Property IsShowing As Boolean = False
#End Region 'Public properties
#End Region 'PROPERTIES

#Region "PRIVATE METHODS"
    ''' <summary>
    ''' If the data is dirty, the user is asked Yes/No/Cancel. Yes saves and keeps the form open if
    ''' the data is still dirty afterwards; Cancel keeps it open; No closes without saving. Clean
    ''' data closes with no prompt.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            If mDataFileContents.IsDirty() Then
                Dim msg As String
                ' In DLL-subscreen mode the data has no file path, so the prompt text has no path
                ' in it.
                If gnQuadMode = QuadModeEnum.gnDLLSUBSCREEN_MODE Then
                    msg = gRM().LoadResString(10010)
                Else
                    msg = gRM().ExpandTranslation(10001, Generic.LongDirFix(gsCurrentFilePath, 50))
                End If
                Select Case MsgBox(msg, MsgBoxStyle.YesNoCancel, Nothing)
                    Case MsgBoxResult.Yes
                        'save
                        FileSave_Click()
                        ' FileSave_Click can stop at failed validation or at a cancelled Save As
                        ' dialog; the data then stays dirty, so the close is refused and the edits
                        ' are kept.
                        e.Cancel = mDataFileContents.IsDirty()
                    Case MsgBoxResult.Cancel : e.Cancel = True
                    Case MsgBoxResult.No : e.Cancel = False
                End Select
            End If
        Catch ex As Exception
            ' An exception in the prompt is logged and, unless suppressed, shown. e.Cancel keeps
            ' whatever value it had, so the form can still close.
            Trace.TraceError("MyApplication_UnhandledException: " & ex.ToString)
            If Not gbSuppressExceptionMessages Then
                MsgBox("Unexpected error." & vbNewLine & vbNewLine &
                "Please report the following message to your technical support." & vbNewLine &
                If(gbShowExceptionStackTrace, ex.ToString, ex.Message), MsgBoxStyle.OkOnly, Nothing)
            End If
        End Try
        ' The shared mapper state is released only when the form really closes, so a cancelled
        ' close leaves the open mapper working.
        If e.Cancel = False Then  'Closing not cancelled by the user
            If mMapper IsNot Nothing Then
                mMapper.Dispose()
                mMapper = Nothing
            End If
            mobjApplication = Nothing  'The next main form of this process maps its own data
            PurgeRM()  'Reset global translation object so we free up resources
            IsShowing = False
        End If
    End Sub
    ''' <summary>
    ''' The order of steps matters. Window size, fonts, menus and buttons come from the INI first.
    ''' The syntax file must be read before SetupTreeView and CreateControls, and a first section is
    ''' viewed only after its controls exist. ResetData sets up blank or template data before any
    ''' file or subscreen data is loaded over it.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Try
            ' Exceptions on the UI thread that no handler catches are reported by
            ' frmMain_UIThreadException and do not end the process.
            AddHandler Application.ThreadException, AddressOf frmMain_UIThreadException
            gbShowExceptionStackTrace = ReadWriteINIBoolean("Behaviour", "ShowExceptionStackTrace", False, "")
            ' Set early because the nested tree node classes and RefreshAllRepeatingSectionNodes
            ' reach this form through Globals.gMainForm.
            gMainForm = Me
            Dim fWidthFactor As Double = ReadWriteINIDouble("Appearance", "WindowWidthFactor", 1, "")
            Dim fHeightFactor As Double = ReadWriteINIDouble("Appearance", "WindowHeightFactor", 1, "")
            ' The factors scale the designer client size. For example, a WindowWidthFactor of 1.5
            ' with a client width of 800 gives 1200. VB's implicit Double-to-Integer conversion
            ' rounds to the nearest whole number, with ties going to the even one.
            Dim w As Integer = fWidthFactor * Me.ClientSize.Width
            Dim h As Integer = fHeightFactor * Me.ClientSize.Height
            Me.ClientSize = New Size(w, h)

            ToolStripStatusLabelHelpline.Width = 1  'This is necessary because docking land can't get 'fill' right - it inserts a long blank label on the end

            mTooltipControl = New ToolTip
            ' The font is applied before SetupMenus adds items to MenuStrip1, so the new items
            ' pick up the INI font.
            SetFontFromINI()
            SetIconFromINI()
            If ReadWriteINIBoolean("Menus", "HideMenus", False, "") Then
                MenuStrip1.Hide()
            Else
                SetupMenus(MenuStrip1)
            End If
            If ReadWriteINIBoolean("Appearance", "HideMaximise", False, "") Then MaximizeBox = False
            If ReadWriteINIBoolean("Appearance", "HideMinimise", False, "") Then MinimizeBox = False
            ShowOKCancelIfRequired()

            ' Fills the two status-bar captions from the translation resources.
            LoadTranslations()

            Try
                ' The program cannot work without a syntax file, so a read failure is shown to the
                ' user and then handed to HandleFatalError.
                mDataFileContents = CDataFileContents.GetDataFile(AppINIFile())
            Catch ex As Exception
                Dim msg = "An unexpected error has occurred when reading the syntax file. The program will close." & vbNewLine & vbNewLine &
                    ex.Message
                MsgBox(msg, MsgBoxStyle.OkOnly, Nothing)
                Trace.WriteLine(msg & vbNewLine & vbNewLine & ex.ToString)
                HandleFatalError()
            End Try
            ' The tree shows exactly the sections and repeating section managers that were just
            ' read from the syntax file.
            SetupTreeView()

            'Add the controls
            SplitRHS.Panel1.SuspendLayout()
            ' Layout is suspended so that the many controls added by CreateControls do not trigger
            ' a layout pass each.
            SplitRHS.Panel2.SuspendLayout()
            SplitRHS.SuspendLayout()
            Me.SuspendLayout()

            'Changed following 20/4/2016, following suggestion from our vendors. They're calculating the desired size then oversetting the windows placement before we bother to Show the form.
            'Here's the suggestion:
            'When you need to make this change (split to 1px width) I recommend doing this in WM_SHOWWINDOWS.  This allows you to size things before they are loaded into screen rather than having
            'to see it re-paint in the UI, especially useful if you want a resize to a small size.
            SplitRHS.SplitterWidth = 1

            'Add the DataFileContents control to the right-hand side panel, and set the SplitRHS top panel to be the height it wants
            mDataFileContents.CreateControls(SplitRHS.Panel2, mTooltipControl, SplitRHS.Panel1)

            ' Layout resumes from the inner panels outwards, each with an explicit PerformLayout,
            ' so the split container and then the form lay out children that already have their
            ' final sizes.
            SplitRHS.Panel2.ResumeLayout(performLayout:=False)
            SplitRHS.Panel2.PerformLayout()
            SplitRHS.Panel1.ResumeLayout(performLayout:=False)
            SplitRHS.Panel1.PerformLayout()
            SplitRHS.ResumeLayout(performLayout:=False)
            Me.ResumeLayout(performLayout:=False)
            Me.PerformLayout()
            'Show first available section
            Try
                ' The first node in visible tree order is chosen. If there is no ordinary section,
                ' the first repeating-section overview is shown instead. Any exception is
                ' swallowed, so the form still opens with nothing in view.
                Dim firstSectionNode As SectionTreeNode = GetFirstTreeNodeOfType(Of SectionTreeNode)()
                If firstSectionNode IsNot Nothing Then
                    mDataFileContents.ViewSection(firstSectionNode.Section)
                Else    'There isn't a section
                    'Look for a RepeatingSectionManager
                    Dim firstRepeatingSectionManagerNode As RepeatingSectionManagerTreeNode = GetFirstTreeNodeOfType(Of RepeatingSectionManagerTreeNode)()
                    If firstRepeatingSectionManagerNode IsNot Nothing Then
                        mDataFileContents.ViewRepeatingSectionOverview(firstRepeatingSectionManagerNode.RepeatingSectionManager)
                    End If
                End If
            Catch ex As Exception
            End Try
            ' The tree is collapsed only when there is exactly one Sections entry. Repeating
            ' section managers are not counted in this check.
            If ReadWriteINIBoolean("Appearance", "HideTreeView", False, "") Then
                If mDataFileContents.Sections.Count = 1 Then
                    SplitMain.Panel1Collapsed = True
                Else
                    Trace.WriteLine("Ignoring hide tree view due to multiple sections in syntax file")
                End If
            End If
            ' Besides loading blank or template data, this clears gsCurrentFilePath, so an open
            ' that fails or is cancelled afterwards leaves a consistent untitled state.
            ResetData()
            ' In DLL-subscreen mode the data comes from PseudoTextFile_DLLSubscreenMode, and only
            ' when the host has set HasInitialData; otherwise the data comes from the path given
            ' in DatafileToOpenPath.
            If gnQuadMode = QuadModeEnum.gnDLLSUBSCREEN_MODE Then
                If Me.HasInitialData Then
                    OpenFileUsingObject(Me.PseudoTextFile_DLLSubscreenMode)
                End If
            Else
                If DatafileToOpenPath <> "" Then
                    If File.Exists(DatafileToOpenPath) Then
                        OpenFile(DatafileToOpenPath)
                    Else
                        MsgBox(gRM().ExpandTranslation(10007, DatafileToOpenPath), MsgBoxStyle.OkOnly, Nothing)
                    End If
                End If
            End If
            SetCaption()
            RegisterInGISini_IfNecessary()
            PutIntegerToINI(AppINIFile, "MapperInterface", "GeometryLowerBound", 0)  'Ensure this is cleared since we don't support appending multiple data files into the mapper

            ' False keeps the mapper's z-order as it is at startup.
            If GetBooleanFromINI(AppINIFile(), "MapperQUAD", "ShowMapperAtStartup", False) Then
                ShowMapper(False)
            End If

            IsShowing = True
        Catch ex As Exception
            ' Any other failure during loading is fatal: it is logged and shown, with the stack
            ' trace if the INI asks for it, and then HandleFatalError is called.
            Dim msg = "An unexpected error has occurred. The program will close." & If(gbShowExceptionStackTrace, vbNewLine & vbNewLine & ex.ToString, vbNewLine & vbNewLine & ex.Message)
            Trace.WriteLine(msg)
            MsgBox(msg, MsgBoxStyle.OkOnly, "Error")
            HandleFatalError()
        End Try
    End Sub
    ''' <summary>
    ''' Shared so that the handler registered in frmMain_Load has no instance to hold. It does not
    ''' rethrow, so the message loop keeps running after the report.
    ''' </summary>
    Private Shared Sub frmMain_UIThreadException(ByVal sender As Object, ByVal t As System.Threading.ThreadExceptionEventArgs)
        Trace.TraceError("MyApplication_UnhandledException: " & t.Exception.ToString)
        If Not gbSuppressExceptionMessages Then
            MsgBox("Unexpected error." & vbNewLine & vbNewLine &
            "Please report the following message to your technical support." & vbNewLine &
            If(gbShowExceptionStackTrace, t.Exception.ToString, t.Exception.Message), MsgBoxStyle.OkOnly, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' With On Error, a failure shows one message and Resume Next continues at the statement after
    ''' the one that failed, so one missing resource does not leave the other label unset.
    ''' </summary>
    Private Sub LoadTranslations()
        On Error GoTo L0
        With gRM()
            Me.ToolStripStatusLabelMinCaption.Text = Trim(.LoadResString(1))
            Me.ToolStripStatusLabelMaxCaption.Text = Trim(.LoadResString(2))
        End With
        Exit Sub
L0:
        MsgBox("Error loading translations for " & Me.Name & vbNewLine & Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, Nothing)
        Resume Next
    End Sub
    ''' <summary>
    ''' Message 1024 is handled here and never passed to the base class; every other message goes to
    ''' MyBase.WndProc as normal.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            Case 1024 'Message received from another instance
                mReceivedMessage.BuildString(m.LParam)
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub
    ''' <summary>
    ''' The window is restored from minimised and activated whether or not a path came with the
    ''' message. An empty message therefore just brings the existing instance forward.
    ''' </summary>
    Private Sub ReceivedMessageFromSecondInstance(ByVal Message As String) Handles mReceivedMessage.StringOK
        Trace.WriteLine("Received a message from a second instance of the QUAD: '" & Message & "'")
        Dim sFilePath As String = Message

        If Me.WindowState = FormWindowState.Minimized Then
            Me.WindowState = FormWindowState.Normal
        End If
        Me.BringToFront()
        WindowActivateAndRestore(Me.Handle)
        If sFilePath <> "" Then
            ' The comparison ignores case, so "C:\Data\A.AAI" and "c:\data\a.aai" count as the
            ' file already open and nothing more happens.
            If UCase(sFilePath) = UCase(gsCurrentFilePath) Then Exit Sub
            Dim sMsg As String = gRM().LoadResString(10008)
            If MsgBox(sMsg & vbCrLf & sFilePath, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Nothing) = MsgBoxResult.Yes Then
                ' FileOpen_Click is used so that unsaved changes get their save prompt before the
                ' new file replaces them.
                FileOpen_Click(sFilePath)
            End If
        End If
    End Sub


    ''' <summary>
    ''' gsCurrentFilePath is set before the read; if the read fails or is cancelled,
    ''' OpenFileUsingObject calls ResetData, which clears it again.
    ''' </summary>
    Private Sub OpenFile(ByVal sPath As String)
        gsCurrentFilePath = sPath
        Dim objFile As New CTextFile
        objFile.Path = gsCurrentFilePath
        OpenFileUsingObject(objFile)
    End Sub
    ''' <summary>
    ''' Used both for real files and for the DLL-subscreen text object. The repeating-section tree
    ''' nodes are rebuilt whether or not the read was cancelled, because the read may have changed
    ''' how many repeating sections exist.
    ''' </summary>
    Private Sub OpenFileUsingObject(ByVal objFile As CAbstractTextFile)
        Trace.WriteLine(">>frmMain.OpenFileUsingObject(" & objFile.Path & ")")
        Dim bCancelled As Boolean
        Try
            Using New MouseCursorHelper(Me, Cursors.WaitCursor)
                mDataFileContents.ReadDataFromFile(objFile, True, bCancelled)
                RefreshAllRepeatingSectionNodes() 'Refresh the contents of the repeating sections in the tree
                If Not bCancelled Then
                    SetCaption()
                    ' The recently-used list only gains files that were read all the way through.
                    RecentlyUsedFilesMenuItem.AddFileToList(objFile.Path)
                Else
                    ResetData()
                End If
            End Using
        Catch ex As Exception
            Trace.WriteLine("frmMain.OpenFile: Exception when 'opening file'." & vbNewLine & objFile.Path & vbNewLine & vbNewLine & ex.ToString)
            MsgBox(gRM().LoadResString(10009) & vbNewLine & objFile.Path & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.OkOnly, Nothing)
            ' After a failed read, data from the failed file and from the one before may be mixed,
            ' so everything is reset to blank or template data.
            ResetData() 'So that a partially-opened file isn't left un-resetted
        End Try
        Trace.WriteLine("<<frmMain.OpenFileUsingObject(" & objFile.Path & ")")
    End Sub
    ''' <summary>
    ''' The first call stores the form's design-time text. The INI MainCaption, or that stored text,
    ''' comes first, followed by the subscreen caption, the translated untitled text, or the current
    ''' path shortened by LongDirFix to 30 characters.
    ''' </summary>
    Private Sub SetCaption()
        If msDefaultCaption Is Nothing Then msDefaultCaption = Me.Text
        Dim sCaption As String = GetStringFromINI(AppINIFile(), "Appearance", "MainCaption", msDefaultCaption)
        If gnQuadMode = QuadModeEnum.gnDLLSUBSCREEN_MODE Then
            Me.Text = sCaption & " - " & Me.DataTitleBarCaption
        ElseIf gsCurrentFilePath = "" Then
            Me.Text = sCaption & " - " & gRM().LoadResString(10000)
        Else
            Me.Text = sCaption & " - " & LongDirFix(gsCurrentFilePath, 30)
        End If
    End Sub
    ''' <summary>
    ''' One dictionary serves both loops, so a section and a repeating manager with the same Folder
    ''' share a single folder node. After each call, parentNodes holds the node collection of the
    ''' deepest folder for that item.
    ''' </summary>
    Private Sub SetupTreeView()
        Dim mapDirToTreeNode As New Dictionary(Of String, TreeNode)
        Dim parentNodes As TreeNodeCollection = Nothing 'As a treenodecollection
        'Iterate over the sections, adding a treenode for each one
        For Each objSection As CSection In mDataFileContents.Sections
            CreateFoldersAsNecessary(objSection.Folder, mapDirToTreeNode, parentNodes)
            'And now add the node for the section
            Dim sectionNode As New SectionTreeNode(objSection)
            parentNodes.Add(sectionNode)
            ' Recorded so that GetTreeNodeForSection can find the node from its CSection without
            ' walking the tree.
            mSectionTreeNodes.Add(sectionNode)
        Next
        'Look for any repeating sections, adding a treenode for each one
        For Each objRepeatingSectionManager As CRepeatingSectionManager In mDataFileContents.RepeatingSectionManagers
            CreateFoldersAsNecessary(objRepeatingSectionManager.Folder, mapDirToTreeNode, parentNodes)
            'And now add the node for the repeating section
            Dim repeatingSectionManagerNode As New RepeatingSectionManagerTreeNode(objRepeatingSectionManager)
            parentNodes.Add(repeatingSectionManagerNode)
            mRepeatingSectionManagerTreeNodes.Add(repeatingSectionManagerNode)
        Next
        ' Sorting is on unless the INI turns it off. ExpandAll then makes every node visible,
        ' which the NextVisibleNode searches depend on.
        If GetBooleanFromINI(AppINIFile(), "Appearance", "SortTreeViewAlphabetically", True) Then
            treeView.Sort()
        End If
        treeView.ExpandAll()
    End Sub

    ''' <summary>
    ''' The folder path is split on backslashes, and each prefix becomes a dictionary key. For
    ''' example, "A\B" creates or reuses "A" and then "A\B"; a later "A\C" reuses "A" and adds only
    ''' "C" under it.
    ''' </summary>
    Private Sub CreateFoldersAsNecessary(ByVal sFolders As String, ByVal dictFolders As Dictionary(Of String, TreeNode), ByRef parentNodes As TreeNodeCollection)
        ' Reset to the root on each call because parentNodes is ByRef and still holds the folder
        ' from the previous call.
        parentNodes = treeView.Nodes
        Dim arrFolderParts = Split(sFolders, "\")
        For i As Integer = 0 To UBound(arrFolderParts)
            'We need to add arrFolderParts(i) as a folder.
            'First, we create the cumulative folder path (i.e., the path so far, including the current part)
            Dim cumulativeFolderPath As String = Join(arrFolderParts.Take(i + 1).ToArray, "\")
            'Now, if we can't look up this cumulative folder path in the Dictionary of TreeNodes, create it and add it
            Dim thisFolder As TreeNode = Nothing
            If Not dictFolders.TryGetValue(cumulativeFolderPath, thisFolder) Then
                thisFolder = New TreeNode(arrFolderParts(i)) With {.SelectedImageIndex = ImageListIndexes.FolderIcon, .ImageIndex = ImageListIndexes.FolderIcon}
                parentNodes.Add(thisFolder)
                dictFolders.Add(cumulativeFolderPath, thisFolder)
            End If
            ' The next part is added under this folder, and after the last part the caller adds
            ' its node here.
            parentNodes = thisFolder.Nodes
        Next
    End Sub
    Private Sub RefreshAllRepeatingSectionNodes()
        'Go through each repeating section object and rebuild the controls (in case we've read in a file with a different number of sections of that type)
        For Each repeatingSectionManagerNode As RepeatingSectionManagerTreeNode In mRepeatingSectionManagerTreeNodes
            repeatingSectionManagerNode.RefreshSectionNodes()
        Next
        'If the node that is 'active' (i.e., currently viewed in the data screen) is a repeating section, then make the overview screen refresh itself
        Dim selectedRepeatingSectionManagerNode As RepeatingSectionManagerTreeNode = TryCast(Globals.gMainForm.treeView.SelectedNode, RepeatingSectionManagerTreeNode)
        If selectedRepeatingSectionManagerNode IsNot Nothing Then
            selectedRepeatingSectionManagerNode.RepeatingSectionManager.ViewOverview()
        End If
    End Sub
    ''' <summary>
    ''' The walk starts at the first root node and follows NextVisibleNode, which covers the whole
    ''' tree because SetupTreeView expands every node. The result is Nothing if no node of type T
    ''' exists. An empty tree makes Nodes(0) throw, which the only caller here catches.
    ''' </summary>
    Private Function GetFirstTreeNodeOfType(Of T As TreeNode)() As T
        'Get first SectionNode
        Dim firstSectionNode As TreeNode = treeView.Nodes(0)
        While (firstSectionNode IsNot Nothing) AndAlso Not TypeOf firstSectionNode Is T
            firstSectionNode = firstSectionNode.NextVisibleNode
        End While
        If TypeOf firstSectionNode Is T Then
            Return DirectCast(firstSectionNode, T)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' The search looks forward from startNode for the nearest SectionTreeNode, then backward if
    ''' none is found. If neither direction finds one, the parent of startNode is selected, and for
    ''' a root node that parent is Nothing, which clears the selection.
    ''' </summary>
    Friend Sub SelectNextSectionNode(ByVal startNode As TreeNode)
        Dim nextSectionNode As TreeNode = startNode.NextVisibleNode
        While nextSectionNode IsNot Nothing AndAlso Not TypeOf nextSectionNode Is SectionTreeNode
            nextSectionNode = nextSectionNode.NextVisibleNode
        End While
        'If nextSectionNode Is Nothing then we haven't found a node *after* the existing node. Try looking for a node *before* the startNode instead.
        If nextSectionNode Is Nothing Then
            nextSectionNode = startNode.PrevVisibleNode
            While nextSectionNode IsNot Nothing AndAlso Not TypeOf nextSectionNode Is SectionTreeNode
                nextSectionNode = nextSectionNode.PrevVisibleNode
            End While
        End If
        If nextSectionNode IsNot Nothing Then
            DirectCast(nextSectionNode, SectionTreeNode).Section.ViewSection()
        Else
            treeView.SelectedNode = startNode.Parent
        End If

    End Sub
    ''' <summary>
    ''' Matches by object identity, so only nodes recorded in mSectionTreeNodes can be found; the
    ''' result is Nothing otherwise.
    ''' </summary>
    Private Function GetTreeNodeForSection(ByVal section As CSection) As SectionTreeNode
        For Each sectionNode As SectionTreeNode In mSectionTreeNodes
            If sectionNode.Section Is section Then
                Return sectionNode
            End If
        Next
        Return Nothing
    End Function
    Private Function GetTreeNodeForRepeatingSectionManager(ByVal objRepeatingSectionManager As CRepeatingSectionManager) As RepeatingSectionManagerTreeNode
        For Each managerNode As RepeatingSectionManagerTreeNode In mRepeatingSectionManagerTreeNodes
            If managerNode.RepeatingSectionManager Is objRepeatingSectionManager Then
                Return managerNode
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Folder nodes are plain TreeNodes, so TryCast returns Nothing and clicks on them are ignored
    ''' here.
    ''' </summary>
    Private Sub treeView_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles treeView.NodeMouseClick
        Dim clickedNode As QUADTreeNode = TryCast(e.Node, QUADTreeNode)
        If clickedNode IsNot Nothing Then
            clickedNode.OnNodeMouseClick(sender, e)
        End If
    End Sub
    Private Sub treeView_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles treeView.NodeMouseDoubleClick
        Dim clickedNode As QUADTreeNode = TryCast(e.Node, QUADTreeNode)
        If clickedNode IsNot Nothing Then
            clickedNode.OnNodeMouseDoubleClick(sender, e)
        End If
    End Sub
#End Region 'PRIVATE METHODS

#Region "PUBLIC METHODS"

    ''' <summary>
    ''' Passing Nothing makes the other overload show the open dialog.
    ''' </summary>
    Friend Sub FileOpen_Click()
        FileOpen_Click(Nothing)
    End Sub
    ''' <summary>
    ''' Unsaved data is handled first. Yes saves and stops if the save did not clear the dirty flag,
    ''' Cancel stops, and No goes on and discards the edits. A Nothing path means the user picks a
    ''' file, with the INI FileFilter and the current path as the starting point.
    ''' </summary>
    Friend Sub FileOpen_Click(ByVal sPath As String)
        If mDataFileContents.IsDirty Then
            Select Case MsgBox(gRM().ExpandTranslation(10002, Generic.LongDirFix(gsCurrentFilePath, 50)),
                        MsgBoxStyle.YesNoCancel, Nothing)
                Case MsgBoxResult.Yes
                    FileSave_Click()
                    If mDataFileContents.IsDirty() Then Exit Sub
                Case MsgBoxResult.Cancel
                    Exit Sub
            End Select
        End If
        If sPath Is Nothing Then
            Dim filter As String = GetStringFromINI(AppINIFile(), "Appearance", "FileFilter", "")
            Dim bDlgSuccess As Boolean
            OpenDialog(sPath, bDlgSuccess, filter, gsCurrentFilePath)
            ' A cancelled dialog leaves the current data and path untouched.
            If bDlgSuccess = False Then Exit Sub
        End If
        OpenFile(sPath)
        ' OpenFile reports its own failures, so the mapper is told about a change even when the
        ' data was reset rather than loaded.
        If mMapper IsNot Nothing Then mMapper.OnDataChanged()
    End Sub
    ''' <summary>
    ''' Returns gsCurrentFilePath or "". With bSaveIfNecessary set and dirty data, the user must
    ''' accept a save, and the save must leave the data clean. In every other case the path is
    ''' returned only if there is one. For example, bSaveIfNecessary False with dirty data and path
    ''' "x" returns "x" without saving.
    ''' </summary>
    Public Function GetCurrentFilenamePromptForSaveIfNecessary(ByVal bSaveIfNecessary As Boolean) As String
        Dim sFileDescriptor As String
        Dim Response As MsgBoxResult
        Dim msg As String
        ' And does not short-circuit, so IsDirty is evaluated even when bSaveIfNecessary is False.
        If bSaveIfNecessary And mDataFileContents.IsDirty Then
            If gsCurrentFilePath = "" Then
                sFileDescriptor = gRM().LoadResString(10000)
            Else
                sFileDescriptor = Trim(gsCurrentFilePath)
            End If
            msg = gRM().ExpandTranslation(10003, sFileDescriptor)
            Response = MsgBox(msg, MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, Nothing)
            If Response = MsgBoxResult.Ok Then
                'Save, and check if successful...
                FileSave_Click()
                If mDataFileContents.IsDirty Then
                    Response = MsgBoxResult.Cancel 'We're already cancelling but we can clarify the code if we set Response explicitly
                End If
            End If
        Else
            If gsCurrentFilePath = "" Then
                ' The warning about there being no file is shown only when the caller asked for a
                ' save.
                If bSaveIfNecessary Then
                    MsgBox(gRM().LoadResString(10011),
                           MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, Nothing)
                End If
                Response = MsgBoxResult.Cancel
            Else
                Response = MsgBoxResult.Ok
            End If
        End If
        If Response = MsgBoxResult.Ok Then
            Return gsCurrentFilePath
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Follows the same unsaved-changes rules as FileOpen_Click, then replaces the data with the
    ''' template or blank data.
    ''' </summary>
    Friend Sub FileNew_Click()
        If mDataFileContents.IsDirty() = True Then
            Select Case MsgBox(gRM().ExpandTranslation(10004, Trim(Generic.LongDirFix(gsCurrentFilePath, 50))),
             MsgBoxStyle.YesNoCancel, Nothing)
                Case MsgBoxResult.Yes
                    'save
                    FileSave_Click()
                    If mDataFileContents.IsDirty Then Exit Sub
                Case MsgBoxResult.Cancel
                    Exit Sub
            End Select
        End If
        ResetData()
        If mMapper IsNot Nothing Then mMapper.OnDataChanged()
    End Sub
    ''' <summary>
    ''' With no template configured, the data is cleared. Otherwise the template file is read as the
    ''' starting data. Repeating-section tree nodes are rebuilt in both cases, because their number
    ''' may change.
    ''' </summary>
    Private Sub ResetData()
        Using New MouseCursorHelper(Me, Cursors.WaitCursor)
            gsCurrentFilePath = ""      'Reset the file path so the save dialog has no initial directory in which to look
            Dim sTemplateFilePath As String = GetTemplateFile()
            ' gsNO_TEMPLATE_FILE is the setting value that means no template.
            If sTemplateFilePath = gsNO_TEMPLATE_FILE Then
                Trace.WriteLine("frmMain.ResetData: No template file has been specified")
                mDataFileContents.ResetData()
                RefreshAllRepeatingSectionNodes()
            Else
                Trace.WriteLine("frmMain.ResetData: Reading template file '" & sTemplateFilePath & "'")
                Try
                    mDataFileContents.ReadDataFromFile(sTemplateFilePath)
                    RefreshAllRepeatingSectionNodes()
                Catch ex As Exception
                    Trace.WriteLine("Unable to open template file." & vbNewLine & ex.ToString)
                    MsgBox(gRM().ExpandTranslation(10012, sTemplateFilePath) & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.OkOnly, Nothing)
                    ' The template setting is cleared so later resets do not fail on the same
                    ' file, and blank data is used this time instead.
                    SetTemplateFile(gsNO_TEMPLATE_FILE)
                    mDataFileContents.ResetData()
                    RefreshAllRepeatingSectionNodes()
                End Try
            End If
            SetCaption()
        End Using
    End Sub

    ''' <summary>
    ''' Returns True only when mDataFileContents.IsValid passes. On failure the user is taken to the
    ''' first invalid control: its section is shown, the control is scrolled into view, the message
    ''' appears and focus moves to the control.
    ''' </summary>
    Private Function bReadyToSave() As Boolean
        Dim rStopWatch = Diagnostics.Stopwatch.StartNew
        Trace.WriteLine("Beginning of bReadyToSave " & Now)

        If Me.WindowState = FormWindowState.Minimized Then      'We need to do this to get the bReadyToSave code to run. If we just bring the window to the front but leave it minimized then the
            Me.WindowState = FormWindowState.Normal         'form controls don't have proper focus and so bReadyToSave returns False
        End If

        'Invalidate the current control, otherwise the is-valid evaluation may not rerun because the control never invalidated
        IsCurrentControlInvalid()

        Dim sError As String = ""
        Dim sectionWithError As CSection = Nothing
        Dim controlWithError As Control = Nothing
        Dim isValid As Boolean
        Using New MouseCursorHelper(Me, Cursors.WaitCursor)
            ' IsValid returns the message, the section and the control of the error through its
            ' ByRef arguments.
            isValid = mDataFileContents.IsValid(sError, sectionWithError, controlWithError)
        End Using
        If Not isValid Then
            ' The section is viewed before EnsureControlOnScreen and the focus call, because its
            ' controls must be displayed for those to work.
            mDataFileContents.ViewSection(sectionWithError)
            sectionWithError.EnsureControlOnScreen(controlWithError)
            MsgBox(sError, MsgBoxStyle.OkOnly, Nothing)
            SafeSetFocus(controlWithError, False)
            bReadyToSave = False
        Else
            ' Timing is logged only for a successful validation.
            rStopWatch.Stop()
            Dim elapsedMilliseconds As Single = rStopWatch.ElapsedMilliseconds
            Trace.WriteLine("End of bReadyToSave, it took " & TrimStr(elapsedMilliseconds) & " milliseconds. " & Now)
            bReadyToSave = True
        End If

    End Function

    ''' <summary>
    ''' The selection and Tag change only when a different node is being selected. If no node
    ''' matches, managerNode is Nothing and the selection is cleared.
    ''' </summary>
    Public Sub SelectRepeatingSectionManagerInTreeView(ByVal objRepeatingSectionManager As CRepeatingSectionManager)
        Dim managerNode = GetTreeNodeForRepeatingSectionManager(objRepeatingSectionManager)
        If managerNode IsNot treeView.SelectedNode Then
            treeView.SelectedNode = managerNode
            treeView.Tag = objRepeatingSectionManager.OverviewTreeTag
        End If
    End Sub

    ''' <summary>
    ''' Both lookups return the same node, so the selection moves to this section's node and the Tag
    ''' takes its TreeTag.
    ''' </summary>
    Public Sub SelectSectionInTreeView(ByVal objSection As CSection)
        If GetTreeNodeForSection(objSection) IsNot treeView.SelectedNode Then
            treeView.SelectedNode = GetTreeNodeForSection(objSection)
            treeView.Tag = objSection.TreeTag
        End If
    End Sub
    Public Sub ViewSection(ByRef objSection As CSection)
        mDataFileContents.ViewSection(objSection)
    End Sub
    ''' <summary>
    ''' Needs ShowMapper to have run first, because mMapper is Nothing before that and after the
    ''' form closes.
    ''' </summary>
    Public Function MapperGetFileLayer() As SELTERAMapper.FileLayer
        Return mMapper.GetFileLayer()
    End Function


    ''' <summary>
    ''' Public access function for other forms/modules to show the GIS or to cause it to come to the foreground
    ''' </summary>
    ''' <param name="BringMapperToFront">If true, shows the mapper. If false then the mapper either won't be shown or, if it's already shown then its z-order won't change.</param>
    ''' <param name="layerTypeToSelect">If set to -1 (the default) then no layer will be selected. Otherwise, the layer of the specified type will be selected.</param>
    ''' <param name="mapperItemIDToGetInfo">If set to "" (the default) then no item's info will be displayed. Otherwise, the item with the specified mapper item ID will be located and its info will be displayed.</param>
    Public Sub ShowMapper(Optional ByVal BringMapperToFront As Boolean = True, Optional ByVal layerTypeToSelect As Short = -1, Optional ByVal mapperItemIDToGetInfo As String = "")
        ' Both objects are created once per process and reused on later calls; mobjApplication
        ' comes first because the CMapper constructor needs it.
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
#End Region 'PUBLIC METHODS


#Region "UTILITY FUNCTIONS"


    ''' <summary>
    ''' Show a layer in the active mapper. If the mapper is not yet active, the layer will be displayed once the mapper is activated
    ''' </summary>
    ''' <param name="layerTypeToSelect">The layer to show</param>
    ''' <param name="sMapperItemIDToGetInfo">Optionally, the item to show information about</param>
    Public Sub ShowMapperLayer(ByVal layerTypeToSelect As Short, Optional ByVal sMapperItemIDToGetInfo As String = "")
        'Show the mapper, but select the layer only if we're after an item's info, or if INI setting SelectLayerOnMapperButtonClick is True
        If Not ReadWriteINIBoolean("MapperQUAD", "SelectLayerOnMapperButtonClick", True, "") And sMapperItemIDToGetInfo = "" Then
            ' For example, with the INI setting False and no item ID, the mapper opens with no
            ' layer selected; an item ID keeps the requested layer regardless of the setting.
            layerTypeToSelect = CMapper.NO_LAYER
        End If
        ShowMapper(True, layerTypeToSelect, sMapperItemIDToGetInfo)
    End Sub

#End Region 'UTILITY FUNCTIONS

    ''' <summary>
    ''' Outside DLL-subscreen mode, untitled data goes to Save As. In subscreen mode the write goes
    ''' to the host's text object, so no path is needed. Nothing is written unless validation
    ''' passes.
    ''' </summary>
    Friend Sub FileSave_Click()
        Trace.WriteLine("Saving")
        If gnQuadMode <> QuadModeEnum.gnDLLSUBSCREEN_MODE Then
            If gsCurrentFilePath = "" Then
                FileSaveAs_Click()
                Exit Sub
            End If
        End If
        If bReadyToSave() Then
            SaveFile_Worker()
        End If
    End Sub

    Friend Sub FileSaveAs_Click()
        ' Validation comes before the dialog, so invalid data never prompts for a file name.
        If bReadyToSave() Then
            Dim filter As String = GetStringFromINI(AppINIFile(), "Appearance", "FileFilter", "")
            Dim sDefaultExt As String = GetStringFromINI(AppINIFile(), "Appearance", "DefaultExt", "AAI")
            Dim tFile As String = gsCurrentFilePath
            Dim bDlgSuccess As Boolean
            SaveAsDialog(tFile, bDlgSuccess, gsCurrentFilePath, filter, gRM().LoadResString(10006), gsCurrentFilePath, "", 256)
            If bDlgSuccess = True Then
                ' The new path is taken only after the dialog succeeds, so a cancelled Save As
                ' keeps the old path.
                gsCurrentFilePath = tFile
                SaveFile_Worker()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Writes to the subscreen text object or to a CTextFile at gsCurrentFilePath. Kill is called
    ''' on the target before WriteDataToFile. Any exception is reported, and the data is marked
    ''' dirty again.
    ''' </summary>
    Private Sub SaveFile_Worker()
        Try
            Dim rStopWatch = Diagnostics.Stopwatch.StartNew
            Trace.WriteLine("Beginning of SaveFile_Worker" & Now)

            Using New MouseCursorHelper(Me, Cursors.WaitCursor)
                Dim fileInterface As CAbstractTextFile
                If gnQuadMode = QuadModeEnum.gnDLLSUBSCREEN_MODE Then
                    fileInterface = Me.PseudoTextFile_DLLSubscreenMode
                Else
                    fileInterface = New CTextFile() With {.Path = gsCurrentFilePath}
                End If
                fileInterface.Kill()
                mDataFileContents.WriteDataToFile(fileInterface)
                ' Only set True in this file, and only after a write that did not throw.
                Me.DataChanged = True
                SetCaption()
            End Using

            ' The recently-used list is updated after the wait cursor scope ends and only on the
            ' success path.
            RecentlyUsedFilesMenuItem.AddFileToList(gsCurrentFilePath)
            rStopWatch.Stop()
            Dim elapsedMilliseconds As Single = rStopWatch.ElapsedMilliseconds
            Trace.WriteLine("End of SaveFile_Worker, it took " & TrimStr(elapsedMilliseconds) & " milliseconds. " & Now)

        Catch ex As Exception
            Trace.WriteLine("SaveFile_Worker: Exception when saving file." & vbNewLine & gsCurrentFilePath & vbNewLine & vbNewLine & ex.ToString)
            MsgBox(gRM().LoadResString(10013) & vbNewLine & gsCurrentFilePath & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.OkOnly, Nothing)
            mDataFileContents.SetDirty() 'So that the user gets the "file not saved, save it?" message when closing.
        End Try

    End Sub

    ''' <summary>
    ''' Events raised before the tree is built, or for sections with no node, are ignored.
    ''' </summary>
    Private Sub mDataFileContents_SectionStatusChanged(section As CSection) Handles mDataFileContents.SectionStatusChanged
        If treeView.Nodes.Count <> 0 Then
            Dim sectionNode As SectionTreeNode = GetTreeNodeForSection(section)
            If sectionNode IsNot Nothing Then
                sectionNode.OnSectionStatusChanged()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Polls for the focused control on each tick and shows its help text; any exception is dropped
    ''' so the timer keeps ticking.
    ''' </summary>
    Private Sub timerHelpline_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerHelpline.Tick
        Try
            Dim ctr As Control = FindFocussedControl(Me)
            If ctr Is Nothing Then Exit Sub
            SetHelpline(ctr)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' ParseTag splits the control's Tag into minimum text, maximum text and a help message, and
    ''' each part goes to its own status label.
    ''' </summary>
    Private Sub SetHelpline(ByVal ctr As Control)
        Dim sMinHelpline As String = ""
        Dim sMaxHelpline As String = ""
        Dim sControlMessage As String = ""
        ParseTag(ctr.Tag, sMinHelpline, sMaxHelpline, sControlMessage)
        ToolStripStatusLabelHelpline.Text = sControlMessage
        ToolStripStatusLabelMin.Text = sMinHelpline
        ToolStripStatusLabelMax.Text = sMaxHelpline
    End Sub

    ''' <summary>
    ''' The menu definitions are deserialised from the XML file named in the INI (default
    ''' Menus.xml), resolved through FixPathFromAppINI. Items are added to MenuStrip1, which is also
    ''' the argument passed by frmMain_Load.
    ''' </summary>
    Private Sub SetupMenus(ByVal targetMenuStrip As MenuStrip)
        Dim menuList = DeserializeFromXMLFile(Of Menus)(FixPathFromAppINI(GetStringFromINI(AppINIFile(), "Menus", "MenuXMLFileName", "Menus.xml")))
        For Each menuDefinition In menuList
            MenuStrip1.Items.Add(menuDefinition.ToolStripMenuItem)
        Next
    End Sub

    ''' <summary>
    ''' An empty IconPath keeps the designer icon. The install-directory placeholder is expanded
    ''' first and then the path is fixed, and an icon that fails to load only produces a message.
    ''' </summary>
    Private Sub SetIconFromINI()
        Dim sIconPath As String = GetStringFromINI(AppINIFile, "Appearance", "IconPath", "")
        If sIconPath <> "" Then
            sIconPath = ReplaceInstallDir(sIconPath)
            sIconPath = FixPathFromAppINI(sIconPath)
            Try
                Me.Icon = New Icon(sIconPath)
            Catch ex As Exception
                Trace.WriteLine("Unable to set form icon." & vbNewLine & vbNewLine & sIconPath & vbNewLine & vbNewLine & ex.ToString)
                MsgBox("Unable to set form icon." & vbNewLine & vbNewLine & sIconPath & vbNewLine & vbNewLine & If(gbShowExceptionStackTrace, ex.ToString, ex.Message), MsgBoxStyle.OkOnly, Nothing)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Defaults are the current font name and size, so missing INI keys leave the look unchanged.
    ''' One Font object is shared by the form, status strip and menu, and a failure is only traced.
    ''' </summary>
    Private Sub SetFontFromINI()
        Dim sFontName As String = GetStringFromINI(AppINIFile(), "Appearance", "FontName", Me.Font.Name)
        Dim fFontSize As Single = CSng(GetDoubleFromINI(AppINIFile(), "Appearance", "FontSize", Me.Font.Size))
        Try
            Dim myFont = New Font(sFontName, fFontSize)
            Me.Font = myFont
            statusStripHelpline.Font = myFont
            MenuStrip1.Font = myFont
        Catch ex As Exception
            Trace.WriteLine("frmMain.SetFontFromINI. Unable to set font to " & sFontName & ", " & Str(fFontSize))
            Trace.WriteLine("  " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Show or hide the OK/Cancel buttons at the bottom of the screen
    ''' </summary>
    Private Sub ShowOKCancelIfRequired()
        Dim sOK_Caption As String
        Dim sCancel_Caption As String

        ' Empty INI captions fall back to translated texts. The button font comes from the INI
        ' with default values 1, False, False and False.
        If ReadWriteINIBoolean("Appearance", "ShowOKCancel", False, "") Then
            sOK_Caption = ReadWriteINIString("Appearance", "OKCaption", "", "")
            sCancel_Caption = ReadWriteINIString("Appearance", "CancelCaption", "", "")
            If sOK_Caption = "" Then sOK_Caption = gRM().LoadResString(3)
            If sCancel_Caption = "" Then sCancel_Caption = gRM().LoadResString(4)
            cmdOK.Text = sOK_Caption
            cmdCancel.Text = sCancel_Caption
            Dim okCancelFont = GetFontFromINI("Appearance", "OKCancelFontSizeIncrement", "OKCancelItalic", "OKCancelBold", "OKCancelUnderline", 1, False, False, False)
            cmdOK.Font = okCancelFont
            cmdCancel.Font = okCancelFont
            SplitOKCancel.Panel2Collapsed = False
        Else
            ' Collapsing the panel removes its space, and hiding the buttons keeps them from being
            ' used while hidden.
            SplitOKCancel.Panel2Collapsed = True
            'Alternative to get rid of it completely
            cmdCancel.Hide()
            cmdOK.Hide()
        End If
    End Sub
    ''' <summary>
    ''' Close raises FormClosing, so the unsaved-changes prompt still appears.
    ''' </summary>
    Friend Sub FileExit_Click()
        Me.Close()
    End Sub


    ''' <summary>
    ''' Unless turned off in the INI, the executable name and display caption are written to GIS.INI
    ''' in the application directory. The caption falls back to msDefaultCaption, which SetCaption
    ''' has already set by the time frmMain_Load calls this.
    ''' </summary>
    Private Sub RegisterInGISini_IfNecessary()
        If Not ReadWriteINIBoolean("Behaviour", "RegisterInGISini", True, "") Then
            Trace.WriteLine("Not registering in GIS.INI since Quad INI setting RegisterInGISini is False")
            Exit Sub
        End If
        Dim sGISINI As String = PathWithBackslash(My.Application.Info.DirectoryPath) & "GIS.INI"
        Dim appName As String = sAppExeName(False)

        PutStringToINI(sGISINI, "DDE", "ApplicationExeName", appName)
        Dim sCaption As String = GetStringFromINI(AppINIFile(), "Appearance", "MainCaption", msDefaultCaption)
        PutStringToINI(sGISINI, "Display", "ModelDisplayName", sCaption)
    End Sub


    ''' <summary>
    ''' If the save fails or is refused, the data stays dirty, and the Close below raises
    ''' FormClosing, which asks again.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        FileSave_Click()
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    'This base class is just a convenience, it helps us define behaviour to point to the main form without having to mess around with finding parent nodes
    Private Class QUADTreeNode
        Inherits TreeNode

        ''' <summary>
        ''' Empty defaults, so node types with no click behaviour need no override.
        ''' </summary>
        Public Overridable Sub OnNodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs)

        End Sub
        Public Overridable Sub OnNodeMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs)

        End Sub


    End Class
    ''' <summary>
    ''' One node per repeating section manager, with a child SectionTreeNode for each of its
    ''' sections. It keeps gMainForm.mSectionTreeNodes in step whenever children are added, deleted
    ''' or rebuilt.
    ''' </summary>
    Private Class RepeatingSectionManagerTreeNode
        Inherits QUADTreeNode
        ''' <summary>
        ''' WithEvents so that SectionAdded and SectionDeleted from the manager update this node's
        ''' children.
        ''' </summary>
        Public WithEvents RepeatingSectionManager As CRepeatingSectionManager
        Public Sub AddSection()
            ' For example, MaxEntries 5 with 5 sections gives 6 > 5 and shows the limit message;
            ' with 4 sections a section is added.
            If RepeatingSectionManager.Sections.Count + 1 > RepeatingSectionManager.MaxEntries Then
                MsgBox(gRM().ExpandTranslation(10018, TrimStr(RepeatingSectionManager.MaxEntries)), MsgBoxStyle.OkOnly, Nothing)
            Else
                ' The child node is created by the SectionAdded handler, not here; this only views
                ' the new section.
                Dim newSection As CSection = RepeatingSectionManager.AddSection(True)
                newSection.ParentDataFileContents.ViewSection(newSection)
            End If
        End Sub
        Private Sub DeleteAllSectionsWithPrompt()
            'Show the warning message box
            If MsgBox(gRM().LoadResString(10014), MsgBoxStyle.OkCancel, Nothing) = MsgBoxResult.Cancel Then Exit Sub
            Me.RepeatingSectionManager.DeleteAllSections()
            ' With no sections left, this takes every node out of the tree and the node list.
            RefreshSectionNodes()
            ' The manager node itself is the start point, so the view moves to the nearest
            ' remaining ordinary section, or the selection moves to this node's parent.
            Globals.gMainForm.SelectNextSectionNode(Me)
        End Sub
        ''' <summary>
        ''' A right click opens a menu to add a section or delete all of them, with delete disabled
        ''' when there are no sections. Other clicks show the overview.
        ''' </summary>
        Public Overrides Sub OnNodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs)
            If e.Button = MouseButtons.Right Then
                Dim cm As New ContextMenu

                Dim miAddSection As New Windows.Forms.MenuItem(gRM().LoadResString(10015))
                AddHandler miAddSection.Click, AddressOf AddSection
                cm.MenuItems.Add(miAddSection)


                Dim miDeleteAllSections As New Windows.Forms.MenuItem(gRM().LoadResString(10016))
                miDeleteAllSections.Enabled = RepeatingSectionManager.Sections.Count > 0
                AddHandler miDeleteAllSections.Click, AddressOf DeleteAllSectionsWithPrompt
                cm.MenuItems.Add(miDeleteAllSections)

                cm.Show(TreeView, e.Location)
            Else 'user clicked on a RepeatingSectionManagerTreeNode
                RepeatingSectionManager.ViewOverview()
            End If
        End Sub
        Public Sub New(ByVal ref As CRepeatingSectionManager)
            Me.RepeatingSectionManager = ref
            ' The caption and both icons are fixed at creation; only the child nodes change later.
            Me.Text = RepeatingSectionManager.OverviewTreeCaption
            Me.SelectedImageIndex = ImageListIndexes.SelectedRepeatingSectionOverviewIcon
            Me.ImageIndex = ImageListIndexes.UnselectedRepeatingSectionOverviewIcon
        End Sub
        ''' <summary>
        ''' Old child nodes are first removed from the form's list so that section lookups cannot
        ''' find stale nodes. The children are then rebuilt from the manager's current sections,
        ''' each styled for its status once it is in the tree.
        ''' </summary>
        Public Sub RefreshSectionNodes()
            'First remove all SectionTreeNodes, since they're no longer relevant
            For Each sectionNode As SectionTreeNode In Me.Nodes
                Globals.gMainForm.mSectionTreeNodes.Remove(sectionNode)
            Next
            Me.Nodes.Clear()
            'Each node 'owns' its relevant Section object
            For Each section As CSection In Me.RepeatingSectionManager.Sections
                Dim sectionNode As New SectionTreeNode(section)
                Me.Nodes.Add(sectionNode)
                Globals.gMainForm.mSectionTreeNodes.Add(sectionNode)
                ' Called after Nodes.Add, because OnSectionStatusChanged reads Me.TreeView, which
                ' is set only once the node is in a tree.
                sectionNode.OnSectionStatusChanged()
            Next
        End Sub
        Private Sub RepeatingSectionManager_SectionAdded(ByVal objNewSection As CSection) Handles RepeatingSectionManager.SectionAdded
            Dim newSectionNode As New SectionTreeNode(objNewSection)
            Me.Nodes.Add(newSectionNode)
            Globals.gMainForm.mSectionTreeNodes.Add(newSectionNode)
            newSectionNode.OnSectionStatusChanged()
        End Sub

        Private Sub RepeatingSectionManager_SectionDeleted(ByVal objDeleted As CSection) Handles RepeatingSectionManager.SectionDeleted
            ' The loop runs over a copy because matching nodes are removed from the list inside
            ' it.
            For Each sectionNode As SectionTreeNode In Globals.gMainForm.mSectionTreeNodes.ToArray()
                If sectionNode.Section Is objDeleted Then
                    ' If the deleted section is the one on screen, its manager's overview is shown
                    ' before the node goes.
                    If Globals.gMainForm.treeView.SelectedNode Is sectionNode Then
                        objDeleted.ParentRepeatingSectionManager.ViewOverview()
                    End If
                    sectionNode.Remove()
                    Globals.gMainForm.mSectionTreeNodes.Remove(sectionNode)
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A tree node for one CSection. Its text follows the section's caption or repeating ID, and
    ''' its font is bold while the section is switched on.
    ''' </summary>
    Private Class SectionTreeNode
        Inherits QUADTreeNode
        Public WithEvents Section As CSection
        ''' <summary>
        ''' Created on first use from the tree's font and kept for this node's later switch-ons.
        ''' </summary>
        Dim mSectionWithSwitchedOnButtonFont As Font
        ''' <summary>
        ''' A right click offers Delete only for repeating sections; other buttons view the section.
        ''' </summary>
        Public Overrides Sub OnNodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs)
            If e.Button = MouseButtons.Right Then
                If Me.Section.Repeating Then
                    Dim cm As New ContextMenu
                    Dim mi As New Windows.Forms.MenuItem(gRM().LoadResString(10017))
                    AddHandler mi.Click, AddressOf DeleteSection
                    cm.MenuItems.Add(mi)
                    cm.Show(TreeView, e.Location)
                End If
            Else
                Section.ViewSection()
            End If
        End Sub
        Public Sub DeleteSection()
            ' The node is removed by its manager node's SectionDeleted handler.
            Section.ParentRepeatingSectionManager.DeleteSection(Section)
        End Sub
        Public Overrides Sub OnNodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs)
            ' AlwaysOn sections ignore double-clicks; others flip SwitchedOn.
            If Not Section.AlwaysOn Then
                Trace.WriteLine("Section double clicked '" & Section.TreeCaption & "'")
                Section.SwitchedOn = Not Section.SwitchedOn
            End If
        End Sub
        ''' <summary>
        ''' The font is changed only when the displayed weight is wrong, so repeated events do not
        ''' reassign it. The node must already be in a tree, because the bold font is built from
        ''' Me.TreeView.Font.
        ''' </summary>
        Public Sub OnSectionStatusChanged()
            If Section.SwitchedOn Then
                If mSectionWithSwitchedOnButtonFont Is Nothing Then mSectionWithSwitchedOnButtonFont = New Font(Me.TreeView.Font, FontStyle.Bold)
                If Me.NodeFont Is Nothing OrElse Not Me.NodeFont.Bold Then
                    Me.NodeFont = mSectionWithSwitchedOnButtonFont
                    Me.Text = Me.Text    'Weird hack but appears to be necessary to get the text displayed in a bold font
                End If
            Else
                If Not Me.NodeFont Is Nothing AndAlso Me.NodeFont.Bold Then
                    Me.NodeFont = Nothing
                    Me.Text = Me.Text    'Weird hack but appears to be necessary to get the text displayed in a regular font
                End If
            End If
        End Sub
        Public Sub New(ByVal ref As CSection)
            Me.Section = ref
            ' Repeating sections are labelled by their repeating ID value so that siblings can be
            ' told apart; other sections use TreeCaption.
            If Section.Repeating Then
                Me.Text = Section.GetRepeatingIDValue
            Else
                Me.Text = Section.TreeCaption
            End If
            Me.SelectedImageIndex = ImageListIndexes.SelectedSectionIcon
            Me.ImageIndex = ImageListIndexes.UnselectedSectionIcon
        End Sub
        ''' <summary>
        ''' Keeps the label in step with the section's repeating ID.
        ''' </summary>
        Private Sub Section_RepeatingIDChanged(ByVal sNewValue As String) Handles Section.RepeatingIDChanged
            Me.Text = Section.GetRepeatingIDValue
        End Sub
    End Class

    ''' <summary>
    ''' Indexes into the tree's image list, so their values must match the order of the images in
    ''' it.
    ''' </summary>
    Private Enum ImageListIndexes
        FolderIcon = 0
        SelectedSectionIcon = 1
        UnselectedSectionIcon = 2
        SelectedRepeatingSectionOverviewIcon = 3
        UnselectedRepeatingSectionOverviewIcon = 4
    End Enum

#Region "Member properties"
    ''' <summary>
    ''' Used by SetCaption as the title suffix in DLL-subscreen mode.
    ''' </summary>
    Public Property DataTitleBarCaption As String = ""
    Public Property DataChanged As Boolean
    ''' <summary>
    ''' Used in DLL-subscreen mode as the source for the initial load and as the target for every
    ''' save.
    ''' </summary>
    Public Property PseudoTextFile_DLLSubscreenMode As CMultilineStringAsTextFile
    ''' <summary>
    ''' Read once in frmMain_Load to decide whether to load the subscreen data.
    ''' </summary>
    Public Property HasInitialData As Boolean

#End Region 'Member properties
End Class
