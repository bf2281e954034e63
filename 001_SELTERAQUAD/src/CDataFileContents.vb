Option Strict On
Option Explicit On

Imports System.IO

''' <summary>
''' Represents a QUAD data file, i.e. an INI/DAT file used by QUAD
''' </summary>
Public Class CDataFileContents
    Public Sections As New List(Of CSection)
    Private mUpgradeableFormats As New List(Of CUpgradeableFormat)
    Private mUpgraders As New List(Of CUpgrader)

    Private mtooltipControl As ToolTip
    Private mbCreatedControls As Boolean = False
    Friend SyntaxFilePath As String
    Private mbEnableUpgrades As Boolean

    ''' <summary>
    ''' First line of the file, which is fixed text not varying based on file contents
    ''' </summary>
    ''' <remarks>Set this to "" if there is no such divider, or if your code cannot specify text for this, as in if it is subject to change.</remarks>
    Property InitialLine As String = ""
    ''' <summary>
    ''' Set to true if every single member of every section must contain data. Default is TRUE; set to FALSE so that data need not be specified for optional members/sections
    ''' </summary>
    Property WriteAllData As Boolean = True
    ''' <summary>
    ''' Specify the valid initial lines for Upgradeable Formats, separated by vbCrLf
    ''' </summary>
    Property UpgradeableInitialLines As String = ""
    ''' <summary>
    ''' Are IDs mandantory for each section member, or are they optional, with numbers automatically assigned based on the order of definition of the members
    ''' </summary>
    Property RequireIDs As Boolean = False

    Private mbDirty As Boolean

    Event SectionStatusChanged(section As CSection)
#Region "Getters for various levels in hierarchy"
    ''' <summary>
    ''' Get the section with the keyword specified
    ''' </summary>
    Function GetSection(sKeyword As String) As CSection
        Return GetSection(sKeyword, True)
    End Function
    Function GetSection(sKeyword As String, bExceptionIfNotFound As Boolean) As CSection
        Dim objSection As CSection
        ' Keywords match case-insensitively, and Find returns the first section defined with that
        ' keyword.
        objSection = Sections.Find(Function(sec As CSection) UCase(sec.Keyword) = UCase(sKeyword))
        If objSection Is Nothing And bExceptionIfNotFound Then
            Throw New System.Collections.Generic.KeyNotFoundException("Section (Keyword=" & sKeyword & ") cannot be found.")
        End If
        Return objSection
    End Function
#End Region

    ''' <summary>
    ''' Create a file from a syntax file. Internal on CDataFileContents to stop anyone else using it.
    ''' </summary>
    ''' <remarks>This function should NOT enable upgrades, otherwise you just get infinite recursion</remarks>
    Friend Shared Function GetDataFile_FromSyntaxFile(sSyntaxFilePath As String, bEnableUpgrades As Boolean) As CDataFileContents
        Dim file As New CDataFileContents
        file.ReadSyntaxFile(sSyntaxFilePath, bEnableUpgrades)
        Return file
    End Function

    ''' <summary>
    ''' Gets a CDataFileContents object from the given INI file (as opposed to from the syntax file).
    ''' No shared code should use this. Code that is specific to the application should use this.
    ''' </summary>
    Public Shared Function GetDataFile(sINIFilePath As String) As CDataFileContents
        Dim file As New CDataFileContents

        '' Get the INI, read the path to the syntax file, read the syntax file, return the object

        If gnQuadMode = QuadModeEnum.gnAPI_MODE Then
            ' Only in API mode is this INI registered as the application INI before the syntax
            ' path is read from it.
            SetAppINIFile(sINIFilePath)
        End If

        ' If the INI has no FileSyntax/SyntaxFile entry, the name defaults to "syntax.txt".
        Dim syntaxFilePath As String = GetStringFromINI(sINIFilePath, "FileSyntax", "SyntaxFile", "syntax.txt")

        Trace.WriteLine("Read syntax file path from INI: it was '" & syntaxFilePath & "'")

        ' Given that the setting for "syntax.txt" will just be the name of a file with no path, add a path which is the same as that for the INI
        If Path.GetDirectoryName(syntaxFilePath) = "" Then
            Dim syntaxFileDir As String = Path.GetDirectoryName(sINIFilePath)
            syntaxFilePath = Path.Combine(syntaxFileDir, syntaxFilePath)
        End If

        ' Objects built from an INI always have upgrades enabled, so callers may pass
        ' AllowUpgrade=True to ReadDataFromFile.
        file.ReadSyntaxFile(syntaxFilePath, True)

        Return file
    End Function
    ''' <summary>
    ''' Gets a CDataFileContents from the given INI file and reads the data in from the given output file
    ''' </summary>
    Public Shared Function GetDataFile(sINIFilePath As String, sDataFilePath As String) As CDataFileContents
        Dim file As CDataFileContents
        file = GetDataFile(sINIFilePath)
        ' This overload reads with AllowUpgrade False, so a file whose first line differs from
        ' InitialLine is reported as an error rather than upgraded.
        file.ReadDataFromFile(sDataFilePath)
        Return file
    End Function
