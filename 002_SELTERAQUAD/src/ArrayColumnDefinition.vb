Imports System.Windows.Forms

''' <summary>
''' One displayed grid column. A repeating definition can have several instances, each told apart by
''' RepeatingColumnID.
''' </summary>
Public Class CArrayColumnInstance

    Public Definition As CArrayColumnDefinition

    ' Item in the repeating column array ArraySizeColumn.Captions
    ' which when selected created this repeating column
    Public Property RepeatingColumnID As String

    Public Sub New(colDef As CArrayColumnDefinition)
        MyBase.New()
        Definition = colDef
    End Sub

    Public Function DefinitionIndex() As Integer
        Return Definition.DefinitionIndex
    End Function

    Friend ReadOnly Property InstanceIndex() As Integer
        Get
            ' IndexOf gives -1 until this instance is added to columnInstances.
            Return Definition.ParentArray.columnInstances.IndexOf(Me)
        End Get
    End Property


    Public Function Caption() As String
        If Definition.Repeating Then
            Dim sCaption As String = Definition.Caption
            ' A repeating column with no caption shows just its ID. For example "Level %ColID%"
            ' with ID "B" gives "Level B".
            If sCaption = "" Then
                sCaption = "%ColID%"
            End If
            Return Replace(sCaption, "%ColID%", RepeatingColumnID)
        Else
            Return Definition.Caption
        End If
    End Function

    Public Function Tag() As String
        If Definition.Repeating Then
            Return Replace(Definition.Tag, "%ColID%", RepeatingColumnID)
            ' If the repeating ID is used in the browse tag/tooltip,
            ' it's because we fetch the path from
            ' somewhere on the array sheet which contains the %ColumnID% itself.
            ' So whatever we do here will then be overridden by whats on the array sheet.
        Else
            Return Definition.Tag
        End If
    End Function

End Class


