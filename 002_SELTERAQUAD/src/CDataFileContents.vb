' Holds the structure of a data file as described by a syntax file, and moves data between that
' structure, text files and Windows Forms controls. Instances come only from the shared
' GetDataFile methods. These read the syntax file (located through an INI file) into Sections,
' RepeatingSectionManagers and upgradeable formats. ReadDataFromFile then resets every section,
' checks the optional InitialLine (upgrading an older file first if allowed), hands each keyword
' block to the matching section or repeating manager, and finally runs enable logic and completion
' hooks. WriteDataToFile writes InitialLine and every section in list order. Dirtiness is tracked
' both in mbDirty and per section.
Option Explicit On
Imports System.IO
Imports SELTERA.SELTERAMapper
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Each instance reflects one syntax file; the private constructor forces creation through the
''' shared factory methods, which always read a syntax file first.
''' </summary>
Public Class CDataFileContents
    ''' <summary>
    ''' Non-repeating sections in syntax-file order; reading, writing, validation and enabling all
    ''' walk this list in that order, so it also fixes the order of sections in written files.
    ''' </summary>
    Public Sections As New List(Of CSection)
    ''' <summary>
    ''' One manager per repeating section definition; such definitions are kept here instead of in
    ''' Sections and are written after all non-repeating sections.
    ''' </summary>
    Public RepeatingSectionManagers As New List(Of CRepeatingSectionManager)
    ''' <summary>
    ''' Filled from BEGIN UPGRADEABLEFORMAT blocks in syntax-file order; BuildUpgraders turns each
    ''' entry into one entry of mUpgraders.
    ''' </summary>
    Private mUpgradeableFormats As New List(Of CUpgradeableFormat)
    Private mUpgraders As New List(Of CUpgrader)
    ''' <summary>
    ''' Set by CreateControls; SetTooltipForControl does nothing until mbCreatedControls is True.
    ''' </summary>
    Private mtooltipControl As System.Windows.Forms.ToolTip
    Private mbCreatedControls As Boolean = False
    Friend SyntaxFilePath As String
    ''' <summary>
    ''' Remembers the flag given to ReadSyntaxFile; ReadDataFromFile rejects AllowUpgrade=True when
    ''' this is False, because no upgraders were built.
    ''' </summary>
    Private mbEnableUpgrades As Boolean
    ''' <summary>
    ''' Compared trimmed and case-insensitively with the first data-file line on reading; when
    ''' empty, no first line is expected or written.
    ''' </summary>
    Property InitialLine As String = "" ' Line to be written at top of file
    Property WriteAllData As Boolean = True
    ''' <summary>
    ''' When False, ReadSyntaxFile allows at most one non-repeating section and no repeating ones,
    ''' and ReadDataFromFile hands every block to that section without matching a keyword.
    ''' </summary>
    Property WriteSectionKeyword As Boolean = True
    ' For the following: begin either with the Initial Line (if present) then the Upgradeable Format lines. IF Initial Line appears it must always appear (no matter which version of the File was used)
    Property UpgradeableInitialLines As String = "" 'If you don't need to upgrade the file, leave it blank
    ''' <summary>
    ''' When True, or when any upgradeable format exists, every member must have an explicit ID in
    ''' the syntax file or ReadSyntaxFile throws.
    ''' </summary>
    Property RequireIDs As Boolean = False

    ''' <summary>
    ''' Set when an upgrade changed the data during reading; cleared at the start of reading, by
    ''' ResetData and by a completed write. IsDirty also asks each section and manager.
    ''' </summary>
    Private mbDirty As Boolean
    ''' <summary>
    ''' Raised only through NotifySectionStateChanged, so sections can report changes through their
    ''' owning object.
    ''' </summary>
    Public Event SectionStatusChanged(section As CSection)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Case-insensitive lookup with both sides uppercased, so "Zone" matches keyword "ZONE"; Find
    ''' returns the first match, or Nothing when nothing matches and bExceptionIfNotFound is False.
    ''' </summary>
    Public Function GetRepeatingSectionManager(sKeyword As String, bExceptionIfNotFound As Boolean) As CRepeatingSectionManager
        Dim sTmp As String
        Dim objRSM As CRepeatingSectionManager

        sTmp = UCase(sKeyword)
        objRSM = RepeatingSectionManagers.Find(Function(obj) UCase(obj.Keyword) = sTmp)
        If objRSM Is Nothing And bExceptionIfNotFound Then
            Throw New KeyNotFoundException("Repeating Section (Keyword=" & sKeyword & ") cannot be found.")
        End If
        Return objRSM
    End Function
    ''' <summary>
    ''' Returns a new List built by ToList, so adding to or removing from the result does not change
    ''' the manager; an unknown keyword throws KeyNotFoundException.
    ''' </summary>
    Public Function GetRepeatingSections(sKeyword As String) As List(Of CSection)
        Dim sTmp As String
        Dim objRSM As CRepeatingSectionManager

        sTmp = UCase(sKeyword)
        objRSM = GetRepeatingSectionManager(sKeyword, True)
        Return objRSM.Sections.ToList()
    End Function
    ''' <summary>
    ''' Throwing variant: a missing keyword raises KeyNotFoundException.
    ''' </summary>
    Public Function GetSection(sKeyword As String) As CSection
        Return GetSection(sKeyword, True)
    End Function

    ' Use this function when you want to find ANY section with a given keyword.
    ' If you adding/deleting any repeating sections, don't use this function.
    Public Function GetSection(sKeyword As String, bExceptionIfNotFound As Boolean) As CSection
        Dim sTmp As String
        Dim sec As CSection

        sTmp = UCase(sKeyword)
        ' Searches only Sections, so the keyword of a repeating section is never found here; use
        ' GetRepeatingSectionManager for those.
        sec = Sections.Find(Function(obj) UCase(obj.Keyword) = sTmp)
        If sec Is Nothing And bExceptionIfNotFound Then
            Throw New KeyNotFoundException("Section (Keyword=" & sKeyword & ") cannot be found.")
        End If
        Return sec
    End Function


    ''' <summary>
    ''' Takes an explicit syntax path and skips the INI lookup; upgraders are built only when
    ''' bEnableUpgrades is True.
    ''' </summary>
    Friend Shared Function GetDataFile_FromSyntaxFile(sSyntaxFilePath As String, bEnableUpgrades As Boolean) As CDataFileContents
        Dim datafile As New CDataFileContents()
        datafile.ReadSyntaxFile(sSyntaxFilePath, bEnableUpgrades)
        Return datafile
    End Function
    ''' <summary>
    ''' Reads key SyntaxFile from INI section FileSyntax (default "syntax.txt") and always enables
    ''' upgrades, so ReadDataFromFile may later use AllowUpgrade=True.
    ''' </summary>
    Public Shared Function GetDataFile(sINIFilePath As String) As CDataFileContents
        Dim datafile As New CDataFileContents()
        Dim sSyntaxFilePath As String

        If gnQuadMode = QuadModeEnum.gnSTANDALONE_MODE Then
            ' ensures correct NumberFormat
            SetAppINIFile(sINIFilePath)
        End If
        sSyntaxFilePath = GetStringFromINI(sINIFilePath, "FileSyntax", "SyntaxFile", "syntax.txt")
        Trace.WriteLine("Read syntax file path from INI: it was '" & sSyntaxFilePath & "'")
        ' A bare file name has an empty directory part; e.g. INI "cfg\app.ini" with value
        ' "syntax.txt" gives "cfg\syntax.txt", while a value that contains a directory is used
        ' unchanged.
        If Path.GetDirectoryName(sSyntaxFilePath) = "" Then
            ' Just use INI directory if a path has not been specified
            sSyntaxFilePath = Path.Combine(Path.GetDirectoryName(sINIFilePath), sSyntaxFilePath)
        End If
        datafile.ReadSyntaxFile(sSyntaxFilePath, True)
        Return datafile
    End Function

    ''' <summary>
    ''' Reads the syntax first and then the data without upgrading; exceptions from either step
    ''' reach the caller.
    ''' </summary>
    Public Shared Function GetDataFile(sINIFilePath As String, sDataFilePath As String) As CDataFileContents
        Dim datafile As CDataFileContents

        datafile = CDataFileContents.GetDataFile(sINIFilePath)
        datafile.ReadDataFromFile(sDataFilePath)
        Return datafile
    End Function
    Public Function GetMember(sSectionKeyword As String, sMemberID As String) As CSectionMember
        Return GetMember(sSectionKeyword, sMemberID, False)
    End Function
    ''' <summary>
    ''' With bThrowExceptionIfDisabled the section's SwitchedOn state is checked before the member
    ''' is looked up, so a switched-off section throws even when the member is enabled; the
    ''' two-argument overload skips both checks.
    ''' </summary>
    Public Function GetMember(sSectionKeyword As String, sMemberID As String, bThrowExceptionIfDisabled As Boolean) As CSectionMember
        Dim sec As CSection
        Dim mem As CSectionMember

        sec = GetSection(sSectionKeyword)
        If bThrowExceptionIfDisabled And Not sec.SwitchedOn Then
            Throw New Exception("Section is not switched-on (Section=" & sSectionKeyword & ")")
        End If
        mem = sec.GetMember(sMemberID)
        If bThrowExceptionIfDisabled And Not mem.Enabled Then
            Throw New Exception("Member is disabled (Section=" & sSectionKeyword & ", Member=" & sMemberID & ")")
        End If
        Return mem
    End Function
    Public Function GetCell(sSectionKeyword As String, sMemberID As String, sCellID As String) As CCell
        Return GetCell(sSectionKeyword, sMemberID, sCellID, False)
    End Function
    Public Function GetCell(sSectionKeyword As String, sMemberID As String, sCellID As String, bThrowExceptionIfDisabled As Boolean) As CCell
        ' The enable checks cover only the section and the member, not the returned cell.
        Return GetMember(sSectionKeyword, sMemberID, bThrowExceptionIfDisabled).Cell(sCellID)
    End Function
    ''' <summary>
    ''' Lines are consumed from one shared reader: section and upgradeable-format blocks call their
    ''' own ReadSyntaxFile on the same textfile, which leaves it after their block, and every other
    ''' non-blank line goes to ReadSyntaxFile_PropertyValueLine with this object as target.
    ''' </summary>
    Private Sub ReadSyntaxFile(sPath As String, bEnableUpgrades As Boolean)
        Dim line As String
        Dim lineUCase As String
        Dim textfile As CAbstractTextFile
        Dim objSection As CSection
        Dim objRSM As CRepeatingSectionManager
        Dim objNewUF As CUpgradeableFormat

        mbEnableUpgrades = bEnableUpgrades
        Trace.WriteLine("CDataFileContents: Reading syntax file '" & sPath & "'")
        SyntaxFilePath = sPath
        textfile = New CTextFile With {
            .Path = sPath
        }
        textfile.BeginReading()
        If textfile.bEndOfFile() Then
            Throw New ArgumentException("Empty syntax file: " & sPath)
        End If
        While Not textfile.bEndOfFile()
            line = ReadSyntaxFileLine(textfile)
            ' Block keywords are trimmed and uppercased, so "begin section", "BEGIN SECTION" and
            ' "BeginSection" are all accepted.
            lineUCase = UCase(Trim(line))
            If lineUCase = "" Then
                ' ignore blank lines
            ElseIf lineUCase = "BEGIN SECTION" Or lineUCase = "BEGINSECTION" Then
                objSection = New CSection(Me)
                objSection.ReadSyntaxFile(textfile)
                ' A repeating section becomes the template of a new manager and is left out of
                ' Sections, which is why GetSection cannot find it.
                If objSection.Repeating Then
                    If Not objSection.AlwaysOn Then
                        Throw New Exception("Syntax file error. A Repeating Section must be AlwaysOn. Syntax file line number #" & TrimStr(objSection.SyntaxFileLineNumber))
                    End If
                    ' We already are using objSection (which was stored as AlwaysOn). Why create a different AlwaysOn object in the RSM? Instead, just move it. 
                    objRSM = New CRepeatingSectionManager(objSection)
                    RepeatingSectionManagers.Add(objRSM)
                    objSection = Nothing
                Else
                    Sections.Add(objSection)
                End If
            ElseIf lineUCase = "BEGIN UPGRADEABLEFORMAT" Or lineUCase = "BEGINUPGRADEABLEFORMAT" Then
                objNewUF = AddUpgradeableFormat()
                objNewUF.ReadSyntaxFile(textfile)
            Else
                ReadSyntaxFile_PropertyValueLine(line, Me, textfile)
            End If
        End While
        ' Checked only after the whole file is read, so property lines may appear anywhere; e.g.
        ' WriteSectionKeyword=False with two sections reports an internal error.
        If Not WriteSectionKeyword And (Sections.Count > 1 Or RepeatingSectionManagers.Count > 0) Then
            InternalError("Too many sections. If WriteSectionKeyword=False, there must be exactly 1 non-repeating section.")
        End If
        ' Completion hooks run only for non-repeating sections, after every property line has been
        ' read.
        For Each objSection In Sections
            objSection.OnSyntaxFileReadComplete()
        Next
        If RequireIDs Or mUpgradeableFormats.Count > 0 Then
            Dim str As String = ""
            For Each objSection In Sections
                For Each objMember As CSectionMember In objSection.mcolMembers
                    If Not objMember.IDSpecifiedInSyntaxFile Then
                        str = str & "#"c & objMember.SyntaxFileLineNumber & ","
                    End If
                Next
            Next
            If str <> "" Then
                str = Left(str, Len(str) - 1)
                str = "Syntax file error: every member must have an explicit ID. " & vbCrLf & "The following syntax file lines have issues: " & vbCrLf & str
                Trace.WriteLine(str)
                Throw New Exception(str)
            End If
        End If
        ' Upgraders are built last, so that UpgradeableInitialLines and every format block are
        ' known wherever they appear in the file.
        If bEnableUpgrades Then
            BuildUpgraders()
        End If
    End Sub
    Private Function AddUpgradeableFormat() As CUpgradeableFormat
        Dim objUF As CUpgradeableFormat

        objUF = New CUpgradeableFormat
        mUpgradeableFormats.Add(objUF)
        Return objUF
    End Function
    ''' <summary>
    ''' The first upgrader gets the main syntax path as its previous path, each later one gets the
    ''' SyntaxFilePath of the format before it, and all get the current syntax path as their second
    ''' argument.
    ''' </summary>
    Private Sub BuildUpgraders()
        Dim prevPath As String
        Dim objUpgrader As CUpgrader

        ' Checked only when upgrades are enabled, because BuildUpgraders is not called otherwise.
        If UpgradeableInitialLines <> "" And mUpgradeableFormats.Count > 0 Then
            Throw New Exception("Syntax file error. UpgradeableFormat and UpgradeableInitialLines are mutually exclusive and cannot both be used in one syntax file.")
        End If

        prevPath = SyntaxFilePath
        For Each objUF As CUpgradeableFormat In mUpgradeableFormats
            objUpgrader = objUF.BuildUpgrader(prevPath, SyntaxFilePath)
            mUpgraders.Add(objUpgrader)
            prevPath = objUF.SyntaxFilePath
        Next
    End Sub
    ''' <summary>
    ''' Reads without upgrading; a first line that does not match InitialLine goes to the final
    ''' error branch.
    ''' </summary>
    Public Sub ReadDataFromFile(sFile As String)
        Dim textfile As CTextFile

        textfile = New CTextFile With {
            .Path = sFile
        }
        ReadDataFromFile(textfile)
    End Sub
    Public Sub ReadDataFromFile(sFile As String, ByVal AllowUpgrade As Boolean, ByRef bCancelled As Boolean)
        Dim textfile As CTextFile

        textfile = New CTextFile With {
            .Path = sFile
        }
        ReadDataFromFile(textfile, AllowUpgrade, bCancelled)
    End Sub

    ''' <summary>
    ''' Passes AllowUpgrade=False, so none of the upgrade branches can run.
    ''' </summary>
    Public Sub ReadDataFromFile(ByVal file As CAbstractTextFile)
        ReadDataFromFile(file, False, Nothing)
    End Sub
    Public Sub ReadDataFromFile(ByVal file As CAbstractTextFile, ByVal AllowUpgrade As Boolean, ByRef bCancelled As Boolean)
        Dim bFound As Boolean
        Dim objSection As CSection
        Dim sKeywordFound As String

        Trace.WriteLine(">>CDataFileContents.ReadDataFromFile")
        ' AllowUpgrade depends on upgraders built by ReadSyntaxFile when upgrades were enabled.
        If AllowUpgrade And Not mbEnableUpgrades Then
            Throw New Exception("ReadDataFromFile: AllowUpgrade is False but CDataFileContents object was created with upgrades disabled.")
        End If
        ' All data is reset before reading, so values from an earlier file never carry over; a
        ' read that stops partway leaves sections reset or only partly filled.
        For Each objSection In Sections
            objSection.ResetData()
            objSection.AppearedInFile = False
        Next
        For Each objRSM In RepeatingSectionManagers
            objRSM.ResetData()
        Next
        mbDirty = False
        file.BeginReading()
        If file.bEndOfFile() Then
            InternalError("Empty file")
        End If
        ' Four cases for the first line: it matches InitialLine and is consumed; upgraders rewrite
        ' the file; it matches a line of UpgradeableInitialLines and the user confirms; otherwise
        ' an error is reported.
        If Len(InitialLine) > 0 Then
            sKeywordFound = file.PeekNextLine()
            If Trim(UCase(sKeywordFound)) = Trim(UCase(InitialLine)) Then
                sKeywordFound = file.ReadNextLine()
            ElseIf AllowUpgrade And mUpgraders.Count > 0 Then
                ' file is passed ByRef, so after the call this parameter refers to the upgraded
                ' in-memory text and the rest of this method reads from it.
                AttemptUpgradeWithUpgraders(file, bCancelled)
                If bCancelled = True Then
                    Trace.WriteLine("<<CDataFileContents.ReadDataFromFile(upgrade failed)")
                    bCancelled = True
                    Exit Sub
                End If
                ' After upgrading, the first line must equal InitialLine; mbDirty is then set so
                ' the upgraded data gets saved.
                sKeywordFound = file.ReadNextLine()
                If Trim(UCase(sKeywordFound)) <> Trim(UCase(InitialLine)) Then
                    InternalError("Upgraded file was in an unexpected format. Initial line was " & sKeywordFound)
                End If
                mbDirty = True
            ElseIf AllowUpgrade And Split(UCase(UpgradeableInitialLines), vbCrLf).Select(Function(s) Trim(s)).ToArray().Contains(Trim(UCase(sKeywordFound))) Then
                If bUserAgreesToUpgrade() = True Then
                    mbDirty = True
                    bCancelled = False
                    sKeywordFound = file.ReadNextLine()
                Else
                    Trace.WriteLine("<<CDataFileContents.ReadDataFromFile(user cancelled upgrade)")
                    bCancelled = True
                    Exit Sub
                End If
            Else
                InternalError(gRM.ExpandTranslation(10492, InitialLine))
            End If
        End If
        ' Peeking leaves the keyword line in place for the section reader; blank lines between
        ' blocks are consumed and skipped.
        While Not file.bEndOfFile()
            sKeywordFound = Trim(file.PeekNextLine())
            If sKeywordFound = "" Then
                sKeywordFound = file.ReadNextLine()
            Else
                bFound = False
                For Each objSection In Sections
                    ' With WriteSectionKeyword False, the single section allowed by ReadSyntaxFile
                    ' reads the data whatever the line contains.
                    If StrComp(objSection.Keyword, sKeywordFound, CompareMethod.Text) = 0 Or Not WriteSectionKeyword Then
                        objSection.ReadDataFromFile(file)
                        bFound = True
                    End If
                Next
                ' Repeating managers are tried only when no non-repeating section matched the
                ' keyword.
                If Not bFound Then
                    ' attempt to load this data as a Repeating Section
                    For Each objRSM In RepeatingSectionManagers
                        If StrComp(objRSM.Keyword, sKeywordFound, CompareMethod.Text) = 0 Then
                            objRSM.ReadDataFromFile(file)
                            bFound = True
                        End If
                    Next
                End If
                If Not bFound Then
                    InternalError("Unrecognised section '" + sKeywordFound + "' found in file.")
                End If
            End If
        End While
        ' Enable logic runs only after every block is read, so enabled states reflect loaded
        ' values; then completion hooks run, sections before managers.
        TriggerEnable()
        For Each objSection In Sections
            objSection.OnReadDataFromFileComplete()
        Next
        For Each objRSM In RepeatingSectionManagers
            objRSM.OnReadDataFromFileComplete()
        Next
        Trace.WriteLine("<<CDataFileContents.ReadDataFromFile")

    End Sub
    ''' <summary>
    ''' Returns True only when the user answers Yes to the message box.
    ''' </summary>
    Private Function bUserAgreesToUpgrade() As Boolean
        Dim iResponse As MsgBoxResult

        iResponse = MsgBox(gRM.LoadResString(10491), vbYesNo)
        If iResponse = vbYes Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Each pass peeks at the first line, picks the upgrader whose old initial line equals it,
    ''' converts the file into an in-memory file and starts reading that, until the first line
    ''' equals InitialLine. A file two formats old thus passes through two upgraders, and the user
    ''' is asked only once, before the first conversion.
    ''' </summary>
    Private Sub AttemptUpgradeWithUpgraders(ByRef file As CAbstractTextFile, ByRef bCancelled As Boolean)
        Dim line As String
        Dim bUpgrading As Boolean = False
        Dim bUpgradeHasOccurred As Boolean = False
        Dim objUpgrader As CUpgrader
        Dim objNewFile As CMultilineStringAsTextFile
        Dim bSuccess As Boolean

        Do
            line = UCase(file.PeekNextLine())
            If line = UCase(InitialLine) Then
                mbDirty = True
                bCancelled = False
                Exit Sub
            End If
            objUpgrader = Nothing
            For Each objUg As CUpgrader In mUpgraders
                If objUg.OldDataFileInitialLineUCase = line Then
                    objUpgrader = objUg
                    Exit For
                End If
            Next
            ' The message tells an unknown starting format apart from a chain that broke after at
            ' least one upgrade.
            If objUpgrader Is Nothing Then
                If Not bUpgradeHasOccurred Then
                    InternalError(gRM.ExpandTranslation(10492, InitialLine))
                Else
                    InternalError("The upgrade has failed: upgrades in the syntax file have been applied but the upgrade failed to complete.")
                End If
            End If
            If Not bUpgrading Then
                If bUserAgreesToUpgrade() = False Then
                    Trace.WriteLine("CDataFileContents.AttemptUpgradeWithUpgraders failed: user cancelled upgrade")
                    bCancelled = True
                    Exit Sub
                End If
                bUpgrading = True
            End If
            ' Each pass writes into a fresh in-memory file, and bSuccess is reset so that only
            ' this upgrader's result counts.
            objNewFile = New CMultilineStringAsTextFile()
            bSuccess = False
            objUpgrader.Upgrade(file, objNewFile, False, bSuccess)
            bUpgradeHasOccurred = True
            If Not bSuccess Then
                Trace.WriteLine("CDataFileContents.AttemptUpgradeWithUpgraders failed: Upgrader reported failure")
                bCancelled = True
                Exit Sub
            End If
            ' Replacing the ByRef file passes the upgraded text back to ReadDataFromFile;
            ' BeginReading restarts at its first line for the next peek.
            file = objNewFile
            file.BeginReading()
        Loop

    End Sub
    ''' <summary>
    ''' Dirty when the own flag or any section or repeating manager reports dirty, checked in that
    ''' order and stopping at the first hit.
    ''' </summary>
    Public Function IsDirty() As Boolean
        If mbDirty Then
            Return True
        End If
        For Each objSection As CSection In Sections
            If objSection.IsDirty Then
                Return True
            End If
        Next
        For Each objRSM As CRepeatingSectionManager In RepeatingSectionManagers
            If objRSM.IsDirty Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Marks only non-repeating sections; mbDirty and repeating managers stay as they are, which is
    ''' still enough for IsDirty to return True when any section exists.
    ''' </summary>
    Public Sub SetDirty()
        For Each objSection As CSection In Sections
            objSection.IsDirty = True
        Next
    End Sub
    ''' <summary>
    ''' Convenience overload that passes a control variable whose value is then discarded.
    ''' </summary>
    Public Function IsValid(ByRef sMessage As String, ByRef objSection As CSection) As Boolean
        Dim ctr As System.Windows.Forms.Control = Nothing
        Return IsValid(sMessage, objSection, ctr)
    End Function
    ''' <summary>
    ''' Stops at the first invalid section, checking non-repeating sections before managers; on
    ''' success all three outputs are cleared, so callers can test objSection for Nothing.
    ''' </summary>
    Public Function IsValid(ByRef sMessage As String, ByRef objSection As CSection, ByRef ctr As System.Windows.Forms.Control) As Boolean
        Dim sIndividualMessage As String = Nothing

        sMessage = ""
        For Each objSec In Sections
            If Not objSec.IsValid(sIndividualMessage, ctr) Then
                objSection = objSec
                sMessage = sIndividualMessage
                Return False
            End If
        Next
        For Each objRSM In RepeatingSectionManagers
            Dim objTmp As CSection = Nothing
            If Not objRSM.IsValid(sIndividualMessage, objTmp, ctr) Then
                objSection = objTmp
                sMessage = sIndividualMessage
                Return False
            End If
        Next
        objSection = Nothing
        ctr = Nothing
        sMessage = ""
        Return True
    End Function
    ''' <summary>
    ''' Re-runs enable logic after resetting, so enabled states match the reset data.
    ''' </summary>
    Public Sub ResetData()
        For Each objSection In Sections
            objSection.ResetData()
        Next
        For Each objRSM In RepeatingSectionManagers
            objRSM.ResetData()
        Next
        mbDirty = False
        TriggerEnable()
    End Sub
    ''' <summary>
    ''' The existing file is deleted first with Kill before writing starts.
    ''' </summary>
    Public Sub WriteDataToFile(path As String)
        Trace.WriteLine("CDataFileContents: WriteDataToFile " & path)
        Dim f As New CTextFile With {
            .Path = path
        }
        f.Kill()
        Dim del As CAbstractTextFile = f
        WriteDataToFile(del)
    End Sub
    ''' <summary>
    ''' EndWriting sits in Finally so the file is closed even when a section write throws; mbDirty
    ''' is cleared only after every section and manager was written, in the same order
    ''' ReadDataFromFile expects.
    ''' </summary>
    Public Sub WriteDataToFile(ByVal file As CAbstractTextFile)
        Dim str As String
        Dim objSection As CSection
        Dim objRSM As CRepeatingSectionManager

        file.BeginWriting()
        Try
            str = InitialLine
            If Len(str) > 0 Then
                file.AddLine(str)
            End If
            For Each objSection In Sections
                objSection.WriteDataToFile(file)
            Next
            For Each objRSM In RepeatingSectionManagers
                objRSM.WriteDataToFile(file)
            Next
            mbDirty = False
        Finally
            file.EndWriting()
        End Try
    End Sub

    ''' <summary>
    ''' Runs enable logic only for non-repeating sections.
    ''' </summary>
    Private Sub TriggerEnable()
        Trace.WriteLine("CDataFileContents.TriggerEnable")
        For Each objSection In Sections
            objSection.TriggerEnable()
        Next
        Trace.WriteLine("CDataFileContents.TriggerEnable completed")
    End Sub
    ''' <summary>
    ''' The tooltip control is stored before sections build their controls, so SetTooltipForControl
    ''' calls made during creation take effect; ResetData runs afterwards, so data loaded before
    ''' this call is reset.
    ''' </summary>
    Public Sub CreateControls(container As Control, tooltipControl As System.Windows.Forms.ToolTip, titleContainer As Control)
        mbCreatedControls = True
        mtooltipControl = tooltipControl
        For Each objSection As CSection In Sections
            objSection.CreateControls(container, titleContainer)
        Next
        For Each objRSM As CRepeatingSectionManager In RepeatingSectionManagers
            objRSM.CreateControls(container, titleContainer)
        Next
        ResetData()
    End Sub
    ''' <summary>
    ''' Shows the section first, then asks it to scroll the given control into view.
    ''' </summary>
    Public Sub ViewControl(objSection As CSection, ctr As Control)
        ViewSection(objSection)
        objSection.EnsureControlOnScreen(ctr)
    End Sub
    ''' <summary>
    ''' Hides every section, including each repeating instance, and shows only the overview of the
    ''' given manager.
    ''' </summary>
    Public Sub ViewRepeatingSectionOverview(objRSM As CRepeatingSectionManager)
        gMainForm.SelectRepeatingSectionManagerInTreeView(objRSM)
        gMainForm.SplitRHS.SplitterDistance = objRSM.TitleHeight
        For Each objSec In Sections
            objSec.Visible = False
        Next
        For Each objTmpRSM As CRepeatingSectionManager In RepeatingSectionManagers
            For Each objSec As CSection In objTmpRSM.Sections
                objSec.Visible = False
            Next
        Next
        For Each objTmpRSM As CRepeatingSectionManager In RepeatingSectionManagers
            objTmpRSM.OverviewVisible = (objTmpRSM Is objRSM)
        Next
    End Sub
    ''' <summary>
    ''' Exactly the given section becomes visible, whether it is non-repeating or a repeating
    ''' instance; all manager overviews are hidden.
    ''' </summary>
    Public Sub ViewSection(objSection As CSection)
        gMainForm.SelectSectionInTreeView(objSection)
        gMainForm.SplitRHS.SplitterDistance = objSection.TitleHeight
        For Each objSec In Sections
            If objSec Is objSection Then
                objSec.Visible = True
            Else
                objSec.Visible = False
            End If
        Next
        For Each objTmpRSM As CRepeatingSectionManager In RepeatingSectionManagers
            For Each objSec As CSection In objTmpRSM.Sections
                If objSec Is objSection Then
                    objSec.Visible = True
                Else
                    objSec.Visible = False
                End If
            Next
        Next
        For Each objTmpRSM As CRepeatingSectionManager In RepeatingSectionManagers
            objTmpRSM.OverviewVisible = False
        Next
    End Sub
    Public Sub NotifySectionStateChanged(section As CSection)
        RaiseEvent SectionStatusChanged(section)
    End Sub

    ''' <summary>
    ''' Silently ignored before CreateControls; afterwards a missing tooltip control throws.
    ''' </summary>
    Public Sub SetTooltipForControl(ctr As Control, tooltipText As String)
        If mbCreatedControls Then
            If mtooltipControl Is Nothing Then
                Throw New NullReferenceException("mtooltipControl is Nothing. This should never happen")
            End If
            mtooltipControl.SetToolTip(ctr, tooltipText)
        End If
    End Sub

End Class
