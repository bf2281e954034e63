Public Class MouseCursorHelper
    Implements IDisposable

    Private control As Control
    Private oldCursor As Cursor

    Sub New(ByVal ctrl As Control, ByVal newCursor As Cursor)
        control = ctrl

        ' The previous cursor is saved before it is replaced, so Dispose can put it back; a Using
        ' block restores it even on exceptions.
        oldCursor = ctrl.Cursor
        control.Cursor = newCursor
    End Sub

    '   Implement IDisposable.
    '   Do not make this method Overridable (virtual) because a derived 
    '   class should not be able to override this method
    Public Sub Dispose() Implements IDisposable.Dispose

        control.Cursor = oldCursor

    End Sub

End Class
