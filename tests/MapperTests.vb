Imports System.Windows.Forms
Imports SELTERAMapper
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

    Private Shared Function Point(ByVal x As Double, ByVal y As Double) As SELTERAGeometry
        Return New SELTERAGeometry With {.NumPoints = 1, .Points = New SELTERAPoint() {New SELTERAPoint With {.X = x, .Y = y}}}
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

    <Fact>
    Public Sub MapperEditsChangeArrayRows()
        Dim frm As frmMain = StartProgram(ExamplePath("example.dat"))
        Try
            ClickMenu(frm, "Map")
            ' The mapper works on the data only while the data window has a focused field.
            ClickNode(frm, "Sources")
            FindControls(Of DataGridView)(frm).First(Function(g) g.Visible).Select()
            Dim layer As _ILayer = WaitForMapper(Function(p) p.Lines.Count > 0).Application.GetLayer(1)
            Dim sWarning As String = Nothing

            layer.Add(Point(500, 600), sWarning)
            layer.ModifyGeometry("0", Point(110.123, 210), sWarning)
            Assert.True(layer.Delete("1", sWarning), sWarning)
            Dim items As Array = Nothing
            Assert.Equal(2, layer.GetItems(items, sWarning))
            Dim points = items.Cast(Of SELTERALayerItem).Select(Function(it) CType(it.Geometry.Points, SELTERAPoint())(0)).ToArray()
            Assert.Equal(110.12, points(0).X)
            Assert.Equal(500.0, points(1).X)
            Assert.True(frm.Text.Length > 0)

            ' A grid's rectangle cannot be deleted; the layer says why.
            Assert.False(WaitForMapper(Function(p) True).Application.GetLayer(2).Delete("regular cartesian", sWarning))
            Assert.Equal("Mapper layer does not allow objects to be deleted.", sWarning)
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
