''' <summary>
''' Holds the settings of one grid cell read from a syntax file, with defaults for whatever the file
''' leaves out.
''' </summary>
Public Class CGridCellDef
    Public DataType As GridCellDataTypeEnum
    Public Property Caption As String = ""
    Public Property CSVValue As String = ""
    Public Property Tag As String = ""
    Public Property [Default] As String = ""
    Public Property Filter As String = ""
    Public Property PathMustExist As Boolean = True
    Public Property HeaderStyle As Boolean = True
    Public Property ID As String
    Public Property MapperType As GridCellMapperTypeEnum = GridCellMapperTypeEnum._None
    Public Property MapperFieldCaption As String = Nothing

    Friend Sub OnSyntaxFileReadComplete()
        ' After reading finishes, a cell with Caption "Depth" and no CSV value gets CSVValue
        ' "Depth"; a value that is already set is kept.
        If CSVValue = "" Then
            CSVValue = Caption
        End If
    End Sub

End Class
