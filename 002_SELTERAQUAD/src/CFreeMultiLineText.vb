Option Explicit On

Imports SELTERA.QUAD.AccessoryRoutines
Imports System.Windows.Forms

Public Class CFreeMultiLineText
    Inherits CSectionMember

    '------------------------------------------------------------------------------------------------------------------------------------------
    'Holds a simple free form multi-line text entry, (with terminator control)
    '------------------------------------------------------------------------------------------------------------------------------------------

    Public Property Caption As String
        Get
            Return _Caption
        End Get
        Set(value As String)
            _Caption = value
        End Set
    End Property

    Public Property Tag As String
        Get
            Return _Tag
        End Get
        Set(value As String)
            _Tag = value
        End Set
    End Property

    Public Property Tooltip As String
        Get
            Return _Tooltip
        End Get
        Set(value As String)
            _Tooltip = value
        End Set
    End Property

    Public Property Terminators As String
        Get
            Return _Terminators
        End Get
        Set(ByVal sNewTerminators As String)
            _Terminators = sNewTerminators
        End Set
    End Property

    Public Property CurrentValue As String
        Get
            Return mtxt.Text
        End Get
        Set(value As String)
            mtxt.Text = value
        End Set
    End Property

    Private _Caption As String
    Private _Tag As String
    Private _Tooltip As String
    Private _Terminators As String

    Private mlbl As New Label
    Private WithEvents mtxt As New TextBox

    Protected Overrides Sub OnReadDataFromFile(ByVal file As CAbstractTextFile)

        'Read the data portion of a file - done by each CSectionMemberItem, pased by the CSection
        'object that "owns" this CSectionMember after ReadPreamble is complete.

        Dim s As String
        Dim sAns As String

        sAns = ""

        s = file.PeekNextLine()
        ' The terminator line is only peeked, never read, so it stays in the file for whatever
        ' reads next; a blank line also ends the text.
        Do While Not bTerminatorLine(s)
            sAns = sAns & file.ReadNextLine() & vbCrLf
            s = file.PeekNextLine()
        Loop
        ' Drops the line break added after the last line; with no lines read, the value stays "".
        If Len(sAns) > 0 Then
            sAns = Left(sAns, Len(sAns) - Len(vbCrLf))
        End If

        CurrentValue = sAns
        ' Setting CurrentValue fires TextChanged, which marks the data dirty, so this reset must
        ' come after it.
        IsDirty() = False

    End Sub

    Public Overrides Sub ResetData()
        CurrentValue = ""
        ' Must follow the assignment above, which marks the data dirty through TextChanged.
        IsDirty() = False
    End Sub

    Protected Overrides Sub OnWriteDataToFile(ByVal file As CAbstractTextFile)

        Dim sLines() As String
        Dim sLine As String

        sLines = Split(CurrentValue, vbLf)

        ' A blank line would close the block early on reading, so the text's empty lines are left out.
        For Each sLine In sLines
            sLine = sLine.TrimEnd(CChar(vbCr))
            If Trim(sLine) <> "" Then file.AddLine(sLine)
        Next
        ' The blank line closes the block, so reading it back stops here.
        file.AddLine("")

    End Sub

    Public Overrides Function IsValid(ByRef sMessage As String, ByRef ctr As Control) As Boolean

        ' Any text, including none, is accepted.
        Return True

    End Function

    Private Function bTerminatorLine(ByVal sLine As String) As Boolean

        'Returns true if a line starts as a terminator line

        Dim nLen As Integer

        'Is this a termination line 
        '(Blank lines are also termination lines)

        sLine = Trim(sLine)
        nLen = Len(sLine)

        If nLen = 0 Then
            bTerminatorLine = True
        Else
            ' A line is a terminator if it is a whole entry of Terminators, so each entry there
            ' needs a trailing "|". Example: with Terminators "end|stop|", the line " Stop " becomes
            ' "|stop|" and matches, and "top" does not.
            sLine = "|" + LCase(sLine) + "|"
            If InStr(1, "|" + Terminators, sLine, CompareMethod.Text) > 0 Then
                bTerminatorLine = True
            Else
                bTerminatorLine = False
            End If
        End If

    End Function

    Protected Overrides Sub OnSetEnabled(ByVal newEnabled As Boolean)
        'Handle items that need explicit enabling/disabling here
        mlbl.Enabled = newEnabled
        mtxt.Enabled = newEnabled
    End Sub

    Public Overrides Sub CreateControls(ByVal container As Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)

        container.Controls.Add(mlbl)
        With mlbl
            .AutoSize = True
            .Left = 5
            .Top = nTop + 5
            .Text = Caption
            .Visible = True
        End With
        nTop = nTop + mlbl.Height + 5
        container.Controls.Add(mtxt)
        With mtxt
            .Left = mlbl.Left
            .Top = nTop
            .Multiline = True
            ' The box fills the rest of the container, and the anchors keep it resizing with the
            ' container.
            .Height = container.ClientSize.Height - .Top - 5
            .Width = container.ClientSize.Width - .Left - 10
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            .Tag = Tag
            If Tooltip <> "" Then ParentSection.SetTooltipForControl(mtxt, Tooltip)
            .ScrollBars = ScrollBars.Both
            .Visible = True
        End With
        nTop = nTop + mtxt.Height + 5

    End Sub


    Private Sub mtxt_TextChanged(sender As Object, e As EventArgs) Handles mtxt.TextChanged
        IsDirty = True
    End Sub

End Class
