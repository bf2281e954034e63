' Exposes the entries of one repeating section as a list of values, looked up by the keyword
' passed to OnParseValuesSource. That call must come first, because every other member uses the
' manager it stores. Deletions and renames raised by the manager are passed on as this source's
' own events.
Option Explicit On
Imports VB = Microsoft.VisualBasic
Public Class CRepeatingSection_ValuesSource
	Inherits CValuesSource

	Private WithEvents mRepeatingSectionManager As CRepeatingSectionManager = Nothing

	Public Overrides Function GetValues() As List(Of String)
		' Returns one value per section, in the manager's section order.
		Return (From s As CSection In mRepeatingSectionManager.Sections Select s.GetRepeatingIDValue).ToList
	End Function

	Public Overrides Sub PromptUserToEnterValues(ByRef bEditValues As Boolean)
		' The caller gets True only when no sections exist and the user answers Yes.
		bEditValues = False
		If mRepeatingSectionManager.Sections.Count = 0 Then
			If QUAD.MsgBox(gRM.LoadResString(11201) & vbCrLf & mRepeatingSectionManager.OverviewTreeCaption & vbCrLf & vbCrLf & _
						   gRM.LoadResString(11202), MsgBoxStyle.YesNo, Nothing) = VB.MsgBoxResult.Yes Then
				bEditValues = True
			End If
		End If
	End Sub

	Public Overrides Sub Show()
		mRepeatingSectionManager.ViewOverview()
	End Sub

	Friend Sub New()
	End Sub

	Friend Sub OnParseValuesSource(CallingControl As CSectionMember, ValuesSourceString As String)
		Dim sKeyword As String = ValuesSourceString
		Dim clone As New CRepeatingSection_ValuesSource
		' Because the field is WithEvents, assigning it moves the delete and rename handlers onto
		' the newly found manager.
		mRepeatingSectionManager = CallingControl.ParentSection.ParentDataFileContents.GetRepeatingSectionManager(sKeyword, False)
		If mRepeatingSectionManager Is Nothing Then
			InternalError("ValuesSource in " & CallingControl.ID & " is invalid" & vbCrLf & _
						"No repeating section found with keyword " & sKeyword)
		End If
	End Sub

	Private Sub mRepeatingSectionManager_EntriesDeleted() Handles mRepeatingSectionManager.EntriesDeleted
		RaiseItemsDeleted()
	End Sub

	Private Sub mRepeatingSectionManager_EntryRenamed(oldName As String, newName As String) _
	Handles mRepeatingSectionManager.EntryRenamed
		RaiseItemRenamed(oldName, newName)
	End Sub

End Class
