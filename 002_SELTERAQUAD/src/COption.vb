''' <summary>
''' Shows a labelled drop-down list whose entries come either from a fixed caption|value string or
''' from a values source. The values source is queried again when the list is shown, entered,
''' validated or written, and when an entry is set. The selected entry's value is what is saved,
''' loaded, checked by IsValid and returned to enable triggers. Changing the selection marks the
''' member dirty and notifies the parent section. While a data file is being read, the raw line is
''' held and returned as it is, and it is applied to the list only in OnReadDataFromFileComplete.
''' The values-source object is created in OnSyntaxFileReadComplete, which must run before any
''' refresh that prompts the user.
''' </summary>
Public Class COption
  Inherits CSectionMember
  Implements IEnableTrigger

  Public Property Caption As String
  Public Property Tag As String
  Public Property Tooltip As String
  Public Property [Default] As String
  Public Property ValuesSource As String

  Private msCaptionsAndValues As String

  Private WithEvents mValuesSource As CValuesSource = Nothing

  Private mnNumItems As Integer = 0
  ''' <summary>
  ''' Holds the items parsed from CaptionsAndValues. ResetData uses the first of them as the default
  ''' when there is neither a Default nor a values source.
  ''' </summary>
  Private masItems() As ComboBoxItemForCOption

  ''' <summary>
  ''' While this is set, the CurrentStringValue getter returns msDataFileLine instead of the value
  ''' of the combo's selection.
  ''' </summary>
  Private mbReadingDataFile As Boolean = False
  Private msDataFileLine As String

  Private WithEvents mcbo As New ComboBox

  Public Property CaptionsAndValues() As String
    Get
      Return msCaptionsAndValues
    End Get
    Set(value As String)
      msCaptionsAndValues = value

      Dim i As Integer
      ' For example, "Yes|1|No|0" splits into four parts and gives the items Yes→1 and No→0. Both
      ' captions and values are trimmed.
      Dim asParts() As String = Split(msCaptionsAndValues, "|")

      ' UBound+1 is the number of parts, and an odd count means a caption has no value.
      If (UBound(asParts) + 1) Mod 2 <> 0 Then
        Generic.InternalError("Must have a whole number of captions and values " + TypeName(Me) + " " + ID)
      End If

      For i = LBound(asParts) To UBound(asParts) Step 2
        Dim oItem As New ComboBoxItemForCOption
        oItem.Caption = Trim(asParts(i))
        oItem.Value = Trim(asParts(i + 1))
        mnNumItems = mnNumItems + 1
        ReDim Preserve masItems(mnNumItems - 1)
        masItems(mnNumItems - 1) = oItem
      Next

      ' The combo is rebuilt from the whole item array.
      mcbo.Items.Clear()
      For Each oListItem As ComboBoxItemForCOption In masItems
        mcbo.Items.Add(oListItem)
      Next
    End Set
  End Property

  Public Overrides Property CurrentStringValue() As String
    Get
      Dim sResult As String
      If mbReadingDataFile Then
        sResult = msDataFileLine
      Else
        Dim oItem As ComboBoxItemForCOption = CType(mcbo.SelectedItem, ComboBoxItemForCOption)
        If oItem Is Nothing Then
          sResult = ""
        Else
          sResult = oItem.Value
        End If
      End If
      Return sResult
    End Get
    Set(value As String)
      ' An empty value clears the selection without any lookup and without raising an error.
      If value = "" Then
        mcbo.SelectedIndex = -1
        Return
      End If

      mbPreventRecursion = True
      Dim bFound As Boolean = False

      ' The list is refreshed from the values source first, so the value is matched against its
      ' current entries.
      If ValuesSource <> "" Then
        GetOptionsFromValuesSource(False)
      End If

      For Each oItem As ComboBoxItemForCOption In mcbo.Items
        ' Matching compares values, not captions. It ignores case and trims the incoming value, so
        ' " YES " selects an item whose value is "yes".
        If LCase(oItem.Value) = Trim(LCase(value)) Then
          mcbo.SelectedItem = oItem
          bFound = True
          Exit For
        End If
      Next

      mbPreventRecursion = False

      ' If the value is not in the list, the previous selection stays as it was and an internal
      ' error is reported.
      If Not bFound Then
        Generic.InternalError("Expected a valid value for the " + TypeName(Me) + " " + ID + " not '" + value + "'")
      End If
    End Set
  End Property

  Protected Overrides Sub OnReadDataFromFile(file As CAbstractTextFile)
    mbReadingDataFile = True
    ' The line is only held at this point. Until the read completes, the getter returns it
    ' unchanged instead of the selected value.
    msDataFileLine = file.ReadNextLine()
  End Sub

  Protected Overrides Sub OnReadDataFromFileComplete()
    ' The held line goes through the setter, so it is matched against the list and may report an
    ' unknown value. The flag is cleared afterwards, so the getter then reflects the combo.
    CurrentStringValue = msDataFileLine
    mbReadingDataFile = False
  End Sub

  Public Overrides Sub ResetData()
    ' A refused file leaves its read unfinished: the on-screen selection counts again.
    mbReadingDataFile = False
    ' While this is set, any values-source refresh during the reset skips the user prompt.
    mbSuppressGetOptionsFromValuesSource = True

    If ValuesSource <> "" Then
      GetOptionsFromValuesSource(False)
    End If

    ' The default is chosen in this order: an explicit Default; otherwise the first fixed item;
    ' otherwise, when there is a values source, no selection.
    If [Default] = "" Then
      If ValuesSource = "" Then
        CurrentStringValue = masItems(0).Value
      Else
        CurrentStringValue = ""
      End If
    Else
      CurrentStringValue = [Default]
    End If

    ' Selecting the default fires a selection change that sets IsDirty, so the flag is cleared
    ' here and a reset leaves the member clean.
    IsDirty = False
    mbSuppressGetOptionsFromValuesSource = False
  End Sub

  Protected Overrides Sub OnWriteDataToFile(file As CAbstractTextFile)
    ' A disabled member is not refreshed on entry or on visibility change. Its list is therefore
    ' refreshed here, so the value written reflects the current source.
    If Not Enabled AndAlso ValuesSource <> "" Then
      GetOptionsFromValuesSource(False)
    End If
    file.AddLine(CurrentStringValue)
  End Sub

  Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As Control) As Boolean
    Dim bValid As Boolean
    ' A disabled member is always valid. An enabled one needs a selection after a refresh;
    ' otherwise it returns a message and the combo as the control to focus.
    If Not Enabled Then
      bValid = True
    Else
      GetOptionsFromValuesSource(False)
      If mcbo.SelectedItem Is Nothing Then
        sMessage = Caption + vbCrLf + vbCrLf + Translations.gRM().LoadResString(11100)
        ctr = mcbo
        bValid = False
      Else
        bValid = True
      End If
    End If
    Return bValid
  End Function

