' Stand-in for the translation manager brivoVia, which cannot be had here. The strings of a stem
' come from the plain text file <stem>.txt beside the program: one "id=text" line per string,
' where "\n" in a text stands for a line break.
Namespace brivoVia

    Public Class ResourceManager
        Inherits selteraGeneric.ResourceManager

        Public Sub New(ByVal sFile As String)
            msSource = sFile
            For Each sLine As String In File.ReadAllLines(sFile)
                Dim nEq As Integer = sLine.IndexOf("="c)
                Dim nID As Integer
                If nEq > 0 AndAlso Integer.TryParse(sLine.Substring(0, nEq), nID) Then
                    mStrings(nID) = sLine.Substring(nEq + 1).Replace("\n", vbCrLf)
                End If
            Next
        End Sub

    End Class

    Public Class FactoryMethods

        Public Function GetResourceManagerUseINI(ByVal sFileStem As String) As ResourceManager
            Return New ResourceManager(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sFileStem & ".txt"))
        End Function

    End Class

End Namespace
