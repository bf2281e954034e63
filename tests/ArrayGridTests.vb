Imports System.Windows.Forms

''' <summary>
''' Arrays, repeating array columns and grids in the running program.
''' </summary>
Public Class ArrayGridTests

    ''' <summary>
    ''' FindControls walks the control tree depth first, so this returns the first visible
    ''' DataGridView in that order. First throws when no grid is visible.
    ''' </summary>
    Private Shared Function VisibleGrid(ByVal frm As Form) As DataGridView
        Return FindControls(Of DataGridView)(frm).First(Function(g) g.Visible)
    End Function

    ''' <summary>
    ''' Saving through the menu must open no dialog at all, so a validation message fails the test
    ''' here instead of being answered. The lines are then read from gsCurrentFilePath, the file the
    ''' program now holds as current.
    ''' </summary>
    Private Shared Function SavedLines(ByVal frm As frmMain) As String()
        Assert.Empty(WithDialogs(Sub() ClickMenu(frm, "Save")))
        Return File.ReadAllLines(SELTERA.QUAD.Globals.gsCurrentFilePath)
    End Function

    <Fact>
    Public Sub RowsAddedAndDeletedUpToMaxEntries()
        ' Each saving test starts on its own copy of example.dat, so the shared example file never
        ' changes.
        Dim frm As frmMain = StartProgram(CopyOfExample("rows.dat"))
        Try
            ClickNode(frm, "Sources")
            Dim grid As DataGridView = VisibleGrid(frm)
            ' The example starts with two rows, so eight clicks (i from 3 to 10) bring the grid to
            ' the limit of 10 checked below.
            For i As Integer = 3 To 10
                VisibleButton(frm, "Add a row").PerformClick()
            Next
            Assert.Equal(10, grid.RowCount)
            ' An eleventh add is refused. WithDialogs answers the one message box with OK and
            ' returns its text.
            Dim texts As List(Of String) = WithDialogs(Sub() VisibleButton(frm, "Add a row").PerformClick(), "OK")
            Assert.Equal("No more than 10 rows are allowed.", Assert.Single(texts))

            ' Selecting column 0 of rows 2 to 9 marks the eight added rows, so the delete leaves
            ' only the two rows the file started with.
            grid.ClearSelection()
            For i As Integer = 2 To 9
                grid.Rows(i).Cells(0).Selected = True
            Next
            VisibleButton(frm, "Delete the selected rows").PerformClick()
            ' The rename comes after the delete, so it lands on the second of the two remaining
            ' rows.
            grid.Rows(1).Cells(0).Value = "Chimney"
            Dim lines As String() = SavedLines(frm)
            ' The section header line locates the data: a switch Y, the row count 2 and the first
            ' row's name follow it, and the renamed second row's name is expected at n + 9.
            Dim n As Integer = Array.IndexOf(lines, "SOURCES")
            Assert.Equal(New String() {"Y", "2", "Stack A"}, lines.Skip(n + 1).Take(3).ToArray())
            Assert.Equal("Chimney", lines(n + 9))
        Finally
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub InvalidCellsStopTheSave()
        Dim sFile As String = CopyOfExample("cells.dat")
        Dim frm As frmMain = StartProgram(sFile)
        Try
            ClickNode(frm, "Sources")
            ' Text in a numeric cell stops the save with a single message. Putting 100 back lets
            ' validation move on to the Domain table.
            VisibleGrid(frm).Rows(0).Cells(1).Value = "abc"
            Dim texts As List(Of String) = WithDialogs(Sub() ClickMenu(frm, "Save"), "OK")
            Assert.EndsWith("The value must be a number.", Assert.Single(texts))
            VisibleGrid(frm).Rows(0).Cells(1).Value = "100"

            ClickNode(frm, "Domain")
            ' A value of 200000 is above that cell's maximum of 100000, which gives the second
            ' refusal.
            VisibleGrid(frm).Rows(0).Cells(2).Value = "200000"
            texts = WithDialogs(Sub() ClickMenu(frm, "Save"), "OK")
            Assert.Contains("greater than the maximum of 100000", Assert.Single(texts))
            ' Neither refused save wrote anything, so the copy still matches example.dat line for
            ' line.
            Assert.Equal(File.ReadAllLines(ExamplePath("example.dat")), File.ReadAllLines(sFile))
        Finally
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub RenamedSourceFollowsIntoOption()
        Dim frm As frmMain = StartProgram(CopyOfExample("rename.dat"))
        Try
            ClickNode(frm, "Sources")
            Dim grid As DataGridView = VisibleGrid(frm)
            ' Row 1 and then row 0 are made current before editing. The new name then goes through
            ' the editing control and EndEdit, as typing does, rather than being set on the cell's
            ' Value.
            grid.CurrentCell = grid.Rows(1).Cells(0)
            grid.CurrentCell = grid.Rows(0).Cells(0)
            grid.BeginEdit(True)
            grid.EditingControl.Text = "Stack B"
            grid.EndEdit()
            Dim lines As String() = SavedLines(frm)
            ' The option stored two lines after the CHOICES header now holds the new name, so the
            ' rename carried into the option that refers to the entry.
            Assert.Equal("Stack B", lines(Array.IndexOf(lines, "CHOICES") + 2))

            ' Deleting the entry empties the option, which must then be chosen again.
            grid.ClearSelection()
            grid.Rows(0).Cells(0).Selected = True
            VisibleButton(frm, "Delete the selected rows").PerformClick()
            Dim texts As List(Of String) = WithDialogs(Sub() ClickMenu(frm, "Save"), "OK")
            ' The deleted entry leaves the option without a value, which the save reports in one
            ' message.
            Assert.EndsWith("Choose one of the options.", Assert.Single(texts))
        Finally
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub RepeatingColumnsEditedInTheirDialog()
        Dim frm As frmMain = StartProgram(CopyOfExample("years.dat"))
        Try
            ClickNode(frm, "Emissions")
            ' The Years... dialog is handled by the Action(Of Form), which runs through
            ' BeginInvoke after that tick. The two "OK" answers then go, in order, to the next two
            ' dialogs that open while it runs.
            Dim texts As List(Of String) = WithDialogs(Sub() FindControls(Of Button)(frm).Single(Function(b) b.Visible AndAlso b.Text = "Years...").PerformClick(),
                New Action(Of Form)(
                    Sub(dlg As Form)
                        Dim ids As DataGridView = FindControl(Of DataGridView)(dlg, "mDataGridView")
                        ids.Rows(0).Cells(0).Value = "Y2019"
                        ids.CurrentCell = ids.Rows(1).Cells(0)
                        FindControl(Of Button)(dlg, "cmdDelete").PerformClick()
                        FindControl(Of Button)(dlg, "cmdNew").PerformClick()
                        ' A cleared ID is refused with a message, and the dialog stays open.
                        ids.Rows(1).Cells(0).Value = Nothing
                        ' The Finally refills the ID and presses OK again, so the dialog closes
                        ' even if the first OK throws.
                        Try
                            FindControl(Of Button)(dlg, "cmdOK").PerformClick()
                        Finally
                            ids.Rows(1).Cells(0).Value = "Year"
                            FindControl(Of Button)(dlg, "cmdOK").PerformClick()
                        End Try
                    End Sub), "OK", "OK")
            ' The texts are in the order the dialogs opened: texts(0) is the Years dialog's own
            ' text, and texts(2) is the third dialog, the message about the cleared ID.
            Assert.Equal("A value is required.", texts(2))
            ' The main form must be enabled again once the modal dialog has closed.
            Assert.True(frm.Enabled)
            Dim grid As DataGridView = VisibleGrid(frm)
            ' The headers keep the first column and then list the IDs in order: Y2019 renamed, the
            ' deleted row's ID gone and the new ID "Year" last.
            Assert.Equal(New String() {"Pollutant", "Y2019", "Year"}, grid.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.HeaderText).ToArray())
            Dim lines As String() = SavedLines(frm)
            Dim n As Integer = Array.IndexOf(lines, "EMISSIONS")
            ' The header row is saved joined by commas. The NOX row keeps 1.5 under Y2019, and the
            ' new Year column holds 0, both written in 16-digit E format.
            Assert.Equal(New String() {"Y", "2", "2", "Pollutant,Y2019,Year", "NOX,1.500000000000000E+000,0.000000000000000E+000"}, lines.Skip(n + 1).Take(5).ToArray())
        Finally
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub BrowseAndDateCells()
        Dim frm As frmMain = StartProgram(CopyOfExample("cells2.dat"))
        Try
            ClickNode(frm, "Sources")
            Dim grid As DataGridView = VisibleGrid(frm)
            ' The browse button follows the path column.
            WithDialogs(Sub() GetType(DataGridView).GetMethod("OnCellClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid, New Object() {New DataGridViewCellEventArgs(6, 1)}),
                        "file:" & ExamplePath("interp.igp"))
            ' The chosen path is written into column 5, the path column next to the browse cell.
            Assert.Equal(ExamplePath("interp.igp"), CStr(grid.Rows(1).Cells(5).Value))

            ' The date is set through the DateTimePicker editing control, and it is saved as year,
            ' month and day joined by commas without padding, e.g. 2022,7,9.
            grid.CurrentCell = grid.Rows(1).Cells(4)
            grid.BeginEdit(True)
            CType(grid.EditingControl, DateTimePicker).Value = New Date(2022, 7, 9)
            grid.EndEdit()
            Dim lines As String() = SavedLines(frm)
            Dim n As Integer = Array.IndexOf(lines, "SOURCES")
            Assert.Equal(New String() {"2022,7,9", "PATH = """ & ExamplePath("interp.igp") & """"}, lines.Skip(n + 13).Take(2).ToArray())
        Finally
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub FullScreenAndBack()
        ' This test saves nothing, so it can open example.dat itself.
        Dim frm As frmMain = StartProgram(ExamplePath("example.dat"))
        Try
            ClickNode(frm, "Sources")
            Dim grid As DataGridView = VisibleGrid(frm)
            Dim popout As Control = FindControls(Of PopoutButtonControl)(frm).First(Function(p) p.Visible)
            ' The table is never shrunk to nothing on its way back (under Mono its window then stays hidden).
            Dim nLeastHeight As Integer = grid.Height
            ' The handler keeps the smallest height seen during any resize, so a height that
            ' collapses briefly on the way back is caught even if it grows again.
            AddHandler grid.SizeChanged, Sub() nLeastHeight = Math.Min(nLeastHeight, grid.Height)
            ' The popout click opens a modal "Full screen" form that owns the grid while it is
            ' open. Closing it must return the grid to the main form.
            Dim texts As List(Of String) = WithDialogs(Sub() ClickControl(popout),
                New Action(Of Form)(
                    Sub(dlg As Form)
                        Assert.Same(dlg, grid.FindForm())
                        FindControls(Of Button)(dlg).Single(Function(b) b.Text = "Close full screen").PerformClick()
                    End Sub))
            Assert.Equal("Full screen", Assert.Single(texts))
            Assert.Same(frm, grid.FindForm())
            Assert.True(nLeastHeight > 0)
        Finally
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub CellsCopiedAndPasted()
        Dim frm As frmMain = StartProgram(CopyOfExample("paste.dat"))
        Try
            ClickNode(frm, "Emissions")
            Dim grid As DataGridView = VisibleGrid(frm)
            grid.ClearSelection()
            grid.Rows(0).Cells(1).Selected = True
            grid.Rows(0).Cells(2).Selected = True
            ' PressKey raises only OnKeyDown. Ctrl+C on two selected cells puts their values,
            ' separated by a tab, on the clipboard, and TrimEnd drops the line end after them.
            PressKey(grid, Keys.C Or Keys.Control)
            Assert.Equal("1.5" & vbTab & "1.25", Clipboard.GetText().TrimEnd())
            grid.ClearSelection()
            ' Pasting at row 1, column 1 spreads the two tab-separated values over columns 1 and
            ' 2.
            grid.CurrentCell = grid.Rows(1).Cells(1)
            grid.Rows(1).Cells(1).Selected = True
            PressKey(grid, Keys.V Or Keys.Control)
            Assert.Equal("1.5", CStr(grid.Rows(1).Cells(1).Value))
            Assert.Equal("1.25", CStr(grid.Rows(1).Cells(2).Value))

            ' Right-click Paste on the cell that is being edited: the edit's old text does not win.
            grid.ClearSelection()
            grid.CurrentCell = grid.Rows(0).Cells(1)
            grid.BeginEdit(True)
            grid.EditingControl.Text = "9"
            ' Ctrl+V arrives while "9" is in the editing control. After EndEdit the pasted 1.5 is
            ' what the cell keeps.
            PressKey(grid, Keys.V Or Keys.Control)
            grid.EndEdit()
            Assert.Equal("1.5", CStr(grid.Rows(0).Cells(1).Value))

            ' The grid's right-click Copy table and Paste table, onto a cell being edited.
            ClickNode(frm, "Domain")
            Dim table As DataGridView = VisibleGrid(frm)
            ' The private mDataFileContents property, read by reflection, reaches the CGrid behind
            ' the Domain table. Its private copy and paste methods are invoked directly.
            Dim contents As CDataFileContents = CType(GetType(frmMain).GetProperty("mDataFileContents", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm), CDataFileContents)
            Dim extent As CGrid = CType(contents.GetMember("DOMAIN", "Extent"), CGrid)
            GetType(CGrid).GetMethod("CopyAllCellsToClipboard", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(extent, Nothing)
            table.CurrentCell = table.Rows(0).Cells(1)
            table.BeginEdit(True)
            table.EditingControl.Text = "7"
            GetType(CGrid).GetMethod("PasteAllCellsFromClipboard", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(extent, Nothing)
            table.EndEdit()
            ' Pasting the whole table over a cell that is mid-edit with "7" restores the copied
            ' value "0".
            Assert.Equal("0", CStr(table.Rows(0).Cells(1).Value))
        Finally
            CloseProgram(frm)
        End Try
    End Sub

End Class
