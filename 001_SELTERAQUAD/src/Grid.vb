' Builds grid cell definitions from syntax lines and presents a grid's bounding rectangle to the
' mapper as a single layer item. CGridRowDef acts as a parent while the syntax file is parsed,
' creating one cell definition for each BEGIN line and giving it a positional ID. When
' CGridMapperLayer is constructed, it finds the floating-point cells marked as XMin, XMax, YMin
' and YMax and remembers their row and column. The mapper then reads those four cells to draw a
' two-point rectangle, and Add writes them back when the user draws a rectangle. Other cells that
' have a mapper field caption are sent along as named auto fields.
Option Strict On
Option Explicit On
Imports SELTERAMapper
Imports System.Windows.Forms

Public Class CGridRowDef
    Implements IParent  'used for nesting of cell definitions

    Public CellDefs As New List(Of CGridCellDef)    'All the cell definitions for this row.
    Public RowNumber As Integer     'Row number - 0 for the first line in the syntax file after the BEGIN GRID tag, and increases by 1 each line.

    ''' <summary>
    ''' Takes a syntax line such as "BEGIN REALCELL"; the text after the first five characters is
    ''' trimmed and upper-cased to pick the cell type. FREECELL and FILEPATHCELL raise exceptions
    ''' just as unknown keywords do, so only read-only, real and integer cells can be created here.
    ''' </summary>
    Public Function CreateChildObject(ByVal syntaxLine As String) As Object Implements IParent.CreateChildObject
        Dim obj As New CGridCellDef
        Dim ID As String
        Dim keyword As String = Trim(UCase(Mid(syntaxLine, Len("BEGIN") + 1)))
        Select Case keyword
            Case "READONLYCELL" : obj.DataType = GridCellDataTypeEnum.ReadOnlyData
            Case "REALCELL" : obj.DataType = GridCellDataTypeEnum.FloatingPointData
            Case "INTEGERCELL" : obj.DataType = GridCellDataTypeEnum.IntegerData
            Case "FREECELL" : Throw New Exception(keyword & " is no longer supported in syntax file [CR62]")
            Case "FILEPATHCELL" : Throw New Exception(keyword & " is no longer supported in syntax file [CR62]")
            Case Else : Throw New Exception("Unrecognised child type in grid row syntax file entry: '" & keyword & "'")
        End Select
        'create a default unique ID for the cell
        ID = "Cell_" & TrimStr(RowNumber) & "_" & TrimStr(CellDefs.Count)
        obj.ID = ID
        ' The cell is added only after its ID is formed, so the count used in the ID is this
        ' cell's zero-based column; for example, the third cell on row 2 gets Cell_2_2.
        CellDefs.Add(obj)
        Return obj
    End Function

End Class

''' <summary>
''' Holds one cell's syntax-file settings; MapperType marks a cell as the source of one rectangle
''' bound, and a non-empty MapperFieldCaption makes the mapper layer send the cell's value as an
''' auto field.
''' </summary>
Public Class CGridCellDef


    Public Property Caption As String = ""
    Public Property Tag As String = ""
    Public Property [Default] As String = ""
    Public Property Filter As String = ""
    Public DataType As GridCellDataTypeEnum
    Public Property PathMustExist As Boolean = True
    Public Property HeaderStyle As Boolean = True

    Public Property ID As String
    Public Property MapperType As GridCellMapperTypeEnum = GridCellMapperTypeEnum._None
    ''' <summary>
    ''' A Nothing string compares equal to "" in VB, so cells left at this default are skipped by
    ''' the "" checks in the mapper layer.
    ''' </summary>
    Public Property MapperFieldCaption As String = Nothing

End Class

