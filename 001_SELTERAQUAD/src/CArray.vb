' Shows an editable table whose columns come from syntax-file column entries, and moves its rows
' to and from a line-based text data file. CreateChildObject collects column definitions.
' CreateColumnsIfNecessary turns them into DataGridView columns once, and nearly every path that
' touches the grid calls it first. Reading happens in two phases: OnReadDataFromFile buffers raw
' lines while mbReadingDataFile is set, then OnReadDataFromFileComplete converts them to display
' text and loads the grid. Writing converts display text back to data form. Cells are checked by
' column type on edit, on paste and in IsValid, and cells that could not be set get default values
' and error colours. Rename and delete events report value changes to listeners, and each row
' carries a numeric tag that serves as its mapper item ID.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO

''' <summary>
''' Because the class implements IParent, CreateChildObject receives each child "BEGIN ..." syntax
''' line, and every recognised line becomes a CArrayColumn in columDefinitions.
''' </summary>
Public Class CArray
    Inherits CSectionMember
    Implements IParent

    ''' <summary>
    ''' Raised with the column index, old text and new text when one cell's value changes, either
    ''' from CellValidated or from a paste of exactly one field on one line.
    ''' </summary>
    Friend Delegate Sub ValuesSourceItemRenamedEventHandler(ByVal columnIndex As Integer, ByVal oldName As String, ByVal newName As String)
    Friend Event ValuesSourceItemRenamed As ValuesSourceItemRenamedEventHandler

    ''' <summary>
    ''' Raised after rows are removed (Delete button, AttemptDelete, delete-all) and after any paste
    ''' that is not a single field on a single line.
    ''' </summary>
    Friend Delegate Sub ValuesSourceItemsDeletedEventHandler()
    Friend Event ValuesSourceItemsDeleted As ValuesSourceItemsDeletedEventHandler

    ''' <summary>
    ''' Upper limit on rows, checked by AttemptAdd and by paste before the grid grows.
    ''' </summary>
    Public Property MaxEntries As Integer = 10000
    Public Property Caption As String
    Public Property AddButtonCaption As String = gRM().LoadResString(107)
    Public Property DeleteButtonCaption As String = gRM().LoadResString(108)
    Public Property AddButtonTag As String = gRM().LoadResString(10800)
    Public Property DeleteButtonTag As String = gRM().LoadResString(10801)
    Public Property AddButtonTooltip As String = gRM().LoadResString(10802)
    Public Property DeleteButtonTooltip As String = gRM().LoadResString(10803)
    ''' <summary>
    ''' Multi-line text in the same format as the data file; ResetData feeds it through
    ''' OnReadDataFromFile and OnReadDataFromFileComplete when it is not empty.
    ''' </summary>
    Public Property [Default] As String
    ''' <summary>
    ''' Enables the mapper button, the right-click mapper menu item and IsMapperLayer.
    ''' </summary>
    Public Property IsMappable As Boolean = False
    Public Property ShowMapperButton As Boolean = True
    Public Property MapperButtonTag As String = gRM().LoadResString(10607)
    Public Property MapperButtonTooltip As String = gRM().LoadResString(10608)
    Public Property MapperButtonIcon As String = "%MapperIcon%"
    Public Property RightClickMapperCaption As String = gRM().LoadResString(10819)
    Public Property ShowRightClickMapper As Boolean = True

    Private mlbl As New Windows.Forms.Label
    Private WithEvents mpopoutControl As New PopoutButtonControl
    Private WithEvents mcmdAdd As New Button_RequireAltForMnemonic
    Friend WithEvents mcmdDelete As New Button_RequireAltForMnemonic
    ''' <summary>
    ''' Stays Nothing unless CreateControls runs with IsMappable and ShowMapperButton both true, so
    ''' every later use checks it for Nothing first.
    ''' </summary>
    Private WithEvents mcmdMapperButton As Button = Nothing
    ''' <summary>
    ''' True while the pop-out form from GoFullScreen is shown: set in its Shown handler and cleared
    ''' in its FormClosing handler.
    ''' </summary>
    Friend IsFullScreen As Boolean = False
    ''' <summary>
    ''' Starts at -1 so that SetTagForRow gives the first row the tag 0.
    ''' </summary>
    Private mlTagCounter As Int64 = -1

    ''' <summary>
    ''' Index i of this list describes grid column i, because CreateColumnsIfNecessary adds one grid
    ''' column per definition in list order. A file path column is always directly followed by its
    ''' browse-button definition, so one file path entry uses two indices.
    ''' </summary>
    Public columDefinitions As New List(Of CArrayColumn)
    Friend WithEvents mDataGridView As New DataGridView
    ''' <summary>
    ''' Grid's default selection colours, captured in CreateControls before SetSelectedCellColors
    ''' overwrites them; they are used again only while the grid is focused and enabled.
    ''' </summary>
    Private mHighlightSelectionBackColor As Color
    Private mHighlightSelectionForeColor As Color
    Private mbCreatedColumns As Boolean = False
    ''' <summary>
    ''' Set only while ResetData clears the rows, so that CellValidating returns without checking or
    ''' storing a previous value.
    ''' </summary>
    Private mbSuppressCellValidating As Boolean = False
    ''' <summary>
    ''' The pop-out form created by GoFullScreen; FullScreenWindowHandle returns its handle.
    ''' </summary>
    Private mfrmModalGridEditing As Form
    ''' <summary>
    ''' nERROR makes SetCellToDefaultValue paint the cell in the error colours; nNEW_ROW uses the
    ''' normal colours.
    ''' </summary>
    Private Enum DefaultValueReasonEnum
        nERROR
        nNEW_ROW
    End Enum

    ''' <summary>
    ''' Selects whether SetSelectedCellColors also overwrites cells whose selection colours
    ''' currently match the error colours.
    ''' </summary>
    Private Enum AffectErrorCellsEnum
        nDONT_AFFECT
        nAFFECT
    End Enum

    ''' <summary>
    ''' True from the start of OnReadDataFromFile until the end of OnReadDataFromFileComplete;
    ''' during that time ColumnValuesFromColumnNumber reads from mLinesFromDataFile instead of from
    ''' the grid.
    ''' </summary>
    Private mbReadingDataFile As Boolean
    ''' <summary>
    ''' Buffer indexed (row, column) with one slot per column definition, including browse-button
    ''' columns, which hold "".
    ''' </summary>
    Private mLinesFromDataFile(,) As String = Nothing
    Private mnDataFileLineCount As Integer

    ''' <summary>
    ''' Mid skips the five characters of "BEGIN", and the rest is trimmed and upper-cased, so "BEGIN
    ''' RealColumn" gives "REALCOLUMN". Unknown types throw. ENUMERATIONCOLUMN throws with a message
    ''' that names its replacement.
    ''' </summary>
    Public Function CreateChildObject(ByVal syntaxLine As String) As Object Implements IParent.CreateChildObject
        CreateChildObject = New CArrayColumn
        Dim sChildType As String = Trim(UCase(Mid(syntaxLine, Len("BEGIN") + 1)))
        With CType(CreateChildObject, CArrayColumn)

            Select Case sChildType

                Case "REALCOLUMN"
                    .DataType = ArrayColumnDataTypeEnum.FloatingPointData

                Case "INTEGERCOLUMN"
                    .DataType = ArrayColumnDataTypeEnum.IntegerData

                Case "FREECOLUMN"
                    .DataType = ArrayColumnDataTypeEnum.StringData

                Case "OPTIONCOLUMN"
                    .DataType = ArrayColumnDataTypeEnum.OptionData

                Case "ENUMERATIONCOLUMN"
                    Throw New Exception("Replace ENUMERATIONCOLUMN with OPTIONCOLUMN in Array definition" & ErrorMessageHint())

                Case "FILEPATHCOLUMN"
                    .DataType = ArrayColumnDataTypeEnum.FilePathData

                Case "DATECOLUMN"
                    .DataType = ArrayColumnDataTypeEnum.DateData

                Case Else
                    Throw New Exception("Unrecognised child type in Array syntax file entry: '" & _
                                                         sChildType & "'" & ErrorMessageHint())
            End Select

            ' The column is linked to this array and appended before any companion column, so the
            ' companion lands at the next index.
            .ParentArray = Me
            columDefinitions.Add(CType(CreateChildObject, CArrayColumn))

            ' A file path column always gets a browse-button column right after it.
            ' CreateColumnsIfNecessary reads its settings from index num - 1, and
            ' mDataGridView_CellClick browses for column ColumnIndex - 1, so this adjacency must
            ' hold. For example, entries Real, FilePath, Integer produce indices 0, 1, 2 (button)
            ' and 3.
            If .DataType = ArrayColumnDataTypeEnum.FilePathData Then
                Dim cbrowseColumn As New CArrayColumn
                cbrowseColumn.DataType = ArrayColumnDataTypeEnum.FilePathBrowseButton
                cbrowseColumn.ParentArray = Me
                columDefinitions.Add(cbrowseColumn)
            End If
        End With
    End Function

    ''' <summary>
    ''' Returns the text of every row in one column. While a file read is in progress the grid is
    ''' not yet filled, so buffered raw lines are converted to display format here; otherwise the
    ''' grid's cell text is returned, with empty cells as "".
    ''' </summary>
    Function ColumnValuesFromColumnNumber(ByVal iColumnNumber As Integer) As List(Of String)
        CreateColumnsIfNecessary()

        Dim nTagCount As Integer

        ColumnValuesFromColumnNumber = New List(Of String)
        ' A column index at or beyond the grid's column count throws instead of returning an empty
        ' list.
        If mDataGridView.ColumnCount <= iColumnNumber Then
            Throw New Exception("The column number " & iColumnNumber & " does not exist.")
        End If

        If mbReadingDataFile Then
            nTagCount = mnDataFileLineCount
        Else
            nTagCount = mDataGridView.RowCount
        End If
        For r As Integer = 0 To nTagCount - 1
            If mbReadingDataFile Then
                Dim stringToAdd As String = mLinesFromDataFile(r, iColumnNumber)
                stringToAdd = columDefinitions(iColumnNumber).ConvertDataStringToDisplayFormat(stringToAdd)
                ColumnValuesFromColumnNumber.Add(stringToAdd)
            Else
                Dim o As Object = mDataGridView.Item(iColumnNumber, r).Value
                Dim s As String
                If o Is Nothing Then
                    s = ""
                Else
                    s = o.ToString
                End If
                ColumnValuesFromColumnNumber.Add(s)
            End If
        Next
    End Function

    ''' <summary>
    ''' Builds the grid columns from columDefinitions on the first call only; later calls return at
    ''' once because mbCreatedColumns is set. Option columns become combo boxes, dates become
    ''' CalendarColumn, browse entries become button columns and other types become text boxes.
    ''' </summary>
    Private Sub CreateColumnsIfNecessary()
        If mbCreatedColumns Then Exit Sub

        ' Users cannot add rows directly; rows come only from AttemptAdd, paste and data loading,
        ' so each one gets default values and a tag.
        mDataGridView.AllowUserToAddRows = False

        Dim num As Integer

        For Each colDef As CArrayColumn In columDefinitions
            Dim gcol As DataGridViewColumn

            Select Case colDef.DataType
                Case ArrayColumnDataTypeEnum.OptionData
                    Dim ocol As New DataGridViewComboBoxColumn
                    ' Only option columns with no ValuesSource get their captions as fixed combo
                    ' items here.
                    If colDef.ValuesSource = "" Then
                        For Each s As String In colDef.Captions
                            ocol.Items.Add(s)
                        Next
                    End If
                    gcol = ocol

                Case ArrayColumnDataTypeEnum.FloatingPointData, ArrayColumnDataTypeEnum.IntegerData, ArrayColumnDataTypeEnum.StringData, ArrayColumnDataTypeEnum.FilePathData
                    gcol = New DataGridViewTextBoxColumn
                    If colDef.DataType = ArrayColumnDataTypeEnum.StringData Then
                        With CType(gcol, DataGridViewTextBoxColumn)
                            .MaxInputLength = colDef.MaxLength
                        End With
                    End If

                Case ArrayColumnDataTypeEnum.FilePathBrowseButton
                    'Strictly speaking we shouldn't read columDefinitions(num-1) just to
                    'get specific attributes for this button as other columns don't have this limitation and have
                    'all their attributes set by the syntax-file reading code, rather than having attributes set according
                    'to a column - but there are only four, and it makes code simpler and avoids duplication.
                    Dim browseParentCol As CArrayColumn = columDefinitions(num - 1)

                    ' Copies the filter, tag, tooltip and button-column caption from the file path
                    ' column into the button definition, so later code can read them from the
                    ' button's own entry.
                    colDef.Filter = browseParentCol.Filter
                    colDef.Tag = browseParentCol.BrowseTag
                    colDef.BrowseTooltip = browseParentCol.BrowseTooltip
                    colDef.Caption = browseParentCol.BrowseColumnCaption
                    Dim bcol As New DataGridViewButtonColumn
                    ' The button face is drawn by mDataGridView_CellPainting, which paints the
                    ' cell and an icon itself.
                    bcol.UseColumnTextForButtonValue = True
                    gcol = bcol

                Case ArrayColumnDataTypeEnum.DateData
                    gcol = New CalendarColumn

                Case Else
                    Throw New Exception("Unexpected colDef.DataType")
            End Select

            ' In Fill mode, FillWeight shares out the width: a file path column gets twice the
            ' share of an ordinary column (200 against 100), and a browse button sizes itself to
            ' its cells.
            Select Case colDef.DataType
                Case ArrayColumnDataTypeEnum.FilePathData
                    gcol.MinimumWidth = 150
                    gcol.FillWeight = 200
                Case ArrayColumnDataTypeEnum.FilePathBrowseButton
                    gcol.MinimumWidth = 25
                    gcol.FillWeight = 1
                    gcol.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                Case Else
                    gcol.MinimumWidth = 80
                    gcol.FillWeight = 100
            End Select


            With gcol

                .HeaderText = colDef.Caption
                ' Str puts a leading space before non-negative numbers, so Trim is needed to get
                ' names such as "Value0" and "Value1".
                .Name = "Value" & Trim(Str(num))
            End With

            mDataGridView.Columns.Add(gcol)

            num += 1
        Next

        mbCreatedColumns = True
    End Sub

    ''' <summary>
    ''' Stacks the caption label, a row of buttons and the grid from the top. Each element adds its
    ''' height plus 5 to the ByRef nTop, so the next section member starts below this array.
    ''' </summary>
    Public Overrides Sub CreateControls(ByVal container As Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)
        Dim nMaxButtonHeight As Integer = 0
        Dim nMaxButtonWidth As Integer = 0

        mlbl.AutoSize = True
        mlbl.Text = Caption
        mlbl.Visible = True
        container.Controls.Add(mlbl)
        mlbl.Left = 5
        mlbl.Top = nTop

        ' Every button row element takes this Top, so they all share one line under the label.
        nTop = nTop + mlbl.Height + 5

        container.Controls.Add(mpopoutControl)
        mpopoutControl.Top = nTop
        ' The pop-out button is anchored to the right, so it stays at the right edge when the
        ' container is resized.
        mpopoutControl.Anchor = AnchorStyles.Right Or AnchorStyles.Top
        mpopoutControl.TabStop = False
        mpopoutControl.Tag = gRM().LoadResString(10804)

        ParentSection.SetTooltipForControl(mpopoutControl, gRM().LoadResString(10814))

        Dim sz As Size

        ' The mapper button is given at least 30 wide and 25 high, so the shared button size is
        ' never smaller than that while it is shown.
        If IsMappable And ShowMapperButton Then
            mcmdMapperButton = New Button
            container.Controls.Add(mcmdMapperButton)
            mcmdMapperButton.Top = nTop
            mcmdMapperButton.Anchor = AnchorStyles.Right Or AnchorStyles.Top
            mcmdMapperButton.Tag = MapperButtonTag
            mcmdMapperButton.Text = ""
            mcmdMapperButton.Image = GetImageFromSyntaxFileIconString(MapperButtonIcon)
            ParentSection.SetTooltipForControl(mcmdMapperButton, MapperButtonTooltip)

            nMaxButtonHeight = Math.Max(nMaxButtonHeight, 25)
            nMaxButtonWidth = Math.Max(nMaxButtonWidth, 30)
        End If

        container.Controls.Add(mcmdDelete)
        mcmdDelete.Top = nTop
        mcmdDelete.Anchor = AnchorStyles.Left Or AnchorStyles.Top
        mcmdDelete.Tag = DeleteButtonTag
        mcmdDelete.Text = DeleteButtonCaption
        ParentSection.SetTooltipForControl(mcmdDelete, DeleteButtonTooltip)
        ' Add and Delete are later given the largest preferred size seen, so both buttons are the
        ' same size.
        sz = mcmdDelete.GetPreferredSize(Nothing)
        nMaxButtonHeight = Math.Max(nMaxButtonHeight, sz.Height)
        nMaxButtonWidth = Math.Max(nMaxButtonWidth, sz.Width)

        container.Controls.Add(mcmdAdd)
        mcmdAdd.Top = nTop
        mcmdAdd.Anchor = AnchorStyles.Left Or AnchorStyles.Top
        mcmdAdd.Tag = AddButtonTag
        mcmdAdd.Text = AddButtonCaption
        ParentSection.SetTooltipForControl(mcmdAdd, AddButtonTooltip)
        sz = mcmdAdd.GetPreferredSize(Nothing)
        nMaxButtonHeight = Math.Max(nMaxButtonHeight, sz.Height)
        nMaxButtonWidth = Math.Max(nMaxButtonWidth, sz.Width)


        ' For example, preferred sizes of 75x23 for Add and 82x23 for Delete, with a mapper
        ' button, give both buttons 82x25.
        mcmdAdd.Height = nMaxButtonHeight
        mcmdAdd.Width = nMaxButtonWidth
        mcmdAdd.Left = 5

        mcmdDelete.Height = nMaxButtonHeight
        mcmdDelete.Width = nMaxButtonWidth
        ' Delete sits 5 pixels to the right of Add, which starts at 5.
        mcmdDelete.Left = 10 + mcmdAdd.Width

        ' The pop-out button is square, with its side equal to the shared button height, and sits
        ' 10 pixels from the right edge.
        mpopoutControl.Height = nMaxButtonHeight
        mpopoutControl.Width = mpopoutControl.Height
        mpopoutControl.Left = container.ClientSize.Width - 10 - mpopoutControl.Width


        If IsMappable And ShowMapperButton Then
            mcmdMapperButton.Height = nMaxButtonHeight
            mcmdMapperButton.Width = 30
            ' The mapper button sits 5 pixels to the left of the pop-out button.
            mcmdMapperButton.Left = mpopoutControl.Left - 5 - mcmdMapperButton.Width
        End If

        If Not (mcmdMapperButton Is Nothing) Then
            SwapTabIndexValues(mcmdAdd, mcmdMapperButton)
        Else
            SwapTabIndexValues(mcmdAdd, mcmdDelete)
        End If
        DisableMnemonicKeysIfNecessary()

        nTop = nTop + mcmdAdd.Height + 5

        container.Controls.Add(mDataGridView)
        mDataGridView.Top = nTop
        mDataGridView.Left = 5
        mDataGridView.Width = container.ClientSize.Width - 10 - mDataGridView.Left
        ' When the array is its section's only one, the grid fills the rest of the container and
        ' grows with it on every side. Otherwise it has a fixed 150 pixel height and grows only
        ' sideways.
        If ParentSection.IsSingleArraySection Then
            mDataGridView.Height = container.ClientSize.Height - mDataGridView.Top - 5 - 2
            mDataGridView.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
        Else
            mDataGridView.Height = 150
            mDataGridView.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
        End If

        ' Must run before SetSelectedCellColors or CreateColumnsIfNecessary changes the style, so
        ' that the grid's original highlight colours are kept.
        mHighlightSelectionBackColor = mDataGridView.RowsDefaultCellStyle.SelectionBackColor
        mHighlightSelectionForeColor = mDataGridView.RowsDefaultCellStyle.SelectionForeColor
        mDataGridView.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing
        mDataGridView.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        mDataGridView.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
        mDataGridView.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        mDataGridView.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        mDataGridView.AllowUserToOrderColumns = False
        mDataGridView.AllowUserToAddRows = False
        mDataGridView.AllowUserToDeleteRows = False
        nTop = nTop + mDataGridView.Height + 5

        ' Reading columDefinitions(0) requires at least one column definition; with none the list
        ' index throws.
        CreateColumnsIfNecessary()
        mDataGridView.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        mDataGridView.Tag = columDefinitions(0).Tag
        mDataGridView.RowCount = 0
    End Sub

    ''' <summary>
    ''' Mnemonic keys on Add and Delete stay active only for a single-array section. GoFullScreen
    ''' turns them on, and its FormClosing handler calls this method again.
    ''' </summary>
    Private Sub DisableMnemonicKeysIfNecessary()
        If ParentSection.IsSingleArraySection Then Return
        mcmdAdd.DisableMnemonicKeys()
        mcmdDelete.DisableMnemonicKeys()
    End Sub

    ''' <summary>
    ''' File layout: one line holding the row count, then for each row one line per non-button
    ''' column, in column order. For example, two rows with Real, FilePath and button columns give
    ''' "2", r0 real, r0 path, r1 real, r1 path. A non-numeric count gives Val 0 and no rows. The
    ''' grid is not touched until OnReadDataFromFileComplete.
    ''' </summary>
    Protected Overrides Sub OnReadDataFromFile(ByVal file As CAbstractTextFile)

        CreateColumnsIfNecessary()
        mbReadingDataFile = True

        Dim s As String = file.ReadNextLine
        mnDataFileLineCount = CInt(Val(s))
        If mnDataFileLineCount > 0 Then
            ReDim mLinesFromDataFile(mnDataFileLineCount - 1, columDefinitions.Count - 1)
            For i As Integer = 0 To mnDataFileLineCount - 1
                For col As Integer = 0 To columDefinitions.Count - 1
                    Dim colDef As CArrayColumn = columDefinitions(col)
                    ' Button columns consume no file lines, which matches OnWriteDataToFile
                    ' writing none for them.
                    If colDef.DataType = ArrayColumnDataTypeEnum.FilePathBrowseButton Then
                        s = ""
                    Else
                        s = file.ReadNextLine
                    End If
                    mLinesFromDataFile(i, col) = s
                Next
            Next
        End If

        Trace.WriteLine("CArray(" & ID & ") OnReadDataFromFile complete")
    End Sub

    ''' <summary>
    ''' UpdateEnumColumns runs first so that option columns have current captions before raw values
    ''' are converted to display text. The grid is then sized to the buffer, and each row is filled,
    ''' recoloured and tagged. mbReadingDataFile is cleared only at the end.
    ''' </summary>
    Protected Overrides Sub OnReadDataFromFileComplete()
        Dim row As Integer
        Dim col As Integer
        Dim colDef As CArrayColumn
        Dim s As String

        UpdateEnumColumns()

        If mnDataFileLineCount > 0 Then
            'Convert data inputs to friendly text format for displaying.
            For row = 0 To mnDataFileLineCount - 1
                For col = 0 To columDefinitions.Count - 1
                    colDef = columDefinitions(col)
                    s = mLinesFromDataFile(row, col)
                    s = colDef.ConvertDataStringToDisplayFormat(s)
                    mLinesFromDataFile(row, col) = s
                Next
            Next
        End If
        ' Setting RowCount adds or removes rows at the end so the grid has exactly the file's row
        ' count; each remaining cell is then overwritten.
        mDataGridView.RowCount = mnDataFileLineCount

        For row = 0 To mnDataFileLineCount - 1
            For col = 0 To columDefinitions.Count - 1
                mDataGridView.Item(col, row).Value = mLinesFromDataFile(row, col)
                ResetCellColor(row, col)
            Next
            ' Each loaded row gets a fresh tag, so mapper IDs from before the load no longer match
            ' any row.
            SetTagForRow(row)
        Next

        Trace.WriteLine("CArray(" & ID & ") OnReadDataFromFileComplete is complete")
        mbReadingDataFile = False
    End Sub

    ''' <summary>
    ''' Clears all rows and any choices fed by a ValuesSource, then loads [Default] through the
    ''' normal two-phase reader. IsDirty is cleared again at the end because CellValueChanged sets
    ''' it while cells are loaded.
    ''' </summary>
    Public Overrides Sub ResetData()
        Dim CO As CArrayColumn

        CreateColumnsIfNecessary()
        IsDirty = False

        For Each CO In columDefinitions
            With CO
                If .ValuesSource <> "" Then
                    CO.Captions.Clear()
                    CO.Values.Clear()
                End If
            End With
        Next

        ' The flag is set around the clear so that CellValidating returns before it reads cell
        ' values or validates anything.
        mbSuppressCellValidating = True
        mDataGridView.RowCount = 0
        mbSuppressCellValidating = False

        If [Default] <> "" Then
            Dim cFileData As New CMultilineStringAsTextFile([Default])
            OnReadDataFromFile(cFileData)
            OnReadDataFromFileComplete()
        End If
        IsDirty = False
    End Sub

    ''' <summary>
    ''' Mirror of OnReadDataFromFile: writes the row count, then one line per non-button cell row by
    ''' row. Display text is converted back to data form. Option captions become their values, file
    ''' paths go through FilePathToDataLine, and dates become year,month,day without zero padding
    ''' (DateSerial(1900,1,1) gives "1900,1,1").
    ''' </summary>
    Protected Overrides Sub OnWriteDataToFile(ByVal file As CAbstractTextFile)
        CreateColumnsIfNecessary()

        ' EndEdit commits a cell still being edited so its text is included in the output.
        mDataGridView.EndEdit()
        UpdateEnumColumns()

        ' Str puts a leading space before the number, which Trim removes.
        file.AddLine(Trim(Str(mDataGridView.Rows.Count)))

        For i As Integer = 0 To mDataGridView.Rows.Count - 1
            For col As Integer = 0 To columDefinitions.Count - 1
                Dim sValue As String
                Dim colDef As CArrayColumn

                colDef = columDefinitions(col)
                sValue = DirectCast(mDataGridView.Item(col, i).Value, String)
                Select Case colDef.DataType
                    Case ArrayColumnDataTypeEnum.FloatingPointData
                        sValue = FormatDoubleForWriting(StrictCDbl(sValue))
                    Case ArrayColumnDataTypeEnum.IntegerData
                        sValue = FormatLongForWriting(StrictCInt(sValue))
                    Case ArrayColumnDataTypeEnum.OptionData
                        Dim bMatchFound As Boolean = False

                        For n As Integer = 0 To colDef.Captions.Count - 1
                            If sValue = colDef.Captions.Item(n) Then
                                sValue = colDef.Values.Item(n)
                                bMatchFound = True
                                Exit For
                            End If
                        Next
                        If Not bMatchFound Then
                            ' A blank option cell is accepted only when the array is disabled and
                            ' the column takes its choices from a ValuesSource; any other caption
                            ' not in the list goes to InternalError.
                            If sValue = "" And Not Enabled And colDef.ValuesSource <> "" Then
                                'Cell can legitimately be blank here
                            Else
                                InternalError("Enum column caption must be a valid selection")
                            End If
                        End If
                    Case ArrayColumnDataTypeEnum.FilePathData
                        sValue = CFilePathHelper.FilePathToDataLine(sValue)
                    Case ArrayColumnDataTypeEnum.FilePathBrowseButton
                        'do nothing!
                    Case ArrayColumnDataTypeEnum.StringData
                        'Other types of data need no special processing here.
                    Case ArrayColumnDataTypeEnum.DateData
                        Dim d As DateTime = CalendarCell.ParseFormattedString(sValue)

                        sValue = TrimStr(d.Year) & "," & TrimStr(d.Month) & "," & TrimStr(d.Day)

                    Case Else
                        InternalError("Unexpected colDef.DataType")
                End Select
                If colDef.DataType <> ArrayColumnDataTypeEnum.FilePathBrowseButton Then
                    file.AddLine(sValue)
                End If
                ' After writing, each cell goes back to the normal colours, which clears the
                ' unedited and error colouring.
                ResetCellColor(i, col)
            Next
        Next
    End Sub

    Public Overrides ReadOnly Property GetRowCount As Integer
        Get
            Return mDataGridView.Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns one cell as a typed object, using the same conversions as the writer. Numbers are
    ''' parsed strictly, an option gives its stored value rather than its caption, a browse button
    ''' gives "" and a date is parsed from the grid's display format.
    ''' </summary>
    Public Overrides Function Cell(ByVal Row As Integer, ByVal Col As Integer) As CCell

        Dim colDef As CArrayColumn = columDefinitions(Col)
        Dim CellValue As String = DirectCast(mDataGridView.Item(Col, Row).Value, String)
        Select Case colDef.DataType
            Case ArrayColumnDataTypeEnum.FloatingPointData
                Return New CDoubleCell(StrictCDbl(CellValue))

            Case ArrayColumnDataTypeEnum.IntegerData
                Return New CIntegerCell(StrictCInt(CellValue))

            Case ArrayColumnDataTypeEnum.OptionData
                Dim bMatchFound As Boolean = False

                For n As Integer = 0 To colDef.Captions.Count - 1
                    If CellValue = colDef.Captions.Item(n) Then
                        CellValue = colDef.Values.Item(n)
                        bMatchFound = True
                        Exit For
                    End If
                Next
                If Not bMatchFound Then
                    InternalError("Enum column caption must be a valid selection")
                End If
                Return New CStringCell(CellValue)

            Case ArrayColumnDataTypeEnum.FilePathData
                Return New CStringCell(CellValue)

            Case ArrayColumnDataTypeEnum.FilePathBrowseButton
                Return New CStringCell("")

            Case ArrayColumnDataTypeEnum.StringData
                Return New CStringCell(CellValue)

            Case ArrayColumnDataTypeEnum.DateData
                Dim d As DateTime = CalendarCell.ParseFormattedString(CellValue)

                Return New CDateCell(d)

            Case Else
                InternalError("Unexpected colDef.DataType")
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' A disabled array always passes. Otherwise the grid is checked column by column and stops at
    ''' the first failing cell, which becomes the current cell. The grid is returned in ctr so the
    ''' caller can focus it, and sMessage explains the problem.
    ''' </summary>
    Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As Control) As Boolean

        If Not Enabled Then Return True

        mDataGridView.EndEdit()
        UpdateEnumColumns()
        For col As Integer = 0 To columDefinitions.Count - 1
            For row As Integer = 0 To mDataGridView.Rows.Count - 1
                Dim sProposedNewCellContents As String
                sProposedNewCellContents = DirectCast(mDataGridView.Item(col, row).Value, String)
                If Not PossibleCellValueIsValid(sProposedNewCellContents, col, sMessage) Then

                    mDataGridView.CurrentCell = mDataGridView.Rows(row).Cells(col)
                    ctr = mDataGridView
                    Return False
                End If
            Next
        Next
        sMessage = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Overload for callers that need no normalized text; the formatted result is discarded.
    ''' </summary>
    Private Function PossibleCellValueIsValid(ByVal sProposedNewCellContents As String, _
                                              ByVal iCol As Integer, ByRef sMessage As String) As Boolean
        Dim discard As String = ""
        Return PossibleCellValueIsValid(sProposedNewCellContents, iCol, sMessage, discard)
    End Function

    ''' <summary>
    ''' Checks display text for column iCol. sFormattedNewCellContents starts as the input and
    ''' changes only for dates, which are rewritten in CalendarCell's format. Failure messages hold
    ''' the array caption, the column caption and the reason on separate lines.
    ''' </summary>
    Private Function PossibleCellValueIsValid(ByVal sProposedNewCellContents As String, _
                       ByVal iCol As Integer, ByRef sMessage As String, _
                       ByRef sFormattedNewCellContents As String) As Boolean
        sFormattedNewCellContents = sProposedNewCellContents

        Dim CO As CArrayColumn = columDefinitions(iCol)

        Dim sMinValue As String = Nothing
        Dim sMaxValue As String = Nothing
        Dim sDefault As String = Nothing

        ' Range bounds come from the column's Tag through ParseTag, and numeric range checking
        ' happens only when both bounds are non-empty.
        ParseTag(CO.Tag, sMinValue, sMaxValue, sDefault)

        Select Case CO.DataType
            Case ArrayColumnDataTypeEnum.FloatingPointData, ArrayColumnDataTypeEnum.IntegerData
                If Not IsNumeric(sProposedNewCellContents) Then
                    sMessage = Caption & vbNewLine & CO.Caption & vbNewLine & gRM().LoadResString(10606)
                    Return False
                End If
                If Len(sMinValue) > 0 And Len(sMaxValue) > 0 Then
                    Dim dMinValue As Double
                    Dim dMaxValue As Double
                    Dim nType As NumberTypeEnum
                    Dim sValue As String

                    dMinValue = StrictCDbl(sMinValue)
                    dMaxValue = StrictCDbl(sMaxValue)

                    nType = If(CO.DataType = ArrayColumnDataTypeEnum.IntegerData, NumberTypeEnum.nINTEGER, NumberTypeEnum.nDOUBLE)
                    ' ManualRangeCheck returns "" when the value is accepted; any other text is
                    ' shown as the reason.
                    sValue = ManualRangeCheck(sProposedNewCellContents, dMinValue, dMaxValue, True, nType)

                    If sValue <> "" Then
                        sMessage = Caption & vbNewLine & CO.Caption & vbNewLine & sValue
                        Return False
                    End If
                End If
            ' The text must equal one of the column's captions; the loop exits at the first match.
            Case ArrayColumnDataTypeEnum.OptionData
                Dim bMatchFound As Boolean = False

                For n As Integer = 0 To CO.Captions.Count - 1

                    If sProposedNewCellContents = CO.Captions.Item(n) Then
                        sProposedNewCellContents = CO.Values.Item(n)
                        bMatchFound = True
                        Exit For
                    End If
                Next
                If Not bMatchFound Then
                    sMessage = Caption & vbNewLine & CO.Caption & vbNewLine & gRM().LoadResString(10806)
                    Return False
                End If
            ' The grid's own date format is tried first, then DateTime.TryParse with the current
            ' culture. A date accepted either way is rewritten through FormatDate, so the grid
            ' holds one consistent format.
            Case ArrayColumnDataTypeEnum.DateData
                Dim d As DateTime
                If Not CalendarCell.TryParseFormattedString(sProposedNewCellContents, d) Then
                    'Fallback on using .NET parsing, to allow for user format variability.
                    If Not DateTime.TryParse(sProposedNewCellContents, d) Then
                        sMessage = Caption & vbNewLine & CO.Caption & vbNewLine & gRM().LoadResString(10807)
                        Return False
                    End If
                End If
                sFormattedNewCellContents = CalendarCell.FormatDate(d)
            Case ArrayColumnDataTypeEnum.FilePathData
                ' An empty path is accepted even when PathMustExist is set.
                If CO.PathMustExist And sProposedNewCellContents <> "" Then
                    If Not File.Exists(sProposedNewCellContents) Then
                        sMessage = Caption & vbNewLine & CO.Caption & vbNewLine & gRM().LoadResString(10609)
                        Return False
                    End If
                End If

            Case ArrayColumnDataTypeEnum.FilePathBrowseButton
                'The text boxes have already been checked, by the text box columns they are associated with.
            Case ArrayColumnDataTypeEnum.StringData
                ' A length check is needed here because pasted text does not pass through the text
                ' box's MaxInputLength limit.
                If Len(sProposedNewCellContents) > CO.MaxLength Then
                    sMessage = Caption & vbNewLine & CO.Caption & vbNewLine & gRM().LoadResString(10808)
                    Return False
                End If
            Case Else
                InternalError("Unexpected colDef.DataType")
        End Select
        sMessage = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Colours come from CurrentBackColor and CurrentForeColor, which read Enabled rather than
    ''' newEnabled, so they show the new state only if Enabled already holds it. Header visual
    ''' styles are turned off so that the header style colours take effect.
    ''' </summary>
    Protected Overrides Sub OnSetEnabled(ByVal newEnabled As Boolean)
        mDataGridView.Enabled = newEnabled
        mDataGridView.EnableHeadersVisualStyles = False

        Dim backColor As Color = CurrentBackColor()
        Dim foreColor As Color = CurrentForeColor()
        Dim headerBackColor As Color
        If newEnabled _
        Then headerBackColor = SystemColors.Control _
        Else headerBackColor = SystemColors.Control

        For Each gcol As DataGridViewColumn In mDataGridView.Columns
            gcol.HeaderCell.Style.BackColor = headerBackColor
            gcol.HeaderCell.Style.ForeColor = foreColor
        Next

        mDataGridView.RowsDefaultCellStyle.BackColor = backColor
        mDataGridView.ForeColor = foreColor
        ' nAFFECT also overwrites cells with error selection colours, and ResetAllCellColors then
        ' returns every cell to normal colours.
        SetSelectedCellColors(AffectErrorCellsEnum.nAFFECT)

        mlbl.Enabled = newEnabled
        mcmdAdd.Enabled = newEnabled
        mcmdDelete.Enabled = newEnabled
        If Not mcmdMapperButton Is Nothing Then mcmdMapperButton.Enabled = newEnabled
        mpopoutControl.Enabled = newEnabled

        ResetAllCellColors()
    End Sub



    Private Function CurrentForeColor() As Color
        Return If(Enabled, SystemColors.ControlText, SystemColors.GrayText)
    End Function

    Private Function CurrentBackColor() As Color
        Return If(Enabled, SystemColors.Window, SystemColors.Control)
    End Function

    ''' <summary>
    ''' The highlight colours appear only while the grid is focused and enabled; otherwise the
    ''' selection uses the normal cell colours and is not visible.
    ''' </summary>
    Private Function CurrentSelectionForeColor() As Color
        Dim formIsEnabled As Boolean = Enabled
        Dim formHasFocus As Boolean = mDataGridView.Focused

        If formHasFocus And formIsEnabled Then
            Return mHighlightSelectionForeColor
        Else
            Return CurrentForeColor()
        End If
    End Function

    Private Function CurrentSelectionBackColor() As Color
        Dim formIsEnabled As Boolean = Enabled
        Dim formHasFocus As Boolean = mDataGridView.Focused

        If formHasFocus And formIsEnabled Then
            Return mHighlightSelectionBackColor
        Else
            Return CurrentBackColor()
        End If
    End Function

    ''' <summary>
    ''' Sets the grid-wide and per-cell selection colours. A cell counts as an error cell when
    ''' either selection colour equals its error colour; with nDONT_AFFECT such cells keep their
    ''' colours.
    ''' </summary>
    Private Sub SetSelectedCellColors(ByVal nAffectErrorCells As AffectErrorCellsEnum)
        mDataGridView.RowsDefaultCellStyle.SelectionBackColor = Me.CurrentSelectionBackColor()
        mDataGridView.RowsDefaultCellStyle.SelectionForeColor = Me.CurrentSelectionForeColor()
        For row As Integer = 0 To mDataGridView.RowCount - 1
            For col As Integer = 0 To columDefinitions.Count - 1
                Dim cellHasErrors As Boolean = mDataGridView.Item(col, row).Style.SelectionBackColor = mErrorCellSelectionBackColor() _
                Or mDataGridView.Item(col, row).Style.SelectionForeColor = mErrorCellSelectionForeColor()
                If nAffectErrorCells = AffectErrorCellsEnum.nAFFECT Or (Not cellHasErrors) Then
                    mDataGridView.Item(col, row).Style.SelectionBackColor = Me.CurrentSelectionBackColor()
                    mDataGridView.Item(col, row).Style.SelectionForeColor = Me.CurrentSelectionForeColor()
                End If
            Next
        Next
    End Sub

    Public Overrides Function IsMapperLayer() As Boolean
        Return IsMappable
    End Function

    Protected Overrides Function GetMapperLayer_Worker() As SELTERAMapper.ILayer
        Return New CArrayMapperLayer(Me)
    End Function

    ''' <summary>
    ''' Returns without asking when the grid is empty. After confirmation all rows are removed and
    ''' ValuesSourceItemsDeleted is raised.
    ''' </summary>
    Private Sub DeleteAllRows_Prompt()
        If mDataGridView.RowCount = 0 Then Exit Sub
        If MsgBox(gRM().LoadResString(10809), MsgBoxStyle.OkCancel, Nothing) = MsgBoxResult.Cancel _
        Then Exit Sub
        IsDirty = True
        mDataGridView.RowCount = 0
        RaiseEvent ValuesSourceItemsDeleted()

    End Sub

    ''' <summary>
    ''' Copies the selection as grid clipboard content without header text. The clipboard can throw
    ''' ExternalException when it cannot be accessed, and that case is reported to the user.
    ''' </summary>
    Private Sub CopySelectedCellsToClipboard()
        Clipboard.Clear()
        UpdateEnumColumns()
        If mDataGridView.GetCellCount(DataGridViewElementStates.Selected) > 0 Then
            Try
                Clipboard.SetDataObject(mDataGridView.GetClipboardContent())
            Catch ex As Runtime.InteropServices.ExternalException
                MsgBox("The Clipboard could not be accessed. Please try again.", MsgBoxStyle.OkOnly, Nothing)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Pastes clipboard text as a block: lines split on CRLF, fields on tab. The block starts at
    ''' the current cell, or at 0,0 on an empty grid. Each field is validated, and invalid fields
    ''' get the column default and error colours. The grid grows when the block runs past the last
    ''' row.
    ''' </summary>
    Private Sub PasteRowsFromClipboard()
        UpdateEnumColumns()
        ' More than one selected cell is refused, because the block's start is taken from the
        ' current cell alone.
        If mDataGridView.GetCellCount(DataGridViewElementStates.Selected) > 1 Then
            MsgBox(gRM().LoadResString(10810), MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        End If

        Trace.WriteLine("PasteRowsFromClipboard: about to attempt paste")

        Try
            Dim nImportCount As Integer
            Dim clipBrd As String = Clipboard.GetText

            Dim data As String() = Split(clipBrd, vbCrLf)

            Dim nCellsSet As Integer = 0
            Dim nFirstDestRow As Integer
            Dim nFirstDestCol As Integer
            Dim nLastSourceRow As Integer

            ' An empty grid has no current cell, so the block starts at row 0, column 0.
            If mDataGridView.RowCount = 0 Then
                nFirstDestRow = 0
                nFirstDestCol = 0
            Else
                nFirstDestRow = mDataGridView.CurrentCell.RowIndex
                nFirstDestCol = mDataGridView.CurrentCell.ColumnIndex
            End If

            'Try to find out the range of values in the data on the clipboard -
            'this determines how many rows in the destination cells will need to be set.
            nLastSourceRow = LBound(data) - 1

            ' Source lines stop at the first empty one, so a trailing CRLF adds no row: "1<tab>2"
            ' CRLF "3<tab>4" CRLF splits into three entries, and nLastSourceRow becomes 1.
            For nSourceRow As Integer = LBound(data) To UBound(data)
                If data(nSourceRow).Length <= 0 Then Exit For
                nLastSourceRow = nSourceRow
            Next

            ' Nothing is pasted when the clipboard text is empty or starts with an empty line.
            If nLastSourceRow < LBound(data) Then Exit Sub

            nImportCount = 0
            Dim nOldNameSoleSelectedCell As String = ""
            Dim nNewNameSoleSelectedCell As String = ""
            ' Holds the number of source lines, that is the rows the block will fill.
            Dim nLastImportColCount As Integer = nLastSourceRow - LBound(data) + 1
            ' For example, with 5 rows, a current row of 3 and 3 lines, 3 + 3 = 6 > 4, so RowCount
            ' becomes 6. When the block fits exactly (3 + 2 = 5 > 4), RowCount is set to its
            ' current value and no defaults are needed.
            If nFirstDestRow + nLastImportColCount > mDataGridView.RowCount - 1 Then
                'Expand data grid to needed size to fit data
                Dim nPreviousRowCount As Integer = mDataGridView.RowCount
                ' The whole paste is abandoned, and nothing is written, when the block would need
                ' more than MaxEntries rows.
                If nFirstDestRow + nLastImportColCount > MaxEntries Then
                    MsgBox(gRM().ExpandTranslation(10811, TrimStr(MaxEntries)), MsgBoxStyle.OkOnly, Nothing)
                    Exit Sub
                End If
                mDataGridView.RowCount = nFirstDestRow + nLastImportColCount

                'Set defaults for new cells - do it for every column, not just needed ones
                For row As Integer = nPreviousRowCount To mDataGridView.RowCount - 1
                    For col As Integer = 0 To mDataGridView.ColumnCount - 1
                        SetCellToDefaultValue(row, col, DefaultValueReasonEnum.nNEW_ROW)
                    Next
                    SetTagForRow(row)
                Next
            End If

            For nSourceRow As Integer = LBound(data) To nLastSourceRow
                Dim ImportRowArray() As String = data(nSourceRow).Split(ControlChars.Tab)
                nImportCount = ImportRowArray.GetLength(0)
                For i As Integer = 0 To ImportRowArray.GetLength(0) - 1
                    Dim colDef As CArrayColumn
                    Dim newCol As Integer
                    Dim strProposedNewCellValue As String

                    'Work out new column for the current cell.
                    newCol = nFirstDestCol + i
                    ' Fields beyond the last grid column are dropped.
                    If newCol >= mDataGridView.ColumnCount Then Exit For

                    'Get the proposed new cell value from the clipboard
                    strProposedNewCellValue = ImportRowArray(i)

                    colDef = columDefinitions(newCol)
                    ' A field that lands on a browse-button column is consumed but replaced with
                    ' "", so the following fields still line up with their columns.
                    If colDef.DataType = ArrayColumnDataTypeEnum.FilePathBrowseButton Then
                        strProposedNewCellValue = ""
                    End If

                    'Try to set the new value into the cell
                    Dim sMessage As String = Nothing
                    Dim sFormattedProposedNewCellValue As String = ""
                    If PossibleCellValueIsValid(strProposedNewCellValue, newCol, sMessage, sFormattedProposedNewCellValue) Then
                        nNewNameSoleSelectedCell = sFormattedProposedNewCellValue
                        ' The old text is read before the cell is overwritten; after the loop
                        ' these two variables hold the last field processed, which is used for the
                        ' single-field rename event.
                        nOldNameSoleSelectedCell = DirectCast(mDataGridView.Item(newCol, nFirstDestRow).Value, String)

                        ' update the data in the grid, reset cell background colour
                        mDataGridView.Item(newCol, nFirstDestRow).Value = sFormattedProposedNewCellValue
                        ResetCellColor(nFirstDestRow, newCol)
                    Else
                        'Set cell to default value
                        SetCellToDefaultValue(nFirstDestRow, newCol, DefaultValueReasonEnum.nERROR)
                        nCellsSet = nCellsSet + 1
                    End If
                    IsDirty = True
                Next
                ' Each source line fills the next row, so after the loop this variable points past
                ' the block.
                nFirstDestRow = nFirstDestRow + 1
            Next
            If nCellsSet > 0 Then
                Trace.WriteLine("PasteRowsFromClipboard: paste was only partially successful; " & TrimStr(nCellsSet) & " cells could not be set")
                MessageBox.Show(String.Format(gRM().ExpandTranslation(10812, nCellsSet)))
            End If
            ' nImportCount is the field count of the last line, so only a one-field, one-line
            ' paste is reported as a rename.
            If nImportCount = 1 And nLastImportColCount = 1 Then
                RaiseEvent ValuesSourceItemRenamed(nFirstDestCol, nOldNameSoleSelectedCell, nNewNameSoleSelectedCell)
            Else
                RaiseEvent ValuesSourceItemsDeleted()
            End If

            Trace.WriteLine("PasteRowsFromClipboard: finished pasting")
        Catch ex As Exception
            Trace.WriteLine("PasteRowsFromClipboard: exception!" & vbNewLine & ex.ToString)
            MsgBox(gRM().LoadResString(10813), MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub


    ''' <summary>
    ''' Double-clicking a file path cell opens the browse dialog for that cell.
    ''' </summary>
    Private Sub mDataGridView_CellContentDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles mDataGridView.CellContentDoubleClick
        If e.RowIndex < 0 Or e.ColumnIndex < 0 Then Exit Sub
        Dim colDef As CArrayColumn = columDefinitions(e.ColumnIndex)

        If colDef.DataType <> ArrayColumnDataTypeEnum.FilePathData Then Exit Sub
        BrowseForFilePath(e.ColumnIndex, e.RowIndex)

    End Sub
    ''' <summary>
    ''' A browse-button cell browses for the file path column directly to its left.
    ''' </summary>
    Private Sub mDataGridView_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles mDataGridView.CellClick
        If e.RowIndex < 0 Or e.ColumnIndex < 0 Then Exit Sub
        Dim colDef As CArrayColumn = columDefinitions(e.ColumnIndex)

        If colDef.DataType <> ArrayColumnDataTypeEnum.FilePathBrowseButton Then Exit Sub
        BrowseForFilePath(e.ColumnIndex - 1, e.RowIndex)
    End Sub

    ''' <summary>
    ''' Shows the open dialog with the column's filter and the current path. Cancelling leaves the
    ''' cell unchanged; otherwise the chosen path is stored, the cell recoloured and the array
    ''' marked dirty.
    ''' </summary>
    Private Sub BrowseForFilePath(ByVal iColumnIndex As Integer, ByVal iRowIndex As Integer)
        Dim bOK As Boolean
        Dim sResult As String
        Dim sCurrentValue As String
        Dim colDef As CArrayColumn = columDefinitions(iColumnIndex)

        If colDef.DataType <> ArrayColumnDataTypeEnum.FilePathData Then Exit Sub

        sResult = Nothing
        sCurrentValue = DirectCast(mDataGridView.Item(iColumnIndex, iRowIndex).Value, String)

        OpenDialog(sResult, bOK, colDef.Filter, sCurrentValue)
        If Not bOK Then Exit Sub

        mDataGridView.Item(iColumnIndex, iRowIndex).Value = sResult
        ResetCellColor(iRowIndex, iColumnIndex)
        mDataGridView.Refresh()

        IsDirty = True
    End Sub

    ''' <summary>
    ''' Stores the cell's value before the edit for CellValidated, then validates the edited text.
    ''' On failure the warning is shown and e.Cancel keeps the user in the cell.
    ''' </summary>
    Private Sub mDataGridView_CellValidating(ByVal sender As Object, _
                                             ByVal e As DataGridViewCellValidatingEventArgs) _
    Handles mDataGridView.CellValidating
        Trace.WriteLine("CArray.mDataGridView_CellValidating")
        If mbSuppressCellValidating Then
            Trace.WriteLine("CArray.mDataGridView_CellValidating has been suppressed.")
            Return
        End If

        mPreviousValueColIndex = e.ColumnIndex
        mPreviousValueRowIndex = e.RowIndex
        msPreviousValue = DirectCast(mDataGridView.Item(e.ColumnIndex, e.RowIndex).Value, String)

        Dim sProposedNewCellContents As String = e.FormattedValue.ToString()
        Dim colDef As CArrayColumn = columDefinitions(e.ColumnIndex)
        ' Clicking a browse button moves focus out of the path cell and validates it; the cursor
        ' position tells whether that click hit the button on the same row.
        If colDef.DataType = ArrayColumnDataTypeEnum.FilePathData Then
            Dim pt As Point = mDataGridView.PointToClient(Cursor.Position)
            Dim hti As DataGridView.HitTestInfo = mDataGridView.HitTest(pt.X, pt.Y)
            If hti.Type = DataGridViewHitTestType.Cell Then
                Dim browseColDef As CArrayColumn = columDefinitions(hti.ColumnIndex)
                If browseColDef.DataType = ArrayColumnDataTypeEnum.FilePathBrowseButton _
                AndAlso hti.RowIndex = e.RowIndex _
                Then
                    'The validation event has fired because the user clicked on the
                    'browse button. If we cause the validating event to complain
                    'about the current text box content, the text in the Array stays
                    'unchanged, rather than reflecting the browse-dialog value the user
                    'expects to be selecting.
                    Trace.WriteLine("CArray.mDataGridView_CellValidating not validating file path when browse button clicked.")
                    Exit Sub
                End If
            End If
        End If


        Dim sMessage As String = Nothing
        If Not PossibleCellValueIsValid(sProposedNewCellContents, e.ColumnIndex, sMessage) Then
            Trace.WriteLine("CArray.mDataGridView_CellValidating: reporting validation warning")
            ReportInvalidValueFromValidatingEvent(sMessage)
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Any value change, including programmatic loads, clears the unedited and error colours and
    ''' marks the array dirty.
    ''' </summary>
    Private Sub mDataGridView_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles mDataGridView.CellValueChanged
        ResetCellColor(e.RowIndex, e.ColumnIndex)
        IsDirty = True
    End Sub

    ''' <summary>
    ''' The grid's Tag follows the current column's tag, and EditingControlShowing copies it to the
    ''' editing control. CurrentCellAddress.X is -1 when there is no current cell.
    ''' </summary>
    Private Sub mDataGridView_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mDataGridView.CurrentCellChanged
        Dim iColIndex As Integer = mDataGridView.CurrentCellAddress.X

        If iColIndex <> -1 _
        Then mDataGridView.Tag = columDefinitions(iColIndex).Tag
    End Sub

    Private Sub mDataGridView_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mDataGridView.CurrentCellDirtyStateChanged
        If Not mDataGridView.IsCurrentCellDirty Then Exit Sub
        IsDirty = True
    End Sub

    ''' <summary>
    ''' File path text boxes suggest completions from the file system.
    ''' </summary>
    Private Sub mDataGridView_EditingControlShowing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles mDataGridView.EditingControlShowing
        e.Control.Tag = mDataGridView.Tag
        If columDefinitions(mDataGridView.CurrentCell.ColumnIndex).DataType = ArrayColumnDataTypeEnum.FilePathData _
        AndAlso TypeOf e.Control Is TextBox _
        Then
            With CType(e.Control, TextBox)
                .AutoCompleteMode = AutoCompleteMode.Suggest
                .AutoCompleteSource = AutoCompleteSource.FileSystem
            End With
        End If
    End Sub

    ''' <summary>
    ''' Ctrl+C or Ctrl+Insert copies; Ctrl+V or Shift+Insert pastes, but only on an empty grid or
    ''' when a cell is selected.
    ''' </summary>
    Private Sub mDataGridView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles mDataGridView.KeyDown
        If (e.KeyCode And Keys.KeyCode) = Keys.C And e.Control _
        OrElse (e.KeyCode And Keys.KeyCode) = Keys.Insert And e.Control _
        Then
            CopySelectedCellsToClipboard()
        End If
        If (e.KeyCode And Keys.KeyCode) = Keys.V And e.Control _
        OrElse (e.KeyCode And Keys.KeyCode) = Keys.Insert And e.Shift _
        Then
            Dim selectedCellCount As Integer = mDataGridView.GetCellCount(DataGridViewElementStates.Selected)
            If mDataGridView.RowCount = 0 Or selectedCellCount > 0 _
            Then
                PasteRowsFromClipboard()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a new context menu on each right click. Copy needs a selection. Paste needs an empty
    ''' grid, or a selection plus a click on a row (HitTest gives -1 for headers and empty space).
    ''' </summary>
    Private Sub mDataGridView_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mDataGridView.MouseClick
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim nCells As Integer = mDataGridView.GetCellCount(DataGridViewElementStates.Selected)
            Dim nRowHit As Integer = mDataGridView.HitTest(e.X, e.Y).RowIndex
            Dim m As ContextMenu = New ContextMenu

            Dim n As MenuItem
            Dim q As MenuItem

            n = New MenuItem(gRM().LoadResString(10603))
            n.Enabled = (nCells > 0)
            AddHandler n.Click, Sub() CopySelectedCellsToClipboard()
            m.MenuItems.Add(n)

            q = New MenuItem(gRM().LoadResString(10604))
            q.Enabled = (mDataGridView.RowCount = 0) Or (nCells > 0 And nRowHit >= 0)
            AddHandler q.Click, Sub() PasteRowsFromClipboard()
            m.MenuItems.Add(q)

            ' Distinct row indices of the selected cells, in selection order; both the mapper item
            ' and the option submenus use this list.
            Dim lstSelectedRows As New List(Of Integer)
            For iSelectedCell As Integer = 0 To nCells - 1
                Dim r As Integer = mDataGridView.SelectedCells(iSelectedCell).RowIndex
                If Not lstSelectedRows.Contains(r) Then lstSelectedRows.Add(r)
            Next

            ' The map item is hidden in full screen and enabled only when exactly one distinct row
            ' is selected.
            If IsMappable And ShowRightClickMapper And Not IsFullScreen Then
                m.MenuItems.Add(New MenuItem("-"))
                Dim r1 As New MenuItem(Me.RightClickMapperCaption)
                r1.Enabled = lstSelectedRows.Count = 1
                ' The row's ID is copied into a local for each menu build, so the handler shows
                ' the row that was right-clicked for this menu.
                If r1.Enabled Then
                    'Need to take explicit copy of item ID for which
                    'right click was performed, else when user finally clicks the
                    'menu choice, they'll see the result for the item ID which
                    'was latest right-clicked on.
                    Dim itemID As String = GetMapperIDFromRowNumber(lstSelectedRows(0))
                    AddHandler r1.Click, Sub() ViewSelectedRowInMap(itemID)
                End If
                m.MenuItems.Add(r1)
            End If

            ' Each option column gets a submenu with one item per caption, and choosing one writes
            ' that caption into that column for every selected row.
            If nCells > 0 _
            And columDefinitions.Exists(Function(x As CArrayColumn) x.DataType = ArrayColumnDataTypeEnum.OptionData) _
            Then
                UpdateEnumColumns()
                m.MenuItems.Add(New MenuItem("-"))
                For Each col As CArrayColumn In columDefinitions
                    If col.DataType = ArrayColumnDataTypeEnum.OptionData Then
                        Dim mnuText As String
                        Dim mnuItem As MenuItem
                        mnuText = gRM().ExpandTranslation(10614, col.Caption)
                        mnuItem = New MenuItem(mnuText)
                        m.MenuItems.Add(mnuItem)

                        For Each c1 As String In col.Captions
                            Dim c3 As New MenuItem(c1)
                            mnuItem.MenuItems.Add(c3)
                            ' Copies made inside the loop give each lambda its own caption and
                            ' column instead of the loop variable's last value.
                            Dim sCaptionToUse As String = c1
                            Dim iDestCol As Integer = col.ColumnIndex
                            AddHandler c3.Click, Sub() RightClickSetColumnHandler(lstSelectedRows, iDestCol, sCaptionToUse)
                        Next
                    End If
                Next
            End If

            m.MenuItems.Add(New MenuItem("-"))
            Dim cDeleteAll As New MenuItem(gRM().LoadResString(10605))
            AddHandler cDeleteAll.Click, Sub() DeleteAllRows_Prompt()
            m.MenuItems.Add(cDeleteAll)
            ' The full-screen item is left out while already in full screen.
            If Not IsFullScreen Then
                m.MenuItems.Add(New MenuItem("-"))
                Dim fullScreenMenuItem As New MenuItem(gRM().LoadResString(10814))
                AddHandler fullScreenMenuItem.Click, Sub() GoFullScreen()
                m.MenuItems.Add(fullScreenMenuItem)
            End If

            m.Show(mDataGridView, New Point(e.X, e.Y))
        End If
    End Sub
    ''' <summary>
    ''' Writes the caption straight into each row's cell, without PossibleCellValueIsValid; the
    ''' captions come from the column's own choice list.
    ''' </summary>
    Private Sub RightClickSetColumnHandler(ByVal lstRows As List(Of Integer), _
                                           ByVal iDestCol As Integer, _
                                           ByVal sCaptionToUse As String)
        Dim iRow As Integer
        For Each iRow In lstRows
            mDataGridView.Item(iDestCol, iRow).Value = sCaptionToUse
            ResetCellColor(iRow, iDestCol)
        Next
        IsDirty = True
    End Sub

    Private Sub ViewSelectedRowInMap(ByVal sMapperItemID As String)
        gMainForm.ShowMapperLayer(MapperLayerType, sMapperItemID)
    End Sub

    ''' <summary>
    ''' Moves the label, buttons and grid into a new modal form sized like the main form, and moves
    ''' them back when it closes. The original locations and anchor are saved first so the closing
    ''' handler can restore them. ShowDialog blocks until the form closes, after which the
    ''' placeholder and form are disposed.
    ''' </summary>
    Private Sub GoFullScreen()

        Dim frm As New Form
        Dim cmd As New Button
        frm.FormBorderStyle = FormBorderStyle.Sizable
        frm.Font = gMainForm.Font
        frm.Width = gMainForm.Width
        frm.Height = gMainForm.Height
        frm.MinimizeBox = False
        frm.ControlBox = False
        frm.MinimumSize = gMainForm.MinimumSize
        AddHandler frm.Shown, Sub()
                                  frm.Top = gMainForm.Top
                                  frm.Left = gMainForm.Left
                                  IsFullScreen = True
                              End Sub
        frm.Text = gRM().LoadResString(10814)

        Dim grdLoc As Point = mDataGridView.Location
        Dim grdSize As Size = mDataGridView.Size
        Dim grdAnchor As AnchorStyles = mDataGridView.Anchor
        Dim lblLoc As Point = mlbl.Location
        Dim buttonAddLoc As Point = mcmdAdd.Location
        Dim buttonDeleteLoc As Point = mcmdDelete.Location
        Dim buttonShowMapLoc As Point
        If Not mcmdMapperButton Is Nothing Then
            buttonShowMapLoc = mcmdMapperButton.Location
        End If
        ' A PictureBox covers the area the moved controls leave empty in the original parent, from
        ' the top of the label or buttons down to the bottom of the grid.
        Dim cFirstBackground As New PictureBox
        cFirstBackground.Parent = mDataGridView.Parent
        cFirstBackground.Top = Math.Min(mlbl.Top, mcmdAdd.Top)
        cFirstBackground.Left = mDataGridView.Left
        cFirstBackground.Height = mDataGridView.Height + (mDataGridView.Top - cFirstBackground.Top)
        cFirstBackground.Width = mDataGridView.Width

        With cmd
            .Size = mcmdAdd.Size
            .Text = gRM().LoadResString(9)
            .Anchor = AnchorStyles.Right Or AnchorStyles.Top
        End With

        Dim nTop As Integer = 5
        Dim cOriginalParent As Control = mDataGridView.Parent

        mlbl.Parent = frm
        mlbl.Top = nTop
        mlbl.Left = 0
        nTop = nTop + mlbl.Height + 5

        mcmdAdd.Parent = frm
        mcmdAdd.Top = nTop
        mcmdAdd.Left = 5

        mcmdDelete.Parent = frm
        mcmdDelete.Top = nTop
        mcmdDelete.Left = mcmdAdd.Left + mcmdAdd.Width + 5

        cmd.Parent = frm
        cmd.Top = nTop
        cmd.Left = frm.ClientRectangle.Width - cmd.Width - 10

        If Not mcmdMapperButton Is Nothing Then
            mcmdMapperButton.Parent = frm
            mcmdMapperButton.Top = nTop
            mcmdMapperButton.Left = cmd.Left - 5 - mcmdMapperButton.Width
            ' The mapper button moves with the others but stays hidden in full screen; FormClosed
            ' shows it again.
            mcmdMapperButton.Visible = False
        End If

        ' Mnemonic keys are always on in the full-screen form; the closing handler restores the
        ' section's setting.
        mcmdAdd.EnableMnemonicKeys()
        mcmdDelete.EnableMnemonicKeys()

        nTop = nTop + mcmdAdd.Height + 5

        mDataGridView.Parent = frm
        mDataGridView.Top = nTop
        mDataGridView.Left = 0
        mDataGridView.Width = frm.ClientRectangle.Width

        mDataGridView.Height = frm.ClientRectangle.Height - mDataGridView.Top
        mDataGridView.Anchor = AnchorStyles.Bottom _
            Or AnchorStyles.Left _
            Or AnchorStyles.Right _
            Or AnchorStyles.Top

        AddHandler cmd.Click, Sub() frm.Close()
        ' After closing, a one-shot timer focuses the grid after a delay read from the INI file
        ' (default 10 ms). SynchronizingObject makes Elapsed run on the grid's UI thread, and
        ' AutoReset False makes it fire once. This runs only when a mapper button exists.
        AddHandler frm.FormClosed, Sub()
                                       If Not mcmdMapperButton Is Nothing Then
                                           mcmdMapperButton.Visible = True
                                           Dim d As Integer = ReadWriteINIInteger("MapperQUAD", "ArrayReparentingFocusDelayMS", 10, "")
                                           Dim t As New Timers.Timer(d)
                                           t.SynchronizingObject = mDataGridView
                                           AddHandler t.Elapsed, Sub()
                                                                     Trace.WriteLine("Wait for reparenting to complete, before setting focus to the Array")
                                                                     mDataGridView.Focus()
                                                                 End Sub
                                           t.AutoReset = False
                                           t.Enabled = True
                                       End If
                                   End Sub
        ' EndEdit commits any edit before the grid changes parent. Every control then returns to
        ' the original parent with its saved position, the placeholder is removed and the controls
        ' are brought in front.
        AddHandler frm.FormClosing, Sub()
                                        mDataGridView.EndEdit()
                                        mDataGridView.Parent = cOriginalParent
                                        mcmdAdd.Parent = cOriginalParent
                                        mcmdDelete.Parent = cOriginalParent
                                        If Not mcmdMapperButton Is Nothing Then
                                            mcmdMapperButton.Parent = cOriginalParent
                                        End If
                                        mlbl.Parent = cOriginalParent
                                        mDataGridView.Location = grdLoc
                                        mDataGridView.Size = grdSize
                                        mDataGridView.Anchor = grdAnchor
                                        mlbl.Location = lblLoc
                                        mcmdAdd.Location = buttonAddLoc
                                        mcmdDelete.Location = buttonDeleteLoc
                                        If Not mcmdMapperButton Is Nothing Then
                                            mcmdMapperButton.Location = buttonShowMapLoc
                                        End If
                                        cFirstBackground.Parent = Nothing
                                        mlbl.BringToFront()
                                        mcmdAdd.BringToFront()
                                        mcmdDelete.BringToFront()
                                        If Not mcmdMapperButton Is Nothing Then mcmdMapperButton.BringToFront()
                                        mDataGridView.BringToFront()
                                        DisableMnemonicKeysIfNecessary()
                                        IsFullScreen = False
                                    End Sub
        mfrmModalGridEditing = frm
        frm.ShowDialog(gMainForm)
        cFirstBackground.Dispose()
        frm.Dispose()
    End Sub
    ''' <summary>
    ''' Returns a zero handle when not in full screen.
    ''' </summary>
    Friend Function FullScreenWindowHandle() As IntPtr
        If IsFullScreen _
        Then Return mfrmModalGridEditing.Handle _
        Else Return New IntPtr
    End Function

    Private Sub mpopoutControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mpopoutControl.Click
        If Not Enabled Then Exit Sub
        If IsFullScreen Then Exit Sub
        GoFullScreen()
    End Sub

    ''' <summary>
    ''' The browse tooltip is set on button cells each time they are formatted.
    ''' </summary>
    Private Sub mDataGridView_CellFormatting(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) Handles mDataGridView.CellFormatting
        If e.ColumnIndex < 0 Or e.RowIndex < 0 Then Exit Sub
        Dim colDef As CArrayColumn = columDefinitions(e.ColumnIndex)

        'Set tooltip text for browse button
        If colDef.DataType = ArrayColumnDataTypeEnum.FilePathBrowseButton _
        Then mDataGridView.Rows(e.RowIndex).Cells(e.ColumnIndex).ToolTipText = colDef.BrowseTooltip
    End Sub

    ''' <summary>
    ''' Opens the array's mapper layer with no item selected.
    ''' </summary>
    Private Sub mcmdMapperButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mcmdMapperButton.Click
        gMainForm.ShowMapperLayer(MapperLayerType, "")
    End Sub

    Private Sub mcmdAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mcmdAdd.Click
        Dim sWarning As String = ""
        AttemptAdd(sWarning)
        If sWarning = "" Then Exit Sub
        MsgBox(sWarning, MsgBoxStyle.OkOnly, Nothing)
    End Sub

    ''' <summary>
    ''' Appends a row with default values and a fresh tag, selects its first cell and returns its
    ''' index. At MaxEntries rows it returns -1 and fills sWarning instead; with the default of
    ''' 10000, the 10001st row is refused.
    ''' </summary>
    Public Function AttemptAdd(ByRef sWarning As String) As Integer
        'Adds a new empty row to the array data
        mDataGridView.EndEdit()

        If mDataGridView.RowCount >= MaxEntries Then
            sWarning = gRM().ExpandTranslation(10811, TrimStr(MaxEntries))
            Return -1
        End If

        mDataGridView.RowCount += 1
        Dim newRowIndex As Integer = mDataGridView.RowCount - 1

        SetTagForRow(newRowIndex)

        For col As Integer = 0 To columDefinitions.Count - 1
            SetCellToDefaultValue(newRowIndex, col, DefaultValueReasonEnum.nNEW_ROW)
        Next

        ' The grid is focused before its current cell is set, so the new row is ready for typing.
        SafeSetFocus(mDataGridView, False)
        mDataGridView.CurrentCell = mDataGridView.Rows(newRowIndex).Cells(0)
        IsDirty = True
        sWarning = ""
        AttemptAdd = newRowIndex
    End Function

    ''' <summary>
    ''' Gives a row the next counter value; after Int64.MaxValue the counter wraps to 0. Tags are
    ''' unique until that wrap.
    ''' </summary>
    Private Sub SetTagForRow(ByVal iRow As Integer)
        If mlTagCounter = Int64.MaxValue Then
            mlTagCounter = 0
        Else
            mlTagCounter += 1
        End If
        mDataGridView.Rows(iRow).Tag = mlTagCounter
    End Sub

    ''' <summary>
    ''' A mapper ID is the tag in decimal text; Trim removes the leading space Str adds, so tag 7
    ''' gives "7".
    ''' </summary>
    Friend Function GetMapperIDFromRowNumber(ByVal iRow As Integer) As String
        GetMapperIDFromRowNumber = Trim(Str(DirectCast(mDataGridView.Rows(iRow).Tag, Int64)))
    End Function

    ''' <summary>
    ''' Linear search for the row whose tag equals the parsed ID, returning -1 when there is none.
    ''' Convert.ToInt64 throws on text that is not a whole number.
    ''' </summary>
    Friend Function GetRowNumberFromMapperID(ByVal sID As String) As Integer
        Dim i As Int64 = Convert.ToInt64(sID, CultureInfo.InvariantCulture)
        For row As Integer = 0 To mDataGridView.RowCount - 1
            If i = DirectCast(mDataGridView.Rows(row).Tag, Int64) Then
                Return row
            End If
        Next
        Return -1

    End Function

    ''' <summary>
    ''' Removes every row that has at least one selected cell. The rows go in descending order, so
    ''' that removing one does not shift rows still to be removed: rows 1 and 3 are removed as 3,
    ''' then 1.
    ''' </summary>
    Private Sub mcmdDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mcmdDelete.Click

        'Delete all rows that have a selected cell
        mDataGridView.EndEdit()
        If mDataGridView.SelectedCells.Count = 0 Then Exit Sub

        Dim rowsToDelete As New List(Of Integer)
        For Each cell As DataGridViewCell In mDataGridView.SelectedCells
            If Not rowsToDelete.Contains(cell.RowIndex) _
            Then rowsToDelete.Add(cell.RowIndex)
        Next

        rowsToDelete = rowsToDelete.OrderByDescending(Function(rowIndex) rowIndex).ToList

        For Each rowIndex As Integer In rowsToDelete
            mDataGridView.Rows.RemoveAt(rowIndex)
        Next

        RaiseEvent ValuesSourceItemsDeleted()
        IsDirty = True
    End Sub
    ''' <summary>
    ''' Removes one row and always returns True; RemoveAt throws for an index outside the row range.
    ''' </summary>
    Public Function AttemptDelete(ByVal iRow As Integer, ByRef sWarning As String) As Boolean
        'Remove this row from the grid data
        mDataGridView.EndEdit()
        mDataGridView.Rows.RemoveAt(iRow)
        RaiseEvent ValuesSourceItemsDeleted()
        IsDirty = True
        sWarning = ""
        Return True
    End Function

    ''' <summary>
    ''' Writes the column's default, adjusted to suit its type, into one cell and paints it with the
    ''' unedited fore colour. nERROR adds the error back and selection colours; otherwise the normal
    ''' colours for the current state are used.
    ''' </summary>
    Private Sub SetCellToDefaultValue(ByVal iRow As Integer, ByVal iCol As Integer, ByVal nReason As DefaultValueReasonEnum)
        Dim colDef As CArrayColumn = columDefinitions(iCol)
        Dim sDefault As String = colDef.Default

        'Must ensure no 'Default' values are unsuitable/illegal and if so, override them with suitable defaults.
        Select Case colDef.DataType
            Case ArrayColumnDataTypeEnum.FloatingPointData
                ' Val reads the leading number and Format with an empty format gives general text:
                ' "2.50" gives "2.5", and a missing default gives "0".
                If sDefault = "" Then sDefault = "0"
                sDefault = Format(Val(sDefault), "")
            Case ArrayColumnDataTypeEnum.IntegerData
                If sDefault = "" Then sDefault = "0"
                ' Int rounds down, so "3.7" gives "3" and "-3.7" gives "-4".
                sDefault = Format(Int(Val(sDefault)), "")
            Case ArrayColumnDataTypeEnum.OptionData
                ' For a fixed choice list, the default is matched case-insensitively against the
                ' stored values and the matching caption is written. An empty default takes the
                ' first value. A default matching no value goes to InternalError.
                If colDef.ValuesSource = "" Then
                    Dim bMatchFound As Boolean

                    If sDefault = "" Then sDefault = colDef.Values.Item(0)
                    bMatchFound = False
                    For i As Integer = 0 To colDef.Captions.Count - 1
                        If UCase(Trim(sDefault)) = UCase(colDef.Values.Item(i)) Then
                            sDefault = colDef.Captions.Item(i)
                            bMatchFound = True
                            Exit For
                        End If
                    Next
                    If Not bMatchFound Then
                        InternalError("Incorrect value for enum column '" & colDef.Caption & "'")
                    End If
                Else
                    ' Choices fed by a ValuesSource are refreshed first; the first entry in Values
                    ' is used when there is one, otherwise the column default stays.
                    UpdateEnumColumns()
                    If colDef.Values.Count > 0 Then sDefault = colDef.Values.Item(0)
                End If
            Case ArrayColumnDataTypeEnum.FilePathData
                ' A file path default is stored in data-line form, so it is converted back to a
                ' path, and its install directory is substituted by ReplaceInstallDir.
                If sDefault <> "" Then
                    'Data will be in CFilePathHelper.FilePathToDataLine format
                    sDefault = CFilePathHelper.ExtractPathFromDataFileLine(sDefault, ID & "(" & iCol & ")")
                    sDefault = ReplaceInstallDir(sDefault)
                End If
            Case ArrayColumnDataTypeEnum.FilePathBrowseButton
                sDefault = ""
            Case ArrayColumnDataTypeEnum.StringData
                ' An overlong default is cut to MaxLength and traced, so the cell never holds more
                ' than the column allows.
                If Len(sDefault) > colDef.MaxLength Then
                    Trace.WriteLine("Default value for string column '" & colDef.Caption & "' is too long.")
                    sDefault = Left(sDefault, colDef.MaxLength)
                End If
            Case ArrayColumnDataTypeEnum.DateData
                Dim d As DateTime
                If sDefault <> "" Then
                    'Default value in syntax file (or just set during programmed default resetting)
                    'is a triplet - year, month, day.
                    Dim a() As String
                    ' The default must be exactly three comma-separated numbers, year then month
                    ' then day, such as "1900,1,1"; any other count throws. An empty default gives
                    ' 1900-01-01.
                    a = Split(sDefault, ",")
                    If UBound(a) <> 2 _
                    Then Throw New Exception("Expected three values in Default for DateColumn" & ErrorMessageHint())
                    d = DateSerial(CInt(Val(a(0))), CInt(Val(a(1))), CInt(Val(a(2))))
                Else
                    d = DateSerial(1900, 1, 1)
                End If
                sDefault = CalendarCell.FormatDate(d)

            Case Else
                InternalError("Unexpected colDef.DataType")
        End Select


        mDataGridView.Item(iCol, iRow).Value = sDefault
        mDataGridView.Item(iCol, iRow).Style.ForeColor = mUneditedCellForeColor()
        If nReason = DefaultValueReasonEnum.nERROR _
            Then mDataGridView.Item(iCol, iRow).Style.BackColor = mErrorCellBackColor() _
            Else mDataGridView.Item(iCol, iRow).Style.BackColor = CurrentBackColor()
        If nReason = DefaultValueReasonEnum.nERROR _
        Then
            mDataGridView.Item(iCol, iRow).Style.SelectionBackColor = mErrorCellSelectionBackColor()
            mDataGridView.Item(iCol, iRow).Style.SelectionForeColor = mErrorCellSelectionForeColor()
        Else
            mDataGridView.Item(iCol, iRow).Style.SelectionBackColor = CurrentSelectionBackColor()
            mDataGridView.Item(iCol, iRow).Style.SelectionForeColor = CurrentSelectionForeColor()
        End If

    End Sub

    ''' <summary>
    ''' Returns every cell to the normal colours for the current enabled and focus state.
    ''' </summary>
    Private Sub ResetAllCellColors()
        For row As Integer = 0 To mDataGridView.RowCount - 1
            For col As Integer = 0 To columDefinitions.Count - 1
                Me.ResetCellColor(row, col)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Clears any unedited or error colouring from one cell by applying the normal colours for the
    ''' current state.
    ''' </summary>
    Friend Sub ResetCellColor(ByVal iRow As Integer, ByVal iCol As Integer)
        Dim foreColor As Color = CurrentForeColor()
        mDataGridView.Item(iCol, iRow).Style.ForeColor = foreColor
        mDataGridView.Item(iCol, iRow).Style.BackColor = CurrentBackColor()
        mDataGridView.Item(iCol, iRow).Style.SelectionBackColor = CurrentSelectionBackColor()
        mDataGridView.Item(iCol, iRow).Style.SelectionForeColor = CurrentSelectionForeColor()
    End Sub

    ''' <summary>
    ''' Static locals keep the INI value from the first call for the whole process and share it
    ''' across instances; blue is the default passed in. The three error-colour functions below work
    ''' the same way.
    ''' </summary>
    Private Shared Function mUneditedCellForeColor() As Color
        Static mbReadColors As Boolean
        Static cUneditedCellForeColor As Color
        If Not mbReadColors Then
            Dim iColorValue As Integer = ReadWriteINIInteger("Appearance", "UneditedCellColor", _
                                                             Color.Blue.ToArgb, "")
            cUneditedCellForeColor = Color.FromArgb(iColorValue)
            mbReadColors = True
        End If
        Return cUneditedCellForeColor
    End Function

    ''' <summary>
    ''' Error background from the INI file, light pink by default, read once and cached.
    ''' </summary>
    Private Shared Function mErrorCellBackColor() As Color
        Static mbReadErrorCellColor As Boolean
        Static cErrorCellBackColor As Color
        If Not mbReadErrorCellColor Then
            Dim iColorValue As Integer = ReadWriteINIInteger("Appearance", "ErrorCellBackColor", _
                                                             Color.LightPink.ToArgb, "")
            cErrorCellBackColor = Color.FromArgb(iColorValue)
            mbReadErrorCellColor = True
        End If
        Return cErrorCellBackColor
    End Function

    ''' <summary>
    ''' Selection background for error cells, dark red by default. SetSelectedCellColors compares
    ''' against this value to find error cells.
    ''' </summary>
    Private Shared Function mErrorCellSelectionBackColor() As Color
        Static mbReadErrorSelectionBackColor As Boolean
        Static cErrorCellSelectionBackColor As Color
        If Not mbReadErrorSelectionBackColor Then
            Dim iColorValue As Integer = ReadWriteINIInteger("Appearance", "ErrorCellSelectionBackColor", _
                                                             Color.DarkRed.ToArgb, "")
            cErrorCellSelectionBackColor = Color.FromArgb(iColorValue)
            mbReadErrorSelectionBackColor = True
        End If
        Return cErrorCellSelectionBackColor
    End Function

    ''' <summary>
    ''' Selection fore colour for error cells, white by default, also used to find error cells.
    ''' </summary>
    Private Shared Function mErrorCellSelectionForeColor() As Color
        Static mbReadErrorCellSelectionForeColor As Boolean
        Static cErrorCellSelectionForeColor As Color
        If Not mbReadErrorCellSelectionForeColor Then
            Dim iColorValue As Integer = ReadWriteINIInteger("Appearance", "ErrorCellSelectionForeColor", _
                                                             Color.White.ToArgb, "")
            cErrorCellSelectionForeColor = Color.FromArgb(iColorValue)
            mbReadErrorCellSelectionForeColor = True
        End If
        Return cErrorCellSelectionForeColor
    End Function

    ''' <summary>
    ''' Creates the grid columns and fills choice lists as soon as syntax reading is finished,
    ''' before any data is loaded.
    ''' </summary>
    Public Overrides Sub OnSyntaxFileReadComplete()
        'Called by framework when syntax file reading is complete.
        CreateColumnsIfNecessary()
        UpdateEnumColumns()
    End Sub

    ''' <summary>
    ''' Asks every column definition to refresh its choices; bShowMessages is passed on unchanged.
    ''' </summary>
    Private Sub UpdateEnumColumns(Optional ByVal bShowMessages As Boolean = False)

        For Each colDef As CArrayColumn In columDefinitions
            colDef.UpdateChoices(bShowMessages, "", "")
        Next

    End Sub

    ''' <summary>
    ''' Entering the grid refreshes choices with messages shown, but only while the grid is enabled.
    ''' </summary>
    Private Sub mDataGridView_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles mDataGridView.Enter
        If mDataGridView.Enabled Then UpdateEnumColumns(True)
    End Sub

    Private Sub mDataGridView_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mDataGridView.VisibleChanged
        'Needed when a distant Array is an enum column source, is visible at the same time
        'as the dependent array and they are not in the same panel (different syntax files).
        If mDataGridView.Enabled And mDataGridView.Visible Then UpdateEnumColumns()
    End Sub

    ''' <summary>
    ''' A focus change switches selection between highlight and plain colours while leaving error
    ''' cells as they are.
    ''' </summary>
    Private Sub mDataGridView_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles mDataGridView.GotFocus
        SetSelectedCellColors(AffectErrorCellsEnum.nDONT_AFFECT)
    End Sub

    Private Sub mDataGridView_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles mDataGridView.LostFocus
        SetSelectedCellColors(AffectErrorCellsEnum.nDONT_AFFECT)
    End Sub

    ''' <summary>
    ''' Browse-button cells are painted normally, then the open icon is drawn 4 pixels in and 2
    ''' pixels down. Handled stops the default painting.
    ''' </summary>
    Private Sub mDataGridView_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles mDataGridView.CellPainting
        If e.ColumnIndex < 0 Or e.RowIndex < 0 Then Exit Sub
        Dim colDef As CArrayColumn = columDefinitions(e.ColumnIndex)
        If colDef.DataType = ArrayColumnDataTypeEnum.FilePathBrowseButton Then
            e.Paint(e.CellBounds, DataGridViewPaintParts.All)
            Dim ico As Bitmap = My.Resources.OpenIcon
            e.Graphics.DrawImage(ico, e.CellBounds.Left + 4, e.CellBounds.Top + 2, ico.Width, ico.Height)
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Set by CellValidating and compared in CellValidated to detect a changed value.
    ''' </summary>
    Private mPreviousValueColIndex As Integer
    Private mPreviousValueRowIndex As Integer
    Private msPreviousValue As String
    ''' <summary>
    ''' Raises ValuesSourceItemRenamed only when the committed value differs from the value stored
    ''' by CellValidating. Nothing is raised if the validated cell is not the one CellValidating
    ''' last recorded.
    ''' </summary>
    Private Sub mDataGridView_CellValidated(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles mDataGridView.CellValidated
        If mPreviousValueColIndex <> e.ColumnIndex _
        Or mPreviousValueRowIndex <> e.RowIndex Then
            Trace.TraceWarning("mDataGridView_CellValidated: event fired for a different cell than the previous CellValidating event!!")
            Exit Sub
        End If

        Dim sNewValue As String = DirectCast(mDataGridView.Item(e.ColumnIndex, e.RowIndex).Value, String)
        If sNewValue <> msPreviousValue _
        Then RaiseEvent ValuesSourceItemRenamed(e.ColumnIndex, msPreviousValue, sNewValue)
    End Sub

End Class
