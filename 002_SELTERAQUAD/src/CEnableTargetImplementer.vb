' Works out whether a target is enabled. A disabled parent subsection, or a parent checkbox that
' is not switched on, forces it off. Empty rules force it on. Otherwise the rules string is
' tokenized into a cached expression and evaluated against a symbol table built from the supplied
' triggers. Subclasses react to each change through OnSetEnabled and can add context to error
' messages through ErrorMessageHint.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class CEnableTargetImplementer
    Public Property ParentSubSection As CSubSection
    Public Property EnablingRules As String

    ''' <summary>
    ''' Built on the first Update that reaches rule evaluation and reused after that, so each
    ''' instance tokenizes its rules text only once.
    ''' </summary>
    Private mExpression As CExpression = Nothing

    ''' <summary>
    ''' The setter stores the value and then calls OnSetEnabled every time, even when the value has
    ''' not changed.
    ''' </summary>
    Public Overloads Property Enabled As Boolean
        Get
            Return menabled
        End Get
        Set(ByVal bnewEnabled As Boolean)
            menabled = bnewEnabled
            OnSetEnabled(bnewEnabled)
        End Set
    End Property

    Private menabled As Boolean = True

    ''' <summary>
    ''' Empty hook that subclasses override to apply the new state to whatever they represent.
    ''' </summary>
    Protected Overridable Sub OnSetEnabled(ByVal newEnabled As Boolean)
    End Sub

    ''' <summary>
    ''' Text that Update adds to its traces and to the exception it throws; it is empty by default.
    ''' </summary>
    Protected Friend Overridable Function ErrorMessageHint() As String
        Return ""
    End Function

    Public Sub Update(ByVal colPotentialTriggers As IEnumerable(Of Object), Optional ByVal objToCall As CEnableTargetImplementer = Nothing)
        Dim bEnable As Boolean = False
        Dim bCheckIt As Boolean = True
        If Me.ParentSubSection IsNot Nothing Then

            ' If it's not Enabled, ... or IsCheckbox and not switched on?
            If (Not Me.ParentSubSection.Enabled) Or _
                (Me.ParentSubSection.Checkbox And Not Me.ParentSubSection.SwitchedOn) Then
                ' don't even check this subsection
                bCheckIt = False
            End If
        End If

        ' Keep it simple...
        If bCheckIt Then
            ' No enabling rules? Simply enable it!
            If EnablingRules = "" Then
                ' A VB string comparison treats Nothing as equal to "", so unset rules also enable
                ' the target; clearing bCheckIt skips evaluation.
                bEnable = True
                bCheckIt = False
            End If
        End If

        If bCheckIt Then
            Try '-------------------------------------------------------------------------------------------------------------------
                ' The rules exist..., so check them!
                If mExpression Is Nothing Then
                    ' tokenize the enabling rules
                    Dim tokens As List(Of CExpressionToken) = ExpressionTokenizer.Tokenize(Me.EnablingRules)
                    ' Cached here, so later Update calls reuse this parsed expression.
                    mExpression = New CExpression(tokens)
                End If

                ' Now create a CSymbolTable of the relevent subsections
                Dim symbolTable As New CSymbolTable(colPotentialTriggers)

                ' Evaluate the relevant subsection, and take some action based on the result
                bEnable = mExpression.EvaluateToLogical(symbolTable)

            Catch ex As Exception
                ' Full details go to Trace, and then a plain Exception is thrown that carries only
                ' the hint and the original message.
                Trace.WriteLine("CEnableTargetImplementer: EXCEPTION during Update" & Me.ErrorMessageHint & vbNewLine & ex.ToString)
                Trace.WriteLine("CEnableTargetImplementer: EnablingRules=" & Me.EnablingRules)

                Throw New Exception("EnablingRules error" & Me.ErrorMessageHint & ex.Message)
            End Try '-------------------------------------------------------------------------------------------------------------------
        End If ' bCheckIt

        ' The optional second target gets the same result before this instance does, so both end
        ' with matching state.
        If objToCall IsNot Nothing Then
            objToCall.Enabled = bEnable
        End If
        Enabled = bEnable
    End Sub
End Class
