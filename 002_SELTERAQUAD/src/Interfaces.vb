''' <summary>
''' Declares three interfaces: two return strings, one builds an Object from a syntax line string.
''' </summary>
Public Interface IEnableTrigger
    Function CurrentValue() As String
    Function ID() As String
End Interface

Public Interface IParent
    Function CreateChildObject(ByVal syntaxLine As String) As Object
End Interface

Public Interface ISymbolTable
    Function GetValue(ByVal ID As String) As String
End Interface
