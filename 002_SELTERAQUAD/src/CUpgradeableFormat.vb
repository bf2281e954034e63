''' <summary>
''' Holds the settings of one UpgradeableFormat block from a syntax file and turns them into a
''' CUpgrader. ReadSyntaxFile must run first: it records where the block starts and passes each
''' non-blank line to ReadSyntaxFile_PropertyValueLine until the closing keyword. BuildUpgrader then
''' resolves the old and destination syntax file paths and loads the old syntax file to capture its
''' initial line in upper case. It also splits the exclusion lists and can create a custom logic
''' object by class name through reflection, passing all of these to the CUpgrader constructor.
''' </summary>
Public Class CUpgradeableFormat

    Public Property SyntaxFilePath() As String
    Public Property DestinationSyntaxFilePath() As String
    Public Property SectionsToExclude() As String
    Public Property MembersToExclude() As String
    Public Property CustomLogicClass() As String

    Public Property Message1() As String
    Public Property Message2() As String
    Public Property Message3() As String
    Public Property Message4() As String
    Public Property Message5() As String
    Public Property Message6() As String
    Public Property Message7() As String
    Public Property Message8() As String
    Public Property Message9() As String
    Public Property Message10() As String

    Friend Property OldDataFileInitialLineUCase() As String

    Private Property mnFirstSyntaxFileLineNumber As Integer

    Friend Function ErrorMessageHint() As String
        ' The line number comes from ReadSyntaxFile, so before that call the hint shows 0.
        Return "UpgradeableFormat (syntax file line# " & TrimStr(mnFirstSyntaxFileLineNumber) & ")"
    End Function

    Friend Sub ReadSyntaxFile(ByVal fil As CAbstractTextFile)
        ' read the parameters of one UpgradeableFormat object from the syntax file, stopping prior to reading the next line (e.g. whatever follows EndUpgradeableFormat)
        Dim s As String, sLineUCase As String
        ' Called just after the opening line was read, this records that opening line's number for
        ' error messages.
        mnFirstSyntaxFileLineNumber = fil.NumberOfLastLineRead
        Do
            ' End of file is checked before each read, so a block without its closing line throws
            ' instead of looping.
            If fil.bEndOfFile Then Throw New Exception("Unexpected end of syntax file before EndUpgradeableFormat.")
            s = ReadSyntaxFileLine(fil)
            sLineUCase = UCase(Trim(s))
            If sLineUCase <> "" Then
                ' Matching is done on the trimmed, upper-cased line, so both "End
                ' UpgradeableFormat" and "EndUpgradeableFormat" close the block in any case.
                If sLineUCase = "END UPGRADEABLEFORMAT" OrElse sLineUCase = "ENDUPGRADEABLEFORMAT" Then Exit Do
                ReadSyntaxFile_PropertyValueLine(s, Me, fil)
            End If
        Loop
    End Sub
    Private Function CommaDelimitedToUcaseTrimmedList(ByVal sString As String) As List(Of String)
        Dim as2(), s As String, lst As New List(Of String)
        as2 = Split(sString, ",")
        For Each s In as2
            ' The empty test runs before trimming, so " a, B ,,c" gives "A", "B", "C", but a blank
            ' item such as " " adds an empty string.
            If s <> "" Then
                lst.Add(UCase(Trim(s)))
            End If
        Next
        Return lst
    End Function
    Public Function BuildUpgrader(ByVal sDefaultNewSyntaxFilePath As String, ByVal sCurrentSyntaxFilePath As String) As CUpgrader
        ' The property is overwritten with the resolved path, so it keeps that value after the
        ' call.
        SyntaxFilePath = ReplaceInstallDir(SyntaxFilePath)
        If Not IO.File.Exists(SyntaxFilePath) Then
            Throw New Exception("Syntax file error. " & ErrorMessageHint() & ": syntax file cannot be found " & SyntaxFilePath)
        End If
        Dim sToSyntaxFilePath As String
        ' A blank destination uses the default new path, "%CURRENT%" in any case uses the current
        ' path, and anything else goes through ReplaceInstallDir.
        If DestinationSyntaxFilePath <> "" Then
            sToSyntaxFilePath = DestinationSyntaxFilePath
            If UCase(Trim(sToSyntaxFilePath)) = "%CURRENT%" Then
                sToSyntaxFilePath = sCurrentSyntaxFilePath
            Else
                sToSyntaxFilePath = ReplaceInstallDir(sToSyntaxFilePath)
            End If
        Else
            sToSyntaxFilePath = sDefaultNewSyntaxFilePath
        End If
        If Not IO.File.Exists(sToSyntaxFilePath) Then
            Throw New Exception("Syntax file error. " & ErrorMessageHint() & ": destination syntax file cannot be found " & sToSyntaxFilePath)
        End If

        Dim dfcFromSyntaxFile As CDataFileContents = Nothing
        Try
            dfcFromSyntaxFile = CDataFileContents.GetDataFile_FromSyntaxFile(SyntaxFilePath, False)
        Catch ex As Exception
            Dim sMsg As String = "Syntax file error. " & ErrorMessageHint() & ": syntax file invalid " & SyntaxFilePath & vbCrLf & vbCrLf & ex.Message
            Trace.WriteLine(sMsg & vbCrLf & vbCrLf & ex.ToString)
            ' The full exception goes to the trace, while the thrown exception carries only the
            ' message text.
            Throw New Exception(sMsg)
        End Try
        Me.OldDataFileInitialLineUCase = UCase(dfcFromSyntaxFile.InitialLine)

        Dim alstrSectionsToExclude As List(Of String) = CommaDelimitedToUcaseTrimmedList(SectionsToExclude)
        Dim alstrMembersToExclude As List(Of String) = CommaDelimitedToUcaseTrimmedList(MembersToExclude)

        Dim customLogic As CAbstractCustomUpgradeLogic = Nothing
        If CustomLogicClass <> "" Then
            Dim thisAssembly As System.Reflection.Assembly = GetType(CAbstractCustomUpgradeLogic).Assembly
            ' The class name is resolved in the namespace of CAbstractCustomUpgradeLogic inside
            ' its own assembly, ignoring case; an unrelated type makes the CType below throw.
            Dim sFullCustomLogicClass As String = GetType(CAbstractCustomUpgradeLogic).Namespace
            sFullCustomLogicClass += "." & CustomLogicClass
            Trace.WriteLine("CUpgradeableFormat.BuildUpgrader. About to try to create CustomLogicClass object '" & sFullCustomLogicClass & "'")
            Dim cl As Object = thisAssembly.CreateInstance(sFullCustomLogicClass, True)
            If cl Is Nothing Then
                Throw New Exception("Syntax file error. " & ErrorMessageHint() & ": cannot find CustomLogicClass " & CustomLogicClass)
            End If
            customLogic = CType(cl, CAbstractCustomUpgradeLogic)
            customLogic.SetUpgradeableFormat(Me)
        End If

        Return New CUpgrader(SyntaxFilePath, OldDataFileInitialLineUCase, sToSyntaxFilePath, alstrSectionsToExclude, alstrMembersToExclude, customLogic, mnFirstSyntaxFileLineNumber)

    End Function

End Class
