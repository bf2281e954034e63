''' <summary>
''' Resolves variable names in expressions to the current values of enable triggers such as check
''' boxes and combo boxes. Each constructor builds its own list of triggers, and lookup scans that
''' list in order.
''' </summary>
Public Class CSymbolTable
    Implements ISymbolTable

    Private mcolTriggers As List(Of IEnableTrigger)

    Public Function GetValue(ByVal ID As String) As String Implements ISymbolTable.GetValue
        'ID of a CheckBox or ComboBox returns its current value
        For Each trig As IEnableTrigger In mcolTriggers
            ' Case and surrounding spaces in the requested ID are ignored, and the first matching
            ' trigger wins when IDs repeat.
            If UCase(trig.ID) = UCase(Trim(ID)) Then
                Return trig.CurrentValue
            End If
        Next

        ' An unknown name is traced and then thrown, so an expression naming a missing control
        ' fails instead of evaluating to false.
        Trace.WriteLine("CSymbolTable: undefined symbol """ & ID & """")
        Throw New Exception("Undefined symbol """ & ID & """ in expression")

    End Function

    ''' <summary>
    ''' Items that do not implement IEnableTrigger are skipped without error.
    ''' </summary>
    Public Sub New(potentialTriggers As IEnumerable(Of Object))
        mcolTriggers = New List(Of IEnableTrigger)
        For Each o As Object In potentialTriggers
            Dim it As IEnableTrigger = TryCast(o, IEnableTrigger)
            If Not it Is Nothing Then mcolTriggers.Add(it)
        Next
    End Sub

    Public Sub New(theTriggers As IEnumerable(Of IEnableTrigger))
        'for controls other than form elements: e.g. form editor
        mcolTriggers = New List(Of IEnableTrigger)
        For Each item As IEnableTrigger In theTriggers
            mcolTriggers.Add(item)
        Next
    End Sub

End Class
