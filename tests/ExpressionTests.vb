''' <summary>
''' Enabling-rule expressions: the tokenizer, each operator, precedence and an unknown name.
''' </summary>
Public Class ExpressionTests

    ''' <summary>
    ''' Trigger supplies a fixed ID and value, standing in for a form member in the symbol table.
    ''' </summary>
    Private Class Trigger
        Implements IEnableTrigger
        Private ReadOnly msID As String, msValue As String
        Public Sub New(ByVal sID As String, ByVal sValue As String)
            msID = sID
            msValue = sValue
        End Sub
        Public Function CurrentValue() As String Implements IEnableTrigger.CurrentValue
            Return msValue
        End Function
        Public Function ID() As String Implements IEnableTrigger.ID
            Return msID
        End Function
    End Class

    Private Shared Function Evaluate(ByVal sRule As String) As Boolean
        ' The rules are checked against UseTerrain=1, Kind=Urban and Input.Ext=.MET. A dotted name
        ' counts as one identifier.
        Dim symbols As New CSymbolTable(New IEnableTrigger() {New Trigger("UseTerrain", "1"), New Trigger("Kind", "Urban"), New Trigger("Input.Ext", ".MET")})
        Return New CExpression(ExpressionTokenizer.Tokenize(sRule)).EvaluateToLogical(symbols)
    End Function

    ''' <summary>
    ''' Names and values compare without case, and {IN} and {NOTIN} take ";"-separated lists. "|"
    ''' means {OR}, and {AND} binds tighter than {OR}. For example, 0 AND Rural OR Urban is (false
    ''' AND false) OR true = true, but false once the OR is in parentheses.
    ''' </summary>
    <Theory>
    <InlineData("UseTerrain=1", True)>
    <InlineData("usetERRAIN=0", False)>
    <InlineData("Kind=urban", True)>
    <InlineData("Kind<>Urban", False)>
    <InlineData("Kind{IN}Rural;Urban", True)>
    <InlineData("Kind{NOTIN}Rural;Urban", False)>
    <InlineData("Input.Ext{IN}.MET;.DAT", True)>
    <InlineData("{NOT}UseTerrain=1", False)>
    <InlineData("UseTerrain=1{AND}Kind=Rural", False)>
    <InlineData("UseTerrain=1|Kind=Urban", True)>
    <InlineData("UseTerrain=0{OR}Kind=Urban", True)>
    <InlineData("UseTerrain=0{AND}Kind=Rural{OR}Kind=Urban", True)>
    <InlineData("UseTerrain=0{AND}(Kind=Rural{OR}Kind=Urban)", False)>
    <InlineData("{NOT}(UseTerrain=0{OR}Kind=Rural)", True)>
    Public Sub RulesEvaluate(ByVal sRule As String, ByVal bExpected As Boolean)
        Assert.Equal(bExpected, Evaluate(sRule))
    End Sub

    ''' <summary>
    ''' An unknown name, an unclosed parenthesis and a name starting with a digit each make the
    ''' tokenizer or the evaluation throw.
    ''' </summary>
    <Theory>
    <InlineData("Missing=1")>
    <InlineData("(UseTerrain=1")>
    <InlineData("1UseTerrain=1")>
    Public Sub BadRulesThrow(ByVal sRule As String)
        Assert.ThrowsAny(Of Exception)(Function() Evaluate(sRule))
    End Sub

End Class
