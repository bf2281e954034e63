''' <summary>
''' Base for every token the tokenizer emits and the evaluator stacks. By default a token is an
''' inert operand: EvaluateOperator and GetVariableValue return the token itself unless its Type is
''' Invalid, and both conversions throw until a subclass overrides them. The protected helpers let
''' operators pull their operands off the evaluator's operand stack and convert them.
''' </summary>
Public MustInherit Class CExpressionToken
    ''' <summary>
    ''' Separator between the alternatives on the right-hand side of {IN} and {NOTIN}.
    ''' </summary>
    Public Const RULEOPERATOR_IN_DELIMITER As Char = ";"c

    Public Property Type() As ExpressionTokenType
    ''' <summary>
    ''' Higher numbers bind tighter: OR 0, AND 1, NOT 2, parentheses 3, comparisons 4.
    ''' </summary>
    Public Property Precedence() As Integer 'if operator or parenthesis

    Public Overridable Function EvaluateOperator(argStack As Stack(Of CExpressionToken)) As CExpressionToken
        If Type = ExpressionTokenType.Invalid Then
            Throw New Exception("Invalid ExpressionToken Type: probably caused by error when expression tokenizing")
        End If

        Return Me
    End Function

    Public Overridable Function GetVariableValue(ByVal symbolTable As ISymbolTable) As CExpressionToken
        'if the token is a variable name, get its value
        'otherwise do nothing
        If Type = ExpressionTokenType.Invalid Then
            Throw New Exception("Invalid ExpressionToken Type: probably caused by error when expression tokenizing")
        End If
        Return Me
    End Function

    Public Overridable Function EvaluateToString() As String
        Throw (New Exception("This expression token cannot be evaluated as a string: " & ToString()))
    End Function

    Public Overridable Function EvaluateToBoolean() As Boolean
        Throw (New Exception("This expression token cannot be evaluated as a Boolean: " & ToString()))
    End Function

    ''' <summary>
    ''' A logical value becomes "1" or "0" when read as a string, for example when an equality
    ''' compares an earlier result.
    ''' </summary>
    Public Shared Function BooleanToString(ByVal bValue As Boolean) As String
        Return If(bValue = False, "0", "1")
    End Function

    ''' <summary>
    ''' The right operand is popped first because it was pushed last. Fewer than two stacked
    ''' operands raise an error naming the operator.
    ''' </summary>
    Protected Sub GetBinaryStringOperands(argStack As Stack(Of CExpressionToken),
                                          ByRef leftOperand As String,
                                          ByRef rightOperand As String)
        If argStack.Count < 2 Then
            Throw New Exception("Expression error: operator " & ToString() & " must have two operands")
        End If
        Dim RightOperandToken As CExpressionToken = argStack.Pop()
        rightOperand = RightOperandToken.EvaluateToString()
        Dim leftOperandToken As CExpressionToken = argStack.Pop()
        leftOperand = leftOperandToken.EvaluateToString()
    End Sub

    Protected Sub GetBinaryLogicalOperands(argStack As Stack(Of CExpressionToken),
                                           ByRef leftOperand As Boolean,
                                           ByRef rightOperand As Boolean)
        If argStack.Count < 2 Then
            Throw New Exception("Expression error: operator " & ToString() & " must have two operands")
        End If
        Dim RightOperandToken As CExpressionToken = argStack.Pop()
        rightOperand = RightOperandToken.EvaluateToBoolean()
        Dim leftOperandToken As CExpressionToken = argStack.Pop()
        leftOperand = leftOperandToken.EvaluateToBoolean()
    End Sub

    ''' <summary>
    ''' NOT needs one stacked operand; an empty stack raises an error naming the operator.
    ''' </summary>
    Protected Sub GetUnaryLogicalOperand(argStack As Stack(Of CExpressionToken),
                                         ByRef operand As Boolean)
        If argStack.Count < 1 Then
            Throw New Exception("Expression error: operator " & ToString() & " must have one operand")
        End If
        Dim operandToken As CExpressionToken = argStack.Pop()
        operand = operandToken.EvaluateToBoolean()
    End Sub

End Class
