''' <summary>
''' Opening group marker. Its Type is not Operator, so the evaluator's precedence loop stops when it
''' reaches one.
''' </summary>
Public Class CLeftParenthesis
    Inherits CExpressionToken

    Public Overrides Function ToString() As String
        Return "("
    End Function

    Public Sub New()
        Type = ExpressionTokenType.LeftParenthesis
        Precedence = 3
    End Sub
End Class
