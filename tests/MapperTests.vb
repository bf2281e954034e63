Imports System.Windows.Forms
Imports SELTERAMapperProxy

''' <summary>
''' The mapper, shown from the running program: its layers and items, its edits of an array, and
''' closing with the program.
''' </summary>
Public Class MapperTests

    ''' <summary>
    ''' Pumps the program's messages until the mapper window shows a line for which found is true.
    ''' </summary>
    Private Shared Function WaitForMapper(ByVal found As Func(Of ProxyClass, Boolean)) As ProxyClass
        For i As Integer = 1 To 100
            Application.DoEvents()
            For Each frm As Form In Application.OpenForms
                Dim proxy As ProxyClass = TryCast(frm.Tag, ProxyClass)
                If proxy IsNot Nothing AndAlso found(proxy) Then Return proxy
            Next
            Threading.Thread.Sleep(50)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub MapperListsLayersInZOrderAndFollowsEdits()
        Dim frm As frmMain = StartProgram(ExamplePath("example.dat"))
        Try
            ClickMenu(frm, "Map")
            Dim proxy As ProxyClass = WaitForMapper(Function(p) p.Lines.Count = 8)
            Assert.NotNull(proxy)
            Assert.Equal(New String() {"Sources (layer 1)", "    0 Stack A (100, 200)", "    1 Yard (300, 400)",
                                       "Domain (layer 2)", "    regular cartesian Domain (0, -500) (1000, 1500)",
                                       "Weather stations (layer 3)", "    2 Weather stations 2 (150, 250)", "    3 Weather stations 3 (350, 450)"},
                         proxy.Lines.ToArray())

            Dim grid As DataGridView = FindControls(Of DataGridView)(frm).Single(Function(g) g.RowCount = 2 AndAlso CStr(g.Rows(0).Cells(0).Value) = "X")
            grid.Rows(0).Cells(2).Value = "2000"
            Assert.NotNull(WaitForMapper(Function(p) p.Lines.Contains("    regular cartesian Domain (0, -500) (2000, 1500)")))
        Finally
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub MapperButtonsSelectLayerAndShowItem()
        PutBooleanToINI(ExamplePath("example.ini"), "MapperQUAD", "ShowMapperAtStartup", True)
        Dim frm As frmMain = StartProgram(ExamplePath("example.dat"))
        Try
            Assert.NotNull(WaitForMapper(Function(p) p.Lines.Count > 0))
            ClickNode(frm, "Sources")
            FindControls(Of Button)(frm).First(Function(b) CStr(b.Tag) = "Show this on the map").PerformClick()
            Assert.NotNull(WaitForMapper(Function(p) p.Lines.Contains("> Sources (layer 1)")))
            ClickNode(frm, "Files")
            FindControls(Of Button)(frm).Single(Function(b) CStr(b.Tag) = "Show this file on the map").PerformClick()
            Assert.NotNull(WaitForMapper(Function(p) p.Lines.Contains("> Weather stations (layer 3)")))
            ' The array's right-click "show on map" asks for the row's information.
            frm.ShowMapperLayer(1, "1")
            Assert.NotNull(WaitForMapper(Function(p) p.InfoText = "1 Yard (300, 400)"))
        Finally
            PutBooleanToINI(ExamplePath("example.ini"), "MapperQUAD", "ShowMapperAtStartup", False)
            CloseProgram(frm)
        End Try
    End Sub

    ''' <summary>
    ''' Types a line into the mapper window's command box, as its user does, and returns what the
    ''' window then shows.
    ''' </summary>
    Private Shared Function MapperCommand(ByVal proxy As ProxyClass, ByVal sLine As String) As String
        Dim box As TextBox = FindControls(Of TextBox)(Application.OpenForms.Cast(Of Form).Single(Function(f) f.Tag Is proxy)).Single()
        box.Text = sLine
        PressKey(box, Keys.Enter)
        Return proxy.InfoText
    End Function

    <Fact>
    Public Sub MapperCommandsEditTheLayers()
        Dim frm As frmMain = StartProgram(ExamplePath("example.dat"))
        Try
            ClickMenu(frm, "Map")
            ' The mapper works on the data only while the data window has a focused field.
            ClickNode(frm, "Sources")
            Dim grid As DataGridView = FindControls(Of DataGridView)(frm).First(Function(g) g.Visible)
            grid.Select()
            Dim proxy As ProxyClass = WaitForMapper(Function(p) p.Lines.Count > 0)

            Assert.StartsWith("OK", MapperCommand(proxy, "add 1 500 600"))
            Assert.StartsWith("OK", MapperCommand(proxy, "move 1 0 110.123 210"))
            Assert.StartsWith("OK", MapperCommand(proxy, "del 1 1"))
            Assert.Equal(New String() {"110.12", "500"}, grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(1).Value)).ToArray())

            ' A grid's rectangle cannot be deleted; the layer says why.
            Assert.Equal("Mapper layer does not allow objects to be deleted.", MapperCommand(proxy, "del 2 regular cartesian"))
        Finally
            CloseProgram(frm)
        End Try
    End Sub

    <Fact>
    Public Sub ClosingProgramClosesMapper()
        Dim frm As frmMain = StartProgram(ExamplePath("example.dat"))
        ClickMenu(frm, "Map")
        Assert.NotNull(WaitForMapper(Function(p) p.Lines.Count > 0))
        CloseProgram(frm)
        Assert.False(Application.OpenForms.Cast(Of Form).Any(Function(f) TypeOf f.Tag Is ProxyClass))
    End Sub

End Class
