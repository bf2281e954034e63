'Expression token evaluated by a stack oriented evaluator
Public MustInherit Class CExpressionToken

    'The underlying stack oriented expression evaluator assumes
    '  that string literals come with no other delimiters, such as
    '  quote marks or separating commas.
    Public Const RULEOPERATOR_IN_DELIMITER As Char = ";"c

    'Instance properties

    Public Property Type() As ExpressionTokenType
    ''' <summary>
    ''' Binding strength for the evaluator: OR 0, AND 1, NOT 2, comparisons 4; an incoming operator
    ''' first applies pending ones of equal or higher value.
    ''' </summary>
    Public Property Precedence() As Integer

    ''' <summary>
    ''' Default for tokens that are not operators: returns the token unchanged, but an Invalid token
    ''' raises an error.
    ''' </summary>
    Public Overridable Function EvaluateOperator(ByVal argStack As Stack(Of CExpressionToken)) As CExpressionToken
        Select Case Type
            'This should never make it here
            Case ExpressionTokenType.Invalid
                Throw New Exception("Invalid ExpressionToken Type: probably caused by error when expression tokenizing")
        End Select
        Return Me
    End Function

    ''' <summary>
    ''' Default operand resolution returns the token itself; a variable name overrides this to look
    ''' up its current value.
    ''' </summary>
    Public Overridable Function GetVariableValue(ByVal symbolTable As ISymbolTable) As CExpressionToken
        Select Case Type
            'This should never make it here
            Case ExpressionTokenType.Invalid
                Throw New Exception("Invalid ExpressionToken Type: probably caused by error when expression tokenizing")
        End Select
        Return Me
    End Function

    Public Overridable Function EvaluateToString() As String
        ' Base versions throw, so only operand types that override them can be read as a string or
        ' a Boolean.
        Throw New Exception("This expression token cannot be evaluated as a string: " & Me.ToString())
    End Function

    Public Overridable Function EvaluateToBoolean() As Boolean
        Throw New Exception("This expression token cannot be evaluated as a Boolean: " & Me.ToString())
    End Function

    'Class functions

    Public Shared Function BooleanToString(ByVal bValue As Boolean) As String
        ' Booleans become "0" or "1" so logical results can still be compared as strings with = or
        ' {IN}.
        If bValue = False Then
            Return "0"
        Else
            Return "1"
        End If
    End Function

    'Helper functions
    Protected Sub GetBinaryStringOperands(ByVal argStack As Stack(Of CExpressionToken), ByRef leftOperand As String, ByRef rightOperand As String)
        ' Counting first turns a missing operand into an expression error instead of an
        ' empty-stack exception.
        If argStack.Count < 2 Then
            Throw New Exception("Expression error: operator " & Me.ToString() & " must have two operands")
        End If
        ' The right operand is popped first because it was pushed last; for A = B the top of the
        ' stack is B.
        Dim opRight As CExpressionToken = argStack.Pop
        rightOperand = opRight.EvaluateToString()
        Dim opLeft As CExpressionToken = argStack.Pop
        leftOperand = opLeft.EvaluateToString()
    End Sub

    Protected Sub GetBinaryLogicalOperands(ByVal argStack As Stack(Of CExpressionToken), ByRef leftOperand As Boolean, ByRef rightOperand As Boolean)
        If argStack.Count < 2 Then
            Throw New Exception("Expression error: operator " & Me.ToString() & " must have two operands")
        End If
        Dim opRight As CExpressionToken = argStack.Pop
        rightOperand = opRight.EvaluateToBoolean()
        Dim opLeft As CExpressionToken = argStack.Pop
        leftOperand = opLeft.EvaluateToBoolean()
    End Sub

    Protected Sub GetUnaryLogicalOperand(ByVal argStack As Stack(Of CExpressionToken), ByRef operand As Boolean)
        ' Unary operators need only one operand on the stack.
        If argStack.Count < 1 Then
            Throw New Exception("Expression error: operator " & Me.ToString() & " must have one operand")
        End If
        Dim opOperand As CExpressionToken = argStack.Pop
        operand = opOperand.EvaluateToBoolean()
    End Sub

    'Constructor
    Protected Sub New()
    End Sub
End Class