#Region "Code for IEnableTrigger"

  ' Return the current selected option
  Public Function CurrentValue() As String Implements IEnableTrigger.CurrentValue
    Return CurrentStringValue
  End Function

  ' Returns the ID of this control
  Private Function IEnableTrigger_ID() As String Implements IEnableTrigger.ID
    Return ID
  End Function

#End Region

#Region "Code for CSectionMember"

  Protected Overrides Sub OnSetEnabled(newEnabled As Boolean)
    ' combobox and label have to be individually sensitized and desensitized
    mcbo.Enabled = newEnabled
    mlbl.Enabled = newEnabled
  End Sub

  Private mlbl As New Label

  ''' <summary>
  ''' Stays -1 until CreateControls runs. AdjustColumnTwoLeft uses it to limit the combo's width.
  ''' </summary>
  Dim mContainerWidth As Integer = -1

  Public Overrides Sub CreateControls(container As Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)

    ' Save the width of the container for later calling to AdjustColumnTwoLeft
    mContainerWidth = container.ClientSize.Width

    mlbl.AutoSize = True
    mlbl.Text = Caption
    mlbl.Visible = True

    container.Controls.Add(mlbl)

    mlbl.Left = 5
    mlbl.Top = nTop

    container.Controls.Add(mcbo)

    ' The combo starts 5 pixels past the label or at x=125, whichever is further right. For
    ' example, a label ending at 90 gives 125, and one ending at 160 gives 165. The largest of
    ' these across members becomes the shared column-two position.
    mcbo.Left = Math.Max(mlbl.Right, 120) + 5
    nPreferredColumnTwoLeft = Math.Max(nPreferredColumnTwoLeft, mcbo.Left)
    mcbo.Top = mlbl.Top
    mcbo.Width = 255
    mcbo.DropDownStyle = ComboBoxStyle.DropDownList
    mcbo.Visible = True
    If Tooltip <> "" Then
      ParentSection.SetTooltipForControl(mcbo, Tooltip)
    End If
    mcbo.Tag = Tag

    ' The layout cursor moves down by the taller of the label and the combo, plus 5 pixels.
    nTop = nTop + Math.Max(mlbl.Height, mcbo.Height) + 5

  End Sub

  Public Overrides Sub AdjustColumnTwoLeft(nColumnTwoLeft As Integer, ByRef nWidthForHorizontalScrollbar As Integer)

    mcbo.Left = nColumnTwoLeft

    ' The combo only ever shrinks, so that it ends 12 pixels short of the container's width. For
    ' example, a 400-pixel container with the combo at 165 gives min(255, 223) = 223.
    mcbo.Width = Math.Min(mcbo.Width, mContainerWidth - mcbo.Left - 10 - 2)

    nWidthForHorizontalScrollbar = mcbo.Right

  End Sub

  Private Sub mcbo_DropDown(sender As Object, e As EventArgs) Handles mcbo.DropDown
    Generic.Combobox_OnDropDown_AutofitContents(mcbo)
  End Sub

  ' When the option control is selected, make sure that what it displays is up to date
  ' (unless, that is, we are about to display a prompt from the values source)
  Private Sub mcbo_Enter(sender As Object, e As EventArgs) Handles mcbo.Enter
    ' Passing True allows the values source to prompt the user before the list is rebuilt.
    If mcbo.Visible And mcbo.Enabled Then GetOptionsFromValuesSource(True)
  End Sub

  Private mbPreventRecursion As Boolean

  Private Sub mcbo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles mcbo.SelectedIndexChanged

    ' Without a fixed tooltip, the tooltip follows the caption of the current selection.
    If Tooltip = "" Then
      ' if control has no tooltip, then set the tooltip text to the current content of the control
      ParentSection.SetTooltipForControl(mcbo, mcbo.Text)
    End If

    IsDirty = True

    ' This also runs for selection changes made in code, such as those from the value setter and
    ' from list rebuilds.
    ParentSection.TriggerEnable()

  End Sub

  Public Overrides Sub OnSyntaxFileReadComplete()
    If ValuesSource <> "" Then
      ' mValuesSource stays Nothing until this point, and any later refresh depends on it.
      mValuesSource = CValuesSource.ParseValuesSource(Me, ValuesSource)
    End If
  End Sub

  Private Sub GetOptionsFromValuesSource(Optional bShowMessages As Boolean = True, Optional sUpdatedCaption As String = "")

    Dim oValues As New List(Of String)
    Dim oNewItems As New List(Of ComboBoxItemForCOption)
    Dim bUserEditedDropdownList As Boolean = False
    Dim sCurrentCaption As String ' Caption of current item selected in UI


    ' Suppression overrides a caller's request to prompt, which keeps nested or reset-time
    ' refreshes quiet.
    If mbSuppressGetOptionsFromValuesSource Then bShowMessages = False

    If ValuesSource <> "" Then

      ' Save the caption currently displayed in the control
      sCurrentCaption = mcbo.Text

      ' The flag passed here is checked after the rebuild to decide whether to open the source for
      ' editing.
      If bShowMessages Then mValuesSource.PromptUserToEnterValues(bUserEditedDropdownList)

      oValues = mValuesSource.GetValues

      ' The rebuild fires selection changes that set IsDirty. Restoring the earlier flag when the
      ' old caption is found again keeps a plain refresh from marking the member dirty.
      Dim bWasDirty = IsDirty
      mcbo.Items.Clear()
      mcbo.SelectedIndex = -1
      For Each sValue As String In oValues
        ' Entries from a values source use the same string as both caption and value.
        Dim oNewComboBoxItem As New ComboBoxItemForCOption(sValue)
        mcbo.Items.Add(oNewComboBoxItem)

        Dim sCaptionToLookFor As String
        ' After a rename, the new caption is searched for so that the selection follows the
        ' renamed entry. If no caption matches, the selection stays empty.
        If sUpdatedCaption = "" Then
          ' Use the caption before the update
          sCaptionToLookFor = sCurrentCaption
        Else
          ' Use the newstring, after the update
          sCaptionToLookFor = sUpdatedCaption
        End If

        If oNewComboBoxItem.Caption = sCaptionToLookFor Then
          mcbo.SelectedItem = oNewComboBoxItem
          IsDirty = bWasDirty
        End If
      Next

      ' user may have elected to edit dropdown list via e.g. CValueSource.vb
      If bUserEditedDropdownList Then
        ' While the source is shown for editing, the combo becomes editable and nested refreshes
        ' do not prompt. Afterwards both settings are restored.
        mbSuppressGetOptionsFromValuesSource = True
        mcbo.DropDownStyle = ComboBoxStyle.DropDown
        mValuesSource.Show()
        mcbo.DropDownStyle = ComboBoxStyle.DropDownList
        mbSuppressGetOptionsFromValuesSource = False
      End If


    End If


  End Sub

  Private mbSuppressGetOptionsFromValuesSource As Boolean = False

  Private Sub mcbo_VisibleChanged(sender As Object, e As EventArgs) Handles mcbo.VisibleChanged
    ' The list is refreshed without prompting whenever the combo becomes visible while enabled.
    If mcbo.Visible And mcbo.Enabled Then GetOptionsFromValuesSource(False)
  End Sub

  ' Handles the renaming of an item in ValuesSource
  Private Sub UpdateCaption(ByVal sOldString As String, ByVal sNewString As String) Handles mValuesSource.ItemRenamed

    ' The list is refreshed only when the renamed entry is the current value. It is then
    ' reselected under its new name.
    If sOldString = CurrentStringValue And sOldString <> "" Then
      GetOptionsFromValuesSource(False, sNewString)
    End If

  End Sub

  ' Handles the deleting of a value from the ValuesSource
  Private Sub DeletedValuesSourceItems() Handles mValuesSource.ItemsDeleted

    ' If the selected entry was deleted, no caption matches during the rebuild and the selection
    ' ends up empty.
    GetOptionsFromValuesSource(False)

  End Sub

#End Region

  ''' <summary>
  ''' One list entry. The combo displays Caption through ToString, while Value is what is saved and
  ''' matched.
  ''' </summary>
  Private Class ComboBoxItemForCOption

    Public Property Value As String
    Public Property Caption As String

    Public Overrides Function ToString() As String
      Return Caption
    End Function

    Public Sub New()
    End Sub

    Public Sub New(sCaption As String)
      Value = sCaption
      Caption = sCaption
    End Sub

    Public Sub New(sCaption As String, sValue As String)
      Value = sValue
      Caption = sCaption
    End Sub

  End Class

End Class
