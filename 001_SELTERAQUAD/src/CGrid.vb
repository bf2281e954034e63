Option Strict On
Option Explicit On
Imports SELTERAMapper
Imports System.Windows.Forms

''' <summary>
''' A grid whose layout comes entirely from the syntax file. Each BEGIN ROW adds a row definition,
''' every row must hold the same number of cells, and each cell's data type decides how it is read,
''' written, validated and edited.
''' </summary>
Public Class CGrid
    Inherits CSectionMember
    Implements IParent

    ''' <summary>
    ''' Result of checking one proposed cell value. Both invalid kinds are handled identically by
    ''' the callers.
    ''' </summary>
    Private Enum CellValueValidityEnum
        Valid = 0
        Invalid_DoesNotCauseException   ' e.g. box has an empty string. All fine, but don't try to save the analysis yet.
        Invalid_DoesCauseException      ' setting current cell raises an exception, which we need to handle.
    End Enum

    Public Property Caption As String
    Public Property IsMappable As Boolean = False   ' set by syntax file
    Public Property ShowMapperButton As Boolean = True
    Public Property MapperButtonTag As String = Translations.gRM().LoadResString(10607)    ' tag to indicate which mappable-layer the button should display.
    Public Property MapperButtonTooltip As String = Translations.gRM().LoadResString(10608)
    Public Property MapperButtonIcon As String = "%MapperIcon%"

    Private mlbl As New Label
    Friend WithEvents mDataGridView As New DataGridView
    Private mHighlightSelectionBackColor As Color
    Private mHighlightSelectionForeColor As Color
    Private WithEvents mcmdMapperButton As Button = Nothing
    Private mobjGridMapperLayer As CGridMapperLayer = Nothing

    ' mbCreatedColumns. We create the columns on demand
    Private mbCreatedColumns As Boolean = False
    Private mbSuppressCellValidating As Boolean = False    ' used when setting grid to zero rows and back to 1 for every row.
    ''' <summary>
    ''' Stays -1 until OnSyntaxFileReadComplete. Any loop over columns before then runs zero times.
    ''' </summary>
    Friend mNumCols As Integer = -1    ' set in OnSyntaxFileReadComplete()
    Friend mRowDefs As New List(Of CGridRowDef)

    Public Function CreateChildObject(ByVal syntaxLine As String) As Object Implements SELTERA.QUAD.IParent.CreateChildObject
        ' Skips the five characters of "BEGIN" and ignores case, so "begin  row" yields "ROW".
        Dim sWord As String = Trim(UCase(Mid(syntaxLine, Len("BEGIN") + 1)))
        Select Case sWord
            Case "ROW"
                Dim rowDef = New CGridRowDef
                ' Zero-based: it is the index the row is about to take in mRowDefs.
                rowDef.RowNumber = mRowDefs.Count
                mRowDefs.Add(rowDef)
                Return rowDef
            Case Else
                Throw New Exception("Unrecognised child type in array syntax file entry: '" & sWord & "'" & ErrorMessageHint())
        End Select
    End Function

    ''' <summary>
    ''' Indices are grid row then column. Grid Item() calls take column first, so keep the order
    ''' straight when mixing the two.
    ''' </summary>
    Friend Function GetCellDef(ByVal iRow As Integer, ByVal iCol As Integer) As CGridCellDef
        Return mRowDefs(iRow).CellDefs(iCol)
    End Function

    Public Overrides Sub OnSyntaxFileReadComplete()
        ' All the cell-contents have now been set up, but the controls need to be created.

        mNumCols = mRowDefs(0).CellDefs.Count
        CreateColumnsIfNecessary()
        mDataGridView.RowCount = mRowDefs.Count

        For Each RowDef In mRowDefs
            If RowDef.CellDefs.Count <> mNumCols Then Throw New Exception("Syntax file error. All Grid rows must have the same number of cells" & ErrorMessageHint())
        Next

        If IsMappable Then
            ' Created only after all rows are known, since the layer is built from the grid's
            ' definitions.
            mobjGridMapperLayer = New CGridMapperLayer(Me)
        End If
    End Sub

    Private Sub CreateColumnsIfNecessary()
        If mbCreatedColumns Then Exit Sub

        ' Can't necessarily do this in Create as the Grid may be in a tabbed section (SSTabbedSection), in which case it won't have its size until that tab is selected, and it applies the AutoSize property.
        ' So just set up the number of columns.
        ' By definition, when all the cells are set, the column width of the column is just wide enough to fit the widest cell.
        ' The tag property is read from the cell, which we can get at from column and row #.
        mDataGridView.AllowUserToAddRows = False

        ' Minimum width follows the widest kind of data found anywhere in the column. File paths
        ' (200) win over strings (150), and anything else gets 80.
        For iCol = 0 To (mNumCols - 1)
            ' First work out what types of data are in this column, in order to set up the minimum width.
            Dim bContainsFileData As Boolean = False
            Dim bContainsStringData As Boolean = False
            For iRow = 0 To mRowDefs.Count - 1
                Select Case GetCellDef(iRow, iCol).DataType
                    Case GridCellDataTypeEnum.FilePathData
                        bContainsFileData = True
                    Case GridCellDataTypeEnum.StringData
                        bContainsStringData = True
                End Select
            Next

            Dim objDataGridViewTextBoxColumn As DataGridViewColumn = New DataGridViewTextBoxColumn
            If bContainsFileData = True Then
                objDataGridViewTextBoxColumn.MinimumWidth = 200
            ElseIf bContainsStringData = True Then
                objDataGridViewTextBoxColumn.MinimumWidth = 150
            Else
                objDataGridViewTextBoxColumn.MinimumWidth = 80
            End If
            objDataGridViewTextBoxColumn.FillWeight = 100
            objDataGridViewTextBoxColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCellsExceptHeader
            With objDataGridViewTextBoxColumn
                .HeaderText = ""
                ' Str adds a leading space for non-negative numbers, hence Trim. Column 3 becomes
                ' "Value3".
                .Name = "Value" & Trim(Str(iCol))
            End With
            objDataGridViewTextBoxColumn.SortMode = DataGridViewColumnSortMode.NotSortable
            mDataGridView.Columns.Add(objDataGridViewTextBoxColumn)
        Next iCol
        mbCreatedColumns = True
    End Sub

    Public Overrides Sub CreateControls(ByVal container As Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)
        If Me.Caption = "" Then
            ' With no caption, no label and no mapper button are created, so both stay Nothing and
            ' callers must check for that.
            mlbl = Nothing
        Else
            mlbl.AutoSize = True
            mlbl.Text = Me.Caption
            mlbl.Visible = True
            container.Controls.Add(mlbl)
            mlbl.Left = 5
            mlbl.Top = nTop
            If Me.IsMappable And Me.ShowMapperButton Then
                mcmdMapperButton = New Button
                container.Controls.Add(mcmdMapperButton)
                mcmdMapperButton.Height = 25
                mcmdMapperButton.Width = 30
                mcmdMapperButton.Top = nTop
                mcmdMapperButton.Left = mlbl.Left + mlbl.Width + 5
                mcmdMapperButton.Tag = Me.MapperButtonTag
                mcmdMapperButton.Text = ""
                mcmdMapperButton.Image = GetImageFromSyntaxFileIconString(MapperButtonIcon)
                ParentSection.SetTooltipForControl(mcmdMapperButton, MapperButtonTooltip)
                ' and possibly shift the label to centre it vertically relative to the mappermodelayer symbol
                If mlbl.Height < mcmdMapperButton.Height Then
                    ' Integer division centres the label on the button. A 13-pixel label beside
                    ' the 25-pixel button moves down 6.
                    mlbl.Top = nTop + (mcmdMapperButton.Height - mlbl.Height) \ 2
                End If
                ' For example, a label of 13 and a button of 25 advance nTop by 30.
                nTop += Math.Max(mlbl.Height, mcmdMapperButton.Height) + 5         '5=separation between controls
            Else
                nTop += mlbl.Height + 5
            End If
        End If

        container.Controls.Add(mDataGridView)
        mDataGridView.Top = nTop
        mDataGridView.Left = 5
        mDataGridView.Width = (container.Width - 10) - mDataGridView.Left
        mDataGridView.Anchor = AnchorStyles.Left Or AnchorStyles.Top
        mDataGridView.Top = nTop
        mDataGridView.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCellsExceptHeader
        mDataGridView.ClipboardCopyMode = DataGridViewClipboardCopyMode.Disable
        mDataGridView.AllowUserToDeleteRows = False
        mDataGridView.AllowUserToOrderColumns = False
        mDataGridView.AllowUserToResizeRows = False
        mDataGridView.AllowUserToResizeColumns = False

        mDataGridView.ColumnHeadersVisible = False    ' don't set up columns. However, don't do the striped rows, as this lets the user know the scroll to access other parts of the table.
        mDataGridView.RowHeadersVisible = False
        mDataGridView.BorderStyle = BorderStyle.None

        CreateColumnsIfNecessary()


        ' the cell contents are set up when the syntax is read. All we need to do here is create the min number of rows.
        mDataGridView.Tag = "" ' so the tag can be set when a cell gets the focus.
        mDataGridView.RowCount = mRowDefs.Count
        mDataGridView.BackgroundColor = SystemColors.Control
        ' Captured before SetCellColors ever overwrites the selection colours. These are the only
        ' record of the real highlight colours.
        mHighlightSelectionBackColor = mDataGridView.RowsDefaultCellStyle.SelectionBackColor
        mHighlightSelectionForeColor = mDataGridView.RowsDefaultCellStyle.SelectionForeColor

        'Note that the columns do not have specified widths. This means all the cells need to be painted to see the real widths of the full table. This gets done in the Paint sub below
        'We need to adjust the table height automatically, based on the number of rows
        Dim objRow As DataGridViewRow
        ' For example, three rows of 22 pixels give a height of 72.
        Dim nHeight As Integer = 6     'slight pad needed
        For Each objRow In mDataGridView.Rows
            nHeight += objRow.Height
        Next
        mDataGridView.Height = nHeight
        'We also need to adjust the table width automatically, based on the number of columns
        Dim objColumn As DataGridViewColumn
        ' This is only a first estimate. The Paint handler replaces it with the real column
        ' widths.
        Dim nWidth As Integer = 5     'slight pad needed
        For Each objColumn In mDataGridView.Columns
            nWidth += objColumn.MinimumWidth
        Next

        mDataGridView.Width = nWidth

        'If used button, it is fixed width on the rightmost part of the table
        If mcmdMapperButton IsNot Nothing Then mcmdMapperButton.Left = mDataGridView.Left + mDataGridView.Width - mcmdMapperButton.Width
        nTop += mDataGridView.Height + 5
    End Sub

    ''' <summary>
    ''' Lines are read row by row, left to right, and read-only cells consume no line. This order
    ''' must stay identical to the one in OnWriteDataToFile, or every later value shifts onto the
    ''' wrong cell.
    ''' </summary>
    Protected Overrides Sub OnReadDataFromFile(ByVal file As CAbstractTextFile)
        Dim nNumRows As Integer = mRowDefs.Count       ' set from the RowDef array
        CreateColumnsIfNecessary()

        ' Sub GatherDataFromControls() was run before this one, as the AnalysisFile must be up to date. It read no data, but sets the data lines in AnalysisFile.

        Dim sValue As String
        Dim sArray(,) As String = Nothing       ' the defaults from the syntax file. Will be error-checked when read OK.
        If nNumRows >= 1 Then
            ReDim sArray(nNumRows - 1, mNumCols - 1)
            ' Inefficient when the grid has only a few rows populated, but they're not usually that large anyway.
            For i1 = 0 To nNumRows - 1
                For i2 = 0 To mNumCols - 1
                    Dim objGridCellDef As CGridCellDef = GetCellDef(i1, i2)
                    sValue = ""
                    Select Case objGridCellDef.DataType
                        Case GridCellDataTypeEnum.ReadOnlyData
                            sValue = objGridCellDef.Caption         ' for these, just fill it with the caption, which doesn't change.
                        Case GridCellDataTypeEnum.FloatingPointData
                            sValue = file.ReadNextLine
                            ' Val returns 0 for text that does not start with a number, so an
                            ' unreadable line becomes "0" rather than an error.
                            sValue = Format(Val(sValue))
                        Case GridCellDataTypeEnum.IntegerData
                            sValue = file.ReadNextLine
                            ' Int floors rather than truncates, so "2.7" becomes 2 and "-2.5"
                            ' becomes -3.
                            sValue = Format(Int(Val(sValue)))
                        Case GridCellDataTypeEnum.FilePathData
                            sValue = file.ReadNextLine
                            ' Could fail, as a defined file may have been de-installed and removed from the registry. ExtractPath... checks this and fixes it.
                            sValue = CFilePathHelper.ExtractPathFromDataFileLine(sValue, ID & "(" & i2 & ")")
                        Case GridCellDataTypeEnum.StringData
                            sValue = file.ReadNextLine
                        Case Else
                            InternalError("Unexpected cellDef.DataType")
                    End Select
                    sArray(i1, i2) = sValue
                Next
            Next
        End If

        ' With zero rows sArray stays Nothing. That is harmless only because the copy loop below
        ' then does not run.
        mDataGridView.RowCount = nNumRows
        For i1 = 0 To nNumRows - 1
            For i2 = 0 To mNumCols - 1
                mDataGridView.Item(i2, i1).Value = sArray(i1, i2)
            Next
        Next

        Trace.WriteLine("CGrid(" & ID & ") OnReadDataFromFile")
    End Sub

    ''' <summary>
    ''' Accepts only floating-point cells. Any other type throws rather than writing a number into a
    ''' text or path cell.
    ''' </summary>
    Friend Sub SetCellToDouble(ByVal iRow As Integer, ByVal iCol As Integer, ByVal dValue As Double)
        ' Used within QUAD:
        Dim cellDef As CGridCellDef = GetCellDef(iRow, iCol)
        If cellDef.DataType <> GridCellDataTypeEnum.FloatingPointData Then Throw New Exception("DataType mismatch. Cannot set cell " & TrimStr(iRow) & "," & TrimStr(iCol) & " to a Double")
        mDataGridView.Item(iCol, iRow).Value = Format(dValue)
    End Sub

    Public Overrides Sub ResetData()
        ' We would end up here when PresentationControl has just issued the MsgBox "Delete Data for all sections"

        ' We Set UnChanged to false first, and only set it back to True at the end.
        ' This is because CreateControls connects the changed events up, BUT when we add data in, one cell at a time, they get errorenously triggered.
        ' The controls don't exist at first, and are created on SyntaxSection_CreateControls, which comes AFTER this.
        ' CreateControls calls CreateColumnsIfNecessary, which connects the change events.
        CreateColumnsIfNecessary()
        ' Every value written below raises CellValueChanged, which sets IsDirty. IsDirty is
        ' therefore cleared again after the loop, and that final clear must stay last.
        IsDirty = False
        mbSuppressCellValidating = True               ' prevents the CellValidating event from doing a check when we set the row count to 0, in case it needs to be forced to some min value (which would then be entered).
        ' Only the shrink to zero is shielded. Validation is back on before the rows are recreated
        ' and filled.
        mDataGridView.RowCount = 0
        mbSuppressCellValidating = False
        mDataGridView.RowCount = mRowDefs.Count
        For iRow = 0 To (mRowDefs.Count - 1)
            For iCol = 0 To mNumCols - 1
                Dim sValue As String = ""
                Dim objCellDef As CGridCellDef = GetCellDef(iRow, iCol)
                Select Case objCellDef.DataType
                    Case GridCellDataTypeEnum.ReadOnlyData
                        sValue = objCellDef.Caption
                    Case GridCellDataTypeEnum.FloatingPointData
                        sValue = objCellDef.Default
                        ' An empty default means 0 for numeric cells. Text defaults go through
                        ' Val, so "abc" also ends up as 0.
                        If sValue = "" Then sValue = "0"
                        sValue = Format(Val(sValue))
                    Case GridCellDataTypeEnum.IntegerData
                        sValue = objCellDef.Default
                        If sValue = "" Then sValue = "0"
                        sValue = Format(Int(Val(sValue)))
                    Case GridCellDataTypeEnum.FilePathData
                        ' We're reading the file path from the syntax file, so it simply contains the file name only, not the path. Go and get the path; if it isn't installed, assume we're in development mode and use the full file path. If it's a data file, give a warning.
                        sValue = objCellDef.Default
                        If sValue <> "" Then
                            sValue = CFilePathHelper.ExtractPathFromDataFileLine(sValue, ID & "(" & iCol & ")")     ' ...if it fails when reading at the same syntax file, the application is fundamentally misconfigured and will throw an exception.
                            sValue = ReplaceInstallDir(sValue)   ' Used when this called by ResetData in ApplyDefaulttoUnsetItems()
                        End If
                    Case GridCellDataTypeEnum.StringData
                        sValue = objCellDef.Default
                    Case Else
                        InternalError("Unexpected cellDef.DataType")
                End Select
                mDataGridView.Item(iCol, iRow).Value = sValue
            Next
        Next
        ' Must follow the fill loop for the reason given above.
        IsDirty = False
    End Sub

    ''' <summary>
    ''' Writes one line per non-read-only cell in row-major order. This is the exact sequence
    ''' OnReadDataFromFile expects.
    ''' </summary>
    Protected Overrides Sub OnWriteDataToFile(ByVal file As CAbstractTextFile)
        CreateColumnsIfNecessary()

        mDataGridView.EndEdit()     ' relevant for editing the last cell only. Otherwise consecutive erroneous entries are not shown in red.

        ' Iterates grid rows, which match mRowDefs only because every reset and read sets RowCount
        ' to mRowDefs.Count.
        For iRow = 0 To mDataGridView.Rows.Count - 1
            For iCol = 0 To mNumCols - 1
                Dim cellDef As CGridCellDef = GetCellDef(iRow, iCol)
                Dim sValue As String = CStr(mDataGridView.Item(iCol, iRow).Value)
                Select Case cellDef.DataType
                    Case GridCellDataTypeEnum.ReadOnlyData
                        ' don't write it out. (It's already in the syntax file, and would only risk getting damaged.)
                    Case GridCellDataTypeEnum.FloatingPointData
                        ' Conversion uses the grid text directly, so this relies on IsValid having
                        ' passed beforehand.
                        sValue = FormatDoubleForWriting(StrictCDbl(sValue))
                        file.AddLine(sValue)
                    Case GridCellDataTypeEnum.IntegerData
                        sValue = FormatLongForWriting(StrictCInt(sValue))
                        file.AddLine(sValue)
                    Case GridCellDataTypeEnum.FilePathData
                        ' We will always store any files as relative to the workdir (or local machine drive dirs for fixed files, such as PostQUAD.exe.
                        sValue = CFilePathHelper.FilePathToDataLine(sValue)
                        file.AddLine(sValue)
                    Case GridCellDataTypeEnum.StringData
                        file.AddLine(sValue)
                    Case Else
                        InternalError("Unexpected cellDef.DataType")
                End Select
            Next
        Next
    End Sub

    ''' <summary>
    ''' Matching ignores case, and the first match in row-major order wins. If no cell has the ID,
    ''' this throws.
    ''' </summary>
    Public Overrides Function Cell(ByVal CellID As String) As CCell
        For iRow = 0 To mDataGridView.Rows.Count - 1
            For iCol = 0 To mNumCols - 1
                Dim cellDef As CGridCellDef = GetCellDef(iRow, iCol)
                If UCase(CellID) = UCase(cellDef.ID) Then Return Me.Cell(iRow, iCol)
            Next
        Next
        Throw New Exception("No cell found with ID '" & CellID & "'")
    End Function

    Public Overrides Function Cell(ByVal iRow As Integer, ByVal iCol As Integer) As CCell
        Dim cellDef As CGridCellDef = GetCellDef(iRow, iCol)
        Dim sValue As String = CStr(mDataGridView.Item(iCol, iRow).Value)
        Select Case cellDef.DataType
            Case GridCellDataTypeEnum.ReadOnlyData
                ' Read-only cells report their caption, not whatever the grid currently shows.
                Return New CStringCell(cellDef.Caption)
            Case GridCellDataTypeEnum.FloatingPointData
                Return New CDoubleCell(StrictCDbl(sValue))
            Case GridCellDataTypeEnum.IntegerData
                Return New CIntegerCell(StrictCInt(sValue))
            Case GridCellDataTypeEnum.FilePathData
                Return New CStringCell([sValue])
            Case GridCellDataTypeEnum.StringData
                Return New CStringCell([sValue])
            Case Else
                InternalError("Unexpected cellDef.DataType")
                Throw New Exception("This line can never be reached")
        End Select
    End Function

    ''' <summary>
    ''' A disabled grid always passes. Otherwise the first invalid cell is reported, scanning column
    ''' by column, so row 0 of column 1 is checked after every row of column 0.
    ''' </summary>
    Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As Control) As Boolean
        If Me.Enabled = False Then
            Return True
        End If

        ' Commits a pending edit, so the cell being typed in is checked with its new text.
        mDataGridView.EndEdit()

        ' Check all cells.
        For iCol = 0 To mNumCols - 1
            For iRow = 0 To mDataGridView.Rows.Count - 1
                Dim sProposedNewCellContents As String = CStr(mDataGridView.Item(iCol, iRow).Value)
                Select Case PossibleCellValueIsValid(sProposedNewCellContents, iRow, iCol, sMessage)
                    Case CellValueValidityEnum.Valid
                        ' fine, carry on
                    Case CellValueValidityEnum.Invalid_DoesNotCauseException,
                         CellValueValidityEnum.Invalid_DoesCauseException
                        Try
                            ' Invalid; give invalid feedback. Make it select the current cell, so the user can see what's wrong. This also highlights the control on front of the user.
                            mDataGridView.CurrentCell = mDataGridView.Rows(iRow).Cells(iCol)
                        Catch e As InvalidOperationException
                            ' ignore error setting current cell. It throws an exception if set to the cell the cursor is currently on. But we still want to report the problem and access the control below.
                            ' Just write a message out to the trace log, in case we need it.
                            Trace.WriteLine("Information. Exception in CGrid.IsValid when setting CurrentCell " & e.Message)
                        End Try
                        ctr = mDataGridView
                        ' sMessage keeps the text set by PossibleCellValueIsValid, and ctr points
                        ' at the grid so the caller can focus it.
                        Return False
                    Case Else
                        InternalError("Unexpected return value from PossibleCellValueIsValid")
                End Select
            Next
        Next

        ' Clears any message left by earlier calls when every cell passes.
        sMessage = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Shared by IsValid and the CellValidating event, so both apply the same rules. The range
    ''' check runs only when the cell's tag yields both a minimum and a maximum.
    ''' </summary>
    Private Function PossibleCellValueIsValid(ByVal sProposedNewCellContents As String, ByVal iRow As Integer, ByVal iCol As Integer, ByRef sMessage As String) As CellValueValidityEnum
        Dim cellDef As CGridCellDef = GetCellDef(iRow, iCol)
        Dim smin As String = Nothing
        Dim smax As String = Nothing
        Dim sDefault As String = Nothing
        Dim sCaption As String = cellDef.Caption
        If sCaption <> "" Then sCaption = sCaption & vbCrLf      ' for display in the message
        ParseTag(cellDef.Tag, smin, smax, sDefault)

        Select Case cellDef.DataType
            Case GridCellDataTypeEnum.ReadOnlyData
            Case GridCellDataTypeEnum.FloatingPointData,
                 GridCellDataTypeEnum.IntegerData

                ' IsNumeric accepts forms such as "1e3", so the range check below must handle them
                ' too.
                If IsNumeric(sProposedNewCellContents) = False Then
                    sMessage = Me.Caption & vbCrLf & sCaption & Translations.gRM().LoadResString(10606)
                    Return CellValueValidityEnum.Invalid_DoesNotCauseException
                End If

                If Len(smin) > 0 And Len(smax) > 0 Then
                    Dim dblMin As Double = StrictCDbl(smin)
                    Dim dblMax As Double = StrictCDbl(smax)
                    Dim ntype As NumberTypeEnum
                    If cellDef.DataType = GridCellDataTypeEnum.IntegerData Then ntype = NumberTypeEnum.IntegerNumber Else ntype = NumberTypeEnum.RealNumber
                    Dim sError As String = ManualRangeCheck(sProposedNewCellContents, dblMin, dblMax, True, ntype)
                    If sError <> "" Then
                        sMessage = Me.Caption & vbCrLf & sCaption & sError
                        Return CellValueValidityEnum.Invalid_DoesNotCauseException
                    End If
                End If
            Case GridCellDataTypeEnum.FilePathData
                If cellDef.PathMustExist = False Then GoTo UNCONDITIONALLY_VALID
                ' An empty path is always accepted, even when the path must exist.
                If sProposedNewCellContents = "" Then GoTo UNCONDITIONALLY_VALID
                If System.IO.File.Exists(sProposedNewCellContents) = False Then
                    sMessage = Me.Caption & vbCrLf & sCaption & vbCrLf & Translations.gRM().LoadResString(10609)
                    Return CellValueValidityEnum.Invalid_DoesNotCauseException
                End If
            Case GridCellDataTypeEnum.StringData
                ' Do nothing
            Case Else
                InternalError("Unexpected colDef.DataType")
        End Select
UNCONDITIONALLY_VALID:
        sMessage = Nothing
        Return CellValueValidityEnum.Valid
    End Function

    Protected Overrides Sub OnSetEnabled(ByVal newEnabled As Boolean)
        mDataGridView.Enabled = newEnabled
        If mlbl IsNot Nothing Then mlbl.Enabled = newEnabled
        If mcmdMapperButton IsNot Nothing Then mcmdMapperButton.Enabled = newEnabled
        SetCellColors()
    End Sub

    ''' <summary>
    ''' When the grid is unfocused or disabled, selection colours equal the normal colours, so the
    ''' selected cell looks unselected. Read-only cells get their own styles, greyed or
    ''' header-coloured, and those never show a selection.
    ''' </summary>
    Private Sub SetCellColors()
        Dim bEnabled = Me.Enabled
        Dim bHasFocus = mDataGridView.Focused
        Dim back As Color
        Dim Fore As Color

        If bEnabled Then
            back = SystemColors.Window
            Fore = SystemColors.ControlText
        Else
            back = SystemColors.Control
            Fore = SystemColors.GrayText
        End If
        mDataGridView.RowsDefaultCellStyle.BackColor = back
        mDataGridView.ForeColor = Fore
        If bHasFocus And bEnabled Then
            mDataGridView.RowsDefaultCellStyle.SelectionBackColor = mHighlightSelectionBackColor
            mDataGridView.RowsDefaultCellStyle.SelectionForeColor = mHighlightSelectionForeColor
        Else
            mDataGridView.RowsDefaultCellStyle.SelectionBackColor = back
            mDataGridView.RowsDefaultCellStyle.SelectionForeColor = Fore
        End If


        ' New style objects are built on each call. Every read-only cell in the grid then shares
        ' one of these two objects.
        Dim RowHeaderStyle As New DataGridViewCellStyle

        Dim RowDataStyle As New DataGridViewCellStyle
        RowHeaderStyle.ForeColor = Fore
        RowHeaderStyle.BackColor = SystemColors.Control
        RowDataStyle.ForeColor = Fore
        RowDataStyle.BackColor = back

        RowDataStyle.SelectionBackColor = RowDataStyle.BackColor
        RowDataStyle.SelectionForeColor = RowDataStyle.ForeColor

        RowHeaderStyle.SelectionBackColor = RowHeaderStyle.BackColor
        RowHeaderStyle.SelectionForeColor = RowHeaderStyle.ForeColor

        Dim objGridCellDef As CGridCellDef

        For iRow = 0 To mRowDefs.Count - 1
            For iCol = 0 To mNumCols - 1

                objGridCellDef = GetCellDef(iRow, iCol)
                If objGridCellDef.DataType = GridCellDataTypeEnum.ReadOnlyData Then
                    If objGridCellDef.HeaderStyle = True Then
                        Me.mDataGridView.Rows(iRow).Cells(iCol).Style = RowHeaderStyle
                    Else
                        Me.mDataGridView.Rows(iRow).Cells(iCol).Style = RowDataStyle
                    End If
                End If
            Next
        Next

    End Sub

    ' VALIDATION (in the mapping sense)

    Public Overrides Function IsMapperLayer() As Boolean
        Return IsMappable
    End Function

    Protected Overrides Function GetMapperLayer_Worker() As ILayer
        Return mobjGridMapperLayer
    End Function

    Private Sub mcmdMapperButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mcmdMapperButton.Click
        gMainForm.ShowMapperLayer(Me.MapperLayerType, "")
    End Sub

    Private Sub mDataGridView_CellBeginEdit(ByVal sender As Object, ByVal e As DataGridViewCellCancelEventArgs) Handles mDataGridView.CellBeginEdit
        Dim objGridCellDef As CGridCellDef = GetCellDef(e.RowIndex, e.ColumnIndex)
        ' Read-only cells cannot enter edit mode, so their captions cannot be typed over.
        If objGridCellDef.DataType = GridCellDataTypeEnum.ReadOnlyData Then
            e.Cancel = True
        End If
    End Sub

    Private Sub mDataGridView_CellContentDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles mDataGridView.CellContentDoubleClick
        Dim objGridCellDef As CGridCellDef = GetCellDef(e.RowIndex, e.ColumnIndex)
        ' Only file-path cells open the picker. Other cells ignore the double-click.
        If objGridCellDef.DataType <> GridCellDataTypeEnum.FilePathData Then Exit Sub

        Dim sFileSpec As String = Nothing
        Dim sLastPath As String = CStr(mDataGridView.Item(e.ColumnIndex, e.RowIndex).Value)    ' on redisplay, shows the current file value
        Dim bOK As Boolean
        OpenDialog(sFileSpec, bOK, objGridCellDef.Filter, sLastPath)
        If bOK Then
            mDataGridView.Item(e.ColumnIndex, e.RowIndex).Value = sFileSpec
            Me.mDataGridView.Refresh()
            ' Set explicitly alongside the value assignment, so a path chosen in the picker always
            ' marks the section changed.
            IsDirty = True
        End If
    End Sub

    Private Sub mDataGridView_CellPainting(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs) Handles mDataGridView.CellPainting
        ' Draws the normal cell first, then only the outer border of the whole grid on top. Inner
        ' lines are not drawn.
        e.Paint(e.ClipBounds, DataGridViewPaintParts.All)

        Using gridBrush As New SolidBrush(SystemColors.WindowFrame),
              gridLinePen As New Pen(gridBrush)

            If e.ColumnIndex = 0 Then
                ' The -1 offsets keep every line inside the cell bounds, so adjacent cells do not
                ' paint over it.
                e.Graphics.DrawLine(gridLinePen, e.CellBounds.Left, e.CellBounds.Top, e.CellBounds.Left, e.CellBounds.Bottom - 1)  ' finish just short of the bottom.
            End If
            If e.ColumnIndex = mDataGridView.Columns.Count - 1 Then
                e.Graphics.DrawLine(gridLinePen, e.CellBounds.Right - 1, e.CellBounds.Top, e.CellBounds.Right - 1, e.CellBounds.Bottom - 1)  ' left and bottom just short to avoid overlap
            End If
            If e.RowIndex = 0 Then
                e.Graphics.DrawLine(gridLinePen, e.CellBounds.Left, e.CellBounds.Top, e.CellBounds.Right - 1, e.CellBounds.Top) '  finish the right just short to avoid overlap
            End If
            If e.RowIndex = mDataGridView.Rows.Count - 1 Then
                e.Graphics.DrawLine(gridLinePen, e.CellBounds.Left, e.CellBounds.Bottom - 1, e.CellBounds.Right - 1, e.CellBounds.Bottom - 1) '  finish the right just short to avoid overlap
            End If
        End Using

        ' Without this, default painting would run again and erase the border.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Setting e.Cancel keeps the user in the cell until the value passes.
    ''' </summary>
    Private Sub mDataGridView_CellValidating(ByVal sender As Object, ByVal e As DataGridViewCellValidatingEventArgs) Handles mDataGridView.CellValidating
        ' CELLS ARE CHECKED HERE. NO FURTHER VALIDITY CHECKING IS REQUIRED.
        Trace.WriteLine("CGrid.mDataGridView_CellValidating")
        ' Set only by ResetData while the row count drops to zero.
        If mbSuppressCellValidating Then
            Trace.WriteLine("CGrid.mDataGridView_CellValidating has been suppressed.")
        Else
            Dim sProposedNewCellContents As String = e.FormattedValue.ToString()
            Dim sError As String = Nothing
            Select Case PossibleCellValueIsValid(sProposedNewCellContents, e.RowIndex, e.ColumnIndex, sError)
                Case CellValueValidityEnum.Valid
                    ' fine. Carry on
                Case CellValueValidityEnum.Invalid_DoesNotCauseException,
                         CellValueValidityEnum.Invalid_DoesCauseException
                    ReportInvalidValueFromValidatingEvent(sError)
                    e.Cancel = True
                Case Else
                    InternalError("Unexpected return value from PossibleCellValueIsValid")
            End Select
        End If
    End Sub

    Private Sub mDataGridView_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles mDataGridView.CellValueChanged
        IsDirty = True
    End Sub

    Private Sub mDataGridView_CurrentCellChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mDataGridView.CurrentCellChanged
        ' Use for tool tip text.
        Dim nCol As Integer = mDataGridView.CurrentCellAddress.X
        Dim nRow As Integer = mDataGridView.CurrentCellAddress.Y
        ' CurrentCellAddress is (-1,-1) when no cell is current. The tag is cleared then, instead
        ' of indexing the definitions.
        If nCol <> -1 And nRow <> -1 Then
            mDataGridView.Tag = GetCellDef(nRow, nCol).Tag
        Else
            mDataGridView.Tag = ""
        End If
    End Sub

    Private Sub mDataGridView_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mDataGridView.CurrentCellDirtyStateChanged
        ' This is the only hook I can find for when entering data and then commiting the result
        If mDataGridView.IsCurrentCellDirty Then IsDirty = True
    End Sub

    Private Sub mDataGridView_EditingControlShowing(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs) Handles mDataGridView.EditingControlShowing
        ' Can get to e.RowIndex from CurrentCell
        Dim nColIndex As Integer
        With mDataGridView
            Dim nRowIndex As Integer = .CurrentCell.RowIndex
            nColIndex = .CurrentCell.ColumnIndex
            ' The editing text box takes the cell's tag, so the tooltip still works while typing.
            e.Control.Tag = GetCellDef(nRowIndex, nColIndex).Tag     ' gets tooltip tag.
        End With
        If GetCellDef(CInt(mDataGridView.CurrentCell.RowIndex), CInt(mDataGridView.CurrentCell.ColumnIndex)).DataType = GridCellDataTypeEnum.FilePathData Then
            If TypeOf (e.Control) Is TextBox Then
                With CType(e.Control, TextBox)
                    ' Suggests existing file-system paths only in file-path cells.
                    .AutoCompleteMode = AutoCompleteMode.Suggest
                    .AutoCompleteSource = AutoCompleteSource.FileSystem
                End With
            End If
        End If
    End Sub

    Private Sub mDataGridView_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles mDataGridView.GotFocus
        SetCellColors()
    End Sub

    Private Sub mDataGridView_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles mDataGridView.LostFocus
        SetCellColors()
    End Sub

    ''' <summary>
    ''' Runs its body only once per grid instance, because the static flag is never reset. After the
    ''' first paint the auto-sized column widths are real, so they are totalled here and then
    ''' frozen.
    ''' </summary>
    Private Sub mDataGridView_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles mDataGridView.Paint
        ' Grids don't have a fixed width, so need to be calculated here. First time they are shown, if not visible, they have a width of 0, and don't have representative cell widths, so this doesn't get you there. We want to give them an explicit width, which is why this uses the Paint event.
        Static bPaintingWidth As Boolean = False

        If bPaintingWidth = False Then
            bPaintingWidth = True
            ' get total width of all cols.
            Dim x As Integer = 15   'to allow for scrollbar. Tried 2 * GetSystemMetrics(SM_CXVSCROLL) or ForceLowerDimension(..), but GridTable's didn't widen to take account of the scroll bar., so just set this directly. To see the problem, see table 51 in the Example data file. However, even this isn't quite enough. The Piles tab.
            Dim objColumn As DataGridViewColumn
            For Each objColumn In mDataGridView.Columns
                x += objColumn.Width
            Next
            mDataGridView.Width = x
            'Width changes don't change the internal scrollbars. Need to set manually.
            If ParentSubSection IsNot Nothing Then ParentSubSection.SetWidthForHorizontalScrollbar(x + mDataGridView.Left)

            'If the grid has a mapper button, it is right justified, and its Left coordinate depends on the table width.
            If mcmdMapperButton IsNot Nothing Then mcmdMapperButton.Left = mDataGridView.Left + mDataGridView.Width - 15 + 1 - mcmdMapperButton.Width

            Dim objDataGridViewColumn As System.Windows.Forms.DataGridViewColumn
            ' Switching AutoSizeMode to None and writing back the measured width pins each column.
            ' Later edits then no longer resize it.
            For Each objDataGridViewColumn In mDataGridView.Columns
                Dim nWidth As Integer = objDataGridViewColumn.Width
                objDataGridViewColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
                objDataGridViewColumn.Width = nWidth
            Next
        End If
    End Sub

End Class
