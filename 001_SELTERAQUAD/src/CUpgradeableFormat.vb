' Turns one UpgradeableFormat block of the syntax file into a CUpgrader that converts a data file
' written for an old syntax file into one for a new syntax file. ReadSyntaxFile must run first to
' fill the properties. BuildUpgrader then resolves and checks both syntax-file paths, confirms the
' old syntax file loads, turns the exclusion properties into upper-case lists and, if
' CustomLogicClass is set, creates that class by reflection. CUpgrader.Upgrade loads fresh copies
' of both syntax definitions, reads the old data, and copies the SwitchedOn state and members of
' each matching section through CopyMemberData. It then runs any custom logic and writes the new
' file only if that logic succeeds.
Imports System.Collections.Generic
Imports System.Reflection

Public Class CUpgradeableFormat

    'there is one of these objects per UpgradeableFormat block in the syntax file

    Public Property SyntaxFilePath As String
    Public Property DestinationSyntaxFilePath As String
    Public Property SectionsToExclude As String
    Public Property MembersToExclude As String
    Public Property CustomLogicClass As String
    Public Property Message1 As String
    Public Property Message2 As String
    Public Property Message3 As String
    Public Property Message4 As String
    Public Property Message5 As String
    Public Property Message6 As String
    Public Property Message7 As String
    Public Property Message8 As String
    Public Property Message9 As String
    Public Property Message10 As String
    Friend Property OldDataFileInitialLineUCase As String
    Private Property mnFirstSyntaxFileLineNumber As Integer

    Friend Function ErrorMessageHint() As String
        Return "UpgradeableFormat (syntax file line# " & TrimStr(mnFirstSyntaxFileLineNumber) & ")"
    End Function

    Friend Sub ReadSyntaxFile(fil As CAbstractTextFile)
        ' Stored so that every later error from this block can point at the line where the block
        ' started.
        mnFirstSyntaxFileLineNumber = fil.NumberOfLastLineRead()
        While True
            ' The end-of-file check comes before each read, so a block with no end line throws
            ' instead of looping on empty lines.
            If fil.bEndOfFile Then
                Throw New Exception("Unexpected end of syntax file before EndUpgradeableFormat.")
            End If
            Dim line As String = ReadSyntaxFileLine(fil)
            Dim TrimmedUcaseLine As String = UCase(Trim(line))
            ' Blank lines are skipped. The end marker is matched in any case, with or without the
            ' space.
            If TrimmedUcaseLine = "" Then
                'ignore blank line
            ElseIf TrimmedUcaseLine = "END UPGRADEABLEFORMAT" Then
                Exit Sub
            ElseIf TrimmedUcaseLine = "ENDUPGRADEABLEFORMAT" Then
                Exit Sub
            Else
                ReadSyntaxFile_PropertyValueLine(line, Me, fil)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Example: "Hydro, Soil ,,Climate" gives HYDRO, SOIL, CLIMATE, because empty pieces between
    ''' commas are dropped. An empty string gives an empty list.
    ''' </summary>
    Private Function CommaDelimitedToUcaseTrimmedList(sString As String) As List(Of String)
        Dim asSplitList As String() = Split(sString, ",")
        Dim colReturnValueList As New List(Of String)
        For Each sElement As String In asSplitList
            If sElement <> "" Then colReturnValueList.Add(UCase(Trim(sElement)))
        Next
        Return colReturnValueList
    End Function

    Public Function BuildUpgrader(sDefaultNewSyntaxFilePath As String, sCurrentSyntaxFilePath As String) As CUpgrader

        ' The resolved path is written back to SyntaxFilePath, so later uses of the property see
        ' the resolved value.
        SyntaxFilePath = ReplaceInstallDir(SyntaxFilePath)
        If Not IO.File.Exists(SyntaxFilePath) Then
            Throw New Exception("Syntax file error. " & ErrorMessageHint() & ": syntax file cannot be found " & SyntaxFilePath)
        End If

        'determine new syntax file
        Dim sDestinationSyntaxFilePath As String
        ' There are three cases: an explicit path; the %CURRENT% token, in any case and with
        ' surrounding spaces ignored, which means the caller's current syntax file; or no value,
        ' which means sDefaultNewSyntaxFilePath.
        If DestinationSyntaxFilePath <> "" Then
            sDestinationSyntaxFilePath = DestinationSyntaxFilePath
            If UCase(Trim(sDestinationSyntaxFilePath)) = "%CURRENT%" Then
                sDestinationSyntaxFilePath = sCurrentSyntaxFilePath
            Else
                sDestinationSyntaxFilePath = ReplaceInstallDir(sDestinationSyntaxFilePath)
            End If
        Else
            sDestinationSyntaxFilePath = sDefaultNewSyntaxFilePath
        End If

        If Not IO.File.Exists(sDestinationSyntaxFilePath) Then
            Throw New Exception("Syntax file error. " & ErrorMessageHint() & ": destination syntax file cannot be found " & sDestinationSyntaxFilePath)
        End If

        'Make sure old syntax file can be read
        Dim oldSyntaxFile As CDataFileContents = Nothing
        Try
            ' Loaded only to prove that the old syntax file parses and to capture its InitialLine.
            ' Failures are rewrapped with the block location, and the full details go to Trace.
            oldSyntaxFile = CDataFileContents.GetDataFile_FromSyntaxFile(SyntaxFilePath, False)
        Catch ex As Exception
            Dim sMessage As String = "Syntax file error. " & ErrorMessageHint() & ": syntax file invalid " & SyntaxFilePath & vbCrLf & vbCrLf & ex.Message
            Trace.WriteLine(sMessage & vbCrLf & vbCrLf & ex.ToString())
            Throw New Exception(sMessage)
        End Try

        OldDataFileInitialLineUCase = UCase(oldSyntaxFile.InitialLine)

        'Make list of sections to exclude
        Dim colSectionKeywordsToExclude As List(Of String) = CommaDelimitedToUcaseTrimmedList(SectionsToExclude)

        'Make list of members to exclude
        Dim colMembersToExclude As List(Of String) = CommaDelimitedToUcaseTrimmedList(MembersToExclude)

        'determine builder object
        Dim customLogic As CAbstractCustomUpgradeLogic = Nothing
        Dim objCustomLogic As Object = Nothing
        If CustomLogicClass <> "" Then
            Dim thisAssembly As Assembly = GetType(CAbstractCustomUpgradeLogic).Assembly
            ' The name is resolved in the namespace of CAbstractCustomUpgradeLogic within this
            ' assembly, so CustomLogicClass "CMyLogic" becomes that namespace plus ".CMyLogic".
            ' CreateInstance ignores case and returns Nothing when no such type exists.
            Dim customLogicClassFullName As String = GetType(CAbstractCustomUpgradeLogic).Namespace & "." & CustomLogicClass
            Trace.WriteLine("CUpgradeableFormat.BuildUpgrader. About to try to create CustomLogicClass object '" & customLogicClassFullName & "'")
            objCustomLogic = thisAssembly.CreateInstance(customLogicClassFullName, True)
            If objCustomLogic Is Nothing Then
                Throw New Exception("Syntax file error. " & ErrorMessageHint() & ": cannot find CustomLogicClass " & CustomLogicClass)
            End If
            ' CType throws InvalidCastException if the type found does not derive from
            ' CAbstractCustomUpgradeLogic.
            customLogic = CType(objCustomLogic, CAbstractCustomUpgradeLogic)
            ' Gives the logic a back-reference, so ApplyLogic can read this block's settings, such
            ' as the Message properties, through mobjUpgradeableFormat.
            customLogic.SetUpgradeableFormat(Me)
        End If

        Return New CUpgrader(SyntaxFilePath, OldDataFileInitialLineUCase, sDestinationSyntaxFilePath, colSectionKeywordsToExclude, colMembersToExclude, customLogic, mnFirstSyntaxFileLineNumber)

    End Function

