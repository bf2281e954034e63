''' <summary>
''' AND operator token: pops two Boolean operands, right then left, and returns their conjunction as
''' a logical literal. Precedence 1 ranks it above OR (0) and below NOT (2) and comparisons (4).
''' </summary>
Public Class CAndOperator
    Inherits CExpressionToken

    'Instance methods

    Public Overrides Function EvaluateOperator(ByVal argStack As Stack(Of CExpressionToken)) As CExpressionToken
        Dim boolLeft As Boolean = False
        Dim boolRight As Boolean = False
        GetBinaryLogicalOperands(argStack, boolLeft, boolRight)
        Return New CLogicalLiteral(boolLeft And boolRight)
    End Function

    Public Overrides Function ToString() As String
        Return "{AND}"
    End Function

    'Constructor

    Public Sub New()
        Type = ExpressionTokenType.Operator
        Precedence = 1
    End Sub
End Class
