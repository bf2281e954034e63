''' <summary>
''' Membership tests for {IN} and {NOTIN}: each pops a left string and a right semicolon-separated
''' list, then pushes a CLogicalLiteral. Both share precedence 4 with the comparisons.
''' </summary>
Public Class CInOperator
    Inherits CExpressionToken

    Public Overrides Function EvaluateOperator(argStack As Stack(Of CExpressionToken)) As CExpressionToken
        Dim leftOperand As String = ""
        Dim rightOperand As String = ""
        GetBinaryStringOperands(argStack, leftOperand, rightOperand)

        ' Each list item is trimmed and compared case-insensitively, so "b" {IN} "a; B ;c" is
        ' true; the left operand itself is not trimmed.
        Dim bResult As Boolean = rightOperand.Split(RULEOPERATOR_IN_DELIMITER).Any(Function(c) UCase(c.Trim) = UCase(leftOperand)) 'in
        Return New CLogicalLiteral(bResult)
    End Function

    Public Overrides Function ToString() As String
        Return "{IN}"
    End Function

    Public Sub New()
        Type = ExpressionTokenType.Operator
        Precedence = 4
    End Sub
End Class

''' <summary>
''' Same split and match as {IN}, with the result negated.
''' </summary>
Public Class CNotInOperator
    Inherits CExpressionToken

    Public Overrides Function EvaluateOperator(argStack As Stack(Of CExpressionToken)) As CExpressionToken
        Dim leftOperand As String = ""
        Dim rightOperand As String = ""
        GetBinaryStringOperands(argStack, leftOperand, rightOperand)

        Dim bResult As Boolean = rightOperand.Split(RULEOPERATOR_IN_DELIMITER).Any(Function(c) UCase(c.Trim) = UCase(leftOperand)) = False 'notin
        Return New CLogicalLiteral(bResult)
    End Function

    Public Overrides Function ToString() As String
        Return "{NOTIN}"
    End Function

    Public Sub New()
        Type = ExpressionTokenType.Operator
        Precedence = 4
    End Sub
End Class
