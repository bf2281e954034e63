' Holds the typed choices for dropdown lists, and manages the action buttons placed beside a text
' member. Each button opens the member's current file in a viewer or mapper, or runs a command
' line built from it. It is enabled through rules tested against the member's current value. The
' enums and interfaces below are shared by the rest of the program's page and enabling code.
Option Strict On

''' <summary>
''' Each instance carries one value whose kind is fixed by which constructor overload ran; myType
''' records that kind and the typed accessors check it.
''' </summary>
Friend Class DropdownOption


    Private myIntegerValue As Integer
    Private myDoubleValue As Double
    Private myStringValue As String
    Private myDescription As String
    Private myType As DropdownType

    Enum DropdownType
        IntegerDropdown = 1
        DoubleDropdown = 2
        StringDropdown = 3
        None = 0
    End Enum

    Sub New(strDescription As String, iValue As Integer)
        myIntegerValue = CInt(iValue)
        myStringValue = CStr(iValue)
        myDescription = strDescription
        myType = DropdownType.IntegerDropdown
    End Sub

    Sub New(strDescription As String, dValue As Double)
        myDoubleValue = CDbl(dValue)
        ' CStr formats with the current culture, so 2.5 may be stored as "2.5" or "2,5" depending
        ' on the machine's settings.
        myStringValue = CStr(dValue)
        myDescription = strDescription
        myType = DropdownType.DoubleDropdown
    End Sub

    Sub New(strDescription As String, sValue As String)
        myStringValue = CStr(sValue)
        myDescription = strDescription
        myType = DropdownType.StringDropdown
    End Sub

    ReadOnly Property IntegerValue() As Integer
        Get
            ' InternalError is reported when the caller asks for the wrong kind; if that call
            ' returns, the field is still returned, and it is 0 for a value never set.
            If myType <> DropdownType.IntegerDropdown Then
                InternalError("Invalid Value type. Expected an Integer.")
            End If
            Return myIntegerValue
        End Get
    End Property

    ReadOnly Property DoubleValue() As Double
        Get
            If myType <> DropdownType.DoubleDropdown Then
                InternalError("Invalid Value type. Expected a Double.")
            End If
            Return myDoubleValue
        End Get
    End Property

    ReadOnly Property StringValue() As String
        Get
            If myType <> DropdownType.StringDropdown Then
                InternalError("Invalid Value type. Expected a String.")
            End If
            Return myStringValue
        End Get
    End Property

    ReadOnly Property Description() As String
        Get
            Return myDescription
        End Get
    End Property
End Class

