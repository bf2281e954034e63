''' <summary>
''' Unary NOT token: pops one Boolean and pushes its negation. Precedence 2 is below the
''' comparisons, so in "{NOT} a=1" the comparison is evaluated first and then negated.
''' </summary>
Public Class CNotOperator
    Inherits CExpressionToken

    Public Overrides Function EvaluateOperator(argStack As Stack(Of CExpressionToken)) As CExpressionToken
        Dim operand As Boolean = False
        GetUnaryLogicalOperand(argStack, operand)

        Dim result As Boolean = Not operand
        Return New CLogicalLiteral(result)
    End Function

    Public Overrides Function ToString() As String
        Return "{NOT}"
    End Function

    Public Sub New()
        Type = ExpressionTokenType.Operator
        Precedence = 2
    End Sub
End Class
