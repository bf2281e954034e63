''' <summary>
''' Draws a one-pixel horizontal rule across a section container, inset by a margin on each side,
''' and shows it dimmed when disabled. It holds no data and always passes validation.
''' </summary>
Public Class CDivider
  Inherits CSectionMember

  Private mLine As New Panel
  Private Const MARGIN_SIZE As Integer = 25

#Region "Code for CSectionMember"

  Public Overrides Sub CreateControls(container As Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)

    mLine.BorderStyle = 0 ' the .NET 2.0 designer requires an integral constant, rather than the symbol BorderStyle.None
    mLine.Height = 1
    mLine.Left = MARGIN_SIZE
    ' For example, a 400-pixel-wide client area gives a 350-pixel line running from x=25 to x=375.
    ' The right anchor keeps that inset when the container is resized.
    mLine.Width = container.ClientSize.Width - (MARGIN_SIZE * 2)
    mLine.Top = nTop
    mLine.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right

    container.Controls.Add(mLine)

    ' Moves the layout cursor 5 pixels down so the next member starts just below the line.
    nTop = nTop + 5

  End Sub

  Protected Overrides Sub OnSetEnabled(newEnabled As Boolean)

    If newEnabled Then
      mLine.BackColor = SystemColors.ControlText
    Else
      mLine.BackColor = SystemColors.ControlDark
    End If

  End Sub

  Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As Control) As Boolean
    ' a CDivider never considers itself invalid
    Return True
  End Function

#End Region

End Class
