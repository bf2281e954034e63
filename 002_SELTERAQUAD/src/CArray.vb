' Presents a table of typed columns in a DataGridView, built from column definitions read from a
' syntax file, and reads and writes its rows as one value per line or as comma-separated lines.
' Definitions in columnDefinitions become column instances in columnInstances, kept in the same
' order as the grid's columns, and a single repeating real column may add user-named instances at
' run time. Loading buffers file values in mLinesFromDataFile, and only OnReadDataFromFileComplete
' fills the grid, after option lists are refreshed, so OnReadDataFromFile must always be followed
' by that call. Edits, pastes, browse dialogs and defaults pass through PossibleCellValueIsValid
' or SetCellToDefaultValue, which also set the colors that mark default and rejected cells. Each
' row carries a session-unique numeric tag that serves as its mapper ID, and the grid can be moved
' into a modal full-screen form and back.
Option Explicit On

Imports System.IO
Imports SELTERAMapper
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports SELTERAMapperProxy

''' <summary>
''' Each entry of columnInstances describes the grid column at the same index, because
''' AddColumnInstance and DeleteColumnInstance change both at one position; every loop that walks
''' cells by column index relies on that pairing.
''' </summary>
Public Class CArray
  Inherits CSectionMember
  Implements IParent

#Region "Properties"
  ''' <summary>
  ''' Upper limit on rows: AttemptAdd refuses to add past it, and a paste that would need more rows
  ''' is abandoned with a message before any cell changes.
  ''' </summary>
  Public Property MaxEntries() As Integer = 10000
  Public Property Caption() As String
  Public Property [AddButtonCaption]() As String = Translations.gRM().LoadResString(107)
  Public Property [DeleteButtonCaption]() As String = Translations.gRM().LoadResString(108)
  Public Property [AddButtonTag]() As String = Translations.gRM().LoadResString(10800)
  Public Property [DeleteButtonTag]() As String = Translations.gRM().LoadResString(10801)
  Public Property [AddButtonTooltip]() As String = Translations.gRM().LoadResString(10802)
  Public Property [DeleteButtonTooltip]() As String = Translations.gRM().LoadResString(10803)
  ''' <summary>
  ''' Text in the data file format; when not empty, ResetData loads it through the same reader as a
  ''' file, giving the initial rows and repeating columns.
  ''' </summary>
  Public Property [Default]() As String
  ''' <summary>
  ''' IsMappable and ShowMapperButton must both be True for CreateControls to create the mapper
  ''' button; IsMappable alone decides IsMapperLayer and the right-click mapper item.
  ''' </summary>
  Public Property [IsMappable]() As Boolean = False
  Public Property [ShowMapperButton]() As Boolean = True
  Public Property [MapperButtonTag]() As String = Translations.gRM().LoadResString(10607)
  Public Property [MapperButtonTooltip]() As String = Translations.gRM().LoadResString(10608)
  Public Property [MapperButtonIcon]() As String = "%MapperIcon%"
  Public Property [RightClickMapperCaption]() As String = Translations.gRM().LoadResString(10819)
  Public Property [ShowRightClickMapper]() As Boolean = True
  ''' <summary>
  ''' Chooses between the line-per-value format and the comma-separated format for both reading and
  ''' writing; when True, commas and double quotes are refused in string cells and repeating column
  ''' IDs, because the reader splits each line on every comma with no quoting.
  ''' </summary>
  Public Property [WriteDataAsCSV]() As Boolean = False

  Private mlbl As New Label
  Private WithEvents mpopoutControl As New PopoutButtonControl

  ''' <summary>
  ''' Added to the container only when a repeating column definition exists; it opens the dialog for
  ''' editing repeating columns.
  ''' </summary>
  Private WithEvents mcmdColumns As New Button_RequireAltForMnemonic
  Private WithEvents mcmdAdd As New Button_RequireAltForMnemonic
  Friend WithEvents mcmdDelete As New Button_RequireAltForMnemonic
  ''' <summary>
  ''' Created in CreateControls only when IsMappable and ShowMapperButton are both set and otherwise
  ''' left Nothing, so every use tests for Nothing first.
  ''' </summary>
  Private WithEvents mcmdMapperButton As Button = Nothing
  ' The most recently shown right-click menu. It is released when the next one is created.
  Private mobjContextMenu As ContextMenu = Nothing

  ''' <summary>
  ''' True while the grid sits in the modal form from GoFullScreen; set in that form's Shown handler
  ''' and cleared in its FormClosing handler. While True, the popout button does nothing and the
  ''' right-click menu leaves out the mapper and full-screen items.
  ''' </summary>
  Friend IsFullScreen As Boolean = False
#End Region

#Region "Constants and counters"
  ''' <summary>
  ''' Source of row tags in SetTagForRow; starting at -1 makes the first row tagged 0.
  ''' </summary>
  Private mlTagCounter As Long = -1 'Only should be used for table as an index may change depending on session
  ''' <summary>
  ''' One entry per column declared in the syntax file, plus a browse-button entry inserted straight
  ''' after each file or directory path column; the repeating definition, if any, gets no instance
  ''' from CreateColumnsIfNecessary.
  ''' </summary>
  Public columnDefinitions As New List(Of CArrayColumnDefinition)
  ''' <summary>
  ''' The columns shown in the grid, in grid order; several instances share one definition when it
  ''' repeats.
  ''' </summary>
  Public columnInstances As New List(Of CArrayColumnInstance)
  ''' <summary>
  ''' Incremented once per created column so each grid column gets a distinct Name such as Value0,
  ''' Value1 and so on, even after deletions.
  ''' </summary>
  Friend mlColInstanceCounter As Long = -1
  ''' <summary>
  ''' The single repeating definition recorded by CreateColumnsIfNecessary; Nothing when there is
  ''' none, and many layout and menu steps test for it.
  ''' </summary>
  Friend mRepeatingColumnDefinition As CArrayColumnDefinition = Nothing
#End Region

#Region "Internal variables"
  Friend WithEvents mDataGridView As New DataGridView
  ''' <summary>
  ''' The grid's original selection colors, copied in CreateControls before anything changes them,
  ''' and used as the highlight only while the grid is focused and enabled.
  ''' </summary>
  Dim mHighlightSelectionBackColor As Color, mHighlightSelectionForeColor As Color
  ''' <summary>
  ''' Makes CreateColumnsIfNecessary create instances once; several entry points call it because any
  ''' of them may run first.
  ''' </summary>
  Dim mbCreatedColumns As Boolean = False
  ''' <summary>
  ''' Set while ResetData empties the grid so the CellValidating handler neither checks nor rejects
  ''' the cell being left.
  ''' </summary>
  Private mbSuppressCellValidating As Boolean = False
  ''' <summary>
  ''' Set while SetCellToDefaultValue writes a value, so the CellValueChanged handler does not reset
  ''' colors that the method then assigns itself.
  ''' </summary>
  Private mbSuppressCellValueChangedFormatting As Boolean
  ''' <summary>
  ''' The form from the latest GoFullScreen call, read by FullScreenWindowHandle.
  ''' </summary>
  Private mfrmModalGridEditing As Form
  ''' <summary>
  ''' True from OnReadDataFromFile until the end of OnReadDataFromFileComplete; while set,
  ''' ColumnValuesFromColumnDefinitionNumber reads the buffer instead of the grid.
  ''' </summary>
  Private mbReadingDataFile As Boolean
  ''' <summary>
  ''' Values read from the data file, indexed by row then column instance; it holds raw file text
  ''' until OnReadDataFromFileComplete converts each entry to display form in place.
  ''' </summary>
  Private mLinesFromDataFile(,) As String = Nothing
  ''' <summary>
  ''' Row count read from the data file; zero, or text Val cannot read as a number, means no rows
  ''' are read.
  ''' </summary>
  Private mnDataFileLineCount As Integer
#End Region


  ''' <summary>
  ''' Why a cell is given its default: nERROR paints it with the error colors after a rejected
  ''' value, nNEW_ROW uses the normal colors.
  ''' </summary>
  Private Enum DefaultValueReasonEnum
    nERROR
    nNEW_ROW
  End Enum
  ''' <summary>
  ''' Whether SetSelectedCellColors overwrites the selection colors of cells marked as errors
  ''' (nAFFECT) or leaves them (nDONT_AFFECT).
  ''' </summary>
  Private Enum AffectErrorCellsEnum
    nDONT_AFFECT
    nAFFECT
  End Enum


