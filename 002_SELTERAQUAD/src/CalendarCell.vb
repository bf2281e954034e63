Imports System.Globalization
Imports System.Windows.Forms

''' <summary>
''' Holds dates as strings in FORMAT_STRING form, e.g. "5 Mar 2021", and edits them with
''' CalendarEditingControl.
''' </summary>
Public Class CalendarCell
    Inherits DataGridViewTextBoxCell
    ''' <summary>
    ''' Used for display, parsing and output alike. Changing it stops previously stored strings from
    ''' parsing.
    ''' </summary>
    Private Const FORMAT_STRING As String = "d MMM yyyy"

    Public Sub New()

        Style.Format = FORMAT_STRING
    End Sub

    Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, ByVal initialFormattedValue As Object, ByVal dataGridViewCellStyle As DataGridViewCellStyle)
        ' The text-box cell's own set-up is skipped: under Mono it puts a text box in the calendar's
        ' place, and it does not give the calendar its grid.
        Dim ctl As CalendarEditingControl = DirectCast(DataGridView.EditingControl, CalendarEditingControl)
        ctl.EditingControlDataGridView = DataGridView

        ctl.CustomFormat = FORMAT_STRING
        ' An empty cell opens the picker at 1 Jan 2000.
        If Value Is Nothing OrElse CType(Value, String) = "" Then
            ctl.Value = #1/1/2000#
        Else
            ctl.Value = ParseFormattedString(CType(Value, String))
        End If
    End Sub

    Public Overrides ReadOnly Property EditType() As Type
        Get
            Return GetType(CalendarEditingControl)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueType() As Type
        Get
            ' Cell values are strings, not DateTime.
            Return GetType(String)
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultNewRowValue() As Object
        Get
            Return Nothing
        End Get
    End Property

    ' This function will serve as the 
    ' way to parse the cell contents to store the new DateTime values

    Public Shared Function ParseFormattedString(ByVal sString As String) As DateTime
        Dim datTmp As DateTime
        ' On failure TryParseExact leaves datTmp at DateTime.MinValue, which is returned if
        ' InternalError returns.
        If Not TryParseFormattedString(sString, datTmp) Then
            Trace.TraceError("Error in CalendarCell.ParseFormattedString - String must be a date in 'd MMM YYYY' format, not '" & sString & "'")
            InternalError("Error in CalendarCell.ParseFormattedString - String must be a date in 'd MMM YYYY' format, not '" & sString & "'")
        End If
        Return datTmp
    End Function

    Public Shared Function TryParseFormattedString(ByVal sString As String, ByRef datValue As DateTime) As Boolean
        ' Exact match with no surrounding whitespace allowed. Month abbreviations must match the
        ' current culture, e.g. "Mar".
        Return DateTime.TryParseExact(sString, FORMAT_STRING, CultureInfo.CurrentCulture, DateTimeStyles.None, datValue)
    End Function

    ' This function will serve as the  way to current DateTime values as a formatted date
    Public Shared Function FormatDate(ByVal datInput As DateTime) As String
        ' Formats with the current culture, so output round-trips through TryParseFormattedString.
        Return Format(datInput, FORMAT_STRING)
    End Function
End Class