Friend Class ActionButton

    ''' <summary>
    ''' Wraps the text member's current value as a trigger whose ID is always PSEUDO_EXT_ID, so
    ''' enabling rules prefixed with "Ext" are tested against that text.
    ''' </summary>
    Private Class ActionButtonTrigger

        Implements IEnableTrigger

        Public Property Value As String

        Sub New(ByVal Value As String)
            Me.Value = Value
        End Sub
        Public Function CurrentValue() As String Implements IEnableTrigger.CurrentValue
            Return Me.Value
        End Function

        Public Function ID() As String Implements IEnableTrigger.ID
            Return PSEUDO_EXT_ID
        End Function

    End Class

    Enum ActionButtonAction
        Viewer = 0
        CommandLine = 1
        Mapper = 2
    End Enum

    Public Property Icon As String
    Public Property Tooltip As String
    Public Property Tag As String
    Public Property Action As ActionButtonAction = ActionButtonAction.Viewer
    Public Property CommandLine As String

    Private parentTextMember As CTextMember
    Friend WithEvents Button As New Windows.Forms.Button
    Friend Index As Integer

    Private objEnableTargetImplementer As CEnableTargetImplementer = Nothing

    Friend Const PSEUDO_EXT_ID$ = "Ext"

    Property ExtEnablingRules As String
        Get
            Return msExtEnablingRules
        End Get
        Set(value As String)
            ' The rules are read only once, when TriggerEnable first builds the implementer, so a
            ' later change would have no effect; the setter refuses it instead.
            If objEnableTargetImplementer IsNot Nothing Then _
                Throw New Exception("ActionButton ExtEnablingRules cannot be set after TriggerEnable has been called")
            msExtEnablingRules = value
        End Set
    End Property

    Private msExtEnablingRules$ = ""

    Friend Sub New(_parentTextMember As CTextMember)

        Me.parentTextMember = _parentTextMember

    End Sub

    Friend Sub TriggerEnable()

        If objEnableTargetImplementer Is Nothing Then    ' Create the implementer if this has not yet been done
            objEnableTargetImplementer = New CEnableTargetImplementer
            Dim sEnablingRules$ = "Ext<>"                ' Should be enabled unless possibly disabled by the text member's text box
            ' Each alternative is given the "Ext" prefix; for example "<>abc|=x" becomes
            ' "Ext<>|Ext<>abc|Ext=x".
            If ExtEnablingRules <> "" Then sEnablingRules &= "|Ext" & Replace(ExtEnablingRules, "|", "|Ext")
            objEnableTargetImplementer.EnablingRules = sEnablingRules
        End If

        ' The text member's value is re-read on every call, so this must be called again whenever
        ' that text changes.
        objEnableTargetImplementer.Update(New Object() {New ActionButtonTrigger(parentTextMember.IEnableTriggerCurrentValue)}, Nothing)

        ' The button is enabled only when the rules pass and the text member itself is enabled.
        Button.Enabled = objEnableTargetImplementer.Enabled And parentTextMember.Enabled

    End Sub

    Friend Sub CreateControl(ByVal container As Windows.Forms.Control, ByVal templateButton As System.Windows.Forms.Button)

        container.Controls.Add(Button)

        ' Only Mapper and Viewer get a default icon; CommandLine falls to the view icon too.
        If Icon = "" Then
            If [Action] = ActionButtonAction.Mapper Then
                Icon = "%MapperIcon%"
            Else
                Icon = "%ViewIcon%"
            End If
        End If

        Dim oPicture As Drawing.Image = GetImageFromSyntaxFileIconString(Icon)

        With Button
            .Image = oPicture
            .Visible = True
            .Top = templateButton.Top
            .Size = templateButton.Size
            ' Buttons are right-aligned in order of Index, 5 pixels apart. For example, with a
            ' client width of 400, a button width of 24 and three buttons, Index 0 sits at
            ' 400-10-24-2*29 = 308 and Index 2 at 366.
            .Left = container.ClientSize.Width - 10 - .Width - (parentTextMember.mActionButtons.Count - Index - 1) * (.Width + 5)
            .Anchor = Windows.Forms.AnchorStyles.Top Or Windows.Forms.AnchorStyles.Right
            ' A CommandLine button gets no default tag or tooltip, so these stay empty unless set.
            If Tag = "" Then
                Select Case Action
                    Case ActionButtonAction.Mapper : Tag = gRM.LoadResString(11001)
                    Case ActionButtonAction.Viewer : Tag = gRM.LoadResString(11002)
                End Select
            End If
            .Tag = Tag
            If Tooltip = "" Then
                Select Case Action
                    Case ActionButtonAction.Mapper : Tooltip = gRM.LoadResString(11003)
                    Case ActionButtonAction.Viewer : Tooltip = gRM.LoadResString(11004)
                End Select
            End If
            parentTextMember.ParentSection.SetTooltipForControl(Button, Tooltip)
        End With

    End Sub

    Private Sub Button_Click(sender As Object, e As EventArgs) Handles Button.Click
        Dim sFileName$ = parentTextMember.CurrentStringValue
        ' An empty value only shows a message, and no action runs.
        If sFileName = "" Then
            MsgBox(gRM.LoadResString(1213), MsgBoxStyle.Information, Nothing)
        Else
            Select Case Action

                Case ActionButtonAction.CommandLine
                    ExecuteCommandLine(sFileName)

                Case ActionButtonAction.Viewer
                    ExecuteViewer(sFileName)

                Case ActionButtonAction.Mapper
                    ExecuteMapper(sFileName)

                Case Else
                    Throw New Exception("Unexpected value of ActionButton.Action")
            End Select

        End If

    End Sub

    Private Sub ExecuteCommandLine(sFileName As String)

        Dim sCommandLine$ = CommandLine
        ' The install directory is expanded before %File% is substituted, so text inside the file
        ' name is never itself expanded.
        sCommandLine = ReplaceInstallDir(sCommandLine)
        sCommandLine = Replace(sCommandLine, "%File%", sFileName)

        Try
            Shell(sCommandLine, AppWinStyle.NormalFocus)
        Catch ex As Exception
            Dim sDetails$ = "Error when trying to execute command line." & vbCrLf & sCommandLine & vbCrLf & "ActionButton.Button.Click" & vbCrLf & ex.ToString
            Trace.WriteLine(sDetails)
            MsgBox(sDetails, MsgBoxStyle.OkOnly, Nothing)
        End Try

    End Sub

    Private Sub ExecuteViewer(sFileName As String)

        OpenInViewer(sFileName, ",", True, False)

    End Sub

    Private Sub ExecuteMapper(sFile As String)

        ' The mapper is opened by the member's layer type, not by the file name; the name is used
        ' only for this existence check.
        If Not IO.File.Exists(sFile) Then
            MsgBox(gRM.ExpandTranslation(1214, sFile), MsgBoxStyle.Information, Nothing)
        Else
            gMainForm.ShowMapperLayer(parentTextMember.MapperLayerType, "")
        End If

    End Sub
End Class

Public Enum CurrentFileBehaviourEnum

    PromptToSaveIfNecessary

    OmitFileIfNoMatchingFile

    DisableMenuIfNoMatchingFile

End Enum

Public Enum CTextMemberStyle

    gnUNSET_INVALID

    gnFREE_TEXT

    gnFLOAT

    gnINTEGER

    gnFILE_PATH

    gnDIRECTORY_PATH

End Enum


Public Interface IParent

    Function CreateChildObject(syntaxLine As String) As Object

End Interface

Public Interface ISymbolTable

    Function GetValue(ID As String) As String

End Interface

''' <summary>
''' The enabling code matches a trigger's ID against rule prefixes and tests its CurrentValue.
''' </summary>
Public Interface IEnableTrigger

    Function CurrentValue() As String

    Function ID() As String

End Interface

Public Enum ArrayColumnMapperTypeEnum
    ''' <summary>
    ''' The first member is 0, which marks a column with no mapper role.
    ''' </summary>
    _None

    X
    Y
    Name
    Diameter
    Elevation
    Depth
    Width
End Enum

Public Enum ArrayColumnDataTypeEnum

    FloatingPointData
    IntegerData
    StringData
    OptionData
    FilePathData
    FilePathBrowseButton
    DateData

End Enum

Public Enum GridCellMapperTypeEnum
    ''' <summary>
    ''' The first member is 0, which marks a cell with no mapper role.
    ''' </summary>
    _None

    XMin
    XMax
    YMin
    YMax

End Enum

Public Enum GridCellDataTypeEnum

    ReadOnlyData
    FloatingPointData
    IntegerData
    StringData
    FilePathData

End Enum

Public Enum ExpressionTokenType
    ''' <summary>
    ''' Invalid is 0, so an unassigned token type reads as Invalid.
    ''' </summary>
    Invalid = 0

    [Operator] = 1
    Operand = 2
    LeftParenthesis = 3
    RightParenthesis = 4

End Enum
