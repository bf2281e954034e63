''' <summary>
''' Copies one member's data into another by writing the old member into an in-memory text file and
''' reading it back into the new member, so any two members that share a data format can be
''' transferred. Read failures are rethrown with the member ID and the caller's details.
''' </summary>
Module UpgradeUtilities

    Friend Sub CopyMemberData(oldMember As CSectionMember, newMember As CSectionMember)
        CopyMemberData(oldMember, newMember, "")
    End Sub

    Friend Sub CopyMemberData(oldMember As CSectionMember, newMember As CSectionMember, sErrorMsgDetails As String)

        Dim fileWithData As New CMultilineStringAsTextFile

        oldMember.WriteDataToFile(fileWithData)
        fileWithData.BeginReading()
        Try
            newMember.ReadDataFromFile(fileWithData)
            newMember.ReadDataFromFileComplete()
        Catch ex As Exception
            Dim sMessage As String = "Upgrade failed when attempting to copy data for member " & oldMember.ID & ". " & sErrorMsgDetails & vbCrLf & ex.Message
            Trace.WriteLine(sMessage & vbCrLf & ex.ToString)
            Throw New Exception(sMessage)
        End Try

    End Sub

End Module
