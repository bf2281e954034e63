Imports System.Windows.Forms

''' <summary>
''' The program started from its command line on the README example: start, New, Open, Save,
''' Save As and a validation failure that stops a save.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartShowsTreeAndData()
        Dim frm As frmMain = StartProgram(ExamplePath("example.dat"))
        Try
            ' Only captions of the top two tree levels are gathered.
            Dim tree As TreeView = FindControls(Of TreeView)(frm).Single()
            Dim captions As New List(Of String)
            For Each node As TreeNode In tree.Nodes
                captions.Add(node.Text)
                For Each child As TreeNode In node.Nodes
                    captions.Add(child.Text)
                Next
            Next
            Assert.Contains("General", captions)
            Assert.Contains("Input", captions)
            Assert.Contains("Sources", captions)
            Assert.Contains("Receptors", captions)
            Assert.NotNull(TextBoxWith(frm, "Example site"))
            ' The top menu items are compared with their ampersand accelerator marks removed.
            Assert.Equal(New String() {"File", "Tools", "Help"}, FindControls(Of MenuStrip)(frm).Single().Items.Cast(Of ToolStripItem).Select(Function(i) i.Text.Replace("&", "")).ToArray())
        Finally
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub NewTakesDefaultsThenTemplate()
        Dim frm As frmMain = StartProgram(ExamplePath("example.dat"))
        Try
            ClickMenu(frm, "New...")
            Assert.NotNull(TextBoxWith(frm, "My site"))
            ' Without a template, New shows the default "My site". With a template set, New loads
            ' that file's values instead.
            SetTemplateFile(ExamplePath("template.dat"))
            ClickMenu(frm, "New...")
            Assert.NotNull(TextBoxWith(frm, "Template site"))
        Finally
            ' Restores the no-template setting so later tests get the defaults.
            SetTemplateFile(gsNO_TEMPLATE_FILE)
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub OpenFromDialog()
        ' Started without a file, so the data comes only from the Open dialog.
        Dim frm As frmMain = StartProgram()
        Try
            WithDialogs(Sub() ClickMenu(frm, "Open..."), "file:" & ExamplePath("template.dat"))
            Assert.NotNull(TextBoxWith(frm, "Template site"))
            Assert.Equal(ExamplePath("template.dat"), Globals.gsCurrentFilePath)
        Finally
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub SaveAndSaveAsWriteTheEditedValue()
        Dim sFile As String = CopyOfExample("saved.dat")
        Dim frm As frmMain = StartProgram(sFile)
        Try
            TextBoxWith(frm, "Example site").Text = "Edited site"
            ClickMenu(frm, "Save")
            Assert.Contains("Edited site", File.ReadAllLines(sFile))
            ' The grid is written in CSV mode, one line a row.
            Assert.Contains("Y,-5.000000000000000E+002,1.500000000000000E+003", File.ReadAllLines(sFile))

            Dim sAs As String = ExamplePath("saved-as.dat")
            WithDialogs(Sub() ClickMenu(frm, "Save As..."), "file:" & sAs)
            Assert.Contains("Edited site", File.ReadAllLines(sAs))
            Assert.Equal(sAs, Globals.gsCurrentFilePath)
        Finally
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub InvalidValueStopsSave()
        Dim sFile As String = CopyOfExample("invalid.dat")
        Dim frm As frmMain = StartProgram(sFile)
        Try
            ' The field holding 3 is set to 99, above the maximum of 20. Save then shows one
            ' validation message and leaves the file as copied.
            TextBoxWith(frm, "3").Text = "99"
            Dim texts As List(Of String) = WithDialogs(Sub() ClickMenu(frm, "Save"), "OK")
            Assert.Contains("greater than the maximum of 20", Assert.Single(texts))
            Assert.Equal(File.ReadAllLines(ExamplePath("example.dat")), File.ReadAllLines(sFile))
        Finally
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub CaptionWithoutMainCaptionNamesTheFileOnce()
        Dim sINI As String = ExamplePath("example.ini")
        Dim sINIText As String = File.ReadAllText(sINI)
        ' Removes the MainCaption lines from the INI; the Finally block writes the original text
        ' back.
        File.WriteAllLines(sINI, File.ReadAllLines(sINI).Where(Function(l) Not l.StartsWith("MainCaption")))
        Dim sFile As String = CopyOfExample("caption.dat")
        Dim frm As frmMain = StartProgram(sFile)
        Try
            ClickMenu(frm, "Save")
            ' The title split on " - " must give exactly two parts, Form1 and the file name, so
            ' the file appears only once.
            Assert.Equal(New String() {"Form1", Path.GetFileName(sFile)}, frm.Text.Split(New String() {" - "}, StringSplitOptions.None).Select(Function(s) Path.GetFileName(s)).ToArray())
        Finally
            CloseProgram(frm)
            File.WriteAllText(sINI, sINIText)
        End Try
    End Sub

End Class
