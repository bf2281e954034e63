''' <summary>
''' Sets a control's cursor on construction and restores the replaced cursor on Dispose, so a Using
''' block can scope a temporary cursor.
''' </summary>
Public Class MouseCursorHelper : Implements IDisposable

    Private control As Control
    Private oldCursor As Cursor

    Public Sub New(ctrl As Control, newCursor As Cursor)
        control = ctrl
        oldCursor = ctrl.Cursor

        control.Cursor = newCursor
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        control.Cursor = oldCursor
    End Sub
End Class