''' <summary>
''' Syntax for one array column, shared by all its instances. Option lists are built lazily, either
''' from CaptionsAndValues or from a ValuesSource.
''' </summary>
Public Class CArrayColumnDefinition

    Public Property Caption As String = ""
    Public Property Tag As String = ""
    Public Property [Default] As String = ""
    ' Repeating columns can occur 1 to many times
    ' e.g. a bullet point list
    Public Property Repeating As Boolean = False
    ' For repeating columns, they are identified by a string array ArraySizeColumn.Caption
    ' the IDDefault and IDMaxLength apply to new strings added to ArraySizeColumn.Caption
    ' before a repeating column is created using that string.
    Public Property RepeatingIDDefault As String = Translations.gRM().LoadResString(10820)
    Public Property RepeatingIDMaxLength As Integer = 20
    Public Property RepeatingMaxColumns As Integer = 20
    Public Property RepeatingButtonCaption As String = "Columns..."
    Public Property RepeatingButtonTag As String = Translations.gRM().LoadResString(10821)
    Public Property RepeatingButtonTooltip As String = Translations.gRM().LoadResString(10821)
    Public Property RepeatingRightClickCaption As String = ""
    Public Property RepeatingWindowCaption As String = Translations.gRM().LoadResString(10822)

    ' Value should contain contents of a non-display column
    ' and the CaptionsAndValues lines for Enum columns
    Public Property Value As String
    ' Value to use in the header if the array is being written
    ' as a CSV column for an options file/cases file.
    ' If no CSVHeaderValue then the caption is used as the header.
    Public Property CSVHeaderValue As String = ""
    Public Property CaptionsAndValues As String

    ' ValuesSource is a name of a column or ArraySizeColumn
    ' possibly prefixed with the name of a section or array
    Public Property ValuesSource As String
    Private mcolCaptions As List(Of String)
    Private mcolValues As List(Of String)
    ''' <summary>
    ''' 2 ^ 15 - 1 = 32767.
    ''' </summary>
    Public Property MaxLength As Integer = 2 ^ 15 - 1
    Public Property Filter As String
    ' File extended browse dialog
    Public Property PathMustExist As Boolean = True
    ' File extended browse dialog & Directory extended browse dialog
    Public Property BrowseTag As String = ""
    Public Property BrowseTooltip As String = ""
    Public Property BrowseColumnCaption As String = ""
    ' Whether used to map to 
    Public Property MapperType As ArrayColumnMapperTypeEnum = ArrayColumnMapperTypeEnum._None
    ' Parent array to which this column belongs
    Public Property ParentArray As CArray

    Public DataType As ArrayColumnDataTypeEnum
    Private WithEvents mValuesSource As CValuesSource
    Private msMin As String
    Private msMax As String
    Private mbParsedTag As Boolean = False

    ''' <summary>
    ''' The tag is parsed once. Later changes to Tag do not change sMin or sMax, and the parsed
    ''' format is discarded.
    ''' </summary>
    Private Sub ParseTagIfNecessary()
        If mbParsedTag Then
            Return
        End If
        Dim sFormat As String = Nothing
        ParseTag(Tag, msMin, msMax, sFormat)
        mbParsedTag = True
    End Sub

    Public ReadOnly Property sMin As String
        Get
            ParseTagIfNecessary()
            Return msMin
        End Get
    End Property

    Public ReadOnly Property sMax As String
        Get
            ParseTagIfNecessary()
            Return msMax
        End Get
    End Property

    ''' <summary>
    ''' For a repeating definition this returns the first instance. Throws when the definition has
    ''' no instance.
    ''' </summary>
    Public Function InstanceIndex() As Integer
        For Each colInstance As CArrayColumnInstance In ParentArray.columnInstances
            If colInstance.Definition Is Me Then
                Return colInstance.InstanceIndex
            End If
        Next
        Throw New Exception("Unable to find column instance from column definition")
    End Function

    Public Function Captions() As List(Of String)
        If mcolCaptions Is Nothing Then
            Call Initialise()
        End If
        Return mcolCaptions
    End Function

    Public Function Values() As List(Of String)
        If mcolValues Is Nothing Then
            Call Initialise()
        End If
        Return mcolValues
    End Function

    Private ReadOnly Property GridColumn() As DataGridViewColumn
        Get
            ' Grid columns are indexed by instance position, so the grid and columnInstances must
            ' stay in the same order.
            Return ParentArray.mDataGridView.Columns(InstanceIndex())
        End Get
    End Property

    Friend ReadOnly Property DefinitionIndex As Integer
        Get
            Return ParentArray.columnDefinitions.IndexOf(Me)
        End Get
    End Property

    Public Sub UpdateCaption(ByVal sOldString As String, ByVal sNewString As String) _
            Handles mValuesSource.ItemRenamed
        Trace.WriteLine("CArray(" & ParentArray.ID & ") column " & DefinitionIndex & " mValuesSource.ItemRenamed(" & sOldString & ", " & sNewString & ")")
        ' An empty old name must stop here: ResetColumnOptions would otherwise treat every blank
        ' cell as a match for "" and fill it with the new name.
        If sOldString = "" Then
            Exit Sub
        End If
        Call UpdateChoices(False, sOldString, sNewString)
    End Sub

    Public Sub DeletedValuesSourceItems() Handles mValuesSource.ItemsDeleted
        Trace.WriteLine("CArray(" & ParentArray.ID & ") column " & DefinitionIndex & " mValuesSource.ItemsDeleted")
        Call UpdateChoices()
    End Sub

    Private Sub Initialise()
        Dim sValueParts() As String
        Dim i As Integer
        mcolCaptions = New List(Of String)
        mcolValues = New List(Of String)

        ' If the column values are sourced from elsewhere
        ' then this is initialised later.
        If ValuesSource = "" Then
            sValueParts = Split(CaptionsAndValues, "|")
            ' Parts must pair up as caption then value, so an odd count is reported. An empty
            ' CaptionsAndValues splits into one empty part and is also reported.
            If (UBound(sValueParts) + 1) Mod 2 Then
                InternalError("Must have a whole number of captions and values " & TypeName(Me) & " " & Caption)
            End If
            With Me
                ' For example "Low|L|High|H" gives captions Low, High and values L, H, each
                ' trimmed.
                For i = LBound(sValueParts) To UBound(sValueParts) Step 2
                    mcolCaptions.Add(Trim(sValueParts(i)))
                    mcolValues.Add(Trim(sValueParts(i + 1)))
                Next i
            End With
        End If
    End Sub


    Public Sub FindValuesSourceArray(ByVal currentSelectionCaption As String,
                            ByRef sourceSection As CSection,
                            ByRef sourceArray As CArray,
                            ByRef sourceRowNumber As Integer)
        Dim iNewSourceColDefn As Integer

        ' Outputs are reset first, so every early return leaves Nothing and -1.
        sourceArray = Nothing
        sourceSection = Nothing
        sourceRowNumber = -1

        ' Work out what section, array or column defn we are sourcing our "values" from
        ' This will get stored in mValuesSource
        If DataType <> ArrayColumnDataTypeEnum.OptionData OrElse ValuesSource = "" Then
            Return
        End If
        DoParseValuesSource()

        Dim valuesSourceArray As CArray_ValuesSource = TryCast(mValuesSource,
                                                CArray_ValuesSource)
        ' Only array value sources give a section, array and row. Other sources leave the
        ' defaults.
        If valuesSourceArray Is Nothing Then
            Return
        End If
        sourceSection = valuesSourceArray.GetSourceSection()
        sourceArray = valuesSourceArray.GetSourceArray()
        iNewSourceColDefn = valuesSourceArray.GetColumnDefinitionNumber_1based() - 1
        ' The 1-based definition number becomes 0-based, then maps to an instance index because
        ' grid columns follow instances, not definitions.
        iNewSourceColDefn = sourceArray.columnDefinitions(iNewSourceColDefn).InstanceIndex()
        ' If the section is found then find the array (and the array column)
        ' from which the values will come
        ' Loop thorough the array to find he row that matches
        For rw% = 0 To sourceArray.mDataGridView.Rows.Count - 1
            If DirectCast(sourceArray.mDataGridView(
                iNewSourceColDefn, rw%).Value, String) = currentSelectionCaption Then
                sourceRowNumber = rw%
            End If
        Next
    End Sub

    Private Sub DoParseValuesSource()
        ' Reparsed on every call. Assigning a WithEvents field moves the ItemRenamed and
        ' ItemsDeleted handlers to the new source object.
        mValuesSource = CValuesSource.ParseValuesSource(ParentArray, [ValuesSource])
    End Sub

    Public Sub UpdateChoices(
            Optional ByVal bShowMessages As Boolean = False,
            Optional ByVal sOldValue As String = "",
            Optional ByVal sNewValue As String = "")
        Const Me_ColTyp = ArrayColumnDataTypeEnum.OptionData
        Dim bEndedEditingMode As Boolean = False
        Dim mOptionCol As DataGridViewComboBoxColumn = New DataGridViewComboBoxColumn() ' Used when we need a Me object variable

        If DataType <> Me_ColTyp OrElse ValuesSource = "" Then
            Return
        End If
        Call DoParseValuesSource()

        ' The prompt appears only outside full-screen mode, and it is what can set
        ' bEndedEditingMode.
        If bShowMessages And Not ParentArray.IsFullScreen Then
            ' Prompt user if doesn't exist. Get values and get Array edited by column values
            Call mValuesSource.PromptUserToEnterValues(bEndedEditingMode)
        End If

        ' --- Update column choices and array colum values
        Dim drpresults As List(Of String) = mValuesSource.GetValues()
        ' Options are reset even when the list is empty, which blanks every non-empty cell in this
        ' column.
        ResetColumnOptions(drpresults, sOldValue, sNewValue)

        'If not found show message
        If drpresults.Count = 0 And bShowMessages And ParentArray.IsFullScreen Then
            MsgBox(Translations.gRM().LoadResString(10815), MsgBoxStyle.OkOnly, Nothing)
            ' Add column button - ugly hack but will do for now
            Call ParentArray.mcmdDelete.Focus()
            Call ParentArray.mcmdDelete.Select()
        Else
            If bEndedEditingMode Then
                ' A failure to end editing is only traced, so the focus change and Show still run.
                Try
                    ParentArray.mDataGridView.EndEdit()
                Catch e As Exception
                    Trace.WriteLine("Information. Exception in UpdateChoices when calling EndEdit " & e.Message)
                End Try
                ' Add column button - ugly hack but will do for now
                Call ParentArray.mcmdDelete.Focus()
                Call ParentArray.mcmdDelete.Select()
                Call mValuesSource.Show()
            End If
        End If
    End Sub

    Private Sub ResetColumnOptions(ByVal results As List(Of String),
            Optional ByVal sOriginalValuesSource As String = "",
            Optional ByVal sUpdatedValuesSource As String = "")
        Dim mOptionCol As DataGridViewColumn = GridColumn

        Values().Clear()
        Captions().Clear()
        CType(mOptionCol, DataGridViewComboBoxColumn).Items.Clear()
        For Each result In results
            CType(mOptionCol, DataGridViewComboBoxColumn).
                Items.Add(result)
            Values().Add(result)
            Captions().Add(result)
        Next
        ' Do the same for current format to update values
        For Each row As DataGridViewRow In ParentArray.mDataGridView.Rows
            ' .. get current value for this Me column/row
            Dim existingValue As String = DirectCast(
                ParentArray.mDataGridView(mOptionCol.Index, row.Index).Value, String)
            ' If the option values are from an ArraySizeColumn
            ' then this array size column (or it's contents) has been changed
            ' so update any mOptionCol values which match the old ArraySizeColumn contents.
            If existingValue = sOriginalValuesSource Then
                existingValue = sUpdatedValuesSource
                ParentArray.mDataGridView(mOptionCol.Index, row.Index).Value = sUpdatedValuesSource
            End If
            ' Compare value with all possible values. Blank out if no match
            Dim bFound As Boolean = (existingValue = "")
            For Each result In results
                If result = existingValue Then
                    bFound = True
                    Exit For
                End If
            Next
            ' Any cell not in the results is blanked and marks the array dirty. A blank or Nothing
            ' cell is left as it is.
            If Not bFound Then
                ParentArray.mDataGridView(mOptionCol.Index, row.Index).Value = ""
                ParentArray.IsDirty = True
            End If
        Next
    End Sub

    Public Function ConvertDataStringToDisplayFormat(ByVal sLine As String) As String
        ' Equivalent of CRyinGrid.StringToGridCell
        Dim sSrcArray() As String
        Dim i As Integer
        Dim sPrefix As String

        ' Str puts a leading space before non-negative numbers, which Trim removes. The index is
        ' 0-based.
        sPrefix = ParentArray.ErrorMessageHint() & " column " & Trim(Str(DefinitionIndex)) & vbNewLine

        Select Case DataType
            Case ArrayColumnDataTypeEnum.IntegerData
                ' Val reads up to the first non-numeric character and gives 0 for non-numbers. Int
                ' rounds down: "3.7" gives 3, "-3.7" gives -4, "12abc" gives 12.
                sLine = Format(Int(Val(sLine)), "")
            Case ArrayColumnDataTypeEnum.FloatingPointData
                sLine = Format(Val(sLine), "")
            Case ArrayColumnDataTypeEnum.OptionData
                Dim bFound As Boolean = False
                For i = 0 To Captions().Count - 1
                    ' The trimmed file value matches a value without regard to case, and the
                    ' display shows the paired caption.
                    If UCase(Trim(sLine)) = UCase(Values().Item(i)) Then
                        sLine = Captions().Item(i)
                        bFound = True
                        Exit For
                    End If
                Next i
                ' The only unmatched value accepted is a blank in a disabled array whose options
                ' come from a ValuesSource.
                If Not bFound AndAlso Not (
                            Not ParentArray.Enabled And
                            ValuesSource <> "" And
                            sLine = "") Then
                    ' allow a disabled blank option column
                    InternalError(sPrefix & "Incorrect value for enum column '" & Caption & "'")
                End If
            Case ArrayColumnDataTypeEnum.FilePathData
                sLine = CFilePathHelper.ExtractPathFromDataFileLine(sLine,
                    sPrefix)
            Case ArrayColumnDataTypeEnum.DirectoryPathData
                ' No conversion for a directory path data line
            Case ArrayColumnDataTypeEnum.FilePathBrowseButton,
                 ArrayColumnDataTypeEnum.DirectoryPathBrowseButton
                ' Browse button only columns hold no data in the QUAD Array file
                ' nor the GUI display
                sLine = ""
            Case ArrayColumnDataTypeEnum.StringData
                ' Over-long strings are rejected, not truncated.
                If Len(sLine) > MaxLength Then
                    Throw New Exception(sPrefix & "Value for string column is too long.")
                End If
            Case ArrayColumnDataTypeEnum.DateData
                ' Expects year, month and day separated by commas. DateSerial rolls overflow
                ' forward, so month 13 becomes the next year's first month.
                sSrcArray = Split(sLine, ",")
                If UBound(sSrcArray) <> 2 Then
                    Throw New Exception(sPrefix & "Expected three values for DateColumn ")
                End If
                ' the date cell functions like intcellp & reallcellcm
                sLine = CalendarCell.FormatDate(DateSerial(
                        Val(sSrcArray(0)),
                        Val(sSrcArray(1)),
                        Val(sSrcArray(2))
                        ))
            Case ArrayColumnDataTypeEnum.NonDisplayData
                ' The stored value must equal Value apart from case and the file value's
                ' surrounding spaces. Value itself is not trimmed.
                If UCase(Trim(sLine)) <> UCase(Value) Then ' case insensitive compare
                    InternalError(sPrefix & "Incorrect value for non-display column. " &
                        "Expected '" & Value & "' but found '" & sLine & "'.")
                End If
            Case Else
                InternalError(sPrefix & "Unexpected DataType")
        End Select
        ConvertDataStringToDisplayFormat = sLine
    End Function

    ''' <summary>
    ''' Fills defaults that depend on the whole syntax entry, then checks that the column can be
    ''' written as CSV.
    ''' </summary>
    Friend Sub OnSyntaxFileReadComplete()
        ' Create RepeatingRightClickCaption from RepeatingButtonCaption 
        If RepeatingRightClickCaption = "" Then
            RepeatingRightClickCaption = RepeatingButtonCaption
        End If

        ' Default the file/folder name BrowseTag/Tooltip
        If BrowseTag = "" Then
            Select Case DataType
                Case ArrayColumnDataTypeEnum.FilePathBrowseButton,
                     ArrayColumnDataTypeEnum.DirectoryPathBrowseButton
                    ' Browse-only columns get a different default tag and tooltip from path data
                    ' columns.
                    BrowseTag = Translations.gRM().LoadResString(10602)
                Case ArrayColumnDataTypeEnum.FilePathData,
                     ArrayColumnDataTypeEnum.DirectoryPathData
                    BrowseTag = Translations.gRM().LoadResString(10601)
            End Select
        End If
        If BrowseTooltip = "" Then
            Select Case DataType
                Case ArrayColumnDataTypeEnum.FilePathBrowseButton,
                     ArrayColumnDataTypeEnum.DirectoryPathBrowseButton
                    BrowseTooltip = Translations.gRM().LoadResString(10602)
                Case ArrayColumnDataTypeEnum.FilePathData,
                     ArrayColumnDataTypeEnum.DirectoryPathData
                    BrowseTooltip = Translations.gRM().LoadResString(10601)
            End Select
        End If

        ' Check that the appropriate array/column syntax is set when WriteDataAsCSV=1
        If ParentArray.WriteDataAsCSV Then
            ' The caption becomes the header before the check, so a comma or quote in the caption
            ' is caught too.
            If CSVHeaderValue = "" Then
                CSVHeaderValue = Caption
            End If
            ' Commas and double quotes are rejected rather than quoted, because they would break
            ' the CSV fields.
            If CSVHeaderValue.Contains(",") OrElse
                   CSVHeaderValue.Contains("""") Then
                InternalError("Cannot use commas or double quotes in column " &
                    "CSVHeaderValues/captions when WriteDataAsCSV=True" & vbNewLine &
                    ParentArray.ErrorMessageHint())
            End If
            If RepeatingIDDefault.Contains(",") OrElse
                   RepeatingIDDefault.Contains("""") Then
                InternalError("Cannot use commas or double quotes in repeating column " &
                    "default captions when WriteDataAsCSV=True" & vbNewLine &
                    ParentArray.ErrorMessageHint())
            End If
            ' Check certain column types cannot be present
            Select Case DataType
                Case ArrayColumnDataTypeEnum.FilePathData,
                        ArrayColumnDataTypeEnum.DirectoryPathData
                    InternalError("Cannot use directory or file path columns when " &
                                  "WriteDataAsCSV=True" & ParentArray.ErrorMessageHint())

                Case ArrayColumnDataTypeEnum.DateData
                    InternalError("Cannot use date columns when " &
                                  "WriteDataAsCSV=True" & ParentArray.ErrorMessageHint())

                Case ArrayColumnDataTypeEnum.OptionData
                    ' ValuesSource options are rejected, so the Values() call below always builds
                    ' its list from CaptionsAndValues.
                    If ValuesSource <> "" Then
                        InternalError("Cannot use ValuesSource Option columns when " &
                                      "WriteDataAsCSV=True" & ParentArray.ErrorMessageHint())
                    End If
                    ' Not allowed to use commas in values for option columns
                    If Values().Exists(Function(x) x.Contains(",")) OrElse
                           Values().Exists(Function(x) x.Contains("""")) Then
                        InternalError("Cannot use commas or double quotes in option column " &
                            "values when WriteDataAsCSV=True" & vbNewLine &
                            ParentArray.ErrorMessageHint())
                    End If
                Case ArrayColumnDataTypeEnum.NonDisplayData
                    ' Not allowed to use commas in Values of non-display column
                    If Value.Contains(",") OrElse
                           Value.Contains("""") Then
                        InternalError("Cannot use commas or double quotes in non-display " &
                            "columns when WriteDataAsCSV=True" & vbNewLine &
                            ParentArray.ErrorMessageHint())
                    End If
            End Select
        End If
    End Sub
End Class
