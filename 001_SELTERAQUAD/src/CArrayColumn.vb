''' <summary>
''' Describes one column of a grid-backed array, covering its data type, its option captions and
''' values, and an optional link to another array whose column supplies those options. When
''' ValuesSource is empty, captions and values are parsed lazily from CaptionsAndValues. Otherwise
''' they stay empty until UpdateChoices refills them from the source array's column.
''' DoParseValuesSource must run before the source section, array and column fields are read. Events
''' from the linked array refresh the options when source items are renamed or deleted.
''' ConvertDataStringToDisplayFormat turns a data-file string into display text according to
''' DataType.
''' </summary>
Public Class CArrayColumn
    Public Property Caption As String = ""
    Public Property Tag As String = ""
    Public Property [Default] As String = ""
    ''' <summary>
    ''' Parallel to mcolValues: index i of each list describes the same option, so the two lists
    ''' must always be cleared and filled together.
    ''' </summary>
    Private mcolCaptions As List(Of String)
    Private mcolValues As List(Of String)

    Public Property CaptionsAndValues As String
    Public Property ValuesSource As String
    ''' <summary>
    ''' Upper bound checked only for StringData in ConvertDataStringToDisplayFormat, where a longer
    ''' value raises an exception.
    ''' </summary>
    Public Property MaxLength As Integer = 32767
    Public Property Filter As String
    Public Property PathMustExist As Boolean = True
    Public Property BrowseTag As String = gRM.LoadResString(10601)
    Public Property BrowseTooltip As String = gRM.LoadResString(10601)
    Public Property BrowseColumnCaption As String = ""

    Public Property MapperType As ArrayColumnMapperTypeEnum = ArrayColumnMapperTypeEnum._None
    Public Property ParentArray As CArray
    Public DataType As ArrayColumnDataTypeEnum

    Private mSourceSection As CSection = Nothing
    ''' <summary>
    ''' Because this is WithEvents, each assignment rewires UpdateCaption and
    ''' DeletedValuesSourceItems to the newly assigned array. That includes the assignment made when
    ''' ParseValuesSource returns through its ByRef argument.
    ''' </summary>
    Private WithEvents msourceArray As CArray = Nothing
    ''' <summary>
    ''' Column in the source array that supplies the options, counted from 1. Every grid access
    ''' subtracts 1 from it.
    ''' </summary>
    Private mSourceColumnNumber_1based As Integer


    ''' <summary>
    ''' Initialise creates both lists, so calling either Captions or Values fills both. With a
    ''' ValuesSource set they stay empty until ResetColumnOptions adds items.
    ''' </summary>
    Public Function Captions() As List(Of String)
        If mcolCaptions Is Nothing Then
            Initialise()
        End If
        Return mcolCaptions
    End Function

    Public Function Values() As List(Of String)
        If mcolValues Is Nothing Then
            Initialise()
        End If
        Return mcolValues
    End Function

    Private ReadOnly Property GridColumn() As DataGridViewColumn
        Get
            ' Relies on the grid's column order matching the order of
            ' ParentArray.columDefinitions.
            Return ParentArray.mDataGridView.Columns(ColumnIndex)
        End Get
    End Property

    Friend ReadOnly Property ColumnIndex() As Integer
        Get
            ' Position of this definition in the parent's list. IndexOf gives -1 if it is not in
            ' the list.
            Return ParentArray.columDefinitions.IndexOf(Me)
        End Get
    End Property

    Public Sub UpdateCaption(ByVal iColumnIndex As Integer, ByVal sOldString As String, ByVal sNewString As String) Handles msourceArray.ValuesSourceItemRenamed

        Trace.WriteLine("CArray(" & ParentArray.ID & ") column " & ColumnIndex & " msourceArray.ValuesSourceItemRenamed(" & iColumnIndex & ", " & sOldString & ", " & sNewString & ")")

        ' The event carries a 0-based index. For example, with source column 3 only renames at
        ' index 2 are handled, and other columns of the source array are ignored.
        If mSourceColumnNumber_1based - 1 <> iColumnIndex Then
            Return
        End If

        If sOldString <> "" Then
            ' Passing the old and new text lets ResetColumnOptions rename cells that held the old
            ' text instead of blanking them as invalid.
            UpdateChoices(False, sOldString, sNewString)
        End If
    End Sub

    Public Sub DeletedValuesSourceItems() Handles msourceArray.ValuesSourceItemsDeleted

        Trace.WriteLine("CArray(" & ParentArray.ID & ") column " & ColumnIndex & " msourceArray.ValuesSourceItemsDeleted")

        ' No rename pair is passed, so any cell whose value has vanished from the source is reset
        ' to empty.
        UpdateChoices(False)

    End Sub

    Private Sub Initialise()
        mcolCaptions = New List(Of String)
        mcolValues = New List(Of String)

        If ValuesSource = "" Then
            ' Entries alternate caption then value. For example, "Yes|Y|No|N" gives captions Yes
            ' and No and values Y and N, each trimmed.
            Dim ColumnPairs() As String = Split(CaptionsAndValues, "|")
            If (UBound((ColumnPairs)) + 1) Mod 2 <> 0 Then
                InternalError("Must have a whole number of captions and values " & TypeName(Me) & " " & Caption)
            End If

            For j As Integer = LBound((ColumnPairs)) To UBound((ColumnPairs)) Step 2
                Call mcolCaptions.Add(Trim(ColumnPairs(j)))
                Call mcolValues.Add(Trim(ColumnPairs(j + 1)))
            Next j
        End If
    End Sub


    Public Sub FindValuesSource(ByVal currentSelectionCaption As String, ByRef sourceSection As CSection, ByRef sourceArray As CArray, ByRef sourceRowNumber As Integer)
        sourceArray = Nothing
        sourceSection = Nothing
        ' Left at -1 when no row matches. AddAutofieldsForRow treats -1 as a missing row and uses
        ' placeholder values.
        sourceRowNumber = -1 ' a sentinel value, to check if a value was found.

        If DataType <> ArrayColumnDataTypeEnum.OptionData Then
            Return
        End If

        If ValuesSource = "" Then
            Return
        End If
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Find source section and source array
        ' Find the source column
        '
        DoParseValuesSource()

        sourceSection = mSourceSection
        sourceArray = msourceArray

        ' For each row, the selected choice is the value in the column defined as the source column

        Dim sValue As String
        ' Does not stop at the first match, so if several rows hold the same caption, the index of
        ' the last one is returned.
        For iRow As Integer = 0 To sourceArray.mDataGridView.Rows.Count - 1
            Dim iColumn As Integer = mSourceColumnNumber_1based - 1
            sValue = sourceArray.mDataGridView.Item(iColumn, iRow).Value

            If sValue = currentSelectionCaption Then
                sourceRowNumber = iRow
            End If
        Next

    End Sub

    Private Sub DoParseValuesSource()
        ParseValuesSource(ParentArray, ValuesSource, mSourceSection, msourceArray, mSourceColumnNumber_1based)
    End Sub

    ''' <summary>
    ''' Rebuilds this combo column's options from the source array's column and revalidates every
    ''' cell. It can warn the user when no options are available. Optional old and new values rename
    ''' matching cells first.
    ''' </summary>
    Public Sub UpdateChoices(Optional ByVal bShowMessages As Boolean = False, Optional ByVal sOldValue As String = "", Optional ByVal sNewValue As String = "")
        Dim bDeleteRow As Boolean = False


        Dim newOptions As List(Of String)
        Dim column As DataGridViewComboBoxColumn
        column = New DataGridViewComboBoxColumn

        If DataType <> ArrayColumnDataTypeEnum.OptionData Then
            Exit Sub
        End If

        If ValuesSource = "" Then
            Exit Sub
        End If

        ''''''''''''''''''''''''''''''''''''''''
        '' Step 1:
        '' Parse the value source and identify the source column and section
        DoParseValuesSource()

        ' Checked after parsing, because msourceArray is only known once DoParseValuesSource has
        ' run.
        If ParentArray Is msourceArray Then
            InternalError("Array " & Trim(Str(ParentArray.ID)) & " has an invalid ValuesSource. It cannot be linked to itself.")
        End If
        ''''''''''''''''''''''''''''''''''''''''
        '' Step 2: Get the possible options and applied them to combo column and combo cell and grid cell
        '' 1) Disable deleting options
        If msourceArray.Enabled = False Then
            ' A disabled source yields no options, so every non-empty cell in this column is
            ' cleared and the array is marked dirty.
            ResetColumnOptions(New List(Of String))
            If bShowMessages Then
                If ParentArray.IsFullScreen Then
                    MsgBox(gRM.ExpandTranslation(10815, New Object() {mSourceSection.TreeCaption, msourceArray.Caption}))
                    ParentArray.mcmdDelete.Focus()
                    ParentArray.mcmdDelete.Select()
                Else
                    ' Outside full screen the user is asked instead. Answering Yes moves focus to
                    ' the delete button and opens the source section, so the missing items can be
                    ' supplied there.
                    If MsgBox(gRM.ExpandTranslation(10816, New Object() {mSourceSection.TreeCaption, msourceArray.Caption}), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        bDeleteRow = True


                    End If
                End If
            End If
        Else
            newOptions = msourceArray.ColumnValuesFromColumnNumber(mSourceColumnNumber_1based - 1)
            ResetColumnOptions(newOptions, sOldValue, sNewValue)
            '' 2) Disable deleting options
            If newOptions.Count = 0 Then
                If bShowMessages Then
                    If ParentArray.IsFullScreen Then
                        MsgBox(gRM.ExpandTranslation(10817, New Object() {mSourceSection.TreeCaption, msourceArray.Caption}))
                        ParentArray.mcmdDelete.Focus()
                        ParentArray.mcmdDelete.Select()
                    Else
                        If MsgBox(gRM.ExpandTranslation(10818, New Object() {mSourceSection.TreeCaption, msourceArray.Caption}), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            bDeleteRow = True
                        End If
                    End If
                End If
            End If
        End If

        If (bDeleteRow) Then
            Try
                ' Commits any pending cell edit before focus moves. A failure here is only traced,
                ' so navigation still happens.
                ParentArray.mDataGridView.EndEdit()

            Catch ex As Exception
                Trace.WriteLine("Information. Exception in UpdateChoices when calling EndEdit " + ex.Message)

            End Try
            ParentArray.mcmdDelete.Focus()
            ParentArray.mcmdDelete.Select()
            ParentArray.ParentSection.ParentDataFileContents.ViewSection(mSourceSection)


            Exit Sub

        End If

    End Sub

    ''' <summary>
    ''' Replaces the combo items and the Captions and Values lists with results, where caption and
    ''' value are the same text. Each row's cell is then renamed if it equals the original value and
    ''' cleared if it is not among the new options.
    ''' </summary>
    Private Sub ResetColumnOptions(ByVal results As List(Of String), Optional ByVal sOriginalValuesSource As String = "", Optional ByVal sUpdatedValuesSource As String = "")
        Dim gridCol As DataGridViewColumn = GridColumn
        ''''''''''''''''''''''''''''''''
        '' A) Update Combo Column Header Cell
        '' 1) Clear column items
        Values.Clear()
        Captions.Clear()
        CType(gridCol, DataGridViewComboBoxColumn).Items.Clear()
        '' 2) Add the items
        ' (Properties are settable but not gettable, hence the rather unusual code.
        For Each sChoice In results
            CType(gridCol, DataGridViewComboBoxColumn).Items.Add(sChoice)
            Values.Add(sChoice)
            Captions.Add(sChoice)
        Next

        ''''''''''''''''''''''''''''''''''''''''''''''''
        ''B) Update Combo Cells
        '' For each Row/combocell
        For Each row As DataGridViewRow In ParentArray.mDataGridView.Rows
            '' 1) Get value stored in combo cell
            Dim value As String = ParentArray.mDataGridView.Item(gridCol.Index, row.Index).Value

            '' 2) If HasRowValues are a value from SourceSameSectionrce Section
            '' 4) Check value of cell is still valid, reset to unselected if not
            If value = sOriginalValuesSource Then
                value = sUpdatedValuesSource
                ParentArray.mDataGridView.Item(gridCol.Index, row.Index).Value = sUpdatedValuesSource
            End If


            ' An empty cell always counts as valid. Otherwise the value needs an exact,
            ' case-sensitive match. For example, with options A and B a cell holding "a" is
            ' cleared.
            Dim bIsValueValid As Boolean = (value = "")
            For Each choice In results
                If choice = value Then
                    bIsValueValid = True
                    Exit For
                End If
            Next choice

            If Not bIsValueValid Then
                ParentArray.mDataGridView.Item(gridCol.Index, row.Index).Value = ""

                ' Marks the array changed because cell content was altered without user input.
                ParentArray.IsDirty = True
            End If
        Next

    End Sub


    ' Convert a string (value) from the data file into the format displayed in QUAD and return it 
    Public Function ConvertDataStringToDisplayFormat(ByVal sLine As String) As String
        Dim dResult As Double
        Dim sTestString As String
        Dim i As Integer

        Dim sPrepend As String
        sPrepend = ParentArray.ErrorMessageHint & " column " & Trim(Str(ColumnIndex))

        Dim sSplitDate As String()
        Dim dDate As Date


        Select Case DataType
            Case ArrayColumnDataTypeEnum.FloatingPointData

                ' Val reads only a leading number, so "3.5abc" becomes 3.5 and non-numeric text
                ' becomes 0.
                dResult = Val(sLine)
                sLine = Format(dResult, "")

            Case ArrayColumnDataTypeEnum.IntegerData

                ' Int rounds toward negative infinity, so "-2.7" displays as -3, not -2.
                sLine = Format(Int(Val(sLine)), "")

            Case ArrayColumnDataTypeEnum.OptionData

                Dim bFound As Boolean = False ' Indicates whether the supplied string is found in the column definition
                ' Matches the trimmed input against the stored values without regard to case and
                ' returns the caption at the same index. For example, data "y" with values Y and N
                ' shows as caption Yes.
                For i = 0 To Captions.Count - 1
                    sTestString = Values(i)

                    ' Include caption in error messages, to identify the template if the error does not arise in QUAD
                    ' eg leftover formula name if used in external trigger script.
                    If UCase(Trim(sLine)) = UCase(sTestString) Then
                        sLine = Captions(i)

                        bFound = True
                        Exit For
                    End If
                Next i

                If Not bFound Then

                    ' An empty value is tolerated only when the array is disabled and takes its
                    ' options from a ValuesSource. Any other unmatched value is reported.
                    If (Not ParentArray.Enabled) And (ValuesSource <> "") And (sLine = "") Then
                        ' If the data file is incomplete and array is disabled and valuessource has 
                        ' been identified, then an empty value is acceptable.
                    Else
                        InternalError(sPrepend + "Incorrect value for enum column '" + Caption & "'")
                    End If

                End If
            Case ArrayColumnDataTypeEnum.FilePathData

                sLine = CFilePathHelper.ExtractPathFromDataFileLine(sLine, sPrepend)

            Case ArrayColumnDataTypeEnum.FilePathBrowseButton
                ' This is the case for a file clearer.
                sLine = ""

            Case ArrayColumnDataTypeEnum.StringData

                If Len(sLine) > MaxLength Then
                    Throw New Exception(sPrepend + "Value for string column is too long.")
                End If

            Case ArrayColumnDataTypeEnum.DateData
                ' Expects exactly three comma-separated parts in year, month, day order.
                ' DateSerial rolls out-of-range parts over, so a month of 13 becomes January of
                ' the following year.
                sSplitDate = Split(sLine, ",")
                ' Ensure a sensible number of values in the string
                If UBound(sSplitDate) <> 2 Then
                    Throw New Exception(sPrepend + "Expected three values for DateColumn ")
                End If
                dDate = DateSerial(Val(sSplitDate(0)), Val(sSplitDate(1)), Val(sSplitDate(2)))
                sLine = CalendarCell.FormatDate(dDate)

            Case Else
                InternalError(sPrepend + "Unexpected DataType")
        End Select

        Return sLine

    End Function

End Class
