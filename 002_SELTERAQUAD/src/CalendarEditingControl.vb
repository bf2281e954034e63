' A DateTimePicker that a DataGridView hosts as the editor for CalendarCell. Values cross to and
' from the grid as strings in CalendarCell's "d MMM yyyy" format: both getters format the picker's
' Value with CalendarCell.FormatDate, and the setter parses with
' CalendarCell.ParseFormattedString. EditingControlDataGridView must be set before any value
' change, because OnValueChanged calls the grid; CalendarCell.InitializeEditingControl sets it
' before it assigns Value.
Imports System.Windows.Forms


Friend Class CalendarEditingControl
    Inherits DateTimePicker
    Implements IDataGridViewEditingControl
    ''' <summary>
    ''' This is the owning grid, and OnValueChanged dereferences it.
    ''' </summary>
    Private dataGridViewControl As DataGridView
    ''' <summary>
    ''' A dirty flag that each OnValueChanged sets to True; the grid reads and resets it through
    ''' EditingControlValueChanged.
    ''' </summary>
    Private valueIsChanged As Boolean = False
    Private rowIndexNum As Integer

    Public Sub New()
        ' The picker only uses the CustomFormat string that CalendarCell assigns when Format is
        ' Custom.
        Format = DateTimePickerFormat.Custom
    End Sub

    ' Implements the IDataGridViewEditingControl.EditingControlFormattedValue 
    '	property.
    Public Property EditingControlFormattedValue() As Object Implements _
            IDataGridViewEditingControl.EditingControlFormattedValue

        Get

            Return CalendarCell.FormatDate(Value)

        End Get
        Set(ByVal newValue As Object)
            Dim sResult As String = ""

            ' Nothing and unconvertible values fall back to 1 Jan 2000, the same default
            ' CalendarCell uses for an empty cell.
            If newValue Is Nothing Then
                Value = #1/1/2000#
                Exit Property
            End If
            Try
                ' CType also converts numbers and other convertible objects to text, so only
                ' values with no string conversion reach the Catch.
                sResult = CType(newValue, String)
            Catch
                Value = #1/1/2000#
                Exit Property
            End Try

            ' A string that is not in "d MMM yyyy" form, such as "2000-01-01", is not caught
            ' above; it fails TryParseExact inside ParseFormattedString and is reported through
            ' InternalError.
            Value = CalendarCell.ParseFormattedString(sResult)

        End Set

    End Property

    ' Implements the 
    ' IDataGridViewEditingControl.GetEditingControlFormattedValue method.
    Public Function GetEditingControlFormattedValue(ByVal context As  _
        DataGridViewDataErrorContexts) As Object _
        Implements IDataGridViewEditingControl.GetEditingControlFormattedValue

        Return CalendarCell.FormatDate(Value)

    End Function


    ' Implements the 
    ' IDataGridViewEditingControl.ApplyCellStyleToEditingControl method.
    Public Sub ApplyCellStyleToEditingControl(ByVal  _
        dataGridViewCellStyle As DataGridViewCellStyle) Implements _
        IDataGridViewEditingControl.ApplyCellStyleToEditingControl

        ' Only the font and the drop-down calendar's text and background colours are taken from
        ' the cell style.
        Font = dataGridViewCellStyle.Font
        CalendarForeColor = dataGridViewCellStyle.ForeColor
        CalendarMonthBackground = dataGridViewCellStyle.BackColor

    End Sub

    ' Implements the IDataGridViewEditingControl.EditingControlRowIndex 
    '    property.
    Public Property EditingControlRowIndex() As Integer _
        Implements IDataGridViewEditingControl.EditingControlRowIndex

        Get

            Return rowIndexNum

        End Get
        Set(ByVal value As Integer)

            rowIndexNum = value

        End Set

    End Property

    ' Implements the IDataGridViewEditingControl.EditingControlWantsInputKey 
    '    method.
    Public Function EditingControlWantsInputKey(ByVal key As Keys, _
        ByVal dataGridViewWantsInputKey As Boolean) As Boolean _
        Implements IDataGridViewEditingControl.EditingControlWantsInputKey

        ' Let the DateTimePicker handle the keys listed.
        Select Case key And Keys.KeyCode

            ' Arrow, Home, End and paging keys always go to the picker, so it can move between
            ' date parts and step their values.
            Case Keys.Left, Keys.Up, Keys.Down, Keys.Right, _
                Keys.Home, Keys.End, Keys.PageDown, Keys.PageUp

                Return True

            Case Else

                ' Any other key stays with the picker only when the grid does not want it.
                Return Not dataGridViewWantsInputKey

        End Select

    End Function

    ' Implements the IDataGridViewEditingControl.PrepareEditingControlForEdit 
    '    method.
    Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) _
        Implements IDataGridViewEditingControl.PrepareEditingControlForEdit

        ' No preparation needs to be done.

    End Sub

    ' Implements the IDataGridViewEditingControl
    '   .RepositionEditingControlOnValueChange property.
    Public ReadOnly Property RepositionEditingControlOnValueChange() As _
        Boolean Implements _
        IDataGridViewEditingControl.RepositionEditingControlOnValueChange

        Get
            ' The editor keeps its position and size when its value changes.
            Return False
        End Get

    End Property

    ' Implements the IDataGridViewEditingControl.EditingControlDataGridView 
    '   property.
    Public Property EditingControlDataGridView() As DataGridView _
        Implements IDataGridViewEditingControl.EditingControlDataGridView

        Get

            Return dataGridViewControl

        End Get
        Set(ByVal value As DataGridView)

            dataGridViewControl = value

        End Set

    End Property

    ' Implements the IDataGridViewEditingControl
    '   .EditingControlValueChanged property.
    Public Property EditingControlValueChanged() As Boolean _
        Implements IDataGridViewEditingControl.EditingControlValueChanged

        Get

            Return valueIsChanged

        End Get
        Set(ByVal value As Boolean)

            valueIsChanged = value

        End Set

    End Property

    ''' <summary>
    ''' The editing panel shows the picker's own base Cursor.
    ''' </summary>
    Public ReadOnly Property EditingPanelCursor() As Cursor _
    Implements IDataGridViewEditingControl.EditingPanelCursor

        Get
            Return MyBase.Cursor
        End Get

    End Property

    Protected Overrides Sub OnValueChanged(ByVal eventargs As EventArgs)

        ' Notify the DataGridView that the contents of the cell
        ' have changed.
        valueIsChanged = True
        ' Marking the current cell dirty lets the grid commit the edit; a NullReferenceException
        ' follows if EditingControlDataGridView has not been set yet.
        Me.EditingControlDataGridView.NotifyCurrentCellDirty(True)
        MyBase.OnValueChanged(eventargs)

    End Sub

End Class
