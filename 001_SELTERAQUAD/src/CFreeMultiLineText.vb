''' <summary>
''' Free text that spans lines in the file up to a terminator line. It is written back with an
''' empty line as its terminator.
''' </summary>
Public Class CFreeMultiLineText
    Inherits CSectionMember

    Public Property Caption As String
    Public Property Tag As String
    Public Property Tooltip As String
    Public Property Terminators As String

    ' User Interface
    Private mlbl As New Label
    Private WithEvents mtxt As New TextBox

    Public Property CurrentValue As String
        Get
            Return Me.mtxt.Text()
        End Get
        Set(value As String)
            Me.mtxt.Text = value
        End Set
    End Property

    '
    ' Read data from file
    '
    Protected Overrides Sub OnReadDataFromFile(file As CAbstractTextFile)
        Dim sValue As String
        Dim sLine As String

        sValue = ""

        sLine = file.PeekNextLine()
        ' Only non-terminator lines are read. The terminator line is peeked at and left in the
        ' file.
        While Not bTerminatorLine(sLine)
            sValue = sValue & file.ReadNextLine() & vbCrLf
            sLine = file.PeekNextLine()
        End While

        ' Removes the CRLF added after the last line, so the lines "a" and "b" load as "a"
        ' CRLF "b".
        If Len(sValue) > 0 Then
            ' Without a terminator on the final line, strip off crlf
            sValue = Left(sValue, Len(sValue) - Len(vbCrLf))
        End If

        Me.CurrentValue = sValue
        ' Cleared after setting the text, because TextChanged marks the member dirty.
        Me.IsDirty = False
    End Sub

    '
    ' Reset data
    '
    Public Overrides Sub ResetData()
        Me.CurrentValue = ""
        Me.IsDirty = False
    End Sub

    '
    ' Write data to file
    '
    Protected Overrides Sub OnWriteDataToFile(file As CAbstractTextFile)
        Dim asLines() As String
        Dim sLine As String

        ' A blank line would end the text early on reading, so the text's empty lines are left
        ' out; an empty value writes only the terminator.
        asLines = Split(Me.CurrentValue, vbLf)
        For Each sLine In asLines
            sLine = sLine.TrimEnd(CChar(vbCr))
            If Trim(sLine) <> "" Then file.AddLine(sLine)
        Next sLine

        ' Terminate
        file.AddLine("") ' default terminator
    End Sub

    '
    ' Is Valid
    '
    Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As Windows.Forms.Control) As Boolean
        ' As you can write anything into a multiline, there's nothing much that could make it invalid
        Return True
    End Function

    '
    ' Is the given line a terminator line?
    '
    Private Function bTerminatorLine(sLine As String) As Boolean
        ' The line is trimmed first, so a whitespace-only line also terminates.
        sLine = Trim(sLine)
        If Len(sLine) = 0 Then
            Return True
        Else
            ' Terminators is searched case-insensitively for the line between "|"s, so
            ' "END" matches in "end|stop|" and "top" does not. When Terminators is empty, only
            ' blank lines terminate.
            sLine = "|" & LCase(sLine) & "|"
            If InStr(1, "|" & Me.Terminators, sLine, vbTextCompare) > 0 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    '
    ' On Set Enabled
    '
    Protected Overrides Sub OnSetEnabled(newEnabled As Boolean)

        Me.mlbl.Enabled = newEnabled
        Me.mtxt.Enabled = newEnabled

    End Sub

    '
    ' Create controls
    '
    Public Overrides Sub CreateControls(container As Windows.Forms.Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)

        ' Add to container
        container.Controls.Add(Me.mlbl)
        With Me.mlbl
            .AutoSize = True
            .Left = 5
            .Top = nTop + 5
            .Text = Me.Caption
            .Visible = True
        End With
        nTop += Me.mlbl.Height + 5

        ' Add multiline
        container.Controls.Add(Me.mtxt)
        With Me.mtxt
            .Left = Me.mlbl.Left
            .Top = nTop
            .Multiline = True
            ' Fills the rest of the container's height, keeping a 5 px bottom margin. The
            ' anchors let it grow with the container.
            .Height = container.ClientSize.Height - .Top - 5
            .Width = container.ClientSize.Width - .Left - 10
            .Anchor = (AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right)
            .Tag = Me.Tag
            If Me.Tooltip <> "" Then
                Me.ParentSection.SetTooltipForControl(Me.mtxt, Me.Tooltip)
            End If
            .ScrollBars = ScrollBars.Both
            .Visible = True
        End With
        nTop += Me.mtxt.Height + 5

    End Sub

    '
    ' Text changed
    '
    Private Sub mtxt_TextChanged(sender As Object, e As EventArgs) Handles mtxt.TextChanged
        Me.IsDirty = True
    End Sub

End Class
