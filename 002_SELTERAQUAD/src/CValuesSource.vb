''' <summary>
''' Other members use these string lists as their values. Events tell subscribers when an item is
''' renamed or items are deleted.
''' </summary>
Public MustInherit Class CValuesSource                 ' these are things like outdoorlocationnames, stacknames, etc. that other members take as values
    Public Event ItemRenamed(ByVal sOldString As String, ByVal sNewString As String)
    Public Event ItemsDeleted()

    Public MustOverride Function GetValues() As List(Of String)
    Public MustOverride Sub Show()
    Public MustOverride Sub PromptUserToEnterValues(ByRef bEditValues As Boolean) ' only unusual value sources (such as StacksATLocationWithHour) implement this method (everything else raises an error)

    ''' <summary>
    ''' Visual Basic lets only the declaring class raise its events, so derived sources go through
    ''' these helpers.
    ''' </summary>
    Protected Sub RaiseItemRenamed(ByVal sOldString As String, ByVal sNewString As String)
        RaiseEvent ItemRenamed(sOldString, sNewString)
    End Sub

    Protected Sub RaiseItemsDeleted()
        RaiseEvent ItemsDeleted()
    End Sub

    ''' <summary>
    ''' A "|" anywhere in the string selects an array-backed source, and otherwise a
    ''' repeating-section source. The chosen type parses the rest.
    ''' </summary>
    Public Shared Function ParseValuesSource(CallingControl As CSectionMember, ValuesSourceString As String) As CValuesSource
        If InStr(ValuesSourceString, "|") > 0 Then
            Dim objReturn As New CArray_ValuesSource
            objReturn.OnParseValuesSource(CallingControl, ValuesSourceString)
            Return objReturn
        Else
            Dim objReturn As New CRepeatingSection_ValuesSource
            objReturn.OnParseValuesSource(CallingControl, ValuesSourceString)
            Return objReturn
        End If
    End Function

End Class
