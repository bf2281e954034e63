' Provides one labelled input field of a section: it is a textbox or an editable combobox, and
' path styles also get a browse button and action buttons. The field holds one line of a data
' file, checks the value against the rules for its Style, and can feed a mapper file layer. During
' syntax loading, CreateChildObject collects action buttons and OnSyntaxFileReadComplete parses
' the disallowed values. CreateControls then lays the field out. ResetData and OnReadDataFromFile
' fill the value, and OnWriteDataToFile saves it. Each entry point first calls
' CreateControlIfNecessary, and Style decides which value accessor is legal and how layout and
' validation behave.
Option Explicit On

Imports System.IO
Imports SELTERAMapper

Public Class CTextMember

    Inherits CSectionMember
    Implements IParent
    Implements IEnableTrigger

    'INPUT VARIABLES---------------------------------------------------------------------------------
    Public Property Style As CTextMemberStyle
    Public Property Caption As String
    Public Property Tag As String
    Public Property Tooltip As String
    Public Property BrowseTag As String
    Public Property BrowseTooltip As String
    Public Property Filter As String
    ''' <summary>
    ''' Read only by IsValid for file and directory styles. When False, the existence check on disk
    ''' is skipped.
    ''' </summary>
    Public Property PathMustExist As Boolean = True
    ''' <summary>
    ''' Checked only for free-text members. Blank paths are accepted whatever this says.
    ''' </summary>
    Public Property BlankValueAllowed As Boolean = True
    ''' <summary>
    ''' A pipe-separated list that OnSyntaxFileReadComplete splits into masDisallowedValues. IsValid
    ''' compares each entry with the text trimmed and without regard to case.
    ''' </summary>
    Public Property DisallowedValues As String
    ''' <summary>
    ''' Used for free text by OnReadDataFromFile, IsValid and the control's own MaxLength. With the
    ''' default of 0, any non-empty free text is longer than the limit.
    ''' </summary>
    Public Property MaxLength As Integer
    Public Property [Default] As String
    ''' <summary>
    ''' Alternating caption|value pairs. For example, "Low|1|High|10" gives two dropdown options.
    ''' When set, numeric and free-text styles get a combobox instead of a textbox.
    ''' </summary>
    Public Property SuggestedCaptionsAndValues As String


    'MAPPER
    Public Property IsMappable As Boolean = False
    ''' <summary>
    ''' The mapper properties are copied into the file layer each time GetMapperLayer_Worker runs.
    ''' </summary>
    Public Property MapperHeaderAlias As String = Nothing
    Property MapperElevationAlias As String = Nothing
    Property MapperDataStart As Integer = 1
    Property MapperDataStrict As Boolean = False

    'INTERNAL VARIABLES------------------------------------------------------------------------------
    Private masDisallowedValues() As String     'Strings that this member is not allowed to have as values
    Private mcontrol As Control
    ''' <summary>
    ''' Only one of mtxt and mcbo is ever created. Because they are WithEvents, the TextChanged and
    ''' Validating handlers attach when the field is assigned.
    ''' </summary>
    WithEvents mtxt As TextBox
    WithEvents mcbo As ComboBox
    Private mlbl As New Label
    WithEvents mcmdBrowse As New Button
    ''' <summary>
    ''' Guards CreateControlIfNecessary so that the control and its dropdown items are built only
    ''' once.
    ''' </summary>
    Private mbCreatedControl As Boolean = False
    ''' <summary>
    ''' The last string value reported through RaiseStringValueChanged, so the event fires only on a
    ''' real change. Because it starts as "", the first non-empty text is reported as a change from
    ''' "".
    ''' </summary>
    Private msOldValue As String = ""       'Keeps track of text member value changes
    ''' <summary>
    ''' Holds the combobox text captured when the list opens. A committed selection clears it, and
    ''' DropDownClosed uses it to decide whether to put typed text back.
    ''' </summary>
    Private mLastVal As String  'Used to handle combobox textchanged event
    ''' <summary>
    ''' Each button's Index is its position in this list. The count also shifts the browse button
    ''' left in CreateControls.
    ''' </summary>
    Friend mActionButtons As New List(Of ActionButton)
    ''' <summary>
    ''' For file paths this returns the uppercased result of SafeGetExtension. A path with no
    ''' extension gives ".", and an empty path gives "". Other styles always give "".
    ''' </summary>
    Friend Function IEnableTriggerCurrentValue() As String
        If Style = CTextMemberStyle.gnFILE_PATH Then
            Dim sValue As String = CurrentStringValue
            Dim sExt As String = ""
            If sValue <> vbNullString Then
                sExt = Generic.SafeGetExtension(sValue)
                If sExt = vbNullString Then sExt = "."
            End If
            Return sExt.ToUpper
        Else
            Return ""
        End If
    End Function
    Private Function IEnableTrigger_CurrentValue() As String Implements IEnableTrigger.CurrentValue
        Return IEnableTriggerCurrentValue()
    End Function
    ''' <summary>
    ''' Pairs with CurrentValue. A file-path member with ID "X" acts as trigger "X.Ext", and other
    ''' styles return "".
    ''' </summary>
    Private Function IEnableTrigger_ID() As String Implements IEnableTrigger.ID
        If Style = CTextMemberStyle.gnFILE_PATH Then
            Return ID & ".Ext"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' The child type is the text after the first five characters ("BEGIN"), trimmed and
    ''' uppercased. For example, "BEGIN ActionButton" gives "ACTIONBUTTON".
    ''' </summary>
    Public Function CreateChildObject(syntaxLine As String) As Object Implements IParent.CreateChildObject
        Dim sType As String = Trim(UCase(Mid$(syntaxLine, Len("BEGIN") + 1)))
        Select Case sType
            Case "ACTIONBUTTON"
                Dim ab As New ActionButton(Me)
                ab.Index = mActionButtons.Count
                mActionButtons.Add(ab)
                Return ab
            Case Else
                Throw New Exception("Unrecognised child type in syntax file entry: '" & sType & "'" & ErrorMessageHint)
        End Select
    End Function


    ''' <summary>
    ''' Runs after syntax loading. A blank or whitespace-only list gives a zero-length array, so the
    ''' disallowed loop in IsValid then does nothing.
    ''' </summary>
    Public Overrides Sub OnSyntaxFileReadComplete()
        If Len(Trim(DisallowedValues)) = 0 Then
            ReDim masDisallowedValues(-1)
        Else
            masDisallowedValues = Split(DisallowedValues, "|")
        End If
    End Sub


    Private Sub CreateControlIfNecessary()
        If mbCreatedControl Then Exit Sub

        'Create the main control 
        'only float and integer and free text members can have a combobox
        If SuggestedCaptionsAndValues = vbNullString Or Style = CTextMemberStyle.gnFILE_PATH Or Style = CTextMemberStyle.gnDIRECTORY_PATH Then
            mtxt = New TextBox
            mcontrol = mtxt
        Else
            mcbo = New ComboBox
            mcbo.DropDownStyle = ComboBoxStyle.DropDown
            mcontrol = mcbo
        End If
        ' For numeric styles, this Tag is what IsValid passes to ParseTag to get the allowed min
        ' and max.
        mcontrol.Tag = Tag

        'Create item for each of the captions and values
        If SuggestedCaptionsAndValues <> vbNullString And Style <> CTextMemberStyle.gnFILE_PATH And Style <> CTextMemberStyle.gnDIRECTORY_PATH Then
            Dim allCapsAndVals As New List(Of DropdownOption)
            Dim sNextCapAndVal() As String = Split(SuggestedCaptionsAndValues, "|")
            ' The pieces must pair up. For example, "A|1|B|2" splits into 4 pieces and makes two
            ' options.
            If (UBound(sNextCapAndVal) + 1) Mod 2 <> 0 Then Call InternalError("Must have a whole number of captions and values " & TypeName(Me) & " " & Caption)
            Dim sVal As String
            ' Even indexes hold captions and the next index holds the value. Numeric values go
            ' through Val, so "abc" becomes 0, and CInt rounds 2.5 to 2.
            For i As Integer = LBound(sNextCapAndVal) To UBound(sNextCapAndVal) Step 2
                sVal = Trim(sNextCapAndVal(i + 1))
                Dim sCap As String = Trim(sNextCapAndVal(i))
                Select Case Style
                Case CTextMemberStyle.gnFLOAT
                    allCapsAndVals.Add(New DropdownOption(sCap, Val(sVal)))
                Case CTextMemberStyle.gnINTEGER
                    allCapsAndVals.Add(New DropdownOption(sCap, CInt(Val(sVal))))
                Case CTextMemberStyle.gnFREE_TEXT
                    allCapsAndVals.Add(New DropdownOption(sCap, sVal))
                Case Else
                    Call InternalError("Invalid style property")
                End Select
            Next
            ' Display and value members show the bare value in the edit box. While the list is
            ' open, mcbo_DropDown switches the display to Description.
            mcbo.DataSource = allCapsAndVals
            Select Case Style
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
                Call InternalError("Invalid style property")
            End Select
        End If

        mbCreatedControl = True
    End Sub


    'Access value as a string
    Public Overrides Property CurrentStringValue As String
        Get
            ' Legal only for string styles. It reads mcontrol directly, so the control must
            ' already exist. Directory paths come back passed through PathWithBackslash.
            If Style <> CTextMemberStyle.gnFREE_TEXT And Style <> CTextMemberStyle.gnFILE_PATH And Style <> CTextMemberStyle.gnDIRECTORY_PATH Then
                Throw New Exception("String value can only be used for string or file path or directory path members")
            Else
                Dim sTextBoxValue As String = mcontrol.Text
                If Style = CTextMemberStyle.gnDIRECTORY_PATH Then
                    'Add backslash to directory paths
                    sTextBoxValue = PathWithBackslash(sTextBoxValue)
                End If
                Return sTextBoxValue
            End If
        End Get
        Set(ByVal value As String)
            ' Directory paths are passed through PathWithBackslash before display, so the stored
            ' text and the getter agree.
            If Style <> CTextMemberStyle.gnFREE_TEXT And Style <> CTextMemberStyle.gnFILE_PATH And Style <> CTextMemberStyle.gnDIRECTORY_PATH Then
                Throw New Exception("String value can only be used for string or file path or directory path members")
            Else
                If Style = CTextMemberStyle.gnDIRECTORY_PATH Then
                    'Add backslash to directory paths
                    value = PathWithBackslash(value)
                End If
                mcontrol.Text = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' The getter accepts float or integer styles, but the setter accepts only float.
    ''' </summary>
    Public Overrides Property CurrentDoubleValue As Double
        Get
            If Style <> CTextMemberStyle.gnFLOAT And Style <> CTextMemberStyle.gnINTEGER Then
                Throw New Exception("Double value can only be used for numerical members")
            Else
                Return Generic.StrictCDbl(mcontrol.Text)
            End If
        End Get

        Set(ByVal value As Double)
            If Style <> CTextMemberStyle.gnFLOAT Then
                Throw New Exception("Double value can only be used for numerical members")
            Else
                mcontrol.Text = Format$(value)
            End If
        End Set
    End Property


    ''' <summary>
    ''' The getter accepts only integer style, but the setter accepts both numeric styles.
    ''' </summary>
    Public Overrides Property CurrentIntegerValue As Integer
        Get
            If Style <> CTextMemberStyle.gnINTEGER Then
                Throw New Exception("Integer value can only be used for Integer members")
            Else
                Return Generic.StrictCInt(mcontrol.Text)
            End If
        End Get

        Set(ByVal value As Integer)
            If Style <> CTextMemberStyle.gnFLOAT And Style <> CTextMemberStyle.gnINTEGER Then
                Throw New Exception("Integer value can only be used for numerical members")
            Else
                mcontrol.Text = Format$(value)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Consumes exactly one line, matching the one line that OnWriteDataToFile writes. The control
    ''' is created first because every setter writes into mcontrol.
    ''' </summary>
    Protected Overrides Sub OnReadDataFromFile(file As CAbstractTextFile)
        Dim sLine As String

        CreateControlIfNecessary()

        'Read a line of data from file
        sLine = file.ReadNextLine

        Select Case Style
            Case CTextMemberStyle.gnFILE_PATH
                'The actual filename and extension should be extracted
                CurrentStringValue = CFilePathHelper.ExtractPathFromDataFileLine(sLine, ID)
            Case CTextMemberStyle.gnDIRECTORY_PATH
                CurrentStringValue = sLine
            Case CTextMemberStyle.gnFLOAT
                ' A blank line is reported. Otherwise Val takes the leading number, so "12.5abc"
                ' becomes 12.5.
                If Trim(sLine) = vbNullString Then InternalError("Expected floating point value for " & ID)
                CurrentDoubleValue = Val(sLine)
            Case CTextMemberStyle.gnINTEGER
                If Trim(sLine) = vbNullString Then InternalError("Expected integer value for " & ID)
                ' CInt rounds the value from Val, so "3.7" becomes 4.
                CurrentIntegerValue = CInt(Val(sLine))
            Case CTextMemberStyle.gnFREE_TEXT
                ' This uses the same MaxLength limit that IsValid applies later.
                If Len(sLine) > MaxLength Then InternalError("Text is too long for " & ID)
                CurrentStringValue = sLine
            Case Else
                Call InternalError("Invalid style property")
        End Select
    End Sub


    ''' <summary>
    ''' Applies Default according to Style. IsDirty is cleared at the end because each assignment
    ''' fires TextChanged, which sets it to True.
    ''' </summary>
    Public Overrides Sub ResetData()
        CreateControlIfNecessary()

        Select Case Style
            Case CTextMemberStyle.gnFILE_PATH
                ' An empty default clears the text directly instead of going through path
                ' extraction.
                If [Default] = vbNullString Then
                    mcontrol.Text = vbNullString
                Else
                    'extract the file path from the default string
                    Dim sFilePath As String = CFilePathHelper.ExtractPathFromDataFileLine([Default], [ID])
                    sFilePath = ReplaceInstallDir(sFilePath)
                    mcontrol.Text = sFilePath
                End If
            Case CTextMemberStyle.gnDIRECTORY_PATH, CTextMemberStyle.gnFREE_TEXT
                Dim sVal As String = [Default]
                If Style = CTextMemberStyle.gnDIRECTORY_PATH Then
                    sVal = ReplaceInstallDir(sVal)
                End If
                CurrentStringValue = sVal
            Case CTextMemberStyle.gnFLOAT
                ' Val of an empty Default is 0, so a numeric member with no default shows "0".
                CurrentDoubleValue = Val([Default])
            Case CTextMemberStyle.gnINTEGER
                CurrentIntegerValue = CInt(Val([Default]))
            Case Else
                Call InternalError("Invalid style property")
        End Select

        IsDirty = False
    End Sub


    ''' <summary>
    ''' Writes exactly one line per member, in the same style order that OnReadDataFromFile reads.
    ''' </summary>
    Protected Overrides Sub OnWriteDataToFile(file As CAbstractTextFile)
        CreateControlIfNecessary()

        Select Case Style
            Case CTextMemberStyle.gnFILE_PATH
                file.AddLine(CFilePathHelper.FilePathToDataLine(mcontrol.Text))
            Case CTextMemberStyle.gnFLOAT
                ' Blank numeric text is written as an empty line and is not parsed.
                If Trim(mcontrol.Text) = vbNullString Then
                    file.AddLine("")
                Else
                    file.AddLine(Generic.FormatDoubleForWriting(CurrentDoubleValue))
                End If
            Case CTextMemberStyle.gnINTEGER
                If Trim(mcontrol.Text) = vbNullString Then
                    file.AddLine("")
                Else
                    file.AddLine(Generic.FormatLongForWriting(CurrentIntegerValue))
                End If
            Case CTextMemberStyle.gnFREE_TEXT, CTextMemberStyle.gnDIRECTORY_PATH
                file.AddLine(CurrentStringValue)
            Case Else
                Call InternalError("Invalid style property")
        End Select
    End Sub

    ''' <summary>
    ''' On success, sMessage and ctr are left untouched. On failure, sMessage is the caption, two
    ''' newlines and the reason, and ctr is the control to focus. A disabled member always passes.
    ''' </summary>
    Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As Control) As Boolean
        If Me.Enabled = False Then Return True
        Dim sMessageOut As String

        CreateControlIfNecessary()

        Select Case Me.Style
            Case CTextMemberStyle.gnFILE_PATH, CTextMemberStyle.gnDIRECTORY_PATH
                Dim sPath As String = mcontrol.Text
                ' A path that is not required to exist, or an empty path, passes without touching
                ' the disk.
                If PathMustExist = False OrElse sPath = vbNullString Then
                    Return True
                ElseIf Style = CTextMemberStyle.gnFILE_PATH Then
                    If Not File.Exists(sPath) Then
                        sMessage = Me.Caption & vbNewLine & vbNewLine & gRM.LoadResString(10609)
                        ctr = mcontrol
                        Return False
                    Else
                        Return True
                    End If
                Else 'directory path cannot have linedefault - it is a user defined path.
                    If Not Directory.Exists(sPath) Then
                        sMessage = Me.Caption & vbNewLine & vbNewLine & gRM.LoadResString(10610) 'the folder specified cannot be reached.
                        ctr = mcontrol
                        Return False
                    Else
                        Return True
                    End If
                End If
            Case CTextMemberStyle.gnFLOAT, CTextMemberStyle.gnINTEGER
                'get min and max
                Dim sMin As String = ""
                Dim sMax As String = ""
                Dim sOther As String = ""
                'use the ParseTag routine
                Call Generic.ParseTag(mcontrol.Tag, sMin, sMax, sOther)
                Dim dMin As Double = Generic.StrictCDbl(sMin)
                Dim dMax As Double = Generic.StrictCDbl(sMax)
                'check if the value lies within the allowed range 
                Dim numberType As NumberTypeEnum
                ' Integer style rejects fractional input, while float style accepts integers and
                ' reals.
                If Me.Style = CTextMemberStyle.gnINTEGER Then
                    numberType = NumberTypeEnum.OnlyIntegers
                Else
                    numberType = NumberTypeEnum.IntegersAndReals
                End If
                sMessageOut = ManualRangeCheck(mcontrol.Text, dMin, dMax, True, numberType)
                'report an offending value
                If Len(sMessageOut) > 0 Then
                    sMessage = Me.Caption & vbNewLine & vbNewLine & sMessageOut
                    ctr = mcontrol
                    Return False
                Else
                    Return True
                End If
            Case CTextMemberStyle.gnFREE_TEXT
                Dim sText As String = mcontrol.Text
                ' Length is checked first, then blankness, then the disallowed list.
                If Len(sText) > MaxLength Then
                    sMessage = Me.Caption & vbNewLine & vbNewLine & gRM.ExpandTranslation(11000, Generic.TrimStr(Me.MaxLength))
                    ctr = mcontrol
                    Return False
                ElseIf Len(sText) = 0 And Not Me.BlankValueAllowed Then
                    sMessage = Me.Caption & vbNewLine & vbNewLine & gRM.LoadResString(11005)
                    ctr = mcontrol
                    Return False
                Else
                    'check if this details not one of those specifically disallowed
                    Dim bDisallowedValues As Boolean = True
                    ' The loop does not stop at the first match, so a repeated match only rewrites
                    ' the same message. " Foo " matches "foo".
                    For Each s As String In masDisallowedValues
                        If UCase(Trim(sText)) = UCase(Trim(s)) Then
                            sMessage = Me.Caption & vbNewLine & vbNewLine & gRM.LoadResString(11006)
                            ctr = mcontrol
                            bDisallowedValues = False
                        End If
                    Next s
                    Return bDisallowedValues
                End If

            Case Else
                Throw New Exception("Unexpected value of Me.Style")
        End Select
    End Function

    ''' <summary>
    ''' Path styles also enable the browse button and re-run each action button's own enable logic.
    ''' </summary>
    Protected Overrides Sub OnSetEnabled(newEnabled As Boolean)
        CreateControlIfNecessary()
        mcontrol.Enabled = newEnabled
        mlbl.Enabled = newEnabled
        If Style = CTextMemberStyle.gnFILE_PATH OrElse Style = CTextMemberStyle.gnDIRECTORY_PATH Then
            mcmdBrowse.Enabled = newEnabled
            For Each Button As ActionButton In mActionButtons
                Button.TriggerEnable()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Every call raises nTop past the row plus 5 pixels. Numeric and free-text styles also raise
    ''' nPreferredColumnTwoLeft to their value column's left edge, so AdjustColumnTwoLeft can line
    ''' up all members.
    ''' </summary>
    Public Overrides Sub CreateControls(ByVal container As Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)
        'Called by the section object when the QUAD file is loaded
        'Put controls onto specified container
        'add width of open file buttons

        Dim bFilePathOrDirectoryPathField As Boolean

        CreateControlIfNecessary()

        Select Case Style
            Case CTextMemberStyle.gnFLOAT, CTextMemberStyle.gnINTEGER, CTextMemberStyle.gnFREE_TEXT
                bFilePathOrDirectoryPathField = False
            Case CTextMemberStyle.gnFILE_PATH, CTextMemberStyle.gnDIRECTORY_PATH
                bFilePathOrDirectoryPathField = True
            Case Else
                Call InternalError("Invalid style value")
        End Select

        'Setup the static title label
        mlbl.AutoSize = True
        mlbl.Text = Caption
        mlbl.Visible = True
        container.Controls.Add(mlbl)
        mlbl.Left = 5
        mlbl.Top = nTop

        'Add main text control
        container.Controls.Add(mcontrol)

        ' Path fields put the label on its own line with the input below it. Other styles share
        ' one row with the label.
        If bFilePathOrDirectoryPathField Then
            nTop += mlbl.Height + 5
        End If

        'Add button to file path fields
        If bFilePathOrDirectoryPathField Then
            'Browse button
            container.Controls.Add(mcmdBrowse)
            With mcmdBrowse
                .Image = My.Resources.OpenIcon
                .Visible = True
                .CausesValidation = False
                .Top = nTop
                .Height = 25
                .Width = 30
                ' The browse button is placed right-aligned with a 10-pixel margin, leaving
                ' width+5 for each action button. For example, a client width of 400 with two
                ' action buttons gives 400-10-30-70 = 290.
                .Left = container.ClientSize.Width - 10 - .Width - mActionButtons.Count * (.Width + 5)
                .Anchor = AnchorStyles.Right Or AnchorStyles.Top
                ' A blank BrowseTag or BrowseTooltip is filled from resources and written back to
                ' the property, so later calls keep it.
                If BrowseTag = vbNullString Then
                    Select Case Style
                    Case CTextMemberStyle.gnFILE_PATH
                        BrowseTag = gRM.LoadResString(10615) 'Locate
                    Case CTextMemberStyle.gnDIRECTORY_PATH
                        BrowseTag = gRM.LoadResString(10616) 'Browse
                    Case Else
                        'Do nothing
                    End Select
                End If
                .Tag = BrowseTag
                If Me.BrowseTooltip = vbNullString Then
                    Select Case Style
                    Case CTextMemberStyle.gnFILE_PATH
                        BrowseTooltip = gRM.LoadResString(10615) 'Locate
                    Case CTextMemberStyle.gnDIRECTORY_PATH
                        BrowseTooltip = gRM.LoadResString(10616) 'Browse
                    End Select
                End If
                Me.ParentSection.SetTooltipForControl(mcmdBrowse, Me.BrowseTooltip)

                ' Action buttons are positioned against the browse button, so it must be placed
                ' first.
                For Each Button As ActionButton In mActionButtons
                    Button.CreateControl(container, mcmdBrowse)
                Next
            End With
        End If

        With mcontrol
            Select Case Style
            Case CTextMemberStyle.gnFLOAT, CTextMemberStyle.gnINTEGER
                ' The value column starts 5 pixels past the label's right edge or past 120,
                ' whichever is further. A label ending at 90 gives 125, and one ending at 150
                ' gives 155.
                .Left = Math.Max(mlbl.Right, 120) + 5
                nPreferredColumnTwoLeft = Math.Max(nPreferredColumnTwoLeft, .Left)
                .Width = 170
            Case CTextMemberStyle.gnFILE_PATH, CTextMemberStyle.gnDIRECTORY_PATH
                .Left = mlbl.Left + 5
                ' Path inputs stretch to 5 pixels short of the browse button.
                .Width = mcmdBrowse.Left - .Left - 5
            Case CTextMemberStyle.gnFREE_TEXT
                .Left = Math.Max(mlbl.Right, 120) + 5
                nPreferredColumnTwoLeft = Math.Max(nPreferredColumnTwoLeft, .Left)
                ' Free text stretches to 10 pixels short of the container's right edge.
                .Width = container.ClientSize.Width - 10 - .Left
            Case Else
                Call InternalError("Invalid style value")
            End Select
            .Top = nTop
            ' The height matches the label. For path styles it may grow later to match the
            ' buttons.
            .Height = mlbl.Height
            .Tag = Tag
            If Tooltip <> vbNullString Then
                Me.ParentSection.SetTooltipForControl(mcontrol, Tooltip)
            End If
            .Visible = True
        End With

        Select Case Style
        Case CTextMemberStyle.gnFREE_TEXT
            ' Free text may be a textbox or a combobox, so MaxLength is set on whichever one was
            ' created.
            If (TypeOf mcontrol Is System.Windows.Forms.TextBox) Then
                mtxt.MaxLength = Me.MaxLength
            ElseIf (TypeOf mcontrol Is System.Windows.Forms.ComboBox) Then
                mcbo.MaxLength = Me.MaxLength
            End If
        Case CTextMemberStyle.gnFILE_PATH, CTextMemberStyle.gnDIRECTORY_PATH
        Case CTextMemberStyle.gnFLOAT, CTextMemberStyle.gnINTEGER
        Case Else
            Call InternalError("Invalid style value")
        End Select
        Select Case Me.Style
        Case CTextMemberStyle.gnFILE_PATH
            ' mtxt is always set here because path styles always get a textbox.
            mtxt.AutoCompleteSource = AutoCompleteSource.FileSystem
            mtxt.AutoCompleteMode = AutoCompleteMode.Suggest
        Case CTextMemberStyle.gnDIRECTORY_PATH
            mtxt.AutoCompleteSource = AutoCompleteSource.FileSystemDirectories
            mtxt.AutoCompleteMode = AutoCompleteMode.Suggest
        End Select
        Select Case Style
        Case CTextMemberStyle.gnFREE_TEXT
            mcontrol.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        Case CTextMemberStyle.gnFILE_PATH, CTextMemberStyle.gnDIRECTORY_PATH
            mcontrol.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        Case CTextMemberStyle.gnFLOAT
        Case CTextMemberStyle.gnINTEGER
        Case Else
            Call InternalError("Invalid style value")
        End Select

        If bFilePathOrDirectoryPathField Then
            ' The browse button, action buttons and input are made the same height, and the taller
            ' one sets how far nTop advances.
            mcmdBrowse.Height = Math.Max(mcontrol.Height, mcmdBrowse.Height)
            For Each Button As ActionButton In mActionButtons
                Button.Button.Height = mcmdBrowse.Height
            Next
            If mcontrol.Height < mcmdBrowse.Height Then
                mcontrol.AutoSize = False
                mcontrol.Height = mcmdBrowse.Height
            End If
            nTop += Math.Max(mcontrol.Height, mcmdBrowse.Height) + 5
        Else
            nTop += Math.Max(mlbl.Height, mcontrol.Height) + 5
        End If
    End Sub

    ''' <summary>
    ''' Runs after all members are laid out. Numeric inputs move to the shared column. Free text
    ''' also shrinks by the shift so its right edge stays put: for example, left 125 and width 275
    ''' moved to 155 gives width 245 and the right edge still at 400.
    ''' </summary>
    Public Overrides Sub AdjustColumnTwoLeft(ByVal nColumnTwoLeft As Integer, ByRef nWidthForHorizontalScrollbar As Integer)
        With mcontrol
            Select Case Style
                Case CTextMemberStyle.gnFLOAT, CTextMemberStyle.gnINTEGER
                    .Left = nColumnTwoLeft
                    nWidthForHorizontalScrollbar = .Right
                Case CTextMemberStyle.gnFILE_PATH, CTextMemberStyle.gnDIRECTORY_PATH
                    nWidthForHorizontalScrollbar = nColumnTwoLeft
                Case CTextMemberStyle.gnFREE_TEXT
                    Dim nOldLeft As Integer = .Left
                    .Left = nColumnTwoLeft
                    .Width = .Width - (.Left - nOldLeft)
                    nWidthForHorizontalScrollbar = nColumnTwoLeft
                Case Else
                    Call InternalError("Invalid style value")
            End Select
        End With
    End Sub
    '------------MAPPER------------------------------------------------------
    Public Overrides Function IsMapperLayer() As Boolean
        Return Me.IsMappable
    End Function
    Private mFileLayer As SELTERAMapper.FileLayer
    ''' <summary>
    ''' The layer is fetched from the main form once and reused. Every call refreshes it from the
    ''' current path, enabled state and mapper properties, and a disabled member gives a hidden
    ''' layer.
    ''' </summary>
    Protected Overrides Function GetMapperLayer_Worker() As ILayer
        If mFileLayer Is Nothing Then
            mFileLayer = gMainForm.MapperGetFileLayer
        End If
        mFileLayer.FilePath = CurrentStringValue
        mFileLayer.Hidden = Not Me.Enabled
        mFileLayer.Name = MapperLayerName 'Can only come from the DAT file
        mFileLayer.LayerType = MapperLayerType 'Only from XML file
        mFileLayer.HeaderAlias = Me.MapperHeaderAlias
        mFileLayer.ElevationAlias = Me.MapperElevationAlias
        mFileLayer.DataStart = Me.MapperDataStart
        mFileLayer.Strict = Me.MapperDataStrict
        Return mFileLayer
    End Function

    ''' <summary>
    ''' The dialog opens at the current text. Only OK replaces the text and marks the member dirty,
    ''' so Cancel changes nothing.
    ''' </summary>
    Private Sub mcmdBrowse_Click(sender As System.Object, e As System.EventArgs) Handles mcmdBrowse.Click
        CreateControlIfNecessary()
        Dim sPath As String = Nothing
        Dim bOKPressed As Boolean
        Select Case Style
            Case CTextMemberStyle.gnFILE_PATH
                Call Generic.OpenDialog(sPath, bOKPressed, Filter, mcontrol.Text)
            Case CTextMemberStyle.gnDIRECTORY_PATH
                Call Generic.BrowseForFolderDialog(sPath, bOKPressed, mcontrol.Text)
            Case Else
                Throw New Exception("Unexpected Style value")
        End Select
        If bOKPressed Then
            mcontrol.Text = sPath
            IsDirty = True
        End If
    End Sub

    ''' <summary>
    ''' Saves the typed text before the list opens and shows captions by switching the display to
    ''' Description.
    ''' </summary>
    Private Sub mcbo_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles mcbo.DropDown
        mLastVal = mcbo.Text
        Me.mcbo.DisplayMember = "Description"
        Generic.Combobox_OnDropDown_AutofitContents(mcbo)
    End Sub

    ''' <summary>
    ''' The selected index is read before DisplayMember is restored and applied again afterwards. If
    ''' text was typed and no item was committed, the typed text is put back with no selection.
    ''' </summary>
    Private Sub mcbo_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles mcbo.DropDownClosed
        Dim iSelIndex As Integer
        If mLastVal = vbNullString Then iSelIndex = mcbo.SelectedIndex
        Select Case Style
        Case CTextMemberStyle.gnFLOAT
            mcbo.DisplayMember = "DoubleValue"
        Case CTextMemberStyle.gnFREE_TEXT
            mcbo.DisplayMember = "StringValue"
        Case CTextMemberStyle.gnINTEGER
            mcbo.DisplayMember = "IntegerValue"
        Case Else
            Call InternalError("Invalid style property")
        End Select
        If mLastVal = vbNullString Then
            mcbo.SelectedIndex = iSelIndex
        Else
            'Typed a value not one of the suggested captions
            mcbo.SelectedIndex = -1
            mcbo.Text = mLastVal
        End If

    End Sub

    ''' <summary>
    ''' A committed pick clears mLastVal, so DropDownClosed keeps the chosen item instead of the
    ''' typed text.
    ''' </summary>
    Private Sub mcbo_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles mcbo.SelectionChangeCommitted
        mLastVal = ""
    End Sub

    ''' <summary>
    ''' Any edit marks the member dirty. For file paths, the section and action-button triggers are
    ''' re-run, because the extension feeds IEnableTrigger. String styles raise the change only when
    ''' the value really differs.
    ''' </summary>
    Private Sub Control_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mcbo.TextChanged, mtxt.TextChanged
        IsDirty = True

        If Style = CTextMemberStyle.gnFILE_PATH Then
            ParentSection.TriggerEnable()
            For Each Button As ActionButton In mActionButtons
                Button.TriggerEnable()
            Next
        End If

        If Style = CTextMemberStyle.gnFREE_TEXT Or Style = CTextMemberStyle.gnFILE_PATH Or Style = CTextMemberStyle.gnDIRECTORY_PATH Then
            Dim sVal As String = Me.CurrentStringValue
            If sVal <> msOldValue Then
                RaiseStringValueChanged(msOldValue, sVal)
                msOldValue = sVal
            End If
        End If
    End Sub

    ''' <summary>
    ''' When validation fails, the message is reported and Cancel keeps focus in the field.
    ''' </summary>
    Private Sub Control_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles mcbo.Validating, mtxt.Validating
        Dim sMessage As String = Nothing
        Dim ctrFocus As Control = Nothing
        If Not IsValid(sMessage, ctrFocus) Then
            QUAD.ReportInvalidValueFromValidatingEvent(sMessage)
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Gives callers the input control, creating it first if necessary.
    ''' </summary>
    Friend Function GetMainControl() As Control
        CreateControlIfNecessary()
        Return mcontrol
    End Function


End Class
