''' <summary>
''' A yes/no section member backed by a CheckBox, which holds its only copy of the value. It reads
''' and writes the value as a single "Y" or "N" line, and also serves as an enable trigger under its
''' own ID. When the user changes the check state, the member is marked dirty and the parent section
''' re-evaluates its enabling rules, so other members can react to this box.
''' </summary>
Public Class CLogical
    Inherits CSectionMember
    Implements IEnableTrigger
  Private WithEvents mchk As New CheckBox 'Gets created, here, in the constructor

  Public Sub New()
    MyBase.New()
  End Sub

  Public Property Caption As String
  Public Property Tag As String
  Public Property Tooltip As String
  Public Property [Default] As Boolean = False

  ''' <summary>
  ''' Only the Checked state counts as True, so an Indeterminate box would read as False.
  ''' </summary>
  Public Overrides Property CurrentBooleanValue As Boolean
    Get
      Return mchk.CheckState = CheckState.Checked
    End Get
    Set(ByVal newValue As Boolean)
      If newValue Then
        mchk.CheckState = CheckState.Checked
      Else
        mchk.CheckState = CheckState.Unchecked
      End If
    End Set
  End Property

  Protected Overrides Sub OnReadDataFromFile(ByVal file As CAbstractTextFile)
    ' The test is exact after upper-casing: "y" is accepted, but " Y" or "Yes" goes to
    ' InternalError and leaves the box unchanged.
    Dim s As String = UCase(file.ReadNextLine) 'Don't trim, otherwise new lines don't get passed to OnReadDataFromFile properly. TrimmedUCaseReadNextLine
    If s = "Y" Then
      CurrentBooleanValue = True
    ElseIf s = "N" Then
      CurrentBooleanValue = False
    Else
      InternalError("Expected y/n for Logical " & Me.ID)
    End If
  End Sub

  Public Overrides Sub ResetData()
    ' Setting the value can raise CheckStateChanged, which marks the member dirty, so IsDirty is
    ' cleared only after the value is set.
    Me.CurrentBooleanValue = [Default]
    IsDirty = False
  End Sub

  Protected Overrides Sub OnWriteDataToFile(ByVal file As CAbstractTextFile)
    If CurrentBooleanValue Then
      file.AddLine("Y")
    Else
      file.AddLine("N")
    End If
  End Sub

  Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As Control) As Boolean
    Return True
	End Function

	Private Function CurrentValue() As String Implements IEnableTrigger.CurrentValue
		' The boolean is converted through CExpressionToken, so enabling rules compare against the
		' same string form that expressions use.
		CurrentValue = CExpressionToken.BooleanToString(CurrentBooleanValue)
	End Function

	Private Function IEnableTrigger_ID() As String Implements IEnableTrigger.ID
		IEnableTrigger_ID = Me.ID
	End Function

  Protected Overrides Sub OnSetEnabled(ByVal newEnabled As Boolean)
    mchk.Enabled = Me.Enabled
  End Sub

  Public Overrides Sub CreateControls(ByVal container As System.Windows.Forms.Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)

    mchk.AutoSize = True
    mchk.Text = Caption
    mchk.Tag = Tag
    If Tooltip <> "" Then
      ParentSection.SetTooltipForControl(mchk, Tooltip)
    End If
    mchk.Visible = True

    container.Controls.Add(mchk)
    mchk.Left = 5
    mchk.Top = nTop
    ' nTop is shared by the members laid out in turn, so this moves it past the checkbox plus a
    ' 5-pixel gap for the next control.
    nTop += mchk.Height + 5

  End Sub
	Public Overrides Sub AdjustColumnTwoLeft(ByVal nColumnTwoLeft As Integer, ByRef nWidthForHorizontalScrollbar As Integer)
		'This implementation of AdjustColumnTwoLeft() doesn't give any thought to ever shifting its (sole) control to the right.
		'Right now, this class is not used since its Caption is short enough to avoid that need.
		nWidthForHorizontalScrollbar = mchk.Right
	End Sub

  Private Sub mchk_CheckStateChanged(sender As Object, e As EventArgs) Handles mchk.CheckStateChanged
    Me.IsDirty = True
    ' The section re-runs enabling on every check change, so members that depend on this value
    ' update at once.
    Me.ParentSection.TriggerEnable()

  End Sub


End Class
