Imports System.Windows.Forms

''' <summary>
''' Enable rules and section switches in the running program's forms, and opening a file of the
''' first version, which is upgraded with its custom logic.
''' </summary>
Public Class FormRuleTests

    <Fact>
    Public Sub MembersFollowTheirEnablingRules()
        Dim frm As frmMain = StartProgram(ExamplePath("example.dat"))
        Try
            ' Each click toggles the checkbox. The dependent text box is found by the example
            ' value it shows, 0.25.
            Dim useTerrain As CheckBox = FindControls(Of CheckBox)(frm).Single(Function(c) c.Text = "Use terrain")
            ClickControl(useTerrain)
            ' TextBoxWith returns Nothing when no text box shows that text, which would end the
            ' test with an exception rather than a failed assert.
            Assert.False(TextBoxWith(frm, "0.25").Enabled)
            ClickControl(useTerrain)
            Assert.True(TextBoxWith(frm, "0.25").Enabled)

            ' A subsection's checkbox switches its members.
            ClickControl(FindControls(Of CheckBox)(frm).Single(Function(c) c.Text = "Deposition"))
            Assert.False(TextBoxWith(frm, "0.02").Enabled)

            ' The section is switched on, then an option's value switches the array that lists roads.
            ClickNode(frm, "Sources to interpolate", 2)
            ClickNode(frm, "Sources to interpolate")
            Dim roads As ComboBox = FindControls(Of ComboBox)(frm).First(Function(c) c.Visible)
            Dim listed As DataGridView = FindControls(Of DataGridView)(frm).First(Function(g) g.Visible)
            Assert.False(listed.Enabled)
            ' Choosing the third item of the option enables the grid that lists roads.
            roads.SelectedIndex = 2
            Assert.True(listed.Enabled)
        Finally
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub SectionSwitchIsSaved()
        Dim sFile As String = CopyOfExample("notes.dat")
        Dim frm As frmMain = StartProgram(sFile)
        Try
            ' The double click switches the Notes section off, and the save writes "N" on the line
            ' after NOTES.
            ClickNode(frm, "Notes", 2)
            ClickMenu(frm, "Save")
            Dim lines As String() = File.ReadAllLines(sFile)
            Assert.Equal("N", lines(Array.IndexOf(lines, "NOTES") + 1))
        Finally
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub FreeTextWithEmptyLineIsSavedReadably()
        Dim sFile As String = CopyOfExample("gap.dat")
        Dim frm As frmMain = StartProgram(sFile)
        Try
            ClickNode(frm, "Notes")
            ' The text mixes CRLF and LF line ends and has an empty line in the middle.
            TextBoxWith(frm, "Built for the example.").Text = "First line" & vbCrLf & vbCrLf & "After a gap" & vbLf
            ClickMenu(frm, "Save")
            Dim lines As String() = File.ReadAllLines(sFile)
            ' The saved lines keep both lines of text with no empty line between them, followed by
            ' one empty line.
            Assert.Equal(New String() {"Y", "First line", "After a gap", ""}, lines.Skip(Array.IndexOf(lines, "NOTES") + 1).Take(4).ToArray())
        Finally
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub FirstVersionFileIsUpgradedOnOpening()
        Dim sOld As String = ExamplePath("old.dat")
        ' The copy overwrites any old.dat left from an earlier run.
        File.Copy(ExamplePath("example_v1.dat"), sOld, True)
        Dim frm As frmMain = StartProgram()
        Try
            ' The first dialog is the file dialog, answered with the path, and the second is the
            ' upgrade question, answered Yes. So texts(1) is that question.
            Dim texts As List(Of String) = WithDialogs(Sub() ClickMenu(frm, "Open..."), "file:" & sOld, "Yes")
            Assert.Equal("This data file is in an older format. Upgrade it to the current format?", texts(1))
            Assert.NotNull(TextBoxWith(frm, "Old site"))
            ' Read from the interpolation settings file the old data named.
            ClickNode(frm, "Points along sources")
            ' The values are compared in control-tree order among the visible text boxes.
            Assert.Equal(New String() {"12", "20", "5", "2.5", "100"}, FindControls(Of TextBox)(frm).Where(Function(t) t.Visible).Select(Function(t) t.Text).ToArray())
            ClickNode(frm, "Sources to interpolate")
            Dim roads As DataGridView = FindControls(Of DataGridView)(frm).First(Function(g) g.Visible)
            ' The road names come from the first cell of each row, in row order.
            Assert.Equal(New String() {"Main road", "Ring road"}, roads.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value)).ToArray())
        Finally
            CloseProgram(frm)
        End Try
    End Sub

End Class
