Option Explicit On

Imports System.ComponentModel
Imports brivoVia

''' <summary>
''' Modal dialog that edits the repeating column instances of one CArray. Edits stay on form-side
''' copies and reach the array only when OK passes every check; Cancel applies nothing.
''' </summary>
Public Class frmArray_RepeatingColumns
    Private mParentArray As CArray
    Private mColumnDefinition As CArrayColumnDefinition
    ''' <summary>
    ''' Friend so that CRepeatingColumnInstance_OnForm.RowIndex can find its own position. As a
    ''' BindingList it raises ListChanged on add, remove and item change.
    ''' </summary>
    Friend mRepeatingColumnInstances_OnForm As New BindingList(Of CRepeatingColumnInstance_OnForm)
    ''' <summary>
    ''' Only rows backed by an existing array instance are recorded here. A row added and then
    ''' deleted on the form never reached the array, so there is nothing to undo.
    ''' </summary>
    Private mDeletedRepColInst_OnForm As New List(Of CRepeatingColumnInstance_OnForm)
    Private WithEvents mBindingSource As BindingSource
    Private mbUserHasEditedData As Boolean


    ''' <summary>
    ''' Load translations for the captions of the form's buttons.
    ''' </summary>
    Private Sub LoadTranslations()
        ' Resume Next in the handler means a failing caption keeps its designer text while the
        ' remaining captions still load.
        On Error GoTo ErrorHandler

        Dim objRM As ResourceManager = Translations.gRM
        cmdCancel.Text = objRM.LoadResString(4)             ' "&Cancel"
        cmdOK.Text = objRM.LoadResString(3)                 ' "OK"
        cmdNew.Text = objRM.LoadResString(107)              ' "Add..."
        cmdDelete.Text = objRM.LoadResString(108)           ' "Delete..."

        objRM = Nothing
        Exit Sub
ErrorHandler:
        MsgBox("Error loading translations for " & Name & vbCrLf & _
               Err.Number & ", " & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Fills the grid and shows the form modally, so this returns only after OK or Cancel ends it.
    ''' parentArray.mRepeatingColumnDefinition must be set, because it is dereferenced straight
    ''' away.
    ''' </summary>
    Public Sub AllowUserToEditRepeatingColumns(ByVal parentArray As CArray)

        mParentArray = parentArray
        mColumnDefinition = parentArray.mRepeatingColumnDefinition

        Font = gMainForm.Font
        Text = mColumnDefinition.RepeatingWindowCaption
        MinimumSize = gMainForm.MinimumSize

        LoadTranslations()

        ' Rows keep the order of columnInstances, and the insert loop on OK relies on that order.
        For Each instance As CArrayColumnInstance In mParentArray.columnInstances
            If instance.Definition.Repeating Then
                Dim repColInst_OnForm As New CRepeatingColumnInstance_OnForm(Me)
                repColInst_OnForm.ActualInstance = instance
                repColInst_OnForm.RepeatingColumnID = instance.RepeatingColumnID
                mRepeatingColumnInstances_OnForm.Add(repColInst_OnForm)
            End If
        Next

        'Setup DataGridView control so that it will bind correctly to BindingSource and its fields names
        mDataGridView.AutoGenerateColumns = False
        Dim textBoxCol As New DataGridViewTextBoxColumn
        textBoxCol.DataPropertyName = "RepeatingColumnID"
        textBoxCol.ReadOnly = False
        mDataGridView.Columns.Add(textBoxCol)

        'Create the BindingSource and relate the column instances collection to it
        mBindingSource = New BindingSource(mRepeatingColumnInstances_OnForm, Nothing)

        'Now bind the data grid view to the BindingSource
        mDataGridView.DataSource = mBindingSource

        'Make columns fill the data grid view
        mDataGridView.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        ' Cleared after the list is filled and bound, so only later changes count as user edits.
        mbUserHasEditedData = False

        Me.ShowDialog(gMainForm)
    End Sub

    Private Sub mBindingSource_ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Handles mBindingSource.ListChanged
        mbUserHasEditedData = True
    End Sub

    Private Sub mDataGridView_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles mDataGridView.CellValueChanged
        mbUserHasEditedData = True
    End Sub
    ''' <summary>
    ''' The limit counts rows on the form. With RepeatingMaxColumns = 5 and 5 rows, a sixth is
    ''' refused.
    ''' </summary>
    Private Sub cmdNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNew.Click
        'Add repeating column to the list on the form
        If mRepeatingColumnInstances_OnForm.Count + 1 > mColumnDefinition.RepeatingMaxColumns Then
            MsgBox(gRM.ExpandTranslation(10018, New Object() {Generic.TrimStr(mColumnDefinition.RepeatingMaxColumns)}))
            Exit Sub
        End If
        Dim firstRepeatingColumnInstance_OnForm As New CRepeatingColumnInstance_OnForm(Me)
        ' Nothing marks a new row, so OK adds it to the array instead of renaming an existing
        ' instance.
        firstRepeatingColumnInstance_OnForm.ActualInstance = Nothing
        firstRepeatingColumnInstance_OnForm.RepeatingColumnID = mColumnDefinition.RepeatingIDDefault

        'Add binding source instance
        mRepeatingColumnInstances_OnForm.Add(firstRepeatingColumnInstance_OnForm)
    End Sub
    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        'Remove entry from the list on the form
        If mDataGridView.CurrentRow IsNot Nothing Then
            Dim repCol_OnForm As CRepeatingColumnInstance_OnForm = _
                CType(mDataGridView.CurrentRow.DataBoundItem, CRepeatingColumnInstance_OnForm)
            If repCol_OnForm IsNot Nothing Then
                If MsgBox(gRM.LoadResString(11203), vbOKCancel) = vbOK Then ' 11203 "Are you sure you want to delete the current row?"
                    ' The array itself is changed only on OK, after all checks pass.
                    mRepeatingColumnInstances_OnForm.Remove(repCol_OnForm)
                    If repCol_OnForm.ActualInstance IsNot Nothing Then
                        mDeletedRepColInst_OnForm.Add(repCol_OnForm)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        ' vbDefaultButton2 makes Cancel the default, so pressing Enter keeps the dialog open
        ' rather than discarding edits.
        If mbUserHasEditedData Then
            ' warn before discarding edits
            If MsgBox(gRM.LoadResString(23), vbOKCancel + vbDefaultButton2) = vbCancel Then   ' "If you click OK you will lose any changes you have made to structure numbers. Click Cancel if you have any uncommitted edits"
                Exit Sub
            End If
        End If
        MyBase.DialogResult = DialogResult.Cancel
        MyBase.Hide()
    End Sub
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        'ensures Repeating Column ID is unique and does not contain invalid characters
        Dim ErrMsg As String
        Dim repColID As String
        For Each repColInst_OnForm As CRepeatingColumnInstance_OnForm In mRepeatingColumnInstances_OnForm ' should test each item in the collection
            repColID = repColInst_OnForm.RepeatingColumnID
            'Run field checks.
            ErrMsg = ""
            ' Later checks overwrite ErrMsg, so only the last failing message is shown. The first
            ' failing row stops the loop and its cell is selected.
            If repColID = vbNullString Then
                ErrMsg = gRM.LoadResString(11005)  ' "Missing ID."
            End If

            If Len(repColID) > mColumnDefinition.RepeatingIDMaxLength Then
                ErrMsg = gRM.LoadResString(10808)  ' "Name is too long"
            End If
            ' if writing as csv file, column header cannot contain comma
            ' column name should always be written with quotes - comma will then be OK
            If mParentArray.WriteDataAsCSV AndAlso repColID IsNot Nothing AndAlso (repColID.Contains(",") OrElse repColID.Contains("""")) Then
                ErrMsg = gRM.LoadResString(10816)   ' "Column name cannot contain comma or quotes"
            End If

            If ErrMsg <> vbNullString Then
                MsgBox(ErrMsg)
                mDataGridView.CurrentCell = mDataGridView.Rows(repColInst_OnForm.RowIndex).Cells(0)
                Exit Sub
            End If

        Next

        'Checkforduplicates.
        Dim dupRepColInst_OnForm As CRepeatingColumnInstance_OnForm = _
            mRepeatingColumnInstances_OnForm _
            .GroupBy(Function(s) Trim(UCase(s.RepeatingColumnID))) _
            .Where(Function(g) g.Count > 1) _
            .Select(Function(h) h.FirstOrDefault) _
            .FirstOrDefault

        ' IDs are compared trimmed and upper-cased, so "a1 " and "A1" count as duplicates. The
        ' first row of the first duplicated group is selected.
        If dupRepColInst_OnForm IsNot Nothing Then
            'True = found duplicate so report it
            MsgBox(gRM.LoadResString(11200))
            mDataGridView.CurrentCell = mDataGridView.Rows(dupRepColInst_OnForm.RowIndex).Cells(0)
            Exit Sub
        End If

        'Everythinglooksgood,sogofor the delete.
        For Each deletedRepColInst_OnForm As CRepeatingColumnInstance_OnForm In mDeletedRepColInst_OnForm
            ' Deletions run only after every row passed the checks above, and before any insert.
            mParentArray.DeleteColumnInstance(deletedRepColInst_OnForm.ActualInstance)
        Next

        'Everythinglooks good to gofor the insert.
        Dim definitionIndex As Integer = mColumnDefinition.DefinitionIndex
        Dim columnInstanceIndex As Integer
        ' Insertion starts at the InstanceIndex of the previous definition, or -1 for the first
        ' definition. With the previous definition at instance index 4, rows are handled with 4,
        ' 5, 6 in turn.
        If definitionIndex = 0 Then
            columnInstanceIndex = -1
        Else
            columnInstanceIndex = mParentArray.columnDefinitions(definitionIndex - 1).InstanceIndex
        End If
        For Each repeatingColumnInstance_OnForm As CRepeatingColumnInstance_OnForm In mRepeatingColumnInstances_OnForm
            repColID = repeatingColumnInstance_OnForm.RepeatingColumnID

            If repeatingColumnInstance_OnForm.ActualInstance Is Nothing Then
                'Theseare new instances, so add them.
                If mParentArray.WriteDataAsCSV And _
                    (repColID.Contains(",") OrElse repColID.Contains("""")) Then
                    MsgBox(gRM.LoadResString(10816))   ' "Column name cannot contain comma or quotes"
                    mDataGridView.CurrentCell = mDataGridView.Rows(repeatingColumnInstance_OnForm.RowIndex).Cells(0)
                    Exit Sub
                End If

                mParentArray.AddColumnInstance(mColumnDefinition, columnInstanceIndex, repColID)

            Else

                'only if the Repeating Column ID has changed, are we going to change it
                If repColID <> repeatingColumnInstance_OnForm.ActualInstance.RepeatingColumnID Then
                    If mParentArray.WriteDataAsCSV And _
                        (repColID.Contains(",") OrElse repColID.Contains("""")) Then
                        MsgBox(gRM.LoadResString(10816))   ' "Column name cannot contain comma or quotes"
                        mDataGridView.CurrentCell = mDataGridView.Rows(repeatingColumnInstance_OnForm.RowIndex).Cells(0)
                        Exit Sub
                    End If

                    repeatingColumnInstance_OnForm.ActualInstance.RepeatingColumnID = repColID
                    mParentArray.SetColumnHeaderText(repeatingColumnInstance_OnForm.ActualInstance.InstanceIndex)
                    mParentArray.IsDirty = True
                End If

            End If
            ' Advanced for existing and new rows alike, keeping the index in step with row order.
            columnInstanceIndex += 1
        Next

        MyBase.DialogResult = DialogResult.OK
        MyBase.Hide()
    End Sub

End Class
''' <summary>
''' We will store the repeating column data in a new collection
''' instead of something specific, since it allows us to bind to it
''' much easier. It also gives us more flexibility if we decide later
''' on to change this window into a CDataSource viewer.
''' </summary>
''' <remarks>
''' </remarks>
Public Class CRepeatingColumnInstance_OnForm
    ''' <summary>
    ''' Nothing for rows added on the form that are not yet in the array.
    ''' </summary>
    Public ActualInstance As CArrayColumnInstance
    Public Property RepeatingColumnID As String
    Private ParentForm As frmArray_RepeatingColumns
    ' The row index is looked up in the form's list rather than stored,
    ' so that it stays correct after elements are deleted.
    Friend ReadOnly Property RowIndex() As Integer
        Get
            ' IndexOf returns -1 once the item has been removed from the list.
            Return Me.ParentForm.mRepeatingColumnInstances_OnForm.IndexOf(Me)
        End Get
    End Property

    ''' <summary>
    ''' frm must be the form whose list holds this item, or RowIndex cannot find it.
    ''' </summary>
    Public Sub New(ByVal frm As frmArray_RepeatingColumns)
        ParentForm = frm
    End Sub

End Class
