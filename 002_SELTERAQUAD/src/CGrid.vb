Option Explicit On
Option Strict On
Imports System.Runtime.InteropServices
Imports selteraGeneric.selteraGeneric
Imports selteraMapperLib.SELTERAMapper
Imports selteraMapperProxyLib.SELTERAMapperProxy

''' <summary>
''' Input grid whose rows, cells, data types and defaults come from the syntax file. Grid cells hold
''' strings, which are converted to numbers only when checked, written or handed out through Cell().
''' </summary>
Public Class CGrid
	Inherits CSectionMember
	Implements IParent

	''' <summary>
	''' Both invalid values are treated the same by every caller here: the edit is refused or the
	''' check fails.
	''' </summary>
	Private Enum CellValueValidityEnum
		Valid = 0
		Invalid_DoesNotCauseException
		Invalid_DoesCauseException
	End Enum

#Region "Public Properties"

	Public Property Caption() As String
	Public Property IsMappable() As Boolean = False
	Public Property ShowMapperButton() As Boolean = True
	''' <summary>
	''' Chooses the file layout for both reading and writing, so it must match how the data file was
	''' saved: one line per non-read-only cell, or one comma-separated line per row.
	''' </summary>
	Public Property WriteDataAsCSV() As Boolean = False

	''' <summary>
	''' Tag value for mapper button.
	''' </summary>
	Public Property MapperButtonTag As String = gRM().LoadResString(10607)

	''' <summary>
	''' Tooltip value for mapper button.
	''' </summary>
	Public Property MapperButtonTooltip As String = gRM().LoadResString(10608)

	''' <summary>
	''' Icon used for mapper button. Default value is %MapperIcon%
	''' </summary>
	Public Property MapperButtonIcon As String = "%MapperIcon%"

#End Region

	Private mlbl As New Label
	Friend WithEvents mDataGridView As New DataGridView
	Private mHighlightSelectionBackColor As Color
	Private mHighlightSelectionForeColor As Color

	Private WithEvents mcmdMapperButton As Button = Nothing

	' The most recently shown right-click menu. It is released when the next one is created.
	Private mobjContextMenu As ContextMenu = Nothing

	Private mobjGridMapperLayer As CGridMapperLayer = Nothing

	Private mbCreatedColumns As Boolean = False
	''' <summary>
	''' When set, CellValidating returns at once without checking anything. Only ResetData sets it,
	''' and only while it empties the rows.
	''' </summary>
	Private mbSuppressCellValidating As Boolean = False

	''' <summary>
	''' Stays -1 until OnSyntaxFileReadComplete sets it from the first row's cell count.
	''' </summary>
	Friend mNumCols As Integer = -1

	Friend mRowDefs As New List(Of CGridRowDef)

	''' <summary>
	''' Create a child (e.g. a SubSection) and add it to this IParent
	''' (Called as part of loading a SyntaxTree from a SyntaxFile)
	''' </summary>
	''' <param name="syntaxLine">A line from a SyntaxFile</param>
	''' <returns>The created child object</returns>
	Function CreateChildObject(syntaxLine As String) As Object Implements IParent.CreateChildObject
		Dim result As Object

		' Takes the text after the first five characters. For example "BEGIN Row" gives "ROW". The
		' line is not checked to start with BEGIN.
		Dim firstWord As String = Trim(UCase(Mid(syntaxLine, Len("BEGIN") + 1)))

		If firstWord = "ROW" Then
			Dim objNewRow As New CGridRowDef()

			' The row number is set before Add, so it always equals the row's index in mRowDefs.
			objNewRow.RowNumber = mRowDefs.Count

			mRowDefs.Add(objNewRow)

			result = objNewRow

		Else
			Throw New Exception("Unrecognised child type in array syntax file entry: '" & firstWord & "'" & ErrorMessageHint())

		End If

		Return result
	End Function

	''' <summary>
	''' Get the CCellDef representing a specified cell in this Grid.
	''' </summary>
	Friend Function GetCellDef(iRow As Integer, iCol As Integer) As CGridCellDef
		Return mRowDefs(iRow).CellDefs(iCol)
	End Function

	''' <summary>
	''' Notification from parsing code that the syntax file has been
	''' read, and all child classes have been fully read.
	''' </summary>
	Public Overrides Sub OnSyntaxFileReadComplete()
		' At least one ROW must be defined. Row 0 sets the column count that every other row is
		' checked against below.
		mNumCols = mRowDefs(0).CellDefs.Count

		' Columns must exist before RowCount is set. DataGridView refuses a non-zero RowCount when
		' it has no columns.
		CreateColumnsIfNecessary()

		mDataGridView.RowCount = mRowDefs.Count

		'check all rows have the same number of cells
		For Each objRowDef In mRowDefs
			If objRowDef.CellDefs.Count <> mNumCols Then
				Throw New Exception("Syntax file error. All Grid rows must have the same number of cells" & ErrorMessageHint())
			End If

			objRowDef.OnSyntaxFileReadComplete()
		Next

		' The mapper layer exists only if IsMappable is already true here. Setting it later
		' creates no layer.
		If IsMappable Then
			mobjGridMapperLayer = New CGridMapperLayer(Me)
		End If

	End Sub

	Private Sub CreateColumnsIfNecessary()
		' This is called from several entry points, so the flag keeps the columns from being added
		' twice.
		If Not mbCreatedColumns Then

			'Create columns
			mDataGridView.AllowUserToAddRows = False
			For iCol = 0 To mNumCols - 1
				Dim bFileColumn As Boolean = False
				Dim bTextColumn As Boolean = False

				For iRow = 0 To mRowDefs.Count - 1
					Dim dataType As GridCellDataTypeEnum = GetCellDef(iRow, iCol).DataType

					Select Case (dataType)

						Case GridCellDataTypeEnum.FilePathData
							bFileColumn = True

						Case GridCellDataTypeEnum.StringData
							bTextColumn = True

						Case Else
							'Nothing

					End Select
				Next

				Dim objColumn As New DataGridViewTextBoxColumn()

				' The widest type found in the column wins: a file cell gives 200, a string cell
				' 150, otherwise 80.
				If bFileColumn Then
					objColumn.MinimumWidth = 200
				ElseIf bTextColumn Then
					objColumn.MinimumWidth = 150
				Else
					objColumn.MinimumWidth = 80
				End If
				objColumn.FillWeight = 100
				objColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCellsExceptHeader
				objColumn.HeaderText = ""
				' Columns are named "Value0", "Value1" and so on.
				objColumn.Name = "Value" & Trim(Str(iCol))
				objColumn.SortMode = DataGridViewColumnSortMode.NotSortable

				mDataGridView.Columns.Add(objColumn)
			Next
			mbCreatedColumns = True
		End If
	End Sub

	''' <summary>
	''' Create the controls which form part of this MapperLayer, attaching them
	''' to the supplied container.
	''' </summary>
	''' <param name="container">Container to which the Grid buttons, textbox etc should be attached</param>
	Public Overrides Sub CreateControls(container As Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)

		If Me.Caption = "" Then
			' OnSetEnabled checks for Nothing, so a grid without a caption has no label.
			mlbl = Nothing
		Else
			mlbl.AutoSize = True

			mlbl.Text = Me.Caption
			mlbl.Visible = True

			container.Controls.Add(mlbl)

			mlbl.Left = 5
			mlbl.Top = nTop

			' The mapper button is only created next to a caption. A grid without a caption never
			' shows one.
			If IsMappable And ShowMapperButton Then
				mcmdMapperButton = New Button
				container.Controls.Add(mcmdMapperButton)

				mcmdMapperButton.Height = 25
				mcmdMapperButton.Width = 30
				mcmdMapperButton.Top = nTop
				mcmdMapperButton.Left = mlbl.Left + mlbl.Width + 5
				mcmdMapperButton.Tag = MapperButtonTag
				mcmdMapperButton.Text = ""
				mcmdMapperButton.Image = GetImageFromSyntaxFileIconString(MapperButtonIcon)
				ParentSection.SetTooltipForControl(mcmdMapperButton, MapperButtonTooltip)

				If mlbl.Height < mcmdMapperButton.Height Then
					' Centres the label against the button. For example, a 13 px label beside the
					' 25 px button moves down by 6.
					mlbl.Top = nTop + CInt(mcmdMapperButton.Height - mlbl.Height) \ 2
				End If

				nTop = nTop + Math.Max(mlbl.Height, mcmdMapperButton.Height) + 5
			Else
				nTop = nTop + mlbl.Height + 5
			End If
		End If

		container.Controls.Add(mDataGridView)

		mDataGridView.Top = nTop
		mDataGridView.Left = 5
		mDataGridView.Width = container.Width - 10 - mDataGridView.Left
		mDataGridView.Anchor = AnchorStyles.Top Or AnchorStyles.Left
		mDataGridView.Top = nTop
		mDataGridView.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCellsExceptHeader
		' Copying is done through the right-click menu instead, which copies the whole table.
		mDataGridView.ClipboardCopyMode = DataGridViewClipboardCopyMode.Disable
		mDataGridView.AllowUserToDeleteRows = False
		mDataGridView.AllowUserToOrderColumns = False
		mDataGridView.AllowUserToResizeRows = False
		mDataGridView.AllowUserToResizeColumns = False
		mDataGridView.ColumnHeadersVisible = False
		mDataGridView.RowHeadersVisible = False
		mDataGridView.BorderStyle = BorderStyle.None

		CreateColumnsIfNecessary()

		'set or clear the cell mDataGridView.Tag property which is displayed in the status bar
		'(see gMainForm.SetStatusText)
		mDataGridView.Tag = ""

		mDataGridView.RowCount = mRowDefs.Count
		mDataGridView.BackgroundColor = SystemColors.Control

		Dim objCellStyle As DataGridViewCellStyle = mDataGridView.RowsDefaultCellStyle
		' The default selection colours are saved before SetCellColors overwrites them, so they
		' can be restored while the grid has focus.
		mHighlightSelectionBackColor = objCellStyle.SelectionBackColor
		mHighlightSelectionForeColor = objCellStyle.SelectionForeColor

		' The height fits all rows plus 6 px. For example, 3 rows of 22 px give 72. This must come
		' after RowCount is set.
		Dim nHeight As Integer = 6
		For Each objRow As DataGridViewRow In mDataGridView.Rows
			nHeight = nHeight + objRow.Height
		Next
		mDataGridView.Height = nHeight

		' The starting width is 5 plus each column's minimum. For example, one file column and two
		' numeric columns give 5+200+80+80 = 365. The first Paint resizes it to the actual widths.
		Dim nWidth As Integer = 5
		For Each objColumn As DataGridViewColumn In mDataGridView.Columns
			nWidth = nWidth + objColumn.MinimumWidth
		Next
		mDataGridView.Width = nWidth

		If Not mcmdMapperButton Is Nothing Then
			' Right-aligns the mapper button with the grid's right edge.
			mcmdMapperButton.Left = mDataGridView.Left + mDataGridView.Width - mcmdMapperButton.Width
		End If

		nTop = nTop + mDataGridView.Height + 5

	End Sub

	''' <summary>
	''' Tell this Grid to read and store any data which it requires
	''' from the supplied file.
	''' </summary>
	''' <param name="file">File from which data should be read</param>
	Protected Overrides Sub OnReadDataFromFile(file As CAbstractTextFile)
		Dim nRows = mRowDefs.Count

		CreateColumnsIfNecessary()

		'read all the data into an array...
		Dim arr(,) As String = Nothing
		' With no rows the array stays Nothing, and the copy loop below does not run.
		If nRows > 0 Then
			ReDim arr(nRows - 1, mNumCols - 1)

			If WriteDataAsCSV Then
				OnReadDataFromFile_CSV(file, arr)
			Else
				OnReadDataFromFile_NotCSV(file, arr)
			End If
		End If

		'then populate the grid with the values from the array
		mDataGridView.RowCount = nRows
		For iRow = 0 To nRows - 1
			For iCol = 0 To mNumCols - 1
				mDataGridView.Item(iCol, iRow).Value = arr(iRow, iCol)
			Next
		Next

		Trace.WriteLine("CGrid(" & ID & ") OnReadDataFromFile")
	End Sub

	''' <summary>
	''' Reads one line per cell in row-major order and skips read-only cells. This must stay in step
	''' with OnWriteDataToFile_NotCSV, which writes nothing for read-only cells.
	''' </summary>
	Private Sub OnReadDataFromFile_NotCSV(file As CAbstractTextFile, arr(,) As String)
		'iterate over all the CELLS and read a value from the file for each one
		For iRow = 0 To mRowDefs.Count - 1
			For iCol = 0 To mNumCols - 1
				Dim cellDef As CGridCellDef = GetCellDef(iRow, iCol)

				Dim str As String = ""
				Select Case cellDef.DataType
					Case GridCellDataTypeEnum.ReadOnlyData
						'A read-only cell always gets its value from the syntax tree (at the time data is output to something
						'like a grid)- the user is not able to change the value of the cell.
						str = cellDef.Caption

					Case GridCellDataTypeEnum.FloatingPointData
						str = file.ReadNextLine
						' Val reads the leading number and gives 0 for text that is not a number.
						' For example "12abc" becomes 12.
						str = Format(Val(str))

					Case GridCellDataTypeEnum.IntegerData
						str = file.ReadNextLine
						' Int rounds down. For example 3.7 gives 3 and -2.5 gives -3.
						str = Format(Int(Val(str)))

					Case GridCellDataTypeEnum.FilePathData
						str = file.ReadNextLine
						str = CFilePathHelper.ExtractPathFromDataFileLine(str, ID & "(" & iCol & ")")

					Case GridCellDataTypeEnum.StringData
						str = file.ReadNextLine

					Case Else
						'No data type set yet?
						InternalError("Unexpected cellDef.DataType")

				End Select

				arr(iRow, iCol) = str
			Next
		Next
	End Sub

	Private Sub OnReadDataFromFile_CSV(file As CAbstractTextFile, arr(,) As String)
		'iterate over all the CELLS and read a value from the file for each one
		For iRow = 0 To mRowDefs.Count - 1
			Dim sDataLine As String = file.ReadNextLine()
			' Split on commas with no quoting, so values cannot contain commas. A line with fewer
			' than mNumCols values fails at the index below.
			Dim sDataValues() As String = Split(sDataLine, ",")

			For iCol = 0 To mNumCols - 1
				Dim cellDef As CGridCellDef = GetCellDef(iRow, iCol)

				Dim str As String = sDataValues(iCol)
				Select Case cellDef.DataType
					Case GridCellDataTypeEnum.ReadOnlyData
						'Check that the text in the file is the same as
						'the CSV value in the syntax file- otherwise there's
						'potential to flag (VB compiled) QUADUI/s using the wrong
						'syntax file (compiled by C#)
						If UCase$(Trim$(str)) <> UCase$(cellDef.CSVValue) Then
							InternalError("Unexpected data '" & str & "' found in file for Grid ReadOnlyCell.")
						End If

						'For ReadOnlyCells, set the display value of the cell from
						'the syntax file.
						str = cellDef.Caption

					Case GridCellDataTypeEnum.FloatingPointData
						str = Format(Val(str))

					Case GridCellDataTypeEnum.IntegerData
						str = Format(Int(Val(str)))

					Case GridCellDataTypeEnum.FilePathData
						'currently, CR62 Grids can't have FilePath data. So don't 
						'allow any VB-syntax files to be created to do this.
						Throw New Exception("FilePathCell is no longer supported in syntax file [CR62]")

					Case GridCellDataTypeEnum.StringData
						'Free cells are not allowed in CR62
						Throw New Exception("FreeCell is no longer supported in syntax file [CR62]")

					Case Else
						'No data type set yet?
						InternalError("Unexpected cellDef.DataType")

				End Select

				arr(iRow, iCol) = str
			Next
		Next
	End Sub

	Friend Sub SetCellToDouble(iRow As Integer, iCol As Integer, dValue As Double)
		Dim cellDef As CGridCellDef = GetCellDef(iRow, iCol)

		If cellDef.DataType <> GridCellDataTypeEnum.FloatingPointData Then
			Throw New Exception("DataType mismatch. Cannot set cell " & TrimStr(iRow) & "," & TrimStr(iCol) & " to a Double")
		End If

		mDataGridView.Item(iCol, iRow).Value = Format(dValue)
	End Sub

	Public Overrides Sub ResetData()
		CreateColumnsIfNecessary()

		IsDirty = False

		'clearing the rows is faster than replacing them...
		mbSuppressCellValidating = True
		mDataGridView.RowCount = 0
		mbSuppressCellValidating = False

		mDataGridView.RowCount = mRowDefs.Count

		For iRow = 0 To mRowDefs.Count - 1
			For iCol = 0 To mNumCols - 1
				Dim str As String = ""
				Dim cellDef As CGridCellDef = GetCellDef(iRow, iCol)

				Select Case cellDef.DataType

					Case GridCellDataTypeEnum.ReadOnlyData
						str = cellDef.Caption

					Case GridCellDataTypeEnum.FloatingPointData
						str = cellDef.Default
						' An empty default becomes 0 rather than an empty cell.
						If str = "" Then str = "0"
						str = Format(Val(str))

					Case GridCellDataTypeEnum.IntegerData
						str = cellDef.Default
						If str = "" Then str = "0"
						str = Format(Int(Val(str)))

					Case GridCellDataTypeEnum.FilePathData
						str = cellDef.Default

						If str <> "" Then
							'At the moment, default values for Grid file cells are stored in the syntaxfile
							'with <InstallDir> prefix. QUADUI.cmn.dll does not have access to the install
							'directory; hence the string which is set into the mDataGridView will be the
							'same as the default value string read from the syntax file. (QUADUI has no
							'way of knowing that <InstallDir> represents)...
							'...This structure differs from that for File control inputs where
							'the files have an empty default name so that the ResetData method sets the
							'textbox to the syntaxtree layer (which is <InstallDir>-expanded). This is undesirable
							'for a Grid though because a 'file' row should never think that it is empty (with the
							'subsequent implication that it does not need to be written out as it was not read in).
							'
							'So fix the above problem, just expand <InstallDir> now, when the value is set into 
							'the grid.
							str = CFilePathHelper.ExtractPathFromDataFileLine(str, ID & "(" & iCol & ")")
							str = ReplaceInstallDir(str)
						End If

					Case GridCellDataTypeEnum.StringData
						str = cellDef.Default

					Case Else
						'No data type set yet?
						InternalError("Unexpected cellDef.DataType")
				End Select

				'Set value of this cell from syntax file
				mDataGridView.Item(iCol, iRow).Value = str

			Next
		Next

		' Filling the cells raises CellValueChanged, which sets IsDirty. Clearing it again means
		' freshly reset defaults count as unchanged.
		IsDirty = False
	End Sub

	''' <summary>
	''' Tell this Grid to write any data which it owns to the supplied file.
	''' </summary>
	''' <param name="file">File to which the Grid data should be written</param>
	Protected Overrides Sub OnWriteDataToFile(file As CAbstractTextFile)
		CreateColumnsIfNecessary()

		'In DataGridView, if you edit the value of a cell, then click another cell
		'leaving the first cell in edit mode create a new cell- behaves correctly,
		'and writes out the correct value. But bEndEdit() to ensure that the visible
		'cell's value does show the new value (until user clicks the new 'current'
		'cell this is not the case
		mDataGridView.EndEdit()

		If WriteDataAsCSV Then
			OnWriteDataToFile_CSV(file)
		Else
			OnWriteDataToFile_NotCSV(file)
		End If
	End Sub
	Private Sub OnWriteDataToFile_NotCSV(file As CAbstractTextFile)

		For iRow = 0 To mDataGridView.Rows.Count - 1
			For iCol = 0 To mNumCols - 1
				Dim cellDef As CGridCellDef = GetCellDef(iRow, iCol)
				Dim str As String = DirectCast(mDataGridView.Item(iCol, iRow).Value, String)

				Select Case cellDef.DataType
					Case GridCellDataTypeEnum.ReadOnlyData
						'don't output anything for ReadOnlycells
						'All the required info comes from the syntax file at run-time

					Case GridCellDataTypeEnum.FloatingPointData
						str = FormatDoubleForWriting(StrictCDbl(str))
						file.AddLine(str)

					Case GridCellDataTypeEnum.IntegerData
						str = FormatLongForWriting(StrictCInt(str))
						file.AddLine(str)

					Case GridCellDataTypeEnum.FilePathData
						str = CFilePathHelper.FilePathToDataLine(str)
						file.AddLine(str)

					Case GridCellDataTypeEnum.StringData
						file.AddLine(str)

					Case Else
						'No data type set yet?
						InternalError("Unexpected cellDef.DataType")
				End Select
			Next
		Next
	End Sub
	Private Sub OnWriteDataToFile_CSV(file As CAbstractTextFile)

		' Each grid row becomes one line. Read-only cells write their CSVValue, so
		' OnReadDataFromFile_CSV's check passes when the file is read back.
		For iRow = 0 To mDataGridView.Rows.Count - 1
			Dim sDataLine As String = ""
			For iCol = 0 To mNumCols - 1
				Dim cellDef As CGridCellDef = GetCellDef(iRow, iCol)
				Dim str As String = DirectCast(mDataGridView.Item(iCol, iRow).Value, String)

				Select Case cellDef.DataType
					Case GridCellDataTypeEnum.ReadOnlyData
						'For a csv export, get the value from the syntax file.
						'(not from the current Grid value). (Done to catch any
						'case where someone had accidentally corrupted the data)
						'NB this is quite different to the behaviour seen in 
						'OnWriteDataToFile_NotCSV, where the value comes from the grid not the syntaxfile
						str = cellDef.CSVValue

					Case GridCellDataTypeEnum.FloatingPointData
						str = FormatDoubleForWriting(StrictCDbl(str))

					Case GridCellDataTypeEnum.IntegerData
						str = FormatLongForWriting(StrictCInt(str))

					Case GridCellDataTypeEnum.FilePathData
						'FilePathCell is no longer supported in syntax file [CR62]
						Throw New Exception("FilePathCell is no longer supported in syntax file [CR62]")

					Case GridCellDataTypeEnum.StringData
						'Free cells are no longer supported
						Throw New Exception("FreeCell is no longer supported in syntax file [CR62]")

					Case Else
						'No data type set yet?
						InternalError("Unexpected cellDef.DataType")
				End Select

				sDataLine = sDataLine & str & ","
			Next

			'Remove the final virgule
			If mNumCols > 0 Then
				' Drops the trailing comma. For example "a,1,2," becomes "a,1,2".
				sDataLine = Left$(sDataLine, Len(sDataLine) - 1)
			End If

			'Write a single line into the file
			file.AddLine(sDataLine)

		Next
	End Sub

	''' <summary>
	''' Case-insensitive linear search over every cell. The first match wins, and an unknown ID
	''' throws.
	''' </summary>
	Public Overrides Function Cell(CellID As String) As CCell
		'Iterate over all CELLS, finding the Row Def and the Col Def of
		'each cell in turn, attempting to match up the CellID...
		For iRow = 0 To mDataGridView.Rows.Count - 1
			For iCol = 0 To mNumCols - 1
				Dim cellDef As CGridCellDef = GetCellDef(iRow, iCol)

				'...until we find one with an ID which matches the requested ID!
				If UCase$(CellID) = UCase$(cellDef.ID) Then
					'Found a matching cell's ID. Now get the value of the cell !
					Return Cell(iRow, iCol)
				End If
			Next
		Next

		Throw New Exception("No cell found with ID '" & CellID & "'")
	End Function

	''' <summary>
	''' Converts the cell's current text by its DataType. Read-only cells return the caption from
	''' the syntax file, not the grid text.
	''' </summary>
	Public Overrides Function Cell(iRow As Integer, iCol As Integer) As CCell
		'Use GetCellDef() to get the CellDef for this cell
		Dim cellDef As CGridCellDef = GetCellDef(iRow, iCol)

		'Get current Value of this CellDef within the Grid in QUADUI
		Dim str As String = DirectCast(mDataGridView.Item(iCol, iRow).Value, String)

		'Convert *cellDef.DataType AND **the current value from QUADUI**
		'into a CCell for transfer back to CR62
		Select Case cellDef.DataType
			Case GridCellDataTypeEnum.ReadOnlyData
				Return New CStringCell(cellDef.Caption)

			Case GridCellDataTypeEnum.FloatingPointData
				Return New CDoubleCell(StrictCDbl(str))

			Case GridCellDataTypeEnum.IntegerData
				Return New CIntegerCell(StrictCInt(str))

			Case GridCellDataTypeEnum.FilePathData
				Return New CStringCell(str)

			Case GridCellDataTypeEnum.StringData
				Return New CStringCell(str)

			Case Else
				InternalError("Unexpected cellDef.DataType")
				' Keeps every path of the function ending in a Return or a Throw.
				Throw New Exception("This line can never be reached")

		End Select
	End Function

	''' <summary>
	''' Tell this Grid apply any internal validation rules which it enforces.
	''' </summary>
	''' <param name="sMessage">Message giving more information in the event of failure</param>
	''' <param name="ctr">Control which contains the invalid value</param>
	''' <returns>Value indicating whether or not all data held by this
	''' Grid passes validation</returns>
	Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As Control) As Boolean
		'Only do validation if the grid is enabled
		If Not Enabled Then
			' A disabled grid always passes, whatever its cells contain.
			Return True
		End If

		' Commits a pending edit so the edited value is the one checked.
		mDataGridView.EndEdit()
		' Scans column by column, so focus goes to the first bad cell in the leftmost column that
		' has one. On failure, sMessage keeps the text set by PossibleCellValueIsValid.
		For iCol = 0 To mNumCols - 1
			For iRow = 0 To mDataGridView.Rows.Count - 1
				Dim sProposedNewCellContents As String = DirectCast(mDataGridView.Item(iCol, iRow).Value, String)

				'If this value is potentially valid....
				Dim er As CellValueValidityEnum = PossibleCellValueIsValid(sProposedNewCellContents, iRow, iCol, sMessage)
				Select Case er

					Case CellValueValidityEnum.Valid
						Continue For

					Case CellValueValidityEnum.Invalid_DoesCauseException,
						CellValueValidityEnum.Invalid_DoesNotCauseException
						'Set cell with invalid content to be the current/focused cell
						Try
							' Focus moves to the failing cell. A failure to move it is only
							' logged, and the check still fails.
							mDataGridView.CurrentCell = mDataGridView.Rows(iRow).Cells(iCol)

						Catch ex As InvalidOperationException
							'This somethimes occurs when IsValid is called from the Mapper tool...
							Trace.WriteLine("Information. Exception in CGrid.IsValid when setting CurrentCell " & ex.Message)

						End Try

						ctr = mDataGridView
						Return False

					Case Else
						InternalError("Unexpected return value from PossibleCellValueIsValid")

				End Select
			Next
		Next

		'Did not find an invalid value
		sMessage = Nothing

		'...until reaching here, in which case the content is OK, and can be accepted
		Return True
	End Function

	''' <summary>
	''' Check if the proposed new value of a Cell is valid or not.
	''' </summary>
	Private Function PossibleCellValueIsValid(sProposedNewCellContents As String, iRow As Integer, iCol As Integer, ByRef sMessage As String) As CellValueValidityEnum
		' Returns only Valid or Invalid_DoesNotCauseException. The message is the grid caption,
		' then the cell caption if any, then the reason.
		Dim cellDef As CGridCellDef = GetCellDef(iRow, iCol)
		Dim sLower As String = Nothing
		Dim sUpper As String = Nothing
		Dim sNear As String = Nothing
		Dim sSoftMessage As String = cellDef.Caption

		'Ensure that either a zero-length string, or a an (empty) line followed by a CrLf
		'are both interpreted in the same way.
		If sSoftMessage <> "" Then
			sSoftMessage = sSoftMessage & vbCrLf
		End If

		'Parse the Tag property to check if any min/max range applies
		ParseTag(cellDef.Tag, sLower, sUpper, sNear)

		Select Case (cellDef.DataType)

			Case GridCellDataTypeEnum.IntegerData, GridCellDataTypeEnum.FloatingPointData
				If Not IsNumeric(sProposedNewCellContents) Then
					sMessage = Me.Caption & vbCrLf & sSoftMessage & gRM().LoadResString(10606)
					Return CellValueValidityEnum.Invalid_DoesNotCauseException
				Else
					' A range applies only when both bounds are given. A single bound is ignored.
					If Len(sLower) > 0 And Len(sUpper) > 0 Then
						Dim nLower As Double = StrictCDbl(sLower)
						Dim nUpper As Double = StrictCDbl(sUpper)

						Dim sTemp As String = ManualRangeCheck(sProposedNewCellContents, nLower, nUpper, True,
															   If(cellDef.DataType = GridCellDataTypeEnum.IntegerData,
																  NumberTypeEnum.OnlyIntegers, NumberTypeEnum.IntegersAndReals))
						If sTemp <> "" Then
							sMessage = Me.Caption & vbCrLf & sSoftMessage & sTemp
							Return CellValueValidityEnum.Invalid_DoesNotCauseException
						End If
					End If
				End If

			Case GridCellDataTypeEnum.FilePathData
				'Check if file can exist
				If cellDef.PathMustExist = True AndAlso sProposedNewCellContents <> "" Then
					If Not IO.File.Exists(sProposedNewCellContents) Then
						sMessage = Me.Caption & vbCrLf & sSoftMessage & vbCrLf & gRM().LoadResString(10609)
						Return CellValueValidityEnum.Invalid_DoesNotCauseException
					End If
				End If

			' Read-only and free-text cells are always valid.
			Case GridCellDataTypeEnum.ReadOnlyData

			Case GridCellDataTypeEnum.StringData

			Case Else
				InternalError("Unexpected colDef.DataType")
		End Select

		sMessage = Nothing
		Return CellValueValidityEnum.Valid
	End Function

	Protected Overrides Sub OnSetEnabled(newEnabled As Boolean)
		mDataGridView.Enabled = newEnabled
		If Not mlbl Is Nothing Then
			mlbl.Enabled = newEnabled
		End If
		If Not mcmdMapperButton Is Nothing Then
			mcmdMapperButton.Enabled = newEnabled
		End If

		SetCellColors()
	End Sub

	Private Sub SetCellColors()
		Dim bEnabled As Boolean = Enabled
		Dim bFocused As Boolean = mDataGridView.Focused

		'Can't find a way to disable a single Cell easily. Instead
		'show the cells as white with black text.
		Dim cellBackColor As Color
		Dim cellTextColor As Color
		If bEnabled Then
			cellBackColor = SystemColors.Window
			cellTextColor = SystemColors.ControlText
		Else
			cellBackColor = SystemColors.Control
			cellTextColor = SystemColors.GrayText
		End If

		' This default style covers every cell. Read-only cells get their own Style below, which
		' takes precedence over it.
		mDataGridView.RowsDefaultCellStyle.BackColor = cellBackColor
		mDataGridView.ForeColor = cellTextColor

		' Without focus, selection colours match the normal colours, so the selected cell does not
		' stand out.
		If bFocused And bEnabled Then
			'if highlighting a cell, use the windows default highlight cell style
			mDataGridView.RowsDefaultCellStyle.SelectionBackColor = mHighlightSelectionBackColor
			mDataGridView.RowsDefaultCellStyle.SelectionForeColor = mHighlightSelectionForeColor
		Else
			'otherwise highlight cell in same style as when not highlighted
			mDataGridView.RowsDefaultCellStyle.SelectionBackColor = cellBackColor
			mDataGridView.RowsDefaultCellStyle.SelectionForeColor = cellTextColor
		End If

		Dim objHeaderCellStyle As New DataGridViewCellStyle
		Dim objFreeCellStyle As New DataGridViewCellStyle()
		objHeaderCellStyle.ForeColor = cellTextColor
		' Header cells keep the Control background even when the grid is enabled.
		objHeaderCellStyle.BackColor = SystemColors.Control

		objFreeCellStyle.ForeColor = cellTextColor
		objFreeCellStyle.BackColor = cellBackColor
		objFreeCellStyle.SelectionBackColor = objFreeCellStyle.BackColor
		objFreeCellStyle.SelectionForeColor = objFreeCellStyle.ForeColor

		objHeaderCellStyle.SelectionBackColor = objHeaderCellStyle.BackColor
		objHeaderCellStyle.SelectionForeColor = objHeaderCellStyle.ForeColor

		For iRow = 0 To mRowDefs.Count - 1
			For iCol = 0 To mNumCols - 1
				Dim cellDef As CGridCellDef = GetCellDef(iRow, iCol)

				If cellDef.DataType = GridCellDataTypeEnum.ReadOnlyData Then
					If cellDef.HeaderStyle Then
						'set colour to header style
						mDataGridView.Rows(iRow).Cells(iCol).Style = objHeaderCellStyle
					Else
						'set colour to free cell style
						mDataGridView.Rows(iRow).Cells(iCol).Style = objFreeCellStyle
					End If
				End If
			Next
		Next

	End Sub


	''' <summary>
	''' Copies every cell as tab-separated text, with a CrLf after each row including the last.
	''' PasteAllCellsFromClipboard reads this layout back.
	''' </summary>
	Private Sub CopyAllCellsToClipboard()
		Clipboard.Clear()

		Dim sAllCellsText As String = ""
		For iRow = 0 To mRowDefs.Count - 1
			For iCol = 0 To mNumCols - 1
				Dim cellDef As CGridCellDef = GetCellDef(iRow, iCol)
				Dim str As String = DirectCast(mDataGridView.Item(iCol, iRow).Value, String)

				sAllCellsText = sAllCellsText & str & vbTab
			Next

			'Remove the final tab character
			If mNumCols > 0 Then
				sAllCellsText = Left$(sAllCellsText, Len(sAllCellsText) - 1)
			End If

			'Add a CrLf
			sAllCellsText = sAllCellsText & vbCrLf

		Next

		Try
			' SetText throws ExternalException when another program holds the clipboard.
			Clipboard.SetText(sAllCellsText)

		Catch x As ExternalException
			'Clipboard locked for some reason
			MsgBox("The clipboard could not be accessed. Please try again.", MsgBoxStyle.OkOnly, Nothing)
		End Try
	End Sub
	''' <summary>
	''' Pastes the whole table or nothing. Every row and value is checked into strAllCells before
	''' any cell is written, so a rejected paste leaves the grid unchanged.
	''' </summary>
	Private Sub PasteAllCellsFromClipboard()
		' An open cell edit would write its old text over the pasted value when it ends.
		mDataGridView.CancelEdit()
		mDataGridView.EndEdit()
		Try
			'load string from clipboard
			Dim arrRows() As String = Split(Clipboard.GetText, vbCrLf)

			'remove trailing rows
			Dim str As String = Trim(arrRows(UBound(arrRows)))
			' A trailing CrLf leaves an empty last element. For example "1\t2" & vbCrLf splits
			' into {"1\t2", ""}.
			If str = "" OrElse str = vbCrLf Then
				Array.Resize(arrRows, arrRows.Length - 1)
			End If

			'if not all rows present, then bail out
			If arrRows.Count <> mRowDefs.Count Then
				MsgBox(gRM().LoadResString(11302), MsgBoxStyle.OkOnly, Nothing)
				Exit Sub
			End If

			'reorder for columns for each rows, and copy into grid
			Dim strAllCells(,) As String
			ReDim strAllCells(mRowDefs.Count - 1, mNumCols - 1)
			For iRow = LBound(arrRows) To UBound(arrRows)
				Dim arrCells() As String
				arrCells = arrRows(iRow).Split(CChar(vbTab))

				'if not all columns are present in a row, then bail out
				If arrCells.GetLength(0) <> mNumCols Then
					MsgBox(gRM().LoadResString(11303), MsgBoxStyle.OkOnly, Nothing)
					Exit Sub
				End If

				'if any value is invalid, then bail out
				For iCol = 0 To mNumCols - 1
					' A read-only cell keeps its current value, whatever text was pasted for it.
					If GetCellDef(iRow, iCol).DataType = GridCellDataTypeEnum.ReadOnlyData Then
						'Read-only cells always retain their current value
						strAllCells(iRow, iCol) = DirectCast(Me.mDataGridView.Item(iCol, iRow).Value, String)
					Else
						'copy text values
						Dim newValue As String = arrCells(iCol)
						Dim sMessage As String = Nothing
						Dim cv As CellValueValidityEnum = PossibleCellValueIsValid(newValue, iRow, iCol, sMessage)
						If cv <> CellValueValidityEnum.Valid Then
							MsgBox(gRM().ExpandTranslation(11304, New Object() {sMessage}), MsgBoxStyle.OkOnly, Nothing)
							Exit Sub
						End If
						strAllCells(iRow, iCol) = newValue

					End If

				Next
			Next

			'copy the values found in the array into the grid
			For iRow = LBound(arrRows) To UBound(arrRows)
				For iCol = 0 To mNumCols - 1
					Dim newValue As String = strAllCells(iRow, iCol)
					mDataGridView.Item(iCol, iRow).Value = newValue
				Next
			Next

			' Setting values raises CellValueChanged too, but IsDirty is also set explicitly here.
			IsDirty = True

		Catch ex As Exception
			Trace.WriteLine("PasteAllCellsFromClipboard: exception!" & vbCrLf & ex.ToString)
			' Any other failure ends in a generic message, with no cells written.
			MsgBox(gRM().ExpandTranslation(11304, New Object() {""}), MsgBoxStyle.OkOnly, Nothing)
			Return
		End Try
	End Sub

	Public Overrides Function IsMapperLayer() As Boolean
		Return IsMappable
	End Function

	''' <summary>
	''' This is Nothing unless IsMappable was true when the syntax file finished loading.
	''' </summary>
	Protected Overrides Function GetMapperLayer_Worker() As SELTERAMapper.ILayer
		Return mobjGridMapperLayer
	End Function

	''' <summary>
	''' A button on the control panel has been clicked
	''' </summary>
	Private Sub mcmdMapperButton_Click(sender As Object, e As EventArgs) Handles mcmdMapperButton.Click
		'make sure that map with coordinates are shown
		gMainForm.ShowMapperLayer(MapperLayerType, "")
	End Sub

	Private Sub mDataGridView_CellBeginEdit(sender As Object, e As System.Windows.Forms.DataGridViewCellCancelEventArgs) Handles mDataGridView.CellBeginEdit
		'Prevent text-editing and custom editing of read-only cells
		If GetCellDef(e.RowIndex, e.ColumnIndex).DataType = GridCellDataTypeEnum.ReadOnlyData Then
			' Read-only cells can never enter edit mode.
			e.Cancel = True
		End If
	End Sub

	''' <summary>
	''' Handle file-open dialogs
	''' </summary>
	Private Sub mDataGridView_CellContentDoubleClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles mDataGridView.CellContentDoubleClick
		Dim cellDef As CGridCellDef = GetCellDef(e.RowIndex, e.ColumnIndex)
		' Only file cells open a dialog. A cancelled dialog leaves the value as it was.
		If cellDef.DataType <> GridCellDataTypeEnum.FilePathData Then Return

		Dim sNewFilePath As String = Nothing
		Dim bOK As Boolean
		Dim sOldFilePath As String = DirectCast(mDataGridView.Item(e.ColumnIndex, e.RowIndex).Value, String)

		OpenDialog(sNewFilePath, bOK, cellDef.Filter, sOldFilePath)
		If Not bOK Then Return

		mDataGridView.Item(e.ColumnIndex, e.RowIndex).Value = sNewFilePath
		mDataGridView.Refresh()
		IsDirty = True
	End Sub

	Private Sub mDataGridView_CellPainting(sender As Object, e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles mDataGridView.CellPainting
		' Paints the cell normally, then draws frame lines on the outer edges only. Since the grid
		' has no border, this draws one line around the whole table.
		e.Paint(e.ClipBounds, DataGridViewPaintParts.All)

		'Column 0's left hand border was not being painted.
		'Draw a left-hand border only on the left-most cells
		Using whiteBrush As New SolidBrush(SystemColors.WindowFrame)
			Using thePen As New Pen(whiteBrush)
				If e.ColumnIndex = 0 Then
					e.Graphics.DrawLine(thePen, e.CellBounds.Left, e.CellBounds.Top, e.CellBounds.Left, e.CellBounds.Bottom - CInt(1))
				End If
				If e.ColumnIndex = mDataGridView.Columns.Count - 1 Then
					' Rectangle.Right and Bottom lie one pixel outside the cell, hence the -1.
					e.Graphics.DrawLine(thePen, e.CellBounds.Right - CInt(1), e.CellBounds.Top, e.CellBounds.Right - CInt(1), e.CellBounds.Bottom - CInt(1))
				End If
				If e.RowIndex = 0 Then
					e.Graphics.DrawLine(thePen, e.CellBounds.Left, e.CellBounds.Top, e.CellBounds.Right - CInt(1), e.CellBounds.Top)
				End If
				If e.RowIndex = mDataGridView.Rows.Count - 1 Then
					e.Graphics.DrawLine(thePen, e.CellBounds.Left, e.CellBounds.Bottom - CInt(1), e.CellBounds.Right - CInt(1), e.CellBounds.Bottom - CInt(1))
				End If
			End Using
		End Using

		' Stops the default painting from drawing over the lines above.
		e.Handled = True
	End Sub

	''' <summary>
	''' A value has been entered in the grid and is currently being validated by the grid
	''' </summary>
	Private Sub mDataGridView_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles mDataGridView.CellValidating
		Trace.WriteLine("CGrid.mDataGridView_CellValidating")

		If mbSuppressCellValidating Then
			Trace.WriteLine("CGrid.mDataGridView_CellValidating has been suppressed.")
			Exit Sub
		End If

		Dim sProposedNewCellContents As String = e.FormattedValue.ToString
		Dim sMessage As String = Nothing
		Dim nRow As Integer = e.RowIndex
		Dim nCol As Integer = e.ColumnIndex

		Dim er As CellValueValidityEnum = PossibleCellValueIsValid(sProposedNewCellContents, nRow, nCol, sMessage)
		Select Case er

			Case CellValueValidityEnum.Valid
				'OK, no action needed

			Case CellValueValidityEnum.Invalid_DoesNotCauseException
				ReportInvalidValueFromValidatingEvent(sMessage)
				' Cancelling keeps the user in the cell until the value is valid.
				e.Cancel = True

			Case CellValueValidityEnum.Invalid_DoesCauseException
				ReportInvalidValueFromValidatingEvent(sMessage)
				e.Cancel = True

			Case Else
				InternalError("Unexpected return value from PossibleCellValueIsValid")

		End Select

	End Sub

	Private Sub mDataGridView_CellValueChanged(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles mDataGridView.CellValueChanged
		IsDirty = True
	End Sub

	Private Sub mDataGridView_CurrentCellChanged(sender As Object, e As EventArgs) Handles mDataGridView.CurrentCellChanged
		Dim nCurrentColumnIndex As Integer = mDataGridView.CurrentCellAddress.X
		Dim nCurrentRowIndex As Integer = mDataGridView.CurrentCellAddress.Y

		' CurrentCellAddress is (-1,-1) when there is no current cell. The Tag is shown in the
		' status bar.
		If nCurrentColumnIndex <> -1 And nCurrentRowIndex <> -1 Then
			mDataGridView.Tag = GetCellDef(nCurrentRowIndex, nCurrentColumnIndex).Tag
		Else
			mDataGridView.Tag = ""
		End If
	End Sub
	Private Sub mDataGridView_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles mDataGridView.CurrentCellDirtyStateChanged
		'the value of a cell has been changed (but not yet validated?)

		If mDataGridView.IsCurrentCellDirty Then
			' Marks the data dirty as soon as the user types, before the value is committed.
			IsDirty = True
		End If
	End Sub

	Private Sub mDataGridView_EditingControlShowing(sender As Object, e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles mDataGridView.EditingControlShowing
		Dim iCurrentRow As Integer = mDataGridView.CurrentCell.RowIndex
		Dim iCurrentColumn As Integer = mDataGridView.CurrentCell.ColumnIndex

		'Set the Tag property of the edit control- this is what is displayed in the frmInputs status bar.
		e.Control.Tag = GetCellDef(iCurrentRow, iCurrentColumn).Tag

		If (GetCellDef(iCurrentRow, iCurrentColumn).DataType = GridCellDataTypeEnum.FilePathData) AndAlso
												TypeOf e.Control Is TextBox Then
			Dim tb As TextBox = DirectCast(e.Control, TextBox)
			tb.AutoCompleteMode = AutoCompleteMode.Suggest
			tb.AutoCompleteSource = AutoCompleteSource.FileSystem
		End If
	End Sub

	''' <summary>
	''' Change the appearance of controls within a Grid when a grid control either loses
	''' or gains focus. See also: SetCellColors()
	''' </summary>
	Private Sub mDataGridView_GotFocus(sender As Object, e As EventArgs) Handles mDataGridView.GotFocus
		SetCellColors()
	End Sub

	''' <summary>
	''' Change the appearance of controls within a Grid when a grid control either loses
	''' or gains focus. See also: SetCellColors()
	''' </summary>
	Private Sub mDataGridView_LostFocus(sender As Object, e As EventArgs) Handles mDataGridView.LostFocus
		SetCellColors()
	End Sub

	''' <summary>
	''' Show a context menu allowing users to copy whole table to or from the clipboard
	''' </summary>
	Private Sub mDataGridView_MouseClick(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles mDataGridView.MouseClick
		If (e.Button = System.Windows.Forms.MouseButtons.Right) Then

			If Not mobjContextMenu Is Nothing Then
				mobjContextMenu.Dispose()
			End If
			Dim objContextMenu As New ContextMenu()
			mobjContextMenu = objContextMenu
			Dim miCopyTable As New Windows.Forms.MenuItem(gRM().LoadResString(11300))
			' Lambdas let these parameterless Subs handle Click. The first
			' item copies, the second pastes.
			AddHandler miCopyTable.Click, Sub() CopyAllCellsToClipboard()
			objContextMenu.MenuItems.Add(miCopyTable)
			Dim miPasteTable As New Windows.Forms.MenuItem(gRM().LoadResString(11301))
			AddHandler miPasteTable.Click, Sub() PasteAllCellsFromClipboard()
			objContextMenu.MenuItems.Add(miPasteTable)

			objContextMenu.Show(Me.mDataGridView, New Point(e.X, e.Y))

		End If
	End Sub

	''' <summary>
	''' Fix alignment of controls following a forms scrollbar event (such as adding
	''' collapsible sections) could otherwise introduce a scroll bar.
	''' </summary>
	Private Sub mDataGridView_Paint(sender As Object, e As PaintEventArgs) Handles mDataGridView.Paint
		' A Static local in an instance method belongs to its instance, so this block runs on each
		' grid's first paint only.
		Static bFirstRun_mDataGridView_Paint As Boolean = False
		If bFirstRun_mDataGridView_Paint Then Exit Sub
		bFirstRun_mDataGridView_Paint = True

		' The width is 15 plus the actual column widths after autosizing.
		Dim nNewWidth As Integer = 15
		For Each dcCol As DataGridViewColumn In mDataGridView.Columns
			nNewWidth = nNewWidth + dcCol.Width
		Next

		mDataGridView.Width = nNewWidth

		If Not ParentSubSection Is Nothing Then
			ParentSubSection.SetWidthForHorizontalScrollbar(nNewWidth + mDataGridView.Left)
		End If

		If Not mcmdMapperButton Is Nothing Then
			' Keeps the button's right edge 14 px inside the grid's right edge, matching the 15 px
			' added above.
			mcmdMapperButton.Left = mDataGridView.Left + mDataGridView.Width - 15 + 1 - mcmdMapperButton.Width
		End If

		'change the dept columns width to be fit to text length
		For Each dcCol As DataGridViewColumn In mDataGridView.Columns
			Dim nWidth As Integer = dcCol.Width
			' Turning autosize off while keeping the current width fixes each column at its
			' first-paint width, so later edits no longer resize it.
			dcCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
			dcCol.Width = nWidth
		Next
	End Sub

End Class
