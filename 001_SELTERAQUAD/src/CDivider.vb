''' <summary>
''' A 1 px horizontal line. It holds no data, so nothing is read, written or reset.
''' </summary>
Public Class CDivider
    Inherits CSectionMember

    Private Const MARGIN_SIZE As Integer = 25

    Private mLine As New Panel

    '
    ' Read data from file
    '
    ' Do nothing for a divider
    '

    '
    ' Set Enabled
    '
    Protected Overrides Sub OnSetEnabled(newEnabled As Boolean)
        ' With no editable control here, the line colour alone shows whether it is enabled.
        If newEnabled Then
            Me.mLine.BackColor = SystemColors.ControlText
        Else
            Me.mLine.BackColor = SystemColors.ControlDark
        End If
    End Sub


    '
    ' Create controls
    '
    Public Overrides Sub CreateControls(container As Windows.Forms.Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)

        Me.mLine.BorderStyle = BorderStyle.None
        Me.mLine.Height = 1
        Me.mLine.Left = MARGIN_SIZE
        ' Subtracting 50 leaves MARGIN_SIZE on both sides. The right anchor keeps that margin
        ' when the container is resized.
        Me.mLine.Width = container.ClientSize.Width - 50
        Me.mLine.Top = nTop
        Me.mLine.Anchor = (AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right)
        container.Controls.Add(Me.mLine)

        ' Nothing else to do
        nTop += 5

    End Sub

    '
    ' Reset data
    '
    ' Nothing to do for a divider
    '

    '
    ' Write data to file
    '
    ' Nothing to do for a divider
    '

    '
    ' Is valid
    '
    Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As Windows.Forms.Control) As Boolean
        Return True ' Always valid as can't be edited
    End Function

End Class
