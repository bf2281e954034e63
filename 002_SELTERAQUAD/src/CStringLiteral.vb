''' <summary>
''' String operand holding a right-hand-side value or a variable's looked-up value. It evaluates to
''' its text but throws when read as Boolean, so a bare string cannot serve as a condition.
''' </summary>
Public Class CStringLiteral
    Inherits CExpressionToken

    'Instance properties

    Public Property Value() As String

    Public Overrides Function EvaluateToString() As String
        Return Me.Value
    End Function

    Public Overrides Function EvaluateToBoolean() As Boolean
        Throw New Exception("Expected Logical value not String: Strings cannot be implicitly cast to Logicals")
    End Function

    Public Overrides Function ToString() As String
        Return """" & Me.Value & """"
    End Function

    Public Sub New(ByVal sValue As String)
        Me.Type = ExpressionTokenType.Operand
        Me.Value = sValue
    End Sub
End Class
