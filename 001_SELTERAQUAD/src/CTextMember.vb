' Edits one text value held in a lazily built TextBox or ComboBox, where Style selects free text,
' float, integer, file path or directory path. Every entry point that touches the control (file
' reading and writing, reset, validation, enabling, layout and browsing) first calls
' CreateControlIfNecessary, so the control exists exactly once before use. Values pass between the
' data file and the control through OnReadDataFromFile and OnWriteDataToFile, which consume or
' emit one line each, and the typed Current*Value properties throw when used with the wrong style.
' Path styles add a browse button plus child action buttons created from syntax lines. A file-path
' member also publishes its upper-cased extension to enable triggers, and edits mark the member
' dirty and re-run those triggers.
Imports System.ComponentModel
Imports SELTERAMapper

Public Class CTextMember
    Inherits CSectionMember
    Implements IParent
    Implements IEnableTrigger

    Public Property Style As CTextMemberStyle
    Public Property Caption As String
    Public Property Tag As String
    Public Property Tooltip As String
    Public Property BrowseTag As String
    Public Property BrowseTooltip As String
    Public Property Filter As String
    ''' <summary>
    ''' Checked only by IsValid for path styles; an empty path passes whatever this is set to.
    ''' </summary>
    Public Property PathMustExist As Boolean = True
    ''' <summary>
    ''' Enforced for free text when reading a file, in IsValid, and as the control's own MaxLength;
    ''' with the default of 0 any non-empty free text exceeds it.
    ''' </summary>
    Public Property MaxLength As Integer
    ''' <summary>
    ''' Numeric styles parse this with Val, so an empty default resets them to 0; path styles pass
    ''' it through ReplaceInstallDir.
    ''' </summary>
    Public Property [Default] As String
    ''' <summary>
    ''' Pipe-separated caption/value pairs, e.g. "Low|1|High|10" gives two dropdown options; ignored
    ''' for path styles, which always get a TextBox.
    ''' </summary>
    Public Property SuggestedCaptionsAndValues As String
    Public Property IsMappable As Boolean = False
    ''' <summary>
    ''' These mapper settings are copied onto the file layer each time GetMapperLayer_Worker runs.
    ''' </summary>
    Public Property MapperHeaderAlias As String = Nothing
    Public Property MapperElevationAlias As String = Nothing
    Public Property MapperDataStart As Integer = 1
    Public Property MapperDataStrict As Boolean = False

    ''' <summary>
    ''' Points at whichever of mtxt or mcbo was created; the other stays Nothing.
    ''' </summary>
    Private mcontrol As Control
    Private WithEvents mtxt As TextBox
    Private WithEvents mcbo As ComboBox
    Private mlbl As New Label
    ''' <summary>
    ''' Added to the container only for path styles, though it always exists.
    ''' </summary>
    Private WithEvents mcmdBrowse As New Button

    Private mbCreatedControl As Boolean = False
    ''' <summary>
    ''' Text shown before the dropdown opened; emptied when a list item is committed, which tells
    ''' DropDownClosed whether to restore typed text.
    ''' </summary>
    Private mLastVal As String

    ''' <summary>
    ''' Each button's Index equals its position in this list.
    ''' </summary>
    Friend mActionButtons As New List(Of ActionButton)

    ''' <summary>
    ''' Yields "" for non-file styles or an empty path, "." for a path without an extension, and
    ''' otherwise the extension from SafeGetExtension upper-cased, so triggers can compare
    ''' case-insensitively.
    ''' </summary>
    Friend Function IEnableTriggerCurrentValue() As String
        Dim sCode As String
        Dim v As String
        Dim r As String

        If Me.Style <> CTextMemberStyle.gnFILE_PATH Then
            Return ""
        End If

        v = Me.CurrentStringValue
        r = ""
        If v <> "" Then
            sCode = Generic.SafeGetExtension(v)
            'r is "" for input files with no extension
            r = sCode
            ' "." separates "a file with no extension" from "" meaning no path was entered.
            If r = "" Then r = "."
        End If

        Return r.ToUpper
    End Function
    Private Function IEnableTrigger_CurrentValue() As String Implements IEnableTrigger.CurrentValue
        Return Me.IEnableTriggerCurrentValue
    End Function
    ''' <summary>
    ''' Only file-path members expose a trigger ID, formed as the member ID plus ".Ext" to show that
    ''' the value is the extension.
    ''' </summary>
    Private Function IEnableTrigger_ID() As String Implements IEnableTrigger.ID
        If Me.Style = CTextMemberStyle.gnFILE_PATH Then
            Return Me.ID & ".Ext"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Mid skips the five characters of "BEGIN", so "BEGIN ActionButton" becomes "ACTIONBUTTON"
    ''' after Trim and UCase; any other child type throws.
    ''' </summary>
    Public Function CreateChildObject(syntaxLine As String) As Object Implements IParent.CreateChildObject
        Dim sCode As String
        Dim obj As ActionButton
        sCode = Trim(UCase(Mid(syntaxLine, Len("BEGIN") + 1)))
        Select Case sCode
            Case "ACTIONBUTTON"
                obj = New ActionButton(Me)
                ' Index is assigned before Add, so it matches the new button's list position.
                obj.Index = mActionButtons.Count
                mActionButtons.Add(obj)
                Return obj
            Case Else
                Throw New Exception("Unrecognised child type in syntax file entry: '" & sCode & "'" & ErrorMessageHint)
        End Select
    End Function

    Private Sub CreateControlIfNecessary()
        Dim sCaption, sValue As String
        Dim v() As String
        Dim i As Integer
        Dim b As List(Of DropdownOption)

        If mbCreatedControl Then Exit Sub

        ' A ComboBox is used only when suggestions exist and the style is not a path; DropDown
        ' style still allows free typing.
        If Me.SuggestedCaptionsAndValues = "" Or Me.Style = CTextMemberStyle.gnFILE_PATH Or Me.Style = CTextMemberStyle.gnDIRECTORY_PATH Then
            mtxt = New TextBox
            mcontrol = mtxt
        Else
            mcbo = New ComboBox
            mcbo.DropDownStyle = ComboBoxStyle.DropDown
            mcontrol = mcbo
        End If
        ' IsValid later parses this tag for the numeric min, max and units.
        mcontrol.Tag = Me.Tag

        If Me.SuggestedCaptionsAndValues <> "" And Me.Style <> CTextMemberStyle.gnFILE_PATH And Me.Style <> CTextMemberStyle.gnDIRECTORY_PATH Then
            b = New List(Of DropdownOption)
            v = Split(Me.SuggestedCaptionsAndValues, "|")
            ' An odd entry count means a caption lacks its value, e.g. "A|1|B" has three entries.
            If (UBound(v) + 1) Mod 2 <> 0 Then
                Generic.InternalError("Must have a whole number of captions and values " & TypeName(Me) & " " & Me.Caption)
            End If
            For i = 0 To UBound(v) Step 2
                ' Captions are even entries and values odd ones; Val reads the leading number, so
                ' "2.5 m" gives 2.5, and CInt rounds halves to even.
                sValue = Trim(v(i + 1))
                sCaption = Trim(v(i))
                Select Case Me.Style
                    Case CTextMemberStyle.gnFLOAT
                        b.Add(New DropdownOption(sCaption, Val(sValue)))
                    Case CTextMemberStyle.gnINTEGER
                        b.Add(New DropdownOption(sCaption, CInt(Val(sValue))))
                    Case CTextMemberStyle.gnFREE_TEXT
                        b.Add(New DropdownOption(sCaption, sValue))
                    Case Else
                        Generic.InternalError("Invalid style property")
                End Select
            Next
            ' The closed box shows the typed value property; the DropDown handler switches to
            ' Description only while the list is open.
            mcbo.DataSource = b
            Select Case Me.Style
                Case CTextMemberStyle.gnFLOAT
                    mcbo.DisplayMember = "DoubleValue"
                    mcbo.ValueMember = "DoubleValue"
                Case CTextMemberStyle.gnFREE_TEXT
                    mcbo.DisplayMember = "StringValue"
                    mcbo.ValueMember = "StringValue"
                Case CTextMemberStyle.gnINTEGER
                    mcbo.DisplayMember = "IntegerValue"
                    mcbo.ValueMember = "IntegerValue"
                Case Else
                    Generic.InternalError("Invalid style property")
            End Select
        End If

        mbCreatedControl = True
    End Sub

    ''' <summary>
    ''' Reads through AccessibilityObject.Value rather than Text; directory paths get a trailing
    ''' backslash from PathWithBackslash on both get and set, and numeric styles throw.
    ''' </summary>
    Public Overrides Property CurrentStringValue() As String
        Get
            Dim sTmp As String

            If Me.Style <> CTextMemberStyle.gnFREE_TEXT And Me.Style <> CTextMemberStyle.gnFILE_PATH And Me.Style <> CTextMemberStyle.gnDIRECTORY_PATH Then Throw New Exception("String value can only be used for string or file path or directory path members")

            sTmp = Me.mcontrol.AccessibilityObject.Value
            If Me.Style = CTextMemberStyle.gnDIRECTORY_PATH Then
                sTmp = Generic.PathWithBackslash(sTmp)
            End If
            Return sTmp
        End Get
        Set(value As String)
            If Me.Style <> CTextMemberStyle.gnFREE_TEXT And Me.Style <> CTextMemberStyle.gnFILE_PATH And Me.Style <> CTextMemberStyle.gnDIRECTORY_PATH Then Throw New Exception("String value can only be used for string or file path or directory path members")

            If Me.Style = CTextMemberStyle.gnDIRECTORY_PATH Then
                value = Generic.PathWithBackslash(value)
            End If

            Me.mcontrol.Text = value
        End Set
    End Property

    ''' <summary>
    ''' The getter accepts float and integer styles but the setter only float, and parsing goes
    ''' through StrictCDbl.
    ''' </summary>
    Public Overrides Property CurrentDoubleValue() As Double
        Get
            If Me.Style <> CTextMemberStyle.gnFLOAT And Me.Style <> CTextMemberStyle.gnINTEGER Then Throw New Exception("Double value can only be used for numerical members")

            Return Generic.StrictCDbl(Me.mcontrol.AccessibilityObject.Value)
        End Get
        Set(value As Double)
            If Me.Style <> CTextMemberStyle.gnFLOAT Then Throw New Exception("Double value can only be used for numerical members")

            Me.mcontrol.Text = Format(value)
        End Set
    End Property

    ''' <summary>
    ''' Unlike the double property, the getter is integer-only while the setter accepts both numeric
    ''' styles.
    ''' </summary>
    Public Overrides Property CurrentIntegerValue() As Integer
        Get
            If Me.Style <> CTextMemberStyle.gnINTEGER Then Throw New Exception("Integer value can only be used for Integer members")

            Return Generic.StrictCInt(Me.mcontrol.AccessibilityObject.Value)
        End Get
        Set(value As Integer)
            If Me.Style <> CTextMemberStyle.gnFLOAT And Me.Style <> CTextMemberStyle.gnINTEGER Then Throw New Exception("Integer value can only be used for numerical members")

            Me.mcontrol.Text = Format(value)
        End Set
    End Property

    ''' <summary>
    ''' Consumes exactly one line from the file whatever the style.
    ''' </summary>
    Protected Overrides Sub OnReadDataFromFile(file As CAbstractTextFile)
        Dim sLine As String

        Me.CreateControlIfNecessary()
        sLine = file.ReadNextLine

        Select Case Me.Style
            Case CTextMemberStyle.gnFILE_PATH
                ' The stored line is decoded with this member's ID by CFilePathHelper before it
                ' reaches the control.
                Me.CurrentStringValue = CFilePathHelper.ExtractPathFromDataFileLine(sLine, ID)
            Case CTextMemberStyle.gnDIRECTORY_PATH
                ' n.b. allowed to be "" for directory path members
                Me.CurrentStringValue = sLine
            Case CTextMemberStyle.gnFLOAT
                If Trim(sLine) = "" Then
                    Generic.InternalError("Expected floating point value for " & Me.ID)
                End If
                ' Val keeps the leading numeric part, so "3.5e2 x" gives 350.
                Me.CurrentDoubleValue = Val(sLine)
            Case CTextMemberStyle.gnINTEGER
                If Trim(sLine) = "" Then
                    Generic.InternalError("Expected integer value for " & Me.ID)
                End If
                ' CInt rounds halves to even: "2.5" gives 2 and "3.5" gives 4.
                Me.CurrentIntegerValue = CInt(Val(sLine))
            Case CTextMemberStyle.gnFREE_TEXT
                ' Free text longer than MaxLength is rejected on load, not truncated.
                If Len(sLine) > Me.MaxLength Then
                    Generic.InternalError("Text is too long for " & Me.ID)
                End If
                Me.CurrentStringValue = sLine
            Case Else
                Generic.InternalError("Invalid style property")
        End Select
    End Sub

    ''' <summary>
    ''' Every set below changes the control text and fires Control_TextChanged, which marks the
    ''' member dirty, so IsDirty must be cleared last.
    ''' </summary>
    Public Overrides Sub ResetData()
        Me.CreateControlIfNecessary()
        Select Case Me.Style
            Case CTextMemberStyle.gnFILE_PATH
                If Me.Default = "" Then
                    ' File-path defaults are written to Text directly, bypassing
                    ' CurrentStringValue.
                    Me.mcontrol.Text = ""
                Else
                    ' The default is stored in data-file line form, so it is decoded like a line
                    ' read from a file before the install directory is substituted.
                    Dim s = CFilePathHelper.ExtractPathFromDataFileLine(Me.Default, Me.ID)
                    s = ReplaceInstallDir(s)
                    Me.mcontrol.Text = s
                End If
            Case CTextMemberStyle.gnFREE_TEXT, CTextMemberStyle.gnDIRECTORY_PATH
                Dim Str = Me.Default
                If Me.Style = CTextMemberStyle.gnDIRECTORY_PATH Then
                    Str = ReplaceInstallDir(Str)
                End If
                Me.CurrentStringValue = Str
            Case CTextMemberStyle.gnFLOAT
                Me.CurrentDoubleValue = Val(Me.Default)
            Case CTextMemberStyle.gnINTEGER
                Me.CurrentIntegerValue = CInt(Val(Me.Default))
            Case Else
                Generic.InternalError("Invalid style property")
        End Select
        IsDirty = False
    End Sub

    ''' <summary>
    ''' Writes one line per member, mirroring the single line consumed by OnReadDataFromFile.
    ''' </summary>
    Protected Overrides Sub OnWriteDataToFile(file As CAbstractTextFile)
        Me.CreateControlIfNecessary()
        Select Case Me.Style
            Case CTextMemberStyle.gnFILE_PATH
                file.AddLine(CFilePathHelper.FilePathToDataLine(mcontrol.Text))
            Case CTextMemberStyle.gnFLOAT
                ' An empty box is saved as an empty line without passing through
                ' CurrentDoubleValue's strict parse.
                If Trim(Me.mcontrol.Text) = "" Then
                    file.AddLine("")
                Else
                    file.AddLine(Generic.FormatDoubleForWriting(Me.CurrentDoubleValue))
                End If
            Case CTextMemberStyle.gnINTEGER
                If Trim(Me.mcontrol.Text) = "" Then
                    file.AddLine("")
                Else
                    file.AddLine(Generic.FormatLongForWriting(Me.CurrentIntegerValue))
                End If
            Case CTextMemberStyle.gnFREE_TEXT, CTextMemberStyle.gnDIRECTORY_PATH
                file.AddLine(Me.CurrentStringValue)
            Case Else
                Generic.InternalError("Invalid style property")
        End Select
    End Sub

    ''' <summary>
    ''' Disabled members are always valid; on failure sMessage gets the caption plus a reason and
    ''' ctr usually gets the control to focus.
    ''' </summary>
    Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As Control) As Boolean
        Dim v, t As Double
        Dim sUnits, sMaxValue, sMinValue As String
        Dim d As Generic.NumberTypeEnum
        Dim msg As String

        If Not Me.Enabled Then Return True

        Me.CreateControlIfNecessary()
        Select Case Me.Style
            Case CTextMemberStyle.gnFILE_PATH, CTextMemberStyle.gnDIRECTORY_PATH
                Dim sPath = Me.mcontrol.Text
                ' Optional paths and empty paths are accepted without touching the file system.
                If Not Me.PathMustExist Or sPath = "" Then
                    Return True
                End If
                If Me.Style = CTextMemberStyle.gnFILE_PATH Then
                    If Not System.IO.File.Exists(sPath) Then
                        sMessage = Me.Caption & vbCrLf & vbCrLf & Translations.gRM.LoadResString(10609)
                        ctr = mcontrol
                        Return False
                    End If
                Else
                    If Not System.IO.Directory.Exists(sPath) Then
                        sMessage = Me.Caption & vbCrLf & vbCrLf & Translations.gRM.LoadResString(10610)
                        ctr = mcontrol
                        Return False
                    End If
                End If
            Case CTextMemberStyle.gnFLOAT, CTextMemberStyle.gnINTEGER
                sMinValue = ""
                sMaxValue = ""
                sUnits = ""
                ' Min, max and units come from the control's tag, which CreateControlIfNecessary
                ' and CreateControls copy from Tag.
                Generic.ParseTag(Me.mcontrol.Tag, sMinValue, sMaxValue, sUnits)
                t = Generic.StrictCDbl(sMinValue)
                v = Generic.StrictCDbl(sMaxValue)
                ' The number type decides whether ManualRangeCheck also requires a whole number;
                ' an empty returned message means the text passed.
                d = If(Me.Style = CTextMemberStyle.gnINTEGER, Generic.NumberTypeEnum.gnINTEGER, Generic.NumberTypeEnum.gnFLOAT)
                msg = Generic.ManualRangeCheck(Me.mcontrol.Text, t, v, True, d)
                If Len(msg) > 0 Then
                    sMessage = Me.Caption & vbCrLf & vbCrLf & msg
                    ctr = mcontrol
                    Return False
                End If

            Case CTextMemberStyle.gnFREE_TEXT
                If Len(Me.mcontrol.Text) > Me.MaxLength Then
                    sMessage = Me.Caption & vbCrLf & vbCrLf & Translations.gRM.ExpandTranslation(11000, New Object() {Generic.TrimStr(Me.MaxLength)})
                    Return False
                End If
            Case Else
                Throw New Exception("Unexpected value of Me.Style")
        End Select

        Return True
    End Function

    ''' <summary>
    ''' The browse button and action buttons are re-evaluated only for path styles; other styles
    ''' just toggle the label and input.
    ''' </summary>
    Protected Overrides Sub OnSetEnabled(newEnabled As Boolean)
        Dim actionButton As ActionButton

        Me.CreateControlIfNecessary()
        Me.mcontrol.Enabled = newEnabled
        Me.mlbl.Enabled = newEnabled
        If Me.Style = CTextMemberStyle.gnFILE_PATH Or Me.Style = CTextMemberStyle.gnDIRECTORY_PATH Then
            Me.mcmdBrowse.Enabled = newEnabled
            For Each actionButton In Me.mActionButtons
                actionButton.TriggerEnable()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Lays out one member row starting at nTop, advances nTop past it, and raises
    ''' nPreferredColumnTwoLeft for numeric and free-text styles so AdjustColumnTwoLeft can align
    ''' all members later.
    ''' </summary>
    Public Overrides Sub CreateControls(container As Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)
        Dim actionButton As ActionButton
        Dim bHasBrowseControl As Boolean

        Me.CreateControlIfNecessary()
        Select Case Me.Style
            Case CTextMemberStyle.gnFILE_PATH, CTextMemberStyle.gnDIRECTORY_PATH
                bHasBrowseControl = True
            Case CTextMemberStyle.gnFREE_TEXT, CTextMemberStyle.gnFLOAT, CTextMemberStyle.gnINTEGER
                bHasBrowseControl = False
            Case Else
                Generic.InternalError("Invalid style value")
        End Select

        With mlbl
            .AutoSize = True
            .Text = Me.Caption
            .Visible = True
            container.Controls.Add(mlbl)
            .Left = 5
            .Top = nTop
        End With

        container.Controls.Add(Me.mcontrol)
        If bHasBrowseControl Then
            ' Path styles put the input on its own row under the label instead of beside it.
            nTop += mlbl.Height + 5
        End If
        If bHasBrowseControl Then
            container.Controls.Add(mcmdBrowse)
            With mcmdBrowse
                .Image = My.Resources.Resources.OpenIcon
                .Visible = True
                .CausesValidation = False
                .Top = nTop
                .Height = 25
                .Width = 30
                ' Leaves 35 px per action button at the right, e.g. client width 400 with two
                ' buttons gives 400 - 10 - 30 - 70 = 290.
                .Left = container.ClientSize.Width - 10 - .Width - Me.mActionButtons.Count * (.Width + 5)
                .Anchor = AnchorStyles.Top Or AnchorStyles.Right
                ' Missing browse tag and tooltip fall back to resource strings, stored back into
                ' the properties so later calls reuse them.
                If Me.BrowseTag = "" Then
                    Select Case Me.Style
                        Case CTextMemberStyle.gnFILE_PATH
                            Me.BrowseTag = Translations.gRM.LoadResString(10615)
                        Case CTextMemberStyle.gnDIRECTORY_PATH
                            Me.BrowseTag = Translations.gRM.LoadResString(10616)
                    End Select
                End If
                .Tag = Me.BrowseTag
                If Me.BrowseTooltip = "" Then
                    Select Case Me.Style
                        Case CTextMemberStyle.gnFILE_PATH
                            Me.BrowseTooltip = Translations.gRM.LoadResString(10615)
                        Case CTextMemberStyle.gnDIRECTORY_PATH
                            Me.BrowseTooltip = Translations.gRM.LoadResString(10616)
                    End Select
                End If
                Me.ParentSection.SetTooltipForControl(mcmdBrowse, Me.BrowseTooltip)
                For Each actionButton In mActionButtons
                    ' Action buttons are positioned relative to the browse button.
                    actionButton.CreateControl(container, mcmdBrowse)
                Next
            End With
        End If
        With (mcontrol)
            Select Case Me.Style
                Case CTextMemberStyle.gnFLOAT, CTextMemberStyle.gnINTEGER
                    ' The input starts at least at x = 125: Max(label right, 120) + 5.
                    .Left = Math.Max(Me.mlbl.Right, 120) + 5
                    nPreferredColumnTwoLeft = Math.Max(nPreferredColumnTwoLeft, .Left)
                    .Width = 170
                Case CTextMemberStyle.gnFILE_PATH, CTextMemberStyle.gnDIRECTORY_PATH
                    .Left = Me.mlbl.Left + 5
                    ' The path box fills up to 5 px before the browse button, e.g. browse left 290
                    ' and box left 10 gives width 275.
                    .Width = Me.mcmdBrowse.Left - .Left - 5
                Case CTextMemberStyle.gnFREE_TEXT
                    .Left = Math.Max(Me.mlbl.Right, 120) + 5
                    nPreferredColumnTwoLeft = Math.Max(nPreferredColumnTwoLeft, .Left)
                    .Width = container.ClientSize.Width - 10 - .Left
                Case Else
                    Generic.InternalError("Invalid style value")
            End Select
            .Top = nTop
            ' Starts at label height; path styles may grow it below to match the browse button.
            .Height = mlbl.Height
            .Tag = Me.Tag
            If Me.Tooltip <> "" Then
                Me.ParentSection.SetTooltipForControl(Me.mcontrol, Me.Tooltip)
            End If
            .Visible = True
        End With

        Select Case Me.Style
            Case CTextMemberStyle.gnFLOAT, CTextMemberStyle.gnINTEGER, CTextMemberStyle.gnFILE_PATH, CTextMemberStyle.gnDIRECTORY_PATH
            Case CTextMemberStyle.gnFREE_TEXT
                ' MaxLength is set on whichever control exists, since a free-text member may use
                ' either.
                If TypeOf (Me.mcontrol) Is TextBox Then
                    mtxt.MaxLength = Me.MaxLength
                ElseIf TypeOf (Me.mcontrol) Is ComboBox Then
                    mcbo.MaxLength = Me.MaxLength
                End If
            Case Else
                Generic.InternalError("Invalid style value")
        End Select

        Select Case Me.Style
            Case CTextMemberStyle.gnFILE_PATH
                ' mtxt is always the control for path styles, so it is never Nothing here.
                mtxt.AutoCompleteSource = AutoCompleteSource.FileSystem
                mtxt.AutoCompleteMode = AutoCompleteMode.Suggest
            Case CTextMemberStyle.gnDIRECTORY_PATH
                mtxt.AutoCompleteSource = AutoCompleteSource.FileSystemDirectories
                mtxt.AutoCompleteMode = AutoCompleteMode.Suggest
        End Select

        Select Case Me.Style
            Case CTextMemberStyle.gnFLOAT, CTextMemberStyle.gnINTEGER
            Case CTextMemberStyle.gnFREE_TEXT
                ' Free-text and path inputs stretch with the container width; numeric inputs keep
                ' their fixed width of 170.
                Me.mcontrol.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            Case CTextMemberStyle.gnFILE_PATH, CTextMemberStyle.gnDIRECTORY_PATH
                Me.mcontrol.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            Case Else
                Generic.InternalError("Invalid style value")
        End Select

        If bHasBrowseControl Then
            ' The browse and action buttons all take the taller of the input and 25 px, and the
            ' input turns off AutoSize to grow to the same height when shorter.
            mcmdBrowse.Height = Math.Max(Me.mcontrol.Height, Me.mcmdBrowse.Height)
            For Each actionButton In mActionButtons
                actionButton.Button.Height = Me.mcmdBrowse.Height
            Next
            If mcontrol.Height < mcmdBrowse.Height Then
                mcontrol.AutoSize = False
                mcontrol.Height = mcmdBrowse.Height
            End If
            nTop += Math.Max(Me.mcontrol.Height, Me.mcmdBrowse.Height) + 5
        Else
            nTop += Math.Max(mlbl.Height, Me.mcontrol.Height) + 5
        End If
    End Sub

    ''' <summary>
    ''' Moves the input to the shared second-column left edge: numeric inputs keep their width and
    ''' report their right edge, free text keeps its right edge by shrinking, e.g. left 125 width
    ''' 270 moved to 160 gives width 235, and path inputs stay put.
    ''' </summary>
    Public Overrides Sub AdjustColumnTwoLeft(nColumnTwoLeft As Integer, ByRef nWidthForHorizontalScrollbar As Integer)
        Dim oldLeft As Integer

        With Me.mcontrol
            Select Case Me.Style
                Case CTextMemberStyle.gnFLOAT, CTextMemberStyle.gnINTEGER
                    .Left = nColumnTwoLeft
                    nWidthForHorizontalScrollbar = .Right
                Case CTextMemberStyle.gnFILE_PATH, CTextMemberStyle.gnDIRECTORY_PATH
                    nWidthForHorizontalScrollbar = nColumnTwoLeft
                Case CTextMemberStyle.gnFREE_TEXT
                    oldLeft = .Left
                    .Left = nColumnTwoLeft
                    .Width -= (.Left - oldLeft)
                    nWidthForHorizontalScrollbar = nColumnTwoLeft
                Case Else
                    Generic.InternalError("Invalid style value")
            End Select
        End With
    End Sub

    Public Overrides Function IsMapperLayer() As Boolean
        Return Me.IsMappable
    End Function

    ''' <summary>
    ''' Obtained once from the main form and reused; each GetMapperLayer_Worker call overwrites all
    ''' its settings.
    ''' </summary>
    Private mFileLayer As FileLayer

    Protected Overrides Function GetMapperLayer_Worker() As ILayer

        If mFileLayer Is Nothing Then
            mFileLayer = gMainForm.MapperGetFileLayer()
        End If

        With mFileLayer
            .FilePath = Me.CurrentStringValue
            ' A disabled member yields a hidden layer rather than no layer.
            .Hidden = Not Me.Enabled
            .Name = Me.MapperLayerName
            .LayerType = Me.MapperLayerType
            .HeaderAlias = Me.MapperHeaderAlias
            .ElevationAlias = Me.MapperElevationAlias
            .DataStart = Me.MapperDataStart
            .Strict = Me.MapperDataStrict
        End With

        Return mFileLayer

    End Function

    ''' <summary>
    ''' The dialog is seeded with the current text; only a confirmed choice replaces it and marks
    ''' the member dirty.
    ''' </summary>
    Private Sub mcmdBrowse_Click(sender As Object, e As EventArgs) Handles mcmdBrowse.Click
        Dim ok As Boolean
        Dim sFilepath As String = Nothing

        Me.CreateControlIfNecessary()
        Select Case Me.Style
            Case CTextMemberStyle.gnFILE_PATH
                Generic.OpenDialog(sFilepath, ok, Me.Filter, Me.mcontrol.Text)
            Case CTextMemberStyle.gnDIRECTORY_PATH
                Generic.BrowseForFolderDialog(sFilepath, ok, Me.mcontrol.Text)
            Case Else
                Throw New Exception("Unexpected Style value")
        End Select

        If ok Then
            Me.mcontrol.Text = sFilepath
            Me.IsDirty = True
        End If
    End Sub

    ''' <summary>
    ''' Saves the typed text and shows captions (Description) while the list is open, then widens
    ''' the list to fit.
    ''' </summary>
    Private Sub mcbo_DropDown(sender As Object, e As EventArgs) Handles mcbo.DropDown
        Me.mLastVal = mcbo.AccessibilityObject.Value
        mcbo.DisplayMember = "Description"

        Generic.Combobox_OnDropDown_AutofitContents(mcbo)
    End Sub

    ''' <summary>
    ''' Switching DisplayMember back can change the shown text, so a committed selection index is
    ''' captured first and reapplied; otherwise the typed text is restored with no selection.
    ''' </summary>
    Private Sub mcbo_DropDownClosed(sender As Object, e As EventArgs) Handles mcbo.DropDownClosed
        Dim i As Integer
        If Me.mLastVal = "" Then
            i = mcbo.SelectedIndex
        End If

        Select Case Me.Style
            Case CTextMemberStyle.gnFLOAT
                mcbo.DisplayMember = "DoubleValue"
            Case CTextMemberStyle.gnFREE_TEXT
                mcbo.DisplayMember = "StringValue"
            Case CTextMemberStyle.gnINTEGER
                mcbo.DisplayMember = "IntegerValue"
            Case Else
                Generic.InternalError("Invalid style property")
        End Select

        If Me.mLastVal = "" Then
            mcbo.SelectedIndex = i
        Else
            mcbo.SelectedIndex = -1
            mcbo.Text = Me.mLastVal
        End If
    End Sub

    ''' <summary>
    ''' Committing an item clears mLastVal so DropDownClosed keeps that item rather than the earlier
    ''' typed text.
    ''' </summary>
    Private Sub mcbo_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles mcbo.SelectionChangeCommitted
        Me.mLastVal = ""
    End Sub

    ''' <summary>
    ''' Also fires for programmatic sets, which is why ResetData clears IsDirty after setting
    ''' values.
    ''' </summary>
    Private Sub Control_TextChanged(sender As Object, e As EventArgs) Handles mtxt.TextChanged, mcbo.TextChanged
        Dim actionButton As ActionButton

        Me.IsDirty = True

        ' Only file-path members feed enable triggers, matching the ".Ext" trigger ID.
        If Me.Style = CTextMemberStyle.gnFILE_PATH Then
            'Trigger enable on all action buttons on this section
            Me.ParentSection.TriggerEnable()
            'Trigger enable for any action buttons enabled by the file member
            For Each actionButton In Me.mActionButtons
                actionButton.TriggerEnable()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Setting Cancel keeps focus on the control until its value passes IsValid.
    ''' </summary>
    Private Sub Control_Validating(sender As Object, e As CancelEventArgs) Handles mtxt.Validating, mcbo.Validating
        Dim sMessage As String = Nothing
        Dim ctr As Control = Nothing

        If Not Me.IsValid(sMessage, ctr) Then
            ReportInvalidValueFromValidatingEvent(sMessage)
            e.Cancel = True
        End If
    End Sub

End Class
