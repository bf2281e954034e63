' Stand-in for the GIS mapper's type library SELTERAMapper, which cannot be had here: the layer
' and application interfaces the program implements, the value types passed between the two
' programs, and the mapper's own file layer (points read from a text file).
Imports System.Globalization

Namespace SELTERAMapper

    Public Enum gEnumLayerGeometryType
        gEnumLayerGeometryPoints = 1
        XGeomBnds = 2
    End Enum

    Public Enum gEnumXGIS_FieldType
        gEnumXGIS_FieldTypeString = 0
        gEnumXGIS_FieldTypeLong = 1
        gEnumXGIS_FieldTypeFloat = 2
        gEnumXGIS_FieldTypeDate = 3
        XGIS_FieldType_String = gEnumXGIS_FieldTypeString
        XGIS_FieldType_Long = gEnumXGIS_FieldTypeLong
        XGIS_FieldType_Double = gEnumXGIS_FieldTypeFloat
    End Enum

    Public Structure SELTERAPoint
        Public X As Double
        Public Y As Double
    End Structure

    ' -1 hides a value, 0 shows it.
    Public Structure SELTERAHide
        Public Elevation As Short
        Public Diameter As Short
        Public Depth As Short
        Public Width As Short
    End Structure

    Public Structure SELTERAGeometry
        Public NumPoints As Integer
        Public Points As Array
        Public Elevation As Double
        Public Diameter As Double
        Public Depth As Double
        Public Width As Double
        Public Hide As SELTERAHide
    End Structure

    Public Structure SELTERAAutoField
        Public Name As String
        Public DataType As gEnumXGIS_FieldType
        Public Value As Object
    End Structure

    Public Structure SELTERALayerItem
        Public ID As String
        Public Name As String
        Public Geometry As SELTERAGeometry
        Public AutoFields As Array
    End Structure

    Public Interface _ILayer
        Property GeometryType As gEnumLayerGeometryType
        Property LayerType As Short
        Property Name As String
        Sub Add(ByRef Geometry As SELTERAGeometry, ByRef Warning As String)
        Function Count() As Integer
        Function Delete(ByVal ID As String, ByRef Warning As String) As Boolean
        Function GetItems(ByRef LayerItems As Array, ByRef Warning As String) As Integer
        Function Item(ByVal ID As String, ByRef Warning As String) As SELTERALayerItem
        Sub ModifyGeometry(ByVal ID As String, ByRef Geometry As SELTERAGeometry, ByRef Warning As String)
        Function ShowItem(ByVal ID As String, ByRef Warning As String) As Boolean
        Function DataChanged() As Boolean
    End Interface

    Public Interface ILayer
        Inherits _ILayer
    End Interface

    Public Interface IApplication
        Function DisplayName() As String
        Function EPSGCode() As Integer
        Function EPSGFriendlyName() As String
        Function EXEName() As String
        Function INIFile() As String
        Function GetLayer(ByVal LayerType As Short) As _ILayer
        Sub GetLayerNames(ByRef LayerNames As Array, ByRef LayerTypes As Array)
        Function Path() As String
        Sub ShowInterface()
    End Interface

    ' The mapper's layer of points read from a text file: from line DataStart on, each line holds
    ' X and Y (and an elevation) separated by commas, tabs or spaces. Strict stops at the first
    ' line that is not a point and warns; otherwise such lines are skipped.
    Public Class FileLayer
        Implements ILayer

        Public Property FilePath As String = ""
        Public Property Hidden As Boolean
        Public Property HeaderAlias As String
        Public Property ElevationAlias As String
        Public Property DataStart As Integer = 1
        Public Property Strict As Boolean
        Public Property GeometryType As gEnumLayerGeometryType = gEnumLayerGeometryType.gEnumLayerGeometryPoints Implements _ILayer.GeometryType
        Public Property LayerType As Short Implements _ILayer.LayerType
        Public Property Name As String Implements _ILayer.Name

        Private Function ReadItems(ByRef Warning As String) As List(Of SELTERALayerItem)
            Dim items As New List(Of SELTERALayerItem)
            Warning = ""
            If Hidden OrElse Not File.Exists(FilePath) Then Return items
            Dim lines() As String = File.ReadAllLines(FilePath)
            For n As Integer = Math.Max(DataStart, 1) To lines.Length
                Dim parts() As String = lines(n - 1).Split(New Char() {","c, ControlChars.Tab, " "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim x, y, z As Double
                If parts.Length >= 2 AndAlso Double.TryParse(parts(0), NumberStyles.Float, CultureInfo.InvariantCulture, x) _
                    AndAlso Double.TryParse(parts(1), NumberStyles.Float, CultureInfo.InvariantCulture, y) Then
                    Dim it As New SELTERALayerItem
                    it.ID = CStr(n)
                    it.Name = Name & " " & n
                    it.Geometry.NumPoints = 1
                    it.Geometry.Points = New SELTERAPoint() {New SELTERAPoint With {.X = x, .Y = y}}
                    If parts.Length >= 3 AndAlso Double.TryParse(parts(2), NumberStyles.Float, CultureInfo.InvariantCulture, z) Then
                        it.Geometry.Elevation = z
                    Else
                        it.Geometry.Hide.Elevation = -1
                    End If
                    items.Add(it)
                ElseIf Strict AndAlso lines(n - 1).Trim() <> "" Then
                    Warning = FilePath & " line " & n & " is not a point"
                    Exit For
                End If
            Next
            Return items
        End Function

        Public Function GetItems(ByRef LayerItems As Array, ByRef Warning As String) As Integer Implements _ILayer.GetItems
            LayerItems = ReadItems(Warning).ToArray()
            Return LayerItems.Length
        End Function

        Public Function Count() As Integer Implements _ILayer.Count
            Return ReadItems("").Count
        End Function

        Public Function Item(ByVal ID As String, ByRef Warning As String) As SELTERALayerItem Implements _ILayer.Item
            For Each it As SELTERALayerItem In ReadItems(Warning)
                If it.ID = ID Then Return it
            Next
            Warning = "No item " & ID & " in " & Name
            Return Nothing
        End Function

        ' A file layer is read only.
        Public Sub Add(ByRef Geometry As SELTERAGeometry, ByRef Warning As String) Implements _ILayer.Add
            Warning = Name & " is read only"
        End Sub

        Public Function Delete(ByVal ID As String, ByRef Warning As String) As Boolean Implements _ILayer.Delete
            Warning = Name & " is read only"
            Return False
        End Function

        Public Sub ModifyGeometry(ByVal ID As String, ByRef Geometry As SELTERAGeometry, ByRef Warning As String) Implements _ILayer.ModifyGeometry
            Warning = Name & " is read only"
        End Sub

        Public Function ShowItem(ByVal ID As String, ByRef Warning As String) As Boolean Implements _ILayer.ShowItem
            Warning = ""
            Return False
        End Function

        Public Function DataChanged() As Boolean Implements _ILayer.DataChanged
            Return True
        End Function

    End Class

End Namespace
