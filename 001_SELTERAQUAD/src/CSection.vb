' Models one section of a data file. Its part of the syntax file is parsed into an ordered member
' list, including nested subsections and child objects. It builds a scrolling body panel and a
' title panel, and it reads, writes, resets and validates data by handing each step to the members
' in list order. The section checkbox holds the on/off state. Changing it through SwitchedOn
' notifies the parent CDataFileContents, marks the section dirty and calls TriggerEnable, which
' disables every member when off or asks each to update when on. ReadSyntaxFile must fill the
' member list before CreateControls can lay the members out.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Math

Public Class CSection

    Public Property Folder As String
    Public Property Keyword As String
    Public Property TreeCaption As String
    Public Property TreeTag As String
    Public Property CheckboxCaption As String
    Public Property CheckboxTag As String
    Public Property CheckboxTooltip As String
    Public Property SectionCaption As String
    ''' <summary>
    ''' Only used for AlwaysOn sections. When False, no title label is made and TitleHeight becomes
    ''' 0.
    ''' </summary>
    Public Property ShowSectionCaption As Boolean = True
    ''' <summary>
    ''' When True, EndSection in the syntax file appends a CFreeMultiLineText member, and
    ''' CreateControls adds no closing spacer line.
    ''' </summary>
    Public Property FreeText As Boolean
    Public Property FreeTextCaption As String
    Public Property FreeTextTag As String
    Public Property FreeTextTooltip As String
    ''' <summary>
    ''' When non-empty, or when the parent writes all data, the data file holds a Y/N line after the
    ''' section keyword. Reading and writing use the same test.
    ''' </summary>
    Public Property RedundantNonDisplayLogical As String

    ''' <summary>
    ''' AlwaysOn sections show a label instead of a checkbox, cannot be switched off through
    ''' SwitchedOn, and fail IsValid if they never appeared in the data file.
    ''' </summary>
    Public Property AlwaysOn As Boolean = False
    ''' <summary>
    ''' ResetData checks the section when either this or AlwaysOn is set.
    ''' </summary>
    Public Property [Default] As Boolean = False
    ''' <summary>
    ''' Set by both ReadDataFromFile and ResetData; IsValid reads it for AlwaysOn sections.
    ''' </summary>
    Friend AppearedInFile As Boolean
    Friend Property SyntaxFileLineNumber As Integer
    ''' <summary>
    ''' Members in syntax-file order. This order gives the default IDs, the layout order and the
    ''' order of data in the file.
    ''' </summary>
    Friend mcolMembers As New List(Of CSectionMember)
    ''' <summary>
    ''' Guards TriggerEnable against running again while it is already running.
    ''' </summary>
    Dim mbSuppressTriggerEnable As Boolean
    ''' <summary>
    ''' Set while code itself changes mchk, so the CheckStateChanged handler does not go back
    ''' through SwitchedOn.
    ''' </summary>
    Dim mbSuppressCheckboxCheckStateChanged As Boolean
    ''' <summary>
    ''' Section-level dirty flag only; IsDirty also checks the members.
    ''' </summary>
    Public mbDirty As Boolean = False
    Public Property Number As Integer

    ''' <summary>
    ''' The checkbox is the only store of the switched-on state, even for AlwaysOn sections, whose
    ''' checkbox is never placed on a panel.
    ''' </summary>
    Private WithEvents mchk As New System.Windows.Forms.CheckBox
    Dim mPanel As New System.Windows.Forms.Panel
    Dim mTitlePanel As New System.Windows.Forms.Panel
    Dim mFreeText As CFreeMultiLineText
    Public ParentDataFileContents As CDataFileContents
    ''' <summary>
    ''' Set by CreateControls from the title font, or 0 when an AlwaysOn section hides its caption.
    ''' </summary>
    Friend Property TitleHeight As Integer

    ''' <summary>
    ''' IDs are compared case-insensitively through UCase, and the first match wins. With no match
    ''' this returns Nothing, unless bExceptionIfNotFound asks for a KeyNotFoundException.
    ''' </summary>
    Public Function GetMember(sID As String, bExceptionIfNotFound As Boolean) As CSectionMember
        GetMember = mcolMembers.Find(Function(ele As CSectionMember) UCase(ele.ID) = UCase(sID))
        If bExceptionIfNotFound And GetMember Is Nothing Then Throw New System.Collections.Generic.KeyNotFoundException("Section Member (ID=" & sID & ") cannot be found in " & Keyword & ".")
    End Function
    ''' <summary>
    ''' This overload always throws when the ID is not found.
    ''' </summary>
    Public Function GetMember(sID As String) As CSectionMember
        Return GetMember(sID, True)
    End Function

    ''' <summary>
    ''' Any CheckState other than Checked, indeterminate included, reads as switched off.
    ''' </summary>
    Public Property SwitchedOn() As Boolean
        Get
            Return mchk.CheckState = CheckState.Checked
        End Get
        Set(ByVal Value As Boolean)
            If Not Value And AlwaysOn Then
                Throw New Exception("CSection.SwitchedOn should never be set False for AlwaysOn section " & Keyword)
            Else
                ' The suppression flag stops the checkbox handler from re-entering this setter
                ' while the state is changed below.
                mbSuppressCheckboxCheckStateChanged = True
                If Value Then
                    mchk.CheckState = CheckState.Checked
                Else
                    mchk.CheckState = CheckState.Unchecked
                End If
                ' The parent is told first, then the dirty flag is set, then TriggerEnable makes
                ' member enabling match the new state.
                ParentDataFileContents.NotifySectionStateChanged(Me)
                mbDirty = True
                TriggerEnable()
                mbSuppressCheckboxCheckStateChanged = False
            End If
        End Set
    End Property

    Public Sub New(newParentDataFileContents As CDataFileContents) ' Constructor  
        ParentDataFileContents = newParentDataFileContents
    End Sub

    Dim mbVisible As Boolean
    ''' <summary>
    ''' Shows or hides the body panel and the title panel together.
    ''' </summary>
    Public Property Visible() As Boolean
        Get
            Return mbVisible
        End Get
        Set(ByVal Value As Boolean)
            mbVisible = Value
            mPanel.Visible = mbVisible
            mTitlePanel.Visible = mbVisible
        End Set
    End Property

    ''' <summary>
    ''' Reads lines until EndSection. Member keywords create members through AddMember and make each
    ''' new member the current object. A line starting with Begin pushes the current object and
    ''' moves into a child it creates. A line starting with End pops back. Any other line is a
    ''' property line for the current object. Subsection nesting is tracked on its own through the
    ''' ParentSubSection chain.
    ''' </summary>
    Public Sub ReadSyntaxFile(ByVal fil As CAbstractTextFile)
        ' Keeps the line number of the section header. It is used later as the line number of the
        ' automatic free-text member.
        SyntaxFileLineNumber = fil.NumberOfLastLineRead
        Dim objObjectReferenceStack As Stack(Of Object) = New Stack(Of Object)
        Dim curSubSection As CSubSection = Nothing
        Dim objCurrentObject As Object = Me
        While True
            ' Checked before every read, so a file that ends without EndSection raises an error
            ' instead of looping.
            If fil.bEndOfFile Then Throw New System.Exception("Unexpected end of syntax file before EndSection.")
            Dim nextLine As String = ReadSyntaxFileLine(fil)
            Select Case UCase(nextLine)
                Case ""
                ' The subsection is itself a member. Its parent is the subsection that was open,
                ' and it becomes the current object, so property lines that follow apply to it.
                Case "BEGINSUBSECTION", "BEGIN SUBSECTION"
                    Dim prevSubSection As CSubSection = curSubSection
                    curSubSection = New CSubSection()
                    objCurrentObject = AddMember(curSubSection, fil.NumberOfLastLineRead, prevSubSection)
                Case "ENDSUBSECTION", "END SUBSECTION"
                    ' End SubSection moves back to the enclosing subsection, or throws when none
                    ' is open.
                    If curSubSection IsNot Nothing Then
                        curSubSection = curSubSection.ParentSubSection
                    Else
                        Throw New System.Exception("Syntax file error. Unexpected end of subsection. " &
                          "Syntax file line #" & TrimStr(fil.NumberOfLastLineRead) & " '" & nextLine & "'")
                    End If
                Case "LOGICAL"
                    objCurrentObject = AddMember(New CLogical, fil.NumberOfLastLineRead, curSubSection)
                Case "REAL"
                    Dim memNew As New CTextMember() With {.Style = CTextMemberStyle.gnFLOAT}
                    objCurrentObject = AddMember(memNew, fil.NumberOfLastLineRead, curSubSection)
                Case "INTEGER"
                    Dim memNew As New CTextMember() With {.Style = CTextMemberStyle.gnINTEGER}
                    objCurrentObject = AddMember(memNew, fil.NumberOfLastLineRead, curSubSection)
                Case "OPTION"
                    objCurrentObject = AddMember(New COption, fil.NumberOfLastLineRead, curSubSection)
                ' Member keywords that are no longer supported throw with a message naming the
                ' replacement syntax.
                Case "ENUMERATION"
                    Throw New System.Exception("Replace ENUMERATION member with OPTION. " &
                                               "Syntax file line #" & TrimStr(fil.NumberOfLastLineRead) & " '" & nextLine & "'")
                Case "DATETIME"
                    objCurrentObject = AddMember(New CDateTime, fil.NumberOfLastLineRead, curSubSection)
                Case "FILEPATH"
                    Dim memNew As New CTextMember() With {.Style = CTextMemberStyle.gnFILE_PATH}
                    objCurrentObject = AddMember(memNew, fil.NumberOfLastLineRead, curSubSection)
                Case "DIRECTORYPATH"
                    Dim memNew As New CTextMember() With {.Style = CTextMemberStyle.gnDIRECTORY_PATH}
                    objCurrentObject = AddMember(memNew, fil.NumberOfLastLineRead, curSubSection)
                Case "NONDISPLAY"
                    objCurrentObject = AddMember(New CNonDisplay(), fil.NumberOfLastLineRead, curSubSection)
                Case "FREETEXT"
                    Dim memNew As New CTextMember() With {.Style = CTextMemberStyle.gnFREE_TEXT}
                    objCurrentObject = AddMember(memNew, fil.NumberOfLastLineRead, curSubSection)
                Case "ARRAY"
                    objCurrentObject = AddMember(New CArray(), fil.NumberOfLastLineRead, curSubSection)
                Case "GRID"
                    objCurrentObject = AddMember(New CGrid(), fil.NumberOfLastLineRead, curSubSection)
                Case "DIVIDER"
                    objCurrentObject = AddMember(New CDivider(), fil.NumberOfLastLineRead, curSubSection)
                Case "REALARRAY"
                    Throw New System.Exception("Replace REALARRAY member with ARRAY and Begin RealColumn. " &
                                               "Syntax file line #" & TrimStr(fil.NumberOfLastLineRead) & " '" & nextLine & "'")
                Case "STRINGARRAY"
                    Throw New System.Exception("Replace STRINGARRAY member with ARRAY and Begin FreeColumn. " &
                                               "Syntax file line #" & TrimStr(fil.NumberOfLastLineRead) & " '" & nextLine & "'")
                Case "STRINGENUMARRAY"
                    Throw New System.Exception("Replace STRINGENUMARRAY member with ARRAY and Begin FreeColumn and Begin OptionColumn. " &
                                                "Syntax file line #" & TrimStr(fil.NumberOfLastLineRead) & " '" & nextLine & "'")
                ' EndSection is accepted only when every Begin has its End and every subsection is
                ' closed.
                Case "ENDSECTION", "END SECTION"
                    If objObjectReferenceStack.Count <> 0 Then
                        Throw New System.Exception("Syntax file error. Missing 'End'? Unexpected end of section while in a child object definition. " &
                                               "Syntax file line #" & TrimStr(fil.NumberOfLastLineRead) & " '" & nextLine & "'")
                    ElseIf curSubSection IsNot Nothing Then
                        Throw New System.Exception("Syntax file error. Missing 'End SubSection'? Unexpected end of section while in a subsection definition. " &
                                               "Syntax file line #" & TrimStr(fil.NumberOfLastLineRead) & " '" & nextLine & "")
                    ElseIf FreeText Then
                        ' The free-text member takes the section's header line number and replaces
                        ' the default Member_n ID with Keyword & "Text".
                        mFreeText = AddMember(New CFreeMultiLineText, SyntaxFileLineNumber, curSubSection)
                        With mFreeText
                            .Caption = FreeTextCaption
                            .Tag = FreeTextTag
                            If FreeTextTooltip <> "" Then .Tooltip = FreeTextTooltip
                            .ID = Keyword & "Text"
                        End With
                    End If
                    Exit While
                Case Else
                    ' Reached only by lines that match none of the cases above, so "Begin
                    ' SubSection" never gets here. A line such as "Begin RealColumn" asks the
                    ' current object, which must implement IParent, to create a child.
                    If UCase(Left(nextLine, Len("begin"))) = "BEGIN" Then
                        Dim objParent = TryCast(objCurrentObject, IParent)
                        If objParent Is Nothing Then Throw New System.Exception("Syntax file error. BEGIN is not allowed in this object type. " &
                                                        "Syntax file line #" & TrimStr(fil.NumberOfLastLineRead) & " '" & nextLine & "'")
                        ' The parent is pushed before the child is created, so the matching End
                        ' returns to it.
                        objObjectReferenceStack.Push(objCurrentObject) ' Save current object
                        Try
                            objCurrentObject = objParent.CreateChildObject(nextLine)
                        Catch exp As Exception
                            Trace.WriteLine("Exception " & exp.ToString)
                            Throw New System.Exception(exp.Message & vbCrLf &
                            "Syntax file line #" & TrimStr(fil.NumberOfLastLineRead) & " '" & nextLine & "'")
                        End Try
                    ElseIf UCase(Left(nextLine, Len("END"))) = "END" Then
                        If objObjectReferenceStack.Count = 0 Then Throw New System.Exception("Syntax file error. END without matching BEGIN. " &
                                                "Syntax file line #" & TrimStr(fil.NumberOfLastLineRead) & " '" & nextLine & "'")
                        objCurrentObject = objObjectReferenceStack.Pop ' Return to previous object
                    Else
                        ReadSyntaxFile_PropertyValueLine(nextLine, objCurrentObject, fil)
                    End If
            End Select
        End While
    End Sub

    ''' <summary>
    ''' Appends the member and gives it a default ID from its position: the third member added
    ''' becomes Member_3.
    ''' </summary>
    Private Function AddMember(ByVal objMember As CSectionMember, nSyntaxFileLineNumber As Integer, subSection As CSubSection) As CSectionMember
        objMember.ParentSection = Me
        mcolMembers.Add(objMember)
        objMember.ID = "Member_" & TrimStr(mcolMembers.Count)
        objMember.IDSpecifiedInSyntaxFile = False
        objMember.SyntaxFileLineNumber() = nSyntaxFileLineNumber
        objMember.ParentSubSection = subSection
        Return objMember
    End Function

    ''' <summary>
    ''' True when the section flag or any member is dirty. The setter changes only the section flag.
    ''' </summary>
    Public Property IsDirty As Boolean
        Get
            If mbDirty Then Return True
            For Each mem As CSectionMember In mcolMembers
                If mem.IsDirty Then Return True
            Next
            Return False
        End Get
        Set(value As Boolean)
            mbDirty = value
        End Set
    End Property


    ''' <summary>
    ''' The first failing member decides the result: its message goes back through sMessage and its
    ''' control through ctr. On success both are cleared.
    ''' </summary>
    Public Function IsValid(ByRef sMessage As String, ByRef ctr As System.Windows.Forms.Control) As Boolean
        Dim sMessageMember As String = Nothing
        sMessage = ""
        ' Checked before the members, and no control is returned because there is nothing on
        ' screen to focus.
        If AlwaysOn And Not AppearedInFile Then
            sMessage = "Section " & Keyword & " did not appear in data file, but is compulsory (AlwaysOn)"
            ctr = Nothing
            Return False
        End If
        For Each mem As CSectionMember In mcolMembers
            If Not mem.IsValid(sMessageMember, ctr) Then
                sMessage = sMessageMember
                Return False
            End If
        Next
        ctr = Nothing
        sMessage = ""
        Return True
    End Function

    Public Sub EnsureControlOnScreen(ByVal ctr As System.Windows.Forms.Control)
        mPanel.ScrollControlIntoView(ctr)
    End Sub

    Public Sub ViewControl(ctr As Control)
        ParentDataFileContents.ViewControl(Me, ctr)
    End Sub
    Public Sub SetTooltipForControl(ctr As Control, tooltipText As String)
        ParentDataFileContents.SetTooltipForControl(ctr, tooltipText)
    End Sub

    ''' <summary>
    ''' The keyword line must match Keyword ignoring case (CompareMethod.Text). If the Y/N line is
    ''' present it sets the checkbox; if not, the section is switched on.
    ''' </summary>
    Public Sub ReadDataFromFile(ByVal file As CAbstractTextFile)
        Dim strKeyword As String = file.ReadNextLine
        If StrComp(Keyword, strKeyword, CompareMethod.Text) <> 0 Then InternalError("Expected keyword " & Keyword & " in file")
        AppearedInFile = True
        If RedundantNonDisplayLogical <> "" Or ParentDataFileContents.WriteAllData Then
            Dim strLogical As String = file.ReadNextLine
            Select Case UCase(strLogical)
                Case "Y"
                    ' Setting CheckState here is not suppressed, so the checkbox handler may run
                    ' and go through SwitchedOn. That notifies the parent and marks the section
                    ' dirty.
                    mchk.CheckState = CheckState.Checked
                Case "N"
                    mchk.CheckState = CheckState.Unchecked
                    If AlwaysOn Then InternalError("AlwaysOn section cannot be turned off in data file " & Keyword)
                Case Else
                    InternalError("Expected y/n for Logical " & RedundantNonDisplayLogical & " in section " & Keyword)
            End Select
        Else
            mchk.CheckState = CheckState.Checked
        End If
        ' The dirty flag is cleared only after the checkbox has been set, so loading a file leaves
        ' the section clean.
        mbDirty = False
        For Each mem As CSectionMember In mcolMembers
            ' TriggerEnable runs again before each member reads, so each Update call sees the
            ' values of the members already read.
            TriggerEnable()
            mem.ReadDataFromFile(file)
        Next
    End Sub

    ''' <summary>
    ''' Called once all data has been read, so members can finish work that depends on other
    ''' members' values.
    ''' </summary>
    Public Sub OnReadDataFromFileComplete()
        For Each mem As CSectionMember In mcolMembers
            mem.ReadDataFromFileComplete()
        Next
    End Sub

    ''' <summary>
    ''' Changes the checkbox under suppression and then notifies the parent directly, so the section
    ''' is not marked dirty.
    ''' </summary>
    Public Sub ResetData()
        mbSuppressCheckboxCheckStateChanged = True
        If AlwaysOn Or [Default] Then
            mchk.CheckState = CheckState.Checked
        Else
            mchk.CheckState = CheckState.Unchecked
        End If
        mbSuppressCheckboxCheckStateChanged = False
        ParentDataFileContents.NotifySectionStateChanged(Me)
        ' Counts as appeared so that an AlwaysOn section passes IsValid after a reset.
        AppearedInFile = True
        mbDirty = False
        For Each mem As CSectionMember In mcolMembers
            mem.ResetData()
        Next
    End Sub

    ''' <summary>
    ''' Clears the dirty flag even when the section is skipped. Unchecked sections are left out of
    ''' the file unless the parent writes all data. A blank line comes before each section's
    ''' keyword.
    ''' </summary>
    Public Sub WriteDataToFile(ByVal file As CAbstractTextFile)
        mbDirty = False
        If Not (ParentDataFileContents.WriteAllData) AndAlso mchk.CheckState <> CheckState.Checked Then Exit Sub
        file.AddLine(" ")
        file.AddLine(Keyword)
        If RedundantNonDisplayLogical <> "" Or ParentDataFileContents.WriteAllData Then
            Select Case mchk.CheckState
                Case CheckState.Checked
                    file.AddLine("Y")
                Case CheckState.Unchecked
                    file.AddLine("N")
                ' Only Checked and Unchecked can be written as Y/N; any other state is an internal
                ' error.
                Case Else
                    InternalError("Section '" & Keyword & "' mchk checkbox CheckState unrecognised")
            End Select
        End If
        For Each mem As CSectionMember In mcolMembers
            mem.WriteDataToFile(file)
        Next
    End Sub

    Public Sub TriggerEnable()
        ' A re-entrant call is only traced and ignored. The flag is cleared once the outer call
        ' has finished its loop.
        If mbSuppressTriggerEnable Then
            Trace.WriteLine("Section(" & Keyword & ") TriggerEnable suppressed")
        Else
            mbSuppressTriggerEnable = True
            Dim mem As CSectionMember
            ' When off, every member is disabled. When on, each member gets the whole list in
            ' Update, so it can set its own state from other members.
            If mchk.CheckState <> CheckState.Checked Then
                For Each mem In mcolMembers
                    mem.Enabled = False
                Next
            Else
                For Each mem In mcolMembers
                    mem.Update(mcolMembers, Nothing)
                Next
            End If
            mbSuppressTriggerEnable = False
        End If
    End Sub

    ''' <summary>
    ''' True only when the section has exactly one member and that member is a CArray.
    ''' </summary>
    Public Function IsSingleArraySection() As Boolean
        IsSingleArraySection = False
        If mcolMembers.Count = 1 AndAlso TypeOf mcolMembers(0) Is CArray Then IsSingleArraySection = True
    End Function

    ''' <summary>
    ''' Builds the title with a checkbox or a label, then lays the members out top to bottom.
    ''' Members inside subsections are placed in their subsection panels in local coordinates. A
    ''' spacer line comes after the last member, and a second pass aligns each member's second
    ''' column.
    ''' </summary>
    Public Sub CreateControls(container As System.Windows.Forms.Control, titleContainer As System.Windows.Forms.Control)

        container.Controls.Add(mPanel)
        mPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        mPanel.AutoScroll = True
        mPanel.Visible = False

        With mPanel
            .Location = New System.Drawing.Point(0, 0)
            .Size = New System.Drawing.Size(container.Width, container.Height)
            .Dock = DockStyle.Fill
            ' Layout stays suspended on both panels until ResumeLayout at the end, after all child
            ' controls have been added.
            .SuspendLayout()
        End With

        titleContainer.Controls.Add(mTitlePanel)
        mTitlePanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        mTitlePanel.AutoScroll = False
        mTitlePanel.Visible = False

        With mTitlePanel
            .Location = New System.Drawing.Point(0, 0)
            .Size = New System.Drawing.Size(titleContainer.Width, titleContainer.Height)
            .Dock = DockStyle.Fill
            .BackColor = System.Drawing.SystemColors.ActiveCaption
            .ForeColor = System.Drawing.SystemColors.ActiveCaptionText
            .SuspendLayout()
        End With


        ' Running top position in body-panel coordinates, passed to each member's CreateControls.
        Dim nTop As Integer = 5
        Dim fontTitle As Font = GetFontFromINI("Appearance", "SectionTitleFontSizeIncrement", "SectionTitleItalic", "SectionTitleBold", "SectionTitleUnderline",
                                        4, False, True, False)
        ' For example, a title font of size 12 gives a title height of 12 * 2 + 12 = 36.
        TitleHeight = CInt(fontTitle.Size * 2 + 12)
        ' Switchable sections put the checkbox in the title panel. Its caption falls back to
        ' TreeCaption when CheckboxCaption is empty.
        If Not AlwaysOn Then
            mTitlePanel.Controls.Add(mchk)
            mchk.Top = nTop
            mchk.Left = 5
            If CheckboxCaption <> "" Then
                mchk.Text = CheckboxCaption
            Else
                mchk.Text = TreeCaption
            End If
            mchk.Tag = CheckboxTag
            mchk.Font = fontTitle
            mchk.AutoSize = True
            If CheckboxTooltip <> "" Then ParentDataFileContents.SetTooltipForControl(mchk, CheckboxTooltip)
        Else
            If ShowSectionCaption Then
                Dim lblTitle As New System.Windows.Forms.Label
                lblTitle.AutoSize = True
                If SectionCaption <> "" Then
                    lblTitle.Text = SectionCaption
                Else
                    lblTitle.Text = TreeCaption
                End If
                lblTitle.Visible = True
                mTitlePanel.Controls.Add(lblTitle)
                lblTitle.Top = nTop
                lblTitle.Left = 5
                lblTitle.Font = fontTitle
            Else
                TitleHeight = 0
            End If
        End If
        ' Left edge of the second column, passed to members and later used as the spacer width and
        ' in AdjustColumnTwoLeft.
        Dim column2Left As Integer = 130
        Dim prevMem As CSectionMember = Nothing
        For Each mem As CSectionMember In mcolMembers
            ' Leaving nested subsections adds 10 per closed level. Going from a level-2 member to
            ' a top-level one, or from level 3 to level 1, adds 20.
            If prevMem IsNot Nothing AndAlso prevMem.ParentSubSection IsNot Nothing Then
                If mem.ParentSubSection Is Nothing Then
                    nTop = nTop + prevMem.ParentSubSection.Level * 10
                ElseIf prevMem.ParentSubSection.Level > mem.ParentSubSection.Level Then
                    nTop = nTop + (prevMem.ParentSubSection.Level - mem.ParentSubSection.Level) * 10
                End If
            End If
            If mem.ParentSubSection Is Nothing Then
                mem.CreateControls(mPanel, nTop, column2Left)
            Else
                ' Converts to the subsection panel's coordinates by subtracting its absolute
                ' offsets, then converts back. With nTop 200 and AbsoluteTop 150, the member is
                ' placed at 50 inside the panel.
                Dim nOldTop As Integer = nTop
                nTop = nTop - mem.ParentSubSection.AbsoluteTop
                column2Left = column2Left - mem.ParentSubSection.AbsoluteLeft
                mem.CreateControls(mem.ParentSubSection.ContainerPanel, nTop, column2Left)
                column2Left = column2Left + mem.ParentSubSection.AbsoluteLeft
                nTop = nTop + mem.ParentSubSection.AbsoluteTop
                ' Grows every enclosing subsection down to nTop, plus 10 for each level nested
                ' inside it. With nTop 230, AbsoluteTop 100, member level 2 and ancestor level 1,
                ' the height is 140.
                Dim ssCurrent As CSubSection = mem.ParentSubSection
                While ssCurrent IsNot Nothing
                    ssCurrent.SubSectionHeight = nTop - ssCurrent.AbsoluteTop + (mem.ParentSubSection.Level - ssCurrent.Level) * 10
                    ssCurrent = ssCurrent.ParentSubSection
                End While
            End If
            prevMem = mem
        Next
        ' A spacer PictureBox in the panel's own background colour leaves a gap after the last
        ' member inside the scrolled area.
        If Not FreeText And Not IsSingleArraySection() Then
            'leave a line at end of section
            Dim pictureLine As New System.Windows.Forms.PictureBox
            mPanel.Controls.Add(pictureLine)
            pictureLine.Left = 5
            ' After a top-level member the spacer starts 4 above nTop and is 4 high; after a
            ' subsection member it starts at nTop and is 5 high.
            If prevMem IsNot Nothing AndAlso prevMem.ParentSubSection Is Nothing Then
                pictureLine.Top = nTop - 5 + 1
                pictureLine.Height = 4
            Else
                pictureLine.Top = nTop
                pictureLine.Height = 5
            End If
            pictureLine.Width = column2Left
            pictureLine.Visible = True
            pictureLine.BackColor = mPanel.BackColor
        End If
        ' Runs once all controls exist. The second column is aligned using column2Left, shifted
        ' into subsection coordinates where needed. The extraScroll a member reports widens its
        ' subsection for horizontal scrolling.
        For Each mem As CSectionMember In mcolMembers
            Dim extraScroll As Integer = 0
            If mem.ParentSubSection Is Nothing Then
                mem.AdjustColumnTwoLeft(column2Left, extraScroll)
            Else
                mem.AdjustColumnTwoLeft(column2Left - mem.ParentSubSection.AbsoluteLeft, extraScroll)
                mem.ParentSubSection.SetWidthForHorizontalScrollbar(extraScroll)
            End If
        Next
        mPanel.ResumeLayout()
        mTitlePanel.ResumeLayout()
        ' Sets the members' first enabled state to match the checkbox.
        TriggerEnable()
    End Sub

    ''' <summary>
    ''' User clicks go through SwitchedOn, so they notify the parent, mark the section dirty and
    ''' refresh enabling. Changes made by code under suppression are ignored here.
    ''' </summary>
    Private Sub mchk_CheckStateChanged(sender As Object, e As EventArgs) Handles mchk.CheckStateChanged
        If mbSuppressCheckboxCheckStateChanged Then Exit Sub
        Trace.WriteLine("mchk_CheckStateChanged for section " & TreeCaption)
        SwitchedOn = mchk.CheckState = CheckState.Checked
    End Sub

    ''' <summary>
    ''' Lets each member finish after parsing. An AlwaysOn section with no SectionCaption takes
    ''' TreeCaption as its caption.
    ''' </summary>
    Public Sub OnSyntaxFileReadComplete()
        For Each mem As CSectionMember In mcolMembers
            mem.OnSyntaxFileReadComplete()
        Next
        If AlwaysOn AndAlso SectionCaption = "" Then SectionCaption = TreeCaption
    End Sub

End Class
