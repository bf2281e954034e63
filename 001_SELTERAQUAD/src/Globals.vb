' Holds application-wide state: the current file path, main form and resource file stem.
Option Explicit On
Option Strict On

Module Globals
    Public gsCurrentFilePath As String
    Public gMainForm As frmMain
    Public Const gsSATELLITE_DLL_FILESTEM As String = "QUADRes"
End Module
