''' <summary>
''' Operand tokens: string literals, Boolean results, and variable names. The evaluator replaces
''' each variable name with a string literal looked up in the symbol table before stacking it.
''' </summary>
Public Class CStringLiteral
    Inherits CExpressionToken

    Public Property Value() As String

    Public Overrides Function EvaluateToString() As String
        'strings are fine
        Return Value
    End Function

    Public Overrides Function EvaluateToBoolean() As Boolean
        ' Strings never convert to logicals, so a bare name or literal used directly with AND, OR
        ' or NOT fails here.
        Throw New Exception("Expected Logical value not String: Strings cannot be implicitly cast to Logicals")
    End Function

    Public Overrides Function ToString() As String
        Return """" & Value & """"
    End Function

    Public Sub New(ByVal sValue As String)
        Type = ExpressionTokenType.Operand
        Value = sValue
    End Sub
End Class

''' <summary>
''' Result of every operator. Read as a string it gives "1" or "0", so a result can be compared
''' against 1 or 0.
''' </summary>
Public Class CLogicalLiteral
    Inherits CExpressionToken
    Private mValue As Boolean

    Public Overrides Function EvaluateToString() As String
        Return BooleanToString(mValue)
    End Function

    Public Overrides Function EvaluateToBoolean() As Boolean
        Return mValue
    End Function
    Public Overrides Function ToString() As String
        Return If(mValue = False, "FALSE", "TRUE")
    End Function

    Public Sub New(ByVal bValue As Boolean)
        Type = ExpressionTokenType.Operand
        mValue = bValue
    End Sub
End Class

Public Class CVariableName
    Inherits CExpressionToken

    Public Property VariableName() As String
    ''' <summary>
    ''' Each lookup yields a new CStringLiteral, so variables always evaluate as strings.
    ''' </summary>
    Public Overrides Function GetVariableValue(ByVal symbolTable As ISymbolTable) As CExpressionToken
        Dim strValue As String = symbolTable.GetValue(VariableName)
        Return New CStringLiteral(strValue)
    End Function

    Public Overrides Function ToString() As String
        Return VariableName
    End Function

    Public Sub New(ByVal sVariableName As String)
        Type = ExpressionTokenType.Operand
        VariableName = sVariableName
        ' Blank or all-space names are rejected when the token is built.
        If Trim(VariableName) = "" Then
            Throw New Exception("Blank variable name in expression left hand side")
        End If
    End Sub
End Class
