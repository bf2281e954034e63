''' <summary>
''' Builds a grid row's cell definitions from syntax-file BEGIN lines. Each CreateChildObject call
''' maps the line's cell type to a new CGridCellDef, gives it an ID from RowNumber and its position,
''' and appends it. Once the file is read, OnSyntaxFileReadComplete runs the completion step for
''' every cell.
''' </summary>
Public Class CGridRowDef
    Implements IParent

    Public CellDefs As New List(Of CGridCellDef)
    Public RowNumber As Integer

    Public Function CreateChildObject(ByVal syntaxLine As String) As Object Implements IParent.CreateChildObject
        Dim oGridCell As New CGridCellDef, sType As String

        ' Takes everything after the first five characters, so "BEGIN RealCell" gives "REALCELL";
        ' matching ignores case and outer spaces.
        sType = Trim(UCase(Mid(syntaxLine, Len("BEGIN") + 1)))
        Select Case sType
        Case "READONLYCELL"
            oGridCell.DataType = GridCellDataTypeEnum.ReadOnlyData
        Case "REALCELL"
            oGridCell.DataType = GridCellDataTypeEnum.FloatingPointData
        Case "INTEGERCELL"
            oGridCell.DataType = GridCellDataTypeEnum.IntegerData
        Case "FREECELL"
            Throw New Exception(sType & " is no longer supported in syntax file [CR62]")
        Case "FILEPATHCELL"
            Throw New Exception(sType & " is no longer supported in syntax file [CR62]")
        Case Else
            Throw New Exception("Unrecognised child type in grid row syntax file entry: '" & sType & "'")
        End Select

        ' Count is read before the add, so cell indexes start at zero and follow the order of the
        ' lines.
        Dim sID As String = "Cell_" & TrimStr(RowNumber) & "_" & TrimStr(CellDefs.Count)
        oGridCell.ID = sID
        CellDefs.Add(oGridCell)

        Return oGridCell
    End Function

    Friend Sub OnSyntaxFileReadComplete()
        For Each CellDef As CGridCellDef In CellDefs
            CellDef.OnSyntaxFileReadComplete()
        Next
    End Sub

End Class