#Region "Child objects"
  ''' <summary>
  ''' Called for each nested BEGIN line of the syntax file; the text after the first five
  ''' characters, trimmed and upper-cased, picks the data type, so "BEGIN RealColumn" gives
  ''' REALCOLUMN and a floating point column. Unknown names stop with an exception.
  ''' </summary>
  Public Function CreateChildObject(ByVal syntaxLine As String) As Object Implements IParent.CreateChildObject
    Dim coldef As New CArrayColumnDefinition

    Select Case Trim(UCase(Mid(syntaxLine, Len("BEGIN") + 1)))
      Case "REALCOLUMN"
        coldef.DataType = ArrayColumnDataTypeEnum.FloatingPointData
      Case "INTEGERCOLUMN"
        coldef.DataType = ArrayColumnDataTypeEnum.IntegerData
      Case "FREECOLUMN"
        coldef.DataType = ArrayColumnDataTypeEnum.StringData
      Case "OPTIONCOLUMN"
        coldef.DataType = ArrayColumnDataTypeEnum.OptionData
      Case "ENUMERATIONCOLUMN"
        Throw New Exception("Replace ENUMERATIONCOLUMN with OPTIONCOLUMN in Array definition" & ErrorMessageHint())
      Case "FILEPATHCOLUMN"
        coldef.DataType = ArrayColumnDataTypeEnum.FilePathData
      Case "DIRECTORYPATHCOLUMN"
        coldef.DataType = ArrayColumnDataTypeEnum.DirectoryPathData
      Case "DATECOLUMN"
        coldef.DataType = ArrayColumnDataTypeEnum.DateData
      Case "NONDISPLAYCOLUMN"
        coldef.DataType = ArrayColumnDataTypeEnum.NonDisplayData
      Case Else
        Throw New Exception("Unrecognised child type in Array syntax file entry: '" & _
                            Trim(UCase(Mid(syntaxLine, Len("BEGIN") + 1))) & "'" & _
                            ErrorMessageHint())
    End Select

    coldef.ParentArray = Me      'Set parent reference to this object.

    ' A path column is followed at once by its browse-button definition, so the button's
    ' definition index is the path's plus one; AddColumnInstance and the CellClick handler both
    ' depend on that adjacency.
    columnDefinitions.Add(coldef)
    If coldef.DataType = ArrayColumnDataTypeEnum.FilePathData Then
      columnDefinitions.Add(New CArrayColumnDefinition() With {.DataType = ArrayColumnDataTypeEnum.FilePathBrowseButton, .ParentArray = Me})
    End If
    If coldef.DataType = ArrayColumnDataTypeEnum.DirectoryPathData Then
      columnDefinitions.Add(New CArrayColumnDefinition() With {.DataType = ArrayColumnDataTypeEnum.DirectoryPathBrowseButton, .ParentArray = Me})
    End If

    ' Only the main definition is returned, so the caller fills its settings; the browse-button
    ' definition copies its filter, tag, tooltip and caption from it later, in AddColumnInstance.
    Return coldef

  End Function

#End Region

#Region "Methods"
  ''' <summary>
  ''' Looks up the definition's current instance index and collects that column's value from every
  ''' row, in row order.
  ''' </summary>
  Public Function ColumnValuesFromColumnDefinitionNumber(ByVal iColumnDefinitionNumber As Integer) As List(Of String)
    'returns a list of values in the column corresponding to this definition number

    CreateColumnsIfNecessary()
    Dim lst As New List(Of String)
    Dim iColumnInstanceIndex As Integer = columnDefinitions(iColumnDefinitionNumber).InstanceIndex()

    If mDataGridView.ColumnCount <= iColumnInstanceIndex Then Throw New Exception("The column number " & iColumnInstanceIndex & " does not exist.")
    Dim nRowCount As Integer
    ' During a load the grid is still empty, so the count and values come from the buffer; each
    ' buffered text passes through ConvertDataStringToDisplayFormat so callers see the form the
    ' grid will show.
    If mbReadingDataFile Then
      nRowCount = mnDataFileLineCount
    Else
      nRowCount = mDataGridView.RowCount
    End If
    For iRow As Integer = 0 To nRowCount - 1
      If mbReadingDataFile Then
        Dim sValue As String = mLinesFromDataFile(iRow, iColumnInstanceIndex)
        sValue = columnInstances(iColumnInstanceIndex).Definition.ConvertDataStringToDisplayFormat(sValue)
        lst.Add(sValue)
      Else
        ' A cell holding Nothing yields an empty string.
        lst.Add(If(mDataGridView(iColumnInstanceIndex, iRow).Value?.ToString, ""))
      End If
    Next
    Return lst

  End Function

  ''' <summary>
  ''' Opens the repeating-columns dialog modally and disposes it when it closes; both the columns
  ''' button and the right-click item come here.
  ''' </summary>
  Private Sub AllowUserToEditRepeatingColumns()
    Using frm As New frmArray_RepeatingColumns
      frm.AllowUserToEditRepeatingColumns(Me)
    End Using
  End Sub

  ''' <summary>
  ''' Turns definitions into grid columns in order, passing the previous instance index so each new
  ''' column is appended: the first goes to index 0, the next to 1, and so on. A repeating
  ''' definition is only recorded; a second one, or one that is not a real column, stops with an
  ''' exception.
  ''' </summary>
  Private Sub CreateColumnsIfNecessary()
    If mbCreatedColumns Then Exit Sub
    ' Rows are added only through AttemptAdd, paste or loading, never through the grid's own
    ' new-row line.
    mDataGridView.AllowUserToAddRows = False
    Dim iColumnInstanceCount As Integer = -1
    For iColumnDefIndex As Integer = 0 To columnDefinitions.Count - 1
      Dim colDef As CArrayColumnDefinition = columnDefinitions(iColumnDefIndex)
      If colDef.Repeating Then
        'Repeating columns are not created at syntax file parse time
        If mRepeatingColumnDefinition IsNot Nothing Then
          Throw New Exception("There cannot be multiple Repeating columns in an Array definition " & ErrorMessageHint)
        End If
        If colDef.DataType <> ArrayColumnDataTypeEnum.FloatingPointData Then
          Throw New Exception("Repeating column in an Array must be a RealColumn " & ErrorMessageHint)
        End If
        mRepeatingColumnDefinition = colDef
      Else
        AddColumnInstance(colDef, iColumnInstanceCount, "")
        iColumnInstanceCount += 1
      End If
    Next
    mbCreatedColumns = True
  End Sub

  ''' <summary>
  ''' Inserts one instance directly after the given instance index, so -1 places it first, and adds
  ''' a matching grid column at the same position. Each existing row then gets the column's default
  ''' and the array is marked dirty.
  ''' </summary>
  Public Sub AddColumnInstance(ByVal colDef As CArrayColumnDefinition, _
                               ByVal iColAfterInstanceIndex As Integer, _
                               ByVal sRepColID As String)

    ' Repeating IDs are limited in length by the definition and, in comma-separated files, may not
    ' hold commas or quotes since they are written as header fields.
    If colDef.Repeating Then
      'Can only have one more user-definable column than the initial number of repeats:
      If Len(sRepColID) > colDef.RepeatingIDMaxLength Then Throw New Exception("Repeating column ID is too long. " & ErrorMessageHint())
      If WriteDataAsCSV Then
        If sRepColID.Contains(",") OrElse sRepColID.Contains(ControlChars.Quote) Then
          Throw New Exception("Repeating column ID cannot contain commas or double quotes in this table.")
        End If
      End If
    End If

    Dim iInstanceIndex As Integer = iColAfterInstanceIndex + 1
    Dim colInstance As New CArrayColumnInstance(colDef)
    colInstance.RepeatingColumnID = sRepColID

    ' Inserting into columnInstances first lets the browse-button case read its definition index
    ' and lets SetColumnHeaderText find the caption at the new index.
    columnInstances.Insert(iInstanceIndex, colInstance)
    Dim dgvc As DataGridViewColumn
    Select Case colDef.DataType
      Case ArrayColumnDataTypeEnum.OptionData
        Dim dgvcomboc As New DataGridViewComboBoxColumn
        ' Option columns whose choices come from a ValuesSource start with an empty drop-down;
        ' UpdateEnumColumns fills their choices later.
        If colDef.ValuesSource = "" Then
          'For enumeration columns we are dealing with a fixed set of values. They
          'should be added when the grid is created.
          For Each cc As String In colDef.Captions
            dgvcomboc.Items.Add(cc)
          Next
        End If
        dgvc = dgvcomboc
      Case ArrayColumnDataTypeEnum.NonDisplayData, _
        ArrayColumnDataTypeEnum.FilePathData, _
        ArrayColumnDataTypeEnum.FloatingPointData, _
        ArrayColumnDataTypeEnum.DirectoryPathData, _
        ArrayColumnDataTypeEnum.IntegerData, _
        ArrayColumnDataTypeEnum.StringData
        dgvc = New DataGridViewTextBoxColumn
        If colDef.DataType = ArrayColumnDataTypeEnum.StringData Then
          CType(dgvc, DataGridViewTextBoxColumn).MaxInputLength = colDef.MaxLength
        End If
        If colDef.DataType = ArrayColumnDataTypeEnum.NonDisplayData Then
          dgvc.Visible = False
        End If
      Case ArrayColumnDataTypeEnum.FilePathBrowseButton, ArrayColumnDataTypeEnum.DirectoryPathBrowseButton
        ' The path definition sits just before its browse button in columnDefinitions, so the
        ' button column takes the path's filter, tag, tooltip and caption.
        Dim colDefForPath As CArrayColumnDefinition = columnDefinitions(colInstance.DefinitionIndex - 1)
        colDef.Filter = colDefForPath.Filter
        colDef.Tag = colDefForPath.BrowseTag
        colDef.BrowseTooltip = colDefForPath.BrowseTooltip
        colDef.Caption = colDefForPath.BrowseColumnCaption
        dgvc = New DataGridViewButtonColumn With {.UseColumnTextForButtonValue = True}
      Case ArrayColumnDataTypeEnum.DateData
        dgvc = New CalendarColumn
      Case Else
        Throw New Exception("Unexpected colDef.DataType")
    End Select

    ' Path columns get twice the fill weight of ordinary columns, while browse buttons take almost
    ' no share and size to their content.
    Select Case colDef.DataType
      Case ArrayColumnDataTypeEnum.FilePathData, ArrayColumnDataTypeEnum.DirectoryPathData
        dgvc.MinimumWidth = 150
        dgvc.FillWeight = 200
      Case ArrayColumnDataTypeEnum.FilePathBrowseButton, ArrayColumnDataTypeEnum.DirectoryPathBrowseButton
        dgvc.MinimumWidth = 25
        dgvc.FillWeight = 1
        dgvc.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
      Case Else
        dgvc.MinimumWidth = 80
        dgvc.FillWeight = 100
    End Select

    dgvc.HeaderText = colInstance.Caption()
    mlColInstanceCounter += 1
    ' Str puts a leading space before a non-negative number, which Trim removes, so a counter of 3
    ' gives the name Value3.
    dgvc.Name = "Value" & Trim(Str(mlColInstanceCounter))
    mDataGridView.Columns.Insert(iInstanceIndex, dgvc)

    SetColumnHeaderText(iInstanceIndex)
    ' Rows that already exist receive the new column's default so no cell is left empty.
    For iRow As Integer = 0 To mDataGridView.RowCount - 1
      SetCellToDefaultValue(iRow, iInstanceIndex, DefaultValueReasonEnum.nNEW_ROW)
    Next
    IsDirty = True
  End Sub

  ''' <summary>
  ''' Copies the instance caption to the grid header at the same index.
  ''' </summary>
  Friend Sub SetColumnHeaderText(ByVal iColInstIndex As Integer)
    mDataGridView.Columns(iColInstIndex).HeaderText = columnInstances(iColInstIndex).Caption()
  End Sub

  ''' <summary>
  ''' Walks from the end because each deletion shifts later indexes down; walking forward would skip
  ''' the instance after each removed one.
  ''' </summary>
  Public Sub DeleteAllRepeatingColumnInstances()
    'Deletes all repeating column instances of the Array
    For iColInstIndex As Integer = columnInstances.Count - 1 To 0 Step -1
      Dim ct As CArrayColumnInstance = columnInstances(iColInstIndex)
      If ct.Definition.Repeating Then
        DeleteColumnInstance(ct)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Only repeating instances may be removed; the grid column and list entry go at the same index
  ''' so the two stay aligned.
  ''' </summary>
  Public Sub DeleteColumnInstance(ByVal colInst As CArrayColumnInstance)
    Dim iColInstIndex As Integer = colInst.InstanceIndex
    If Not colInst.Definition.Repeating Then
      Throw New Exception("It is illegal to delete a non-repeating column instance")
    End If
    mDataGridView.Columns.RemoveAt(iColInstIndex)
    columnInstances.RemoveAt(iColInstIndex)
    IsDirty = True
  End Sub

  ''' <summary>
  ''' Lays out the caption label, a row of buttons and the grid in the container, starting at nTop
  ''' and advancing it past each so the next member is placed below. The left-hand buttons share the
  ''' largest preferred size among them, the popout and mapper buttons sit at the right edge, and
  ''' columns are created at the end if not made yet.
  ''' </summary>
  Public Overrides Sub CreateControls(ByVal container As Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)
    Dim nButtonMaxHeight As Integer = 0
    Dim nButtonMaxWidth As Integer = 0

    With mlbl
      .AutoSize = True : .Text = Caption : .Visible = True
    End With
    container.Controls.Add(mlbl)
    mlbl.Left = 5
    mlbl.Top = nTop
    nTop += mlbl.Height + 5

    container.Controls.Add(mpopoutControl)
    mpopoutControl.Top = nTop
    mpopoutControl.Anchor = AnchorStyles.Top Or AnchorStyles.Right
    mpopoutControl.TabStop = False
    mpopoutControl.Tag = Translations.gRM().LoadResString(10804)
    ParentSection.SetTooltipForControl(mpopoutControl, Translations.gRM().LoadResString(10814))
    If IsMappable And ShowMapperButton Then
      mcmdMapperButton = New Button
      container.Controls.Add(mcmdMapperButton)
      mcmdMapperButton.Top = nTop
      mcmdMapperButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
      mcmdMapperButton.Tag = MapperButtonTag
      mcmdMapperButton.Text = ""
      mcmdMapperButton.Image = GetImageFromSyntaxFileIconString(MapperButtonIcon)
      ParentSection.SetTooltipForControl(mcmdMapperButton, MapperButtonTooltip)
      ' The mapper button contributes fixed sizes of 25 high and 30 wide, not a preferred size.
      nButtonMaxHeight = Math.Max(nButtonMaxHeight, 25)
      nButtonMaxWidth = Math.Max(nButtonMaxWidth, 30)
    End If
    If mRepeatingColumnDefinition IsNot Nothing Then
      container.Controls.Add(mcmdColumns)
      mcmdColumns.Top = nTop
      mcmdColumns.Anchor = AnchorStyles.Top Or AnchorStyles.Left
      mcmdColumns.Tag = mRepeatingColumnDefinition.RepeatingButtonTag
      mcmdColumns.Text = mRepeatingColumnDefinition.RepeatingButtonCaption
      ParentSection.SetTooltipForControl(mcmdColumns, mRepeatingColumnDefinition.RepeatingButtonTooltip)
      With mcmdColumns.GetPreferredSize(Nothing)
        nButtonMaxHeight = Math.Max(nButtonMaxHeight, .Height)
        nButtonMaxWidth = Math.Max(nButtonMaxWidth, .Width)
      End With
    End If

    container.Controls.Add(mcmdDelete)
    mcmdDelete.Top = nTop
    mcmdDelete.Anchor = AnchorStyles.Top Or AnchorStyles.Left
    mcmdDelete.Tag = DeleteButtonTag
    mcmdDelete.Text = DeleteButtonCaption 
    ParentSection.SetTooltipForControl(mcmdDelete, DeleteButtonTooltip)
    With mcmdDelete.GetPreferredSize(Nothing)
      nButtonMaxHeight = Math.Max(nButtonMaxHeight, .Height)
      nButtonMaxWidth = Math.Max(nButtonMaxWidth, .Width)
    End With

    container.Controls.Add(mcmdAdd)
    mcmdAdd.Top = nTop
    mcmdAdd.Anchor = AnchorStyles.Top Or AnchorStyles.Left
    mcmdAdd.Tag = AddButtonTag
    mcmdAdd.Text = AddButtonCaption 
    ParentSection.SetTooltipForControl(mcmdAdd, AddButtonTooltip)
    With mcmdAdd.GetPreferredSize(Nothing)
      nButtonMaxHeight = Math.Max(nButtonMaxHeight, .Height)
      nButtonMaxWidth = Math.Max(nButtonMaxWidth, .Width)
    End With

    ' With preferred widths of 60 for Delete and 75 for Add, both become 75 wide; Add sits at 5
    ' and Delete at 10 + 75 = 85, leaving a 5 pixel gap.
    mcmdAdd.Height = nButtonMaxHeight
    mcmdAdd.Width = nButtonMaxWidth
    mcmdAdd.Left = 5
    mcmdDelete.Height = nButtonMaxHeight
    mcmdDelete.Width = nButtonMaxWidth
    mcmdDelete.Left = 10 + mcmdAdd.Width
    If mRepeatingColumnDefinition IsNot Nothing Then
      mcmdColumns.Height = nButtonMaxHeight
      mcmdColumns.Width = nButtonMaxWidth
      mcmdColumns.Left = mcmdDelete.Left + 5 + mcmdDelete.Width
    End If
    ' The popout button is square, as tall as the other buttons, and ends 10 pixels from the right
    ' edge; the mapper button sits 5 pixels to its left.
    mpopoutControl.Height = nButtonMaxHeight
    mpopoutControl.Width = mpopoutControl.Height
    mpopoutControl.Left = container.ClientSize.Width - 10 - mpopoutControl.Width
    If IsMappable And ShowMapperButton Then
      mcmdMapperButton.Height = nButtonMaxHeight
      mcmdMapperButton.Width = 30
      mcmdMapperButton.Left = mpopoutControl.Left - 5 - mcmdMapperButton.Width
    End If

    ' Which tab positions are exchanged depends on which optional buttons were created.
    If mRepeatingColumnDefinition IsNot Nothing Then
      If mcmdMapperButton IsNot Nothing Then
        SwapTabIndexValues(mcmdAdd, mcmdMapperButton)
        SwapTabIndexValues(mcmdDelete, mcmdColumns)
      Else
        SwapTabIndexValues(mcmdAdd, mcmdColumns)
      End If
    Else
      If mcmdMapperButton IsNot Nothing Then
        SwapTabIndexValues(mcmdAdd, mcmdMapperButton)
      Else
        SwapTabIndexValues(mcmdAdd, mcmdDelete)
      End If
    End If
    DisableMnemonicKeysIfNecessary()
    nTop += mcmdAdd.Height + 5

    container.Controls.Add(mDataGridView)
    mDataGridView.Top = nTop
    mDataGridView.Left = 5
    mDataGridView.Width = container.ClientSize.Width - 10 - mDataGridView.Left
    ' In a section holding only this array, the grid fills the rest of the container and follows
    ' its resizing; otherwise it has a fixed height of 150 and stretches only sideways.
    If ParentSection.IsSingleArraySection()
      mDataGridView.Height = container.ClientSize.Height - mDataGridView.Top - 5 - 2
      mDataGridView.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
    Else
      mDataGridView.Height = 150
      mDataGridView.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
    End If
    mHighlightSelectionBackColor = mDataGridView.RowsDefaultCellStyle.SelectionBackColor
    mHighlightSelectionForeColor = mDataGridView.RowsDefaultCellStyle.SelectionForeColor

    With mDataGridView
      .RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing
      .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
      .ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
      .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
      .ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableWithoutHeaderText
      .AllowUserToOrderColumns = False
      .AllowUserToAddRows = False
      .AllowUserToDeleteRows = False
    End With
    nTop += mDataGridView.Height + 5

    ' Does nothing if an earlier call, such as from OnSyntaxFileReadComplete, already made the
    ' columns.
    CreateColumnsIfNecessary()

    mDataGridView.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

    ' The grid's Tag starts as the first column's tag and afterwards follows the current column
    ' through the CurrentCellChanged handler.
    If columnInstances.Count > 0
      mDataGridView.Tag = columnInstances(0).Definition.Tag
    Else
      mDataGridView.Tag = ""
    End If
    mDataGridView.RowCount = 0
  End Sub

  ''' <summary>
  ''' Mnemonics are turned off for the buttons when the section holds other members; GoFullScreen
  ''' turns them on while the grid is alone in its form and calls this again on closing.
  ''' </summary>
  Private Sub DisableMnemonicKeysIfNecessary()
    If Not ParentSection.IsSingleArraySection()
      mcmdAdd.DisableMnemonicKeys()
      mcmdDelete.DisableMnemonicKeys()
      If mRepeatingColumnDefinition IsNot Nothing Then
        mcmdColumns.DisableMnemonicKeys()
      End If
    End If
  End Sub

  ''' <summary>
  ''' Reads an optional repeating block, the row count, and for comma-separated files a header line,
  ''' then the rows into mLinesFromDataFile. For line-per-value files with a real and an integer
  ''' column and no repeating column, two rows are the lines "2", "1.5", "3", "2.5", "4".
  ''' </summary>
  Protected Overrides Sub OnReadDataFromFile(ByVal file As CAbstractTextFile)

    Dim nRepeatingColumnCount As Integer = 0
    Dim iStartRepeatingColIndex As Integer = 0

    CreateColumnsIfNecessary()
    mbReadingDataFile = True

    'Delete any repeating columns already present, then create them again while reading:
    DeleteAllRepeatingColumnInstances()
    ' Repeating instances are inserted after the instance of the definition just before the
    ' repeating one, or at the start, with -1, when the repeating definition comes first.
    If mRepeatingColumnDefinition IsNot Nothing Then
      Dim iRepeatingColumnDefIndex As Integer = mRepeatingColumnDefinition.DefinitionIndex
      If iRepeatingColumnDefIndex = 0 Then
        iStartRepeatingColIndex = -1
      Else
        iStartRepeatingColIndex = columnDefinitions(iRepeatingColumnDefIndex - 1).InstanceIndex()
      End If

      Dim sLine As String = file.ReadNextLine
      ' Val reads a leading number and gives 0 for text without one, so an unreadable count means
      ' no repeating columns. In comma-separated files the IDs are not listed here but come from
      ' the header line.
      nRepeatingColumnCount = CInt(Val(sLine))
      If Not WriteDataAsCSV Then
        For iRepeatingColumn As Integer = 0 To nRepeatingColumnCount - 1
          sLine = file.ReadNextLine
          AddColumnInstance(mRepeatingColumnDefinition, iStartRepeatingColIndex, sLine)
          iStartRepeatingColIndex += 1
        Next
      End If
    End If

    Dim s As String = file.ReadNextLine
    mnDataFileLineCount = CInt(Val(s))
    ' The header line is read even when there are no rows, keeping the reader in step with what
    ' OnWriteDataToFile_CSV writes.
    If WriteDataAsCSV Then
      OnReadDataFromFile_CSVDataHeader(file, nRepeatingColumnCount, iStartRepeatingColIndex)
    End If
    If mnDataFileLineCount > 0 Then
      If WriteDataAsCSV Then
        OnReadDataFromFile_CSV(file, nRepeatingColumnCount, iStartRepeatingColIndex)
      Else
        OnReadDataFromFile_NotCSV(file)
      End If
    End If

    Trace.WriteLine("CArray(" & ID & ") OnReadDataFromFile complete")
  End Sub

  ''' <summary>
  ''' Reads one line per cell, row by row and column by column; browse-button columns are never
  ''' written, so their slots get empty strings without reading a line.
  ''' </summary>
  Private Sub OnReadDataFromFile_NotCSV(ByVal file As CAbstractTextFile)

    ReDim mLinesFromDataFile(mnDataFileLineCount - 1, columnInstances.Count - 1)

    Dim sValue As String
    For i As Integer = 0 To mnDataFileLineCount - 1
      For j As Integer = 0 To columnInstances.Count - 1
        Dim coldef As CArrayColumnDefinition = columnInstances(j).Definition
        If coldef.DataType = ArrayColumnDataTypeEnum.FilePathBrowseButton Or coldef.DataType = ArrayColumnDataTypeEnum.DirectoryPathBrowseButton Then
          sValue = ""
        Else
          sValue = file.ReadNextLine
        End If
        mLinesFromDataFile(i, j) = sValue
      Next
    Next

  End Sub

  ''' <summary>
  ''' Splits each row on commas and hands the fields to non-button columns in order, j2 counting
  ''' only columns that take a field. With columns real, file path, browse and integer, the line
  ''' "1.5,abc,7" gives 1.5, abc, an empty browse cell and 7.
  ''' </summary>
  Private Sub OnReadDataFromFile_CSV(ByVal file As CAbstractTextFile,
                                     ByVal nNumRepeatingColumns As Integer,
                                     ByVal iRepeatingColIndex As Integer)

    ReDim mLinesFromDataFile(mnDataFileLineCount - 1, columnInstances.Count - 1)
    For i As Integer = 0 To mnDataFileLineCount - 1
      Dim lpline As String = file.ReadNextLine
      Dim splits() As String = Split(lpline, ",")

      Dim j2 As Integer = 0
      For j As Integer = 0 To columnInstances.Count - 1
        Dim coldef As CArrayColumnDefinition = columnInstances(j).Definition
        If coldef.DataType = ArrayColumnDataTypeEnum.FilePathBrowseButton Or coldef.DataType = ArrayColumnDataTypeEnum.DirectoryPathBrowseButton Then
          mLinesFromDataFile(i, j) = ""
        Else
          mLinesFromDataFile(i, j) = splits(j2)
          j2 += 1
        End If
      Next
    Next

  End Sub

  ''' <summary>
  ''' Always consumes the header line, but uses it only with a repeating definition, taking each ID
  ''' from the field at the position its column will occupy. The For bounds are fixed when the loop
  ''' starts, so advancing iRepeatingColIndex inside only moves the insertion point: a start of 1
  ''' with two repeats reads fields 2 and 3 and inserts columns at 2 and 3.
  ''' </summary>
  Private Sub OnReadDataFromFile_CSVDataHeader(ByVal file As CAbstractTextFile,
                                               ByVal nNumRepeatingColumns As Integer,
                                               ByVal iRepeatingColIndex As Integer)
    Dim lpline As String = file.ReadNextLine
    If mRepeatingColumnDefinition IsNot Nothing Then
      Dim splits() As String = Split(lpline, ",")
      For j As Integer = iRepeatingColIndex + 1 To iRepeatingColIndex + nNumRepeatingColumns
        AddColumnInstance(mRepeatingColumnDefinition, iRepeatingColIndex, CStr(splits(j)))
        iRepeatingColIndex += 1
      Next
    End If

  End Sub

  ''' <summary>
  ''' Finishes a load: refreshes option lists so captions are known, converts each buffered value to
  ''' display form, sets the grid's row count, copies values in with normal colors, tags each row,
  ''' then clears mbReadingDataFile.
  ''' </summary>
  Protected Overrides Sub OnReadDataFromFileComplete()
    Dim sValue As String

    UpdateEnumColumns()

    If mnDataFileLineCount > 0 Then
      For i As Integer = 0 To mnDataFileLineCount - 1
        For j As Integer = 0 To columnInstances.Count - 1
          Dim colDef As CArrayColumnDefinition = columnInstances(j).Definition
          sValue = mLinesFromDataFile(i, j)
          sValue = colDef.ConvertDataStringToDisplayFormat(sValue)
          mLinesFromDataFile(i, j) = sValue
        Next
      Next
    End If
    mDataGridView.RowCount = mnDataFileLineCount

    For i As Integer = 0 To mnDataFileLineCount - 1
      For j As Integer = 0 To columnInstances.Count - 1
        mDataGridView(j, i).Value = mLinesFromDataFile(i, j)
        ResetCellColor(i, j)
      Next
      SetTagForRow(i)
    Next

    Trace.WriteLine("CArray(" & ID & ") OnReadDataFromFileComplete is complete")

    mbReadingDataFile = False
  End Sub