#Region "Getters for subcomponents of file"
    Public Function GetMember(sSectionKeyword As String, sMemberID As String, bThrowExceptionIfDisabled As Boolean) As CSectionMember
        Dim objSection As CSection
        Dim objMember As CSectionMember
        objSection = GetSection(sSectionKeyword)
        ' GetSection throws when the keyword is unknown, so objSection is never Nothing here.
        If bThrowExceptionIfDisabled And Not objSection.SwitchedOn Then
            Throw New System.Exception("Section is not switched-on (Section=" & sSectionKeyword & ")")
        End If
        objMember = objSection.GetMember(sMemberID)
        If bThrowExceptionIfDisabled And Not objMember.Enabled Then
            Throw New System.Exception("Member is disabled (Section=" & sSectionKeyword & ", Member=" & sMemberID & ")")
        End If
        Return objMember
    End Function
    Public Function GetMember(sSectionKeyword As String, sMemberID As String) As CSectionMember
        Return GetMember(sSectionKeyword, sMemberID, False)
    End Function
    Public Function GetCell(sSectionKeyword As String, sMemberID As String, sCellID As String) As CCell
        Return GetCell(sSectionKeyword, sMemberID, sCellID, False)
    End Function
    Public Function GetCell(sSectionKeyword As String, sMemberID As String, sCellID As String, bThrowExceptionIfDisabled As Boolean) As CCell
        Dim objMember As CSectionMember
        Dim objCell As CCell
        objMember = GetMember(sSectionKeyword, sMemberID, bThrowExceptionIfDisabled)
        objCell = objMember.Cell(sCellID)

        Return objCell
    End Function
#End Region

