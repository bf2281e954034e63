Imports System.Windows.Forms

''' <summary>
''' DLL-subscreen mode: a host shows the main form on an in-memory data string and reads back the
''' edited text.
''' </summary>
Public Class SubscreenTests

    ''' <summary>
    ''' Turns a fatal error into an exception, so it surfaces inside the test.
    ''' </summary>
    Private Class HostFatalErrorHandler
        Inherits CFatalErrorHandler
        Public Overrides Sub HandleFatalError()
            Throw New InvalidOperationException("fatal error")
        End Sub
    End Class

    <Fact>
    Public Sub HostReadsEditedText()
        ' Subscreen mode reads its data from the in-memory string, here the example's lines joined
        ' with CRLF, and uses the example INI.
        QUAD.gnQuadMode = QUAD.QuadModeEnum.gnDLLSUBSCREEN_MODE
        SetAppINIFile(ExamplePath("example.ini"))
        SELTERA.QUAD.Globals.SetFatalErrorHandler(New HostFatalErrorHandler)
        Dim objText As New CMultilineStringAsTextFile(String.Join(vbCrLf, File.ReadAllLines(ExamplePath("example.dat"))))
        Dim frm As New frmMain With {.PseudoTextFile_DLLSubscreenMode = objText, .HasInitialData = True, .DataTitleBarCaption = "Host's data"}
        frm.Show()
        Application.DoEvents()
        Assert.EndsWith(" - Host's data", frm.Text)
        Assert.False(frm.DataChanged)

        TextBoxWith(frm, "Example site").Text = "Host edit"
        ClickMenu(frm, "Save")
        CloseProgram(frm)

        ' DataChanged is checked after closing. The host's text object, split on CRLF, then holds
        ' the saved edit.
        Assert.True(frm.DataChanged)
        Assert.Contains("Host edit", objText.ToString().Split(New String() {vbCrLf}, StringSplitOptions.None))
    End Sub

End Class
