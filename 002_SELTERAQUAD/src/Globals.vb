''' <summary>
''' Holds process-wide shared state, including the main form, exception message flags and the fatal
''' error handler, which SetFatalErrorHandler must register before HandleFatalError delegates to it.
''' </summary>
Public Class Globals

    Public Shared gsCurrentFilePath As String
    Public Shared gMainForm As frmMain
    Public Shared gbShowExceptionStackTrace As Boolean = False
    Public Shared gbSuppressExceptionMessages As Boolean = False

    Private Shared mHandleFatalError As CFatalErrorHandler

#Region "GlobalConstants"

    Public Shared Function gsSATELLITE_DLL_FILESTEM() As String
        If gnQuadMode = QuadModeEnum.gnSTANDALONE_MODE Then
            Return sAppExeName(True) & "Res"
        Else
            Return "QUADRes"
        End If
    End Function

#End Region 'GlobalConstants

    Public Shared Sub SetFatalErrorHandler(ByVal objFatalErrorHandler As CFatalErrorHandler)
        mHandleFatalError = objFatalErrorHandler
    End Sub

    Friend Shared Sub HandleFatalError()
        ' Set before delegating so messages stay suppressed while the handler runs.
        gbSuppressExceptionMessages = True
        mHandleFatalError.HandleFatalError()
    End Sub

End Class
