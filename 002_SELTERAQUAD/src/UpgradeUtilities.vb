Module UpgradeUtilities

    Friend Sub CopySectionData(oldSection As CSection, newSection As CSection)
        CopySectionData(oldSection, newSection, New List(Of String), "")
    End Sub

    ''' <summary>
    ''' The exclusion key uses the old section's keyword, for example "WINDFARM.SWINDFARMFILEPATH".
    ''' Members with no same-ID member in the new section are skipped.
    ''' </summary>
    Friend Sub CopySectionData(oldSection As CSection, newSection As CSection, ByVal colMembersToExclude As List(Of String), sErrorMsgDetails As String)
        ' set the switched on state for the new section item
        newSection.SwitchedOn = oldSection.SwitchedOn
        Dim oldSectionMember, newSectionMember As CSectionMember
        ' copy data for each section member
        For Each oldSectionMember In oldSection.mcolMembers
            If Not colMembersToExclude.Contains(UCase(oldSection.Keyword & "." & oldSectionMember.ID)) Then
                newSectionMember = newSection.GetMember(oldSectionMember.ID, False)
                If newSectionMember IsNot Nothing Then
                    CopyMemberData(oldSectionMember, newSectionMember, sErrorMsgDetails)
                End If
            End If
        Next
    End Sub

    Friend Sub CopyMemberData(oldMember As CSectionMember, newMember As CSectionMember)
        CopyMemberData(oldMember, newMember, "")
    End Sub

    Friend Sub CopyMemberData(oldMember As CSectionMember, newMember As CSectionMember, sErrorMsgDetails As String)
        ' This line of code is logically weird (something sensible would have been to use a CMultilineStringAsTextFile object to become the new CTextFile object).
        ' However, a CMultilineStringAsTextFile object can't be accessed directly - it can only be accessed indirectly, via a CMemberValue object
        ' based on the CArray object.  Hence we can't properly use this line of code to read the CArray from the old file and then convert the 
        ' CArray to a CTextFile
        Dim tempTextFile As New CMultilineStringAsTextFile
        ' The value passes through its text form, so old and new members may differ in type as
        ' long as the new one can read that text.
        oldMember.WriteDataToFile(tempTextFile)
        tempTextFile.BeginReading()
        Try
            newMember.ReadDataFromFile(tempTextFile)
            newMember.ReadDataFromFileComplete()
        Catch ex As Exception
            Dim sMsg As String
            sMsg = "Upgrade failed when attempting to copy data for member " & oldMember.ID & ". " & sErrorMsgDetails & vbNewLine & ex.Message
            Trace.WriteLine(sMsg & vbNewLine & ex.ToString)
            Throw New Exception(sMsg)
        End Try
    End Sub

End Module
