Imports System.IO

''' <summary>
''' The standalone start: SELTERAQUAD.exe [/ini=path] [datafile]. Without /ini the INI file is
''' &lt;exe name&gt;.ini beside the program.
''' </summary>
Public Module Program

    ''' <summary>
    ''' Ends the program, as a fatal error did before the handler was introduced.
    ''' </summary>
    Private Class CEndProgramFatalErrorHandler
        Inherits CFatalErrorHandler

        Public Overrides Sub HandleFatalError()
            End
        End Sub
    End Class

    Public Sub Main(ByVal args() As String)
        Application.EnableVisualStyles()
        Application.Run(CreateMainForm(args))
    End Sub

    ''' <summary>
    ''' Sets up standalone mode from the command line and returns the main form, not yet shown.
    ''' </summary>
    Public Function CreateMainForm(ByVal args() As String) As frmMain
        Dim sDatafileToOpenPath As String = Nothing
        Dim sINIFilePath As String = Nothing
        gnQuadMode = QuadModeEnum.gnSTANDALONE_MODE
        SetFatalErrorHandler(New CEndProgramFatalErrorHandler)
        InitialiseAppProperties()
        For Each sToken As String In args
            ' A relative INI path is taken from the program's folder.
            If LCase(Left(sToken, Len("/ini="))) = "/ini=" Then
                sINIFilePath = Path.Combine(Trim(AppPath), RemoveQuotesFromPath(Mid(sToken, Len("/ini=") + 1)))
            ElseIf sDatafileToOpenPath <> "" Then
                MsgBox("Unexpected command-line. Expected " & Chr(34) & "/ini=inipath file-to-open" & Chr(34), , "Error")
            Else
                sDatafileToOpenPath = RemoveQuotesFromPath(sToken)
            End If
        Next
        If sINIFilePath = "" Then
            sINIFilePath = Path.Combine(AppPath, sAppExeName(True)) & ".ini"
        ElseIf Not File.Exists(sINIFilePath) Then
            MsgBox("INI file passed on command-line could not be found." & vbCrLf & sINIFilePath, , "Error")
            HandleFatalError()
        End If
        SetAppINIFile(sINIFilePath)
        Return New frmMain With {.DatafileToOpenPath = sDatafileToOpenPath}
    End Function

End Module
