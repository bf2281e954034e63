' Defines two section members that are each stored as one line in the data file: a check-box
' logical written as Y or N, and a hidden fixed entry that must read back as its configured value.
' The logical also acts as an enable trigger, so every change to its check state marks it dirty
' and asks the parent section to re-evaluate which members are enabled.
Option Strict On
Option Explicit On
Imports System.Windows.Forms

Public Class CLogical
    Inherits CSectionMember
    Implements IEnableTrigger


    Public Property Caption As String
    Public Property Tag As String
    Public Property Tooltip As String
    Public Property [Default] As Boolean = False   'default value of logical, from syntax file

    Public Overrides Property CurrentBooleanValue As Boolean
        Get
            ' Only the Checked state counts as true, so an Indeterminate check box reads as false.
            Return (mchk.CheckState = CheckState.Checked)
        End Get
        Set(value As Boolean)
            If value Then
                mchk.CheckState = CheckState.Checked
            Else
                mchk.CheckState = CheckState.Unchecked
            End If
        End Set
    End Property

    Private WithEvents mchk As New CheckBox

    Protected Overrides Sub OnReadDataFromFile(file As CAbstractTextFile)
        Dim sValue As String
        sValue = file.ReadNextLine()
        ' The comparison ignores case, so "y" and "n" are also accepted; any other line is
        ' reported as an internal error and leaves the value unchanged.
        Select Case UCase(sValue)
            Case "Y" : Me.CurrentBooleanValue = True
            Case "N" : Me.CurrentBooleanValue = False
            Case Else
                InternalError("Expected y/n for Logical " & ID)
        End Select
    End Sub

    Public Overrides Sub ResetData()
        ' Setting the value can raise CheckStateChanged, which sets IsDirty; clearing IsDirty
        ' after the assignment keeps a reset from leaving the logical marked as changed.
        Me.CurrentBooleanValue = Me.Default
        Me.IsDirty = False
    End Sub

    Protected Overrides Sub OnWriteDataToFile(file As CAbstractTextFile)
        If Me.CurrentBooleanValue Then
            file.AddLine("Y")
        Else
            file.AddLine("N")
        End If
    End Sub

    Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As System.Windows.Forms.Control) As Boolean
        'no checks necessary
        Return True
    End Function

    Private Function IEnableTrigger_CurrentValue() As String Implements IEnableTrigger.CurrentValue
        Return CExpressionToken.BooleanToString(Me.CurrentBooleanValue)
    End Function

    Private Function IEnableTrigger_ID() As String Implements IEnableTrigger.ID
        Return Me.ID
    End Function

    Protected Overrides Sub OnSetEnabled(newEnabled As Boolean)
        mchk.Enabled = Enabled
    End Sub

    Public Overrides Sub CreateControls(container As Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)
        mchk.AutoSize = True
        mchk.Text = Caption
        mchk.Tag = Tag
        If Tooltip <> "" Then ParentSection.SetTooltipForControl(mchk, Tooltip)
        mchk.Visible = True
        container.Controls.Add(mchk)
        mchk.Left = 5
        mchk.Top = nTop
        ' Moves the shared layout cursor down by the check box's height plus a five-pixel gap for
        ' the next member.
        nTop = nTop + mchk.Height + 5
    End Sub

    Public Overrides Sub AdjustColumnTwoLeft(nColumnTwoLeft As Integer, ByRef nWidthForHorizontalScrollbar As Integer)
        ' The check box ignores the column-two position, and its right edge decides how wide the
        ' area must be before a horizontal scrollbar is needed.
        nWidthForHorizontalScrollbar = mchk.Right
    End Sub

    Private Sub mchk_CheckStateChanged(sender As Object, e As EventArgs) Handles mchk.CheckStateChanged
        Me.IsDirty = True
        ParentSection.TriggerEnable()
    End Sub
End Class

Public Class CNonDisplay
    Inherits CSectionMember


    Public Property Value As String

    Public Overrides Sub CreateControls(container As Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)
        'no controls needed
    End Sub

    Protected Overrides Sub OnReadDataFromFile(file As CAbstractTextFile)
        Dim line As String
        line = file.ReadNextLine()
        ' The line is trimmed and compared without regard to case, while OnWriteDataToFile writes
        ' Value unchanged, so a file written by this member reads back without error.
        If UCase(Trim(line)) <> UCase(Me.Value) Then
            InternalError("Expected fixed entry " & Me.Value & " for " & Me.ID)
        End If
    End Sub

    Public Overrides Sub ResetData()
        'no action needed
    End Sub

    Protected Overrides Sub OnWriteDataToFile(file As CAbstractTextFile)
        file.AddLine(Me.Value)
    End Sub

    Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As System.Windows.Forms.Control) As Boolean
        Return True
    End Function

End Class
