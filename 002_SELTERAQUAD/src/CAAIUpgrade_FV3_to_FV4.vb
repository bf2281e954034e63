''' <summary>
''' Converts four sections of an old data file into the replacement sections of the new file, after
''' the generic copy has run. Each converter first copies the section's on/off state. Three of them
''' then fill an in-memory text buffer with a row count followed by each row's fields. They call
''' BeginReading on that buffer, then ReadDataFromFile and ReadDataFromFileComplete on the new
''' member, in that order. The wind farm step instead shows the user the old wind farm file path,
''' unless silent, and copies one flag through CopyMemberData.
''' </summary>
Public Class CAAIUpgrade_FV3_to_FV4
    Inherits CAbstractCustomUpgradeLogic

    ''' <summary>
    ''' Runs the four conversions in a fixed order and then always reports success; any failure
    ''' inside them propagates as an exception instead of setting bSuccess to False.
    ''' </summary>
    Public Overrides Sub ApplyLogic(oldFile As CDataFileContents, newFile As CDataFileContents, bSilent As Boolean, ByRef bSuccess As Boolean)
        ApplyCombineFluesLogic(oldFile, newFile)
        ApplyDaylightSavingLogic(oldFile, newFile)
        ApplyWindTurbineTypeLogic(oldFile, newFile)
        ApplyWindFarmLogic(oldFile, newFile, bSilent)
        bSuccess = True
    End Sub

    Private Sub ApplyCombineFluesLogic(oldFile As CDataFileContents, newFile As CDataFileContents)
        Dim oldSection As CSection = oldFile.GetSection("COMBINEFLUES")
        Dim newSection As CSection = newFile.GetSection("COMBINEFLUES2")
        newSection.SwitchedOn = oldSection.SwitchedOn
        ' DirectCast throws if the member is not a CArray.
        Dim oldArray As CArray = DirectCast(oldSection.GetMember("SrcCommaStack"), CArray)
        Dim oldData As CMultilineStringAsTextFile = New CMultilineStringAsTextFile
        ' The first buffer line is the row count, so the new member knows how many row records
        ' follow.
        oldData.AddLine(TrimStr(oldArray.GetRowCount))
        Dim astrSplit() As String
        Dim i As Integer
        For i = 0 To oldArray.GetRowCount - 1
            ' Each row stores "source,stack" in one cell, which becomes two trimmed lines; for
            ' example " S1 , K2" gives "S1" and "K2". A cell without a comma makes astrSplit(1)
            ' throw IndexOutOfRangeException.
            astrSplit = Split(oldArray.Cell(i, 0).CurrentStringValue, ",")
            oldData.AddLine(Trim(astrSplit(0)))
            oldData.AddLine(Trim(astrSplit(1)))
        Next
        oldData.BeginReading()
        Dim newMember As CSectionMember = newSection.GetMember("SrcAndStack")
        newMember.ReadDataFromFile(oldData)
        newMember.ReadDataFromFileComplete()
    End Sub

    Private Sub ApplyDaylightSavingLogic(oldFile As CDataFileContents, newFile As CDataFileContents)
        Dim oldSection As CSection = oldFile.GetSection("ADJUSTFACTORS_DST")
        Dim newSection As CSection = newFile.GetSection("ADJUSTFACTORS_DST2")
        newSection.SwitchedOn = oldSection.SwitchedOn
        Dim oldArray As CArray = DirectCast(oldSection.GetMember("YYYMMDDHHOption"), CArray)
        Dim oldData As CMultilineStringAsTextFile = New CMultilineStringAsTextFile
        oldData.AddLine(TrimStr(oldArray.GetRowCount))
        Dim astrSplit() As String
        Dim i As Integer
        For i = 0 To oldArray.GetRowCount - 1
            astrSplit = Split(oldArray.Cell(i, 0).CurrentStringValue, ",")
            ' The first three comma fields are rejoined untrimmed into one line; a cell with fewer
            ' than four fields throws here or on the next line.
            oldData.AddLine(astrSplit(0) & "," & astrSplit(1) & "," & astrSplit(2))
            ' Val reads the leading number of the fourth field; for example " 7 " gives 7, and
            ' non-numeric text gives 0.
            Dim nMult As Integer = CInt(Val(Trim(astrSplit(3))))
            oldData.AddLine(TrimStr(nMult))
            ' The second column is copied unchanged as the third line of each row record.
            oldData.AddLine(oldArray.Cell(i, 1).CurrentStringValue)
        Next
        oldData.BeginReading()
        Dim newMember As CSectionMember = newSection.GetMember("DateHourOption")
        newMember.ReadDataFromFile(oldData)
        newMember.ReadDataFromFileComplete()
    End Sub

    Private Sub ApplyWindTurbineTypeLogic(oldFile As CDataFileContents, newFile As CDataFileContents)
        Dim oldSection As CSection = oldFile.GetSection("WINDTURBINETYPES")
        Dim newSection As CSection = newFile.GetSection("WINDTURBINETYPES2")
        newSection.SwitchedOn = oldSection.SwitchedOn
        Dim i As Integer
        Dim nCount As Integer = 0
        ' Only the enabled slots among the five are counted, so that the count line matches the
        ' number of records written below.
        For i = 1 To 5
            If oldSection.GetMember("bWindTurbineType" & TrimStr(i)).CurrentBooleanValue Then
                nCount = nCount + 1
            End If
        Next
        Dim oldData As CMultilineStringAsTextFile = New CMultilineStringAsTextFile
        oldData.AddLine(TrimStr(nCount))
        For i = 1 To 5
            If oldSection.GetMember("bWindTurbineType" & TrimStr(i)).CurrentBooleanValue Then
                ' Each enabled slot writes its name, diameter, hub height and path members in this
                ' order as one record; disabled slots are dropped.
                oldSection.GetMember("WindTurbineType" & TrimStr(i) & "Name").WriteDataToFile(oldData)
                oldSection.GetMember("fWindTurbineType" & TrimStr(i) & "Diameter").WriteDataToFile(oldData)
                oldSection.GetMember("fWindTurbineType" & TrimStr(i) & "HubHeight").WriteDataToFile(oldData)
                oldSection.GetMember("sWindTurbineType" & TrimStr(i) & "Path").WriteDataToFile(oldData)
            End If
        Next
        oldData.BeginReading()
        Dim newMember As CSectionMember = newSection.GetMember("WindTurbineTypes")
        newMember.ReadDataFromFile(oldData)
        newMember.ReadDataFromFileComplete()
    End Sub

    Private Sub ApplyWindFarmLogic(oldFile As CDataFileContents, newFile As CDataFileContents, bSilent As Boolean)
        Dim oldSection As CSection = oldFile.GetSection("WINDFARM")
        Dim newSection As CSection = newFile.GetSection("WINDFARM2")
        newSection.SwitchedOn = oldSection.SwitchedOn
        If oldSection.SwitchedOn AndAlso Not bSilent Then
            Dim sPath As String = oldSection.GetMember("sWindFarmFilePath").CurrentStringValue
            ' The "%0" placeholder in Message1 is replaced with the old wind farm file path.
            MsgBox(Replace(mobjUpgradeableFormat.Message1, "%0", sPath), MsgBoxStyle.OkOnly, Nothing)
        End If
        ' Only the flow field output flag is carried over; the ErrorMessageHint text is added to
        ' the exception raised if that copy fails.
        CopyMemberData(oldSection.GetMember("bWindFarmFlowfieldoutput"), newSection.GetMember("bWindFarmFlowfieldoutput"), Me.mobjUpgradeableFormat.ErrorMessageHint())
    End Sub

End Class
