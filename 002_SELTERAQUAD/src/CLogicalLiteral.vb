''' <summary>
''' Boolean operand produced by logical and comparison operators. Read as Boolean it gives its
''' value; read as a string it gives "0" or "1", so = compares against those digits.
''' </summary>
Public Class CLogicalLiteral
    Inherits CExpressionToken

    'Instance variables

    Private mValue As Boolean

    'Instance methods
    Public Overrides Function EvaluateToString() As String
        Return CExpressionToken.BooleanToString(Me.mValue)
    End Function

    Public Overrides Function EvaluateToBoolean() As Boolean
        Return Me.mValue
    End Function

    Public Overrides Function ToString() As String
        If Me.mValue = False Then
            Return "FALSE"
        Else
            Return "TRUE"
        End If
    End Function

    'Constructor

    Public Sub New(ByVal bValue As Boolean)
        Type = ExpressionTokenType.Operand
        mValue = bValue
    End Sub
End Class
