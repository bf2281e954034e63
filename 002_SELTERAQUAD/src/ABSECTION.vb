' Provides the abstract base for section members and the text-file types used to read and write
' syntax and data lines. CSectionMember holds layout constants and an ID checked against a
' letter-first pattern and for uniqueness in ParentSection. Its typed value accessors throw unless
' a derived class overrides them. Its read and write wrappers call the overridable hooks only when
' the member is enabled or the parent data file contents ask to write all data, and they clear
' IsDirty either way. CAbstractTextFile records every line returned by ReadNextLine so GetLines
' can hand back ranges, and BeginReading must run before reading because it resets that record and
' the cursor. CMultilineStringAsTextFile works on an in-memory string split on CRLF, while
' CTextFile loads a disk file whole and writes through a StreamWriter opened by BeginWriting and
' closed by EndWriting.
Option Strict On
Option Explicit On
Imports SELTERAMapper
Imports System.Text.RegularExpressions

Public MustInherit Class CSectionMember
    Inherits CEnableTargetImplementer

    Friend Const nVERTICAL_MARGIN As Integer = 5
    Friend Const nLEFT_MARGIN As Integer = 5
    Friend Const nRIGHT_MARGIN As Integer = 10
    Friend Const nHORIZONTAL_GAP As Integer = 5
    Friend Const nCOLUMN_ONE_WIDTH As Integer = 120
    Friend Const nCOLUMN_TWO_WIDTH As Integer = 170
    Friend Const nCOLUMN_TWO_WIDTH_WIDE_CONTROL As Integer = 255
    Friend Const nSUBSECTION_VERTICAL_MARGIN As Integer = 10
    Friend Const nSUBSECTION_BORDER_MARGIN As Integer = 5

    ''' <summary>
    ''' A value of -1 means the line is not known, and ErrorMessageHint then leaves the line part
    ''' out.
    ''' </summary>
    Friend Property SyntaxFileLineNumber() As Integer = -1
    Friend Property IDSpecifiedInSyntaxFile() As Boolean

    Public Property IsSectionID() As Boolean


    '-------------------------------------------------------------- StringValueChanged --------------------------------------------------------------
    Friend Event StringValueChanged(ByVal sOldValue As String, ByVal sNewValue As String)
    Protected Overridable Sub RaiseStringValueChanged(ByVal sOldValue As String, ByVal sNewValue As String)
        RaiseEvent StringValueChanged(sOldValue, sNewValue)
    End Sub

    '-------------------------------------------------------------- ID --------------------------------------------------------------
    Private Const ID_REGEX As String = "^[A-Za-z][A-Za-z0-9_]*$"
    Dim mID As String
    Public Property ID() As String
        Get
            Return mID
        End Get
        Set(value As String)
            ' For example "Rate_2" passes, while "2Rate" or "Rate-2" is rejected, so every stored
            ' ID starts with a letter.
            If Not Regex.IsMatch(value, ID_REGEX) Then
                Throw New ConstraintException("ID (" & value & ") is invalid." & vbCrLf & "ID can only use alphanumeric characters and underscores and must start with a letter" & ErrorMessageHint())
            End If
            ' ParentSection must be assigned before ID is set, otherwise this call fails on
            ' Nothing; the uniqueness check runs before anything is stored.
            If ParentSection.GetMember(value, False) IsNot Nothing Then
                Throw New ConstraintException("ID """ & value & """ must be unique within the section" & ErrorMessageHint())
            End If
            ' The flag is set only after both checks pass, so a rejected ID leaves it and mID
            ' unchanged.
            IDSpecifiedInSyntaxFile = True
            mID = value
        End Set
    End Property

    '-------------------------------------------------------------- ParentSection --------------------------------------------------------------
    Public Property ParentSection As CSection

    Protected Friend Overrides Function ErrorMessageHint() As String
        Dim s As String = ""
        If ID <> "" Then
            s = " (member '" & ID & "' "
        End If
        If SyntaxFileLineNumber <> -1 Then
            If s = "" Then
                s = " ("
            End If
            s &= "near syntax file line #" & TrimStr(SyntaxFileLineNumber)
        End If
        If s <> "" Then
            s &= ") "
        End If
        Return s
    End Function

    ''' <summary>
    ''' Each typed accessor throws on both get and set here, so a member supports only the value
    ''' types its derived class overrides, and a wrong-type call fails at run time.
    ''' </summary>
    Public Overridable Property CurrentStringValue As String
        Get
            Throw New Exception("This property cannot be used for this member.")
        End Get
        Set(value As String)
            Throw New Exception("This property cannot be used for this member.")
        End Set
    End Property
    Public Overridable Property CurrentDoubleValue As Double
        Get
            Throw New Exception("This property cannot be used for this member.")
        End Get
        Set(value As Double)
            Throw New Exception("This property cannot be used for this member.")
        End Set
    End Property
    Public Overridable Property CurrentIntegerValue As Integer
        Get
            Throw New Exception("This property cannot be used for this member.")
        End Get
        Set(value As Integer)
            Throw New Exception("This property cannot be used for this member.")
        End Set
    End Property
    Public Overridable Property CurrentBooleanValue As Boolean
        Get
            Throw New Exception("This property cannot be used for this member.")
        End Get
        Set(value As Boolean)
            Throw New Exception("This property cannot be used for this member.")
        End Set
    End Property
    Public Overridable Property CurrentDateValue As Date
        Get
            Throw New Exception("This property cannot be used for this member.")
        End Get
        Set(value As Date)
            Throw New Exception("This property cannot be used for this member.")
        End Set
    End Property
    Public Overridable Property CurrentHourValue As Integer
        Get
            Throw New Exception("This property cannot be used for this member.")
        End Get
        Set(value As Integer)
            Throw New Exception("This property cannot be used for this member.")
        End Set
    End Property
    Public Overridable ReadOnly Property GetRowCount As Integer ' if this is a grid or row list only
        Get
            Throw New Exception("This property cannot be used for this member.")
        End Get
    End Property
    Public Overridable Function Cell(ByVal Row As Integer, ByVal Col As Integer) As CCell
        Throw New Exception("This property cannot be used for this member.")
    End Function
    Public Overridable Function Cell(ByVal CellID As String) As CCell
        Throw New Exception("This property cannot be used for this member.")
    End Function

    ''' <summary>
    ''' The ByRef parameters let a member hand back an updated top position and preferred column-two
    ''' left to the caller laying out later members.
    ''' </summary>
    Public Overridable Sub CreateControls(ByVal container As Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)
        Throw New NotImplementedException("Derived classes must implement CreateControls")
    End Sub
    Public Overridable Sub AdjustColumnTwoLeft(ByVal nColumnTwoLeft As Integer, ByRef nWidthForHorizontalScrollbar As Integer) ' only used by CGrid
    End Sub
    Public Property IsDirty As Boolean = False
    Public Sub ReadDataFromFile(ByVal file As CAbstractTextFile)
        ' Or does not short-circuit, so ParentSection and its ParentDataFileContents must be set
        ' even when the member is enabled.
        If Me.Enabled Or ParentSection.ParentDataFileContents.WriteAllData Then
            OnReadDataFromFile(file)
        End If
        IsDirty = False ' even a disabled member is now "clean"
    End Sub
    Public Sub ReadDataFromFileComplete()
        If Me.Enabled Or ParentSection.ParentDataFileContents.WriteAllData Then
            OnReadDataFromFileComplete()
        End If
        IsDirty = False ' even a disabled member is now "clean"
    End Sub
    Public Sub WriteDataToFile(ByVal file As CAbstractTextFile)
        If Me.Enabled Or ParentSection.ParentDataFileContents.WriteAllData Then
            ' write all data (including some disabled info) to custom output data files
            ' in this way the majority of info is preserved, for reference, but issues such as mapper layer names effectively disappear
            OnWriteDataToFile(file)
        End If
        IsDirty = False ' even a disabled member is now "clean"
    End Sub
    Protected Overridable Sub OnReadDataFromFile(ByVal file As CAbstractTextFile)
    End Sub
    Protected Overridable Sub OnReadDataFromFileComplete()
    End Sub
    Protected Overridable Sub OnWriteDataToFile(ByVal file As CAbstractTextFile)
    End Sub
    Public Overridable Sub ResetData()
    End Sub
    Public Overridable Function IsValid(ByRef sMessage As String, ByRef ctr As Control) As Boolean
        Throw New NotImplementedException("Derived classes must implement IsValid")
    End Function
    Public Overridable Sub OnSyntaxFileReadComplete()
    End Sub


    ' derived class should override if member represents a map layer
    Public Overridable Function IsMapperLayer() As Boolean
        Return False
    End Function
    '-------------------------------------------------------------- GetMapperLayer --------------------------------------------------------------
    Public Function GetMapperLayer() As ILayer
        Dim mapLayer As ILayer = Nothing
        ' Invoke runs the worker synchronously on the main form's thread, so mapLayer is filled in
        ' by the time Invoke returns.
        gMainForm.Invoke(Sub()
                             Try
                                 mapLayer = GetMapperLayer_Worker()
                             Catch ex As Exception
                                 ' The error is logged with the layer type and location hint, then
                                 ' rethrown so it reaches the caller through Invoke.
                                 Trace.TraceError("Error in CSectionMember.GetMapperLayer(" & Str(MapperLayerType) & ")" & ErrorMessageHint() & vbCrLf & ex.ToString)
                                 Throw
                             End Try
                         End Sub)
        Return mapLayer
    End Function
    ''' <summary>
    ''' The base returns Nothing; members whose IsMapperLayer returns True are the ones expected to
    ''' override this.
    ''' </summary>
    Protected Overridable Function GetMapperLayer_Worker() As ILayer
        Return Nothing
    End Function
    Public Property MapperLayerName() As String = Nothing
    Public Property MapperLayerType As Short = 0
    Public Property MapperLayerZOrder As Integer = 0

End Class

''' <summary>
''' Reading follows a fixed order: BeginReading clears the line record and calls OnBeginReading,
''' then each ReadNextLine calls OnReadNextLine and records the result.
''' </summary>
Public MustInherit Class CAbstractTextFile
    Public Property Path As String
    Public Overridable Sub BeginWriting()
    End Sub
    Public MustOverride Sub AddLine(ByVal sLine As String)
    Public Overridable Sub EndWriting()
    End Sub
    Public Sub BeginReading()
        msLinesRead = New List(Of String)
        OnBeginReading()
    End Sub
    Protected MustOverride Sub OnBeginReading()
    Public Function ReadNextLine() As String
        Dim s As String = OnReadNextLine()
        ' The "" returned at end of file is recorded too, so the record can hold entries beyond
        ' the real data.
        msLinesRead.Add(s)
        Return s
    End Function
    Protected MustOverride Function OnReadNextLine() As String
    Public MustOverride Function PeekNextLine() As String
    Public MustOverride Function bEndOfFile() As Boolean
    ' number of the line most recently read via the ReadNextLine method
    Public MustOverride Function NumberOfLastLineRead() As Integer
    Private msLinesRead As New List(Of String)
    ''' <summary>
    ''' Indices are zero-based positions in the lines recorded since BeginReading, inclusive at both
    ''' ends; for example (2, 4) returns three lines, and a range past the record makes GetRange
    ''' throw.
    ''' </summary>
    Public Function GetLines(ByVal iStartLine As Integer, ByVal iEndLine As Integer) As List(Of String)
        Return msLinesRead.GetRange(iStartLine, iEndLine - iStartLine + 1)
    End Function
    Public MustOverride Sub Kill()
End Class
Public Class CMultilineStringAsTextFile
    Inherits CAbstractTextFile
    Public Sub New()
        Path = "(string as text file)"
        ' Kill leaves an empty list, so this instance is ready for AddLine calls.
        Kill()
    End Sub
    Public Sub New(ByVal dataLines As String)
        Path = "(string as text file)"
        ' Only CRLF separates lines here; "a" & vbCrLf & "b" gives two lines, while a lone LF
        ' stays inside a line.
        mDataLines = Split(dataLines, vbCrLf).ToList
        mcurrentLine = 0
    End Sub
    Public Overrides Sub Kill()
        mDataLines = New List(Of String)
        ' BeginReading sets the cursor back to 0 before any read.
        mcurrentLine = -1
    End Sub
    Public Overrides Function ToString() As String
        Return String.Join(vbCrLf, mDataLines.ToArray())
    End Function
    Private mDataLines As List(Of String)
    Private mcurrentLine As Integer
    Public Overrides Sub AddLine(ByVal sLine As String)
        mDataLines.Add(sLine)
    End Sub
    Protected Overrides Sub OnBeginReading()
        mcurrentLine = 0
    End Sub
    Public Overrides Function bEndOfFile() As Boolean
        ' With three lines, indices 0 to 2 are readable and the file reports end once the cursor
        ' reaches 3.
        Return (mcurrentLine > mDataLines.Count - 1)
    End Function
    Public Overrides Function PeekNextLine() As String
        If bEndOfFile() Then
            Return ""
        Else
            Return mDataLines(mcurrentLine)
        End If
    End Function
    Protected Overrides Function OnReadNextLine() As String
        Dim sLine As String = PeekNextLine()
        ' The cursor advances only while data remains, so repeated reads at the end keep returning
        ' "".
        If Not bEndOfFile() Then mcurrentLine += 1
        Return sLine
    End Function
    Public Overrides Function NumberOfLastLineRead() As Integer
        ' The cursor has already moved past the line just read, so after the first read this
        ' returns 1, giving a one-based number.
        Return mcurrentLine
    End Function
End Class
Public Class CTextFile
    Inherits CAbstractTextFile
    ' Properties
    Private masLines() As String
    Private miCurrentLine As Integer
    Private mnNumLines As Integer
    Public Sub New()
    End Sub

    Private mWriter As IO.StreamWriter
    Public Overrides Sub AddLine(ByVal sLine As String)
        mWriter.WriteLine(sLine)
    End Sub
    Public Overrides Sub BeginWriting()
        ' Passing False overwrites any existing file, and text is written in Encoding.Default;
        ' BeginWriting must precede AddLine because mWriter starts as Nothing.
        mWriter = New IO.StreamWriter(Me.Path, False, System.Text.Encoding.Default)
    End Sub
    Public Overrides Sub EndWriting()
        mWriter.Flush()
        mWriter.Close()
        ' After this, AddLine fails until BeginWriting opens a new writer.
        mWriter = Nothing
    End Sub
    Public Overrides Sub Kill()
        Try
            ' Any failure, such as a missing file, is swallowed, so Kill never throws.
            FileSystem.Kill(Path)
        Catch ex As Exception
        End Try
    End Sub
    Protected Overrides Sub OnBeginReading()
        Dim encoding As System.Text.Encoding = System.Text.Encoding.Default
        ' use the system's default ANSI code page to read the file unless the file has a BOM
        Using reader As New System.IO.StreamReader(Path, encoding, True)
            encoding = reader.CurrentEncoding ' detects encoding from the file's BOM bytes (first few bytes of the file)
        End Using
        ' The whole file is loaded into memory at once, and ReadAllLines splits on CR, LF or CRLF.
        masLines = System.IO.File.ReadAllLines(Path, encoding)
        mnNumLines = masLines.Count
        If mnNumLines > 0 Then
            miCurrentLine = LBound(masLines)
        Else
            ' For an empty file the cursor position does not matter, because bEndOfFile reports
            ' end from the zero line count.
            miCurrentLine = mnNumLines + 1 ' no data to read
        End If
    End Sub
    Protected Overrides Function OnReadNextLine() As String
        ' read one line from the text file
        Dim s As String
        s = PeekNextLine()
        If Not bEndOfFile() Then miCurrentLine += 1
        Return s
    End Function
    Public Overrides Function PeekNextLine() As String
        ' read one line from the text file
        If bEndOfFile() Then
            PeekNextLine = ""
        Else
            PeekNextLine = masLines(miCurrentLine)
        End If
    End Function
    Public Overrides Function bEndOfFile() As Boolean
        If mnNumLines <= 0 Then
            bEndOfFile = True
        Else
            ' The end is reached once the cursor passes the last index, so a three-line file ends
            ' when miCurrentLine is 3.
            bEndOfFile = (miCurrentLine > (UBound(masLines)))
        End If
    End Function
    Public Overrides Function NumberOfLastLineRead() As Integer
        Return miCurrentLine
    End Function
End Class
