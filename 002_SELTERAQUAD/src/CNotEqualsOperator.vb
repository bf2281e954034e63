''' <summary>
''' Inverse of the equals comparison: pops two string operands and returns true when they differ
''' after upper-casing, so "a" &lt;&gt; "A" gives FALSE. Precedence 4 matches the other comparisons.
''' </summary>
Public Class CNotEqualsOperator
    Inherits CExpressionToken
    'Instance methods

    Public Overrides Function EvaluateOperator(ByVal argStack As Stack(Of CExpressionToken)) As CExpressionToken
        Dim strLeft As String = ""
        Dim strRight As String = ""
        GetBinaryStringOperands(argStack, strLeft, strRight)
        Return New CLogicalLiteral(UCase(strLeft) <> UCase(strRight))
    End Function

    Public Overrides Function ToString() As String
        Return "<>"
    End Function

    'Constructor

    Public Sub New()
        Type = ExpressionTokenType.Operator
        Precedence = 4
    End Sub
End Class
