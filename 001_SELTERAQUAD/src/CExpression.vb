''' <summary>
''' Evaluates a token list with an operand stack and an operator stack. Precedence from lowest: {OR}
''' 0, {AND} 1, {NOT} 2, comparisons 4.
''' </summary>
Public Class CExpression
    Public ExpressionString As String
    Private mlstTokens As List(Of CExpressionToken)

    Public Function EvaluateToLogical(ByVal symbolTable As ISymbolTable) As Boolean
        Dim myOperandStack As New Stack(Of CExpressionToken) 'to store numbers and variables (that we know the numerical values of)
        Dim myOperatorStack As New Stack(Of CExpressionToken) 'to store operators and left parentheses in order of precedence

        For Each myToken As CExpressionToken In mlstTokens
            Select Case myToken.Type
                Case ExpressionTokenType.Operand
                    ' Variables are looked up at evaluation time, so the same expression gives new
                    ' results as form values change.
                    Dim oNewOperandPushed As CExpressionToken = myToken.GetVariableValue(symbolTable) 'if myToken is a variable name then this will be changed to the value belonging to that name; otherwise it will just be the token again
                    myOperandStack.Push(oNewOperandPushed)

                Case ExpressionTokenType.Operator
                    'pop operators from operatorStack while they are of greater or equal precedence to this new one
                    'broadly speaking, evaluate previous operations before this one
                    Do Until myOperatorStack.Count = 0
                        Dim oOpFromStackMayBeEvaluated As CExpressionToken = myOperatorStack.Peek()
                        ' The Type check stops popping at a left parenthesis whatever its
                        ' precedence. "<=" evaluates equal-precedence operators left to right.
                        If oOpFromStackMayBeEvaluated.Type = ExpressionTokenType.Operator _
                            And myToken.Precedence <= oOpFromStackMayBeEvaluated.Precedence Then
                            myOperatorStack.Pop()
                            Dim oEvaluatedOperator As CExpressionToken = oOpFromStackMayBeEvaluated.EvaluateOperator(myOperandStack)
                            myOperandStack.Push(oEvaluatedOperator)
                        Else
                            Exit Do
                        End If
                    Loop
                    'push this operator onto the stack so it might be evaluated once we know the next operation
                    myOperatorStack.Push(myToken)

                Case ExpressionTokenType.LeftParenthesis
                    'left parentheses are pushed onto the operator stack and stop the evaluation of operators below them
                    myOperatorStack.Push(myToken)

                Case ExpressionTokenType.RightParenthesis
                    'pop operators from operatorStack until a left parenthesis, evaluating them in order
                    Do Until myOperatorStack.Count = 0
                        ' Only left parentheses are ever pushed; right parentheses are consumed
                        ' here as they arrive.
                        If TypeOf myOperatorStack.Peek() Is CLeftParenthesis Then
                            Exit Do
                        End If
                        Dim oOpFromStackMayBeEvaluated As CExpressionToken = myOperatorStack.Pop()
                        Dim oEvaluatedOperator As CExpressionToken = oOpFromStackMayBeEvaluated.EvaluateOperator(myOperandStack)
                        myOperandStack.Push(oEvaluatedOperator)
                    Loop
                    ' An empty stack means a ")" had no matching "(".
                    If myOperatorStack.Count = 0 Then
                        Throw New Exception("Unbalanced parentheses in expression. " & ExpressionString)
                    Else
                        'remove left parenthesis which would be next on the stack
                        myOperatorStack.Pop()
                    End If

                Case Else 'something we don't know how to handle
                    Throw New Exception("Error while parsing expression: unexpected token Type " & myToken.Type)
            End Select
        Next

        'all tokens have now been processed and operands and operators pushed on each stack as necessary
        'now evaluate all remaining operators in order
        Do Until myOperatorStack.Count = 0
            Dim oOpFromStackMayBeEvaluated As CExpressionToken = myOperatorStack.Pop()
            ' Any "(" still on the stack at the end was never closed.
            If TypeOf oOpFromStackMayBeEvaluated Is CLeftParenthesis Or TypeOf oOpFromStackMayBeEvaluated Is CRightParenthesis Then
                Throw New Exception("Unbalanced parentheses in expression. " & ExpressionString)
            End If
            Dim oEvaluatedOperator As CExpressionToken = oOpFromStackMayBeEvaluated.EvaluateOperator(myOperandStack)
            myOperandStack.Push(oEvaluatedOperator)
        Loop

        ' More than one operand means operators are missing between values. None means the token
        ' list was empty.
        If myOperandStack.Count <> 1 Then
            Throw New Exception("Syntax error in expression. " & ExpressionString)
        End If

        Dim oReturnedEval As CExpressionToken = myOperandStack.Pop() 'should be just one result left on the stack
        ' The result must be a logical; an expression reduced to a bare string literal throws
        ' here.
        EvaluateToLogical = oReturnedEval.EvaluateToBoolean()
    End Function

    ''' <summary>
    ''' ExpressionString is rebuilt from the tokens, so it can differ from the typed text. For
    ''' example, "A = 1" becomes A="1".
    ''' </summary>
    Public Sub New(ByVal lstTokens As List(Of CExpressionToken))
        mlstTokens = lstTokens
        'reconstruct equivalent string to that which the tokenizer would have worked on (for error messages)
        ExpressionString = ExpressionTokenizer.ExpressionTokensToString(mlstTokens)
    End Sub
End Class
