Public Class COption
	Inherits CSectionMember
	Implements IEnableTrigger

    'Created from sytax line like:
    '[Option][Autoshielding: No | Yes][-]
    'Each value is color coded if [-] is used or not used. Putting a [-] after a value means: If selected, disable all contained controls, subsections and collections. This is used to hide inactive parts of the code.

    Private mbIsResetting As Boolean = False

	Public Property Caption As String
	Public Property Tag As String
	Public Property Tooltip As String
	Public Property [Default] As String
    Public Property ValuesSource As String

    'List of pairs of caption|value.
    Private msCaptionsAndValues As String

    Private mSourceSection As CSection = Nothing
    Private WithEvents msourceArray As CArray = Nothing
    Private mColumnNumber_1based As Integer
    Private mbPreventRecursion As Boolean

    Public Property CaptionsAndValues As String
		Get
			Return msCaptionsAndValues
		End Get
		Set(value As String)
			msCaptionsAndValues = value

			Dim aCaptionsSlashValues() As String = Split(msCaptionsAndValues, "|")
			If (UBound(aCaptionsSlashValues) + 1) Mod 2 <> 0 Then
				InternalError("Must have a whole number of captions and values " & TypeName(Me) & " " & ID)
			End If
			Dim nOption As Integer
			' Pairs alternate caption then value, so "No|0|Yes|1" gives two items, No=0 and Yes=1.
			For nOption = LBound(aCaptionsSlashValues) To UBound(aCaptionsSlashValues) Step 2
				Dim item = New ComboBoxItemForCOption
				item.Caption = Trim(aCaptionsSlashValues(nOption))
				item.Value = Trim(aCaptionsSlashValues(nOption + 1))
				mnNumItems += 1
				ReDim Preserve masItems(0 To mnNumItems - 1)
				masItems(mnNumItems - 1) = item
			Next
			mcbo.Items.Clear()
			For Each e In masItems
				mcbo.Items.Add(e)
			Next

		End Set
	End Property

	Public Overrides Property CurrentStringValue As String
		Get
			' Between OnReadDataFromFile and OnReadDataFromFileComplete the raw file line is
			' returned instead of the combobox selection, so the value stays intact while the item
			' list may still be incomplete.
			If mbReadingDataFile Then
				Return msDataFileLine
			End If
			Dim item = CType(mcbo.SelectedItem, ComboBoxItemForCOption)
			If item Is Nothing Then
				Return ""
			Else
				Return item.Value
			End If
		End Get
		Set(value As String)
			If value = "" Then
				mcbo.SelectedIndex = -1
				Return
			End If

			mbPreventRecursion = True

			'Find the item with the appropriate value and select it.
			Dim bFound = False
			If ValuesSource <> "" Then
				' Refill from the source column before matching, so that newly added column
				' entries can be selected.
				Call GetOptionsFromCArray(False)
			End If
			For Each obj In mcbo.Items
				Dim item = CType(obj, ComboBoxItemForCOption)
				' Matching ignores case, and the incoming value is trimmed, so " YES" selects an
				' item with value "Yes".
				If LCase(item.Value) = Trim(LCase(value)) Then
					mcbo.SelectedItem = item
					bFound = True
					Exit For
				End If
			Next
			mbPreventRecursion = False
			If bFound = False Then
				InternalError("Expected a valid value for the " & TypeName(Me) & " " & ID & " not '" & value & "'")
			End If
		End Set
	End Property


	Private WithEvents mcbo As New ComboBox
	Private mlbl As New Label
	Private mnNumItems As Integer = 0
	Private mContainerWidth As Integer = -1
	Private mbReadingDataFile As Boolean = False
	Private msDataFileLine As String


	Private masItems() As ComboBoxItemForCOption

	Protected Overrides Sub OnReadDataFromFile(file As CAbstractTextFile)
		mbReadingDataFile = True
		msDataFileLine = file.ReadNextLine()
	End Sub

	Protected Overrides Sub OnReadDataFromFileComplete()
		' The stored value is applied only after the whole read completes. The setter then refills
		' items from ValuesSource, so the line can match a column entry.
		CurrentStringValue = msDataFileLine
		mbReadingDataFile = False
	End Sub

	Public Overrides Sub ResetData()
		mbIsResetting = True

		If ValuesSource <> "" Then
			Call GetOptionsFromCArray(False)
		End If
		If [Default] = "" Then
			If ValuesSource = "" Then
				' Fixed pairs with no default select the first pair. Source-driven options start
				' empty.
				CurrentStringValue = masItems(0).Value
			Else
				CurrentStringValue = ""
			End If
		Else
			CurrentStringValue = [Default]
		End If

		Me.IsDirty = False

		mbIsResetting = False
	End Sub

	Protected Overrides Sub OnWriteDataToFile(file As CAbstractTextFile)
		If Enabled = False Then
			' Enter and VisibleChanged refresh only while enabled, so a disabled control is
			' refreshed here before its value is written.
			If ValuesSource <> "" Then
				Call GetOptionsFromCArray(False)
			End If
		End If
		file.AddLine(CurrentStringValue)
	End Sub

	Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As Control) As Boolean
		' A disabled option is always valid.
		If Me.Enabled = False Then Return True
		GetOptionsFromCArray(False)
		If mcbo.SelectedItem Is Nothing Then
			sMessage = Caption & vbCrLf & vbCrLf & gRM().LoadResString(11100)
			ctr = mcbo
			Return False
		End If
		Return True
	End Function

	Public Function CurrentValue() As String Implements IEnableTrigger.CurrentValue
		Return CurrentStringValue
	End Function

	Private Function IEnableTrigger_ID() As String Implements IEnableTrigger.ID
		Return ID
	End Function

	Protected Overrides Sub OnSetEnabled(newEnabled As Boolean)
		mcbo.Enabled = newEnabled
		mlbl.Enabled = newEnabled
	End Sub

	Public Overrides Sub CreateControls(container As Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)
		mContainerWidth = container.ClientSize.Width

		'Then add some new controls
		mlbl.AutoSize = True
		mlbl.Text = Caption
		mlbl.Visible = True
		container.Controls.Add(mlbl)
		mlbl.Left = 5
		mlbl.Top = nTop

		container.Controls.Add(mcbo)
		' The combobox column starts at least 125 px in, or 5 px past a wider label.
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

		nTop = nTop + (Math.Max(mlbl.Height, mcbo.Height) + 5)

	End Sub

	Public Overrides Sub AdjustColumnTwoLeft(nColumnTwoLeft As Integer, ByRef nWidthForHorizontalScrollbar As Integer)
		mcbo.Left = nColumnTwoLeft
		' Shrink to leave a 12 px margin. With container width 400 and Left 200, Width = Min(255,
		' 188) = 188.
		mcbo.Width = Math.Min(mcbo.Width, mContainerWidth - mcbo.Left - 10 - 2)
		nWidthForHorizontalScrollbar = mcbo.Right

	End Sub


	Private Sub mcbo_DropDown(sender As Object, e As EventArgs) Handles mcbo.DropDown
		Call Combobox_OnDropDown_AutofitContents(mcbo)
	End Sub

	Private Sub mcbo_Enter(sender As Object, e As EventArgs) Handles mcbo.Enter
		'This gets called even when the user tabs INTO the control.
		'Being invisible means: The user clicked a checkbox or Radio button and the form state is changing.
		'We should change the item list in the combobox, but we should defer 
		'doing so until the form inputs are all consistent.
		If mcbo.Visible And mcbo.Enabled Then
			Call GetOptionsFromCArray()
		End If
	End Sub

	Private Sub mcbo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles mcbo.SelectedIndexChanged
		' With no configured tooltip, the tooltip shows the full selected text.
		If Tooltip = "" Then
			'Update the tooltip with the current value
			ParentSection.SetTooltipForControl(mcbo, mcbo.Text)
		End If

		IsDirty = True
		' A new selection can change which parts are enabled, per the [-] markers.
		ParentSection.TriggerEnable()
	End Sub

	Public Overrides Sub OnSyntaxFileReadComplete()
		'Determine which array this comes from.
		If ValuesSource <> "" Then
			ParseValuesSource(Me, ValuesSource, mSourceSection, msourceArray, mColumnNumber_1based)
		End If
	End Sub

	'Read the values from ValuesSource into mcbo.
	Private Sub GetOptionsFromCArray(Optional bShowMessages As Boolean = True, Optional sUpdatedCaption As String = "")
		Dim columnValues As New List(Of String)
		Dim items As New List(Of ComboBoxItemForCOption)
		Dim bGoToSourceSection = False
		' Resets never show message boxes, whatever the caller asked for.
		If mbIsResetting Then
			bShowMessages = False
		End If

		If ValuesSource <> "" Then
			'Preserve caption from before the update.
			Dim sCurrentlySelectedCaption = mcbo.AccessibilityObject.Value
			If msourceArray.Enabled = False Then
				If bShowMessages Then
					If MsgBox(gRM().LoadResString(11101) & vbCrLf & mSourceSection.TreeCaption & vbCrLf & msourceArray.Caption & vbCrLf & vbCrLf & gRM().LoadResString(11103), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
						bGoToSourceSection = True
					End If
				End If
			Else
				Try
					' The column number is 1-based here, but the array takes a 0-based index.
					columnValues = msourceArray.ColumnValuesFromColumnNumber(mColumnNumber_1based - 1)
				Catch ex As Exception
					InternalError(ex.Message)
				End Try
				If columnValues.Count = 0 Then
					If bShowMessages Then
						If MsgBox(gRM().LoadResString(11102) & vbCrLf & mSourceSection.TreeCaption & vbCrLf & msourceArray.Caption & vbCrLf & vbCrLf & gRM().LoadResString(11103), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
							bGoToSourceSection = True
						End If
					End If
				End If
			End If
			'Now know whether there is a problem; take action if needed.
			Dim bIsDirDirty = Me.IsDirty

			mcbo.Items.Clear()
			mcbo.SelectedIndex = -1

			'Add what you can find.
			For Each sValue In columnValues
				Dim item As New ComboBoxItemForCOption(sValue)
				mcbo.Items.Add(item)
				Dim sCaptionToUseForComparison As String
				If sUpdatedCaption = "" Then
					sCaptionToUseForComparison = sCurrentlySelectedCaption
				Else
					sCaptionToUseForComparison = sUpdatedCaption
				End If
				' Reselection is by caption. If the caption is gone from the column, nothing is
				' selected, and IsValid then reports the missing choice.
				If item.Caption = sCaptionToUseForComparison Then
					mcbo.SelectedItem = item
					'Adding the item to the combobox may cause the form to think it
					'is dirty; undo that.
					Me.IsDirty = bIsDirDirty

				End If

			Next

			If bGoToSourceSection Then
				' Navigate only after the list is rebuilt and the prompt has been answered.
				ParentSection.ParentDataFileContents.ViewSection(mSourceSection)
			End If
		End If

	End Sub

	Private Sub mcbo_VisibleChanged(sender As Object, e As System.EventArgs) Handles mcbo.VisibleChanged
		'Being invisible means: The user clicked a checkbox or Radio button and the form state is changing.
		'We should change the item list in the combobox, but we should defer 
		'doing so until the form inputs are all consistent.
		If mcbo.Visible And mcbo.Enabled Then
			Call GetOptionsFromCArray(False)
		End If
	End Sub

	Private Sub UpdateCaption(iColumnIndex As Integer, sOldString As String, sNewString As String) Handles msourceArray.ValuesSourceItemRenamed
		' The event gives a 0-based column index.
		If mColumnNumber_1based - 1 <> iColumnIndex Then
			Return
		End If
		' Only a rename of the current value is followed. Passing the new caption reselects that
		' entry, e.g. "Steel" renamed to "Steel2" stays selected.
		If sOldString = CurrentStringValue And sOldString <> "" Then
			GetOptionsFromCArray(False, sNewString)
		End If
	End Sub

	Private Sub DeletedValuesSourceItems() Handles msourceArray.ValuesSourceItemsDeleted
		GetOptionsFromCArray(False)
	End Sub

	Private Class ComboBoxItemForCOption
		Public Property Value As String
		Public Property Caption As String

		''' <summary>
		''' The combobox displays Caption, while Value is what gets saved.
		''' </summary>
		Public Overrides Function ToString() As String
			Return Caption
		End Function

		Public Sub New()
			' Empty sub for ctor. Needed for vb.net to see an empty ctor.
		End Sub

		Public Sub New(sCaption As String)
			' Column-derived items use the same text as caption and value.
			Value = sCaption
			Caption = sCaption

		End Sub

		Public Sub New(sCaption As String, sValue As String)
			Value = sValue
			Caption = sCaption

		End Sub

	End Class

End Class
