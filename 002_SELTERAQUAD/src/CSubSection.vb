' Builds a grouping area on the form: a base panel holding a container panel for child members, an
' optional caption label or checkbox, and, when Borders is on, four 1-pixel panels drawn as a
' frame. Subsections nest through ParentSubSection, from which each one takes its Level, its
' absolute position and, unless set, its Borders value; Level then picks the caption font. With
' Checkbox on, the checkbox state is the subsection's boolean value, saved and read back as a Y or
' N line and offered to enable triggers; without it the value is always True and nothing is
' stored. Right edges of content are passed up the parent chain to a 1-pixel panel in the
' top-level container, which is widened to the furthest edge.
Option Strict On
Option Explicit On

''' <summary>
''' Subsection: contains controls and other subsections
''' 
''' A subsection will be represented by:
''' - A container panel, inside which other controls will be placed
''' - 4 panels acting as borders (if Borders is set)
''' which will be moved around according to the size of the subsection content
''' </summary>
Public Class CSubSection
    Inherits CSectionMember
    Implements IEnableTrigger

    Public Property Caption As String 'cannot be used to set the value of anything; no default control variable
    Public Property Tag As String         'cannot be used to set the value of anything; no default control variable
    Public Property ToolTip As String
    Public Property Checkbox As Boolean
    ''' <summary>
    ''' Falls back along the parent chain, so an unset child under a parent set to False has no
    ''' borders; an unset top-level subsection defaults to True.
    ''' </summary>
    Public Property Borders As Boolean
        Get
            'unless explicitly given a value for Borders, take this value from the parent
            If (mBorderSet) Then
                Return (mBorders)
            ElseIf (ParentSubSection IsNot Nothing) Then
                Return (ParentSubSection).Borders
            Else
                Return (True)
            End If
        End Get
        Set(value As Boolean)
            mBorderSet = True
            mBorders = value
        End Set
    End Property
    Public Property [Default] As Boolean = False

    Friend Property Level As Integer
    Friend Property ContainerPanel As New Panel
    Friend Property AbsoluteTop As Integer 'top of the subsection relative to top of QuestionForm (not to the element that contains this subsection)
    Friend Property AbsoluteLeft As Integer

    ''' <summary>
    ''' Replaces the 20 px placeholder height from CreateControls; the side lines start at y = 5, so
    ''' a height of 100 makes them 95 px tall, ending at the bottom, and places the bottom line at
    ''' 99.
    ''' </summary>
    Friend WriteOnly Property SubSectionHeight As Integer
        Set(value As Integer)
            ContainerPanel.Height = value
            mBasePanel.Height = value
            If (Borders) Then
                mLeftBorder.Height = value - 5
                mRightBorder.Height = value - 5
                mBottomBorder.Top = value - 1
            End If
        End Set
    End Property

    Friend Property SwitchedOn As Boolean
        Get
            Return CurrentBooleanValue
        End Get
        Set(value As Boolean)
            CurrentBooleanValue = value
        End Set
    End Property

    ''' <summary>
    ''' Without a checkbox the subsection always counts as switched on and the setter does nothing,
    ''' so ResetData and file reading leave it unchanged.
    ''' </summary>
    Public Overrides Property CurrentBooleanValue As Boolean
        Get
            If (Checkbox = False) Then
                Return True
            Else
                Return (mchk.CheckState = CheckState.Checked)
            End If
        End Get
        Set(value As Boolean)
            If (Checkbox) Then
                If (value = True) Then
                    mchk.CheckState = CheckState.Checked
                Else
                    mchk.CheckState = CheckState.Unchecked
                End If
            End If
        End Set
    End Property

    Private WithEvents mchk As New CheckBox
    Private mLabel As New Label

    Private mBorderSet As Boolean = False
    Private mBorders As Boolean
    Private mBasePanel As New Panel 'used mainly to have a set width for self and all controls inside of it
    Private mTopBorder As New Panel
    Private mBottomBorder As New Panel
    Private mLeftBorder As New Panel
    Private mRightBorder As New Panel
    Private mPanelForHorizontalScrollbar As New Panel

    Const BORDER_INDENT As Integer = 12, CAPTION_INDENT As Integer = 0

    Public Sub SetWidthForHorizontalScrollbar(nRight As Integer)
        Dim nRightAbsolute As Integer

        ' Converts a right edge into the parent's coordinates by adding this subsection's left
        ' offset within the parent and, with borders, the 12 px indent, then passes it up toward
        ' the top-level subsection, which takes it in form coordinates.
        nRightAbsolute = nRight
        ' Example: a bordered top-level parent has AbsoluteLeft 17 and its bordered child 34; a
        ' child edge of 100 becomes 100 + 34 − 17 + 12 = 129 in the parent, which turns it into
        ' 129 + 17 + 12 = 158 and uses that as the panel width if it is wider.
        nRightAbsolute = nRightAbsolute + AbsoluteLeft
        If (ParentSubSection IsNot Nothing) Then
            nRightAbsolute = nRightAbsolute - ParentSubSection.AbsoluteLeft
        End If
        If (Borders) Then
            nRightAbsolute = nRightAbsolute + BORDER_INDENT
        End If
        If (ParentSubSection IsNot Nothing) Then
            ParentSubSection.SetWidthForHorizontalScrollbar(nRightAbsolute)
        Else
            ' Only widens, so a narrower report leaves the width set by an earlier, wider one.
            mPanelForHorizontalScrollbar.Width = Math.Max(mPanelForHorizontalScrollbar.Width, nRightAbsolute)
        End If
    End Sub

    Public Overrides Sub CreateControls(container As Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)
        ' Top-level positions are measured from the form container; a nested one adds the parent's
        ' AbsoluteTop because nTop is then relative to the parent's content. Each level shifts
        ' right by 5 px, plus 12 with borders.
        If (ParentSubSection Is Nothing) Then
            AbsoluteTop = nTop
            If (Borders) Then
                AbsoluteLeft = 5 + BORDER_INDENT
            Else
                AbsoluteLeft = 5
            End If
        Else
            AbsoluteTop = ParentSubSection.AbsoluteTop + nTop
            If (Borders) Then
                AbsoluteLeft = ParentSubSection.AbsoluteLeft + 5 + BORDER_INDENT
            Else
                AbsoluteLeft = ParentSubSection.AbsoluteLeft + 5
            End If
        End If
        ContainerPanel.Tag = Tag
        If (ParentSubSection IsNot Nothing) Then
            Level = ParentSubSection.Level + 1
        Else
            Level = 1
        End If

        ' 20 px is only a starting height; SubSectionHeight later stretches the panels and borders
        ' to fit the content.
        mBasePanel.Height = 20
        ContainerPanel.Height = 20
        mBasePanel.Left = 5
        ' The top level sizes from the container's client area and inner levels from the parent's
        ' full width; for a bordered top level in a 600 px client area the base panel is 600 − 10
        ' − 5 = 585 wide, and the container panel is 573 wide starting at x = 12.
        If (Level = 1) Then
            mBasePanel.Width = container.ClientSize.Width - BasePanelRightMargin() - 5
        Else
            mBasePanel.Width = container.Width - 5 - BasePanelRightMargin()
        End If
        If (Borders) Then
            ContainerPanel.Left = BORDER_INDENT
            ContainerPanel.Width = mBasePanel.Width - BORDER_INDENT
        Else
            ContainerPanel.Left = 0
            ContainerPanel.Width = mBasePanel.Width
        End If
        mBasePanel.Top = nTop
        mBasePanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        mBasePanel.Visible = True
        ContainerPanel.Top = 0
        ContainerPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ContainerPanel.Visible = True
        container.Controls.Add(mBasePanel)
        mBasePanel.Controls.Add(ContainerPanel)
        ' The caller's next member is placed below the 20 px placeholder plus a 5 px gap.
        nTop = nTop + ContainerPanel.Height + 5

        ' A 1×1 panel sent to the back; SetWidthForHorizontalScrollbar only widens it, so it marks
        ' the rightmost content edge without covering anything.
        mPanelForHorizontalScrollbar.Height = 1
        mPanelForHorizontalScrollbar.Left = 0
        mPanelForHorizontalScrollbar.Width = 1
        container.Controls.Add(mPanelForHorizontalScrollbar)
        mPanelForHorizontalScrollbar.SendToBack()

        If (Borders) Then
            With mTopBorder
                .Width = mBasePanel.Width
                .Top = 5
                .Left = 0
                .Height = 1
                .BackColor = SystemColors.ActiveBorder
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            End With
            mBasePanel.Controls.Add(mTopBorder)

            With mLeftBorder
                .Width = 1
                .Top = 5
                .Left = 0
                .Height = mBasePanel.Height - 5
                .BackColor = SystemColors.ActiveBorder
            End With
            mBasePanel.Controls.Add(mLeftBorder)

            With mRightBorder
                .Width = 1
                .Top = 5
                ' Anchored to the right so the right line follows the base panel when the form is
                ' resized.
                .Left = mBasePanel.Width - 1
                .Height = mBasePanel.Height - 5
                .BackColor = SystemColors.ActiveBorder
                .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
            End With
            mBasePanel.Controls.Add(mRightBorder)

            With mBottomBorder
                .Width = mBasePanel.Width
                .Top = mBasePanel.Height
                .Left = 0
                .Height = 1
                .BackColor = SystemColors.ActiveBorder
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            End With
            mBasePanel.Controls.Add(mBottomBorder)

            ' Brought in front of the container panel so child controls cannot hide the frame
            ' lines.
            mTopBorder.BringToFront()
            mBottomBorder.BringToFront()
            mRightBorder.BringToFront()
            mLeftBorder.BringToFront()
        End If

        Dim fontControl As Font
        fontControl = GetLevelFont()

        If (Checkbox) Then
            mchk.AutoSize = True
            mchk.Text = Caption
            mchk.Font = fontControl
            mchk.Tag = Tag
            If (ToolTip <> "") Then
                ParentSection.SetTooltipForControl(mchk, ToolTip)
            End If
            mchk.Visible = True
            ' Added after the borders and brought to the front, so the checkbox sits over the top
            ' line at x = 12 like a frame caption.
            mBasePanel.Controls.Add(mchk)
            mchk.BringToFront()
            If (Borders = True) Then
                mchk.Left = BORDER_INDENT
            Else
                mchk.Left = 0
            End If
            If (Caption = "") Then
                mchk.Top = 0
            Else
                ' Centres the checkbox on a 15 px band at the top, clamped at −5: a 17 px checkbox
                ' gets CInt(−1) = −1, and a 31 px one gets −8, clamped to −5.
                mchk.Top = Math.Max(CInt((15 - mchk.Height) / 2), -5)
            End If
        Else
            If (Caption <> "") Then
                mLabel.AutoSize = True
                mLabel.Text = Caption
                mLabel.Visible = True
                mBasePanel.Controls.Add(mLabel)
                mLabel.BringToFront()
                mLabel.Font = fontControl
                If (Borders = True) Then
                    mLabel.Left = BORDER_INDENT
                Else
                    mLabel.Left = 0
                End If
                ' Same centring against the 12 px indent: a 13 px label gives CInt(−0.5), which
                ' rounds to 0, and a 20 px label gives −4.
                mLabel.Top = Math.Max(CInt((BORDER_INDENT - mLabel.Height) / 2), -5)
            End If
        End If
    End Sub

    Public Overrides Sub AdjustColumnTwoLeft(nColumnTwoLeft As Integer, ByRef nWidthForHorizontalScrollbar As Integer)
        ' Nothing is moved to the shared column; only a checkbox caption reports its right edge
        ' for the scroll extent.
        If (Checkbox) Then
            nWidthForHorizontalScrollbar = mchk.Right
            SetWidthForHorizontalScrollbar(mchk.Right)
        End If
    End Sub

    Friend Function BasePanelRightMargin() As Integer
        If (Borders) Then
            Return (10)
        Else
            Return (0)
        End If
    End Function

    Private Function GetLevelFont() As Font
        Dim fontControl As Font
        Dim nFontSizeIncrement As Integer = 0
        Dim bItalic As Boolean = False
        Dim bBold As Boolean = False
        Dim bUnderline As Boolean = False

        ' Level 1 defaults to bold with a size increment of 2, level 2 to bold, and deeper levels
        ' to plain; these defaults go to GetFontFromINI with the key names and a section named for
        ' the level, for example "SubSection_Level2_Appearance".
        Select Case Level
            Case 1
                nFontSizeIncrement = 2
                bBold = True
            Case 2
                bBold = True
            Case Else
                'leave defaults
        End Select

        fontControl = GetFontFromINI("SubSection_Level" & Level & "_Appearance", _
            "FontSizeIncrement", "Italic", "Bold", "Underline", _
            nFontSizeIncrement, bItalic, bBold, bUnderline)
        Return (fontControl)
    End Function

    Private Sub mchk_CheckStateChanged(sender As Object, e As EventArgs) Handles mchk.CheckStateChanged
        IsDirty = True
        ' Assigning the same state back leaves CheckState unchanged, so the handler does not run
        ' again; TriggerEnable is then called as in the CDateTime change handlers.
        SwitchedOn = (mchk.CheckState = CheckState.Checked)
        ParentSection.TriggerEnable()
    End Sub

    '(for yes-no subsections: read one line from the file, check if it contains Y or N, and decide if the subsection is on or off)
    Protected Overrides Sub OnReadDataFromFile(ByVal file As CAbstractTextFile)
        Dim s As String

        ' Only checkbox subsections consume a line, matching OnWriteDataToFile, which writes one
        ' only for them, so the file position stays aligned for the next member. The input is
        ' upper-cased, so "y" counts as Y.
        If (Checkbox) Then
            ' read "Y" or "N"
            s = UCase(file.ReadNextLine())
            If (s = "Y") Then
                CurrentBooleanValue = True
            ElseIf (s = "N") Then
                CurrentBooleanValue = False
            Else
                InternalError("Expected y/n for SubSection " & [ID])
            End If
        End If
    End Sub

    Public Overrides Sub ResetData()
        ' IsDirty is cleared after the assignment because changing the checkbox state runs
        ' mchk_CheckStateChanged, which sets it.
        CurrentBooleanValue = [Default]
        IsDirty = False
    End Sub

    'called on submit
    Protected Overrides Sub OnWriteDataToFile(ByVal file As CAbstractTextFile)
        If (Checkbox) Then
            If (CurrentBooleanValue = True) Then
                file.AddLine("Y")
            Else
                file.AddLine("N")
            End If
        End If
    End Sub

    Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As Control) As Boolean
        'sub-section validity depends on the individual controls contained in the QuestionForm, not on the subsection itself
        Return (True)
    End Function

    Private Function IEnableTrigger_CurrentValue() As String Implements IEnableTrigger.CurrentValue
        ' Without a checkbox this always reports the string for True.
        Return (CExpressionToken.BooleanToString(CurrentBooleanValue))
    End Function

    Private Function IEnableTrigger_ID() As String Implements IEnableTrigger.ID
        Return [ID]
    End Function

    Protected Overrides Sub OnSetEnabled(newEnabled As Boolean)
        ' If the panel has check box, enable or disable it (Subsection outer part)
        If (Checkbox = True) Then
            mchk.Enabled = Enabled
        End If

        ' If the panel has label, enable or disable it (Subsection outer part)
        If (mLabel IsNot Nothing) Then
            mLabel.Enabled = Enabled
        End If

        ' Enable/disable control inside container panel (Subsection inner part)
        ContainerPanel.Enabled = Enabled

        ' Frame lines are drawn in ControlText while enabled and in ControlDark while disabled.
        If (Borders) Then
            If (Enabled) Then
                mTopBorder.BackColor = SystemColors.ControlText
                mBottomBorder.BackColor = SystemColors.ControlText
                mLeftBorder.BackColor = SystemColors.ControlText
                mRightBorder.BackColor = SystemColors.ControlText
            Else
                mTopBorder.BackColor = SystemColors.ControlDark
                mBottomBorder.BackColor = SystemColors.ControlDark
                mLeftBorder.BackColor = SystemColors.ControlDark
                mRightBorder.BackColor = SystemColors.ControlDark
            End If
        End If
    End Sub

End Class
