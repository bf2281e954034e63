''' <summary>
''' Resolves variable names to the current values of enable triggers. Lookup scans triggers in
''' order, comparing IDs case-insensitively with the trimmed name, and returns the first match; an
''' unknown name is traced and raises an exception. One constructor keeps only objects implementing
''' IEnableTrigger from a mixed sequence; the other copies a typed sequence.
''' </summary>
Public Class CSymbolTable
    Implements ISymbolTable

    'Class variables
    Private mcolTriggers As List(Of IEnableTrigger)

    'Class functions
    Public Function GetValue(ByVal ID As String) As String Implements ISymbolTable.GetValue
        Dim trigger As IEnableTrigger

        For Each trigger In mcolTriggers
            If UCase(trigger.ID()) = UCase(Trim(ID)) Then
                Return trigger.CurrentValue()
            End If
        Next trigger

        Trace.WriteLine("CSymbolTable: undefined symbol """ & ID & """")
        Throw New Exception("Undefined symbol """ & ID & """ in expression")
    End Function

    Public Sub New(ByVal potentialTriggers As IEnumerable(Of Object))
        mcolTriggers = New List(Of IEnableTrigger)
        Dim testObj As IEnableTrigger

        For Each o As Object In potentialTriggers
            testObj = TryCast(o, IEnableTrigger)
            If testObj IsNot Nothing Then
                mcolTriggers.Add(testObj)
            End If
        Next
    End Sub

    Public Sub New(ByVal theTriggers As IEnumerable(Of IEnableTrigger))
        mcolTriggers = New List(Of IEnableTrigger)
        For Each trigger As IEnableTrigger In theTriggers
            mcolTriggers.Add(trigger)
        Next
    End Sub
End Class
