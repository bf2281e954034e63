' Stand-in for the maker's clsMessaging: a second instance of the program sends a string to the
' first one character per window message (the character in LParam); a zero ends the string,
' which is then raised with StringOK.
Public Class clsMessaging

    Public Event StringOK(ByVal Message As String)

    Private msBuffer As String = ""

    Public Sub BuildString(ByVal LParam As IntPtr)
        Dim nChar As Integer = LParam.ToInt32()
        If nChar = 0 Then
            Dim sMessage As String = msBuffer
            msBuffer = ""
            RaiseEvent StringOK(sMessage)
        Else
            msBuffer &= ChrW(nChar)
        End If
    End Sub

End Class
