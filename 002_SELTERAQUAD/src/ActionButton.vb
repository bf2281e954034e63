''' <summary>
''' The button beside a file field; a click opens the field's file in the viewer, runs CommandLine
''' on it, or shows it in the mapper.
''' </summary>
Friend Class ActionButton
  Inherits Object 'ActionButton is not a CTextMember or a CTextSectionItem

  ''' ActionButton objects have a link to their parentTextMember, although the link is one-way only.
  ''' The parentTextMember never gets passed as a reference to the object.
  Private parentTextMember As CTextMember

  Public Enum ActionButtonAction
    Viewer = 0
    CommandLine = 1
    Mapper = 2
  End Enum

  ''' <summary>
  ''' The Icon property. When the control is created (not when the
  ''' properties are created from the syntax file),
  ''' ActionButton Icon is translated by GetImageFromSyntaxFileIconString.
  ''' </summary>
  Public Property Icon As String

  ''' <summary>
  ''' The tooltip text
  ''' </summary>
  Public Property Tooltip As String

  ''' <summary>
  ''' The action button tag property
  ''' </summary>
  Public Property Tag As String

  ''' <summary>
  ''' Enum indicating  the action to take when the button is clicked
  ''' </summary>
  Public Property Action As ActionButtonAction = ActionButtonAction.Viewer
  ''' <summary>
  ''' The command line to execute when the button is clicked
  ''' </summary>
  Public Property CommandLine As String

  ''' <summary>
  ''' The Windows control to display the Action button
  ''' </summary>
  Friend WithEvents Button As New Button

  ''' <summary>
  ''' The order in which the button should appear in the container
  ''' </summary>
  Friend Index As Integer
  ''' <summary>
  ''' A preceding "Ext" token will be added to the enabling rules
  ''' of the action button to distinguish it from any Text
  ''' or the Label (which are assigned an empty ID by default)
  ''' when setting the enabling rules.
  ''' </summary>
  Friend Const PSEUDO_EXT_ID = "Ext"

  ''' <summary>
  ''' The externally-facing property to set and obtain the enabling rules,
  ''' without the "Ext" prefix internally added.
  ''' </summary>
  Public Property ExtEnablingRules As String
    Get
      Return msExtEnablingRules
    End Get
    Set
      ' TriggerEnable builds the prefixed rules only once, so later changes here would never reach
      ' the implementer.
      If Not objEnableTargetImplementer Is Nothing Then
        Throw New Exception("ActionButton ExtEnablingRules cannot be set after TriggerEnable has been called")
        'Because ExtEnablingRules is used by TriggerEnable to set objEnableTargetImplementer.EnablingRules, and to do so needs to add the "Ext" token. So it would appear, at the moment, that there would be no value in ever changing a rule.
      Else
        msExtEnablingRules = Value
      End If
    End Set
  End Property

  Friend Sub New(ByVal _parentTextMember As CTextMember)
    'Set parentTextMember as a one-way link to the intended parent
    parentTextMember = _parentTextMember
  End Sub

  'Each ActionButton implements its own copy of objEnableTargetImplementer, all of which are feeding to a single enabling trigger (the QCSupported exable)
  'It seems a better solution than them both using the same implementer - which would be the alternative if Text implemented ITarget, so that I only had to trigger
  'its value out in one place, NOT now, which would revert back to every member needing to know about its targets.
  'However, the ActionButton object is CONTAINED within Text, an implementation detail that it would probably be nice to conceal.
  Dim objEnableTargetImplementer As CEnableTargetImplementer = Nothing

  Dim msExtEnablingRules As String = "" 'Holds the ActionButton's ExtEnablingRules, without the added "Ext" token

  Friend Sub TriggerEnable()

    If objEnableTargetImplementer Is Nothing Then
      objEnableTargetImplementer = New CEnableTargetImplementer
      ' "Ext<>" is always the first rule; each user rule gets the prefix, e.g. "a|b" becomes
      ' "Ext<>|Exta|Extb".
      Dim sTargetImplementationRules As String = PSEUDO_EXT_ID + "<>"
      If ExtEnablingRules <> "" Then
        sTargetImplementationRules = sTargetImplementationRules + "|" + PSEUDO_EXT_ID + Replace(ExtEnablingRules, "|", "|" + PSEUDO_EXT_ID)
      End If
      objEnableTargetImplementer.EnablingRules = sTargetImplementationRules
    End If

    ' The parent's current value is reported under the ID "Ext", so only the prefixed rules test
    ' it.
    objEnableTargetImplementer.Update(New Object() {New ActionButtonTrigger(Me.parentTextMember.IEnableTriggerCurrentValue)}, Nothing)

    ' Both the rules and the parent member must be enabled.
    Button.Enabled = objEnableTargetImplementer.Enabled And Me.parentTextMember.Enabled

  End Sub

  Friend Sub CreateControl(ByVal container As Control, ByVal templateButton As Button)

    'BUG 5656
    'Using the container control (which is the FirstColumnPanel) and object properties to
    'define the button and determine the enabled/disabled look - size, location, image, etc.
    container.Controls.Add(Button)

    ' CommandLine buttons without an icon get the view icon.
    If Icon = "" Then
      If Action = ActionButtonAction.Mapper Then
        Icon = "%MapperIcon%"
      Else
        Icon = "%ViewIcon%"
      End If
    End If

    Dim imgIcon As Image = GetImageFromSyntaxFileIconString(Icon)
    Button.Image = imgIcon

    With Button
      .Visible = True
      .Top = templateButton.Top
      .Size = templateButton.Size
      ' Buttons line up from the right, with the highest Index rightmost. E.g. width 20 with 3
      ' buttons: Index 0 at ClientWidth-80, Index 2 at ClientWidth-30.
      .Left = container.ClientSize.Width - 10 - .Width - (parentTextMember.mActionButtons.Count - Index - 1) * (.Width + 5)
      .Anchor = AnchorStyles.Right Or AnchorStyles.Top

      ' CommandLine buttons get no default Tag or Tooltip.
      If Tag = "" Then
        Select Case Action
          Case ActionButtonAction.Mapper : Tag = gRM().LoadResString(11001)
          Case ActionButtonAction.Viewer : Tag = gRM().LoadResString(11002)
          Case Else
        End Select
      End If

      .Tag = Tag

      If Tooltip = "" Then
        Select Case Action
          Case ActionButtonAction.Mapper : Tooltip = gRM().LoadResString(11003)
          Case ActionButtonAction.Viewer : Tooltip = gRM().LoadResString(11004)
          Case Else
        End Select
      End If
      parentTextMember.ParentSection.SetTooltipForControl(Button, Tooltip)

    End With


  End Sub

  Private Class ActionButtonTrigger
    Implements IEnableTrigger
    Public Property Value As String
    Public Sub New(Value As String)
      Me.Value = Value
    End Sub
    Public Function CurrentValue() As String Implements IEnableTrigger.CurrentValue
      Return Me.Value
    End Function

    Public Function ID() As String Implements IEnableTrigger.ID
      Return PSEUDO_EXT_ID
    End Function
  End Class

  Private Sub Button_Click(sender As Object, e As EventArgs) Handles Button.Click
    Dim sFileName As String = parentTextMember.CurrentStringValue
    ' An empty field shows a message and no action runs.
    If sFileName = "" Then
      MsgBox(gRM().LoadResString(1213), MsgBoxStyle.Information, Nothing)
      Exit Sub
    End If
    Select Case Me.Action
      Case ActionButtonAction.CommandLine
        ExecuteCommandLine(sFileName)
      Case ActionButtonAction.Viewer
        ExecuteViewer(sFileName)
      Case ActionButtonAction.Mapper
        ExecuteMapper(sFileName)
      Case Else
        Throw New Exception("Unexpected value of ActionButton.Action")
    End Select
  End Sub

  Private Sub ExecuteCommandLine(sFileName As String)
    ' Names with invalid path characters are refused before they go into a command line.
    If sFileName.IndexOfAny(IO.Path.GetInvalidPathChars()) >= 0 Then
      MsgBox(gRM().ExpandTranslation(1214, sFileName), MsgBoxStyle.Information, Nothing)
      Exit Sub
    End If
    Dim sFileArgument As String = sFileName
    ' A trailing backslash would escape the closing quote, so it is doubled: C:\dir\ becomes
    ' "C:\dir\\".
    If sFileArgument.EndsWith("\") Then
      sFileArgument &= "\"
    End If
    sFileArgument = """" & sFileArgument & """"

    Dim sCmd As String = Me.CommandLine
    sCmd = ReplaceInstallDir(sCmd)
    ' The quoted form is matched first so an already quoted %File% is not quoted twice. The lambda
    ' stops "$" in a file name being read as a substitution pattern.
    sCmd = System.Text.RegularExpressions.Regex.Replace(sCmd, """%File%""|%File%", Function(m) sFileArgument)

    Try
      ' The call does not wait for the process; a failure to start it is logged and shown.
      Shell(sCmd, AppWinStyle.NormalFocus, False, -1)
    Catch excExc As Exception
      Dim sMessage As String = "Error when trying to execute command line." & vbNewLine & sCmd & vbNewLine & _
        "ActionButton.Button.Click" & vbNewLine
      Trace.WriteLine(sMessage & excExc.ToString)
      MsgBox(sMessage & If(gbShowExceptionStackTrace, excExc.ToString, excExc.Message), MsgBoxStyle.OkOnly, Nothing)
    End Try

  End Sub


  ''' <summary>
  ''' The file is not checked for existence here.
  ''' </summary>
  Private Sub ExecuteViewer(sFileName As String)
    'Call the standard code.
    OpenInViewer(sFileName, ",", True, False)
  End Sub

  Private Sub ExecuteMapper(sFile As String)
    'First make sure the file exists
    If Not IO.File.Exists(sFile) Then
      MsgBox(gRM().ExpandTranslation(1214, sFile), MsgBoxStyle.Information, Nothing)
      Exit Sub
    End If
    gMainForm.ShowMapperLayer(parentTextMember.MapperLayerType, "")
  End Sub

End Class
