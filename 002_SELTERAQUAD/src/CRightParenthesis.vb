''' <summary>
''' Closes a group: the evaluator then applies pending operators back to the matching left
''' parenthesis.
''' </summary>
Public Class CRightParenthesis
    Inherits CExpressionToken

    'Class methods
    Public Overrides Function ToString() As String
        Return ")"
    End Function

    'Constructor

    Public Sub New()
        Me.Type = ExpressionTokenType.RightParenthesis
        Me.Precedence = 3
    End Sub
End Class
