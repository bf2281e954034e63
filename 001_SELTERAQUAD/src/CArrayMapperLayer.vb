' Presents a CArray grid to the mapper as a point layer, with each grid row as one item whose ID
' comes from the array's row-to-ID mapping. Mapper edits flow in through Add and ModifyGeometry,
' which write the point into the columns tagged X and Y. Reads flow out through Item and GetItems,
' which build a layer item from columns tagged with mapper roles. They also add one auto field per
' column, following ValuesSource links into other arrays. Count and ShowItem call EndEdit first so
' that an in-progress cell edit is committed before the grid is read or navigated.
Imports SELTERAMapper

''' <summary>
''' Layer name and type are copied from the array once at construction, so later changes to those
''' array properties are not seen by this layer.
''' </summary>
Friend Class CArrayMapperLayer
    Inherits CMapperLayer

    Private mobjArray As CArray
    Public Sub New(ByVal cArray As CArray)
        MyBase.New()
        mobjArray = cArray
        GeometryType = gEnumLayerGeometryType.gEnumLayerType_Points
        LayerName = cArray.MapperLayerName
        LayerType = cArray.MapperLayerType
    End Sub

    ''' <summary>
    ''' Writes only into FloatingPointData columns tagged X or Y. If several columns share a tag,
    ''' each receives the same coordinate. Other columns are left untouched.
    ''' </summary>
    Private Sub SaveSELTERAPointToRow(ByVal iRow As Integer, ByVal thePoint As SELTERAPoint)
        Dim x As Double, y As Double
        Dim sValueToBeSaved As String
        Dim objColumDef As CArrayColumn
        x = thePoint.X
        y = thePoint.Y
        ' The coordinates pass through RoundVertexCoordinates by reference before they are
        ' written.
        RoundVertexCoordinates(x, y)

        For iColumn As Integer = 0 To mobjArray.columDefinitions.Count - 1
            objColumDef = mobjArray.columDefinitions(iColumn)
            Select Case objColumDef.DataType
                Case ArrayColumnDataTypeEnum.FloatingPointData
                    If objColumDef.MapperType = ArrayColumnMapperTypeEnum.X Then
                        ' Str always uses a period as the decimal separator. The value then goes
                        ' through the column's own display conversion, so the cell holds the same
                        ' text as a value loaded from the data file.
                        sValueToBeSaved = objColumDef.ConvertDataStringToDisplayFormat(Str(x))
                        mobjArray.mDataGridView(iColumn, iRow).Value = sValueToBeSaved
                        ' Called after every write, so each changed coordinate cell gets its color
                        ' recomputed.
                        mobjArray.ResetCellColor(iRow, iColumn)
                    End If
                    If objColumDef.MapperType = ArrayColumnMapperTypeEnum.Y Then
                        sValueToBeSaved = objColumDef.ConvertDataStringToDisplayFormat(Str(y))
                        mobjArray.mDataGridView(iColumn, iRow).Value = sValueToBeSaved
                        mobjArray.ResetCellColor(iRow, iColumn)
                    End If
            End Select
        Next iColumn

    End Sub

    Protected Overrides Sub Add(ByVal Geometry As SELTERAMapper.SELTERAGeometry, ByRef Warning As String)
        Dim Points() As SELTERAMapper.SELTERAPoint = Geometry.Points
        ' Only the first point of the geometry is used, because every item in this layer is a
        ' single point.
        Dim PointAdd As SELTERAMapper.SELTERAPoint = Points(0)

        ' AttemptAdd returns the new row index and reports refusal through Warning. A non-empty
        ' Warning stops the point from being written into a row.
        Dim iNewRow As Integer = mobjArray.AttemptAdd(Warning)

        ' Save results from layer add event
        If Warning <> "" Then Exit Sub

        SaveSELTERAPointToRow(iNewRow, PointAdd)

        Dim sAddError As String = ""
        ' Brings the new row into view. A failure here does not undo the add; it only sets Warning
        ' with a resource prefix.
        ShowItem(GetMapperIDFromRowNumber(iNewRow), sAddError)
        If sAddError <> "" Then
            Warning = gRM.LoadResString(10900) + sAddError
        End If

    End Sub

    Public Overrides ReadOnly Property CanAdd() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanDelete() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanModifyGeometry() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanShowItem() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function Count() As Integer
        ' Commits any pending edit before the rows are counted.
        mobjArray.mDataGridView.EndEdit()
        Return mobjArray.mDataGridView.Rows.Count
    End Function

    Protected Overrides Function Delete(ByVal ID As String, ByRef Warning As String) As Boolean
        Dim IDToDelete As Integer
        IDToDelete = GetRowNumberFromMapperID(ID)

        ' -1 means no row carries that ID, so nothing is deleted and the mapper receives a
        ' warning.
        If IDToDelete = -1 Then
            Warning = gRM.LoadResString(10901)
            Return False
        End If

        Return mobjArray.AttemptDelete(IDToDelete, Warning)

    End Function

    ''' <summary>
    ''' Appends one item per grid row to the caller's list without clearing it first, and returns
    ''' the number of rows.
    ''' </summary>
    Protected Overrides Function GetItems(ByVal LayerItems As System.Collections.Generic.List(Of SELTERAMapper.SELTERALayerItem), _
                                ByRef Warning As String) As Integer

        Dim iCount As Integer = mobjArray.mDataGridView.Rows.Count

        For i As Integer = 0 To mobjArray.mDataGridView.Rows.Count - 1
            LayerItems.Add(GetSELTERALayerItemForRow(i))
        Next

        Return iCount

    End Function

    Public Overrides ReadOnly Property Hidden() As Boolean
        Get
            ' The layer is shown only while both the array is enabled and its parent section is
            ' switched on. Either condition failing hides it.
            If mobjArray.Enabled = True AndAlso mobjArray.ParentSection.SwitchedOn = True Then
                Return False
            End If
            Return True
        End Get
    End Property

    Protected Overrides Function Item(ByVal ID As String, ByRef Warning As String) As SELTERALayerItem

        Dim rowIndex As Integer
        rowIndex = GetRowNumberFromMapperID(ID)

        If rowIndex = -1 Then

            Warning = gRM.LoadResString(10902)
            ' An unknown ID yields an empty item together with a warning rather than an exception.
            Return New SELTERALayerItem
        End If

        Return GetSELTERALayerItemForRow(rowIndex)

    End Function

    Protected Overrides Sub ModifyGeometry(ByVal ID As String, ByRef Geometry As SELTERAMapper.SELTERAGeometry, ByRef Warning As String)

        Dim Points() As SELTERAMapper.SELTERAPoint = Geometry.Points
        Dim ModifyPoint As SELTERAMapper.SELTERAPoint = Points(0)
        Dim rowIndex As Integer

        rowIndex = GetRowNumberFromMapperID(ID)
        If rowIndex = -1 Then
            Warning = gRM.LoadResString(10903)
            Exit Sub
        End If

        SaveSELTERAPointToRow(rowIndex, ModifyPoint)
        ' Cleared on success so the caller does not see a stale message.
        Warning = ""


    End Sub

    Public Overrides ReadOnly Property ShowCount() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function ShowItem(ByVal ID As String, ByRef Warning As String) As Boolean


        ' Refused while the array is in full-screen mode, so the grid is not navigated then.
        If mobjArray.IsFullScreen Then
            Warning = gRM.LoadResString(10904)
            Return False
        End If

        Dim rowIndex As Integer
        rowIndex = GetRowNumberFromMapperID(ID)


        If rowIndex = -1 Then
            Warning = gRM.LoadResString(10905)
            Return False
        End If
        mobjArray.mDataGridView.EndEdit()
        ' Shows the grid through its section, then selects the first cell of the row so that it
        ' becomes the current row.
        mobjArray.ParentSection.ViewControl(mobjArray.mDataGridView)

        mobjArray.mDataGridView.CurrentCell = mobjArray.mDataGridView.Rows(rowIndex).Cells(0)

        WindowActivateAndRestore(gMainForm.Handle)

        Warning = ""
        Return True

    End Function

    ''' <summary>
    ''' Builds the mapper item for one row. The Hide flags start at -1, which keeps each size field
    ''' hidden. A FloatingPointData column tagged Depth, Diameter, Elevation or Width supplies that
    ''' value and sets its flag to 0. X and Y columns fill the single point.
    ''' </summary>
    Private Function GetSELTERALayerItemForRow(ByVal iRow As Integer) As SELTERAMapper.SELTERALayerItem

        Dim newItem As New SELTERALayerItem

        newItem.ID = GetMapperIDFromRowNumber(iRow)
        ' Name defaults to the ID. An OptionData or StringData column tagged Name overrides it,
        ' and if several are tagged, the last one wins.
        newItem.Name = newItem.ID  ' See also GetItems
        newItem.Geometry.NumPoints = 1
        newItem.Geometry.Elevation = 0
        newItem.Geometry.Hide.Elevation = -1
        newItem.Geometry.Diameter = 0
        newItem.Geometry.Hide.Diameter = -1
        newItem.Geometry.Depth = 0
        newItem.Geometry.Hide.Depth = -1
        newItem.Geometry.Width = 0
        newItem.Geometry.Hide.Width = -1

        Dim sValueFromRow As String
        Dim preAutoFields As List(Of SELTERAMapper.SELTERAAutoField)
        preAutoFields = New List(Of SELTERAMapper.SELTERAAutoField)
        Dim objColDef As CArrayColumn
        Dim dValueFromRow As Double

        Dim Points(0) As SELTERAMapper.SELTERAPoint

        For iColumn As Integer = 0 To mobjArray.columDefinitions.Count - 1
            objColDef = mobjArray.columDefinitions(iColumn)
            sValueFromRow = mobjArray.mDataGridView(iColumn, iRow).Value
            If (objColDef.DataType = ArrayColumnDataTypeEnum.OptionData Or objColDef.DataType = ArrayColumnDataTypeEnum.StringData) _
                AndAlso objColDef.MapperType = ArrayColumnMapperTypeEnum.Name Then
                newItem.Name = sValueFromRow

            End If

            If objColDef.DataType = ArrayColumnDataTypeEnum.FloatingPointData Then
                dValueFromRow = StrictCDbl(sValueFromRow)
                Select Case objColDef.MapperType
                    Case ArrayColumnMapperTypeEnum.Depth
                        newItem.Geometry.Depth = dValueFromRow
                        newItem.Geometry.Hide.Depth = 0
                    Case ArrayColumnMapperTypeEnum.Diameter
                        newItem.Geometry.Diameter = dValueFromRow
                        newItem.Geometry.Hide.Diameter = 0
                    Case ArrayColumnMapperTypeEnum.Elevation
                        newItem.Geometry.Elevation = dValueFromRow
                        newItem.Geometry.Hide.Elevation = 0
                    Case ArrayColumnMapperTypeEnum.Width
                        newItem.Geometry.Width = dValueFromRow
                        newItem.Geometry.Hide.Width = 0
                    Case ArrayColumnMapperTypeEnum.X
                        Points(0).X = dValueFromRow
                    Case ArrayColumnMapperTypeEnum.Y
                        Points(0).Y = dValueFromRow
                End Select
            End If
        Next iColumn


        AddAutofieldsForRow(preAutoFields, mobjArray, iRow)

        newItem.AutoFields = preAutoFields.ToArray()
        newItem.Geometry.Points = Points

        Return newItem

    End Function

    ''' <summary>
    ''' Adds one auto field per column, named after the column caption and typed by DataType.
    ''' Browse-button columns add nothing. An iRow of -1, meaning no matching source row was found,
    ''' gives placeholder values: "-999" for numbers, a fixed placeholder date string for dates, and
    ''' empty text otherwise.
    ''' </summary>
    Private Sub AddAutofieldsForRow(ByVal autoFields As List(Of SELTERAMapper.SELTERAAutoField), ByVal objArray As CArray, ByVal iRow As Integer)
        For iColumn As Integer = 0 To objArray.columDefinitions.Count - 1
            Dim colDef As CArrayColumn = objArray.columDefinitions(iColumn)

            Dim sValueFromRow As String
            If iRow = -1 Then
                sValueFromRow = ""
            Else
                sValueFromRow = objArray.mDataGridView(iColumn, iRow).Value
            End If


            Dim newAuto As New SELTERAMapper.SELTERAAutoField
            newAuto.Name = colDef.Caption

            ' Ensure no clash in name with x and y
            Dim bNameAlreadyExists As Boolean = False
            ' The first field with a given name wins. This includes names added earlier by a
            ' recursive call into a values-source array, so a later column with the same caption
            ' is skipped.
            For Each existingAutofield As SELTERAMapper.SELTERAAutoField In autoFields
                If existingAutofield.Name = newAuto.Name Then
                    bNameAlreadyExists = True
                End If
            Next
            If bNameAlreadyExists Then
                Continue For
            End If

            ' Set the values and datatype according to the field datatype
            Select Case colDef.DataType
                Case ArrayColumnDataTypeEnum.FloatingPointData
                    If iRow = -1 Then
                        sValueFromRow = "-999"
                    End If
                    Dim dValueFromRow As Double
                    dValueFromRow = StrictCDbl(sValueFromRow)
                    newAuto.DataType = SELTERAMapper.gEnumXGIS_FieldType.FLOAT_TYPE
                    newAuto.Value = dValueFromRow
                    autoFields.Add(newAuto)
                    Continue For
                Case ArrayColumnDataTypeEnum.IntegerData
                    If iRow = -1 Then
                        sValueFromRow = "-999"
                    End If
                    Dim iValueFromRow As Integer
                    iValueFromRow = StrictCInt(sValueFromRow)
                    newAuto.DataType = SELTERAMapper.gEnumXGIS_FieldType.INTEGER_TYPE
                    newAuto.Value = iValueFromRow
                    autoFields.Add(newAuto)
                    Continue For
                Case ArrayColumnDataTypeEnum.OptionData
                    newAuto.DataType = SELTERAMapper.gEnumXGIS_FieldType.STRING_TYPE
                    newAuto.Value = sValueFromRow
                    autoFields.Add(newAuto)
                    ' An option column without a ValuesSource is stored as plain text and goes no
                    ' further.
                    If colDef.ValuesSource = "" Then
                        Continue For 'Nothing
                    End If
                    Dim objValuesSourceSection As CSection = Nothing
                    Dim objValuesSourceArray As CArray = Nothing

                    Dim iRowNumberFromValuesSource As Integer

                    ' Find column-formula match
                    colDef.FindValuesSource(sValueFromRow, objValuesSourceSection, objValuesSourceArray, iRowNumberFromValuesSource)

                    ' Recurive call to ensure that columns fetched from a values source also get added to autofields
                    AddAutofieldsForRow(autoFields, objValuesSourceArray, iRowNumberFromValuesSource)

                Case ArrayColumnDataTypeEnum.FilePathData
                    newAuto.DataType = SELTERAMapper.gEnumXGIS_FieldType.STRING_TYPE
                    newAuto.Value = sValueFromRow
                    autoFields.Add(newAuto)

                Case ArrayColumnDataTypeEnum.FilePathBrowseButton
                    Continue For ' nothing, no create
                Case ArrayColumnDataTypeEnum.StringData
                    newAuto.DataType = SELTERAMapper.gEnumXGIS_FieldType.STRING_TYPE
                    newAuto.Value = sValueFromRow
                    autoFields.Add(newAuto)
                Case ArrayColumnDataTypeEnum.DateData
                    If iRow = -1 Then
                        sValueFromRow = "1900/01/01"
                    End If
                    Dim dateFromRow As Date
                    dateFromRow = CalendarCell.ParseFormattedString(sValueFromRow)
                    newAuto.DataType = SELTERAMapper.gEnumXGIS_FieldType.DATE_TYPE
                    newAuto.Value = dateFromRow
                    autoFields.Add(newAuto)

                Case Else
                    InternalError("Unexpected colDef.DataType")
            End Select

        Next

    End Sub


    Private Function GetRowNumberFromMapperID(ByVal ID As String) As Integer
        ' Delegates to the array, where -1 signals an unmapped ID, as the callers check.
        Return mobjArray.GetRowNumberFromMapperID(ID)
    End Function
    Private Function GetMapperIDFromRowNumber(ByVal iRow As Integer) As String
        Return mobjArray.GetMapperIDFromRowNumber(iRow)

    End Function

End Class