#Region "Syntax file reading"
    ''' <summary>
    ''' Reads the syntax file - a grammar-like definition file which tells this utility how to understand a QUAD .DAT/.INI file
    ''' </summary>
    ''' <param name="sPath">Path to syntax file</param>
    Private Sub ReadSyntaxFile(sPath As String, bEnableUpgrades As Boolean)

        ' Stored first because ReadDataFromFile refuses AllowUpgrade=True unless this object was
        ' built with upgrades enabled.
        mbEnableUpgrades = bEnableUpgrades

        Trace.WriteLine("CDataFileContents: Reading syntax file '" & sPath & "'")

        ' BuildUpgraders uses this path as the target syntax file of the first upgrader.
        SyntaxFilePath = sPath

        Dim file As CAbstractTextFile
        Dim s As String, newsection As CSection, newupgradeableformat As CUpgradeableFormat
        Dim objSection As CSection

        Dim tf As New CTextFile()
        tf.Path = sPath
        file = tf

        ' Set up a text file with the data file contents and read it
        file.BeginReading()

        ' A syntax file with no lines at all is rejected.
        If file.bEndOfFile Then
            Throw New System.ArgumentException("Empty syntax file: " & sPath)
        End If

        Do While Not file.bEndOfFile()

            s = ReadSyntaxFileLine(file)

            ' Blank lines are skipped, and the block keywords are matched case-insensitively, with
            ' or without the space.
            Select Case UCase(Trim(s))
                Case ""
                    ' do nothing

                Case "BEGIN SECTION", "BEGINSECTION"
                    ' Sections are numbered from 1 in the order they are defined.
                    newsection = AddSection()
                    ' The chap will read the rest of the section and add it to itself
                    newsection.ReadSyntaxFile(file)

                Case "BEGIN UPGRADEABLEFORMAT", "BEGINUPGRADEABLEFORMAT"
                    newupgradeableformat = AddUpgradeableFormat()
                    newupgradeableformat.ReadSyntaxFile(file)

                Case Else
                    ' Any other line is handed to ReadSyntaxFile_PropertyValueLine with this
                    ' object as the target.
                    ReadSyntaxFile_PropertyValueLine(s, Me, file)
            End Select

        Loop

        ' Set parents on all the sections
        For Each objSection In Me.Sections
            ' Runs only after the whole file is read, so every section exists before any section
            ' completes.
            objSection.OnSyntaxFileReadComplete()
        Next

        ' Check each member is valid
        If RequireIDs Or mUpgradeableFormats.Count > 0 Then
            ' This ensures that if you are making a non-upgradeable format, your members will have the same format all the time
            ' Whereas by autoassigning IDs you can create ID duplicates
            Dim strMissingIDs As String = ""
            ' Any upgradeable format forces explicit IDs even when RequireIDs is False.
            Dim objMember As CSectionMember
            For Each objSection In Sections
                For Each objMember In objSection.mcolMembers
                    If Not objMember.IDSpecifiedInSyntaxFile Then
                        ' Builds a list of syntax file line numbers, e.g. "#12,#30,".
                        strMissingIDs &= "#" & objMember.SyntaxFileLineNumber & ","
                    End If
                Next
            Next
            If strMissingIDs <> "" Then
                ' Clip off trailing comma
                strMissingIDs = Left(strMissingIDs, Len(strMissingIDs) - 1)
                ' With the trailing comma clipped, the example reads "#12,#30".
                strMissingIDs = "Syntax file error: every member must have an explicit ID. " & vbCrLf & "The following syntax file lines have issues: " & vbCrLf & "" & strMissingIDs
                Trace.WriteLine(strMissingIDs)
                Throw New System.Exception(strMissingIDs)
            End If
        End If

        If bEnableUpgrades Then
            ' Upgraders are built only after all sections and formats are read.
            BuildUpgraders()
        End If


    End Sub
    Private Function AddUpgradeableFormat() As CUpgradeableFormat
        Dim objFmt As New CUpgradeableFormat
        mUpgradeableFormats.Add(objFmt)
        Return objFmt
    End Function
    Private Function AddSection() As CSection
        Dim objSection As New CSection(Me)
        objSection.Number = Me.Sections.Count + 1
        Me.Sections.Add(objSection)
        Return objSection
    End Function
