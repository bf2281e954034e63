''' <summary>
''' Marks a group start; its LeftParenthesis type stops the evaluator's operator-popping loop.
''' </summary>
Public Class CLeftParenthesis
    Inherits CExpressionToken

    'Class methods

    Public Overrides Function ToString() As String
        Return "("
    End Function

    'Constructor

    Public Sub New()
        Me.Type = ExpressionTokenType.LeftParenthesis
        Me.Precedence = 3
    End Sub
End Class
