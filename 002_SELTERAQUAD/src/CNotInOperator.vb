''' <summary>
''' Negated membership: splits the right operand on semicolons, trims entries and returns true only
''' when none matches the left string ignoring case. An empty list still yields one empty entry, so
''' an empty left string counts as matching.
''' </summary>
Public Class CNotInOperator
    Inherits CExpressionToken

    'Instance methods

    Public Overrides Function EvaluateOperator(ByVal argStack As Stack(Of CExpressionToken)) As CExpressionToken
        Dim strLeft As String = ""
        Dim strRightList As String = ""
        GetBinaryStringOperands(argStack, strLeft, strRightList)

        Dim bAnyMatch As Boolean = strRightList.Split(RULEOPERATOR_IN_DELIMITER).Any(Function(c) UCase(c.Trim()) = UCase(strLeft))
        Return New CLogicalLiteral(Not bAnyMatch)
    End Function

    Public Overrides Function ToString() As String
        Return "{NOTIN}"
    End Function

    'Constructor

    Public Sub New()
        Type = ExpressionTokenType.Operator
        Precedence = 4
    End Sub
End Class
