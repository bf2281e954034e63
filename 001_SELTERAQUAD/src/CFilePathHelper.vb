''' <summary>
''' Helper functions for file paths held in QUAD data files, i.e. INI/DAT files used by QUAD
''' </summary>
Public Class CFilePathHelper
    Const msPATH_PREFIX = "PATH"
#Region "Functions allowing syntax file to be read"
    ' ''' <summary>
    ' ''' Extracts the filepath from a data/ini file line.
    ' ''' Syntax is expected as PATH = "<path to file>"
    ' ''' </summary>
    ' ''' <param name="sLine">Data file line read from syntax file in format PATH = "<path to file>"</param>
    ' ''' <returns>File path read</returns>
    Shared Function ExtractPathFromDataFileLine(ByVal sLine As String, ByVal sForErrors As String) As String
        Dim s As String

        ' Make sure we are have the PATH keyword
        s = UCase(Left(Trim(sLine), Len(msPATH_PREFIX)))
        ' The prefix check is case-insensitive after trimming, so `  path = "x"` is accepted.
        If s <> UCase(msPATH_PREFIX) Then
            InternalError("Expected PATH = ""<path to file>"" for " & sForErrors)
        End If
        sLine = Mid(Trim(sLine), Len(msPATH_PREFIX) + 1)
        ' A line such as PATHX = "x" passes the prefix check but fails here.
        If Left(Trim(sLine), 1) <> "=" Then
            InternalError("Expected PATH = ""<path to file>"" for " & sForErrors)
        End If
        ' From `= "C:\a.txt"` this keeps ` "C:\a.txt"` and passes it on for the quotes to be
        ' removed.
        sLine = Mid(Trim(sLine), 2)

        Return RemoveQuotesFromPath(sLine)

    End Function
    ' ''' <summary>
    ' ''' Takes a filepath and returns a line suitable for writing into a data/ini file.
    ' ''' Given that the path may be "" in your case, this copes with that too.
    ' ''' </summary>
    ' ''' <param name="sPath">Path to file</param>
    ' ''' <returns>Data file line read to syntax file in format PATH = "<path to file>"</returns>
    Shared Function FilePathToDataLine(sPath As String) As String
        Dim s As String
        s = AddQuotesToPath(sPath)
        ' An empty result is written as two quotes, giving the line PATH = "".
        If s = "" Then
            ' Write an empty path correctly, rather than as a single quote.
            s = """"""
        End If
        Return "PATH = " & s
    End Function

#End Region

End Class
