Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' A state machine splits rule text into tokens. The left side holds variable names. The right side
''' holds raw, unquoted literal text that runs to the next ")", "{" or "|", so it may contain
''' spaces, commas and ";".
''' </summary>
Public Class ExpressionTokenizer

    'Operators recognized:
    ' = <> {IN} {NOTIN}
    '   {NOT} {AND} {OR}
    ' | is also recognized as {AND}

    Private Enum TokenizerState
        ''' <summary>
        ''' Collecting a variable name, or expecting "(" or a "{...}" operator.
        ''' </summary>
        LeftHandSide
        ''' <summary>
        ''' Collecting a literal after a comparison operator.
        ''' </summary>
        RightHandSide
        ''' <summary>
        ''' Collecting an operator word between braces.
        ''' </summary>
        InsideCurlyBrace
        ''' <summary>
        ''' "&lt;" has been read and "&gt;" must follow.
        ''' </summary>
        InsideNotIn
        ''' <summary>
        ''' Only ")", "|" or "{" may follow.
        ''' </summary>
        AfterRightParenthesis
    End Enum

    'Class methods

    Public Shared Function Tokenize(ByVal sExpression As String) As List(Of CExpressionToken)

        'Splitting the string into tokens here allows:
        '   easy recognition of the left and right arguments in a comparison
        '   string literals to contain commas as delimiters in lists without having to be quoted.

        Dim ret As New List(Of CExpressionToken)

        ' The default value is LeftHandSide, so tokenizing starts by expecting a name, "(" or an
        ' operator such as "{NOT}".
        Dim eState As TokenizerState
        Dim sCollected As New StringBuilder

        For Each charExpression As Char In sExpression
            Select Case eState
                Case Is = TokenizerState.LeftHandSide

                    ' The collected text plus the new character must form a name: a letter, then
                    ' letters, digits, "_" or ".". "a.b_1" passes, but "1a" fails on its first
                    ' character and throws below.
                    If Regex.IsMatch(sCollected.ToString() + charExpression.ToString(), "^[A-Za-z][A-Za-z0-9_.]*$") Then
                        'We're still collecting a variable name
                        sCollected.Append(charExpression)
                    Else
                        Select Case charExpression
                            ' Spaces are dropped on the left side, so "a b=1" reads the name "ab".
                            Case Is = " "c
                                'Eat this character. LHS->LHS
                            Case Is = "("c, ")"c, "="c, "|"c
                                'The variable name in sCollected ends here
                                Dim sName As String = sCollected.ToString()
                                ' "(" may open a group with no name before it. "=", ")" and "|"
                                ' need a name first.
                                If sName <> "" Then
                                    ret.Add(New CVariableName(sName))
                                ElseIf charExpression <> "("c Then
                                    Throw New Exception("Blank variable name in expression left hand side. " + sExpression)
                                End If

                                'Create an operator token from the current character
                                Dim token As CExpressionToken = OperatorSymbolToToken(charExpression.ToString())
                                ret.Add(token)

                                ' After "=" a literal follows. After ")" only ")", "|" or "{" may
                                ' follow. "(" and "|" keep collecting a name.
                                If TypeOf token Is CEqualsOperator Then
                                    eState = TokenizerState.RightHandSide
                                ElseIf TypeOf token Is CRightParenthesis Then
                                    eState = TokenizerState.AfterRightParenthesis
                                Else
                                    eState = TokenizerState.LeftHandSide
                                End If
                                sCollected.Clear()
                            Case Is = "<"c
                                ' The name is added without the blank check used for "=".
                                ' CVariableName's own check rejects an empty name instead.
                                ret.Add(New CVariableName(sCollected.ToString()))
                                eState = TokenizerState.InsideNotIn
                            Case Is = "{"c
                                ' Nothing collected means "{" starts an operator with no name
                                ' before it, such as "{NOT}".
                                If sCollected.ToString() <> "" Then
                                    'We're at the beginning of an expression "{blah..." OR
                                    '   we're at the end of a comparison left side: "blah={blah..." 
                                    ret.Add(New CVariableName(sCollected.ToString()))
                                End If
                                ' The "{" is kept so the collected text can match "{IN}" and the
                                ' others in OperatorSymbolToToken.
                                eState = TokenizerState.InsideCurlyBrace
                                sCollected.Clear()
                                sCollected.Append(charExpression)
                            Case Else
                                Throw New Exception("Unexpected character in expression '" & charExpression.ToString() & "'")
                        End Select
                    End If

                ' After ")" spaces are skipped, each further ")" is added, and "|" becomes AND and
                ' starts a new name.
                Case Is = TokenizerState.AfterRightParenthesis

                    Select Case charExpression
                        Case Is = " "c
                            'Skip this character.
                        Case Is = ")"c
                            ret.Add(New CRightParenthesis())
                        Case Is = "|"c
                            ret.Add(New CAndOperator())
                            eState = TokenizerState.LeftHandSide
                            sCollected.Clear()
                        Case Is = "{"c
                            eState = TokenizerState.InsideCurlyBrace
                            sCollected.Clear()
                            sCollected.Append(charExpression)
                        Case Else
                            Throw New Exception("Expression error: right parenthesis ) must be followed by {")
                    End Select

                ' Only spaces and then ">" are accepted, so a lone "<" or "<=" throws.
                Case Is = TokenizerState.InsideNotIn
                    'Need to specifically recognize the not-equals operator
                    Select Case charExpression
                        Case Is = " "c
                            'Skip this character.
                        Case Is = ">"c
                            'Insert token for the not-equals operator
                            ret.Add(New CNotEqualsOperator())
                            'A string literal must always follow this
                            eState = TokenizerState.RightHandSide
                            sCollected.Clear()
                        Case Else
                            Throw New Exception("Expression error: < must be followed by >")
                    End Select

                ' Spaces inside braces are dropped, so "{ NOT IN }" reads as "{NOTIN}".
                Case Is = TokenizerState.InsideCurlyBrace
                    'We are getting characters until we find an operator: {IN}, {NOTIN},
                    '{AND}, {OR}, etc.
                    If charExpression = "}"c Then
                        'We're at the end of an operator
                        sCollected.Append(charExpression)
                        Dim token As CExpressionToken = OperatorSymbolToToken(sCollected.ToString())
                        ret.Add(token)
                        ' NOT, OR and AND are followed by a new comparison. IN and NOTIN are
                        ' followed by a literal.
                        If TypeOf token Is CNotOperator Or TypeOf token Is COrOperator Or TypeOf token Is CAndOperator Then
                            'There must be a new left side to be evaluated
                            eState = TokenizerState.LeftHandSide
                        Else
                            'A string literal must always follow this
                            eState = TokenizerState.RightHandSide
                        End If

                        sCollected.Clear()
                    Else
                        If charExpression <> " "c Then
                            'Skip spaces in operators.
                            '    Otherwise we're getting an operator literal.
                            sCollected.Append(charExpression)
                        End If
                    End If

                ' Every character except ")", "{" and "|" goes into the literal, including "=",
                ' "(" and "<". A literal therefore cannot contain those three.
                Case Is = TokenizerState.RightHandSide
                    'We are collecting characters until we find a closing parenthesis,
                    '  an operator or an AND.
                    Select Case charExpression
                        Case Is = ")"c
                            'Leave and add a static literal
                            Dim lit As New CStringLiteral(Trim(sCollected.ToString()))
                            ret.Add(lit)
                            'Then add a right parenthesis character
                            ret.Add(New CRightParenthesis())
                            eState = TokenizerState.AfterRightParenthesis
                            sCollected.Clear()
                        ' "{" ends the literal, so "a=1{OR}b=2" needs no spaces.
                        Case Is = "{"c
                            'Leave right side state and begin an operator
                            Dim lit As New CStringLiteral(Trim(sCollected.ToString()))
                            ret.Add(lit)
                            eState = TokenizerState.InsideCurlyBrace
                            sCollected.Clear()
                            sCollected.Append(charExpression)
                        ' "|" is shorthand for AND, so "a=1|b=2" equals "a=1{AND}b=2".
                        Case Is = "|"c
                            'We're at the end of a right-hand-side string literal.
                            '   Leave this state and add an AND operator

                            Dim lit As New CStringLiteral(Trim(sCollected.ToString()))
                            ret.Add(lit)
                            ret.Add(New CAndOperator())
                            'A comparison operand is necessarily next 
                            eState = TokenizerState.LeftHandSide
                            sCollected.Clear()
                        Case Else
                            'Anything else RHS->RHS
                            sCollected.Append(charExpression)
                    End Select

                Case Else
                    'Shouldn't be possible to get here
                    Throw New Exception("Expression tokenizing error: unexpected state during string processing")

            End Select
        Next

        ' Text must end after a literal or a ")". Empty input, a trailing name, an open brace or a
        ' lone "<" throws.
        Select Case eState
            ' The final literal is added here, and the list is returned below.
            Case Is = TokenizerState.RightHandSide
                'Collect the last static right side
                Dim lit As New CStringLiteral(Trim(sCollected.ToString()))
                ret.Add(lit)

                'This ends the same way as the AfterRightParenthesis state:
                '  a terminating RHS operand followed
                '  by possibly several right parentheses ending the expression.
            Case Is = TokenizerState.AfterRightParenthesis
                Return ret

            Case Else
                Throw New Exception("Unexpected end of expression. " + sExpression)
        End Select
        Return ret
    End Function

    Private Shared Function OperatorSymbolToToken(ByVal sSymbol As String) As CExpressionToken

        ' UCase makes operator words case-insensitive, so "{and}" works.
        Select Case UCase(sSymbol)
            Case Is = "=" : Return New CEqualsOperator()
            Case Is = "<>" : Return New CNotEqualsOperator()
            Case Is = "{IN}" : Return New CInOperator()
            Case Is = "{NOTIN}" : Return New CNotInOperator()
            Case Is = "(" : Return New CLeftParenthesis()
            Case Is = ")" : Return New CRightParenthesis()
            Case Is = "{NOT}" : Return New CNotOperator()
            ' "|" means AND here as well as in the state machine.
            Case Is = "{AND}", "|" : Return New CAndOperator()
            Case Is = "{OR}" : Return New COrOperator()

            Case Else
                Throw New Exception("Expected valid operator rather than """ & sSymbol & """")
        End Select

    End Function

    ''' <summary>
    ''' Joined with no separators. Used for ExpressionString in error messages.
    ''' </summary>
    Public Shared Function ExpressionTokensToString(ByVal tokens As List(Of CExpressionToken)) As String
        Dim sb As String = ""
        For Each token In tokens
            sb += token.ToString()
        Next
        Return sb
    End Function
End Class
