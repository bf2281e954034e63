''' <summary>
''' Character-by-character state machine. A name comes first, then an operator. A right-hand side is
''' taken as raw text up to ")", "{", "|" or the end.
''' </summary>
Public Class ExpressionTokenizer

    Private Enum TokenizerState
        LeftHandSide = 0
        RightHandSide = 1
        InsideCurlyBrace = 2
        InsideNotIn = 3
        AfterRightParenthesis = 4
    End Enum

    Public Shared Function Tokenize(sExpression As String) As List(Of CExpressionToken)
        Dim myList As New List(Of CExpressionToken)

        Dim myCurrentName As New Text.StringBuilder  'for symbols holding up to an entire form element name
        ' The default value 0 is LeftHandSide, so a new expression starts by reading a name.
        Dim currentState As TokenizerState  'start at left hand side

        For Each c As Char In sExpression
            Select Case currentState
                Case TokenizerState.LeftHandSide
                    'must be name of element
                    If Text.RegularExpressions.Regex.IsMatch(myCurrentName.ToString & c.ToString, "^[A-Za-z][A-Za-z0-9_.]*$") Then 'just keep building allowable element names
                        myCurrentName.Append(c)
                    Else
                        Select Case c
                            Case " "
                                'do nothing, this may be a leading whitespace before some symbol
                            Case "=", "(", ")", "|" 'simple end of name and operator symbol
                                Dim sName As String = myCurrentName.ToString
                                If sName <> "" Then
                                    myList.Add(New CVariableName(sName))
                                Else
                                    ' A missing name is allowed only before "(", as in "(a=1)" or
                                    ' after "|".
                                    If c <> "(" Then
                                        Throw (New Exception("Blank variable name in expression left hand side. " & sExpression))
                                    End If
                                End If

                                Dim oNewToken As CExpressionToken = OperatorSymbolToToken(c.ToString)
                                myList.Add(oNewToken)
                                If TypeOf oNewToken Is CEqualsOperator Then
                                    currentState = TokenizerState.RightHandSide
                                ElseIf TypeOf oNewToken Is CRightParenthesis Then
                                    currentState = TokenizerState.AfterRightParenthesis
                                Else
                                    ' After "(" or "|", another name is expected.
                                    currentState = TokenizerState.LeftHandSide
                                End If

                                myCurrentName.Clear()
                            Case "<" 'start of "not equals"
                                ' "<" must be followed by ">", with spaces allowed between, as in
                                ' "a<>b". A blank name throws in CVariableName.
                                myList.Add(New CVariableName(myCurrentName.ToString)) 'finished consuming name
                                currentState = TokenizerState.InsideNotIn

                            Case "{" 'start of an operator which ends with }
                                Dim sName As String = myCurrentName.ToString
                                ' The name is optional because "{" can open {NOT} with no name
                                ' before it.
                                If sName <> "" Then
                                    myList.Add(New CVariableName(myCurrentName.ToString)) 'finished consuming name
                                End If
                                currentState = TokenizerState.InsideCurlyBrace
                                myCurrentName.Clear()
                                ' The braces are kept so the collected word matches keys like
                                ' "{IN}".
                                myCurrentName.Append(c)
                            Case Else
                                Throw (New Exception("Unexpected character in expression '" & c.ToString & "'"))
                        End Select
                    End If

                Case TokenizerState.AfterRightParenthesis
                    Select Case c
                        Case " " 'no-op
                        Case ")" 'sequential right parentheses
                            myList.Add(New CRightParenthesis)
                        Case "|" 'and
                            myList.Add(New CAndOperator)
                            currentState = TokenizerState.LeftHandSide
                            myCurrentName.Clear()
                        ' After ")" only ")", "|" or a braced operator may follow. A name or "="
                        ' throws.
                        Case "{" 'beginning of NOT, AND, OR should come after right parenthesis (but names are not allowed after right parentheses)
                            currentState = TokenizerState.InsideCurlyBrace
                            myCurrentName.Clear()
                            myCurrentName.Append(c)
                        Case Else
                            Throw (New Exception("Expression error: right parenthesis ) must be followed by {"))
                    End Select

                Case TokenizerState.InsideNotIn
                    Select Case c
                        Case " " 'no-op
                        Case ">"
                            myList.Add(New CNotEqualsOperator)
                            currentState = TokenizerState.RightHandSide
                            myCurrentName.Clear()
                        Case Else
                            Throw (New Exception("Expression error: < must be followed by >"))
                    End Select

                Case TokenizerState.InsideCurlyBrace
                    If c = "}" Then
                        'finished consuming logical operator
                        myCurrentName.Append(c)
                        Dim oNewToken As CExpressionToken = OperatorSymbolToToken(myCurrentName.ToString)
                        myList.Add(oNewToken)
                        ' {NOT}, {AND} and {OR} are followed by a name. {IN} and {NOTIN} are
                        ' followed by a literal.
                        If TypeOf oNewToken Is CNotOperator Or TypeOf oNewToken Is COrOperator Or TypeOf oNewToken Is CAndOperator Then
                            currentState = TokenizerState.LeftHandSide
                        Else
                            currentState = TokenizerState.RightHandSide
                        End If
                        myCurrentName.Clear()
                    Else
                        Select Case c
                            ' Spaces inside braces are dropped, so "{ not in }" reads as {NOTIN}.
                            Case " " 'no-op
                            Case Else
                                myCurrentName.Append(c)
                        End Select
                    End If

                ' Everything except ")", "{" and "|" becomes part of the literal, including "="
                ' and commas. For example, "a=1,2 | b=3" gives the literal "1,2".
                Case TokenizerState.RightHandSide 'consuming arbitrary characters (e.g. commas) to end of an expression (an element name, another element's name, a variable, or literal like "2.0e10" etc.)
                    Select Case c
                        ' The literal may be empty: "a=)" compares against "".
                        Case ")" 'end of literal and right parenthesis
                            Dim oStringLiteral As New CStringLiteral(Trim(myCurrentName.ToString))
                            myList.Add(oStringLiteral)
                            myList.Add(New CRightParenthesis)
                            currentState = TokenizerState.AfterRightParenthesis
                            myCurrentName.Clear()
                        Case "{" 'start of an operator which ends with }
                            Dim oStringLiteral As New CStringLiteral(Trim(myCurrentName.ToString))
                            myList.Add(oStringLiteral)
                            currentState = TokenizerState.InsideCurlyBrace
                            myCurrentName.Clear()
                            myCurrentName.Append(c)
                        Case "|" 'start of an "and" expression
                            Dim oStringLiteral As New CStringLiteral(Trim(myCurrentName.ToString))
                            myList.Add(oStringLiteral)
                            myList.Add(New CAndOperator)
                            currentState = TokenizerState.LeftHandSide
                            myCurrentName.Clear()
                        Case Else
                            myCurrentName.Append(c)
                    End Select

                Case Else
                    Throw (New Exception("Expression tokenizing error: unexpected state during string processing"))
            End Select
        Next

        ' Only ending after ")" or in a right-hand side is valid. An empty string, a bare name or
        ' an unclosed brace throws.
        Select Case currentState
            Case TokenizerState.AfterRightParenthesis
                'no need to do anything more
            Case TokenizerState.RightHandSide 'end of expression or expression piece
                Dim oStringLiteral As New CStringLiteral(Trim(myCurrentName.ToString))
                myList.Add(oStringLiteral)
            Case Else
                'end state was not expected: we were inside an operator or some other part of a name that we couldn't finish properly (and then add to the list)
                Throw (New Exception("Unexpected end of expression. " & sExpression))
        End Select

        Return myList
    End Function

    Private Shared Function OperatorSymbolToToken(ByVal sSymbol As String) As CExpressionToken
        ' Matched case-insensitively; "|" is a short form of {AND}.
        Select Case UCase(sSymbol) 'must be one of the operators, parentheses, or among the specials
            Case "=" : Return New CEqualsOperator
            Case "<>" : Return New CNotEqualsOperator
            Case "{IN}" : Return New CInOperator
            Case "{NOTIN}" : Return New CNotInOperator
            Case "(" : Return New CLeftParenthesis
            Case ")" : Return New CRightParenthesis
            Case "{NOT}" : Return New CNotOperator
            Case "{AND}", "|" : Return New CAndOperator
            Case "{OR}" : Return New COrOperator
            Case Else
                Throw (New Exception("Expected valid operator rather than """ & sSymbol & """"))
        End Select
    End Function

    Public Shared Function ExpressionTokensToString(ByVal tokens As List(Of CExpressionToken)) As String
        Dim sExpression As String = ""
        'reconstruct equivalent string to that which the tokenizer would have worked on (for error messages)
        For Each token As CExpressionToken In tokens
            ' Tokens are joined with no spaces, so this text is for messages only and is not fed
            ' back to Tokenize.
            sExpression = sExpression & token.ToString()
        Next

        Return sExpression
    End Function
End Class
