''' <summary>
''' Converts a data file from one syntax version to another. Both syntax files are loaded into data
''' models, and the old data file is read into the old model. Every section and repeating-section
''' item whose keyword exists in both models is then copied member by member, skipping excluded
''' keywords and excluded "KEYWORD.ID" member names. Optional custom logic then handles what the
''' generic copy cannot, and the new model is written out only if that logic succeeds. The path
''' overload deletes any existing output before delegating to the text-file overload.
''' </summary>
Public Class CUpgrader
    Friend Property OldDataFileInitialLineUCase As String
    Private msOldSyntaxFilePath As String
    Private msNewSyntaxFilePath As String
    ''' <summary>
    ''' Entries are compared against UCase of the keyword, so they must be upper case to match.
    ''' </summary>
    Private mcolSectionKeywordsToExclude As List(Of String)
    ''' <summary>
    ''' Entries take the form "SECTIONKEYWORD.MEMBERID" in upper case; CopySectionData matches them.
    ''' </summary>
    Private mcolMembersToExclude As List(Of String)
    Private mCustomLogic As CAbstractCustomUpgradeLogic = Nothing
    ''' <summary>
    ''' Used only to label the error message when a member copy fails.
    ''' </summary>
    Private Property mnFirstSyntaxFileLineNumber As Integer
    Public Sub New(sOldSyntaxFilePath As String, sOldDataFileInitialLineUCase As String, sNewSyntaxFilePath As String, colSectionKeywordsToExclude As List(Of String), colMembersToExclude As List(Of String), customLogic As CAbstractCustomUpgradeLogic, nFirstSyntaxFileLineNumber As Integer)
        Me.msOldSyntaxFilePath = sOldSyntaxFilePath
        Me.OldDataFileInitialLineUCase = sOldDataFileInitialLineUCase
        Me.msNewSyntaxFilePath = sNewSyntaxFilePath
        Me.mcolSectionKeywordsToExclude = colSectionKeywordsToExclude
        Me.mcolMembersToExclude = colMembersToExclude
        Me.mCustomLogic = customLogic
        Me.mnFirstSyntaxFileLineNumber = nFirstSyntaxFileLineNumber
    End Sub
    Public Sub Upgrade(sOldDataFilePath As String, sNewDataFilePath As String, bSilent As Boolean, ByRef bSuccess As Boolean)
        Dim filOldData, filNewData As CTextFile
        filOldData = New CTextFile
        filOldData.Path = sOldDataFilePath
        ' delete the new data file
        If System.IO.File.Exists(sNewDataFilePath) Then Kill(sNewDataFilePath)
        filNewData = New CTextFile
        filNewData.Path = sNewDataFilePath
        Me.Upgrade(filOldData, filNewData, bSilent, bSuccess)
    End Sub
    Public Sub Upgrade(filOldData As CAbstractTextFile, filNewData As CAbstractTextFile, bSilent As Boolean, ByRef bSuccess As Boolean)
        Trace.WriteLine(">>CUpgrader.Upgrade")
        Dim mOldDataFile, mNewDataFile As CDataFileContents
        ' Starts as False, so an early return or an exception leaves the caller's flag False.
        bSuccess = False

        ' load both the old data and the new (empty) data
        mOldDataFile = CDataFileContents.GetDataFile_FromSyntaxFile(msOldSyntaxFilePath, False)
        mNewDataFile = CDataFileContents.GetDataFile_FromSyntaxFile(msNewSyntaxFilePath, False)
        ' The new model is reset, so any section or member that is not copied or set by custom
        ' logic keeps its reset value.
        mNewDataFile.ResetData()
        Dim bCancelled As Boolean
        mOldDataFile.ReadDataFromFile(filOldData, False, bCancelled)
        ' Cancellation is turned into an exception instead of a False result.
        If bCancelled Then Throw New Exception("ReadDataFromFile returned bCancelled=True")

        ' copy section data from old file to new file
        ' (for file versions with the same structure except for a few changed section keywords and section members)
        Dim bSaveWriteAllData As Boolean
        ' The new model's own setting is saved so it can be restored before the final write; the
        ' old model's setting is not restored.
        bSaveWriteAllData = mNewDataFile.WriteAllData
        mNewDataFile.WriteAllData = True
        mOldDataFile.WriteAllData = True
        Dim oldSection, newSection As CSection
        For Each oldSection In mOldDataFile.Sections
            If Not mcolSectionKeywordsToExclude.Contains(UCase(oldSection.Keyword)) Then
                ' The result is checked for Nothing, so sections that no longer exist in the new
                ' syntax are skipped silently.
                newSection = mNewDataFile.GetSection(oldSection.Keyword, False)
                If newSection IsNot Nothing Then
                    UpgradeUtilities.CopySectionData(oldSection, newSection, Me.mcolMembersToExclude, "UpgradeableFormat syntax file line# " & TrimStr(Me.mnFirstSyntaxFileLineNumber))
                End If
            End If
        Next

        ' copy repeating section data
        Dim oldRepeatingSectionManager, newRepeatingSectionManager As CRepeatingSectionManager
        Dim oldRepeatingSectionItem As CSection
        Dim newRepeatingSectionItem As CSection
        For Each oldRepeatingSectionManager In mOldDataFile.RepeatingSectionManagers
            If Not mcolSectionKeywordsToExclude.Contains(UCase(oldRepeatingSectionManager.Keyword)) Then
                newRepeatingSectionManager = mNewDataFile.GetRepeatingSectionManager(oldRepeatingSectionManager.Keyword, False)
                If newRepeatingSectionManager IsNot Nothing Then
                    For Each oldRepeatingSectionItem In oldRepeatingSectionManager.Sections
                        ' Each old item gets a new item appended in the new model, so item count
                        ' and order follow the old file.
                        newRepeatingSectionItem = newRepeatingSectionManager.AddSection(False)
                        UpgradeUtilities.CopySectionData(oldRepeatingSectionItem, newRepeatingSectionItem, Me.mcolMembersToExclude, "UpgradeableFormat syntax file line# " & TrimStr(Me.mnFirstSyntaxFileLineNumber))
                    Next
                End If
            End If
        Next

        ' apply custom logic
        If mCustomLogic IsNot Nothing Then
            Dim bSuccessCustomLogic As Boolean = False
            ' The custom logic sees both models after the generic copy, so it can overwrite copied
            ' values. On failure the method returns before writing, leaving no new file.
            Me.mCustomLogic.ApplyLogic(mOldDataFile, mNewDataFile, bSilent, bSuccessCustomLogic)
            If (Not bSuccessCustomLogic) Then
                bSuccess = False
                Trace.WriteLine("<<CUpgrader.Upgrade(failed - custom logic reported failure)")
                Return
            End If
        End If

        ' replace the data file
        mNewDataFile.WriteAllData = bSaveWriteAllData
        ' The write uses the restored WriteAllData setting.
        mNewDataFile.WriteDataToFile(filNewData)
        bSuccess = True
        Trace.WriteLine("<<CUpgrader.Upgrade(success)")
    End Sub
End Class
