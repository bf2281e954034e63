Imports System.Windows.Forms

''' <summary>
''' Repeating sections in the running program: the overview's buttons, MaxEntries, the duplicate-ID
''' check, and an option whose values are the sections' IDs.
''' </summary>
Public Class RepeatingSectionTests

    <Fact>
    Public Sub AddRenameDeleteFollowThrough()
        ' A copy is used because the test saves its edits.
        Dim sFile As String = CopyOfExample("receptors.dat")
        Dim frm As frmMain = StartProgram(sFile)
        Try
            ClickNode(frm, "School")
            ' The School section's ID box is the visible text box that holds "School", and
            ' renaming it to College renames the entry.
            FindControls(Of TextBox)(frm).First(Function(t) t.Visible AndAlso t.Text = "School").Text = "College"
            ClickNode(frm, "Receptors")
            VisibleButton(frm, "Add a row").PerformClick()
            ' OnCellMouseDoubleClick is not public, so it is called through reflection with column
            ' 0 and row 2, the row that Add created.
            Dim overview As DataGridView = FindControls(Of DataGridView)(frm).Single(Function(g) g.Visible)
            ' A double-click on the new row opens its section.
            GetType(DataGridView).GetMethod("OnCellMouseDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(overview,
                New Object() {New DataGridViewCellMouseEventArgs(0, 2, 0, 0, New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))})
            ' The new section's ID starts empty, so the first visible empty text box is that ID.
            FindControls(Of TextBox)(frm).First(Function(t) t.Visible AndAlso t.Text = "").Text = "Park"
            ClickNode(frm, "Receptors")
            Assert.Equal(New String() {"College", "Hospital", "Park"}, overview.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).FormattedValue)).ToArray())
            Assert.Contains("Park", AllNodes(FindControls(Of TreeView)(frm).Single().Nodes).Select(Function(n) n.Text))

            ' Row 1, Hospital, is selected for deletion, and the confirmation appears once.
            overview.CurrentCell = overview.Rows(1).Cells(0)
            Assert.Equal("Delete the selected entry?", Assert.Single(WithDialogs(Sub() VisibleButton(frm, "Delete the selected rows").PerformClick(), "OK")))
            ClickMenu(frm, "Save")
            Dim lines As String() = File.ReadAllLines(sFile)
            ' The option that names a receptor follows its rename.
            Dim nChoices As Integer = Array.IndexOf(lines, "CHOICES")
            Assert.Equal("College", lines(nChoices + 3))
            Dim nReceptors As Integer = Array.IndexOf(lines, "RECEPTOR")
            Assert.Equal("2", lines(nReceptors + 1))
            Assert.Contains("Park", lines)
            Assert.DoesNotContain("Hospital", lines)
        Finally
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub MaxEntriesAndDuplicateIDsAreRefused()
        Dim sFile As String = CopyOfExample("duplicates.dat")
        Dim frm As frmMain = StartProgram(sFile)
        Try
            ClickNode(frm, "Receptors")
            ' Three adds bring the rows up to the limit of five. After each add, clicking
            ' Receptors returns to the overview, so the fourth add meets the limit.
            For i As Integer = 1 To 3
                VisibleButton(frm, "Add a row").PerformClick()
                ClickNode(frm, "Receptors")
            Next
            Dim texts As List(Of String) = WithDialogs(Sub() VisibleButton(frm, "Add a row").PerformClick(), "OK")
            Assert.Equal("No more than 5 entries are allowed.", Assert.Single(texts))

            ' An ID used twice stops the save with one message, and the file keeps the lines of
            ' the example it was copied from.
            texts = WithDialogs(Sub() ClickMenu(frm, "Save"), "OK")
            Assert.Contains("This ID is used more than once.", Assert.Single(texts))
            Assert.Equal(File.ReadAllLines(ExamplePath("example.dat")), File.ReadAllLines(sFile))
        Finally
            CloseProgram(frm)
        End Try
    End Sub

End Class
