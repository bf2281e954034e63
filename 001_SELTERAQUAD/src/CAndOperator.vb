''' <summary>
''' Logical AND token: evaluation pops two Boolean operands and pushes a CLogicalLiteral of their
''' conjunction. Precedence 1 binds it tighter than OR (0) but looser than NOT (2) and comparisons
''' (4).
''' </summary>
Public Class CAndOperator
    Inherits CExpressionToken

    Public Overrides Function EvaluateOperator(argStack As Stack(Of CExpressionToken)) As CExpressionToken
        Dim leftOperand As Boolean = False
        Dim rightOperand As Boolean = False
        GetBinaryLogicalOperands(argStack, leftOperand, rightOperand)

        Dim result As Boolean = (leftOperand And rightOperand)
        Return New CLogicalLiteral(result)
    End Function

    Public Overrides Function ToString() As String
        Return "{AND}"
    End Function

    Public Sub New()
        Type = ExpressionTokenType.Operator
        Precedence = 1
    End Sub
End Class
