''' <summary>
''' Logical OR token: pops two Boolean operands and pushes their disjunction. Its precedence of 0 is
''' the lowest, so OR is applied last among unparenthesized operators.
''' </summary>
Public Class COrOperator
    Inherits CExpressionToken

    Public Overrides Function EvaluateOperator(argStack As Stack(Of CExpressionToken)) As CExpressionToken
        Dim leftOperand As Boolean = False
        Dim rightOperand As Boolean = False
        GetBinaryLogicalOperands(argStack, leftOperand, rightOperand)

        Dim result As Boolean = (leftOperand Or rightOperand)
        Return New CLogicalLiteral(result)
    End Function

    Public Overrides Function ToString() As String
        Return "{OR}"
    End Function

    Public Sub New()
        Type = ExpressionTokenType.Operator
        Precedence = 0
    End Sub
End Class
