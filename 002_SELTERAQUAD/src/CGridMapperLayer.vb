''' <summary>
''' Exposes a grid as a mapper layer with a single rectangular item whose corners are stored in four
''' floating-point cells. The constructor scans every cell definition once to find the cells tagged
''' XMin, XMax, YMin and YMax. It remembers where each one is, gives each a default field caption,
''' and throws if any of the four is missing. Add writes a drawn two-point rectangle back into those
''' cells. Item reads them to rebuild the rectangle, plus one auto field for each distinct cell
''' caption. Count and GetItems always report that single item. Deleting and modifying geometry are
''' refused, and ShowItem brings the grid into view.
''' </summary>
Public Class CGridMapperLayer
  Inherits CMapperLayer


  Public Sub New(cGrid As CGrid)
    mobjGrid = cGrid

    GeometryType = SELTERAMapper.gEnumLayerGeometryType.XGeomBnds
    LayerName = cGrid.MapperLayerName
    LayerType = cGrid.MapperLayerType

    ' These flags record which bounds were found, so that a missing one can be reported after the
    ' whole scan.
    Dim bXMin As Boolean = False
    Dim bXMax As Boolean = False
    Dim bYMin As Boolean = False
    Dim bYMax As Boolean = False
    Dim co As CGridCellDef
    Dim nRow As Integer, nColumn As Integer

    For nRow = 0 To mobjGrid.mRowDefs.Count - 1
      For nColumn = 0 To mobjGrid.mNumCols - 1
        co = mobjGrid.GetCellDef(nRow, nColumn)
        ' Only floating-point cells can act as bounds, so a bound tag on a cell of any other type
        ' is ignored and counts as missing. If several cells carry the same tag, the last one in
        ' row-major order wins.
        If co.DataType = GridCellDataTypeEnum.FloatingPointData Then
          Select Case co.MapperType
            Case GridCellMapperTypeEnum.XMin
              mXMinRow = nRow
              mXMinCol = nColumn
              bXMin = True
              ' The default caption makes sure Item later emits an auto field for this bound even
              ' when the syntax gives no caption.
              If co.MapperFieldCaption = "" Then
                co.MapperFieldCaption = "XMin"
              End If
            Case GridCellMapperTypeEnum.XMax
              mXMaxRow = nRow
              mXMaxCol = nColumn
              bXMax = True
              If co.MapperFieldCaption = "" Then
                co.MapperFieldCaption = "XMax"
              End If
            Case GridCellMapperTypeEnum.YMin
              mYMinRow = nRow
              mYMinCol = nColumn
              bYMin = True
              If co.MapperFieldCaption = "" Then
                co.MapperFieldCaption = "YMin"
              End If
            Case GridCellMapperTypeEnum.YMax
              mYMaxRow = nRow
              mYMaxCol = nColumn
              bYMax = True
              If co.MapperFieldCaption = "" Then
                co.MapperFieldCaption = "YMax"
              End If
            Case Else
              ' do nothing
          End Select
        End If
      Next nColumn
    Next nRow

    ' All four positions must be found here. Otherwise the row and column fields keep their
    ' default of 0, and Add and Item would read and write cell (0,0) instead.
    If Not bXMin Or Not bXMax Or Not bYMin Or Not bYMax Then
      Throw New System.Exception("Syntax file must specify XMin, XMax, YMin, YMax for mappable grid (LayerType=" + Generic.TrimStr(mobjGrid.MapperLayerType) + ")" + mobjGrid.ErrorMessageHint)
    End If

  End Sub

  Private mobjGrid As CGrid
  Private mXMinRow As Integer
  Private mXMinCol As Integer
  Private mXMaxRow As Integer
  Private mXMaxCol As Integer
  Private mYMinRow As Integer
  Private mYMinCol As Integer
  Private mYMaxRow As Integer
  Private mYMaxCol As Integer

  ''' <summary>
  ''' This is the fixed ID of the layer's only item. Item ignores the ID it is passed and always
  ''' returns an item with this ID.
  ''' </summary>
  Private Const msID_GRID_REGULARCARTESIAN = "regular cartesian"

  ''' <summary>
  ''' Adding is allowed because Add overwrites the one rectangle rather than creating a second item.
  ''' </summary>
  Public Overrides ReadOnly Property CanAdd() As Boolean
    Get
      Return True
    End Get
  End Property

  Public Overrides ReadOnly Property CanDelete() As Boolean
    Get
      Return False
    End Get
  End Property

  Public Overrides ReadOnly Property CanModifyGeometry() As Boolean
    Get
      Return False
    End Get
  End Property

  Public Overrides ReadOnly Property CanShowItem() As Boolean
    Get
      Return True
    End Get
  End Property

  Protected Overrides Sub Add(Geometry As SELTERAMapper.SELTERAGeometry, ByRef Warning As String)

    ' Only a geometry of exactly two points, taken as opposite corners, is accepted. Anything else
    ' leaves the cells untouched and returns a warning.
    If Geometry.NumPoints <> 2 Then
      Warning = "Invalid geometry for an output grid"
      Return
    End If

    Dim pts() As SELTERAMapper.SELTERAPoint
    pts = Geometry.Points

    ' Corners are read relative to the array's lower bound, since the Points array may not start
    ' at 0. Min and Max accept the corners in either order: points (10,50) and (2,8) give XMin 2,
    ' XMax 10, YMin 8 and YMax 50.
    Dim LB As Integer = LBound(pts)
    Dim XMin As Double = Math.Min(pts(LB).X, pts(LB + 1).X)
    Dim XMax As Double = Math.Max(pts(LB).X, pts(LB + 1).X)
    Dim YMin As Double = Math.Min(pts(LB).Y, pts(LB + 1).Y)
    Dim YMax As Double = Math.Max(pts(LB).Y, pts(LB + 1).Y)

    ' Each corner is rounded as an X,Y vertex pair before it is stored, so the stored bounds match
    ' the layer's vertex precision.
    CMapperLayer.RoundVertexCoordinates(XMin, YMin)
    CMapperLayer.RoundVertexCoordinates(XMax, YMax)

    mobjGrid.SetCellToDouble(mXMinRow, mXMinCol, XMin)
    mobjGrid.SetCellToDouble(mXMaxRow, mXMaxCol, XMax)
    mobjGrid.SetCellToDouble(mYMinRow, mYMinCol, YMin)
    mobjGrid.SetCellToDouble(mYMaxRow, mYMaxCol, YMax)

    ' The grid is flagged as changed only after all four bound cells have been written.
    mobjGrid.IsDirty = True

  End Sub

  Protected Overrides Function Count() As Integer

    ' There is either 0 or 1 item depending upon whether the grid contains data
    ' For now, just assume there is data in every grid

    Return 1

  End Function

  Protected Overrides Function Delete(ID As String, ByRef Warning As String) As Boolean
    Warning = LayerName + " cannot be deleted"
    Return False
  End Function

  Protected Overrides Function GetItems(LayerItems As List(Of SELTERAMapper.SELTERALayerItem), ByRef Warning As String) As Integer

    ' There is either 0 or 1 item depending upon whether the grid contains data
    ' For now, just assume there is data in every grid

    Dim LayerItem As SELTERAMapper.SELTERALayerItem
    ' Because Item ignores its ID argument, this always yields the one rectangle. Any warning set
    ' by Item reaches the caller through Warning.
    LayerItem = Item(msID_GRID_REGULARCARTESIAN, Warning)

    LayerItems.Add(LayerItem)

    Return 1

  End Function

  Protected Overrides Function Item(ID As String, ByRef Warning As String) As SELTERAMapper.SELTERALayerItem

    ' Assigning to the function name sets the return value, so the item is built in place and
    ' returned at End Function.
    Item = New SELTERAMapper.SELTERALayerItem
    Item.ID = msID_GRID_REGULARCARTESIAN
    Item.Name = mobjGrid.MapperLayerName

    ' Each size attribute is zeroed, and its matching Hide member is set to -1, the integer value
    ' of True in VB.
    Item.Geometry.Elevation = 0.0
    Item.Geometry.Hide.Elevation = -1
    Item.Geometry.Diameter = 0.0
    Item.Geometry.Hide.Diameter = -1
    Item.Geometry.Depth = 0.0
    Item.Geometry.Hide.Depth = -1
    Item.Geometry.Width = 0.0
    Item.Geometry.Hide.Width = -1

    Dim XMin As Double
    Dim XMax As Double
    Dim YMin As Double
    Dim YMax As Double

    XMin = mobjGrid.Cell(mXMinRow, mXMinCol).CurrentDoubleValue
    XMax = mobjGrid.Cell(mXMaxRow, mXMaxCol).CurrentDoubleValue
    YMin = mobjGrid.Cell(mYMinRow, mYMinCol).CurrentDoubleValue
    YMax = mobjGrid.Cell(mYMaxRow, mYMaxCol).CurrentDoubleValue

    ' The rectangle is returned as two points, the minimum corner first and the maximum corner
    ' second. This is the same two-point shape that Add accepts.
    Item.Geometry.NumPoints = 2
    Dim pts(1) As SELTERAMapper.SELTERAPoint
    pts(0).X = XMin
    pts(0).Y = YMin
    pts(1).X = XMax
    pts(1).Y = YMax
    Item.Geometry.Points = pts

    Dim AutoFields As New List(Of SELTERAMapper.SELTERAAutoField)
    Dim nRow As Integer, nColumn As Integer, co As CGridCellDef
    ' Every cell with a caption becomes an auto field, including the four bound cells that got
    ' default captions in the constructor. The first cell in row-major order with a given caption
    ' supplies its value, and later cells with the same caption are skipped.
    For nRow = 0 To mobjGrid.mRowDefs.Count - 1
      For nColumn = 0 To mobjGrid.mNumCols - 1
        co = mobjGrid.GetCellDef(nRow, nColumn)
        If co.MapperFieldCaption <> "" Then
          Dim bAlreadyExists As Boolean = False
          For Each ExistingField As SELTERAMapper.SELTERAAutoField In AutoFields
            If ExistingField.Name = co.MapperFieldCaption Then bAlreadyExists = True
          Next ExistingField
          If Not bAlreadyExists Then
            Dim AutoField As New SELTERAMapper.SELTERAAutoField
            AutoField.Name = co.MapperFieldCaption
            ' The field type follows the cell's data type. Read-only, string and file-path cells
            ' all become string fields, and any other data type throws.
            Select Case co.DataType
              Case GridCellDataTypeEnum.FloatingPointData
                AutoField.DataType = SELTERAMapper.gEnumXGIS_FieldType.XGIS_FieldType_Double
                AutoField.Value = mobjGrid.Cell(nRow, nColumn).CurrentDoubleValue
              Case GridCellDataTypeEnum.IntegerData
                AutoField.DataType = SELTERAMapper.gEnumXGIS_FieldType.XGIS_FieldType_Long
                AutoField.Value = mobjGrid.Cell(nRow, nColumn).CurrentIntegerValue
              Case GridCellDataTypeEnum.ReadOnlyData, GridCellDataTypeEnum.StringData, GridCellDataTypeEnum.FilePathData
                AutoField.DataType = SELTERAMapper.gEnumXGIS_FieldType.XGIS_FieldType_String
                AutoField.Value = mobjGrid.Cell(nRow, nColumn).CurrentStringValue
              Case Else
                Throw New System.Exception("Unexpected cell def DataType")
            End Select
            AutoFields.Add(AutoField)
          End If
        End If
      Next
    Next

    Item.AutoFields = AutoFields.ToArray

  End Function

  Public Overrides ReadOnly Property Hidden() As Boolean
    Get
      ' a grid is hidden when it's disabled or when it's in a section that's not switched on
      Return Not mobjGrid.Enabled Or Not mobjGrid.ParentSection.SwitchedOn
    End Get
  End Property

  Protected Overrides Sub ModifyGeometry(ID As String, ByRef Geometry As SELTERAMapper.SELTERAGeometry, ByRef Warning As String)
    Warning = LayerName + " cannot be modified"
  End Sub

  Protected Overrides Function ShowItem(ID As String, ByRef Warning As String) As Boolean
    ' Called when the user selects the grid in a mapper layer.
    ' Brings the grid into view in the UI, navigating via tabs and scrolling as necessary

    mobjGrid.mDataGridView.EndEdit()
    mobjGrid.ParentSection.ViewControl(mobjGrid.mDataGridView)
    Call Generic.WindowActivateAndRestore(Globals.gMainForm.Handle)
    Warning = ""
    ' Showing the grid always reports success, with an empty warning.
    Return True

  End Function

End Class
