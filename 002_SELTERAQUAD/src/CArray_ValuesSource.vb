'Object links:
'   Associated with:
'       CValuesSource
'   Master controls: many CArray, calling it CallingControl
'   Slave sources: one CSection (mSourceSection), one CArray (msourceArray), one column

Partial Public Class CArray_ValuesSource
    Inherits CValuesSource

    'Class variables
    Private mSourceSection As CSection
    ''' <summary>
    ''' Declared WithEvents so this source hears renames and deletions raised by the array whose
    ''' column it reads.
    ''' </summary>
    Private WithEvents msourceArray As CArray
    ''' <summary>
    ''' Column number as written in the values-source string, counting from 1; every query against
    ''' the array subtracts one.
    ''' </summary>
    Private mColumnDefinitionNumber_1based As Integer

    Public Overrides Function GetValues() As List(Of String)
        ' A source string ending in |3 reads column definition index 2.
        Return msourceArray.ColumnValuesFromColumnDefinitionNumber(mColumnDefinitionNumber_1based - 1)
    End Function

    Public Overrides Sub PromptUserToEnterValues(ByRef bEditValues As Boolean)
        bEditValues = False
        ' bEditValues ends True only on a Yes answer; a disabled array or an enabled one with no
        ' values prompts, otherwise no dialog appears.
        If Not msourceArray.Enabled Then
            If MsgBox(gRM().LoadResString(11101) & vbCrLf & mSourceSection.TreeCaption & vbCrLf & msourceArray.Caption & vbCrLf & vbCrLf & gRM().LoadResString(11103), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                bEditValues = True
            End If
        ElseIf GetValues().Count = 0 Then
            'So no user-entered values.
            If MsgBox(gRM().LoadResString(11102) & vbCrLf & mSourceSection.TreeCaption & vbCrLf & msourceArray.Caption & vbCrLf & vbCrLf & gRM().LoadResString(11103), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                bEditValues = True
            End If
        End If
    End Sub

    Public Overrides Sub Show()
        mSourceSection.ViewSection()
    End Sub

    Private Sub ArrayItemRenamed(ByVal columnInstanceIndex As Integer, ByVal oldName As String, ByVal newName As String) Handles msourceArray.EntryRenamed
        ' The event carries a column instance index; mapping it to its definition index lets only
        ' renames in the column this source reads pass on.
        Dim iColumnDefinitionIndex As Integer = msourceArray.columnInstances(columnInstanceIndex).DefinitionIndex()
        If mColumnDefinitionNumber_1based - 1 = iColumnDefinitionIndex Then
            RaiseItemRenamed(oldName, newName)
        End If
    End Sub

    Private Sub ArrayItemsDeleted() Handles msourceArray.EntriesDeleted
        ' Deletions are passed on whatever column they touch.
        RaiseItemsDeleted()
    End Sub

    Friend Sub New()
        'Initialize class variables
        mSourceSection = Nothing
        msourceArray = Nothing
    End Sub

    Friend Sub OnParseValuesSource(ByVal CallingControl As CSectionMember, ByVal ValuesSourceString As String)
        Dim sSplit() As String
        ' An empty source string leaves section, array and column number unset.
        If CStr(ValuesSourceString) = vbNullString Then
            Exit Sub
        End If

        sSplit = Split(ValuesSourceString, "|")
        ' Exactly three '|'-separated parts are required, so the upper bound of the split must be
        ' 2.
        If sSplit.GetUpperBound(0) <> 2 Then
            InternalError("ValuesSource in " & CallingControl.ID & " is in the wrong format." + vbCrLf + _
                          "ValuesSource must have three delimited parts: <Section Keyword>|<Array Member ID>|<Column number>")
        End If
        Dim sourceSectionKeyword As String = sSplit(0)
        Dim sourceArrayMemberId As String = sSplit(1)
        ' Val reads the leading number of the third part, so "3" gives 3.
        mColumnDefinitionNumber_1based = Val(sSplit(2))

        Try
            ' The section must be found first because the array member is looked up inside it; a
            ' missing key is reported with the calling control's ID.
            mSourceSection = CallingControl.ParentSection.ParentDataFileContents.GetSection(sourceSectionKeyword)
        Catch ex As KeyNotFoundException
            InternalError("ValuesSource in " & CallingControl.ID & " is invalid" + vbCrLf + ex.Message)
        End Try

        Try
            ' Assigning the WithEvents field attaches the rename and deletion handlers to this
            ' array.
            msourceArray = mSourceSection.GetMember(sourceArrayMemberId)
        Catch ex As KeyNotFoundException
            InternalError("ValuesSource in " & CallingControl.ID & " is invalid" + vbCrLf + ex.Message)
        End Try
    End Sub

    Friend Function GetSourceSection() As CSection
        Return mSourceSection
    End Function

    Friend Function GetSourceArray() As CArray
        Return msourceArray
    End Function

    Friend Function GetColumnDefinitionNumber_1based() As Integer
        Return mColumnDefinitionNumber_1based
    End Function
End Class
