''' <summary>
''' Dialog that shows and stores two settings: which viewer opens output (one of three fixed viewers
''' or a user-given one) and whether a template file is used. On load it applies translated
''' captions, reads the stored viewer and template path, and checks the matching radio buttons. The
''' CheckedChanged handlers then enable only the inputs that the selected option uses. OK writes
''' both settings back, first validating the template path and switching to the template tab if it
''' fails, while Cancel hides the form without saving anything.
''' </summary>
Public Class frmPreferences
    ''' <summary>
    ''' Created in the Load handler before LoadTranslations runs, because LoadTranslations attaches
    ''' a tooltip through it.
    ''' </summary>
    Private mTooltipControl As ToolTip


    Private Sub LoadTranslations()
        ' If any resource string fails, the handler shows the form name and error and Resume Next
        ' carries on with the next caption, so one bad entry does not leave the remaining captions
        ' untranslated.
        On Error GoTo err_Renamed
        Dim RES As selteraGeneric.ResourceManager
        RES = gRM()


        Me.Text = RES.LoadResString(10500)
        Me.tabPreferences.Text = RES.LoadResString(10507)
        Me.fraViewPreference.Text = RES.LoadResString(1206)
        Me.rbnViewPreferenceExcel.Text = RES.LoadResString(1210)
        Me.rbnViewPreferenceOther.Text = RES.LoadResString(1207)
        Me.rbnViewPreferenceWordpad.Text = RES.LoadResString(1208)
        Me.rbnViewPreferenceNotepad.Text = RES.LoadResString(1209)
        Me.cmdCancel.Text = RES.LoadResString(4)
        Me.cmdOK.Text = RES.LoadResString(3)
        Me.tabTemplate.Text = RES.LoadResString(10501)
        Me.fraTemplateFile.Text = RES.LoadResString(10502)
        Me.rbnUseTemplateFile.Text = RES.LoadResString(10503)
        Me.rbnNoTemplateFile.Text = RES.LoadResString(10504)
        ' This relies on mTooltipControl already existing; if it were still Nothing the error
        ' handler would fire and this tooltip would be skipped.
        Me.mTooltipControl.SetToolTip(Me.txtUserViewPreference, RES.LoadResString(10506))

        RES = Nothing
        Exit Sub
err_Renamed:
        MsgBox("Error loading translations for " + Name + vbCrLf + CStr(Err.Number) + ", " + Err.Description)
        Resume Next
    End Sub


    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        ' Maps the checked viewer button to the enum; Load always checks one, so the final Else
        ' only fires if the buttons get out of step.
        Dim nViewer As gViewerEnum
        If Me.rbnViewPreferenceExcel.Checked Then
            nViewer = gViewerEnum.VIEWER_EXCEL
        ElseIf Me.rbnViewPreferenceNotepad.Checked Then
            nViewer = gViewerEnum.VIEWER_NOTEPAD
        ElseIf Me.rbnViewPreferenceOther.Checked Then
            nViewer = gViewerEnum.VIEWER_USER
        ElseIf Me.rbnViewPreferenceWordpad.Checked Then
            nViewer = gViewerEnum.VIEWER_WRITE
        Else
            Throw New Exception("One of the viewer radio buttons should be checked.")
        End If
        Dim sUserViewPref As String = Me.txtUserViewPreference.Text
        ' The viewer choice is stored before the template path is checked, so it stays saved even
        ' when the template check below keeps the dialog open.
        SetViewerPreferences(nViewer, sUserViewPref)
        If Me.rbnNoTemplateFile.Checked Then
            SetTemplateFile(gsNO_TEMPLATE_FILE)
        ElseIf Me.rbnUseTemplateFile.Checked Then
            Dim sTemplateFile As String = Me.txtTemplateFile.Text
            ' bTemplateFileIsValid reads the text box again itself and shows its own message on
            ' failure.
            If bTemplateFileIsValid() = False Then
                Me.tabMain.SelectedTab = Me.tabTemplate
                Exit Sub
            End If
            SetTemplateFile(sTemplateFile)
        Else
            Throw New Exception("One of the template file radio buttons should be checked.")
        End If

        ' Hiding keeps the instance and its controls until the menu item disposes it; each opening
        ' makes a new one. The result ends the modal loop, which hiding alone does not do under
        ' Mono.
        Me.DialogResult = DialogResult.OK
        Me.Hide()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Nothing is stored here, so any edits made in the dialog are dropped.
        Me.Hide()
    End Sub


    Private Sub frmPreferences_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'make sure the font in this form matches that of MainForm.
        Me.Font = gMainForm.Font

        Me.mTooltipControl = New ToolTip

        LoadTranslations()

        With Me.cmdBrowseForTemplate
            .Image = My.Resources.OpenIcon
            .Height = Me.txtTemplateFile.Height
        End With

        ' Only the button is disabled; if the stored preference is this viewer, the Select below
        ' still checks it.
        Me.rbnViewPreferenceExcel.Enabled = Generic.bExcelInstalled
        Dim nViewer As gViewerEnum
        Dim sUserViewPref As String = Nothing
        ' Both values come back by reference; a viewer value outside the four handled cases throws
        ' and aborts loading the form.
        Outsetup.GetViewerPreferences(nViewer, sUserViewPref)
        Select Case nViewer
            Case gViewerEnum.VIEWER_EXCEL
                Me.rbnViewPreferenceExcel.Checked = True
            Case gViewerEnum.VIEWER_NOTEPAD
                Me.rbnViewPreferenceNotepad.Checked = True
            Case gViewerEnum.VIEWER_USER
                Me.rbnViewPreferenceOther.Checked = True
            Case gViewerEnum.VIEWER_WRITE
                Me.rbnViewPreferenceWordpad.Checked = True
            Case Else
                Throw New Exception("Unexpected value of nViewer")
        End Select
        ' The user command is filled in even when its box is disabled, so it is still there if the
        ' user switches to the user option.
        Me.txtUserViewPreference.Text = sUserViewPref

        Dim sTemplateFile As String = GetTemplateFile()
        ' gsNO_TEMPLATE_FILE is the stored marker for default data.
        If sTemplateFile = gsNO_TEMPLATE_FILE Then
            Me.rbnNoTemplateFile.Checked = True
            Me.txtTemplateFile.Text = ""
        Else
            Me.rbnUseTemplateFile.Checked = True
            Me.txtTemplateFile.Text = sTemplateFile
        End If

        Me.tabMain.TabPages.Item(0).Select()
    End Sub

    Private Sub rbnViewPreferenceNotepad_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbnViewPreferenceNotepad.CheckedChanged
        ' Only the user option uses the command text, so every other viewer button disables it.
        Me.txtUserViewPreference.Enabled = False
    End Sub

    Private Sub rbnViewPreferenceWordpad_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbnViewPreferenceWordpad.CheckedChanged
        Me.txtUserViewPreference.Enabled = False
    End Sub

    Private Sub rbnViewPreferenceExcel_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbnViewPreferenceExcel.CheckedChanged
        Me.txtUserViewPreference.Enabled = False
    End Sub

    Private Sub rbnViewPreferenceOther_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbnViewPreferenceOther.CheckedChanged
        Me.txtUserViewPreference.Enabled = True
    End Sub

    Private Sub rbnNoTemplateFile_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbnNoTemplateFile.CheckedChanged
        ' With no template the path box and browse button are unused; validation below ignores the
        ' path in this case too.
        Me.txtTemplateFile.Enabled = False
        Me.cmdBrowseForTemplate.Enabled = False
    End Sub

    Private Sub rbnUseTemplateFile_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbnUseTemplateFile.CheckedChanged
        Me.txtTemplateFile.Enabled = True
        Me.cmdBrowseForTemplate.Enabled = True

    End Sub

    Private Function bTemplateFileIsValid() As Boolean
        Dim sTemplateFile As String = Me.txtTemplateFile.Text
        ' Rejects only when a template is requested and the path is empty or names no existing
        ' file, e.g. an empty path with the option checked gives the message and False.
        If Me.rbnUseTemplateFile.Checked And (sTemplateFile = "" Or Not IO.File.Exists(sTemplateFile)) Then
            QUAD.MsgBox(gRM().LoadResString(10505), MsgBoxStyle.OkOnly, Nothing)
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub txtTemplateFile_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtTemplateFile.Validating
        ' Cancelling keeps focus in the path box while the path is invalid, so the user cannot
        ' leave it with a bad value.
        e.Cancel = Not bTemplateFileIsValid()
    End Sub

    Private Sub cmdBrowseForTemplate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowseForTemplate.Click

        Dim bSuccess As Boolean
        Dim sFile As String = Nothing
        ' The dialog filter comes from the FileFilter key of the Appearance section of the
        ' application INI file, with an empty string if the key is absent.
        Dim sDefault As String = Generic.GetStringFromINI(Generic.AppINIFile(), "Appearance", "FileFilter", "")

        ' The chosen file and a success flag come back by reference; the current path is passed
        ' along too.
        Generic.OpenDialog(sFile, bSuccess, sDefault, Me.txtTemplateFile.Text)

        ' The path box only changes on success, so cancelling the dialog keeps the previous path.
        If bSuccess Then
            Me.txtTemplateFile.Text = sFile
        End If

    End Sub
End Class
