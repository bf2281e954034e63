''' <summary>
''' Unary negation: pops one operand, reads it as Boolean and returns its inverse. Precedence 2 lets
''' comparisons (4) finish first, while AND (1) and OR (0) wait for it.
''' </summary>
Public Class CNotOperator
    Inherits CExpressionToken

    'Instance methods

    Public Overrides Function EvaluateOperator(ByVal argStack As Stack(Of CExpressionToken)) As CExpressionToken
        Dim boolOperand As Boolean = False
        GetUnaryLogicalOperand(argStack, boolOperand)
        Return New CLogicalLiteral(Not boolOperand)
    End Function

    Public Overrides Function ToString() As String
        Return "{NOT}"
    End Function

    'Constructor

    Public Sub New()
        Type = ExpressionTokenType.Operator
        Precedence = 2
    End Sub
End Class
