' Keeps a variable-length list of CSection objects that all share one syntax definition, copied
' from a template section in New, and shows them as an overview table with Add, Delete and Edit
' buttons. AddSection parses the stored syntax text into a fresh section, builds its controls when
' a container exists, and appends it to the BindingList that the grid is bound to, so the table
' follows the list. Data is read and written as a block of keyword, count, then each section's own
' data, and ResetData shows the needed order: ReadDataFromFile first, then
' OnReadDataFromFileComplete. A private dirty flag, together with each section's own IsDirty,
' decides IsDirty, and events tell listeners about additions, deletions and ID renames.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Linq

''' <summary>
''' Every section it creates is parsed from the syntax lines of the template CSection given to New,
''' and the template's keyword, limits and overview captions are copied into the properties below.
''' </summary>
Public Class CRepeatingSectionManager

	'
	Public ParentDataFileContents As CDataFileContents
	'

    Public Sections As New BindingList(Of CSection)
    ''' <summary>
    ''' Created in CreateControls over Sections and stays Nothing until then, so grid rows appear
    ''' only after the overview controls are built.
    ''' </summary>
    Private mBindingSource As BindingSource

	'=========================================================================================================

    Friend Event SectionAdded(ByVal objNew As CSection)
    ''' <summary>
    ''' Raised by DeleteSection after EntriesDeleted, carrying the removed section;
    ''' DeleteAllSections does not raise it.
    ''' </summary>
    Friend Event SectionDeleted(ByVal objDeleted As CSection)
    ''' <summary>
    ''' Raised from OnRepeatingIDMemberStringValueChanged with the old and new ID text.
    ''' </summary>
    Friend Event EntryRenamed(ByVal oldName As String, ByVal newName As String)
    ''' <summary>
    ''' Raised by both DeleteSection and DeleteAllSections with no argument, so listeners can
    ''' refresh whatever they show for the whole set.
    ''' </summary>
    Friend Event EntriesDeleted()

	'=========================================================================================================
	' Returns the newly created section.
    Public Function AddSection(ByVal bRaiseEvent As Boolean) As CSection
		' Builds a section from the shared syntax text, wires it to this manager and appends it;
		' ReadDataFromFile passes False so no SectionAdded fires while loading, the Add button
		' passes True.
		Dim objSection As CSection
		Dim msMultiString As CMultilineStringAsTextFile
		
		' With MaxEntries 5 and 5 sections, 5 + 1 > 5 throws; with MaxEntries 0 every call throws.
		' ReadDataFromFile reaches this when the file's count is above the limit, while the Add
		' button checks first and shows a message instead.
		If Sections.Count + 1 > MaxEntries Then
            Throw New System.Exception("Repeating Section cannot have more than MaxEntries child sections. Keyword=" & Keyword)
        End If
        ' The back reference is set before the syntax is read, so the section can already reach
        ' this manager while it parses.
        objSection = New CSection(ParentDataFileContents)
        objSection.ParentRepeatingSectionManager = Me
		' A new reader is built for each section so every parse starts at the first line of the
		' stored syntax text.
		msMultiString = New CMultilineStringAsTextFile(msSyntaxFileLines)
        objSection.ReadSyntaxFile(msMultiString)

        objSection.SyntaxFileLineNumber = SyntaxFileLineNumber

        objSection.OnSyntaxFileReadComplete()

		' Controls are built only when New found the main form's split panels; without a main form
		' the section exists as data only.
		If Not mContainer Is Nothing Then
            objSection.CreateControls(mContainer, mTitleContainer)
		End If
        ' Default values and the enabled state are applied before the section is added to
        ' Sections, so its grid row appears for a fully set-up section.
        objSection.ResetData(False)
		'
		' Enable new section "visually"
        objSection.TriggerEnable()
		'
        Sections.Add(objSection)
		'
		SetEditDeleteEnabledDisabled()
		'
		If bRaiseEvent Then
            RaiseEvent SectionAdded(objSection)
        End If
        ' The flag is set even for quiet additions; ReadDataFromFile clears it again after its
        ' loop.
        mbDirty = True
		'
        AddSection = objSection
    End Function

    '=========================================================================================================
    Public Sub ResetData()
        ' Empties the list, then parses any default data text exactly like file content: keyword
        ' line, count line, section data.
        DeleteAllSections()
        If DefaultRepeatingSectionData <> "" Then
            Dim msMultiString As New CMultilineStringAsTextFile(DefaultRepeatingSectionData)
            ReadDataFromFile(msMultiString)
            OnReadDataFromFileComplete()
        End If
        SetEditDeleteEnabledDisabled()
        ' Cleared last because DeleteAllSections and AddSection both set the flag, so loaded
        ' defaults do not count as an unsaved change.
        mbDirty = False
    End Sub

    '=========================================================================================================
    Public Sub DeleteAllSections()
        ' Sections are hidden before Clear, since afterwards the loop would have nothing left to
        ' hide.
        For Each objSection As CSection In Sections
            objSection.Visible = False
        Next objSection
        Sections.Clear()
        SetEditDeleteEnabledDisabled()
        RaiseEvent EntriesDeleted()
        mbDirty = True
    End Sub

    '=========================================================================================================
    Public Sub DeleteSection(ByVal section As CSection)
        ' Hides the section's controls first; removing it from the BindingList then drops its grid
        ' row.
        section.Visible = False
        Sections.Remove(section)
        SetEditDeleteEnabledDisabled()
        ' EntriesDeleted comes before SectionDeleted, and both see the list with the section
        ' already removed.
        RaiseEvent EntriesDeleted()
        RaiseEvent SectionDeleted(section)
        mbDirty = True
    End Sub

    '=========================================================================================================
    Private mbDirty As Boolean
    ''' <summary>
    ''' Both containers are set in New from the main form's split panels, or stay Nothing when there
    ''' is no main form.
    ''' </summary>
    Private mContainer As Control   ' Parent
    Private mTitleContainer As Control

    ''' <summary>
    ''' Builds the overview: a title panel holding a caption label, and a main panel holding Add,
    ''' Delete and Edit buttons above a read-only one-column grid bound to Sections. Layout is
    ''' suspended on both panels while children are placed and resumed at the end.
    ''' </summary>
    Friend Sub CreateControls(ByVal container As Control, ByVal titleContainer As Control)
        Dim siDataGridViewTextBoxColumn As DataGridViewTextBoxColumn
        Dim siSize As Size
        Dim siMaxHeight As Integer
        Dim siMaxWidth As Integer

        container.Controls.Add(mPanel)
        mPanel.BorderStyle = BorderStyle.FixedSingle
        mPanel.AutoScroll = True
        mPanel.Visible = False
        mPanel.Location = New Point(0, 0) ' we'll set correct pos and size in form resize()
        mPanel.Size = New Size(container.Width, container.Height)
        mPanel.Dock = System.Windows.Forms.DockStyle.Fill
        mPanel.SuspendLayout()

        titleContainer.Controls.Add(mTitlePanel)
        mTitlePanel.BorderStyle = BorderStyle.FixedSingle
        mTitlePanel.AutoScroll = False
        mTitlePanel.Visible = False
        mTitlePanel.Location = New Point(0, 0) ' we'll set correct pos and size in form resize()
        mTitlePanel.Size = New Size(titleContainer.Width, titleContainer.Height)
        mTitlePanel.Dock = System.Windows.Forms.DockStyle.Fill
        mTitlePanel.BackColor = System.Drawing.SystemColors.ActiveCaption
        mTitlePanel.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        mTitlePanel.SuspendLayout()
        Dim top As Integer = 5
        Dim titleFont As Font = QUAD.GetFontFromINI("Appearance", "SectionTitleFontSizeIncrement", "SectionTitleItalic", "SectionTitleBold", "SectionTitleUnderline", 4.0F, False, True, False)
        ' Title height derives from the font size, and TitleHeight is an Integer, so the sum is
        ' rounded: size 10 gives 32, size 8.25 gives 28.5, which rounds to even as 28.
        TitleHeight = titleFont.Size * 2 + 12
        Dim lbl As New Label
        lbl.AutoSize = True
        lbl.Text = OverviewSectionCaption
        lbl.Visible = True
        mTitlePanel.Controls.Add(lbl)
        lbl.Top = top
        lbl.Left = 5
        lbl.Font = titleFont

        ' Each button is measured at its preferred size and all three then take the largest width
        ' and height, so they look uniform.
        siSize = New Size
        siMaxHeight = 0
        siMaxWidth = 0
        mPanel.Controls.Add(mcmdEdit)
        mcmdEdit.Top = top
        mcmdEdit.Anchor = AnchorStyles.Right Or AnchorStyles.Top
        mcmdEdit.Tag = OverviewEditButtonTag
        mcmdEdit.Text = OverviewEditButtonCaption
        SetTooltipForControl(mcmdEdit, OverviewEditButtonTooltip)
        siSize = mcmdEdit.GetPreferredSize(New Size)
        siMaxHeight = Math.Max(siMaxHeight, siSize.Height)
        siMaxWidth = Math.Max(siMaxWidth, siSize.Width)

        mPanel.Controls.Add(mcmdDelete)
        mcmdDelete.Top = top
        mcmdDelete.Anchor = AnchorStyles.Left Or AnchorStyles.Top
        mcmdDelete.Tag = OverviewDeleteButtonTag
        mcmdDelete.Text = OverviewDeleteButtonCaption
        SetTooltipForControl(mcmdDelete, OverviewDeleteButtonTooltip)
        siSize = mcmdDelete.GetPreferredSize(New Size)
        siMaxHeight = Math.Max(siMaxHeight, siSize.Height)
        siMaxWidth = Math.Max(siMaxWidth, siSize.Width)

        mPanel.Controls.Add(mcmdAdd)
        mcmdAdd.Top = top
        mcmdAdd.Anchor = AnchorStyles.Left Or AnchorStyles.Top
        mcmdAdd.Tag = OverviewAddButtonTag
        mcmdAdd.Text = OverviewAddButtonCaption
        SetTooltipForControl(mcmdAdd, OverviewAddButtonTooltip)
        siSize = mcmdAdd.GetPreferredSize(New Size)
        siMaxHeight = Math.Max(siMaxHeight, siSize.Height)
        siMaxWidth = Math.Max(siMaxWidth, siSize.Width)

        ' Add sits at x = 5 and Delete 5 pixels to its right: with width 75, Add spans 5 to 80 and
        ' Delete starts at 85. Edit is placed 10 pixels from the panel's right edge and anchored
        ' right so it stays there on resize.
        mcmdAdd.Height = siMaxHeight
        mcmdAdd.Width = siMaxWidth
        mcmdAdd.Left = 5
        mcmdDelete.Height = siMaxHeight
        mcmdDelete.Width = siMaxWidth
        mcmdDelete.Left = 10 + mcmdAdd.Width
        mcmdEdit.Height = siMaxHeight
        mcmdEdit.Width = siMaxWidth
        mcmdEdit.Left = mPanel.ClientSize.Width - 10 - mcmdEdit.Width
        Generic.SwapTabIndexValues(mcmdAdd, mcmdEdit) ' so they are in same left-to-right order as the tab indexes themselves

        ' The grid starts 5 pixels below the button row.
        top = top + mcmdAdd.Height + 5

        mPanel.Controls.Add(mDataGridView)
        mDataGridView.Top = top
        mDataGridView.Left = 5
        ' With a client area of 400 by 300 and buttons 23 high, top is 33, width is 400 - 10 - 5 =
        ' 385 (spanning 5 to 390) and height is 300 - 33 - 7 = 260.
        mDataGridView.Width = mPanel.ClientSize.Width - 10 - mDataGridView.Left
        mDataGridView.Height = mPanel.ClientSize.Height - mDataGridView.Top - 5 - 2
        ' Anchored on all four sides, so the grid grows and shrinks with the panel.
        mDataGridView.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
        mDataGridView.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing
        mDataGridView.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        mDataGridView.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.[True]
        mDataGridView.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        mDataGridView.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        mDataGridView.AllowUserToOrderColumns = False
        mDataGridView.AllowUserToAddRows = False
        mDataGridView.AllowUserToDeleteRows = False
        mDataGridView.MultiSelect = False
        top = top + mDataGridView.Height + 5

        ' Columns are not generated from CSection's properties; the only column shows the property
        ' named GetRepeatingIDValue, the same value IsValid compares for duplicates.
        mDataGridView.AutoGenerateColumns = False
        siDataGridViewTextBoxColumn = New DataGridViewTextBoxColumn()
        siDataGridViewTextBoxColumn.HeaderText = OverviewTableColumnCaption
        siDataGridViewTextBoxColumn.DataPropertyName = "GetRepeatingIDValue"
        siDataGridViewTextBoxColumn.ReadOnly = True
        mDataGridView.Columns.Add(siDataGridViewTextBoxColumn)
        ' The BindingSource wraps the BindingList itself, so Add, Remove and Clear on Sections
        ' reach the grid without rebinding.
        mBindingSource = New BindingSource(Sections, Nothing)
        mDataGridView.DataSource = mBindingSource
        mDataGridView.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill

        mPanel.ResumeLayout()
        mTitlePanel.ResumeLayout()
    End Sub
    
    Private mbOverviewVisible As Boolean
    ''' <summary>
    ''' Shows or hides both panels together; the panels exist from construction, so setting this
    ''' before CreateControls changes only their Visible flag.
    ''' </summary>
    Public Property OverviewVisible() As Boolean
        Get
            OverviewVisible = mbOverviewVisible
        End Get
        Set(ByVal Value As Boolean)
            mbOverviewVisible = Value
            mPanel.Visible = mbOverviewVisible
            mTitlePanel.Visible = mbOverviewVisible
        End Set
    End Property

    '=========================================================================================================
    Private Sub SetTooltipForControl(ByVal ctr As Control, ByVal tooltipText As String)
        ' Tooltips are delegated to the parent data file contents.
        ParentDataFileContents.SetTooltipForControl(ctr, tooltipText)
    End Sub

    '=========================================================================================================
    Friend Sub ViewOverview()
        ' The parent receives this manager and handles switching to its overview.
        ParentDataFileContents.ViewRepeatingSectionOverview(Me)
    End Sub
    '=========================================================================================================
    '=========================================================================================================
    Public Sub ReadDataFromFile(ByVal file As CAbstractTextFile)
        ' Expects the layout WriteDataToFile produces after its leading line: keyword (compared
        ' case-insensitively), count, then each section's data, with one optional blank line
        ' before each section.
        Dim sLine As String
        Dim nNumSections As Integer
        Dim nCtr As Integer
        Dim objSection As CSection

        sLine = file.ReadNextLine()
        If StrComp(Keyword, sLine, CompareMethod.Text) <> 0 Then
            Generic.InternalError("Expected keyword " & Keyword & " in file")
        End If
        sLine = file.ReadNextLine()
        If Trim(sLine) = "" Then
            Generic.InternalError("Expected integer value for number of sections for " & Keyword)
        End If
        ' Val reads the leading number: "3" or "3 sections" gives 3, while non-numeric text gives
        ' 0, which creates no sections.
        nNumSections = Val(sLine)
        ' Clearing directly neither hides old sections nor raises events, unlike
        ' DeleteAllSections.
        Sections.Clear()
        ' All sections are created first with defaults and no SectionAdded event, then filled in
        ' list order; a count above MaxEntries makes AddSection throw partway.
        For nCtr = 1 To nNumSections
            AddSection(False)
        Next
        For Each objSection In Sections
            ' Only the peeked line is tested, so one blank line before a section's data is skipped
            ' and any further blank line reaches the section reader.
            sLine = file.PeekNextLine()
            If Trim(sLine) = "" Then
                file.ReadNextLine()
            End If
            objSection.ReadDataFromFile(file)
        Next
        ' Loading leaves the manager clean even though each AddSection call set the flag.
        mbDirty = False
    End Sub
    '=========================================================================================================
    '=========================================================================================================
    Public Sub OnReadDataFromFileComplete()
        Dim objSection As CSection

        ' Each section's completion hook runs only after all sections' data is read, then the
        ' buttons are refreshed for the new row count.
        For Each objSection In Sections
            objSection.OnReadDataFromFileComplete()
        Next
        SetEditDeleteEnabledDisabled()
    End Sub
    '=========================================================================================================
    '=========================================================================================================
    Public Sub WriteDataToFile(ByVal file As CAbstractTextFile)
        Dim objSection As CSection

        ' With no sections and WriteAllData off, nothing is written, not even the keyword, so an
        ' empty list leaves no block in the file.
        If Not ParentDataFileContents.WriteAllData AndAlso Sections.Count = 0 Then
            mbDirty = False
            Exit Sub
        End If
        ' A single-space line separates this block from earlier output, followed by the keyword
        ' and the count, then each section writes its own data in list order.
        file.AddLine(" ")
        file.AddLine(Keyword)
        file.AddLine(Generic.FormatLongForWriting(Sections.Count))
        For Each objSection In Sections
            objSection.WriteDataToFile(file)
        Next
        mbDirty = False
    End Sub
    '=========================================================================================================
    '=========================================================================================================
    Public Function IsDirty() As Boolean
        ' True if the list itself changed since the last read, reset or write, or if any section
        ' reports a change; checking stops at the first dirty section.
        Dim objSection As CSection

        If mbDirty Then
            IsDirty = True
            Exit Function
        End If
        For Each objSection In Sections
            If objSection.IsDirty Then
                IsDirty = True
                Exit Function
            End If
        Next

        IsDirty = False
    End Function
    '=========================================================================================================
    '=========================================================================================================
    ' Description: Perform context-sensitive data-directed checks.  Checking stops once the
    '               first failure occurs.
    '=========================================================================================================
    Function IsValid(ByRef sMessage As String, ByRef objSection As CSection, ByRef ctr As Control) As Boolean
        ' The ByRef outputs carry the failing section, the control to focus and the message; on
        ' success all three are cleared. Section checks run first in list order, so a field error
        ' in any section is reported before any duplicate.
        Dim objTempSection As CSection
        Dim sTempMessage As String
        Dim objTextMember As CTextMember

        sTempMessage = vbNullString
        sMessage = ""
        For Each objTempSection In Sections
            If Not objTempSection.IsValid(sTempMessage, ctr) Then
                objSection = objTempSection
                sMessage = sTempMessage
                Return False
            End If
        Next

        ' Check that no duplicates exist among the sections.
        Dim objDuplicate As CSection = Sections.GroupBy(Function(s) Trim(UCase(s.GetRepeatingIDValue))).Where(Function(g) g.Count() > 1).Select(Function(g) g.FirstOrDefault()).FirstOrDefault()
        ' IDs are compared ignoring case and outer spaces, so " Abc" and "ABC " group together;
        ' GroupBy keeps first-appearance order, so the reported section is the first member of the
        ' earliest duplicated ID.
        If objDuplicate IsNot Nothing Then
            objSection = objDuplicate
            objTextMember = objSection.GetRepeatingIDTextMember()
            ctr = objTextMember.GetMainControl()
            ' The message puts the ID field's caption above a resource string, separated by a
            ' blank line.
            sMessage = objTextMember.Caption & vbCrLf & vbCrLf & gRM().LoadResString(11200)
            Return False
        End If

        objSection = Nothing
        ctr = Nothing
        sMessage = ""
        Return True
    End Function
    '=========================================================================================================
    Private msSyntaxFileLines As String
    ''' <summary>
    ''' Written as the block header by WriteDataToFile and compared case-insensitively in
    ''' ReadDataFromFile.
    ''' </summary>
    Friend Property Keyword As String

    ' overview screen settings

    Public Property Folder As String
    ''' <summary>
    ''' Text in data file format that ResetData reads when it is not empty.
    ''' </summary>
    Public Property DefaultRepeatingSectionData As String
    ''' <summary>
    ''' Upper bound on Sections.Count, enforced by AddSection and by the Add button.
    ''' </summary>
    Public Property MaxEntries As Integer
    Friend Property SyntaxFileLineNumber As Integer
    Public Property OverviewSectionCaption As String
    Public Property OverviewTreeCaption As String
    Public Property OverviewTreeTag As String
    Public Property OverviewTableColumnCaption As String
    Public Property OverviewAddButtonCaption As String
    Public Property OverviewDeleteButtonCaption As String
    Public Property OverviewEditButtonCaption As String
    Public Property OverviewAddButtonTag As String
    Public Property OverviewDeleteButtonTag As String
    Public Property OverviewEditButtonTag As String
    Public Property OverviewAddButtonTooltip As String
    Public Property OverviewDeleteButtonTooltip As String
    Public Property OverviewEditButtonTooltip As String


    '=========================================================================================================
    Public Sub New(ByVal objSection As CSection)
        ' Only configuration is copied from the template; the template itself is never added to
        ' Sections.
        Me.msSyntaxFileLines = objSection.SyntaxLines
        Me.ParentDataFileContents = objSection.ParentDataFileContents
        Me.Folder = objSection.Folder
        Me.Keyword = objSection.Keyword
        Me.OverviewTreeCaption = objSection.OverviewTreeCaption
        ' Empty captions fall back: tree caption to TreeCaption; section caption to
        ' SectionCaption, then to the template's OverviewTreeCaption; column caption to the
        ' resolved tree caption. With only TreeCaption "Items" set, the column header becomes
        ' "Items" while the section caption stays empty.
        If Me.OverviewTreeCaption = "" Then
            Me.OverviewTreeCaption = objSection.TreeCaption
        End If
        Me.OverviewTreeTag = objSection.OverviewTreeTag
        If Me.OverviewTreeTag = "" Then
            Me.OverviewTreeTag = objSection.TreeTag
        End If
        Me.OverviewSectionCaption = objSection.OverviewSectionCaption
        If Me.OverviewSectionCaption = "" Then
            Me.OverviewSectionCaption = objSection.SectionCaption
        End If
        If Me.OverviewSectionCaption = "" Then
            Me.OverviewSectionCaption = objSection.OverviewTreeCaption
        End If
        Me.OverviewTableColumnCaption = objSection.OverviewTableColumnCaption
        If Me.OverviewTableColumnCaption = "" Then
            Me.OverviewTableColumnCaption = Me.OverviewTreeCaption
        End If
        Me.OverviewAddButtonCaption = objSection.OverviewAddButtonCaption
        Me.OverviewDeleteButtonCaption = objSection.OverviewDeleteButtonCaption
        Me.OverviewEditButtonCaption = objSection.OverviewEditButtonCaption
        Me.OverviewAddButtonTag = objSection.OverviewAddButtonTag
        Me.OverviewDeleteButtonTag = objSection.OverviewDeleteButtonTag
        Me.OverviewEditButtonTag = objSection.OverviewEditButtonTag
        Me.OverviewAddButtonTooltip = objSection.OverviewAddButtonTooltip
        Me.OverviewDeleteButtonTooltip = objSection.OverviewDeleteButtonTooltip
        Me.OverviewEditButtonTooltip = objSection.OverviewEditButtonTooltip
        Me.SyntaxFileLineNumber = objSection.SyntaxFileLineNumber
        Me.DefaultRepeatingSectionData = objSection.DefaultRepeatingSectionData
        Me.MaxEntries = objSection.MaxEntries

        ' Without a main form, both containers stay Nothing and AddSection skips control creation.
        If gMainForm IsNot Nothing Then
            Me.mContainer = gMainForm.SplitRHS.Panel2
            Me.mTitleContainer = gMainForm.SplitRHS.Panel1
        End If
    End Sub

    ''' <summary>
    ''' Forwards the old and new ID text to EntryRenamed listeners.
    ''' </summary>
    Friend Sub OnRepeatingIDMemberStringValueChanged(ByVal sOldValue As String, ByVal sNewValue As String)
        RaiseEvent EntryRenamed(sOldValue, sNewValue)
    End Sub


    '=========================================================================================================
    '=========================================================================================================
    Friend Property TitleHeight() As Integer

    Dim WithEvents mcmdAdd As New Button_RequireAltForMnemonic
    Private Sub mcmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mcmdAdd.Click
        ' Same limit as AddSection, but reported in a message rather than thrown; MaxEntries is
        ' passed into the translated text.
        If Sections.Count + 1 > MaxEntries Then
            QUAD.MsgBox(gRM().ExpandTranslation(10018, TrimStr(MaxEntries)), MsgBoxStyle.OkOnly, Nothing)
        Else
            AddSection(True)
        End If
    End Sub
    '=========================================================================================================
    Private Sub SetEditDeleteEnabledDisabled()
        ' Edit and Delete act on the grid's current row, so they are enabled only while there are
        ' rows (under Mono a grid that has not been shown yet has no current row).
        mcmdDelete.Enabled = (mDataGridView.RowCount > 0)
        mcmdEdit.Enabled = (mDataGridView.RowCount > 0)
    End Sub

    Dim WithEvents mcmdDelete As New Button_RequireAltForMnemonic
    Private Sub mcmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mcmdDelete.Click
        Dim objSection As CSection
        ' Delete acts on the grid's current row and asks for confirmation first; Cancel leaves the
        ' list unchanged.
        Dim currentRow As DataGridViewRow = mDataGridView.CurrentRow
        If currentRow IsNot Nothing Then
            ' DataBoundItem is the CSection itself because the grid is bound to Sections.
            objSection = currentRow.DataBoundItem
            If QUAD.MsgBox(gRM().LoadResString(11203), MsgBoxStyle.OkCancel, Nothing) = MsgBoxResult.Ok Then
                DeleteSection(objSection)
            End If
        End If
    End Sub

    Private WithEvents mDataGridView As New DataGridView
    Private Sub mDataGridView_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles mDataGridView.CellMouseDoubleClick
        Dim objSection As CSection
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then ' so not a column header
            ' A double-click opens the clicked row's section, the same as Edit does for the
            ' current row.
            objSection = mDataGridView.Rows(e.RowIndex).DataBoundItem
            If objSection IsNot Nothing Then
                objSection.ViewSection()
            End If
        End If
    End Sub

    Dim WithEvents mcmdEdit As New Button_RequireAltForMnemonic
    Private Sub mcmdEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mcmdEdit.Click
        Dim objSection As CSection
        ' Edit opens the section of the grid's current row and does nothing when there is no
        ' current row.
        Dim currentRow As DataGridViewRow = mDataGridView.CurrentRow
        If currentRow IsNot Nothing Then
            objSection = currentRow.DataBoundItem
            objSection.ViewSection()
        End If
    End Sub

    Private mPanel As New Panel ' the region on the right side of the screen where the overview table lives
    Private mTitlePanel As New Panel ' above the above, containing the Repeating Section title.

End Class
