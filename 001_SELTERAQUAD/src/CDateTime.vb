''' <summary>
''' Edits a date plus an hour from 1 to 24, using a date picker, an hour drop-down list and a
''' caption label. The value is stored as one CSV line of year, month, day and hour:
''' OnReadDataFromFile and ResetData parse it with SetValueFromCSVLine, and OnWriteDataToFile and
''' CurrentValue build it with GetValueAsCSVLine. CreateControls places the controls and reports
''' where the date picker starts, and AdjustColumnTwoLeft can later move the pickers to a shared
''' column. Edits to either picker mark the member dirty and call the parent section's
''' TriggerEnable.
''' </summary>
Public Class CDateTime
    Inherits CSectionMember
    Implements IEnableTrigger


    Public Property Caption As String
    Public Property DateTag As String
    Public Property HourTag As String
    Public Property DateTooltip As String
    Public Property HourTooltip As String
    ''' <summary>
    ''' A CSV line in the same year,month,day,hour form; ResetData uses it only when it is
    ''' non-empty, since Nothing compares equal to "" in VB.
    ''' </summary>
    Public Property [Default] As String = Nothing

    ' User Interface
    Private WithEvents mdtDate As New DateTimePicker
    Private WithEvents mcboHour As New ComboBox
    Private mlbl As New Label

    '
    ' Create
    '
    Public Sub New()
        Dim nHour As Integer

        ' Setup mdtDate (initialise format)
        mdtDate.Format = DateTimePickerFormat.Custom
        ' The picker shows only the day, month and year; the hour is kept in the separate combo
        ' box.
        mdtDate.CustomFormat = "dd MMM yyyy"

        ' Setup hour selector
        Me.mcboHour.Items.Clear()
        ' Items are "01" to "24", so the item for an hour n sits at index n - 1.
        For nHour = 1 To 24
            Me.mcboHour.Items.Add(Me.FormatHourForDropdown(nHour))
        Next nHour

    End Sub

    '
    ' Read Data From File
    '
    Protected Overrides Sub OnReadDataFromFile(file As CAbstractTextFile)
        Dim bTerminatorReached As Boolean
        Dim sLine As String

        ' If you've read one line for a DateTime control what is it? Not a terminator...
        sLine = file.ReadNextLine()
        bTerminatorReached = False
        Me.SetValueFromCSVLine(sLine)

    End Sub

    '
    ' Current Date Value
    '
    Public Overrides Property CurrentDateValue As Date
        Get
            Return Me.mdtDate.Value
        End Get
        Set(value As Date)
            Me.mdtDate.Value = value
        End Set
    End Property

    '
    ' Current Hour Value
    '
    Public Overrides Property CurrentHourValue As Integer
        Get
            ' Val reads the digits, so "07" gives 7; with no text it returns 0.
            Return Val(Me.mcboHour.Text)
        End Get
        Set(value As Integer)
            ' The text must match an item exactly, because IsValid checks SelectedItem; an hour
            ' outside 1 to 24 throws inside FormatHourForDropdown.
            Me.mcboHour.Text = Me.FormatHourForDropdown(value)
        End Set
    End Property

    '
    ' Set Date/Hour from CSV Line
    '
    Private Sub SetValueFromCSVLine(sLine As String)
        Dim sValues() As String
        Dim dtDate As Date
        Dim nHour As Integer

        ' Expecting year, month, day, hour
        sValues = Split(sLine, ",")
        ' UBound is the last index, so 3 means exactly four fields; a three-field line gives 2 and
        ' throws.
        If UBound(sValues) <> 3 Then
            Throw New Exception("Expected four values for DateTime" + Me.ErrorMessageHint())
        End If
        ' DateSerial rolls over out-of-range parts, so month 13 becomes January of the next year;
        ' a non-numeric field reads as 0.
        dtDate = DateSerial(Val(sValues(0)), Val(sValues(1)), Val(sValues(2)))
        nHour = Val(sValues(3))
        ' Setting the values can raise the change handlers, which set IsDirty and call
        ' TriggerEnable.
        Me.CurrentDateValue = dtDate
        Me.CurrentHourValue = nHour

    End Sub

    '
    ' Get value as csv line
    '
    Private Function GetValueAsCSVLine() As String
        Dim sResult As String
        Dim dtDate As Date

        sResult = ""
        dtDate = Me.CurrentDateValue

        ' Builds the same year,month,day,hour order that SetValueFromCSVLine reads back.
        sResult &= Generic.TrimStr(dtDate.Year)
        sResult &= ","
        sResult &= Generic.TrimStr(dtDate.Month)
        sResult &= ","
        sResult &= Generic.TrimStr(dtDate.Day)
        sResult &= ","
        sResult &= Generic.TrimStr(Me.CurrentHourValue)

        Return sResult
    End Function

    '
    ' Hour txt
    '
    Private Function FormatHourForDropdown(nHour As Integer) As String
        If nHour < 1 Or nHour > 24 Then
            Throw New Exception("Invalid hour number" + Me.ErrorMessageHint())
        End If

        ' Pads to two digits, so 7 gives "07", matching the drop-down items.
        Return Format(nHour, "00")
    End Function

    '
    ' Reset Data
    '
    Public Overrides Sub ResetData()

        ' Defaults to 1900/01/01, 1am
        If Me.Default <> "" Then
            ' Default must be a valid four-field line, or ResetData throws.
            Me.SetValueFromCSVLine(Me.Default)
        Else
            Me.SetValueFromCSVLine("1900,1,1,1")
        End If
        ' Cleared last, because the values set above can fire handlers that set IsDirty to true.
        Me.IsDirty = False

    End Sub

    '
    ' Write data to file
    '
    Protected Overrides Sub OnWriteDataToFile(file As CAbstractTextFile)
        Dim sValue As String

        ' Format to year, month, day, hour
        sValue = Me.GetValueAsCSVLine()
        file.AddLine(sValue)

    End Sub

    '
    ' Is valid
    '
    Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As Windows.Forms.Control) As Boolean

        ' A disabled member passes whatever it holds.
        If Not Me.Enabled Then
            Return True
        End If
        ' Only the hour can be unset. On failure, ctr points to the combo box so the caller can
        ' focus it.
        If Me.mcboHour.SelectedItem Is Nothing Then
            sMessage = Me.Caption + vbCrLf + vbCrLf + Translations.gRM().LoadResString(10613)
            ctr = Me.mcboHour
            Return False
        End If

        Return True
    End Function

    '
    ' Current Value
    '
    Public Function CurrentValue() As String Implements IEnableTrigger.CurrentValue
        Return Me.GetValueAsCSVLine()
    End Function

    '
    ' ID
    '
    Private Function IEnableTrigger_ID() As String Implements IEnableTrigger.ID
        Return Me.ID
    End Function

    '
    ' On Set Enabled
    '
    Protected Overrides Sub OnSetEnabled(newEnabled As Boolean)

        Me.mdtDate.Enabled = newEnabled
        Me.mcboHour.Enabled = newEnabled
        Me.mlbl.Enabled = newEnabled

    End Sub

    '
    ' Create controls
    '
    Public Overrides Sub CreateControls(container As Windows.Forms.Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)

        ' Setup label
        Me.mlbl.AutoSize = True
        Me.mlbl.Text = Me.Caption
        Me.mlbl.Visible = True
        ' Add label to container
        container.Controls.Add(Me.mlbl)
        Me.mlbl.Left = 5
        Me.mlbl.Top = nTop

        ' Add date picker
        container.Controls.Add(Me.mdtDate)
        ' The picker starts at least 125 pixels from the left edge, or 5 pixels past a wider
        ' label, and that left edge is passed back so the caller can line up a shared second
        ' column.
        Me.mdtDate.Left = Math.Max(Me.mlbl.Right, 120) + 5
        nPreferredColumnTwoLeft = Math.Max(nPreferredColumnTwoLeft, Me.mdtDate.Left)
        Me.mdtDate.Top = Me.mlbl.Top
        Me.mdtDate.Width = 150
        Me.mdtDate.Visible = True
        If Me.DateTooltip <> "" Then
            Me.ParentSection.SetTooltipForControl(Me.mdtDate, Me.DateTooltip)
        End If
        Me.mdtDate.Tag = Me.DateTag
        ' Add hour picker
        container.Controls.Add(Me.mcboHour)
        Me.mcboHour.Left = Me.mdtDate.Right + 5
        Me.mcboHour.Top = Me.mlbl.Top
        Me.mcboHour.Width = 50
        ' DropDownList stops typed text, so once the controls are created the text can only be one
        ' of the formatted hours.
        Me.mcboHour.DropDownStyle = ComboBoxStyle.DropDownList
        Me.mcboHour.Visible = True
        If Me.HourTooltip <> "" Then
            Me.ParentSection.SetTooltipForControl(Me.mcboHour, Me.HourTooltip)
        End If
        Me.mcboHour.Tag = Me.HourTag
        ' The next member starts 5 pixels below the taller of the label and the combo box.
        nTop += Math.Max(Me.mlbl.Height, Me.mcboHour.Height) + 5

    End Sub

    '
    ' Adjust column two left
    '
    Public Overrides Sub AdjustColumnTwoLeft(nColumnTwoLeft As Integer, ByRef nWidthForHorizontalScrollbar As Integer)
        ' Take the hint, that would be the main reason why the left of column two would need to be adjusted
        Me.mdtDate.Left = nColumnTwoLeft
        ' Keeps the same 5-pixel gap as CreateControls, so the hour box moves with the date
        ' picker.
        Me.mcboHour.Left = Me.mdtDate.Right + 5
        ' Push the width up depending on actual width of hour combo box
        nWidthForHorizontalScrollbar = Me.mcboHour.Right
    End Sub

    '
    ' Hour changed
    '
    Private Sub mcboHour_SelectedIndexChanged(sender As Object, e As EventArgs) Handles mcboHour.SelectedIndexChanged
        Me.IsDirty = True
        ' The section is notified after each hour change; this member's value is available to it
        ' through IEnableTrigger.CurrentValue.
        Me.ParentSection.TriggerEnable()
    End Sub

    '
    ' Date changed
    '
    Private Sub mdtDate_ValueChanged(sender As Object, e As EventArgs) Handles mdtDate.ValueChanged
        Me.IsDirty = True
        Me.ParentSection.TriggerEnable()
    End Sub

End Class
