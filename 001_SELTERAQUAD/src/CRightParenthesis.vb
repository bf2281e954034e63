''' <summary>
''' Closing group marker; the evaluator pops and applies operators back to the matching left
''' parenthesis.
''' </summary>
Public Class CRightParenthesis
    Inherits CExpressionToken

    Public Overrides Function ToString() As String
        Return ")"
    End Function

    Public Sub New()
        Type = ExpressionTokenType.RightParenthesis
        Precedence = 3
    End Sub
End Class
