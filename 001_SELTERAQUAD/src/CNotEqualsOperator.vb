''' <summary>
''' Inequality token written &lt;&gt;: pops two strings and pushes a CLogicalLiteral that is true
''' when they differ.
''' </summary>
Public Class CNotEqualsOperator
    Inherits CExpressionToken

    Public Overrides Function EvaluateOperator(argStack As Stack(Of CExpressionToken)) As CExpressionToken
        Dim leftOperand As String = ""
        Dim rightOperand As String = ""
        GetBinaryStringOperands(argStack, leftOperand, rightOperand)

        ' Case-insensitive, so "abc" <> "ABC" is false.
        Dim bResult As Boolean = (UCase(leftOperand) <> UCase(rightOperand))
        Return New CLogicalLiteral(bResult)
    End Function

    Public Overrides Function ToString() As String
        Return "<>"
    End Function

    Public Sub New()
        Type = ExpressionTokenType.Operator
        Precedence = 4
    End Sub
End Class