#End Region

  ''' <summary>
  ''' Returns the array to its initial state: sourced option lists are cleared, repeating columns
  ''' removed, rows emptied, and [Default], if set, loaded through the file reader. IsDirty is
  ''' cleared again at the end because loading and adding columns set it.
  ''' </summary>
  Public Overrides Sub ResetData()
    CreateColumnsIfNecessary()
    IsDirty = False
    For Each colInst In columnInstances
      Dim colDef = colInst.Definition
      ' Only options drawn from a ValuesSource are cleared; fixed options from the definition are
      ' kept.
      If colDef.ValuesSource <> "" Then
        colDef.Captions.Clear()
        colDef.Values.Clear()
      End If
    Next
    DeleteAllRepeatingColumnInstances()

    mbSuppressCellValidating = True
    mDataGridView.RowCount = 0
    mbSuppressCellValidating = False

    If [Default] <> "" Then
      Dim defFile As New CMultilineStringAsTextFile([Default])
      OnReadDataFromFile(defFile)
      OnReadDataFromFileComplete()
    End If
    IsDirty = False
  End Sub

  ''' <summary>
  ''' Writes in the order OnReadDataFromFile reads: the repeating count and, for line-per-value
  ''' files, each ID, then the row count, then the rows. EndEdit commits any cell still being
  ''' edited, and UpdateEnumColumns lets option captions be mapped to stored values.
  ''' </summary>
  Protected Overrides Sub OnWriteDataToFile(ByVal file As CAbstractTextFile)
    CreateColumnsIfNecessary()

    mDataGridView.EndEdit()
    UpdateEnumColumns()

    If mRepeatingColumnDefinition IsNot Nothing Then
      Dim lstRepeatingColIDs As New List(Of String)
      For Each colinst As CArrayColumnInstance In columnInstances
        If colinst.Definition.Repeating Then
          lstRepeatingColIDs.Add(colinst.RepeatingColumnID)
        End If
      Next
      ' Str leaves a leading space on positive numbers, so the count is trimmed, 3 becoming "3".
      file.AddLine(Trim(Str((lstRepeatingColIDs.Count))))
      If Not WriteDataAsCSV Then
        For Each RepID As String In lstRepeatingColIDs
          file.AddLine(RepID)
        Next
      End If
    End If

    file.AddLine(Trim(Str(mDataGridView.Rows.Count)))
    If WriteDataAsCSV Then
      OnWriteDataToFile_CSV(file)
    Else
      OnWriteDataToFile_NotCSV(file)
    End If

  End Sub

  ''' <summary>
  ''' Writes one line per non-button cell, converting display text to stored form: numbers through
  ''' the strict parsers and writing formatters, option captions to their values, dates to
  ''' year,month,day, and hidden columns to their definition's Value. Each cell's colors are reset,
  ''' so saving removes the default and error marking.
  ''' </summary>
  Private Sub OnWriteDataToFile_NotCSV(file As CAbstractTextFile)

    For i As Integer = 0 To mDataGridView.Rows.Count - 1
      For j As Integer = 0 To columnInstances.Count - 1
        Dim colDef As CArrayColumnDefinition = columnInstances(j).Definition
        Dim s As String = DirectCast(mDataGridView(j, i).Value, String)
        Select Case colDef.DataType
          Case ArrayColumnDataTypeEnum.FloatingPointData
            s = FormatDoubleForWriting(StrictCDbl(s))
          Case ArrayColumnDataTypeEnum.IntegerData
            s = FormatLongForWriting(StrictCInt(s))
          Case ArrayColumnDataTypeEnum.OptionData
            Dim bFound As Boolean = False
            For index As Integer = 0 To colDef.Captions.Count - 1
              If s = colDef.Captions(index) Then
                s = colDef.Values(index)
                bFound = True
                Exit For
              End If
            Next
            ' A caption with no match is an internal error unless the cell is empty, the array is
            ' disabled and the options come from a ValuesSource; then the empty text is written as
            ' it is.
            If Not bFound Then
              If s <> "" Or Enabled Or colDef.ValuesSource = "" Then
                InternalError("Enum column caption must be a valid selection")
              End If
            End If
          Case ArrayColumnDataTypeEnum.FilePathData
            s = CFilePathHelper.FilePathToDataLine(s)
          Case ArrayColumnDataTypeEnum.DirectoryPathData
            s = PathWithBackslash(s)
          Case ArrayColumnDataTypeEnum.DateData
            Dim dt As Date = CalendarCell.ParseFormattedString(s)
            s = TrimStr(dt.Year) & "," & TrimStr(dt.Month) & "," & TrimStr(dt.Day)
          Case ArrayColumnDataTypeEnum.NonDisplayData
            s = colDef.Value
          Case ArrayColumnDataTypeEnum.StringData
            'Nothing to do
          Case ArrayColumnDataTypeEnum.FilePathBrowseButton
            'Nothing to do
          Case ArrayColumnDataTypeEnum.DirectoryPathBrowseButton
            'Nothing to do
          Case Else
            InternalError("Unexpected colDef.DataType")
        End Select

        Select Case colDef.DataType
          Case ArrayColumnDataTypeEnum.FilePathBrowseButton, _
            ArrayColumnDataTypeEnum.DirectoryPathBrowseButton
          Case Else
            file.AddLine(s)
        End Select
        ResetCellColor(i, j)
      Next
    Next

  End Sub

  ''' <summary>
  ''' Writes a header line naming each column instance, using the ID for repeating columns and
  ''' CSVHeaderValue otherwise, then one comma-joined line per row with browse-button cells left
  ''' out. Left cuts the final comma off each line; cell conversion matches the line-per-value
  ''' writer.
  ''' </summary>
  Private Sub OnWriteDataToFile_CSV(file As CAbstractTextFile)
    Dim s As String = ""
    For Each ct As CArrayColumnInstance In columnInstances
      If ct.Definition.Repeating Then
        s &= ct.RepeatingColumnID & ","
      Else
        s &= ct.Definition.CSVHeaderValue & ","
      End If
    Next
    s = Left(s, Len(s) - 1)
    file.AddLine(s)

    For i As Integer = 0 To mDataGridView.Rows.Count - 1
      s = ""
      For j As Integer = 0 To columnInstances.Count - 1
        Dim colDef As CArrayColumnDefinition = columnInstances(j).Definition
        Dim sCellContents As String = DirectCast(mDataGridView(j, i).Value, String)
        Select Case colDef.DataType
          Case ArrayColumnDataTypeEnum.FloatingPointData
            sCellContents = FormatDoubleForWriting(StrictCDbl(sCellContents))
          Case ArrayColumnDataTypeEnum.IntegerData
            sCellContents = FormatLongForWriting(StrictCInt(sCellContents))
          Case ArrayColumnDataTypeEnum.OptionData
            Dim bFound As Boolean = False
            For index As Integer = 0 To colDef.Captions.Count - 1
              If sCellContents = colDef.Captions(index) Then
                sCellContents = colDef.Values(index)
                bFound = True
                Exit For
              End If
            Next
            If Not bFound Then
              If sCellContents <> "" Or Enabled Or colDef.ValuesSource = "" Then
                InternalError("Enum column caption must be a valid selection")
              End If
            End If
          Case ArrayColumnDataTypeEnum.FilePathData
            sCellContents = CFilePathHelper.FilePathToDataLine(sCellContents)
          Case ArrayColumnDataTypeEnum.DirectoryPathData
            sCellContents = PathWithBackslash(sCellContents)
          Case ArrayColumnDataTypeEnum.DateData
            Dim dt As Date = CalendarCell.ParseFormattedString(sCellContents)
            sCellContents = TrimStr(dt.Year) & "," & TrimStr(dt.Month) & "," & TrimStr(dt.Day)
          Case ArrayColumnDataTypeEnum.NonDisplayData
            sCellContents = colDef.Value
          Case ArrayColumnDataTypeEnum.StringData
            'Nothing to do
          Case ArrayColumnDataTypeEnum.FilePathBrowseButton
            'Nothing to do
          Case ArrayColumnDataTypeEnum.DirectoryPathBrowseButton
            'Nothing to do
          Case Else
            InternalError("Unexpected colDef.DataType")
        End Select

        Select Case colDef.DataType
          Case ArrayColumnDataTypeEnum.FilePathBrowseButton, _
            ArrayColumnDataTypeEnum.DirectoryPathBrowseButton
          Case Else
            s &= sCellContents & ","
        End Select
        ResetCellColor(i, j)
      Next
      s = Left(s, Len(s) - 1)
      file.AddLine(s)
    Next
  End Sub

  Public Overrides ReadOnly Property GetRowCount() As Integer
    Get
      Return mDataGridView.Rows.Count
    End Get
  End Property

  ''' <summary>
  ''' Returns the cell at Row and Col as a typed value: numbers parsed strictly, option captions
  ''' turned into stored values, directory paths passed through PathWithBackslash, dates parsed from
  ''' display text, browse buttons as empty strings and hidden columns as their definition's Value.
  ''' </summary>
  Public Overrides Function Cell(ByVal Row As Integer, ByVal Col As Integer) As CCell
    Dim s1 As String
    Dim colDef As CArrayColumnDefinition = columnInstances(Col).Definition

    s1 = DirectCast(mDataGridView(Col, Row).Value, String)
    Select Case colDef.DataType
      Case ArrayColumnDataTypeEnum.FloatingPointData
        Return New CDoubleCell(StrictCDbl(s1))
      Case ArrayColumnDataTypeEnum.IntegerData
        Return New CIntegerCell(StrictCInt(s1))
      Case ArrayColumnDataTypeEnum.OptionData
        Dim bFound As Boolean = False
        For iEnum As Integer = 0 To colDef.Captions.Count - 1
          If s1 = colDef.Captions(iEnum) Then
            s1 = colDef.Values(iEnum)
            bFound = True
            Exit For
          End If
        Next
        If Not bFound Then
          InternalError("Enum column caption must be a valid selection")
        End If
        Return New CStringCell(s1)
      Case ArrayColumnDataTypeEnum.FilePathData
        Return New CStringCell(s1)
      Case ArrayColumnDataTypeEnum.DirectoryPathData
        s1 = PathWithBackslash(s1)
        Return New CStringCell(s1)
      Case ArrayColumnDataTypeEnum.FilePathBrowseButton, _
        ArrayColumnDataTypeEnum.DirectoryPathBrowseButton
        Return New CStringCell("")
      Case ArrayColumnDataTypeEnum.StringData
        Return New CStringCell(s1)
      Case ArrayColumnDataTypeEnum.DateData
        Return New CDateCell(CalendarCell.ParseFormattedString(s1))
      Case ArrayColumnDataTypeEnum.NonDisplayData
        Return New CStringCell(colDef.Value)
      Case Else
    End Select

    InternalError("Unexpected colDef.DataType")
    Return Nothing
  End Function

  ''' <summary>
  ''' Checks cells column by column, so the bad cell reported is in the leftmost column that has
  ''' one, at its topmost bad row; it is made current and returned in ctr with its message. A
  ''' disabled array is always valid.
  ''' </summary>
  Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As Control) As Boolean

    If Not Enabled Then Return True

    Dim s As String

    mDataGridView.EndEdit()
    UpdateEnumColumns()

    For j As Integer = 0 To columnInstances.Count - 1
      For i As Integer = 0 To mDataGridView.Rows.Count - 1

        s = DirectCast(mDataGridView(j, i).Value, String)
        If Not PossibleCellValueIsValid(s, j, sMessage) Then
          mDataGridView.CurrentCell = mDataGridView.Rows(i).Cells(j)
          ctr = mDataGridView
          Return False
        End If

      Next
    Next

    sMessage = Nothing
    Return True
  End Function

  ''' <summary>
  ''' Overload for callers that do not need the reformatted text.
  ''' </summary>
  Private Function PossibleCellValueIsValid(ByVal sProposedNewCellContents As String, _
                                            ByVal iColInstanceIndex As Integer, _
                                            ByRef sMessage As String) As Boolean
    Dim sFormattedNewCellContents As String = ""
    Return PossibleCellValueIsValid( _
      sProposedNewCellContents, iColInstanceIndex, sMessage, sFormattedNewCellContents)
  End Function

  ''' <summary>
  ''' Checks a proposed text against the column's type and builds any message from the array
  ''' caption, the column caption and a reason. Only dates are reformatted: text accepted by
  ''' CalendarCell or Date.TryParse comes back in CalendarCell's format. In the option case the
  ''' local copy is replaced by the stored value, but the formatted result keeps the caption
  ''' assigned at the start.
  ''' </summary>
  Private Function PossibleCellValueIsValid(ByVal sProposedNewCellContents As String, _
                                            ByVal iColInstanceIndex As Integer, _
                                            ByRef sMessage As String, _
                                            ByRef sFormattedNewCellContents As String) As Boolean

    'sFormattedNewCellContents is only meaningful when PossibleCellValueIsValid returns True.
    sFormattedNewCellContents = sProposedNewCellContents
    Dim colDef As CArrayColumnDefinition = columnInstances(iColInstanceIndex).Definition
    Dim sColInstanceCaption As String = columnInstances(iColInstanceIndex).Caption
    Dim smin As String = Nothing, smax As String = Nothing

    smin = colDef.sMin
    smax = colDef.sMax
    Select Case colDef.DataType
      Case ArrayColumnDataTypeEnum.FloatingPointData, ArrayColumnDataTypeEnum.IntegerData
        If Not IsNumeric(sProposedNewCellContents) Then
          sMessage = Caption & vbNewLine & sColInstanceCaption & vbNewLine & Translations.gRM().LoadResString(10606)
          Return False
        End If
        ' Range is checked only when both limits are given; a column with only a minimum or only a
        ' maximum accepts any number.
        If Len(smin) > 0 And Len(smax) > 0 Then
          Dim dblMin As Double = StrictCDbl(smin)
          Dim dblMax As Double = StrictCDbl(smax)
          Dim sRangeErrorMessage As String
          sRangeErrorMessage = ManualRangeCheck(sProposedNewCellContents, dblMin, dblMax, True, _
                  If(colDef.DataType = ArrayColumnDataTypeEnum.IntegerData, NumberTypeEnum.OnlyIntegers, NumberTypeEnum.IntegersAndReals))
          If sRangeErrorMessage <> "" Then
            sMessage = Caption & vbNewLine & sColInstanceCaption & vbNewLine & sRangeErrorMessage
            Return False
          End If
        End If
      Case ArrayColumnDataTypeEnum.OptionData
        Dim bFound As Boolean = False
        For index As Integer = 0 To colDef.Captions.Count - 1
          If sProposedNewCellContents = colDef.Captions(index) Then
            sProposedNewCellContents = colDef.Values(index)
            bFound = True
            Exit For
          End If
        Next
        If Not bFound Then
          sMessage = Caption & vbNewLine & sColInstanceCaption & vbNewLine & Translations.gRM().LoadResString(10806)
          Return False
        End If
      Case ArrayColumnDataTypeEnum.DateData
        Dim dtProposed As Date
        If Not CalendarCell.TryParseFormattedString(sProposedNewCellContents, dtProposed) AndAlso _
          Not Date.TryParse(sProposedNewCellContents, dtProposed) Then
          sMessage = Caption & vbNewLine & sColInstanceCaption & vbNewLine & Translations.gRM().LoadResString(10807)
          Return False
        Else
          sFormattedNewCellContents = CalendarCell.FormatDate(dtProposed)
        End If
      Case ArrayColumnDataTypeEnum.FilePathData
        ' Existence is tested only when required and the text is not empty, so a blank path always
        ' passes.
        If colDef.PathMustExist And sProposedNewCellContents <> "" Then
          If Not File.Exists(sProposedNewCellContents) Then
            sMessage = Caption & vbNewLine & sColInstanceCaption & vbNewLine & Translations.gRM().LoadResString(10609)
            Return False
          End If
        End If
      Case ArrayColumnDataTypeEnum.DirectoryPathData
        If colDef.PathMustExist And sProposedNewCellContents <> "" Then
          If Not System.IO.Directory.Exists(sProposedNewCellContents) Then
            sMessage = Caption & vbNewLine & sColInstanceCaption & vbNewLine & Translations.gRM().LoadResString(10610)
            Return False
          End If
        End If
      Case ArrayColumnDataTypeEnum.StringData
        If Len(sProposedNewCellContents) > colDef.MaxLength Then
          sMessage = Caption & vbNewLine & sColInstanceCaption & vbNewLine & Translations.gRM().LoadResString(10808)
          Return False
        End If
        If WriteDataAsCSV Then
          If sProposedNewCellContents.Contains(",") OrElse sProposedNewCellContents.Contains(ControlChars.Quote) Then
            sMessage = Caption & vbNewLine & sColInstanceCaption & vbNewLine & Translations.gRM().LoadResString(10816)
            Return False
          End If
        End If
      Case ArrayColumnDataTypeEnum.FilePathBrowseButton
        'Nothing to do
      Case ArrayColumnDataTypeEnum.DirectoryPathBrowseButton
        'Nothing to do
      Case ArrayColumnDataTypeEnum.NonDisplayData
        'Nothing to do
      Case Else
        InternalError("Unexpected colDef.DataType")
    End Select

    'Everything's OK..
    sMessage = Nothing
    Return True
  End Function

  ''' <summary>
  ''' Applies enabled or disabled colors to headers, cells and buttons; nAFFECT lets even
  ''' error-marked cells take the new selection colors, and ResetAllCellColors then resets every
  ''' cell.
  ''' </summary>
  Protected Overrides Sub OnSetEnabled(ByVal newEnabled As Boolean)
    mDataGridView.Enabled = newEnabled
    'Set the DataGridView appearance according to enabled state:
    mDataGridView.EnableHeadersVisualStyles = False
    Dim headerColor As Color
    Dim cellColor As Color = CurrentBackColor()
    Dim textColor As Color = CurrentForeColor()
    If newEnabled Then
      headerColor = SystemColors.Control
    Else
      headerColor = SystemColors.Control
    End If
    For Each col As DataGridViewColumn In mDataGridView.Columns
      col.HeaderCell.Style.BackColor = headerColor
      col.HeaderCell.Style.ForeColor = textColor
    Next
    mDataGridView.RowsDefaultCellStyle.BackColor = cellColor
    mDataGridView.ForeColor = textColor
    SetSelectedCellColors(AffectErrorCellsEnum.nAFFECT)

    mlbl.Enabled = newEnabled
    mcmdAdd.Enabled = newEnabled
    mcmdDelete.Enabled = newEnabled
    If mRepeatingColumnDefinition IsNot Nothing Then
      mcmdColumns.Enabled = newEnabled
    End If
    If mcmdMapperButton IsNot Nothing Then
      mcmdMapperButton.Enabled = newEnabled
    End If
    mpopoutControl.Enabled = newEnabled

    ResetAllCellColors()
  End Sub

  Private Function CurrentForeColor() As Color
    'Returns the appropriate foreground color based on whether the object is enabled:
    If Enabled Then
      Return SystemColors.ControlText
    Else
      Return SystemColors.GrayText
    End If
  End Function

  Private Function CurrentBackColor() As Color
    'Returns the appropriate background color based on whether the object is enabled:
    If Enabled Then
      Return SystemColors.Window
    Else
      Return SystemColors.Control
    End If
  End Function

  ''' <summary>
  ''' The highlight colors are used only while the grid has focus and is enabled; otherwise selected
  ''' cells look like the rest.
  ''' </summary>
  Private Function CurrentSelectionForeColor() As Color
    Dim bEnabled As Boolean = Enabled
    If mDataGridView.Focused And bEnabled Then
      Return mHighlightSelectionForeColor
    Else
      Return CurrentForeColor()
    End If
  End Function

  Private Function CurrentSelectionBackColor() As Color
    Dim bEnabled As Boolean = Enabled
    If mDataGridView.Focused And bEnabled Then
      Return mHighlightSelectionBackColor
    Else
      Return CurrentBackColor()
    End If
  End Function

  ''' <summary>
  ''' Sets the default selection colors and each cell's own, which override them. A cell counts as
  ''' an error cell when either selection color equals the error palette, and nDONT_AFFECT leaves
  ''' such cells alone.
  ''' </summary>
  Private Sub SetSelectedCellColors(ByVal nAffectErrorCells As AffectErrorCellsEnum)
    mDataGridView.RowsDefaultCellStyle.SelectionBackColor = CurrentSelectionBackColor()
    mDataGridView.RowsDefaultCellStyle.SelectionForeColor = CurrentSelectionForeColor()

    For i As Integer = 0 To mDataGridView.RowCount - 1
      For j As Integer = 0 To columnInstances.Count - 1
        Dim bErrorCell As Boolean = mDataGridView(j, i).Style.SelectionBackColor = mErrorCellSelectionBackColor() _
          Or mDataGridView(j, i).Style.SelectionForeColor = mErrorCellSelectionForeColor()
        If nAffectErrorCells = AffectErrorCellsEnum.nAFFECT Or Not bErrorCell Then
          mDataGridView(j, i).Style.SelectionBackColor = CurrentSelectionBackColor()
          mDataGridView(j, i).Style.SelectionForeColor = CurrentSelectionForeColor()
        End If
      Next
    Next
  End Sub

  ''' <summary>
  ''' Depends only on IsMappable, not on ShowMapperButton.
  ''' </summary>
  Public Overrides Function IsMapperLayer() As Boolean
    Return Me.IsMappable
  End Function

  Protected Overrides Function GetMapperLayer_Worker() As SELTERAMapper.ILayer
    Return New CArrayMapperLayer(Me)
  End Function

  ''' <summary>
  ''' Clears all rows after OK; does nothing on an empty grid or on Cancel.
  ''' </summary>
  Private Sub DeleteAllRows_Prompt()
    If mDataGridView.RowCount = 0 Then Exit Sub
    If MsgBox(Translations.gRM().LoadResString(10809), MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub
    IsDirty = True
    mDataGridView.RowCount = 0
    RaiseEvent EntriesDeleted()
  End Sub

  ''' <summary>
  ''' The clipboard is cleared first, so a failed copy leaves it empty. ExternalException is what
  ''' Clipboard raises when it cannot be opened, and the user is asked to retry.
  ''' </summary>
  Private Sub CopySelectedCellsToClipboard()
    Clipboard.Clear()
    UpdateEnumColumns()
    If mDataGridView.GetCellCount(DataGridViewElementStates.Selected) > 0 Then
      Try
        Clipboard.SetDataObject(mDataGridView.GetClipboardContent)
      Catch outlookEx As ExternalException
        MsgBox("The Clipboard could not be accessed. Please try again.")
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Pastes tab-separated lines from the clipboard starting at the current cell, or at row 0 and
  ''' the first visible column of an empty grid. It needs at most one selected cell, grows the grid
  ''' if the paste runs past the last row, and validates each field, putting the column default in
  ''' error colors where a field is rejected.
  ''' </summary>
  Private Sub PasteRowsFromClipboard()
    ' An open cell edit would write its old text over the pasted value when it ends.
    mDataGridView.CancelEdit()
    mDataGridView.EndEdit()
    UpdateEnumColumns()
    If mDataGridView.GetCellCount(DataGridViewElementStates.Selected) > 1 Then
      MsgBox(Translations.gRM().LoadResString(10810))
      Exit Sub
    End If

    Dim sDataLines() As String, iDataLine As Integer
    Dim nStartPasteRow As Integer, iStartPasteCol As Integer, sPreviousValue As String
    Dim nSplits As Integer, iPasteCol As Integer, sNewValue As String
    Dim bFirstRowOfPaste As Integer, nPasteHeight As Integer
    Dim sNewCaption As String
    Dim sWarning As String, sFormattedNewValue As String
    Dim nCellsOnError As Integer = 0

    Dim timer As Stopwatch = Stopwatch.StartNew

    Trace.WriteLine("PasteRowsFromClipboard: about to attempt paste")
    Try
      ' Under Mono the grid's own copy ends its lines with LF alone.
      sDataLines = Split(Replace(Clipboard.GetText, vbCrLf, vbLf), vbLf)

      If mDataGridView.RowCount = 0 Then
        nStartPasteRow = 0
        iStartPasteCol = FirstVisibleColumn
      Else
        nStartPasteRow = mDataGridView.CurrentCell.RowIndex
        iStartPasteCol = mDataGridView.CurrentCell.ColumnIndex
      End If

      ' An extra blank line may be at the end of the clipboard.
      ' bFirstRowOfPaste points to the last line before the first blank line.
      bFirstRowOfPaste = LBound(sDataLines) - 1
      ' "1\t2\r\n3\t4\r\n" becomes the lines "1\t2", "3\t4" and "", so the loop stops at index 2,
      ' bFirstRowOfPaste is 1, and the paste is two lines high.
      For iDataLine = LBound(sDataLines) To UBound(sDataLines)
        If sDataLines(iDataLine).Length > 0 Then
          bFirstRowOfPaste = iDataLine
        Else
          Exit For
        End If
      Next

      ' If the first line is blank we don't want to do the Paste
      If bFirstRowOfPaste < LBound(sDataLines) Then Exit Sub

      nSplits = 0
      sPreviousValue = ""
      sNewCaption = ""
      nPasteHeight = bFirstRowOfPaste - LBound(sDataLines) + 1

      ' With five rows, a start at row 4 and a three-line paste, 4 + 3 > 4, so RowCount becomes 7
      ' and rows 5 and 6 get defaults and tags before values are written.
      If nStartPasteRow + nPasteHeight > mDataGridView.RowCount - 1 Then

        ' Add lines to the grid if necessary so that the full paste will fit.
        Dim nOldRowCount As Integer = mDataGridView.RowCount

        If nStartPasteRow + nPasteHeight > MaxEntries Then
          MsgBox(Translations.gRM().ExpandTranslation(10811, Generic.TrimStr(MaxEntries)))
          Exit Sub
        Else
          mDataGridView.RowCount = nStartPasteRow + nPasteHeight
          For i As Integer = nOldRowCount To mDataGridView.RowCount - 1
            For j As Integer = 0 To mDataGridView.ColumnCount - 1
              SetCellToDefaultValue(i, j, DefaultValueReasonEnum.nNEW_ROW)
            Next
            SetTagForRow(i)
          Next
        End If

      End If 'Add lines to the grid

      For iDataLine = LBound(sDataLines) To bFirstRowOfPaste
        Dim sSplits() As String = sDataLines(iDataLine).Split(ControlChars.Tab)

        nSplits = sSplits.GetLength(0)
        iPasteCol = iStartPasteCol
        ' Fields go to consecutive columns, skipping hidden NonDisplayData columns after the first
        ' field; fields past the last column are dropped.
        For j As Integer = 0 To sSplits.GetLength(0) - 1

          If j > 0 Then
            iPasteCol = iPasteCol + 1
            Do While iPasteCol < mDataGridView.ColumnCount AndAlso _
                columnInstances(iPasteCol).Definition.DataType = ArrayColumnDataTypeEnum.NonDisplayData
              iPasteCol = iPasteCol + 1
            Loop
          End If

          If iPasteCol >= mDataGridView.ColumnCount Then Exit For

          sNewValue = sSplits(j)
          ' Browse-button columns get empty text whatever the clipboard holds.
          If columnInstances(iPasteCol).Definition.DataType = ArrayColumnDataTypeEnum.FilePathBrowseButton _
          OrElse columnInstances(iPasteCol).Definition.DataType = ArrayColumnDataTypeEnum.DirectoryPathBrowseButton Then
            sNewValue = ""
          End If

          sWarning = Nothing
          sFormattedNewValue = ""
          If PossibleCellValueIsValid(sNewValue, iPasteCol, sWarning, sFormattedNewValue) Then
            'The proposed value is OK:
            sNewCaption = sFormattedNewValue
            sPreviousValue = DirectCast(mDataGridView(iPasteCol, nStartPasteRow).Value, String)
            mDataGridView(iPasteCol, nStartPasteRow).Value = sFormattedNewValue
            ResetCellColor(nStartPasteRow, iPasteCol)
          Else
            'The proposed value was not OK.. put default value in cell
            SetCellToDefaultValue(nStartPasteRow, iPasteCol, DefaultValueReasonEnum.nERROR)
            nCellsOnError = nCellsOnError + 1
          End If

          IsDirty = True
        Next

        nStartPasteRow = nStartPasteRow + 1
      Next
      If nCellsOnError > 0 Then
        ' Warn user that some of the values could not be set.
        Trace.WriteLine("PasteRowsFromClipboard: paste was only partially successful; " & Generic.TrimStr(nCellsOnError) & " cells could not be set")
        MessageBox.Show(String.Format(Translations.gRM().ExpandTranslation(10812, nCellsOnError)))
      End If

      ' A one-field paste is reported as a rename from the cell's old text to its new text, both
      ' empty if the field was rejected; any larger paste is reported through EntriesDeleted.
      If nSplits = 1 And nPasteHeight = 1 Then
        RaiseEvent EntryRenamed(iStartPasteCol, sPreviousValue, sNewCaption)
      Else
        RaiseEvent EntriesDeleted()  'if a set, length 1, just rename it
      End If
      timer.Stop()
      Dim elapsedTime As Single = timer.ElapsedMilliseconds
      Trace.WriteLine("PasteRowsFromClipboard: finished pasting it took " & Generic.TrimStr(elapsedTime) & " milliseconds. " & Now())

    Catch x As Exception
      Trace.WriteLine("PasteRowsFromClipboard: exception!" & vbCrLf & x.ToString())
      MsgBox(Translations.gRM().LoadResString(10813))
    End Try

  End Sub


  Private Sub mDataGridView_CellContentDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles mDataGridView.CellContentDoubleClick
    If e.RowIndex < 0 Or e.ColumnIndex < 0 Then Exit Sub
    Select Case columnInstances(e.ColumnIndex).Definition.DataType
      Case ArrayColumnDataTypeEnum.FilePathBrowseButton
        BrowseForFilePathColumn(e.ColumnIndex, e.RowIndex)
      Case ArrayColumnDataTypeEnum.DirectoryPathBrowseButton
        BrowseForDirectoryPathColumn(e.ColumnIndex, e.RowIndex)
    End Select
  End Sub

  ''' <summary>
  ''' A click on a browse button acts on the path column immediately to its left, where
  ''' CreateChildObject placed its definition.
  ''' </summary>
  Private Sub mDataGridView_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles mDataGridView.CellClick
    If e.RowIndex < 0 Or e.ColumnIndex < 0 Then Exit Sub
    Select Case columnInstances(e.ColumnIndex).Definition.DataType
      Case ArrayColumnDataTypeEnum.FilePathBrowseButton
        BrowseForFilePathColumn(e.ColumnIndex - 1, e.RowIndex)
      Case ArrayColumnDataTypeEnum.DirectoryPathBrowseButton
        BrowseForDirectoryPathColumn(e.ColumnIndex - 1, e.RowIndex)
    End Select
  End Sub

  ''' <summary>
  ''' Opens the file dialog seeded with the cell's text and filtered by the column's filter; the
  ''' column must be a file path column, and a cancelled dialog changes nothing.
  ''' </summary>
  Private Sub BrowseForFilePathColumn(ByVal iColumnInstanceIndex As Integer, _
                                      ByVal iRowIndex As Integer)

    Dim cd = columnInstances(iColumnInstanceIndex).Definition
    If cd.DataType <> ArrayColumnDataTypeEnum.FilePathData Then Return

    Dim sChosenFilePath As String = Nothing
    Dim bUserChoseSomethingToOpen As Boolean
    Dim sPreviousValue As String = DirectCast(mDataGridView(iColumnInstanceIndex, iRowIndex).Value, String)
    OpenDialog(sChosenFilePath, bUserChoseSomethingToOpen, cd.Filter, sPreviousValue)
    If Not bUserChoseSomethingToOpen Then Return

    mDataGridView(iColumnInstanceIndex, iRowIndex).Value = sChosenFilePath
    ResetCellColor(iRowIndex, iColumnInstanceIndex)
    mDataGridView.Refresh()
    IsDirty = True
  End Sub

  ''' <summary>
  ''' Opens the folder dialog seeded with the cell's text; the column must be a directory column,
  ''' and a cancelled dialog changes nothing.
  ''' </summary>
  Private Sub BrowseForDirectoryPathColumn(ByVal iColumnInstanceIndex As Integer, _
                                           ByVal iRowIndex As Integer)
    If columnInstances(iColumnInstanceIndex).Definition.DataType <> ArrayColumnDataTypeEnum.DirectoryPathData Then
      Exit Sub
    End If

    Dim sChosenDirectoryPath As String = Nothing
    Dim bUserChoseSomethingToOpen As Boolean
    Dim sPreviousValue As String = DirectCast(mDataGridView(iColumnInstanceIndex, iRowIndex).Value, String)
    BrowseForFolderDialog(sChosenDirectoryPath, bUserChoseSomethingToOpen, sPreviousValue)
    If Not bUserChoseSomethingToOpen Then Return

    mDataGridView(iColumnInstanceIndex, iRowIndex).Value = sChosenDirectoryPath
    ResetCellColor(iRowIndex, iColumnInstanceIndex)
    mDataGridView.Refresh()
    IsDirty = True
  End Sub

  ''' <summary>
  ''' Cell position and old value cached by CellValidating and compared by CellValidated to tell
  ''' whether an edit changed the value.
  ''' </summary>
  Private mPreviousValueColIndex As Integer
  Private mPreviousValueRowIndex As Integer
  Private msPreviousValue As String

  ''' <summary>
  ''' Validates an edit before it is committed; setting e.Cancel keeps the user in the cell until
  ''' the text passes.
  ''' </summary>
  Private Sub mDataGridView_CellValidating(ByVal sender As Object, ByVal e As DataGridViewCellValidatingEventArgs) Handles mDataGridView.CellValidating
    Trace.WriteLine("CArray.mDataGridView_CellValidating")

    If mbSuppressCellValidating Then
      Trace.WriteLine("CArray.mDataGridView_CellValidating has been suppressed.")
      Exit Sub
    End If
    ' Caching information about what is being validated.
    mPreviousValueColIndex = e.ColumnIndex
    mPreviousValueRowIndex = e.RowIndex
    msPreviousValue = DirectCast(mDataGridView(e.ColumnIndex, e.RowIndex).Value, String)

    Dim s As String = e.FormattedValue.ToString

    'can't work out column type directly from the grid. Must use internal column def.
    Dim sMessage As String
    ' While the mouse is over a browse button in the same row, a path cell is not validated, so
    ' the click can open the dialog even when the typed text is invalid.
    Select Case columnInstances(e.ColumnIndex).Definition.DataType
      Case ArrayColumnDataTypeEnum.FilePathData, ArrayColumnDataTypeEnum.DirectoryPathData
        Dim screenPoint As Point = mDataGridView.PointToClient(Cursor.Position)
        Dim hitTest As DataGridView.HitTestInfo = mDataGridView.HitTest(screenPoint.X, screenPoint.Y)
        If hitTest.Type = DataGridViewHitTestType.Cell Then
          Select Case columnInstances(hitTest.ColumnIndex).Definition.DataType
            Case ArrayColumnDataTypeEnum.FilePathBrowseButton, ArrayColumnDataTypeEnum.DirectoryPathBrowseButton
              If hitTest.RowIndex = e.RowIndex Then
                Trace.WriteLine("CArray.mDataGridView_CellValidating not validating file/dir path when browse button clicked.")
                Exit Sub
              End If
          End Select
        End If
    End Select

    sMessage = Nothing
    If Not PossibleCellValueIsValid(s, e.ColumnIndex, sMessage) Then
      Trace.WriteLine("CArray.mDataGridView_CellValidating: reporting validation warning")
      ReportInvalidValueFromValidatingEvent(sMessage)
      e.Cancel = True
    End If
  End Sub

  ''' <summary>
  ''' A changed value returns the cell to normal colors, removing the unedited color that defaults
  ''' receive; header rows, with index -1, are ignored.
  ''' </summary>
  Private Sub mDataGridView_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles mDataGridView.CellValueChanged
    If e.RowIndex < 0 Then Exit Sub

    If Not mbSuppressCellValueChangedFormatting Then
      ResetCellColor(e.RowIndex, e.ColumnIndex)
    End If
    IsDirty = True
  End Sub

  ''' <summary>
  ''' Keeps the grid's Tag equal to the current column instance's tag; EditingControlShowing passes
  ''' it on to the editing control.
  ''' </summary>
  Private Sub mDataGridView_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mDataGridView.CurrentCellChanged
    Dim iCol As Integer = mDataGridView.CurrentCellAddress.X
    If iCol <> -1 Then
      mDataGridView.Tag = columnInstances(iCol).Tag
    End If
  End Sub

  Private Sub mDataGridView_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mDataGridView.CurrentCellDirtyStateChanged
    If mDataGridView.IsCurrentCellDirty Then
      IsDirty = True
    End If
  End Sub

  ''' <summary>
  ''' Path cells get file-system suggestions in their text editor, files for file columns and
  ''' folders for directory columns.
  ''' </summary>
  Private Sub mDataGridView_EditingControlShowing(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs) Handles mDataGridView.EditingControlShowing
    If e.Control IsNot Nothing Then e.Control.Tag = mDataGridView.Tag
    If TypeOf e.Control Is TextBox Then
      Select Case columnInstances(mDataGridView.CurrentCell.ColumnIndex).Definition.DataType
        Case ArrayColumnDataTypeEnum.FilePathData
          Dim singleEditingBox As TextBox = DirectCast(e.Control, TextBox)
          singleEditingBox.AutoCompleteMode = Windows.Forms.AutoCompleteMode.Suggest
          singleEditingBox.AutoCompleteSource = Windows.Forms.AutoCompleteSource.FileSystem
        Case ArrayColumnDataTypeEnum.DirectoryPathData
          Dim singleEditingBox As TextBox = DirectCast(e.Control, TextBox)
          singleEditingBox.AutoCompleteMode = Windows.Forms.AutoCompleteMode.Suggest
          singleEditingBox.AutoCompleteSource = Windows.Forms.AutoCompleteSource.FileSystemDirectories
      End Select
    End If
  End Sub

  ' The key of the copy or paste that KeyDown has just done.
  Private mnCopyPasteKey As Keys

  ' Under Mono a letter opens the current cell's editor as it goes down, Ctrl+C and Ctrl+V too, and
  ' the editor then takes the copy or paste: a key held with Ctrl opens none. The key opens it again
  ' as it comes up, after Ctrl may have been released: KeyUp closes that one and takes the focus
  ' back from it.
  Private Sub mDataGridView_CellBeginEdit(ByVal sender As Object, ByVal e As DataGridViewCellCancelEventArgs) Handles mDataGridView.CellBeginEdit
    If (Control.ModifierKeys And Keys.Control) = Keys.Control Then e.Cancel = True
  End Sub

  Private Sub mDataGridView_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles mDataGridView.KeyUp
    If (e.KeyCode And Keys.KeyCode) = mnCopyPasteKey Then
      mDataGridView.CancelEdit()
      mDataGridView.Focus()
    End If
  End Sub

  ''' <summary>
  ''' Ctrl+C and Ctrl+Insert copy; Ctrl+V and Shift+Insert paste, but only when the grid is empty or
  ''' has a selection. The key is recorded for KeyUp.
  ''' </summary>
  Private Sub mDataGridView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles mDataGridView.KeyDown
    mnCopyPasteKey = Keys.None
    If (e.KeyCode And Keys.KeyCode) = Keys.C And e.Control _
       OrElse _
       (e.KeyCode And Keys.KeyCode) = Keys.Insert And e.Control _
      Then 'ctrl-c or ctrl-ins
      mnCopyPasteKey = e.KeyCode And Keys.KeyCode
      CopySelectedCellsToClipboard()
    End If

    If (e.KeyCode And Keys.KeyCode) = Keys.V And e.Control _
      OrElse _
      (e.KeyCode And Keys.KeyCode) = Keys.Insert And e.Shift _
      Then 'ctrl-v or shift-ins
      mnCopyPasteKey = e.KeyCode And Keys.KeyCode
      Dim nSelectedCells As Integer = mDataGridView.GetCellCount(DataGridViewElementStates.Selected)
      If mDataGridView.RowCount = 0 Or nSelectedCells > 0 Then
        PasteRowsFromClipboard()
      End If
    End If
  End Sub

  ''' <summary>
  ''' Applies the chosen caption to the option column in every row that had a selected cell when the
  ''' menu opened.
  ''' </summary>
  Private Sub RightClickSetColumnHandler(ByVal lstRows As List(Of Integer), _
                                         ByVal iDestColInstanceIndex As Integer, _
                                         ByVal sCaptionToUse As String)
    For Each iRow As Integer In lstRows
      mDataGridView(iDestColInstanceIndex, iRow).Value = sCaptionToUse
      ResetCellColor(iRow, iDestColInstanceIndex)
    Next
    IsDirty = True
  End Sub

  Private Sub ViewSelectedRowInMap(ByVal sMapperItemID As String)
    gMainForm.ShowMapperLayer(MapperLayerType, sMapperItemID)
  End Sub

  ''' <summary>
  ''' Rebuilds the menu on each right click, disposing the previous one: copy and paste, a mapper
  ''' item, option submenus, the repeating-columns item, delete all and full screen. The handlers
  ''' capture the row list and per-item values, so each item acts on the selection made before the
  ''' menu opened.
  ''' </summary>
  Private Sub mDataGridView_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mDataGridView.MouseClick
    If e.Button = Windows.Forms.MouseButtons.Right Then
      Dim nSelectedCells As Integer = mDataGridView.GetCellCount(DataGridViewElementStates.Selected)
      Dim nRowIndexWherePopupOpened As Integer = mDataGridView.HitTest(e.X, e.Y).RowIndex

      If mobjContextMenu IsNot Nothing Then
        mobjContextMenu.Dispose()
      End If
      Dim rcm As New ContextMenu
      mobjContextMenu = rcm

      'Copy mnu
      Dim mnu As New Windows.Forms.MenuItem(Translations.gRM().LoadResString(10603))
      mnu.Enabled = nSelectedCells > 0
      AddHandler mnu.Click, Sub() CopySelectedCellsToClipboard()
      rcm.MenuItems.Add(mnu)

      'Paste mnu
      mnu = New Windows.Forms.MenuItem(Translations.gRM().LoadResString(10604))
      ' Paste is offered on an empty grid, or when something is selected and the click landed on a
      ' row.
      mnu.Enabled = mDataGridView.RowCount = 0 Or (nSelectedCells > 0 And nRowIndexWherePopupOpened >= 0)
      AddHandler mnu.Click, Sub() PasteRowsFromClipboard()
      rcm.MenuItems.Add(mnu)

      'Determine which rows are currently selected

      Dim lstRows As New List(Of Integer)
      ' Several selected cells in one row count as that row once.
      For i As Integer = 0 To nSelectedCells - 1
        Dim nRow As Integer = mDataGridView.SelectedCells(i).RowIndex
        If Not (lstRows.Contains(nRow)) Then
          lstRows.Add(nRow)
        End If
      Next

      'here putting in the mapper menu item
      If Me.IsMappable And Me.ShowRightClickMapper And Not Me.IsFullScreen Then
        rcm.MenuItems.Add(New Windows.Forms.MenuItem("-"))
        Dim mnu_mapper As New Windows.Forms.MenuItem(Me.RightClickMapperCaption)
        ' The mapper item is usable only for a single selected row; its ID is taken from the row's
        ' tag as the menu opens, so it keeps naming that row even if others are deleted.
        mnu_mapper.Enabled = lstRows.Count = 1
        If mnu_mapper.Enabled Then
          Dim nMapperID As String = GetMapperIDFromRowNumber(lstRows(0))
          AddHandler mnu_mapper.Click, _
          Sub()
            ViewSelectedRowInMap(nMapperID)
          End Sub
        End If
        rcm.MenuItems.Add(mnu_mapper)
      End If

      'Currently enumeration columns are the only columns which support setting cell content via
      'the right-click menu:

      If nSelectedCells > 0 And columnInstances.Exists(Function(x) x.Definition.DataType = ArrayColumnDataTypeEnum.OptionData) Then
        'Determine which enumeration columns are loaded and add them to the context popup menu:
        UpdateEnumColumns()
        rcm.MenuItems.Add(New Windows.Forms.MenuItem("-"))

        For Each colInst As CArrayColumnInstance In columnInstances
          Dim colDef As CArrayColumnDefinition = colInst.Definition
          If colDef.DataType = ArrayColumnDataTypeEnum.OptionData Then
            Dim sCaption As String = Translations.gRM().ExpandTranslation(10614, colInst.Caption)
            Dim mnuCol As New Windows.Forms.MenuItem(sCaption)
            rcm.MenuItems.Add(mnuCol)

            For Each capt As String In colDef.Captions
              Dim mnu2 As New Windows.Forms.MenuItem(capt)
              mnuCol.MenuItems.Add(mnu2)
              ' Declared inside the loop so each submenu handler captures its own column index.
              Dim iDestColInstanceIndex As Integer = colDef.InstanceIndex()
              AddHandler mnu2.Click, _
              Sub()
                RightClickSetColumnHandler(lstRows, iDestColInstanceIndex, capt)
              End Sub
            Next

          End If
        Next

      End If

      If mRepeatingColumnDefinition IsNot Nothing Then
        rcm.MenuItems.Add(New Windows.Forms.MenuItem("-"))
        Dim mnu_columns As New Windows.Forms.MenuItem(mRepeatingColumnDefinition.RepeatingRightClickCaption)
        AddHandler mnu_columns.Click, Sub() AllowUserToEditRepeatingColumns()
        rcm.MenuItems.Add(mnu_columns)
      End If

      'Delete mnu
      rcm.MenuItems.Add(New Windows.Forms.MenuItem("-"))
      Dim mnuDelete As New Windows.Forms.MenuItem(Translations.gRM().LoadResString(10605))
      AddHandler mnuDelete.Click, Sub() DeleteAllRows_Prompt()
      rcm.MenuItems.Add(mnuDelete)

      'Full screen
      If Not IsFullScreen Then
        rcm.MenuItems.Add(New Windows.Forms.MenuItem("-"))
        Dim mnuFullScreen As New Windows.Forms.MenuItem(Translations.gRM().LoadResString(10814))
        AddHandler mnuFullScreen.Click, Sub() GoFullScreen()
        rcm.MenuItems.Add(mnuFullScreen)
      End If

      rcm.Show(mDataGridView, New Point(e.X, e.Y))
    End If
  End Sub

  ''' <summary>
  ''' Moves the label, buttons and grid out of their container into a modal sizable form the size of
  ''' the main window, and back when it closes. Positions, size and anchor are saved first for
  ''' FormClosing to restore, and a blank picture box covers the emptied area meanwhile. ShowDialog
  ''' blocks until the form closes, then the form and picture box are disposed.
  ''' </summary>
  Private Sub GoFullScreen()
    Dim frmModalGridEditing As New Form()
    Dim cmdMaximize As New Button
    frmModalGridEditing.FormBorderStyle = FormBorderStyle.Sizable
    frmModalGridEditing.Font = gMainForm.Font
    frmModalGridEditing.Width = gMainForm.Width
    frmModalGridEditing.Height = gMainForm.Height
    frmModalGridEditing.MinimizeBox = False
    frmModalGridEditing.ControlBox = False
    frmModalGridEditing.MinimumSize = gMainForm.MinimumSize
    AddHandler frmModalGridEditing.Shown, _
    Sub()
      frmModalGridEditing.Top = gMainForm.Top
      frmModalGridEditing.Left = gMainForm.Left
      IsFullScreen = True
    End Sub
    ' Display a caption in the frmModalGridEditing title bar.
    frmModalGridEditing.Text = Translations.gRM().LoadResString(10814)
    ' Formatting of the pop-up controls
    Dim ptTopLeftBeforePopUp As Point = mDataGridView.Location
    Dim szBeforePopUp As Size = mDataGridView.Size
    Dim anchorStyleBeforePopup As AnchorStyles = mDataGridView.Anchor
    Dim ptMlblTopLeftBeforePopUp As Point = mlbl.Location
    Dim ptMcmdAddTopLeftBeforePopUp As Point = mcmdAdd.Location
    Dim ptMcmdDeleteTopLeftBeforePopUp As Point = mcmdDelete.Location
    Dim ptMcmdColumnsTopLeftBeforePopUp As Point
    If mRepeatingColumnDefinition IsNot Nothing Then
      ptMcmdColumnsTopLeftBeforePopUp = mcmdColumns.Location
    End If
    Dim ptMcmdMapperButtonTopLeftBeforePopUp As Point
    If mcmdMapperButton IsNot Nothing Then
      ptMcmdMapperButtonTopLeftBeforePopUp = mcmdMapperButton.Location
    End If

    Dim picShadowGrid As New PictureBox
    picShadowGrid.Parent = mDataGridView.Parent
    picShadowGrid.Top = Math.Min(mlbl.Top, mcmdAdd.Top)
    picShadowGrid.Left = mDataGridView.Left
    picShadowGrid.Height = mDataGridView.Height + (mDataGridView.Top - picShadowGrid.Top)
    picShadowGrid.Width = mDataGridView.Width

    cmdMaximize.Size = mcmdAdd.Size
    cmdMaximize.Text = Translations.gRM().LoadResString(9)
    cmdMaximize.Anchor = AnchorStyles.Top Or AnchorStyles.Right

    Const BORDER_SIZE As Integer = 5
    Dim x As Integer = BORDER_SIZE
    Dim groupBorderParent As Control = mDataGridView.Parent

    mlbl.Parent = frmModalGridEditing
    mlbl.Top = x
    mlbl.Left = 0
    x += mlbl.Height + 5

    mcmdAdd.Parent = frmModalGridEditing
    mcmdAdd.Top = x
    mcmdAdd.Left = 5

    mcmdDelete.Parent = frmModalGridEditing
    mcmdDelete.Top = x
    mcmdDelete.Left = mcmdAdd.Left + mcmdAdd.Width + 5

    If mRepeatingColumnDefinition IsNot Nothing Then
      mcmdColumns.Parent = frmModalGridEditing
      mcmdColumns.Top = x
      mcmdColumns.Left = mcmdDelete.Left + mcmdDelete.Width + 5
    End If

    cmdMaximize.Parent = frmModalGridEditing
    cmdMaximize.Top = x
    cmdMaximize.Left = frmModalGridEditing.ClientRectangle.Width - cmdMaximize.Width - (2 * BORDER_SIZE)

    If mcmdMapperButton IsNot Nothing Then
      mcmdMapperButton.Parent = frmModalGridEditing
      mcmdMapperButton.Top = x
      mcmdMapperButton.Left = cmdMaximize.Left - 5 - mcmdMapperButton.Width
      ' The mapper button is hidden in full-screen mode and shown again in FormClosed.
      mcmdMapperButton.Visible = False
    End If

    ' Mnemonics work while the grid is alone in the form; DisableMnemonicKeysIfNecessary restores
    ' the section rule on closing.
    mcmdAdd.EnableMnemonicKeys()
    mcmdDelete.EnableMnemonicKeys()
    If mRepeatingColumnDefinition IsNot Nothing Then
      mcmdColumns.EnableMnemonicKeys()
    End If

    x += mcmdAdd.Height + 5
    mDataGridView.Parent = frmModalGridEditing
    mDataGridView.Top = x
    mDataGridView.Left = 0
    mDataGridView.Width = frmModalGridEditing.ClientRectangle.Width
    mDataGridView.Height = frmModalGridEditing.ClientRectangle.Height - mDataGridView.Top
    mDataGridView.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or _
                           AnchorStyles.Left Or AnchorStyles.Right

    AddHandler cmdMaximize.Click, _
    Sub()
      frmModalGridEditing.Close()
    End Sub
    AddHandler frmModalGridEditing.FormClosed, _
    Sub()
      If mcmdMapperButton IsNot Nothing Then
        mcmdMapperButton.Visible = True
        ' Focus is set after a delay read through ReadWriteINIInteger, with 10 ms passed as its
        ' default, so it comes after the controls have moved back; SynchronizingObject runs
        ' Elapsed on the grid's thread, and the timer fires once and disposes itself.
        Dim nFocusDelayMS As Integer = ReadWriteINIInteger("MapperQUAD", "ArrayReparentingFocusDelayMS", 10, "")
        Dim tmrFocus As New System.Timers.Timer(nFocusDelayMS) With {.SynchronizingObject = mDataGridView}
        AddHandler tmrFocus.Elapsed, _
        Sub()
          Trace.WriteLine("Wait for reparenting to complete, before setting focus to the Array")
          mDataGridView.Focus()
          tmrFocus.Dispose()
        End Sub
        tmrFocus.AutoReset = False
        tmrFocus.Enabled = True
      End If
    End Sub
    AddHandler frmModalGridEditing.FormClosing, _
    Sub()
      mDataGridView.EndEdit()
      ' A plain anchor first: with the full-screen anchors the old parent shrinks the grid to nothing.
      mDataGridView.Anchor = AnchorStyles.Top Or AnchorStyles.Left
      mDataGridView.Parent = groupBorderParent
      mcmdAdd.Parent = groupBorderParent
      mcmdDelete.Parent = groupBorderParent
      If mRepeatingColumnDefinition IsNot Nothing Then
        mcmdColumns.Parent = groupBorderParent
      End If
      If mcmdMapperButton IsNot Nothing Then
        mcmdMapperButton.Parent = groupBorderParent
      End If
      mlbl.Parent = groupBorderParent
      mDataGridView.Location = ptTopLeftBeforePopUp
      mDataGridView.Size = szBeforePopUp
      mDataGridView.Anchor = anchorStyleBeforePopup
      mlbl.Location = ptMlblTopLeftBeforePopUp
      mcmdAdd.Location = ptMcmdAddTopLeftBeforePopUp
      mcmdDelete.Location = ptMcmdDeleteTopLeftBeforePopUp
      If mRepeatingColumnDefinition IsNot Nothing Then
        mcmdColumns.Location = ptMcmdColumnsTopLeftBeforePopUp
      End If
      If mcmdMapperButton IsNot Nothing Then
        mcmdMapperButton.Location = ptMcmdMapperButtonTopLeftBeforePopUp
      End If
      picShadowGrid.Parent = Nothing
      ' Bringing the returned controls to the front puts them above the controls that stayed in
      ' the container.
      mlbl.BringToFront()
      mcmdAdd.BringToFront()
      mcmdDelete.BringToFront()
      If mRepeatingColumnDefinition IsNot Nothing Then
        mcmdColumns.BringToFront()
      End If
      If mcmdMapperButton IsNot Nothing Then
        mcmdMapperButton.BringToFront()
      End If
      mDataGridView.BringToFront()
      DisableMnemonicKeysIfNecessary()
      IsFullScreen = False
    End Sub
    mfrmModalGridEditing = frmModalGridEditing
    frmModalGridEditing.ShowDialog(gMainForm)
    frmModalGridEditing.Dispose()
    picShadowGrid.Dispose()
    'Tidying is carried out in the FormClosing handler.
  End Sub

  ''' <summary>
  ''' Returns IntPtr's zero value when not in full-screen mode.
  ''' </summary>
  Friend Function FullScreenWindowHandle() As IntPtr
    If IsFullScreen Then
      Return mfrmModalGridEditing.Handle
    Else
      Return Nothing
    End If

  End Function

  Private Sub mpopoutControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mpopoutControl.Click
    If Enabled And Not IsFullScreen Then
      GoFullScreen()
    End If
  End Sub

  ''' <summary>
  ''' Gives each browse-button cell the tooltip copied from its path column.
  ''' </summary>
  Private Sub mDataGridView_CellFormatting(ByVal sender As Object, ByVal e As Windows.Forms.DataGridViewCellFormattingEventArgs) Handles mDataGridView.CellFormatting
    If e.ColumnIndex < 0 Or e.RowIndex < 0 Then Exit Sub
    Dim cd As CArrayColumnDefinition = columnInstances(e.ColumnIndex).Definition
    Select Case cd.DataType
      Case ArrayColumnDataTypeEnum.FilePathBrowseButton, ArrayColumnDataTypeEnum.DirectoryPathBrowseButton
        mDataGridView.Rows(e.RowIndex).Cells(e.ColumnIndex).ToolTipText = cd.BrowseTooltip
    End Select
  End Sub

  Private Sub mcmdMapperButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mcmdMapperButton.Click
    gMainForm.ShowMapperLayer(MapperLayerType, "")
  End Sub

  Private Sub mcmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mcmdAdd.Click
    Dim sMessage As String = ""
    AttemptAdd(sMessage)
    If sMessage <> "" Then
      MsgBox(sMessage)
    End If
  End Sub

  ''' <summary>
  ''' Adds one row at the end with a fresh tag and each column's default, focuses the grid on the
  ''' row's first visible cell and returns its index. With MaxEntries 10000 and 10000 rows it
  ''' returns -1 and puts the limit message in sWarning.
  ''' </summary>
  Public Function AttemptAdd(ByRef sWarning As String) As Integer
    'returns index of new element or -1 on failure, with reason for failure in sWarning

    mDataGridView.EndEdit()

    If mDataGridView.RowCount >= MaxEntries Then
      sWarning = Translations.gRM().ExpandTranslation(10811, TrimStr(MaxEntries))
      Return -1
    End If

    mDataGridView.RowCount = mDataGridView.RowCount + 1
    Dim i As Integer = mDataGridView.RowCount - 1
    SetTagForRow(i)
    For j As Integer = 0 To columnInstances.Count - 1
      SetCellToDefaultValue(i, j, DefaultValueReasonEnum.nNEW_ROW)
    Next
    Dim bOkayToProceed As Boolean = False
    SafeSetFocus(mDataGridView, bOkayToProceed)
    mDataGridView.CurrentCell = mDataGridView.Rows(i).Cells(FirstVisibleColumn)
    IsDirty = True

    sWarning = ""
    Return i

  End Function

  ''' <summary>
  ''' Returns the index of the first visible column; the loop needs at least one visible column to
  ''' end.
  ''' </summary>
  Friend Function FirstVisibleColumn() As Integer
    Dim i As Integer = 0
    While Not mDataGridView.Columns(i).Visible
      i += 1
    End While
    Return i
  End Function

  Private Sub SetTagForRow(ByVal iRow As Integer)
    ' The Tag for any row, must be a fixed value for life time
    ' of the row as the MapperID is used to determined the
    ' row that it relates
    If mlTagCounter = Long.MaxValue Then
      mlTagCounter = 0
    Else
      mlTagCounter += 1
    End If
    mDataGridView.Rows(iRow).Tag = mlTagCounter
  End Sub

  ''' <summary>
  ''' The ID is the tag's decimal text, tag 42 giving "42"; Trim removes the leading space Str adds.
  ''' </summary>
  Friend Function GetMapperIDFromRowNumber(ByVal iRow As Integer) As String
    Return Trim(Str(DirectCast(mDataGridView.Rows(iRow).Tag, Long)))
  End Function

  ''' <summary>
  ''' Finds a row by linear search of the tags and returns -1 when no row has that ID;
  ''' Convert.ToInt64 throws on text that is not a whole number.
  ''' </summary>
  Friend Function GetRowNumberFromMapperID(ByVal sID As String) As Integer

    Dim lID, lNum As Int64

    lNum = Convert.ToInt64(sID, System.Globalization.CultureInfo.InvariantCulture)
    For i As Integer = 0 To mDataGridView.RowCount - 1
      lID = DirectCast(mDataGridView.Rows(i).Tag, Long)
      If lNum = lID Then
        Return i
      End If
    Next
    Return -1

  End Function

  Private Sub mcmdColumns_Click(ByVal sender As Object, ByVal e As EVentArgs) Handles mcmdColumns.Click
    AllowUserToEditRepeatingColumns()
  End Sub

  ''' <summary>
  ''' Deletes every row holding a selected cell, raising EntriesDeleted once.
  ''' </summary>
  Private Sub mcmdDelete_Click(ByVal sender As Object, ByVal e As EVentArgs) Handles mcmdDelete.Click
    mDataGridView.EndEdit()

    If mDataGridView.SelectedCells.Count <> 0 Then
      Dim lstRows As New List(Of Integer)
      For Each cell As DataGridViewCell In mDataGridView.SelectedCells
        If Not lstRows.Contains(cell.RowIndex) Then
          lstRows.Add(cell.RowIndex)
        End If
      Next
      'must sort list because we must delete in reverse order,
      'otherwise indices become corrupt the first time an index is deleted
      lstRows = lstRows.OrderByDescending(Function(rowIndex) rowIndex).ToList
      For Each iRow As Integer In lstRows
        mDataGridView.Rows.RemoveAt(iRow)
      Next
      RaiseEvent EntriesDeleted()
      IsDirty = True
    End If
  End Sub

  ''' <summary>
  ''' Removes the given row; it always returns True with an empty warning.
  ''' </summary>
  Public Function AttemptDelete(ByVal iRow As Integer, ByRef sWarning As String) As Boolean
    'Should return false on failure.
    'should place warning in sWarning if it can be determined.
    mDataGridView.EndEdit()
    mDataGridView.Rows.RemoveAt(iRow)
    RaiseEvent EntriesDeleted()
    IsDirty = True

    sWarning = ""
    Return True
  End Function

  ''' <summary>
  ''' Writes the column's default into one cell, converting the definition's Default text to display
  ''' form, and colors it as unedited or, for nERROR, as an error. A real Default of "2.50" becomes
  ''' "2.5", an integer Default of "3.7" becomes "3", and an empty numeric Default becomes "0".
  ''' </summary>
  Private Sub SetCellToDefaultValue(ByVal iRow As Integer, _
                                    ByVal iColInstanceIndex As Integer, _
                                    ByVal nReason As DefaultValueReasonEnum)
    Dim colDef As CArrayColumnDefinition = columnInstances(iColInstanceIndex).Definition
    Dim sColumnCaption As String = columnInstances(iColInstanceIndex).Caption()
    Dim s As String = colDef.Default
    Select Case colDef.DataType
      Case ArrayColumnDataTypeEnum.FloatingPointData
        If s = "" Then s = "0"
        s = Format(Val(s), "")
      Case ArrayColumnDataTypeEnum.IntegerData
        If s = "" Then s = "0"
        s = Format(Int(Val(s)), "")
      Case ArrayColumnDataTypeEnum.OptionData
        ' Fixed options match the trimmed Default against each stored value ignoring case and put
        ' the matching caption in the cell; an empty Default takes the first value.
        If colDef.ValuesSource = "" Then
          If s = "" Then s = colDef.Values(0)
          Dim bFound As Boolean = False
          For iEnum As Integer = 0 To colDef.Captions.Count - 1
            If UCase(Trim(s)) = UCase(colDef.Values(iEnum)) Then
              s = colDef.Captions(iEnum)
              bFound = True
              Exit For
            End If
          Next
          If Not bFound Then
            InternalError("Incorrect value for enum column '" & sColumnCaption & "'")
          End If
        Else
          ' Sourced options are refreshed and the first stored value is used; an empty list leaves
          ' the Default text in place.
          UpdateEnumColumns()
          If colDef.Values.Count > 0 Then
            s = colDef.Values(0)
          End If
        End If
      Case ArrayColumnDataTypeEnum.FilePathData
        If s <> "" Then
          s = CFilePathHelper.ExtractPathFromDataFileLine(s, ID & "(" & iColInstanceIndex & ")")
          s = ReplaceInstallDir(s)
        End If
      Case ArrayColumnDataTypeEnum.DirectoryPathData
        If s <> "" Then
          s = ReplaceInstallDir(s)
        End If
      Case ArrayColumnDataTypeEnum.FilePathBrowseButton, _
        ArrayColumnDataTypeEnum.DirectoryPathBrowseButton
        s = ""
      Case ArrayColumnDataTypeEnum.StringData
        If Len(s) > colDef.MaxLength Then
          Trace.WriteLine("Default value for string column '" & sColumnCaption & "' is too long.")
          s = Left(s, colDef.MaxLength)
        End If
      Case ArrayColumnDataTypeEnum.DateData
        Dim da As Date
        ' A Default must be three comma-separated numbers for year, month and day; an empty
        ' Default uses a fixed date built with DateSerial.
        If s = "" Then
          da = DateSerial(1900, 1, 1)
        Else
          Dim splits() As String = Split(s, ",")
          If UBound(splits) <> 2 Then Throw New Exception("Expected three values in Default for DateColumn" & ErrorMessageHint())
          da = DateSerial(CInt(Val(splits(0))), CInt(Val(splits(1))), CInt(Val(splits(2))))
        End If
        s = CalendarCell.FormatDate(da)
      Case ArrayColumnDataTypeEnum.NonDisplayData
        s = colDef.Value
      Case Else
        InternalError("Unexpected colDef.DataType")
    End Select

    mbSuppressCellValueChangedFormatting = True
    mDataGridView(iColInstanceIndex, iRow).Value = s
    mbSuppressCellValueChangedFormatting = False
    mDataGridView(iColInstanceIndex, iRow).Style.ForeColor = mUneditedCellForeColor()
    If nReason = DefaultValueReasonEnum.nERROR Then
      mDataGridView(iColInstanceIndex, iRow).Style.BackColor = mErrorCellBackColor()
    Else
      mDataGridView(iColInstanceIndex, iRow).Style.BackColor = CurrentBackColor()
    End If
    If nReason = DefaultValueReasonEnum.nERROR Then
      mDataGridView(iColInstanceIndex, iRow).Style.SelectionBackColor = mErrorCellSelectionBackColor()
      mDataGridView(iColInstanceIndex, iRow).Style.SelectionForeColor = mErrorCellSelectionForeColor()
    Else
      mDataGridView(iColInstanceIndex, iRow).Style.SelectionBackColor = CurrentSelectionBackColor()
      mDataGridView(iColInstanceIndex, iRow).Style.SelectionForeColor = CurrentSelectionForeColor()
    End If

  End Sub

  Private Sub ResetAllCellColors()
    'Returns cell color to enabled or disabled color.
    For i As Integer = 0 To mDataGridView.RowCount - 1
      For j As Integer = 0 To columnInstances.Count - 1
        ResetCellColor(i, j)
      Next
    Next
  End Sub

  ''' <summary>
  ''' Restores the normal enabled or disabled colors, clearing unedited and error coloring.
  ''' </summary>
  Friend Sub ResetCellColor(ByVal iRow As Integer, _
                            ByVal iColInstanceIndex As Integer)
    'Returns cell color to enabled or disabled color.
    Dim newForeColor As Color = CurrentForeColor()

    mDataGridView(iColInstanceIndex, iRow).Style.ForeColor = newForeColor
    mDataGridView(iColInstanceIndex, iRow).Style.BackColor = CurrentBackColor()
    mDataGridView(iColInstanceIndex, iRow).Style.SelectionBackColor = CurrentSelectionBackColor()
    mDataGridView(iColInstanceIndex, iRow).Style.SelectionForeColor = CurrentSelectionForeColor()
  End Sub

  ''' <summary>
  ''' The color is read through ReadWriteINIInteger under Appearance only on the first call and kept
  ''' in Static locals, so later calls return the same value.
  ''' </summary>
  Private Shared Function mUneditedCellForeColor() As Color
    Static g As Boolean, c As Color
    If Not g Then
      c = Color.FromArgb(ReadWriteINIInteger("Appearance", "UneditedCellColor", Color.Blue.ToArgb, ""))
      g = True
    End If
    Return c
  End Function
  Private Shared Function mErrorCellBackColor() As Color
    Static g As Boolean, c As Color
    If Not g Then
      c = Color.FromArgb(ReadWriteINIInteger("Appearance", "ErrorCellBackColor", Color.LightPink.ToArgb, ""))
      g = True
    End If
    Return c
  End Function
  Private Shared Function mErrorCellSelectionBackColor() As Color
    Static g As Boolean, c As Color
    If Not g Then
      c = Color.FromArgb(ReadWriteINIInteger("Appearance", "ErrorCellSelectionBackColor", Color.DarkRed.ToArgb, ""))
      g = True
    End If
    Return c
  End Function
  Private Shared Function mErrorCellSelectionForeColor() As Color
    Static g As Boolean, c As Color
    If Not g Then
      c = Color.FromArgb(ReadWriteINIInteger("Appearance", "ErrorCellSelectionForeColor", Color.White.ToArgb, ""))
      g = True
    End If
    Return c
  End Function

#Region "Column changes"
  ''' <summary>
  ''' After the syntax file is parsed, creates the columns, lets each definition finish its own
  ''' setup, and fills option lists.
  ''' </summary>
  Public Overrides Sub OnSyntaxFileReadComplete()
    CreateColumnsIfNecessary()
    For Each colDef As CArrayColumnDefinition In columnDefinitions
      colDef.OnSyntaxFileReadComplete()
    Next
    UpdateEnumColumns()
  End Sub

  ''' <summary>
  ''' Calls UpdateChoices on every definition, whether or not it has options.
  ''' </summary>
  Private Sub UpdateEnumColumns(Optional ByVal bShowMessages As Boolean = False)
    For Each col As CArrayColumnDefinition In columnDefinitions
      'UpdateChoices will clear and then rebuild the enumCol list
      ' This only needs to be done if there will be a drop down list
      col.UpdateChoices(bShowMessages, "", "")
    Next
  End Sub

  ''' <summary>
  ''' Entering the grid refreshes options with messages shown; a visibility change refreshes them
  ''' silently.
  ''' </summary>
  Private Sub mDataGridView_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mDataGridView.Enter
    If mDataGridView.Enabled Then UpdateEnumColumns(True)
  End Sub
  Private Sub mDataGridView_VisibleChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mDataGridView.VisibleChanged
    If mDataGridView.Enabled And mDataGridView.Visible Then UpdateEnumColumns()
  End Sub
#End Region

  ''' <summary>
  ''' Focus changes switch selected cells between highlight and plain colors, leaving error cells
  ''' marked.
  ''' </summary>
  Private Sub mDataGridView_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mDataGridView.GotFocus
    SetSelectedCellColors(AffectErrorCellsEnum.nDONT_AFFECT)
  End Sub

  Private Sub mDataGridView_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mDataGridView.LostFocus
    SetSelectedCellColors(AffectErrorCellsEnum.nDONT_AFFECT)
  End Sub

  Private Sub mDataGridView_CellPainting( _
         ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs) Handles mDataGridView.CellPainting
    ' Custom cell paint event to draw a small icon in our button column cells.  
    ' The column is used when a FilePath can be choosen from a browse dialog
    If e.ColumnIndex < 0 Or e.RowIndex < 0 Then Exit Sub

    Select Case columnInstances(e.ColumnIndex).Definition.DataType
      Case ArrayColumnDataTypeEnum.FilePathBrowseButton, ArrayColumnDataTypeEnum.DirectoryPathBrowseButton
        ' The cell is painted normally, the icon is drawn 4 pixels in and 2 down, and Handled is
        ' set so the grid does not paint over it.
        e.Paint(e.CellBounds, DataGridViewPaintParts.All)
        Using bm As Bitmap = My.Resources.OpenIcon
          e.Graphics.DrawImage( _
               bm, _
             e.CellBounds.Left + 4, _
            e.CellBounds.Top + 2, bm.Width, bm.Height)
        End Using
        e.Handled = True
    End Select
  End Sub

  ''' <summary>
  ''' Raised after one cell's value changes through editing or a one-field paste, with the column
  ''' instance index and the old and new text.
  ''' </summary>
  Friend Event EntryRenamed(ByVal columnInstanceIndex As Integer, ByVal oldName As String, ByVal newName As String)
  ''' <summary>
  ''' Raised after rows are deleted or cleared, and after pastes of more than one field.
  ''' </summary>
  Friend Event EntriesDeleted()

  ''' <summary>
  ''' Raises EntryRenamed only for the cell CellValidating last cached, and only when its stored
  ''' value now differs from the cached one.
  ''' </summary>
  Private Sub mDataGridView_CellValidated(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles mDataGridView.CellValidated
    If mPreviousValueColIndex <> e.ColumnIndex Or mPreviousValueRowIndex <> e.RowIndex Then
      Trace.TraceWarning("mDataGridView_CellValidated: event fired for a different cell than the previous CellValidating event!!")
      Exit Sub
    End If

    ' Checks that the new value of the cell is different from
    ' the one that triggered the CellValidating Event.
    Dim newValue As String = DirectCast(mDataGridView(e.ColumnIndex, e.RowIndex).Value, String)
    If newValue = msPreviousValue Then Exit Sub ' If no change, exit.

    RaiseEvent EntryRenamed(e.ColumnIndex, msPreviousValue, newValue)
  End Sub

  Private Sub mDataGridView_CellEndEdit(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles mDataGridView.CellEndEdit
    ' Under Mono CellValidated comes before the edited value is stored, so a rename is also looked
    ' for here; a repeat finds the options already renamed.
    mDataGridView_CellValidated(sender, e)
  End Sub

End Class
