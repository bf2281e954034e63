' Builds one nested group box on a form: an outer base panel, an inner container panel that child
' members are placed into, optional one-pixel border strips, and a caption shown as a label or as
' a checkbox. CreateControls lays these out and advances the caller's running top. Position,
' border setting and nesting level come from the chain of parent subsections. When a checkbox is
' used, its state is the member's boolean value. That value is read and written as a Y/N line,
' reset to Default, exposed through IEnableTrigger, and on every change marks the member dirty and
' asks the parent section to re-evaluate enabling. Checkbox right edges are passed up the parent
' chain to widen a hidden 1-pixel panel in the top-level container.
Option Strict On
Option Explicit On

Public Class CSubSection
    Inherits CSectionMember
    Implements IEnableTrigger

    Private _Caption As String
    Public Property Caption() As String
        Get
            Caption = _Caption
        End Get
        Set(ByVal Value As String)
            _Caption = Value
        End Set
    End Property

    Private _Tag As String
    ' The tag is an old hack to work around a mistake in VB - clicking in a textbox inside
    ' a panel brings the panel to the front, preventing access to the textbox.  The solution
    ' is to use the tooltip tag of the parent panel to bring the relevant controls to the 
    ' front.  Since there is no tooltip property on a panel the tag property is used, 
    ' instead of the tooltip property reserved for the tooltip text.
    Public Property Tag() As String
        Get
            Tag = _Tag
        End Get
        Set(ByVal Value As String)
            _Tag = Value
        End Set
    End Property

    Private _ToolTip As String
    Public Property ToolTip() As String
        Get
            ToolTip = _ToolTip
        End Get
        Set(ByVal Value As String)
            _ToolTip = Value
        End Set
    End Property

    Private _Checkbox As Boolean
    Public Property Checkbox() As Boolean
        Get
            Checkbox = _Checkbox
        End Get
        Set(ByVal Value As Boolean)
            _Checkbox = Value
        End Set
    End Property

    ''' <summary>
    ''' An explicit value wins; otherwise the setting is inherited from the parent subsection, and a
    ''' top-level subsection defaults to bordered. For example, an unset child of a parent set to
    ''' False reports False.
    ''' </summary>
    Private mBorders As Boolean
    Public Property Borders() As Boolean
        Get
            If mBorderSet Then
                Borders = mBorders
            ElseIf Not (ParentSubSection Is Nothing) Then
                Borders = ParentSubSection.Borders
            Else
                Borders = True
            End If
        End Get
        Set(ByVal Value As Boolean)
            mBorderSet = True
            mBorders = Value
        End Set
    End Property

    Private _Default As Boolean = False
    Public Property [Default]() As Boolean
        Get
            [Default] = _Default
        End Get
        Set(ByVal Value As Boolean)
            _Default = Value
        End Set
    End Property

    Private _Level As Integer
    Friend Property Level() As Integer
        Get
            Level = _Level
        End Get
        Set(ByVal Value As Integer)
            _Level = Value
        End Set
    End Property

    Private _ContainerPanel As New Panel
    Friend Property ContainerPanel() As Panel
        Get
            ContainerPanel = _ContainerPanel
        End Get
        Set(ByVal Value As Panel)
            _ContainerPanel = Value
        End Set
    End Property

    Private _AbsoluteTop As Integer
    Friend Property AbsoluteTop() As Integer
        Get
            AbsoluteTop = _AbsoluteTop
        End Get
        Set(ByVal Value As Integer)
            _AbsoluteTop = Value
        End Set
    End Property

    Private _AbsoluteLeft As Integer
    Friend Property AbsoluteLeft() As Integer
        Get
            AbsoluteLeft = _AbsoluteLeft
        End Get
        Set(ByVal Value As Integer)
            _AbsoluteLeft = Value
        End Set
    End Property

    ''' <summary>
    ''' The border strips start at y=5, so the side strips are NewHeight-5 tall and the bottom strip
    ''' sits on the last pixel row. For example, 100 gives side strips spanning 5 to 100 and a
    ''' bottom strip at 99.
    ''' </summary>
    Friend WriteOnly Property SubSectionHeight() As Integer
        Set(ByVal NewHeight As Integer)
            ContainerPanel.Height = NewHeight
            mBasePanel.Height = NewHeight
            If Borders Then
                mLeftBorder.Height = NewHeight - 5
                mRightBorder.Height = NewHeight - 5
                mBottomBorder.Top = NewHeight - 1
            End If
        End Set
    End Property

    Friend Property SwitchedOn() As Boolean
        Get
            SwitchedOn = CurrentBooleanValue
        End Get
        Set(ByVal Value As Boolean)
            CurrentBooleanValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Without a checkbox the subsection always reads as switched on, and the setter does nothing,
    ''' so anything it enables stays enabled.
    ''' </summary>
    Public Overrides Property CurrentBooleanValue() As Boolean
        Get
            If Not Checkbox Then
                Return True
            Else
                Return mchk.CheckState = CheckState.Checked
            End If
        End Get
        Set(ByVal NewStatus As Boolean)
            If Checkbox Then
                If NewStatus Then
                    mchk.CheckState = CheckState.Checked
                Else
                    mchk.CheckState = CheckState.Unchecked
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Declared WithEvents so that mchk_CheckStateChanged receives its CheckStateChanged events.
    ''' </summary>
    Private WithEvents mchk As New CheckBox
    Private mLabel As New Label
    ''' <summary>
    ''' Separates an explicitly set Borders value from an inherited one; see the Borders getter.
    ''' </summary>
    Private mBorderSet As Boolean = False
    Private mBasePanel As New Panel
    Private mTopBorder As New Panel
    Private mBottomBorder As New Panel
    Private mLeftBorder As New Panel
    Private mRightBorder As New Panel
    ''' <summary>
    ''' A 1-pixel panel placed in the container and widened by SetWidthForHorizontalScrollbar, so
    ''' the scroll area reaches the widest checkbox.
    ''' </summary>
    Private mPanelForHorizontalScrollbar As New Panel

    Const BORDER_INDENT As Integer = 12
    Const CAPTION_INDENT As Integer = 0

    ''' <summary>
    ''' The parent subsection must already have run CreateControls, because its AbsoluteTop,
    ''' AbsoluteLeft and Level are read here. nTop is the top within the container and is advanced
    ''' past this subsection.
    ''' </summary>
    Public Overrides Sub CreateControls(ByVal container As Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)
        Dim lvlfont As Font
        ' Worked example: a bordered top-level subsection gets AbsoluteLeft 17, and a bordered
        ' child of it gets 17+5+12 = 34.
        If ParentSubSection Is Nothing Then
            AbsoluteTop = nTop
            If Borders Then
                AbsoluteLeft = 17
            Else
                AbsoluteLeft = 5
            End If
        Else
            AbsoluteTop = ParentSubSection.AbsoluteTop + nTop
            If Borders Then
                AbsoluteLeft = ParentSubSection.AbsoluteLeft + 5 + BORDER_INDENT
            Else
                AbsoluteLeft = ParentSubSection.AbsoluteLeft + 5
            End If
        End If

        ContainerPanel.Tag = Me.Tag
        If Not (ParentSubSection Is Nothing) Then
            Level = ParentSubSection.Level + 1
        Else
            Level = 1
        End If
        ' A starting height only; SubSectionHeight later sets the real height of both panels.
        mBasePanel.Height = 20
        ContainerPanel.Height = 20
        mBasePanel.Left = 5
        ' The top level sizes against the container's client area, and nested levels against the
        ' parent panel's Width. Example: client width 400 with borders gives 400-10-5 = 385, then
        ' an inner panel 373 wide at left 12.
        If Level = 1 Then
            mBasePanel.Width = container.ClientSize.Width - BasePanelRightMargin() - 5
        Else
            mBasePanel.Width = container.Width - 5 - BasePanelRightMargin()
        End If
        If Borders Then
            ContainerPanel.Left = BORDER_INDENT
            ContainerPanel.Width = mBasePanel.Width - BORDER_INDENT
        Else
            ContainerPanel.Left = 0
            ContainerPanel.Width = mBasePanel.Width
        End If
        mBasePanel.Top = nTop
        mBasePanel.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        mBasePanel.Visible = True
        ContainerPanel.Top = 0
        ContainerPanel.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        ContainerPanel.Visible = True
        container.Controls.Add(mBasePanel)
        mBasePanel.Controls.Add(ContainerPanel)

        ' Leaves a 5-pixel gap after the 20-pixel starting height, so nTop 0 becomes 25.
        nTop = nTop + ContainerPanel.Height + 5

        mPanelForHorizontalScrollbar.Height = 1
        mPanelForHorizontalScrollbar.Left = 0
        mPanelForHorizontalScrollbar.Width = 1
        container.Controls.Add(mPanelForHorizontalScrollbar)
        ' Sent to the back so the invisible-looking strip never covers real controls.
        mPanelForHorizontalScrollbar.SendToBack()

        ' The top strip sits at y=5, leaving room for the caption to straddle it. The bottom strip
        ' starts at the current height until SubSectionHeight moves it. The strips are brought
        ' forward here, and the caption control is brought forward after them so it draws over the
        ' top line.
        If Borders Then
            With mTopBorder
                .Width = mBasePanel.Width
                .Top = 5
                .Left = 0
                .Height = 1
                .BackColor = SystemColors.ActiveBorder
                .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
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
                .Left = mBasePanel.Width - 1
                .Height = mBasePanel.Height - 5
                .BackColor = SystemColors.ActiveBorder
                .Anchor = AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
            End With
            mBasePanel.Controls.Add(mRightBorder)

            With mBottomBorder
                .Width = mBasePanel.Width
                .Top = mBasePanel.Height
                .Left = 0
                .Height = 1
                .BackColor = SystemColors.ActiveBorder
                .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
            End With
            mBasePanel.Controls.Add(mBottomBorder)

            mTopBorder.BringToFront()
            mBottomBorder.BringToFront()
            mRightBorder.BringToFront()
            mLeftBorder.BringToFront()
        End If

        lvlfont = GetLevelFont()

        If Checkbox Then
            mchk.AutoSize = True
            mchk.Text = Caption
            mchk.Font = lvlfont
            mchk.Tag = Me.Tag
            ' A tooltip is registered only for a non-empty text.
            If Me.ToolTip <> "" Then
                ParentSection.SetTooltipForControl(mchk, Me.ToolTip)
            End If
            mchk.Visible = True
            mBasePanel.Controls.Add(mchk)
            mchk.BringToFront()
            If Borders Then
                mchk.Left = BORDER_INDENT
            Else
                mchk.Left = 0
            End If
            ' A captioned checkbox is centred in a 15-pixel band, with its top clamped at -5. For
            ' example, a height of 21 gives (15-21)/2 = -3.
            If Caption = "" Then
                mchk.Top = 0
            Else
                mchk.Top = Math.Max(CInt((15 - mchk.Height) / 2), -5)
            End If
        ElseIf Caption <> "" Then
            mLabel.AutoSize = True
            mLabel.Text = Caption
            mLabel.Visible = True
            mBasePanel.Controls.Add(mLabel)
            mLabel.BringToFront()
            mLabel.Font = lvlfont
            If Borders Then
                mLabel.Left = BORDER_INDENT
            Else
                mLabel.Left = 0
            End If
            ' The label is centred in a band as tall as BORDER_INDENT (12), clamped at -5. For
            ' example, a label height of 16 gives -2.
            mLabel.Top = Math.Max(CInt((BORDER_INDENT - mLabel.Height) / 2), -5)
        End If

    End Sub

    ''' <summary>
    ''' nColumnTwoLeft is not used. A checkbox subsection reports its right edge to the caller and
    ''' also pushes it up to the top-level scrollbar panel.
    ''' </summary>
    Public Overrides Sub AdjustColumnTwoLeft(ByVal nColumnTwoLeft As Integer, ByRef nWidthForHorizontalScrollbar As Integer)
        If Checkbox Then
            nWidthForHorizontalScrollbar = mchk.Right
            SetWidthForHorizontalScrollbar(mchk.Right)
        End If
    End Sub

    ''' <summary>
    ''' The 10-pixel margin keeps the right border strip inside the parent's width.
    ''' </summary>
    Friend Function BasePanelRightMargin() As Integer
        If Borders Then
            Return 10
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Shifts nRight by this subsection's AbsoluteLeft less the parent's, plus the border indent,
    ''' then repeats this at the parent. At the top level the panel only ever grows. Example: a
    ''' bordered top-level subsection with a checkbox right edge of 100 gives 100+17+12 = 129.
    ''' </summary>
    Public Sub SetWidthForHorizontalScrollbar(ByVal nRight As Integer)
        Dim nAbsoluteRight As Integer
        nAbsoluteRight = nRight
        nAbsoluteRight = nAbsoluteRight + AbsoluteLeft
        If Not (ParentSubSection Is Nothing) Then
            nAbsoluteRight = nAbsoluteRight - ParentSubSection.AbsoluteLeft
        End If
        If Borders Then
            nAbsoluteRight = nAbsoluteRight + BORDER_INDENT
        End If
        If Not (ParentSubSection Is Nothing) Then
            ParentSubSection.SetWidthForHorizontalScrollbar(nAbsoluteRight)
        Else
            mPanelForHorizontalScrollbar.Width = Math.Max(mPanelForHorizontalScrollbar.Width, nAbsoluteRight)
        End If
    End Sub

    ''' <summary>
    ''' Level 1 passes a +2 size and bold, level 2 passes bold, and deeper levels pass plain values.
    ''' These go with a per-level section name such as SubSection_Level3_Appearance to
    ''' GetFontFromINI.
    ''' </summary>
    Private Function GetLevelFont() As Font
        Dim nSize As Integer = 0
        Dim bBold As Boolean = False
        Select Case Level
            Case 1
                nSize = 2
                bBold = True
            Case 2
                bBold = True
        End Select
        Return GetFontFromINI("SubSection_Level" & CStr(Level) & "_Appearance", _
            "FontSizeIncrement", "Italic", "Bold", "Underline", _
            nSize, False, bBold, False)
    End Function

    ''' <summary>
    ''' Fires for both user clicks and programmatic changes, such as file reads and resets.
    ''' TriggerEnable runs on the whole parent section so members that depend on this ID can be
    ''' re-enabled.
    ''' </summary>
    Private Sub mchk_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mchk.CheckStateChanged
        IsDirty = True
        SwitchedOn = (mchk.CheckState = CheckState.Checked)
        ParentSection.TriggerEnable()
    End Sub

    ''' <summary>
    ''' A line is consumed only when there is a checkbox, matching OnWriteDataToFile. Y or N is
    ''' accepted in any case. Any other text calls InternalError and leaves the value unchanged.
    ''' </summary>
    Protected Overrides Sub OnReadDataFromFile(ByVal file As CAbstractTextFile)
        Dim s As String
        Dim su As String
        If Checkbox Then
            s = file.ReadNextLine()
            su = UCase(s)
            If su = "Y" Then
                CurrentBooleanValue = True
            ElseIf su = "N" Then
                CurrentBooleanValue = False
            Else
                InternalError("Expected y/n for SubSection " & ID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Setting the value can raise CheckStateChanged, which sets IsDirty to True, so the flag is
    ''' cleared afterwards. Without a checkbox only the flag changes.
    ''' </summary>
    Public Overrides Sub ResetData()
        CurrentBooleanValue = [Default]
        IsDirty = False
    End Sub

    ''' <summary>
    ''' Writes exactly one Y/N line for a checkbox and nothing otherwise, so reads and writes stay
    ''' aligned line for line.
    ''' </summary>
    Protected Overrides Sub OnWriteDataToFile(ByVal file As CAbstractTextFile)
        If Checkbox Then
            If CurrentBooleanValue Then
                file.AddLine("Y")
            Else
                file.AddLine("N")
            End If
        End If
    End Sub

    ''' <summary>
    ''' A subsection has no input of its own to check, so it always passes.
    ''' </summary>
    Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As System.Windows.Forms.Control) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Expressions see the boolean value through CExpressionToken's text form, which is True for
    ''' subsections without a checkbox.
    ''' </summary>
    Private Function IEnableTrigger_CurrentValue() As String Implements IEnableTrigger.CurrentValue
        Return CExpressionToken.BooleanToString(CurrentBooleanValue)
    End Function

    Private Function IEnableTrigger_ID() As String Implements IEnableTrigger.ID
        Return Me.ID
    End Function

    ''' <summary>
    ''' Disabling the container panel also disables every control placed inside it. The border
    ''' strips switch from ActiveBorder, set at creation, to ControlText or ControlDark once
    ''' enabling is applied.
    ''' </summary>
    Protected Overrides Sub OnSetEnabled(ByVal newEnabled As Boolean)
        If Checkbox Then
            mchk.Enabled = Me.Enabled
        End If
        If Not (mLabel Is Nothing) Then
            mLabel.Enabled = Me.Enabled
        End If

        ContainerPanel.Enabled = Me.Enabled

        If Borders Then
            If Enabled Then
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