#End Region
    ''' <summary>
    ''' Parses the UpgradeableFormatStructures and builds up an UpgraderList, which is used to perform Upgrades
    ''' </summary>
    Private Sub BuildUpgraders()
        ' The two ways of recognising an older file cannot be mixed in one syntax file.
        If UpgradeableInitialLines <> "" And mUpgradeableFormats.Count > 0 Then
            Throw New Exception("Syntax file error. UpgradeableFormat and UpgradeableInitialLines are mutually exclusive and cannot both be used in one syntax file.")
        End If
        Dim ufmt As CUpgradeableFormat
        Dim upmt As CUpgrader
        ' The upgraders form a chain. The first format upgrades into this syntax file, and each
        ' later format upgrades into the syntax file of the format before it. Formats must
        ' therefore be listed newest first.
        Dim NewSyntaxFileName As String = Me.SyntaxFilePath
        For Each ufmt In mUpgradeableFormats
            upmt = ufmt.BuildUpgrader(NewSyntaxFileName, Me.SyntaxFilePath)
            mUpgraders.Add(upmt)
            NewSyntaxFileName = ufmt.SyntaxFilePath
        Next ufmt

    End Sub

    ''' <summary>
    ''' Resets everything and reads the data from the given file in this array format into the QUAD file.
    ''' </summary>
    ''' <param name="sFile">Path to file to read</param>
    Public Sub ReadDataFromFile(sFile As String)
        Dim file As CAbstractTextFile
        Dim tf As New CTextFile()
        tf.Path = sFile
        file = tf
        ReadDataFromFile(file)
    End Sub
    Public Sub ReadDataFromFile(sFile As String, AllowUpgrade As Boolean, ByRef bCancelled As Boolean)
        ' Set up a text file with the data file contents
        Dim file As CAbstractTextFile
        Dim tf As New CTextFile()
        tf.Path = sFile
        file = tf
        ReadDataFromFile(file, AllowUpgrade, bCancelled)
    End Sub
    ''' <summary>
    ''' Resets everything and reads the data from the given file in this array format into the QUAD file.
    ''' </summary>
    Public Sub ReadDataFromFile(file As CAbstractTextFile)
        Dim bCancelled As Boolean = False
        Call ReadDataFromFile(file, False, bCancelled)
    End Sub
    ''' <summary>
    ''' Resets everything and reads the data from the given file in this array format into the QUAD file.
    ''' </summary>
    ''' <param name="AllowUpgrade">If upgrade is enabled and the file needs to be upgraded, this will happen</param>
    ''' <param name="bCancelled">If the user decides not to upgrade, or upgrade fails, this is set to TRUE</param>
    Public Sub ReadDataFromFile(file As CAbstractTextFile, AllowUpgrade As Boolean, ByRef bCancelled As Boolean)
        Trace.WriteLine(">>CDataFileContents.ReadDataFromFile")

        Dim bDoUpgrade As Boolean

        ' Asking for an upgrade requires an object created with upgrades enabled.
        If AllowUpgrade And Not mbEnableUpgrades Then
            Throw New Exception("ReadDataFromFile: AllowUpgrade is False but CDataFileContents object was created with upgrades disabled.")
        End If

        Dim s As String
        Dim section As CSection
        Dim sectionthisline As CSection


        ' Delete all current sections and members
        For Each section In Me.Sections
            ' AppearedInFile is cleared so sections absent from this file can be told apart after
            ' reading.
            section.ResetData()
            section.AppearedInFile = False
        Next


        ' Not dirty now!
        mbDirty = False

        ' From here on the dirty flag reflects only upgrades; section data was reset above.
        file.BeginReading()

        If file.bEndOfFile Then
            InternalError("Empty file")
        End If

        ' An empty InitialLine means the first line is not checked and is read as ordinary data.
        If Len(InitialLine) > 0 Then
            ' Check whether messed up file: inital line should always be here

            s = file.PeekNextLine()
            ' Compare whether the initial lines are the same
            If Trim(UCase(s)) <> Trim(UCase(Me.InitialLine)) Then

                ' Not recognised initial line.
                ' If it's present in another format, try to upgrade it.
                ' Really we should have one syntax file for each recognised format of the given file
                If AllowUpgrade And mUpgraders.Count > 0 Then
                    ' The file variable may be replaced by the in-memory upgraded file, and
                    ' reading continues from that replacement.
                    AttemptUpgradeWithUpgraders(file, bCancelled)

                    If bCancelled Then
                        Trace.WriteLine("<<CDataFileContents.ReadDataFromFile(upgrade failed)")
                        bCancelled = True
                        Exit Sub
                    End If
                    ' Consumes the header of the upgraded file and checks that the chain ended in
                    ' the current format.
                    s = file.ReadNextLine()
                    If Trim(UCase(s)) <> Trim(UCase(Me.InitialLine)) Then
                        InternalError("Upgraded file was in an unexpected format. Initial line was " & s)
                    End If
                    ' Upgraded content differs from what is on disk, so it counts as modified.
                    mbDirty = True
                Else

                    ' One header per CRLF-separated line, uppercased and trimmed: "Ver 1" & vbCrLf
                    ' & " ver 2 " gives {"VER 1", "VER 2"}.
                    Dim arrUpgradeInitialLines() As String = (From item In Split(UCase(UpgradeableInitialLines), vbCrLf) Select Trim(item)).ToArray

                    If AllowUpgrade And arrUpgradeInitialLines.Contains(Trim(UCase(s))) Then
                        ' We don't even have any upgraders; Upgradeable formats DO not contain the relevant info.
                        ' So, see if the user wants to go ahead with it anyway.
                        If bUserAgreesToUpgrade() Then
                            ' No conversion is done here. The old header is skipped, and the rest
                            ' is read as if it were in the current format.
                            mbDirty = True
                            bCancelled = False
                            s = file.ReadNextLine

                        Else
                            Trace.WriteLine("<<CDataFileContents.ReadDataFromFile(user cancelled upgrade)")
                            bCancelled = True
                            Exit Sub
                        End If

                    Else
                        ' The header matches neither the current format nor any accepted older
                        ' one.
                        InternalError(Translations.gRM.ExpandTranslation(10492, InitialLine))
                    End If

                End If

            Else
                ' Skip the initial line
                s = file.ReadNextLine()
            End If
        End If


        Do While Not file.bEndOfFile

            ' Only peeked: a non-blank line is left for the matching section to read from. Only
            ' blank lines are consumed here.
            s = Trim(file.PeekNextLine())

            If s = "" Then
                ' Next round, if there is one, should skip this empty...
                file.ReadNextLine()
            Else
                ' Look for a section with this keyword
                sectionthisline = Nothing
                For Each section In Me.Sections
                    ' Section keywords match case-insensitively.
                    If StrComp(section.Keyword, s, CompareMethod.Text) = 0 Then
                        ' This is the section to read!
                        section.ReadDataFromFile(file)
                        sectionthisline = section
                    End If
                Next

                If sectionthisline Is Nothing Then
                    InternalError("Unrecognised section '" & s & "' found in file.")
                End If

            End If
        Loop

        ' Enable states are worked out only after every section has its data, since rules may
        ' refer to members of other sections.
        Call TriggerEnable()


        ' and notify the sections about what happened
        For Each section In Me.Sections
            section.OnReadDataFromFileComplete()
        Next

        Trace.WriteLine("<<CDataFileContents.ReadDataFromFile")

    End Sub

    ''' <summary>
    ''' Ask the user if they agree to upgrade the file. Return TRUE if they do.
    ''' </summary>
    Private Function bUserAgreesToUpgrade() As Boolean
        ' Any answer other than Yes counts as a refusal.
        Return MsgBox(gRM.LoadResString(10491), vbYesNo) = MsgBoxResult.Yes
    End Function
    ''' <summary>
    ''' Invoke the upgrader repeatedly until the file is up to date
    ''' </summary>
    Private Sub AttemptUpgradeWithUpgraders(ByRef file As CAbstractTextFile, ByRef bCancelled As Boolean)
        Dim strFirstLine As String
        Dim bUserAsked As Boolean = False
        Dim bTriedToUpgrade As Boolean = False

        Do

            ' Compared case-insensitively but untrimmed, unlike the check in ReadDataFromFile.
            strFirstLine = UCase(file.PeekNextLine())
            ' If we reach here, then we haven't succeeded in upgrading

            If strFirstLine = UCase(InitialLine) Then
                ' Upgrade successful
                mbDirty = True
                bCancelled = False
                Exit Do
            End If


            ' Find an Upgrader for it with the original initial line
            Dim obUpgrader As CUpgrader = Nothing
            Dim objUpgraderInner As CUpgrader

            For Each objUpgraderInner In mUpgraders
                ' The first upgrader whose old header matches is used.
                If objUpgraderInner.OldDataFileInitialLineUCase = strFirstLine Then
                    obUpgrader = objUpgraderInner
                    Exit For
                End If
            Next

            If obUpgrader Is Nothing Then
                ' Not found - give up.
                If Not bTriedToUpgrade Then
                    ' If not even successfully upgraded once, give an internal-error
                    InternalError(Translations.gRM.ExpandTranslation(10492, InitialLine))
                Else
                    ' If successfully upgraded then give an error which may be more useful!
                    InternalError("The upgrade has failed: upgrades in the syntax file have been applied but the upgrade failed to complete.")
                End If
            End If

            'Ask the user if it's OK to go ahead with the upgrade, unless they already agreed
            If Not bUserAsked Then
                ' The user is asked at most once per chain, before the first step; later steps run
                ' without a prompt.
                If Not bUserAgreesToUpgrade() Then
                    ' No - abandon the upgrade and give up
                    Trace.WriteLine("CDataFileContents.AttemptUpgradeWithUpgraders failed: user cancelled upgrade")
                    bCancelled = True
                    Exit Sub
                End If
                bUserAsked = True
            End If

            ' Now actually perform the upgrade, into a temporary file
            Dim TempFile As New CMultilineStringAsTextFile
            Dim bUpgraderSucceeded As Boolean = False
            ' Each step writes into an in-memory file. A file two formats old takes two passes and
            ' one prompt.
            obUpgrader.Upgrade(file, TempFile, False, bUpgraderSucceeded)
            bTriedToUpgrade = True
            If Not bUpgraderSucceeded Then
                ' The upgrader failed...
                Trace.WriteLine("CDataFileContents.AttemptUpgradeWithUpgraders failed: Upgrader reported failure")
                bCancelled = True
                Exit Sub
            End If
            ' ...and start again with the upgraded file, until the file is OK (or we give up)
            file = TempFile
            ' Rewinds the new file so the next pass peeks its header.
            file.BeginReading()

        Loop ' Until done

    End Sub

    ''' <summary>
    ''' Returns TRUE if dirty, i.e. modified since it was last synced with file, FALSE otherwise
    ''' </summary>
    Function IsDirty() As Boolean
        ' Any child is dirty, we're dirty
        If mbDirty Then Return True
        For Each sec As CSection In Sections
            If sec.IsDirty Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Sets the dirty flag for ALL children, 
    ''' so that next time WriteDataToFile is called everything will be output.
    ''' </summary>
    Sub SetDirty()
        ' Only the sections are flagged; this object's own flag is left as it is.
        For Each sec As CSection In Sections
            sec.IsDirty = True
        Next
    End Sub

    ''' <summary>
    ''' Overload for callers that do not need the offending control.
    ''' </summary>
    Function IsValid(ByRef sMessage As String, ByRef objSection As CSection) As Boolean
        Dim ctr As Control = Nothing
        Return IsValid(sMessage, objSection, ctr)
    End Function
    ''' <summary>
    ''' Checks validity over all gizmos and returns the first found invalid setting (if any)
    ''' </summary>
    ''' <param name="sMessage">Message will be returned in this as to why it's invalid</param>
    ''' <param name="objSection">If invalid, the relevant section will be returned in this</param>
    ''' <returns>True if all is valid, False otherwise</returns>
    Function IsValid(ByRef sMessage As String, ByRef objSection As CSection, ByRef ctr As Control) As Boolean
        ' Assume valid until shown otherwise
        Dim thisMessage As String = Nothing
        sMessage = ""
        For Each section As CSection In Sections
            ' Sections are checked in definition order, and the first failing one is reported,
            ' with ctr set by that section.
            If Not section.IsValid(thisMessage, ctr) Then
                objSection = section
                sMessage = thisMessage
                Return False
            End If
        Next
        ' On success all out parameters are cleared.
        objSection = Nothing
        ctr = Nothing
        sMessage = ""
        Return True
    End Function
    Sub ResetData()
        For Each section As CSection In Sections
            section.ResetData()
        Next
        mbDirty = False

        ' Enable states are recomputed from the reset data.
        Call TriggerEnable()

    End Sub
    ''' <summary>
    ''' Copies all data into the given file. Erases file first if it already exists.
    ''' </summary>
    ''' <param name="path">Filepath to file to write (PATH is deleted if it already exists)</param>
    Public Sub WriteDataToFile(path As String)
        Dim file As CAbstractTextFile


        Trace.WriteLine("CDataFileContents: WriteDataToFile " & path)

        Dim tf As New CTextFile()
        tf.Path = path
        ' Any existing file is removed first, so none of its previous contents survive.
        tf.Kill()
        file = tf

        WriteDataToFile(file)

    End Sub
    Public Sub WriteDataToFile(file As CAbstractTextFile)
        ' Write entire contents, not caring whether they were dirty or not, to ensure we write the data the way the syntax file dictates!

        Dim s As String

        ' First output the "delimiter" line
        s = Me.InitialLine
        ' No header line is written when InitialLine is empty.
        If Len(s) > 0 Then
            file.AddLine(s)
        End If

        Dim section As CSection

        ' Sections are written in syntax-file order, whatever order the source file had.
        For Each section In Me.Sections
            section.WriteDataToFile(file)
        Next

        ' Only this object's flag is cleared here.
        mbDirty = False

    End Sub

    ''' <summary>
    ''' Enable sections based on other members, as specified in the Syntax file
    ''' </summary>
    Private Sub TriggerEnable()
        Trace.WriteLine("CDataFileContents.TriggerEnable")

        Dim section As CSection


        For Each section In Me.Sections
            section.TriggerEnable()
        Next

        Trace.WriteLine("CDataFileContents.TriggerEnable completed")


    End Sub

    Sub CreateControls(container As Control, tooltipControl As ToolTip, titleContainer As Control)
        ' Set before the sections build their controls, so tooltips they request during creation
        ' are applied.
        mbCreatedControls = True
        mtooltipControl = tooltipControl
        For Each section As CSection In Sections
            section.CreateControls(container, titleContainer)
        Next
        ' Fills the new controls with default data and enable states.
        ResetData()
    End Sub
    Sub ViewControl(objSection As CSection, ctr As Control)
        ViewSection(objSection)
        objSection.EnsureControlOnScreen(ctr)
    End Sub
    Sub ViewSection(objSection As CSection)
        gMainForm.SelectSectionInTreeView(objSection)
        ' The top pane is sized to fit the selected section's title.
        gMainForm.SplitRHS.SplitterDistance = objSection.TitleHeight
        'Now, look through all children
        '...and set the corresponding objects to visible
        Dim bFound As Boolean = False
        ' Only the requested section stays visible.
        For Each objThisSection As CSection In Sections
            If objThisSection Is objSection Then
                objThisSection.Visible = True
                bFound = True
            Else
                objThisSection.Visible = False
            End If
        Next
    End Sub
    ''' <summary>
    ''' Used by children to tell the data file that their status is changed in the treeview and elsewhere UI needs to update
    ''' </summary>
    Sub NotifySectionStateChanged(section As CSection)
        RaiseEvent SectionStatusChanged(section)
    End Sub
    ''' <summary>
    ''' Called by objects for controls, to set the tooltip text for the given control.
    ''' Do not call this to set the tooltip for anything else.
    ''' Also, should only be triggered at design time.
    ''' </summary>
    Public Sub SetTooltipForControl(ctr As Control, tooltipText As String)
        ' Calls made before CreateControls are ignored.
        If mbCreatedControls Then
            If mtooltipControl Is Nothing Then
                Throw New NullReferenceException("mtooltipControl is Nothing. This should never happen")
            End If
            mtooltipControl.SetToolTip(ctr, tooltipText)
        End If
    End Sub

    ''' <summary>
    ''' Private, so instances come only from the shared GetDataFile functions.
    ''' </summary>
    Private Sub New()
        ' Prevents creation of the file objecst by anyone else
        ' Also, initilaises things.

    End Sub
End Class
