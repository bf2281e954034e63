''' <summary>
''' Equality token: pops two operands as strings and pushes a CLogicalLiteral. Its precedence of 4
''' is the highest, so comparisons finish before any logical operator.
''' </summary>
Public Class CEqualsOperator
    Inherits CExpressionToken

    Public Overrides Function EvaluateOperator(argStack As Stack(Of CExpressionToken)) As CExpressionToken
        Dim leftOperand As String = ""
        Dim rightOperand As String = ""
        GetBinaryStringOperands(argStack, leftOperand, rightOperand)

        ' Compared case-insensitively as text, so "abc" equals "ABC" but "1.0" does not equal "1".
        Dim bResult As Boolean = (UCase(leftOperand) = UCase(rightOperand))
        Return New CLogicalLiteral(bResult)
    End Function

    Public Overrides Function ToString() As String
        Return "="
    End Function

    Public Sub New()
        Type = ExpressionTokenType.Operator
        Precedence = 4
    End Sub
End Class
