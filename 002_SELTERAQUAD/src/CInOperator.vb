''' <summary>
''' Membership test: splits the right operand on semicolons, trims each entry and returns true if
''' any equals the left string ignoring case; "b" {IN} "a; B ;c" gives TRUE, though the left string
''' is not trimmed.
''' </summary>
Public Class CInOperator
    Inherits CExpressionToken

    'Instance methods

    Public Overrides Function EvaluateOperator(ByVal argStack As Stack(Of CExpressionToken)) As CExpressionToken
        Dim strLeft As String = ""
        Dim strRightList As String = ""
        GetBinaryStringOperands(argStack, strLeft, strRightList)

        Dim bAnyMatch As Boolean = strRightList.Split(RULEOPERATOR_IN_DELIMITER).Any(Function(c) UCase(c.Trim()) = UCase(strLeft))
        Return New CLogicalLiteral(bAnyMatch)
    End Function

    Public Overrides Function ToString() As String
        Return "{IN}"
    End Function

    'Constructor

    Public Sub New()
        Type = ExpressionTokenType.Operator
        Precedence = 4
    End Sub
End Class
