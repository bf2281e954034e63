' Models one switchable section of a data file, built from a syntax file and shown as a WinForms
' panel with a title bar. ReadSyntaxFile parses the section's members into mcolMembers.
' OnSyntaxFileReadComplete must run next, because it resolves the repeating ID member.
' CreateControls lays the members out, and ReadDataFromFile and WriteDataToFile serialize them in
' list order. The check state of mchk is the section's on/off value: SwitchedOn, ResetData, data
' reading and user clicks all change it, and TriggerEnable turns it into the members' enabled
' state. Two suppress flags stop these paths from re-entering each other.
Option Strict On
Option Explicit On
Option Infer Off

Public Class CSection

    ''' <summary>
    ''' Reentrancy guard held for the whole TriggerEnable loop, so any nested TriggerEnable call
    ''' made while members update just logs and returns.
    ''' </summary>
    Private mbSuppressTriggerEnable As Boolean
    ''' <summary>
    ''' Set while code changes mchk.CheckState itself, so mchk_CheckStateChanged does not call the
    ''' SwitchedOn setter a second time.
    ''' </summary>
    Private mbSuppressCheckboxCheckStateChanged As Boolean
    Public Property Folder As String
    Public Property Keyword As String
    Public Property TreeCaption As String
    Public Property TreeTag As String
    Public Property CheckboxCaption As String
    Public Property CheckboxTag As String
    Public Property CheckboxTooltip As String
    Public Property SectionCaption As String
    Public Property ShowSectionCaption As Boolean = True
    Public Property FreeText As Boolean
    Public Property FreeTextCaption As String
    Public Property FreeTextTag As String
    Public Property FreeTextTooltip As String
    ''' <summary>
    ''' When non-empty, a Y/N line follows the section keyword in the data file; ReadDataFromFile
    ''' and WriteDataToFile apply the same condition.
    ''' </summary>
    Public Property RedundantNonDisplayLogical As String ' "" if not redundant
    ''' <summary>
    ''' AlwaysOn sections get no checkbox, cannot be switched off through SwitchedOn, and fail
    ''' IsValid if they were absent from the data file.
    ''' </summary>
    Public Property AlwaysOn As Boolean = False
    ''' <summary>
    ''' Decides the check state that ResetData restores for a section that is not AlwaysOn.
    ''' </summary>
    Public Property [Default] As Boolean = False
    ''' <summary>
    ''' A repeating section needs a CTextMember flagged IsSectionID; OnSyntaxFileReadComplete
    ''' enforces this and stores that member.
    ''' </summary>
    Public Property Repeating As Boolean = False
    Public Property OverviewSectionCaption As String
    Public Property OverviewTreeCaption As String
    Public Property OverviewTreeTag As String
    Public Property OverviewTableColumnCaption As String
    ''' <summary>
    ''' These button captions, tags and tooltips are loaded from resource strings once for each new
    ''' instance; syntax file property lines can replace them.
    ''' </summary>
    Public Property OverviewAddButtonCaption As String = Translations.gRM().LoadResString(107)
    Public Property OverviewDeleteButtonCaption As String = Translations.gRM().LoadResString(108)
    Public Property OverviewEditButtonCaption As String = Translations.gRM().LoadResString(11204)

    Public Property OverviewAddButtonTag As String = Translations.gRM().LoadResString(10800)

    Public Property OverviewDeleteButtonTag As String = Translations.gRM().LoadResString(10801)

    Public Property OverviewEditButtonTag As String = Translations.gRM().LoadResString(11205)

    Public Property OverviewAddButtonTooltip As String = Translations.gRM().LoadResString(10802)

    Public Property OverviewDeleteButtonTooltip As String = Translations.gRM().LoadResString(10803)

    Public Property OverviewEditButtonTooltip As String = Translations.gRM().LoadResString(11206)


    Public Property DefaultRepeatingSectionData As String
    Public Property MaxEntries As Integer = 50
    ''' <summary>
    ''' Set by ReadDataFromFile and also by ResetData, so a reset section counts as present when
    ''' IsValid checks AlwaysOn sections.
    ''' </summary>
    Friend AppearedInFile As Boolean ' for checking sections that should appear which didn't
    Friend Property SyntaxFileLineNumber As Integer
    ''' <summary>
    ''' Members are kept in syntax file order. That order fixes their provisional IDs, their layout,
    ''' and the order of data read and written, so reading and writing stay aligned.
    ''' </summary>
    Friend mcolMembers As New Collections.Generic.List(Of CSectionMember)
    ''' <summary>
    ''' Section-level flag only; IsDirty also asks every member.
    ''' </summary>
    Public mbDirty As Boolean = False
    Friend SyntaxLines As String ' the lines from the syntax file (sometimes needed by MAIN object)
    ''' <summary>
    ''' Holds the on/off state even for AlwaysOn sections, where the checkbox is never added to the
    ''' title panel.
    ''' </summary>
    Private WithEvents mchk As New CheckBox
    Private mPanel As New Panel
    Private mTitlePanel As New Panel
    Private mFreeText As CFreeMultiLineText
    ''' <summary>
    ''' Assigned only for repeating sections, in OnSyntaxFileReadComplete; it is WithEvents so that
    ''' its value changes can be forwarded.
    ''' </summary>
    Private WithEvents mobjRepeatingIDTextMember As CTextMember
    ' Sometimes we wish to find section given the member
    Public ParentDataFileContents As CDataFileContents
    Public ParentRepeatingSectionManager As CRepeatingSectionManager
    ''' <summary>
    ''' Computed in CreateControls from the title font; zero for an AlwaysOn section whose caption
    ''' is hidden.
    ''' </summary>
    Friend Property TitleHeight As Integer

    Private mbVisible As Boolean

    Friend Event RepeatingIDChanged(ByVal sNewValue As String)


    ''' <summary>
    ''' Matching is case-insensitive because both IDs go through UCase, and the first match wins. It
    ''' returns Nothing when no member matches and bExceptionIfNotFound is False.
    ''' </summary>
    Public Function GetMember(ByVal sID As String, ByVal bExceptionIfNotFound As Boolean) As CSectionMember
        Dim objMem As CSectionMember = mcolMembers.Find(Function(ele) UCase(ele.ID) = UCase(sID))
        If bExceptionIfNotFound And objMem Is Nothing Then
            Throw New Collections.Generic.KeyNotFoundException("Section Member (ID=" & sID & ") cannot be found in " & Me.Keyword & ".")
        End If
        Return objMem
    End Function

    ''' <summary>
    ''' Strict lookup: throws KeyNotFoundException when the ID is absent.
    ''' </summary>
    Public Function GetMember(ByVal sID As String) As CSectionMember
        Return GetMember(sID, True)
    End Function

    ''' <summary>
    ''' The setter raises the suppress flag before touching the checkbox, so the CheckStateChanged
    ''' handler does not loop back here. It then notifies the parent, marks the section dirty and
    ''' re-evaluates member enabling. The getter treats Indeterminate as off.
    ''' </summary>
    Public Property SwitchedOn As Boolean
        Set(value As Boolean)
            ' Switching on is always allowed; only switching an AlwaysOn section off throws.
            If Not value And AlwaysOn Then
                Throw New Exception("CSection.SwitchedOn should never be set False for AlwaysOn section " & Keyword)
            End If
            mbSuppressCheckboxCheckStateChanged = True
            If value Then
                mchk.CheckState = CheckState.Checked
            Else
                mchk.CheckState = CheckState.Unchecked
            End If
            Me.ParentDataFileContents.NotifySectionStateChanged(Me)
            mbDirty = True
            Me.TriggerEnable()
            mbSuppressCheckboxCheckStateChanged = False
        End Set
        Get
            Return mchk.CheckState = CheckState.Checked
        End Get
    End Property

    Sub New(newParentDataFileContents As CDataFileContents)
        ParentDataFileContents = newParentDataFileContents
    End Sub

    ''' <summary>
    ''' Shows or hides both the body panel and the title panel together; only effective on screen
    ''' once CreateControls has parented them.
    ''' </summary>
    Public Property Visible As Boolean
        Set(value As Boolean)
            mbVisible = value
            mPanel.Visible = mbVisible
            mTitlePanel.Visible = mbVisible
        End Set
        Get
            Return mbVisible
        End Get
    End Property

    ''' <summary>
    ''' For repeating sections this reads the ID member, so OnSyntaxFileReadComplete must have run
    ''' first. Other sections return TreeCaption.
    ''' </summary>
    Public ReadOnly Property GetRepeatingIDValue As String
        Get
            If Me.Repeating Then
                Return mobjRepeatingIDTextMember.CurrentStringValue
            End If
            Return Me.TreeCaption
        End Get
    End Property
    Friend Function GetRepeatingIDTextMember() As CTextMember
        If Me.Repeating Then
            Return mobjRepeatingIDTextMember
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads lines until EndSection. Type keywords create members through AddMember, BEGIN/END
    ''' lines push and pop a stack of child objects, and every other line is a property assignment
    ''' on curObj. Because curObj starts as Me, property lines before the first member set section
    ''' properties. For example, "Begin SubSection", "Logical", "End SubSection" adds a subsection
    ''' with no parent, adds a CLogical whose ParentSubSection is that subsection, and then returns
    ''' later members to top level.
    ''' </summary>
    Public Sub ReadSyntaxFile(ByVal fil As CAbstractTextFile)
        Dim sLine As String ' the line of text read out of syntax file
        ' keep track of the parent objects while a child object is being defined
        Dim stkPreviousParent As New Stack(Of Object)
        ' Remembers where the section body starts so SyntaxLines can be cut out of the file at the
        ' end.
        Dim nParentStackLineNumber As Integer = fil.NumberOfLastLineRead
        SyntaxFileLineNumber = fil.NumberOfLastLineRead
        Dim objCurrentSubSection As CSubSection = Nothing ' The parent subsection for the current member - only has a value if a subsection is currently being defined
        ' Current object being defined
        Dim curObj As Object = Me
        ' Keep looping until we read End
        Do
            If fil.bEndOfFile = True Then
                Throw New Exception("Unexpected end of syntax file before EndSection.")
            End If
            sLine = QUAD.ReadSyntaxFileLine(fil)
            ' Keywords are matched case-insensitively and against the whole line.
            Select Case UCase(sLine)

                Case "" ' do nothing

                ' The new subsection becomes curObj so its property lines apply to it. Members
                ' that follow get it as ParentSubSection until the matching End SubSection.
                Case "BEGINSUBSECTION", "BEGIN SUBSECTION" ' created a new subsection
                    Dim objParentSubSection As CSubSection = objCurrentSubSection
                    objCurrentSubSection = New CSubSection
                    curObj = AddMember(objCurrentSubSection, fil.NumberOfLastLineRead, objParentSubSection)


                Case "ENDSUBSECTION", "END SUBSECTION"
                    If objCurrentSubSection IsNot Nothing Then
                        ' Restores the enclosing subsection, or none, for later members; curObj is
                        ' left as it was.
                        objCurrentSubSection = objCurrentSubSection.ParentSubSection
                    Else
                        Throw New Exception("Syntax file error. Unexpected end of subsection. Syntax file line #" & Generic.TrimStr(fil.NumberOfLastLineRead) & " '" & sLine & "'")
                    End If

                Case "LOGICAL"
                    curObj = AddMember(New CLogical, fil.NumberOfLastLineRead, objCurrentSubSection)

                Case "REAL"
                    curObj = AddMember(New CTextMember() With {.Style = CTextMemberStyle.gnFLOAT}, fil.NumberOfLastLineRead, objCurrentSubSection)

                Case "INTEGER"
                    curObj = AddMember(New CTextMember() With {.Style = CTextMemberStyle.gnINTEGER}, fil.NumberOfLastLineRead, objCurrentSubSection)

                Case "OPTION"
                    curObj = AddMember(New COption, fil.NumberOfLastLineRead, objCurrentSubSection)

                Case "ENUMERATION"
                    ' Retired keywords are rejected with the replacement to use and the line
                    ' number.
                    Throw New Exception("Replace ENUMERATION member with OPTION. Syntax file line #" & Generic.TrimStr(fil.NumberOfLastLineRead) & " '" & sLine & "'")

                Case "DATETIME"
                    curObj = AddMember(New CDateTime, fil.NumberOfLastLineRead, objCurrentSubSection)
                Case "FILEPATH"
                    curObj = AddMember(New CTextMember() With {.Style = CTextMemberStyle.gnFILE_PATH}, fil.NumberOfLastLineRead, objCurrentSubSection)

                Case "DIRECTORYPATH"
                    curObj = AddMember(New CTextMember() With {.Style = CTextMemberStyle.gnDIRECTORY_PATH}, fil.NumberOfLastLineRead, objCurrentSubSection)

                Case "NONDISPLAY"
                    curObj = AddMember(New CNonDisplay, fil.NumberOfLastLineRead, objCurrentSubSection)

                Case "FREETEXT"
                    curObj = AddMember(New CTextMember() With {.Style = CTextMemberStyle.gnFREE_TEXT}, fil.NumberOfLastLineRead, objCurrentSubSection)

                Case "ARRAY"
                    curObj = AddMember(New CArray, fil.NumberOfLastLineRead, objCurrentSubSection)

                Case "GRID"
                    curObj = AddMember(New CGrid, fil.NumberOfLastLineRead, objCurrentSubSection)

                Case "DIVIDER"
                    curObj = AddMember(New CDivider, fil.NumberOfLastLineRead, objCurrentSubSection)

                Case "REALARRAY"
                    Throw New Exception("Replace REALARRAY member with ARRAY and Begin RealColumn. Syntax file line #" & Generic.TrimStr(fil.NumberOfLastLineRead) & " '" & sLine & "'")

                Case "STRINGARRAY"
                    Throw New Exception("Replace STRINGARRAY member with ARRAY and Begin FreeColumn. Syntax file line #" & Generic.TrimStr(fil.NumberOfLastLineRead) & " '" & sLine & "'")

                Case "STRINGENUMARRAY"
                    Throw New Exception("Replace STRINGENUMARRAY member with ARRAY and Begin FreeColumn and Begin OptionColumn. Syntax file line #" & Generic.TrimStr(fil.NumberOfLastLineRead) & " '" & sLine & "'")

                ' Both the child-object stack and the subsection nesting must be closed here,
                ' otherwise the section is reported as malformed.
                Case "ENDSECTION", "END SECTION" ' Normal end of section
                    If stkPreviousParent.Count <> 0 Then
                        Throw New Exception("Syntax file error. Missing 'End'? Unexpected end of section while in a child object definition. Syntax file line #" & Generic.TrimStr(fil.NumberOfLastLineRead) & " '" & sLine & "'")
                    End If
                    If objCurrentSubSection IsNot Nothing Then
                        Throw New Exception("Syntax file error. Missing 'End SubSection'? Unexpected end of section while in a subsection definition. Syntax file line #" & Generic.TrimStr(fil.NumberOfLastLineRead) & " '" & If(sLine, ""))
                    End If
                    ' The free-text member is appended after all parsed members, so it is laid
                    ' out, read and written last. It takes the section's own line number.
                    If Me.FreeText Then
                        mFreeText = CType(AddMember(New CFreeMultiLineText(), SyntaxFileLineNumber, objCurrentSubSection), CFreeMultiLineText)
                        With mFreeText
                            .Caption = FreeTextCaption
                            .Tag = FreeTextTag
                            If FreeTextTooltip <> "" Then
                                .Tooltip = FreeTextTooltip
                            End If
                            ' Replaces the provisional "Member_n" ID that AddMember assigned.
                            .ID = Me.Keyword & "Text"
                        End With
                    End If
                    Exit Do
                Case Else
                    ' Any other line starting with BEGIN opens a child object, for example a
                    ' column inside an ARRAY. The exact-match cases above catch the subsection and
                    ' section forms first.
                    If UCase(Left(sLine, Len("begin"))) = "BEGIN" Then
                        ' Starting to define a child object
                        Dim objChildCreator As IParent = TryCast(curObj, IParent)
                        If objChildCreator Is Nothing Then
                            Throw New Exception("Syntax file error. BEGIN is not allowed in this object type. Syntax file line #" & Generic.TrimStr(fil.NumberOfLastLineRead) & " '" & sLine & "'")
                        End If

                        ' The parent is pushed before the child is created, so the matching END
                        ' pops back to it. Creation errors are rethrown with the syntax line
                        ' number added.
                        stkPreviousParent.Push(curObj)
                        Try
                            curObj = objChildCreator.CreateChildObject(sLine)
                        Catch ex As Exception
                            Trace.WriteLine("Exception " & ex.ToString)
                            Throw New Exception(ex.Message & vbCrLf & "Syntax file line #" & Generic.TrimStr(fil.NumberOfLastLineRead) & " '" & sLine & "'")
                        End Try

                    ElseIf UCase(Left(sLine, Len("END"))) = "END" Then
                        ' The current object has been completely defined
                        If stkPreviousParent.Count = 0 Then
                            Throw New Exception("Syntax file error. END without matching BEGIN. Syntax file line #" & Generic.TrimStr(fil.NumberOfLastLineRead) & " '" & sLine & "'")
                        End If
                        curObj = stkPreviousParent.Pop()
                    Else
                        ' Property lines go to whichever object is current: the section, the
                        ' latest member, or an open child object.
                        QUAD.ReadSyntaxFile_PropertyValueLine(sLine, curObj, fil)
                    End If
            End Select
        Loop
        ' Keeps the raw text from the section start up to, but not including, the EndSection line.
        Me.SyntaxLines = String.Join(vbCrLf, fil.GetLines(nParentStackLineNumber, fil.NumberOfLastLineRead - 1))
    End Sub

    ''' <summary>
    ''' Gives each member a provisional ID from its position, so the third member added becomes
    ''' "Member_3", and marks the ID as not taken from the syntax file. It returns the member so the
    ''' caller can make it curObj.
    ''' </summary>
    Private Function AddMember(ByVal objMember As CSectionMember, ByVal nSyntaxFileLineNumber As Integer, ByVal subSection As CSubSection) As CSectionMember
        objMember.ParentSection = Me
        mcolMembers.Add(objMember)
        objMember.ID = "Member_" & Generic.TrimStr(mcolMembers.Count)
        objMember.IDSpecifiedInSyntaxFile = False
        objMember.SyntaxFileLineNumber = nSyntaxFileLineNumber
        objMember.ParentSubSection = subSection
        Return objMember
    End Function

    ''' <summary>
    ''' True if the section flag or any member is dirty. Setting False clears only the section flag,
    ''' not the members.
    ''' </summary>
    Public Property IsDirty As Boolean
        Set(value As Boolean)
            mbDirty = value
        End Set
        Get
            If mbDirty Then Return True
            For Each objMember As CSectionMember In mcolMembers
                If objMember.IsDirty Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' An absent AlwaysOn section fails first, with ctr set to Nothing. Otherwise the first invalid
    ''' member's message and control are returned. On success both outputs are cleared. Members are
    ''' checked whether or not the section is switched on.
    ''' </summary>
    Public Function IsValid(ByRef sMessage As String, ByRef ctr As Control) As Boolean
        Dim sMemberMessage As String = Nothing
        sMessage = ""
        If AlwaysOn = True And AppearedInFile = False Then
            sMessage = "Section " & Keyword & " did not appear in data file, but is compulsory (AlwaysOn)"
            ctr = Nothing
            Return False
        End If
        For Each objMember As CSectionMember In mcolMembers
            If Not objMember.IsValid(sMemberMessage, ctr) Then
                sMessage = sMemberMessage
                Return False
            End If
        Next
        ctr = Nothing
        sMessage = ""
        Return True
    End Function

    Public Sub EnsureControlOnScreen(ByVal ctr As Control)
        ' Only works for controls inside mPanel, which is the auto-scrolling container.
        mPanel.ScrollControlIntoView(ctr)
    End Sub

    ' this just calls the ParentDataFileContents routine to display this section
    Public Sub ViewSection()
        ParentDataFileContents.ViewSection(Me)
    End Sub

    Public Sub ViewControl(ByVal ctr As Control)
        ParentDataFileContents.ViewControl(Me, ctr)
    End Sub
    Public Sub SetTooltipForControl(ByVal ctr As Control, ByVal tooltipText As String)
        ParentDataFileContents.SetTooltipForControl(ctr, tooltipText)
    End Sub

    ' Data file reading
    Public Sub ReadDataFromFile(ByVal file As CAbstractTextFile)
        If Me.ParentDataFileContents.WriteSectionKeyword Then
            Dim sLine As String = file.ReadNextLine
            If StrComp(Me.Keyword, sLine, CompareMethod.Text) <> 0 Then
                Generic.InternalError("Expected keyword " & Me.Keyword & " in file")
            End If
        End If
        AppearedInFile = True
        ' Check the redundantness
        If (Me.RedundantNonDisplayLogical <> "" Or Me.ParentDataFileContents.WriteAllData) And Me.ParentDataFileContents.WriteSectionKeyword Then
            Dim sLine As String = file.ReadNextLine
            Select Case UCase(sLine)
                Case "Y"
                    mchk.CheckState = CheckState.Checked
                    Exit Select
                Case "N"
                    mchk.CheckState = CheckState.Unchecked
                    If Me.AlwaysOn Then Generic.InternalError("AlwaysOn section cannot be turned off in data file " & Keyword)
                Case Else
                    Generic.InternalError("Expected y/n for Logical " & Me.RedundantNonDisplayLogical & " in section " & Me.Keyword)
            End Select
        Else
            Me.mchk.CheckState = CheckState.Checked
        End If
        ' Cleared only after the check state is set, because a state change made through the
        ' handler sets mbDirty.
        mbDirty = False
        For Each objMember As CSectionMember In mcolMembers
            ' Runs before each member reads, so the enabled state reflects the members read so
            ' far.
            Me.TriggerEnable()
            objMember.ReadDataFromFile(file)
        Next
    End Sub

    ' Run through here after all the data for all sections has been read in from the data file
    Public Sub OnReadDataFromFileComplete()
        For Each objMember As CSectionMember In mcolMembers
            objMember.ReadDataFromFileComplete()
        Next
    End Sub

    Public Sub ResetData()
        ResetData(True)
    End Sub
    ''' <summary>
    ''' The checkbox change is suppressed so the parent hears about it only when bNotifyParent is
    ''' True. The section is then marked present and clean, and every member is reset.
    ''' </summary>
    Public Sub ResetData(ByVal bNotifyParent As Boolean)
        mbSuppressCheckboxCheckStateChanged = True
        If AlwaysOn Or [Default] Then
            mchk.CheckState = CheckState.Checked
        Else
            mchk.CheckState = CheckState.Unchecked
        End If
        mbSuppressCheckboxCheckStateChanged = False
        If bNotifyParent Then Me.ParentDataFileContents.NotifySectionStateChanged(Me)
        AppearedInFile = True
        mbDirty = False
        For Each objMember As CSectionMember In mcolMembers
            objMember.ResetData()
        Next
    End Sub

    ' Write data from each member to the data file
    Public Sub WriteDataToFile(ByVal file As CAbstractTextFile)
        mbDirty = False
        If Me.ParentDataFileContents.WriteAllData OrElse mchk.CheckState = CheckState.Checked Then
            file.AddLine(" ")
            If Me.ParentDataFileContents.WriteSectionKeyword Then
                file.AddLine(Me.Keyword)
                If Me.RedundantNonDisplayLogical <> "" Or Me.ParentDataFileContents.WriteAllData Then
                    Select Case mchk.CheckState
                        Case CheckState.Unchecked
                            file.AddLine("N")
                        Case CheckState.Checked
                            file.AddLine("Y")
                        Case Else
                            Generic.InternalError("Section '" & Me.Keyword & "' mchk checkbox CheckState unrecognised")
                    End Select
                End If
            End If
            For Each objMember As CSectionMember In mcolMembers
                objMember.WriteDataToFile(file)
            Next
        End If
    End Sub

    ''' <summary>
    ''' When the section is off, every member is disabled. When it is on, each member gets the full
    ''' member list to work out its own state. The guard flag blocks re-entry while the loop runs.
    ''' </summary>
    Public Sub TriggerEnable()
        If mbSuppressTriggerEnable Then
            Trace.WriteLine("Section(" & Me.Keyword & ") TriggerEnable suppressed")
            Exit Sub
        End If
        mbSuppressTriggerEnable = True
        If mchk.CheckState <> CheckState.Checked Then
            ' disable all members
            For Each objMember As CSectionMember In mcolMembers
                objMember.Enabled = False
            Next
        Else
            For Each objMember As CSectionMember In mcolMembers
                objMember.Update(mcolMembers, Nothing)
            Next
        End If
        mbSuppressTriggerEnable = False
    End Sub

    ''' <summary>
    ''' True only when the section holds exactly one member and that member is a CArray;
    ''' CreateControls then omits the end bar.
    ''' </summary>
    Public Function IsSingleArraySection() As Boolean
        Dim bSingleArray As Boolean = False
        If mcolMembers.Count = 1 AndAlso TypeOf mcolMembers(0) Is CArray Then
            bSingleArray = True
        End If
        Return bSingleArray
    End Function

    ''' <summary>
    ''' Builds the body and title panels. Members are placed top to bottom from y=5, and each
    ''' member's CreateControls gets the running y and the shared column-two left nMinimumLeft,
    ''' which the code then uses for what follows. A second pass aligns column two once every member
    ''' has been placed, and TriggerEnable then sets the initial enabled state.
    ''' </summary>
    Public Sub CreateControls(container As Control, titleContainer As Control)

        ' Add this section's panel to the specified container
        container.Controls.Add(mPanel)
        mPanel.BorderStyle = BorderStyle.FixedSingle
        mPanel.AutoScroll = True
        mPanel.Visible = False
        mPanel.Location = New Point(0, 0)
        mPanel.Size = New Size(container.Width, container.Height)
        mPanel.Dock = DockStyle.Fill
        ' Layout is suspended while members are added and resumed at the end of this method.
        mPanel.SuspendLayout()
        'Section Title PANEL
        titleContainer.Controls.Add(mTitlePanel)
        mTitlePanel.BorderStyle = BorderStyle.FixedSingle
        mTitlePanel.AutoScroll = False
        mTitlePanel.Visible = False
        mTitlePanel.Location = New Point(0, 0)
        mTitlePanel.Size = New Size(titleContainer.Width, titleContainer.Height)

        mTitlePanel.Dock = DockStyle.Fill
        mTitlePanel.BackColor = SystemColors.ActiveCaption
        mTitlePanel.ForeColor = SystemColors.ActiveCaptionText
        mTitlePanel.SuspendLayout()

        ' create controls to represent each member
        ' - keep track of y and also minimum width
        Dim y As Integer = 5
        Dim sectionTitleFont As Font = GetFontFromINI("Appearance", "SectionTitleFontSizeIncrement", "SectionTitleItalic", "SectionTitleBold", "SectionTitleUnderline", 4, False, True, False)
        ' For example, a 12-point title font gives a title height of 12*2+12 = 36.
        TitleHeight = CInt(sectionTitleFont.Size * 2 + 12)

        ' Switchable sections show the checkbox as their title. AlwaysOn sections show a label, or
        ' no title at all, with TitleHeight 0.
        If Not AlwaysOn Then
            mTitlePanel.Controls.Add(mchk)
            mchk.Top = y
            mchk.Left = 5
            If CheckboxCaption <> "" Then
                mchk.Text = CheckboxCaption
            Else
                mchk.Text = TreeCaption
            End If
            mchk.Tag = CheckboxTag
            mchk.Font = sectionTitleFont
            mchk.AutoSize = True
            If CheckboxTooltip <> "" Then
                Me.ParentDataFileContents.SetTooltipForControl(mchk, CheckboxTooltip)
            End If
        Else
            If ShowSectionCaption Then
                ' Add a title for the section
                Dim lblSectionTitle As New Label
                lblSectionTitle.AutoSize = True
                If SectionCaption <> "" Then
                    lblSectionTitle.Text = SectionCaption
                Else
                    lblSectionTitle.Text = TreeCaption
                End If
                lblSectionTitle.Visible = True
                mTitlePanel.Controls.Add(lblSectionTitle)
                lblSectionTitle.Top = y
                lblSectionTitle.Left = 5
                lblSectionTitle.Font = sectionTitleFont
            Else
                TitleHeight = 0
            End If
        End If

        ' Starting left edge for column two; members and subsections share it so it ends at the
        ' widest need.
        Dim nMinimumLeft As Integer = 130
        Dim prevMember As CSectionMember = Nothing
        For Each objMember As CSectionMember In mcolMembers
            ' On leaving nested subsections, y grows 10 for each level dropped. A member at top
            ' level after a level-2 member gets y += 20.
            If Not prevMember Is Nothing AndAlso Not prevMember.ParentSubSection Is Nothing Then
                ' bump back to default left of members not in subsection
                If objMember.ParentSubSection Is Nothing Then
                    y += prevMember.ParentSubSection.Level * 10
                ElseIf prevMember.ParentSubSection.Level > objMember.ParentSubSection.Level Then
                    y += (prevMember.ParentSubSection.Level - objMember.ParentSubSection.Level) * 10
                End If
            End If
            If objMember.ParentSubSection Is Nothing Then
                ' Create control to represent this member
                objMember.CreateControls(mPanel, y, nMinimumLeft)
            Else
                ' Member controls live in the subsection's own panel, so y and the left edge are
                ' made relative to that panel for the call and turned back to section coordinates
                ' afterwards.
                y -= objMember.ParentSubSection.AbsoluteTop
                nMinimumLeft -= objMember.ParentSubSection.AbsoluteLeft
                objMember.CreateControls(objMember.ParentSubSection.ContainerPanel, y, nMinimumLeft)
                nMinimumLeft += objMember.ParentSubSection.AbsoluteLeft
                y += objMember.ParentSubSection.AbsoluteTop
                ' Adjust the padding of all parent subsections as necessary
                Dim objParentSubSection As CSubSection
                objParentSubSection = objMember.ParentSubSection
                While Not objParentSubSection Is Nothing
                    ' Each ancestor's height becomes y relative to its own top, plus 10 for each
                    ' level between it and the member's subsection. For a member in a level-2
                    ' subsection, its level-1 parent gets an extra 10.
                    objParentSubSection.SubSectionHeight = y - objParentSubSection.AbsoluteTop + (objMember.ParentSubSection.Level - objParentSubSection.Level) * 10
                    objParentSubSection = objParentSubSection.ParentSubSection

                End While
            End If
            prevMember = objMember
        Next
        ' A spacer bar closes the section unless it ends in free text or is a single array.
        If Not FreeText And Not IsSingleArraySection() Then
            Dim lin As New PictureBox
            mPanel.Controls.Add(lin)
            lin.Left = 5
            ' add bars to indicate start and end of section
            If Not prevMember Is Nothing AndAlso prevMember.ParentSubSection Is Nothing Then
                lin.Top = y - 5 + 1
                lin.Height = 4
            Else
                lin.Top = y
                lin.Height = 5
            End If
            lin.Width = nMinimumLeft
            lin.Visible = True
            ' The bar takes the panel's colour, so it gives spacing and width without a visible
            ' line.
            lin.BackColor = mPanel.BackColor
        End If
        ' Runs after nMinimumLeft is final. Subsection members get it made relative to their
        ' panel, and each subsection is told the width its horizontal scrollbar needs.
        For Each objMember As CSectionMember In mcolMembers
            Dim nWidthForHorizontalScrollbar As Integer = 0
            ' Make all column twos line up on the left side
            If objMember.ParentSubSection Is Nothing Then
                objMember.AdjustColumnTwoLeft(nMinimumLeft, nWidthForHorizontalScrollbar)
            Else
                objMember.AdjustColumnTwoLeft(nMinimumLeft - objMember.ParentSubSection.AbsoluteLeft, nWidthForHorizontalScrollbar)
                objMember.ParentSubSection.SetWidthForHorizontalScrollbar(nWidthForHorizontalScrollbar)
            End If
        Next
        mPanel.ResumeLayout()
        mTitlePanel.ResumeLayout()
        Me.TriggerEnable()
    End Sub

    ''' <summary>
    ''' Only user or external changes reach SwitchedOn; changes made in code raise the suppress flag
    ''' first.
    ''' </summary>
    Private Sub mchk_CheckStateChanged(sender As Object, e As EventArgs) Handles mchk.CheckStateChanged
        If Not mbSuppressCheckboxCheckStateChanged Then
            Trace.WriteLine("mchk_CheckStateChanged for section " & Me.TreeCaption)
            Me.SwitchedOn = (mchk.CheckState = CheckState.Checked)
        End If
    End Sub

    ''' <summary>
    ''' Members finish first, then an AlwaysOn section with no caption takes TreeCaption. A
    ''' repeating section must have an ID member that is a CTextMember, which is stored so its
    ''' changes are tracked.
    ''' </summary>
    Public Sub OnSyntaxFileReadComplete()
        For Each objMember As CSectionMember In mcolMembers
            objMember.OnSyntaxFileReadComplete()
        Next
        If Me.AlwaysOn AndAlso Me.SectionCaption = "" Then
            Me.SectionCaption = Me.TreeCaption
        End If
        If Me.Repeating Then
            Dim objIDMember As CSectionMember = Me.mcolMembers.Find(Function(ele) ele.IsSectionID)
            If objIDMember Is Nothing Or Not TypeOf objIDMember Is CTextMember Then
                Throw New Exception("Syntax file error. A Repeating Section must have a FreeText member with IsSectionID=True. Syntax file line number #" & Generic.TrimStr(Me.SyntaxFileLineNumber))
            End If
            mobjRepeatingIDTextMember = DirectCast(objIDMember, CTextMember)
        End If
    End Sub

    ''' <summary>
    ''' Forwards ID edits to this section's listeners and to the manager, which must be set for any
    ''' repeating section that can change its ID.
    ''' </summary>
    Private Sub mobjRepeatingIDMember_StringValueChanged(sOldValue As String, sNewValue As String) Handles mobjRepeatingIDTextMember.StringValueChanged
        RaiseEvent RepeatingIDChanged(sNewValue)
        ParentRepeatingSectionManager.OnRepeatingIDMemberStringValueChanged(sOldValue, sNewValue)
    End Sub

End Class
