Imports System.Windows.Forms

''' <summary>
''' The items Menus.xml can name, clicked in the running program: recent files, preferences, viewers,
''' command lines, About and Exit.
''' </summary>
Public Class MenuTests

    ''' <summary>
    ''' Sets the viewer, the user viewer and the template through the Preferences dialog.
    ''' </summary>
    Private Shared Sub SetPreferences(ByVal frm As frmMain, ByVal sViewerButton As String, ByVal sUserViewer As String, ByVal sTemplate As String)
        ' The dialog fields are found by control name and OK is pressed. An empty template checks
        ' the no-template button; any other value checks the use-template button, and the path is
        ' then typed.
        WithDialogs(Sub() ClickMenu(frm, "Preferences..."),
            Sub(dlg As Form)
                FindControl(Of RadioButton)(dlg, sViewerButton).Checked = True
                FindControl(Of TextBox)(dlg, "txtUserViewPreference").Text = sUserViewer
                FindControl(Of RadioButton)(dlg, If(sTemplate = "", "rbnNoTemplateFile", "rbnUseTemplateFile")).Checked = True
                FindControl(Of TextBox)(dlg, "txtTemplateFile").Text = sTemplate
                FindControl(Of Button)(dlg, "cmdOK").PerformClick()
            End Sub)
        ' OK ends the dialog: the main window takes input again.
        Assert.True(frm.Enabled)
        ' No visible modal form may remain, so the next menu click reaches the main window and not
        ' a leftover dialog.
        Assert.False(Application.OpenForms.Cast(Of Form).Any(Function(f) f.Modal AndAlso f.Visible))
    End Sub

    ''' <summary>
    ''' A viewer program that copies the file it is given to file.viewed.
    ''' </summary>
    Private Shared Function CopyingViewer() As String
        ' The script is written beside the example files and made executable with chmod, so the
        ' program can launch it as the user viewer. It needs a shell with cp.
        Dim sScript As String = ExamplePath("viewer.sh")
        File.WriteAllText(sScript, "#!/bin/sh" & vbLf & "cp ""$1"" ""$1.viewed""" & vbLf)
        Diagnostics.Process.Start("chmod", "+x " & sScript).WaitForExit()
        Return sScript
    End Function

    ''' <summary>
    ''' Looks up a Tools item by its text with the ampersand marks removed. The drop-down is shown
    ''' and hidden before the lookup, so any work done when the menu opens has run by the time the
    ''' caller reads Enabled.
    ''' </summary>
    Private Shared Function ToolsItem(ByVal frm As Form, ByVal sText As String) As ToolStripItem
        Dim tools As ToolStripMenuItem = FindControls(Of MenuStrip)(frm).Single().Items.Cast(Of ToolStripMenuItem).Single(Function(m) m.Text = "&Tools")
        tools.ShowDropDown()
        tools.HideDropDown()
        Return tools.DropDownItems.Cast(Of ToolStripItem).Single(Function(i) i.Text IsNot Nothing AndAlso i.Text.Replace("&", "") = sText)
    End Function

    <Fact>
    Public Sub RecentFilesNewestFirstAndReopened()
        ' Opening a second file puts it first in the recent list. template.dat becomes entry 0,
        ' the started file drops to entry 1, and the INI key LastDataFiles/1 holds the newest
        ' path.
        Dim frm As frmMain = StartProgram(ExamplePath("example.dat"))
        Try
            WithDialogs(Sub() ClickMenu(frm, "Open..."), "file:" & ExamplePath("template.dat"))
            Assert.Equal(ExamplePath("template.dat"), RecentlyUsedFilesMenuItem.MenuItem(0).FilePath)
            Assert.Equal(ExamplePath("example.dat"), RecentlyUsedFilesMenuItem.MenuItem(1).FilePath)
            Assert.Equal(ExamplePath("template.dat"), GetStringFromINI(ExamplePath("example.ini"), "LastDataFiles", "1"))

            ' Clicking the older entry reopens it and moves it back to the top, so entry 0 and the
            ' current path both become example.dat.
            RecentlyUsedFilesMenuItem.MenuItem(1).PerformClick()
            Assert.Equal(ExamplePath("example.dat"), SELTERA.QUAD.Globals.gsCurrentFilePath)
            Assert.Equal(ExamplePath("example.dat"), RecentlyUsedFilesMenuItem.MenuItem(0).FilePath)
        Finally
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub PreferencesSaveViewerAndTemplateUsedByNew()
        Dim frm As frmMain = StartProgram(ExamplePath("example.dat"))
        Try
            ' Choosing the Other viewer stores ViewerType 2. New then reads the saved template,
            ' which shows its site name instead of the default.
            SetPreferences(frm, "rbnViewPreferenceOther", "/bin/true", ExamplePath("template.dat"))
            Assert.Equal(2, GetIntegerFromINI(ExamplePath("example.ini"), "ViewOutputSetup", "ViewerType"))
            Assert.Equal("/bin/true", GetStringFromINI(ExamplePath("example.ini"), "ViewOutputSetup", "UserViewer"))
            ClickMenu(frm, "New...")
            Assert.NotNull(TextBoxWith(frm, "Template site"))
        Finally
            ' Resets the viewer to Excel with no user viewer and no template, so the shared
            ' example.ini does not carry these choices into other tests.
            SetPreferences(frm, "rbnViewPreferenceExcel", "", "")
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub ViewFileInUserViewerAndExcel()
        ' A copy is used because the viewer writes a .viewed file beside whatever file it is
        ' given.
        Dim sFile As String = CopyOfExample("view.dat")
        Dim frm As frmMain = StartProgram(sFile)
        Try
            SetPreferences(frm, "rbnViewPreferenceOther", CopyingViewer(), "")
            ClickMenu(frm, "View data file")
            Assert.True(WaitForFile(sFile & ".viewed"))
            ClickMenu(frm, "View settings")
            ' The settings file goes to the same viewer as the data file, so it too appears as its
            ' own .viewed copy.
            Assert.True(WaitForFile(ExamplePath("example.ini.viewed")))

            SetPreferences(frm, "rbnViewPreferenceExcel", "", "")
            ClickMenu(frm, "View data file")
            ' With the Excel preference the data opens in a window titled after the file. The
            ' third grid row's first cell holds the GENERAL line.
            Dim excel As Form = Application.OpenForms.Cast(Of Form).Single(Function(f) f.Text = "Excel - view.dat")
            Assert.Equal("GENERAL", CStr(FindControls(Of DataGridView)(excel).Single().Rows(2).Cells(0).Value))
            excel.Close()
        Finally
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub CommandLinesExpandAndRun()
        Dim sFile As String = CopyOfExample("command.dat")
        ' A .bak left by an earlier run is deleted, so WaitForFile can only succeed if this run
        ' makes the backup.
        File.Delete(sFile & ".bak")
        Dim frm As frmMain = StartProgram(sFile)
        Try
            ' Disabled until the file with the other extension exists.
            Assert.False(ToolsItem(frm, "Copy strings beside data").Enabled)
            ' Prompts to save the edited data first, then copies the saved file.
            TextBoxWith(frm, "Example site").Text = "Backed up"
            ' The unsaved edit makes the backup ask to save first. Exactly one message text is
            ' captured and it names the file; after saving, the copy holds the edited value.
            Dim texts As List(Of String) = WithDialogs(Sub() ClickMenu(frm, "Back up data file"), "OK|Yes")
            Assert.Contains("command.dat first?", Assert.Single(texts))
            Assert.True(WaitForFile(sFile & ".bak"))
            ' The pause gives the copy time to finish writing before its lines are read.
            Threading.Thread.Sleep(200)
            Assert.Contains("Backed up", File.ReadAllLines(sFile & ".bak"))
            Assert.True(ToolsItem(frm, "Copy strings beside data").Enabled)
            ClickMenu(frm, "Copy strings beside data")
            Assert.True(WaitForFile(sFile & ".bak.txt"))
            ' The action button's command line gets the field's file.
            File.Delete(ExamplePath("weather.met.bak"))
            ClickNode(frm, "Files")
            ' The button is found by its Tag text. Its command line takes the file of the Files
            ' section's field, which is why weather.met.bak appears.
            FindControls(Of Button)(frm).Single(Function(b) CStr(b.Tag) = "Back up the weather file").PerformClick()
            Assert.True(WaitForFile(ExamplePath("weather.met.bak")))
            ' The Surfer stand-in answers, so the item that requires it stays enabled.
            Assert.True(ToolsItem(frm, "Contour in Surfer").Enabled)
            Assert.True(GetBooleanFromINI(ExamplePath("example.ini"), "Surfer", "Installed"))
        Finally
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub AboutShowsCaptionAndExitPromptsToSave()
        Dim frm As frmMain = StartProgram(ExamplePath("example.dat"))
        Dim texts As List(Of String) = WithDialogs(Sub() ClickMenu(frm, "About..."), "OK")
        Assert.StartsWith("Site Model", Assert.Single(texts))

        TextBoxWith(frm, "Example site").Text = "Unsaved"
        ' Cancel at the save prompt keeps the form visible; only CloseProgram hides it.
        texts = WithDialogs(Sub() ClickMenu(frm, "Exit"), "Cancel")
        Assert.Contains("before closing?", Assert.Single(texts))
        Assert.True(frm.Visible)
        CloseProgram(frm)
        Assert.False(frm.Visible)
    End Sub

End Class
