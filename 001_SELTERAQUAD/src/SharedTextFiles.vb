' Line-oriented text sources and sinks that share one reading protocol: call BeginReading, then
' ReadNextLine or PeekNextLine until bEndOfFile, with both returning "" past the end.
' CMultilineStringAsTextFile keeps its lines in a list in memory. CTextFile appends each added
' line straight to the file at Path and reads the whole file into an array on BeginReading.
' NumberOfLastLineRead returns the zero-based position of the next line, which equals the
' one-based number of the line just read.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text

Public MustInherit Class CAbstractTextFile
    'Handles things like text files, and XML node contents (as multiline string)
    Public MustOverride Sub AddLine(ByVal sLine As String)
    Public MustOverride Sub BeginReading()
    Public MustOverride Function ReadNextLine() As String
    Public MustOverride Function PeekNextLine() As String
    Public MustOverride Function bEndOfFile() As Boolean
    Public MustOverride Function NumberOfLastLineRead() As Integer
End Class


Public Class CMultilineStringAsTextFile
    Inherits CAbstractTextFile

    Private mDataLines As New List(Of String)
    Private mcurrentLine As Integer = -1

    Public Sub New()

    End Sub

    Public Sub New(dataLines As String)
        ' Splits on CRLF only and is ready to read at once; an object made with the parameterless
        ' constructor needs BeginReading first.
        mDataLines = Split(dataLines, vbCrLf).ToList()
        mcurrentLine = 0
    End Sub


    Public Overrides Sub AddLine(sLine As String)
        mDataLines.Add(sLine)
    End Sub

    Public Overrides Sub BeginReading()
        mcurrentLine = 0
    End Sub

    Public Overrides Function bEndOfFile() As Boolean
        Return (mcurrentLine > mDataLines.Count - 1)
    End Function

    Public Overrides Function PeekNextLine() As String
        If bEndOfFile() Then
            Return ""
        Else
            Return mDataLines(mcurrentLine)
        End If
    End Function

    Public Overrides Function ReadNextLine() As String
        Dim returnValue As String = PeekNextLine()
        If Not bEndOfFile() Then
            mcurrentLine += 1
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Example: after two lines are read, mcurrentLine is 2, which is the one-based number of the
    ''' second line.
    ''' </summary>
    Public Overrides Function NumberOfLastLineRead() As Integer
        Return mcurrentLine
    End Function
End Class


Public Class CTextFile
    Inherits CAbstractTextFile
    Public Path As String
    Private masLines() As String
    Private miCurrentLine As Integer
    Private mnNumLines As Integer


    Public Overrides Sub AddLine(ByVal sLine As String)
        ' Each call appends and creates the file if it is missing, so callers must delete an old
        ' file first.
        My.Computer.FileSystem.WriteAllText(Path, sLine & vbCrLf, True, System.Text.Encoding.Default)
    End Sub

    Public Sub Kill()
        Try
            FileSystem.Kill(Path)
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub BeginReading()
        Dim fileEncoding As Encoding = Encoding.Default

        Using reader As StreamReader = New StreamReader(Path, fileEncoding, True)
            fileEncoding = reader.CurrentEncoding
        End Using

        ' The whole file is held in memory. An empty file leaves mnNumLines at 0, which bEndOfFile
        ' treats as the end at once.
        masLines = IO.File.ReadAllLines(Path, fileEncoding)
        mnNumLines = masLines.Count()
        If mnNumLines > 0 Then
            miCurrentLine = LBound(masLines)
        Else
            miCurrentLine = mnNumLines + 1
        End If
    End Sub

    Public Overrides Function ReadNextLine() As String
        Dim sLine As String = PeekNextLine()
        If Not bEndOfFile() Then miCurrentLine = miCurrentLine + 1
        Return sLine
    End Function

    Public Overrides Function PeekNextLine() As String
        If bEndOfFile() Then Return ""
        Return masLines(miCurrentLine)
    End Function

    Public Overrides Function bEndOfFile() As Boolean
        If mnNumLines <= 0 Then Return True
        Return (miCurrentLine > UBound(masLines))
    End Function

    Public Overrides Function NumberOfLastLineRead() As Integer
        Return miCurrentLine
    End Function
End Class
