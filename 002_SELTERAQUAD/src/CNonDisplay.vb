''' <summary>
''' A fixed section entry that shows no controls and holds no editable data. Writing emits Value as
''' a line, and reading checks that the next line matches it.
''' </summary>
Public Class CNonDisplay
    Inherits CSectionMember

    Public Property Value As String

    Public Overrides Sub CreateControls(ByVal container As Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)
    End Sub

    Protected Overrides Sub OnReadDataFromFile(ByVal file As CAbstractTextFile)
        ' Case is ignored, but only the line read from the file is trimmed, not Value.
        If UCase(Trim(file.ReadNextLine)) <> UCase(Me.Value) Then
            InternalError("Expected fixed entry " & Me.Value & " for " & Me.ID)
        End If
    End Sub

    Public Overrides Sub ResetData()
    End Sub

    Protected Overrides Sub OnWriteDataToFile(ByVal file As CAbstractTextFile)
        file.AddLine(Me.Value)
    End Sub

    Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As Control) As Boolean
        Return True
    End Function
End Class
