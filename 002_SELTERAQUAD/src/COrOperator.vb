''' <summary>
''' Logical OR token: pops two Boolean operands and returns their disjunction. Precedence 0 is the
''' lowest, so pending operators down to the nearest left parenthesis are applied before it.
''' </summary>
Public Class COrOperator
    Inherits CExpressionToken

    'Instance methods

    Public Overrides Function EvaluateOperator(ByVal argStack As Stack(Of CExpressionToken)) As CExpressionToken
        Dim boolLeft As Boolean = False
        Dim boolRight As Boolean = False
        GetBinaryLogicalOperands(argStack, boolLeft, boolRight)
        Return New CLogicalLiteral(boolLeft Or boolRight)
    End Function

    Public Overrides Function ToString() As String
        Return "{OR}"
    End Function

    'Constructor
    Public Sub New()
        Type = ExpressionTokenType.Operator
        Precedence = 0
    End Sub
End Class
