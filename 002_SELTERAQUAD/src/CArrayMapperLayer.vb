Option Strict On
Option Explicit On

Imports SELTERAMapper

Imports System.Collections.Generic
Imports System.Windows.Forms

Imports SELTERA.QUAD.Generic
Imports SELTERA.QUAD.Translations

''' <summary>
''' Each grid row of the array is one point item, and the array converts between mapper IDs and row
''' numbers.
''' </summary>
Friend Class CArrayMapperLayer
   Inherits CMapperLayer

   Dim mobjArray As CArray

   ''' <summary>
   ''' Name and type are copied once, so later changes on the array are not reflected.
   ''' </summary>
   Public Sub New(ByVal cArray As CArray)
      MyBase.New()

      mobjArray = cArray
      GeometryType = gEnumLayerGeometryType.gEnumLayerGeometryPoints
      LayerName = cArray.MapperLayerName
      LayerType = cArray.MapperLayerType

   End Sub

   ''' <summary>
   ''' Every floating-point column mapped as X or Y is written, so two X columns both receive the
   ''' value. Other columns are left unchanged.
   ''' </summary>
   Private Sub SaveSELTERAPointToRow(ByVal iRow As Integer, ByVal thePoint As SELTERAPoint)
      Dim x As Double
      Dim y As Double

      x = thePoint.X
      y = thePoint.Y
      RoundVertexCoordinates(x, y)
      ' Put any columns mapping X,Y data into the grid

      Dim iCol As Integer
      For iCol = 0 To mobjArray.columnInstances.Count - 1
         Dim colDef As CArrayColumnDefinition
         colDef = mobjArray.columnInstances.Item(iCol).Definition
         Select Case colDef.DataType
            Case ArrayColumnDataTypeEnum.FloatingPointData
               If colDef.MapperType = ArrayColumnMapperTypeEnum.X Then
                  Dim sValue As String
                  ' Str always uses "." as the decimal separator and puts a leading space before
                  ' non-negative numbers, e.g. " 12.5".
                  sValue = colDef.ConvertDataStringToDisplayFormat(Str(x))
                  mobjArray.mDataGridView.Item(iCol, iRow).Value = sValue
                  mobjArray.ResetCellColor(iRow, iCol)
               End If
               If colDef.MapperType = ArrayColumnMapperTypeEnum.Y Then
                  Dim sValue As String
                  sValue = colDef.ConvertDataStringToDisplayFormat(Str(y))
                  mobjArray.mDataGridView.Item(iCol, iRow).Value = sValue
                  mobjArray.ResetCellColor(iRow, iCol)
               End If
            Case Else
               ' Ignore
         End Select
      Next iCol

   End Sub

   ''' <summary>
   ''' Only the first point of the geometry is used. A non-empty Warning from AttemptAdd means no
   ''' row was added and nothing is written. If showing the new row fails, the row stays added and
   ''' Warning carries the reason.
   ''' </summary>
   Protected Overrides Sub Add(ByVal Geometry As SELTERAGeometry, ByRef Warning As String)
      Dim iRow As Integer
      Dim vertex As SELTERAPoint

      vertex = DirectCast(Geometry.Points, SELTERAPoint())(0)

      iRow = mobjArray.AttemptAdd(Warning)

      If Warning = "" Then
         SaveSELTERAPointToRow(iRow, vertex)
         Dim warn As String = ""
         ShowItem(GetMapperIDFromRowNumber(iRow), warn)
         If warn <> "" Then
            Warning = gRM.LoadResString(10900) & warn
         End If
      End If

   End Sub

   Public Overrides ReadOnly Property CanAdd() As Boolean
      Get
         CanAdd = True
      End Get
   End Property

   Public Overrides ReadOnly Property CanDelete() As Boolean
      Get
         CanDelete = True
      End Get
   End Property

   Public Overrides ReadOnly Property CanModifyGeometry() As Boolean
      Get
         CanModifyGeometry = True
      End Get
   End Property

   Public Overrides ReadOnly Property CanShowItem() As Boolean
      Get
         CanShowItem = True
      End Get
   End Property

   Protected Overrides Function Count() As Integer

      ' Commits an in-progress cell edit before the rows are counted.
      mobjArray.mDataGridView.EndEdit()
      Count = mobjArray.mDataGridView.Rows.Count

   End Function

   Protected Overrides Function Delete(ByVal ID As String, ByRef Warning As String) As Boolean
      Dim iRow As Integer

      iRow = GetRowNumberFromMapperID(ID)

      If iRow = -1 Then
         Warning = gRM.LoadResString(10901)
         Delete = False
      Else
         Delete = mobjArray.AttemptDelete(iRow, Warning)
      End If

   End Function

   ''' <summary>
   ''' LayerItems is appended to, not cleared. The return value is the number of rows, not the list
   ''' length.
   ''' </summary>
   Protected Overrides Function GetItems(ByVal LayerItems As List(Of SELTERALayerItem), ByRef Warning As String) As Integer
      Dim i As Integer

      GetItems = mobjArray.mDataGridView.Rows.Count

      For i = 0 To mobjArray.mDataGridView.Rows.Count - 1
         LayerItems.Add(GetSELTERALayerItemForRow(i))
      Next i

   End Function

   ''' <summary>
   ''' The layer is hidden when either the array is disabled or its section is switched off.
   ''' </summary>
   Public Overrides ReadOnly Property Hidden() As Boolean
      Get
         Return (Not mobjArray.Enabled) OrElse Not mobjArray.ParentSection.SwitchedOn
      End Get
   End Property

   Protected Overrides Function Item(ByVal ID As String, ByRef Warning As String) As SELTERALayerItem

      Dim iRow As Integer
      iRow = GetRowNumberFromMapperID(ID)

      If iRow = -1 Then
         Warning = gRM.LoadResString(10902)
         Item = Nothing
      Else
         Item = GetSELTERALayerItemForRow(iRow)
      End If

   End Function

   ''' <summary>
   ''' Geometry is passed ByRef but never reassigned here.
   ''' </summary>
   Protected Overrides Sub ModifyGeometry(ByVal ID As String, ByRef Geometry As SELTERAGeometry, ByRef Warning As String)
      Dim iRow As Integer
      Dim vertex As SELTERAPoint

      vertex = DirectCast(Geometry.Points, SELTERAPoint())(0)

      iRow = GetRowNumberFromMapperID(ID)

      If iRow = -1 Then
         Warning = gRM.LoadResString(10903)
      Else
         SaveSELTERAPointToRow(iRow, vertex)
         Warning = ""
      End If

   End Sub

   Public Overrides ReadOnly Property ShowCount() As Boolean
      Get
         Return True
      End Get
   End Property

   ''' <summary>
   ''' The item cannot be shown while the array is full screen. Any pending cell edit is committed
   ''' before the section view and the current cell change.
   ''' </summary>
   Protected Overrides Function ShowItem(ByVal ID As String, ByRef Warning As String) As Boolean
      Dim iRow As Integer

      If mobjArray.IsFullScreen Then
         Warning = gRM.LoadResString(10904)
         Return False
      End If

      iRow = GetRowNumberFromMapperID(ID)

      If iRow = -1 Then
         Warning = gRM.LoadResString(10905)
         Return False
      End If

      mobjArray.mDataGridView.EndEdit()
      mobjArray.ParentSection.ViewControl(mobjArray.mDataGridView)
      mobjArray.mDataGridView.CurrentCell = mobjArray.mDataGridView.Rows(iRow).Cells(mobjArray.FirstVisibleColumn) ' first visible column
      WindowActivateAndRestore(gMainForm.Handle)
      Warning = ""
      Return True

   End Function

   ''' <summary>
   ''' ID and Name default to the mapper ID. Name is replaced by the last string or option column
   ''' mapped as Name. Each Hide flag stays -1 unless a column of that mapper type is found, which
   ''' sets it to 0. X and Y stay 0 when no column maps them.
   ''' </summary>
   Private Function GetSELTERALayerItemForRow(ByVal iRow As Integer) As SELTERALayerItem
      Dim i As SELTERALayerItem
      Dim sValue As String
      Dim dValue As Double
      Dim iValue As Integer
      Dim colDef As CArrayColumnDefinition
      Dim iCol As Integer
      Dim autoFields As List(Of SELTERAAutoField)
      Dim vertices(0) As SELTERAPoint

      i = New SELTERALayerItem()

      i.ID = GetMapperIDFromRowNumber(iRow)
      i.Name = i.ID
      i.Geometry.NumPoints = 1
      i.Geometry.Elevation = 0
      i.Geometry.Hide.Elevation = -1 ' Haven't found anyone yet with a point dataset including elevation but if they do we want it to be mapped as these are elevation-corrected depths, since I suppose they'd be exported from DPS
      i.Geometry.Diameter = 0
      i.Geometry.Hide.Diameter = -1
      i.Geometry.Depth = 0
      i.Geometry.Hide.Depth = -1
      i.Geometry.Width = 0
      i.Geometry.Hide.Width = -1

      autoFields = New List(Of SELTERAAutoField)()

      ' For SELTERA.QUAD arrays of locations, there should be no VBA "ColID".  Also, we give an
      ' additional AutoField for each column (even if it's not key to the database) to remind
      ' the user what column's data this point represents.
      ' We suppress extra autofields in case the same column is mapped twice.
      For iCol = 0 To mobjArray.columnInstances.Count - 1
         colDef = mobjArray.columnInstances.Item(iCol).Definition
         sValue = CStr(mobjArray.mDataGridView.Item(iCol, iRow).Value)
         If (colDef.DataType = ArrayColumnDataTypeEnum.OptionData Or colDef.DataType = ArrayColumnDataTypeEnum.StringData) AndAlso _
         colDef.MapperType = ArrayColumnMapperTypeEnum.Name Then
            i.Name = sValue
         End If

         Select Case colDef.DataType
            Case ArrayColumnDataTypeEnum.FloatingPointData
               dValue = StrictCDbl(sValue)
               Select Case colDef.MapperType
                  Case ArrayColumnMapperTypeEnum.Depth
                     i.Geometry.Depth = dValue
                     i.Geometry.Hide.Depth = 0
                  Case ArrayColumnMapperTypeEnum.Diameter
                     i.Geometry.Diameter = dValue
                     i.Geometry.Hide.Diameter = 0
                  Case ArrayColumnMapperTypeEnum.Elevation
                     i.Geometry.Elevation = dValue
                     i.Geometry.Hide.Elevation = 0
                  Case ArrayColumnMapperTypeEnum.Width
                     i.Geometry.Width = dValue
                     i.Geometry.Hide.Width = 0
                  Case ArrayColumnMapperTypeEnum.X
                     vertices(0).X = dValue
                  Case ArrayColumnMapperTypeEnum.Y
                     vertices(0).Y = dValue
                  Case Else
                     ' Other columns aren't part of the displayed data point.  In particular, pollutant
                     ' data should NOT be put in, since we don't want to display it on the map and it
                     ' tends to take up a lot of columns.
               End Select
            Case Else
               ' Other data types appear as AutoFields
         End Select
      Next iCol

      ' AutoFields cover every column, including those already used for X, Y or the geometry.
      AddAutofieldsForRow(autoFields, mobjArray, iRow)

      i.AutoFields = autoFields.ToArray

      i.Geometry.Points = vertices

      Return i

   End Function

   ''' <summary>
   ''' Fields are matched by caption, and a caption already in the list is skipped, so the first
   ''' column with a given caption wins. This also applies across the recursion into a values-source
   ''' array. An iRow of -1 means no row: numeric and date fields get placeholder values so they
   ''' still parse, and text fields get "".
   ''' </summary>
   Private Sub AddAutofieldsForRow(ByVal autoFields As List(Of SELTERAAutoField), ByVal objArray As CArray, ByVal iRow As Integer)

      Dim iCol As Integer
      Dim colDef As CArrayColumnDefinition
      Dim sValue As String
      Dim autofld As SELTERAAutoField
      Dim bAlreadyProcessed As Boolean

      For iCol = 0 To objArray.columnInstances.Count - 1

         colDef = objArray.columnInstances.Item(iCol).Definition
         If iRow = -1 Then
            sValue = ""
         Else
            sValue = CStr(objArray.mDataGridView.Item(iCol, iRow).Value)
         End If

         autofld = New SELTERAAutoField()
         autofld.Name = objArray.columnInstances.Item(iCol).Caption

         ' Check for duplicates
         bAlreadyProcessed = False
         For Each af As SELTERAAutoField In autoFields
            If af.Name = autofld.Name Then
               bAlreadyProcessed = True
            End If
         Next
         If bAlreadyProcessed Then Continue For

         Select Case colDef.DataType
            Case ArrayColumnDataTypeEnum.FloatingPointData
               If iRow = -1 Then
                  sValue = "-999" ' Give central dialog box something to display
               End If
               Dim fValue As Double
               fValue = StrictCDbl(sValue)
               autofld.DataType = gEnumXGIS_FieldType.gEnumXGIS_FieldTypeFloat
               autofld.Value = fValue
               autoFields.Add(autofld)
            Case ArrayColumnDataTypeEnum.IntegerData
               If iRow = -1 Then
                  sValue = "-999" ' Give central dialog box something to display
               End If
               Dim iValue As Integer
               iValue = StrictCInt(sValue)
               autofld.DataType = gEnumXGIS_FieldType.gEnumXGIS_FieldTypeLong
               autofld.Value = iValue
               autoFields.Add(autofld)
            Case ArrayColumnDataTypeEnum.OptionData
               autofld.DataType = gEnumXGIS_FieldType.gEnumXGIS_FieldTypeString
               autofld.Value = sValue
               autoFields.Add(autofld)

               ' OTHER COLUMNS MAY HAVE A DEPENDENCY ON THIS DATA (E.G. WATER TEMPERATURE AND DEPTH).  If we're processing an array with no values, add dependency data in anyway
               If colDef.ValuesSource <> "" Then
                  ' This column has a values source (and so this column's value is likely to be displayed on the map and other columns have a dependency on this data: this happens right now only for the Surface Water Array).
                  ' Find the dependent array
                  Dim sect As CSection = Nothing
                  Dim arr As CArray = Nothing
                  Dim iRowOfValuesSource As Integer

                  ' The matching row of the source array is appended to the same list, so its
                  ' captions also take part in the duplicate check.
                  Call colDef.FindValuesSourceArray(sValue, sect, arr, iRowOfValuesSource)

                  If Not arr Is Nothing Then
                     ' The column instance has a values source
                     AddAutofieldsForRow(autoFields, arr, iRowOfValuesSource)
                  End If
               End If
            Case ArrayColumnDataTypeEnum.FilePathData, ArrayColumnDataTypeEnum.DirectoryPathData
               autofld.DataType = gEnumXGIS_FieldType.gEnumXGIS_FieldTypeString
               autofld.Value = sValue
               autoFields.Add(autofld)
            Case ArrayColumnDataTypeEnum.StringData
               autofld.DataType = gEnumXGIS_FieldType.gEnumXGIS_FieldTypeString
               autofld.Value = sValue
               autoFields.Add(autofld)
            Case ArrayColumnDataTypeEnum.DateData
               If iRow = -1 Then
                  sValue = "1900/01/01" ' Give central dialog box something to display
               End If
               Dim dtValue As System.DateTime = CalendarCell.ParseFormattedString(sValue)
               autofld.DataType = gEnumXGIS_FieldType.gEnumXGIS_FieldTypeDate
               autofld.Value = dtValue
               autoFields.Add(autofld)
            Case ArrayColumnDataTypeEnum.FilePathBrowseButton, ArrayColumnDataTypeEnum.DirectoryPathBrowseButton
               ' Don't add as AutoFields
            Case ArrayColumnDataTypeEnum.NonDisplayData
               ' Don't add as AutoFields

            Case Else
               ' Any new column data type needs its own branch above.
               InternalError("Unexpected colDef.DataType")
         End Select
      Next iCol

   End Sub


   Private Function GetRowNumberFromMapperID(ByVal ID As String) As Integer

      GetRowNumberFromMapperID = mobjArray.GetRowNumberFromMapperID(ID)

   End Function

   Private Function GetMapperIDFromRowNumber(ByVal iRow As Integer) As String

      GetMapperIDFromRowNumber = mobjArray.GetMapperIDFromRowNumber(iRow)

   End Function

End Class
