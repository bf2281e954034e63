''' <summary>
''' Represents the object that is to be enabled by Enable=Yes triggers in a syntax file
''' </summary>
Public Class CEnableTargetImplementer
    Property ParentSubSection As CSubSection
    ''' <summary>
    ''' Expression to evaluate to see if the parent subsection should be enabled
    ''' </summary>
    Property EnablingRules As String
    Private mExpression As CExpression = Nothing

    Private menabled As Boolean = True
    ''' <returns>Whether the parent (sub)section is enabled</returns>
    ''' <remarks>Setter triggers OnSetEnabled (which is overriden by children who then do stuff)</remarks>
    Property Enabled As Boolean
        Get
            Return menabled
        End Get
        Set(value As Boolean)
            menabled = value
            ' OnSetEnabled runs on every assignment, even when the value is unchanged.
            OnSetEnabled(value)
        End Set
    End Property
    ''' <param name="newEnabled">The parent (sub)section's new enabled state</param>
    ''' <remarks>Children should override this or listen for an event to be triggered</remarks>
    Protected Overridable Sub OnSetEnabled(newEnabled As Boolean)

    End Sub

    ''' <summary>
    ''' Inheritor can override this in order to give a hint about e.g. which section is causing the error
    ''' </summary>
    Protected Friend Overridable Function ErrorMessageHint() As String
        Return ""
    End Function
    ''' <summary>
    ''' Evaluates this object's EnablingRules to decide whether it should be enabled given the relevant triggers
    ''' </summary>
    ''' <param name="objToCall">
    ''' When bEnableStatus is determined, it will then trigger ObjToCall.Enabled. 
    ''' Some objects which are not (sub)sections do not have a parentsubsection or enabling rules, but have a save_boolean to store the old enabled status
    ''' For these, set this parameter to this object
    ''' </param>
    Sub Update(colPotentialTriggers As IEnumerable(Of Object), Optional objToCall As CEnableTargetImplementer = Nothing)
        ' Starts out disabled; it stays disabled unless the parent allows it and the rules, if
        ' any, agree.
        Dim bCurrentlyEnabled As Boolean = False
        Dim bEnableParent As Boolean = True
        ' Does the parent (sub)section enable us
        If Not ParentSubSection Is Nothing Then
            ' A disabled parent, or a checkbox parent that is not switched on, disables this
            ' target without evaluating the rules.
            If Not ParentSubSection.Enabled Or (ParentSubSection.Checkbox And Not ParentSubSection.SwitchedOn) Then bEnableParent = False
        End If

        ' Do we even have any code to force the subsection to be disabled
        If bEnableParent AndAlso EnablingRules = "" Then
            ' Nope - we're always enabled if our parent insists we're enabled
            bCurrentlyEnabled = True
            ' bEnableParent now also means "rules still need evaluating"; clearing it skips
            ' evaluation.
            bEnableParent = False
        End If

        If bEnableParent Then
            ' Does our (sub)section's EnablingRules say that we should be enabled?
            Try
                ' Tokenized once and cached. A later change to EnablingRules is not picked up.
                If mExpression Is Nothing Then
                    Dim tokens As List(Of CExpressionToken) = SELTERA.QUAD.ExpressionTokenizer.Tokenize(Me.EnablingRules)
                    mExpression = New CExpression(tokens)
                End If
                ' Set up the symbols table based on the enabletriggers
                Dim symboltable As CSymbolTable = New CSymbolTable(colPotentialTriggers)

                bCurrentlyEnabled = mExpression.EvaluateToLogical(symboltable)
            Catch ex As Exception
                Trace.WriteLine("CEnableTargetImplementer: EXCEPTION during Update" & ErrorMessageHint() & vbCrLf & ex.ToString)
                Trace.WriteLine("CEnableTargetImplementer: EnablingRules=" & Me.EnablingRules)
                ' The full exception is only in the trace; the rethrown one carries the message
                ' and hint.
                Throw New Exception("EnablingRules error" & ErrorMessageHint() & ex.Message)
            End Try
        End If

        If Not objToCall Is Nothing Then
            ' The extra target receives the same state as this object.
            objToCall.Enabled = bCurrentlyEnabled
        End If
        Me.Enabled = bCurrentlyEnabled
    End Sub
End Class