End Class

''' <summary>
''' Holds the resolved paths, exclusion lists and custom logic for one upgrade. The same object can
''' run Upgrade many times, because each run reloads both syntax definitions.
''' </summary>
Public Class CUpgrader

    Friend Property OldDataFileInitialLineUCase As String

    Private msOldSyntaxFilePath As String
    Private msNewSyntaxFilePath As String
    Private mcolSectionKeywordsToExclude As List(Of String)
    Private mcolMembersToExclude As List(Of String)
    Private mCustomLogic As CAbstractCustomUpgradeLogic = Nothing
    Private Property mnFirstSyntaxFileLineNumber As Integer


    Public Sub New(sOldSyntaxFilePath As String, sOldDataFileInitialLineUCase As String, sNewSyntaxFilePath As String, colSectionKeywordsToExclude As List(Of String), colMembersToExclude As List(Of String), customLogic As CAbstractCustomUpgradeLogic, nFirstSyntaxFileLineNumber As Integer)

        msOldSyntaxFilePath = sOldSyntaxFilePath
        OldDataFileInitialLineUCase = sOldDataFileInitialLineUCase
        msNewSyntaxFilePath = sNewSyntaxFilePath
        mcolSectionKeywordsToExclude = colSectionKeywordsToExclude
        mcolMembersToExclude = colMembersToExclude
        mCustomLogic = customLogic
        mnFirstSyntaxFileLineNumber = nFirstSyntaxFileLineNumber

    End Sub

    Public Sub Upgrade(sOldDataFilePath As String, sNewDataFilePath As String, bSilent As Boolean, ByRef bSuccess As Boolean)

        Dim filOld As New CTextFile
        filOld.Path = sOldDataFilePath
        ' CTextFile.AddLine appends to the file, so an existing output file is deleted first;
        ' otherwise the new data would follow the old content.
        If IO.File.Exists(sNewDataFilePath) Then Kill(sNewDataFilePath)
        Dim filNew As New CTextFile
        filNew.Path = sNewDataFilePath

        Upgrade(filOld, filNew, bSilent, bSuccess)

    End Sub

    Public Sub Upgrade(filOldData As CAbstractTextFile, filNewData As CAbstractTextFile, bSilent As Boolean, ByRef bSuccess As Boolean)

        Trace.WriteLine(">>CUpgrader.Upgrade")
        ' Set False first, so any exception or early exit leaves the caller's flag False.
        bSuccess = False

        Dim filOldSyntax As CDataFileContents = CDataFileContents.GetDataFile_FromSyntaxFile(msOldSyntaxFilePath, False)
        Dim filNewSyntax As CDataFileContents = CDataFileContents.GetDataFile_FromSyntaxFile(msNewSyntaxFilePath, False)

        ' Every new member starts from its reset defaults, and members that are not copied below
        ' keep them.
        filNewSyntax.ResetData()
        Dim bCancelled As Boolean
        filOldSyntax.ReadDataFromFile(filOldData, False, bCancelled)
        If bCancelled Then
            Throw New Exception("ReadDataFromFile returned bCancelled=True")
        End If

        ' WriteAllData is forced True on both sides, so disabled members are still written out of
        ' the old data and read into the new. The new file's own setting is restored before the
        ' final write.
        Dim bOriginalValueOfWriteAllData As Boolean = filNewSyntax.WriteAllData
        filNewSyntax.WriteAllData = True
        filOldSyntax.WriteAllData = True

        For Each oldSection As CSection In filOldSyntax.Sections
            ' Keywords are compared in upper case against a list that BuildUpgrader already
            ' upper-cased, so matching ignores case.
            If mcolSectionKeywordsToExclude.Contains(UCase(oldSection.Keyword)) Then
                'skip this section
            Else
                ' Old sections with no counterpart in the new syntax are dropped without notice,
                ' and the same holds for members below.
                Dim newSection As CSection = filNewSyntax.GetSection(oldSection.Keyword, False)
                If newSection Is Nothing Then
                    'this section no longer exists, or at least not in this SHG file format
                Else

                    newSection.SwitchedOn = oldSection.SwitchedOn

                    'copy data from old to new members of this section
                    For Each oldMember As CSectionMember In oldSection.mcolMembers
                        ' Member exclusions use the form SECTION.MEMBER. For example,
                        ' MembersToExclude "Soil.Depth" becomes SOIL.DEPTH and skips member Depth
                        ' of section soil.
                        If mcolMembersToExclude.Contains(UCase(oldSection.Keyword & "." & oldMember.ID)) Then
                            'skip this member
                        Else
                            Dim newMember As CSectionMember = newSection.GetMember(oldMember.ID, False)
                            If newMember Is Nothing Then
                                'This member no longer exists, or at least not in this SHG file format
                            Else
                                CopyMemberData(oldMember, newMember, "UpgradeableFormat syntax file line# " & TrimStr(mnFirstSyntaxFileLineNumber))
                            End If
                        End If
                    Next

                End If
            End If
        Next

        ' Custom logic runs after the generic copy, so it sees the copied values and can overwrite
        ' them. If it reports failure, nothing is written and bSuccess stays False.
        If Not mCustomLogic Is Nothing Then
            Dim customLogicSuccess As Boolean = False
            mCustomLogic.ApplyLogic(filOldSyntax, filNewSyntax, bSilent, customLogicSuccess)
            If Not customLogicSuccess Then
                bSuccess = False
                Trace.WriteLine("<<CUpgrader.Upgrade(failed - custom logic reported failure)")
                Exit Sub
            End If
        End If

        ' Restored so that the new file is written using the new syntax file's own setting for
        ' disabled members.
        filNewSyntax.WriteAllData = bOriginalValueOfWriteAllData
        filNewSyntax.WriteDataToFile(filNewData)
        bSuccess = True
        Trace.WriteLine("<<CUpgrader.Upgrade(success)")

    End Sub

End Class
