' Presents one date-and-hour entry as a label, a date picker and a drop-down of hours 01 to 24,
' and stores it as one comma-separated line of year, month, day and hour. Reading a file and
' ResetData both go through SetValueFromCSVLine, while writing and the IEnableTrigger value both
' go through GetValueAsCSVLine, so both directions share one four-field order. Edits in either
' control mark the member dirty and call ParentSection.TriggerEnable. CreateControls lays out the
' three controls, and AdjustColumnTwoLeft later moves the picker and drop-down to a shared column.
Option Strict On
Option Explicit On

Public Class CDateTime
    Inherits CSectionMember
    Implements IEnableTrigger

    Public Property Caption As String 'use ONLY for 2 column format (not for 3 column format) 
    Public Property DateTag As String
    Public Property HourTag As String
    Public Property DateTooltip As String
    Public Property HourTooltip As String
    Public Property [Default] As String = Nothing 'CSV line used as the value on reset

    Private WithEvents mdtDate As DateTimePicker
    Private WithEvents mcboHour As ComboBox
    Private mlbl As Label

    'reads the single CSV line that belongs to this control
    Protected Overrides Sub OnReadDataFromFile(ByVal file As CAbstractTextFile)
        Dim sCSVLine As String

        sCSVLine = file.ReadNextLine()
        SetValueFromCSVLine(sCSVLine)
    End Sub

    Public Overrides Property CurrentDateValue() As Date
        Get
            Return mdtDate.Value
        End Get
        Set(value As Date)
            mdtDate.Value = value
        End Set
    End Property

    Public Overrides Property CurrentHourValue() As Integer
        Get
            ' Val reads the leading number of the text, so "07" gives 7; with nothing chosen the
            ' text is empty and the result is 0, which is why IsValid checks SelectedItem instead.
            Return CInt(Val(mcboHour.Text))
        End Get
        Set(value As Integer)
            ' Hours outside 1 to 24 throw before the text is set; valid ones get two digits so
            ' they match the item strings built in New.
            mcboHour.Text = FormatHourForDropdown(value)
        End Set
    End Property

    Private Sub SetValueFromCSVLine(sLine As String)
        Dim vsplit() As String
        Dim dt As Date
        Dim nHour As Integer

        vsplit = Split(sLine, ",")
        ' A UBound of 3 means exactly four fields, so "2021,3,5" or a line with a fifth field
        ' throws; a non-numeric field is not rejected here, because Val turns it into 0.
        If (UBound(vsplit) <> 3) Then
            Throw New Exception("Expected four values for DateTime" & ErrorMessageHint())
        End If
        ' DateSerial rolls over out-of-range parts, so "2021,13,1,5" gives 1 January 2022 and a
        ' day of 0 gives the last day of the previous month.
        dt = DateSerial(CInt(Val(vsplit(0))), CInt(Val(vsplit(1))), CInt(Val(vsplit(2))))
        nHour = CInt(Val(vsplit(3)))

        ' An hour of 0, for example from an empty fourth field, throws in FormatHourForDropdown
        ' after the date has already been set.
        CurrentDateValue = dt
        CurrentHourValue = nHour
    End Sub

    Private Function GetValueAsCSVLine() As String
        Dim sLine As String
        Dim dt As DateTime
        Dim nHour As Integer

        dt = CurrentDateValue
        nHour = CurrentHourValue
        ' Fields are joined in the same year, month, day, hour order that SetValueFromCSVLine
        ' splits, so a written line reads back to the same value.
        sLine = TrimStr(dt.Year) & "," & TrimStr(dt.Month) & "," & TrimStr(dt.Day) & "," & TrimStr(nHour)
        Return sLine
    End Function

    Private Function FormatHourForDropdown(nHour As Integer) As String
        If ((nHour < 1) Or (nHour > 24)) Then
            Throw New Exception("Invalid hour number" & ErrorMessageHint())
        End If
        Return Format(nHour, "00")
    End Function

    Public Overrides Sub ResetData()
        ' Without a Default the line "1900,1,1,1" is used, where hour 1 is the lowest value
        ' FormatHourForDropdown accepts.
        If ([Default] <> "") Then
            SetValueFromCSVLine([Default])
        Else
            SetValueFromCSVLine("1900,1,1,1")
        End If
        ' Cleared last because setting the values above can raise the change handlers, which set
        ' IsDirty to True.
        IsDirty = False
    End Sub

    Protected Overrides Sub OnWriteDataToFile(ByVal file As CAbstractTextFile)
        Dim sLine As String

        sLine = GetValueAsCSVLine()
        file.AddLine(sLine)
    End Sub

    Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As Control) As Boolean
        If (Not Enabled) Then
            'this control isn't enabled, don't check for validity (and don't read current values)
            Return True
        End If
        If (mcboHour.SelectedItem Is Nothing) Then
            'user didn't choose a value in the combo box
            sMessage = Caption & vbCrLf & vbCrLf & Translations.gRM().LoadResString(10613)
            ctr = mcboHour
            Return False
        End If
        Return True
    End Function

    Public Function CurrentValue() As String Implements IEnableTrigger.CurrentValue
        Return GetValueAsCSVLine()
    End Function

    Private Function IEnableTrigger_ID() As String Implements IEnableTrigger.ID
        Return [ID]
    End Function

    Protected Overrides Sub OnSetEnabled(newEnabled As Boolean)
        mdtDate.Enabled = newEnabled
        mcboHour.Enabled = newEnabled
        mlbl.Enabled = newEnabled
    End Sub

    Public Overrides Sub CreateControls(container As Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)
        mlbl.AutoSize = True
        mlbl.Text = Caption
        mlbl.Visible = True
        container.Controls.Add(mlbl)
        mlbl.Left = 5
        mlbl.Top = nTop

        container.Controls.Add(mdtDate)
        ' The picker starts 5 px right of the label's right edge or of x = 120, whichever is
        ' further: a label ending at 80 puts it at 125, one ending at 200 puts it at 205. The
        ' caller's preferred column is raised to at least this value.
        mdtDate.Left = Math.Max(mlbl.Right, 120) + 5
        nPreferredColumnTwoLeft = Math.Max(nPreferredColumnTwoLeft, mdtDate.Left)
        mdtDate.Top = mlbl.Top
        mdtDate.Width = 150
        mdtDate.Visible = True
        If (DateTooltip <> "") Then
            ParentSection.SetTooltipForControl(mdtDate, DateTooltip)
        End If
        mdtDate.Tag = DateTag

        container.Controls.Add(mcboHour)
        mcboHour.Left = mdtDate.Right + 5
        mcboHour.Top = mlbl.Top
        mcboHour.Width = 50
        mcboHour.DropDownStyle = ComboBoxStyle.DropDownList
        mcboHour.Visible = True
        If (HourTooltip <> "") Then
            ParentSection.SetTooltipForControl(mcboHour, HourTooltip)
        End If
        mcboHour.Tag = HourTag

        ' Moves the caller's running top below the taller of the label and the drop-down, plus a 5
        ' px gap.
        nTop = nTop + Math.Max(mlbl.Height, mcboHour.Height) + 5
    End Sub

    Public Overrides Sub AdjustColumnTwoLeft(nColumnTwoLeft As Integer, ByRef nWidthForHorizontalScrollbar As Integer)
        mdtDate.Left = nColumnTwoLeft
        mcboHour.Left = mdtDate.Right + 5
        nWidthForHorizontalScrollbar = mcboHour.Right
    End Sub

    ' Handle any Combo Box change event and set the Section as dirty
    Private Sub mcboHour_SelectedIndexChanged(sender As Object, e As EventArgs) Handles mcboHour.SelectedIndexChanged
        IsDirty = True
        ParentSection.TriggerEnable()
    End Sub

    ' Handles the Date change event and set the Section as dirty
    Private Sub mdtDate_ValueChanged(sender As Object, e As EventArgs) Handles mdtDate.ValueChanged
        IsDirty = True
        ParentSection.TriggerEnable()
    End Sub

    Public Sub New()
        Dim nHour As Integer

        mdtDate = New DateTimePicker()
        mdtDate.Format = DateTimePickerFormat.Custom
        mdtDate.CustomFormat = "dd MMM yyyy"

        mcboHour = New ComboBox()
        mcboHour.Items.Clear()
        ' Items are the strings "01" to "24"; hour 0 is not offered.
        For nHour = 1 To 24
            mcboHour.Items.Add(FormatHourForDropdown(nHour))
        Next nHour

        mlbl = New Label
    End Sub

End Class
