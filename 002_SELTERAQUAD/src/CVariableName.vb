''' <summary>
''' Operand naming a variable on a comparison's left side. The constructor rejects blank or
''' whitespace-only names; at evaluation the name is looked up in the symbol table and replaced by a
''' string literal of its value.
''' </summary>
Public Class CVariableName
    Inherits CExpressionToken

    'Instance properties

    Public Property VariableName() As String

    Public Overrides Function GetVariableValue(ByVal symbolTable As ISymbolTable) As CExpressionToken
        Dim s As String = symbolTable.GetValue(Me.VariableName)
        Return New CStringLiteral(s)
    End Function

    Public Overrides Function ToString() As String
        Return Me.VariableName
    End Function

    'Constructor

    Public Sub New(ByVal sVariableName As String)
        Me.Type = ExpressionTokenType.Operand
        Me.VariableName = sVariableName
        If Trim(Me.VariableName) = "" Then
            Throw New Exception("Blank variable name in expression left hand side")
        End If
    End Sub
End Class
