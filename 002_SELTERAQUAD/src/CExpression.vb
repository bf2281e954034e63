''' <summary>
''' Evaluates a token list using an operator stack and an operand stack, reducing operators as it
''' goes. Variables are looked up on every call, so a parsed expression reflects current field
''' values each time.
''' </summary>
Public Class CExpression

    'Instance variables - created when expression is parsed (tokenized)
    Private mlstTokens As List(Of CExpressionToken)

    'Public instance variable
    Public ExpressionString As String

    ''' <summary>
    ''' Returns the Boolean of the single operand left at the end. It throws on unbalanced
    ''' parentheses, on leftover or missing operands, or when the result is a string rather than a
    ''' logical.
    ''' </summary>
    Public Function EvaluateToLogical(ByVal symbolTable As ISymbolTable) As Boolean
        Dim operandStack As New Stack(Of CExpressionToken)
        Dim operatorStack As New Stack(Of CExpressionToken)

        'Run through list of tokens, parsing into operator and operand stacks
        For Each token As CExpressionToken In mlstTokens
            Select Case token.Type
                Case ExpressionTokenType.Operand
                    'Put operands on the stack
                    Dim tokenValue As CExpressionToken = token.GetVariableValue(symbolTable)
                    operandStack.Push(tokenValue)
                Case ExpressionTokenType.Operator
                    'While there are operators on the operator stack and the top one has higher precedence,
                    '  evaluate it...
                    Do While operatorStack.Count <> 0
                        Dim topOperatorToken As CExpressionToken = operatorStack.Peek
                        ' Pops while the stacked operator binds at least as tightly. Equal
                        ' precedence is therefore left-associative: in "a=1{OR}b=2{OR}c=3" the
                        ' first OR is evaluated before the second is pushed. A stacked left
                        ' parenthesis is not an Operator, so popping stops there.
                        If Not (topOperatorToken.Type = ExpressionTokenType.Operator And _
                                token.Precedence <= topOperatorToken.Precedence) Then
                            Exit Do
                        End If
                        'Pop the operator
                        operatorStack.Pop()
                        'Evaluate the operator
                        Dim result As CExpressionToken = topOperatorToken.EvaluateOperator(operandStack)
                        'Push the result back onto the operand stack
                        operandStack.Push(result)
                    Loop
                    'Keep the current operator on the stack
                    operatorStack.Push(token)

                Case ExpressionTokenType.LeftParenthesis
                    'Push the left parenthesis onto the operator stack
                    operatorStack.Push(token)
                Case ExpressionTokenType.RightParenthesis
                    'Evaluate the operator stack until the left parenthesis
                    Do
                        If operatorStack.Count = 0 Then
                            Throw New Exception("Unbalanced parentheses in expression. " + Me.ExpressionString)
                        End If
                        ' The check is by class, so only a CLeftParenthesis ends the group.
                        If TypeOf operatorStack.Peek Is CLeftParenthesis Then
                            Exit Do
                        End If
                        'Pop the next operator, evaluate it and push the result on the operand stack
                        Dim result As CExpressionToken = operatorStack.Pop.EvaluateOperator(operandStack)
                        operandStack.Push(result)
                    Loop
                    'Discard the left parenthesis
                    operatorStack.Pop()
                Case Else
                    Throw New Exception("Error while parsing expression: unexpected token Type " & CInt(token.Type))
            End Select
        Next

        '----Evaluation of tokens list is finished. Evaluate what's left on the stacks-----

        'It is now necessary to evaluate the stack of operators until it is empty.
        '  While there are operators on the stack, pop them and apply them
        '  to the items on the top of the operand stack.

        While operatorStack.Count <> 0
            Dim tokenOperator As CExpressionToken = operatorStack.Pop

            ' A parenthesis still on the stack at the end means a "(" was never closed.
            If TypeOf tokenOperator Is CLeftParenthesis Or _
                     TypeOf tokenOperator Is CRightParenthesis Then
                Throw New Exception("Unbalanced parentheses in expression. " + Me.ExpressionString)
            End If

            Dim result As CExpressionToken = tokenOperator.EvaluateOperator(operandStack)
            operandStack.Push(result)
        End While

        ' No operands (an empty token list) or more than one (adjacent operands) is a syntax
        ' error.
        If operandStack.Count <> 1 Then
            Throw New Exception("Syntax error in expression. " + Me.ExpressionString)
        Else
            Dim result As CExpressionToken = operandStack.Pop
            Return result.EvaluateToBoolean()
        End If
    End Function

    'Constructor
    Public Sub New(ByVal lstTokens As List(Of CExpressionToken))
        mlstTokens = lstTokens
        ' ExpressionString is rebuilt from the tokens, not kept from the source text. For example,
        ' a = 1 shows as a="1".
        Me.ExpressionString = ExpressionTokenizer.ExpressionTokensToString(mlstTokens)
    End Sub
End Class
