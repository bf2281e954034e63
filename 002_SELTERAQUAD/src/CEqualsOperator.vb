''' <summary>
''' Comparison token: pops two operands as strings and returns true when they match ignoring case,
''' so "abc" = "ABC" gives TRUE. Precedence 4 evaluates comparisons before NOT, AND and OR.
''' </summary>
Public Class CEqualsOperator
    Inherits CExpressionToken

    'Instance methods

    Public Overrides Function EvaluateOperator(ByVal argStack As Stack(Of CExpressionToken)) As CExpressionToken
        Dim strLeft As String = ""
        Dim strRight As String = ""
        GetBinaryStringOperands(argStack, strLeft, strRight)
        Return New CLogicalLiteral(UCase(strLeft) = UCase(strRight))
    End Function

    Public Overrides Function ToString() As String
        Return "="
    End Function

    'Constructor

    Public Sub New()
        Type = ExpressionTokenType.Operator
        Precedence = 4
    End Sub
End Class
