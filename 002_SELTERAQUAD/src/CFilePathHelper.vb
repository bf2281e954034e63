Public Class CFilePathHelper
    Const msPATH_PREFIX As String = "PATH"

    ''' <summary>
    ''' Accepts lines such as PATH = "file.dat". The prefix match ignores case, and spaces are
    ''' allowed around the "=".
    ''' </summary>
    Public Shared Function ExtractPathFromDataFileLine(ByVal sLine As String, ByVal sForErrors As String) As String
        ' Pass in sForErrors in the form "segment 1.5.8"
        If UCase(Left(Trim(sLine), Len(msPATH_PREFIX))) <> UCase(msPATH_PREFIX) Then
            InternalError("Expected PATH = ""<path to file>"" for " & sForErrors)
        End If
        ' Now strip off the first bit, up to and including the "="
        sLine = Mid(Trim(sLine), Len(msPATH_PREFIX) + 1)
        If Left(Trim(sLine), 1) <> "=" Then
            InternalError("Expected PATH = ""<path to file>"" for " & sForErrors)
        End If

        sLine = Mid(Trim(sLine), 2)

        ' Convert to a form suitable for FileOpen etc
        Return RemoveQuotesFromPath(sLine)
    End Function

    Public Shared Function FilePathToDataLine(ByVal sPath As String) As String
        Dim sAns As String
        sAns = AddQuotesToPath(sPath)
        If sAns = "" Then
            ' An empty path is still written as a quoted value, giving PATH = "".
            sAns = """"""
        End If

        Return "PATH = " & sAns
    End Function
End Class