Public Class CGridMapperLayer
    Inherits CMapperLayer

    Private mobjGrid As CGrid
    ''' <summary>
    ''' Row and column of the cell that holds each bound; they are found once in the constructor,
    ''' and Add and Item reach the grid only through these positions.
    ''' </summary>
    Private mXMinRow As Integer
    Private mXMinCol As Integer
    Private mXMaxRow As Integer
    Private mXMaxCol As Integer
    Private mYMinRow As Integer
    Private mYMinCol As Integer
    Private mYMaxRow As Integer
    Private mYMaxCol As Integer
    Const msID_GRID_REGULARCARTESIAN As String = "regular cartesian"

    ''' <summary>
    ''' Scans every row across mNumCols columns. If more than one cell claims the same bound, the
    ''' last one in row-major order wins. A bound cell with no field caption is given the bound's
    ''' name as its caption, so Item also reports it as an auto field.
    ''' </summary>
    Public Sub New(cGrid As CGrid)
        MyBase.New()
        mobjGrid = cGrid
        Me.GeometryType = SELTERAMapper.gEnumLayerGeometryType.bb3d_GEOMETRY_GRID_REG_CARTESIAN
        Me.LayerName = cGrid.MapperLayerName
        Me.LayerType = cGrid.MapperLayerType


        'Set up the mapper connections.
        Dim bXMin As Boolean = False, bXMax As Boolean = False, bYMin As Boolean = False, bYMax As Boolean = False
        Dim mr As Integer, mc As Integer    'mr and mc are iterators
        For mr = 0 To mobjGrid.mRowDefs.Count - 1
            For mc = 0 To mobjGrid.mNumCols - 1
                Dim cd As CGridCellDef = mobjGrid.GetCellDef(mr, mc)
                If cd.DataType = GridCellDataTypeEnum.FloatingPointData Then
                    Select Case cd.MapperType
                        Case GridCellMapperTypeEnum.XMin
                            mXMinRow = mr
                            mXMinCol = mc
                            bXMin = True
                            If cd.MapperFieldCaption = "" Then cd.MapperFieldCaption = "XMin"
                        Case GridCellMapperTypeEnum.XMax
                            mXMaxRow = mr
                            mXMaxCol = mc
                            bXMax = True
                            If cd.MapperFieldCaption = "" Then cd.MapperFieldCaption = "XMax"
                        Case GridCellMapperTypeEnum.YMin
                            mYMinRow = mr
                            mYMinCol = mc
                            bYMin = True
                            If cd.MapperFieldCaption = "" Then cd.MapperFieldCaption = "YMin"
                        Case GridCellMapperTypeEnum.YMax
                            mYMaxRow = mr
                            mYMaxCol = mc
                            bYMax = True
                            If cd.MapperFieldCaption = "" Then cd.MapperFieldCaption = "YMax"
                    End Select
                End If
            Next
        Next
        ' All four bounds are required; without one of them its row and column would stay at their
        ' default of 0, 0 and Add and Item would address the wrong cell.
        If Not bXMin Or Not bXMax Or Not bYMin Or Not bYMax Then
            Throw New Exception("Syntax file must specify XMin, XMax, YMin, YMax for mappable grid (LayerType=" & TrimStr(mobjGrid.MapperLayerType) & ")" & mobjGrid.ErrorMessageHint())
        End If
    End Sub

    Public Overrides ReadOnly Property CanAdd As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanDelete As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanModifyGeometry As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanShowItem As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Accepts only a two-point geometry whose corners may be in any order, because min and max are
    ''' taken separately for each axis; for the points (5,8) and (2,3) this writes XMin=2, XMax=5,
    ''' YMin=3 and YMax=8.
    ''' </summary>
    Protected Overrides Sub Add(Geometry As SELTERAGeometry, ByRef Warning As String)
        If Geometry.NumPoints <> 2 Then
            Warning = "Invalid geometry for an output grid"
            Exit Sub
        End If
        Dim arr() As SELTERAPoint = Geometry.Points
        ' Indexing from LBound reads the two points correctly whatever the array's lower bound is.
        Dim lb As Integer = LBound(arr)

        Dim XMinToWrite As Double = Math.Min(arr(lb).X, arr(lb + 1).X)
        Dim XMaxToWrite As Double = Math.Max(arr(lb).X, arr(lb + 1).X)
        Dim YMinToWrite As Double = Math.Min(arr(lb).Y, arr(lb + 1).Y)
        Dim YMaxToWrite As Double = Math.Max(arr(lb).Y, arr(lb + 1).Y)

        ' Each corner is rounded as an X,Y pair before it is written, so the grid holds the
        ' rounded values the mapper will read back.
        RoundVertexCoordinates(XMinToWrite, YMinToWrite)
        RoundVertexCoordinates(XMaxToWrite, YMaxToWrite)

        mobjGrid.SetCellToDouble(mXMinRow, mXMinCol, XMinToWrite)   'set the grid to the new values
        mobjGrid.SetCellToDouble(mXMaxRow, mXMaxCol, XMaxToWrite)
        mobjGrid.SetCellToDouble(mYMinRow, mYMinCol, YMinToWrite)
        mobjGrid.SetCellToDouble(mYMaxRow, mYMaxCol, YMaxToWrite)
        mobjGrid.IsDirty = True
    End Sub

    ''' <summary>
    ''' The grid always appears as exactly one item, which matches the single item returned by
    ''' GetItems and the fixed ID used by Item.
    ''' </summary>
    Protected Overrides Function Count() As Integer
        Return 1
    End Function

    Protected Overrides Function Delete(ID As String, ByRef Warning As String) As Boolean
        Warning = LayerName & " cannot be deleted"
        Return False
    End Function

    Protected Overrides Function GetItems(LayerItems As List(Of SELTERAMapper.SELTERALayerItem), ByRef Warning As String) As Integer
        Dim li As SELTERALayerItem = Item(msID_GRID_REGULARCARTESIAN, Warning)
        LayerItems.Add(li)
        Return 1
    End Function

    ''' <summary>
    ''' The ID argument is ignored, and the item always carries the fixed regular-cartesian ID.
    ''' Elevation, diameter, depth and width are set to zero and marked hidden with -1.
    ''' </summary>
    Protected Overrides Function Item(ID As String, ByRef Warning As String) As SELTERAMapper.SELTERALayerItem
        Dim li As SELTERALayerItem

        li.ID = msID_GRID_REGULARCARTESIAN
        li.Name = mobjGrid.MapperLayerName

        li.Geometry.Elevation = 0
        li.Geometry.Hide.Elevation = -1
        li.Geometry.Diameter = 0
        li.Geometry.Hide.Diameter = -1
        li.Geometry.Depth = 0
        li.Geometry.Hide.Depth = -1
        li.Geometry.Width = 0
        li.Geometry.Hide.Width = -1

        Dim XMinToSend As Double = mobjGrid.Cell(mXMinRow, mXMinCol).CurrentDoubleValue
        Dim XMaxToSend As Double = mobjGrid.Cell(mXMaxRow, mXMaxCol).CurrentDoubleValue
        Dim YMinToSend As Double = mobjGrid.Cell(mYMinRow, mYMinCol).CurrentDoubleValue
        Dim YMaxToSend As Double = mobjGrid.Cell(mYMaxRow, mYMaxCol).CurrentDoubleValue
        ' Point 0 is the min corner and point 1 the max corner, which is the same two-point shape
        ' that Add accepts.
        li.Geometry.NumPoints = 2
        Dim arr(1) As SELTERAPoint
        arr(0).X = XMinToSend
        arr(0).Y = YMinToSend
        arr(1).X = XMaxToSend
        arr(1).Y = YMaxToSend
        li.Geometry.Points = arr

        Dim autoFields As New List(Of SELTERAAutoField) 'other grid cells
        Dim mr As Integer
        For mr = 0 To mobjGrid.mRowDefs.Count - 1
            Dim mc As Integer
            For mc = 0 To mobjGrid.mNumCols - 1
                Dim cd As CGridCellDef = mobjGrid.GetCellDef(mr, mc)
                If cd.MapperFieldCaption = "" Then Continue For 'ignore cells for which we are not to send a value to the mapper
                'Check if we have already added a field definition with this name.
                Dim bAlreadyPresent As Boolean = False
                For Each fd As SELTERAAutoField In autoFields
                    If fd.Name = cd.MapperFieldCaption Then
                        bAlreadyPresent = True
                    End If
                Next
                If bAlreadyPresent Then Continue For
                Dim fieldDef As New SELTERAAutoField
                fieldDef.Name = cd.MapperFieldCaption
                ' The grid cell type decides both the mapper field type and which typed value is
                ' read from the cell; read-only cells are sent as strings.
                Select Case cd.DataType
                    Case GridCellDataTypeEnum.FloatingPointData
                        fieldDef.DataType = gEnumXGIS_FieldType.XgisFieldTypeFloat
                        fieldDef.Value = mobjGrid.Cell(mr, mc).CurrentDoubleValue
                    Case GridCellDataTypeEnum.IntegerData
                        fieldDef.DataType = gEnumXGIS_FieldType.XgisFieldTypeNumber
                        fieldDef.Value = mobjGrid.Cell(mr, mc).CurrentIntegerValue
                    Case GridCellDataTypeEnum.ReadOnlyData, GridCellDataTypeEnum.StringData, GridCellDataTypeEnum.FilePathData
                        fieldDef.DataType = gEnumXGIS_FieldType.XgisFieldTypeString
                        fieldDef.Value = mobjGrid.Cell(mr, mc).CurrentStringValue
                    Case Else
                        Throw New Exception("Unexpected cell def DataType")
                End Select
                autoFields.Add(fieldDef)
            Next
        Next
        li.AutoFields = autoFields.ToArray

        Return li
    End Function

    'Returns TRUE if the layer is not enabled in the mapper display, OR
    'if its parent section is not switched on via a parent LOGICAL
    Public Overrides ReadOnly Property Hidden As Boolean
        Get
            If mobjGrid.Enabled AndAlso mobjGrid.ParentSection.SwitchedOn Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Protected Overrides Sub ModifyGeometry(ID As String, ByRef Geometry As SELTERAGeometry, ByRef Warning As String)
        Warning = LayerName & " cannot be modified"
    End Sub

    Protected Overrides Function ShowItem(ID As String, ByRef Warning As String) As Boolean
        ' Commits any pending cell edit before it brings the grid's section into view and restores
        ' the main window.
        mobjGrid.mDataGridView.EndEdit()
        mobjGrid.ParentSection.ViewControl(mobjGrid.mDataGridView)
        WindowActivateAndRestore(gMainForm.Handle)
        Warning = ""
        Return True
    End Function
End Class
