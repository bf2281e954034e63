''' <summary>
''' Upgrades a data file by reading four old sections and filling their renamed counterparts in the
''' new file, copying each section's on/off switch. For the flue, daylight-saving and turbine
''' sections, the old values are written as lines into an in-memory text buffer, and the new member
''' then reads that buffer. The wind farm step instead copies one member directly and may show a
''' message naming the old wind farm file.
''' </summary>
Public Class CAAIUpgrade_FV3_to_FV4
    Inherits CAbstractCustomUpgradeLogic

    ''' <summary>
    ''' bSuccess is set only after all four steps return, so an exception in any of them leaves it
    ''' unset.
    ''' </summary>
    Public Overrides Sub ApplyLogic(ByVal oldFile As CDataFileContents, ByVal newFile As CDataFileContents, _
                                    bSilent As Boolean, ByRef bSuccess As Boolean)
        ApplyCombineFluesLogic(oldFile, newFile)
        ApplyDaylightSavingLogic(oldFile, newFile)
        ApplyWindTurbineTypeLogic(oldFile, newFile)
        ApplyWindFarmLogic(oldFile, newFile, bSilent)
        bSuccess = True 'yes we can do it
    End Sub

    ''' <summary>
    ''' Each old row is one comma-joined cell such as "3, 7", which becomes the two trimmed lines
    ''' "3" and "7" after a leading row-count line. Each row needs at least one comma, and text
    ''' after a second comma is dropped.
    ''' </summary>
    Private Sub ApplyCombineFluesLogic(ByVal oldFile As CDataFileContents, ByVal newFile As CDataFileContents)
        Dim oldCombineFlues As CSection = oldFile.GetSection("COMBINEFLUES")
        Dim newCombineFlues As CSection = newFile.GetSection("COMBINEFLUES2")
        newCombineFlues.SwitchedOn = oldCombineFlues.SwitchedOn

        Dim OldArray As CArray
        OldArray = CType(oldCombineFlues.GetMember("SrcCommaStack"), CArray)

        Dim myFile As New CMultilineStringAsTextFile
        myFile.AddLine(TrimStr(OldArray.GetRowCount))
        For i As Integer = 0 To OldArray.GetRowCount - 1
            Dim tmp As String = OldArray.Cell(i, 0).CurrentStringValue
            Dim s As String() = Split(tmp, ",")
            myFile.AddLine(Trim(s(0)))
            myFile.AddLine(Trim(s(1)))
        Next

        ' The buffer is filled completely before BeginReading, and only then does the new member
        ' read it and get ReadDataFromFileComplete.
        myFile.BeginReading()
        Dim temp As CSectionMember = newCombineFlues.GetMember("SrcAndStack")
        temp.ReadDataFromFile(myFile)
        temp.ReadDataFromFileComplete()
    End Sub

    ''' <summary>
    ''' Each old row becomes three lines after the row-count line: the first three comma fields of
    ''' column 0 rejoined untrimmed, the fourth field as a whole number, and column 1 unchanged. So
    ''' column 0 needs at least four comma fields.
    ''' </summary>
    Private Sub ApplyDaylightSavingLogic(ByVal oldFile As CDataFileContents, ByVal newFile As CDataFileContents)
        Dim oldDST As CSection = oldFile.GetSection("ADJUSTFACTORS_DST")
        Dim newDST As CSection = newFile.GetSection("ADJUSTFACTORS_DST2")
        newDST.SwitchedOn = oldDST.SwitchedOn

        Dim OldArray As CArray
        OldArray = CType(oldDST.GetMember("YYYMMDDHHOption"), CArray)

        Dim myFile As New CMultilineStringAsTextFile
        myFile.AddLine(TrimStr(OldArray.GetRowCount))
        For i As Integer = 0 To OldArray.GetRowCount - 1
            Dim tmp As String = OldArray.Cell(i, 0).CurrentStringValue
            Dim s As String() = Split(tmp, ",")
            myFile.AddLine(s(0) & "," & s(1) & "," & s(2))

            Dim day As Integer
            ' Val reads the leading number and ignores the rest, then CInt rounds: " 7.0" gives 7,
            ' "12x" gives 12 and an empty field gives 0.
            day = CInt(Val(Trim(s(3))))
            myFile.AddLine(TrimStr(day))

            myFile.AddLine(OldArray.Cell(i, 1).CurrentStringValue)
        Next

        myFile.BeginReading()
        Dim temp As CSectionMember = newDST.GetMember("DateHourOption")
        temp.ReadDataFromFile(myFile)
        temp.ReadDataFromFileComplete()
    End Sub

    ''' <summary>
    ''' The old section has five fixed slots, each with an enable flag; only enabled slots are
    ''' carried over, packed in slot order.
    ''' </summary>
    Private Sub ApplyWindTurbineTypeLogic(ByVal oldFile As CDataFileContents, ByVal newFile As CDataFileContents)
        'get new and old types
        Dim oldWindTurbineTypes As CSection = oldFile.GetSection("WINDTURBINETYPES")
        Dim newWindTurbineTypes As CSection = newFile.GetSection("WINDTURBINETYPES2")
        newWindTurbineTypes.SwitchedOn = oldWindTurbineTypes.SwitchedOn
        Dim nCount As Integer = 0

        Dim i As Integer
        For i = 1 To 5
            If oldWindTurbineTypes.GetMember("bWindTurbineType" & TrimStr(i)).CurrentBooleanValue Then
                nCount = nCount + 1
            End If
        Next
        Dim myFile As New CMultilineStringAsTextFile
        ' The count must head the buffer, so a first pass counts the flags before the second
        ' writes data. With slots 2 and 5 enabled, the buffer starts with "2", followed by slot
        ' 2's name, diameter, hub height and path, then slot 5's.
        myFile.AddLine(TrimStr(nCount))

        For i = 1 To 5
            If oldWindTurbineTypes.GetMember("bWindTurbineType" & TrimStr(i)).CurrentBooleanValue Then
                oldWindTurbineTypes.GetMember("WindTurbineType" & TrimStr(i) & "Name").WriteDataToFile(myFile)
                oldWindTurbineTypes.GetMember("fWindTurbineType" & TrimStr(i) & "Diameter").WriteDataToFile(myFile)
                oldWindTurbineTypes.GetMember("fWindTurbineType" & TrimStr(i) & "HubHeight").WriteDataToFile(myFile)
                oldWindTurbineTypes.GetMember("sWindTurbineType" & TrimStr(i) & "Path").WriteDataToFile(myFile)
            End If
        Next

        myFile.BeginReading()
        Dim temp As CSectionMember = newWindTurbineTypes.GetMember("WindTurbineTypes")
        temp.ReadDataFromFile(myFile)
        temp.ReadDataFromFileComplete()
    End Sub

    Private Sub ApplyWindFarmLogic(ByVal oldFile As CDataFileContents, ByVal newFile As CDataFileContents, bSilent As Boolean)
        Dim oldWindFarm As CSection = oldFile.GetSection("WINDFARM")
        Dim newWindFarm As CSection = newFile.GetSection("WINDFARM2")
        newWindFarm.SwitchedOn = oldWindFarm.SwitchedOn

        ' Shown only when the old section was on and the call is not silent; every "%0" in the
        ' message is replaced with the old file path.
        If oldWindFarm.SwitchedOn = True AndAlso bSilent = False Then
            Dim sOldWindFarmPath As String = oldWindFarm.GetMember("sWindFarmFilePath").CurrentStringValue

            Dim sMessage As String = mobjUpgradeableFormat.Message1
            sMessage = Replace(sMessage, "%0", sOldWindFarmPath)

            MsgBox(sMessage)
        End If

        ' Only the flowfield output flag is carried across, with the format's error hint passed to
        ' the copy.
        CopyMemberData(oldWindFarm.GetMember("bWindFarmFlowfieldoutput"),
                       newWindFarm.GetMember("bWindFarmFlowfieldoutput"),
                       mobjUpgradeableFormat.ErrorMessageHint())
    End Sub
End Class
