' Dialog for choosing which program opens output (Excel, Notepad, Wordpad or a user-given program)
' and an optional template file. On load it applies the main form's font and translated captions,
' then fills the radio buttons and text boxes from GetViewerPreferences and GetTemplateFile. The
' CheckedChanged handlers enable only the inputs that belong to the selected option. OK writes
' both settings back, storing the marker "%NO_TEMPLATE%" when no template is wanted, and hides the
' form; Cancel hides it without saving. The template path is checked both when the text box loses
' focus and again on OK.
Imports System.ComponentModel

Public Class frmPreferences

    ''' <summary>
    ''' Created in Load before LoadTranslations runs, because LoadTranslations attaches a translated
    ''' tooltip to txtUserViewPreference through it.
    ''' </summary>
    Dim mTooltipControl As ToolTip

    Private Sub LoadTranslations()
        ' If a caption lookup fails, a message is shown and Resume Next carries on with the next
        ' caption, so the remaining captions are still set.
        On Error GoTo E
        Dim rm As selteraGeneric.ResourceManager = gRM()

        Me.Text = rm.LoadResString(10500)
        tabPreferences.Text = rm.LoadResString(10507)

        fraViewPreference.Text = rm.LoadResString(1206)
        rbnViewPreferenceExcel.Text = rm.LoadResString(1210)
        rbnViewPreferenceOther.Text = rm.LoadResString(1207)
        rbnViewPreferenceWordpad.Text = rm.LoadResString(1208)
        rbnViewPreferenceNotepad.Text = rm.LoadResString(1209)
        cmdCancel.Text = rm.LoadResString(4)
        cmdOK.Text = rm.LoadResString(3)

        tabTemplate.Text = rm.LoadResString(10501)

        fraTemplateFile.Text = rm.LoadResString(10502)
        rbnUseTemplateFile.Text = rm.LoadResString(10503)
        rbnNoTemplateFile.Text = rm.LoadResString(10504)
        mTooltipControl.SetToolTip(txtUserViewPreference, rm.LoadResString(10506))
        rm = Nothing
        Exit Sub
E:
        MsgBox("Error loading translations for " & Me.Name & vbCrLf & Err.Number & ", " & Err.Description)
        Resume Next
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click

        Dim sUserViewPreference As String
        Dim sTemplateFile As String
        Dim nViewer As gViewerEnum

        ' Load either checks one of these four buttons or throws, so the Else branch is reached
        ' only if none is checked.
        If rbnViewPreferenceExcel.Checked Then
            nViewer = gViewerEnum.VIEWER_EXCEL
        ElseIf rbnViewPreferenceNotepad.Checked Then
            nViewer = gViewerEnum.VIEWER_NOTEPAD
        ElseIf rbnViewPreferenceOther.Checked Then
            nViewer = gViewerEnum.VIEWER_USER
        ElseIf rbnViewPreferenceWordpad.Checked Then
            nViewer = gViewerEnum.VIEWER_WRITE
        Else
            Throw New Exception("One of the viewer radio buttons should be checked.")
        End If
        sUserViewPreference = txtUserViewPreference.Text

        ' The viewer choice is saved before the template path is checked, so it stays saved even
        ' if the path check below keeps the form open.
        Call SetViewerPreferences(nViewer, sUserViewPreference)

        If rbnNoTemplateFile.Checked Then
            ' Load compares against this same marker string, so the two must stay identical.
            SetTemplateFile("%NO_TEMPLATE%")
        ElseIf rbnUseTemplateFile.Checked Then
            sTemplateFile = txtTemplateFile.Text
            ' On an invalid path the template tab is brought to the front and the form stays open
            ' for correction, with nothing written for the template.
            If bTemplateFileIsValid() = False Then
                tabMain.SelectedTab = tabTemplate
                Exit Sub
            End If
            SetTemplateFile(sTemplateFile)
        Else
            Throw New Exception("One of the template file radio buttons should be checked.")
        End If
        Me.Hide()

    End Sub
    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.Hide()
    End Sub
    Private Sub frmPreferences_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim nViewer As gViewerEnum
        Dim sUserViewPreference As String
        Dim sTemplateFile As String

        Me.Font = gMainForm.Font

        mTooltipControl = New ToolTip

        LoadTranslations()

        ' Initialise bitmap button
        With cmdBrowseForTemplate
            .Image = My.Resources.OpenIcon
            .Height = txtTemplateFile.Height
        End With

        ' If excel isn't avaialble don't allow option
        rbnViewPreferenceExcel.Enabled = bExcelInstalled()

        sUserViewPreference = vbNullString
        ' Any viewer value other than the four cases below throws, so a new viewer kind needs a
        ' case here and in cmdOK_Click.
        Call GetViewerPreferences(nViewer, sUserViewPreference)

        Select Case nViewer
            Case gViewerEnum.VIEWER_EXCEL : rbnViewPreferenceExcel.Checked = True
            Case gViewerEnum.VIEWER_NOTEPAD : rbnViewPreferenceNotepad.Checked = True
            Case gViewerEnum.VIEWER_USER : rbnViewPreferenceOther.Checked = True
            Case gViewerEnum.VIEWER_WRITE : rbnViewPreferenceWordpad.Checked = True
            Case Else : Throw New Exception("Unexpected value of nViewer")
        End Select

        txtUserViewPreference.Text = sUserViewPreference

        sTemplateFile = GetTemplateFile()
        ' Any other stored value, including an empty string, selects the template option and shows
        ' that value as the path.
        If sTemplateFile = "%NO_TEMPLATE%" Then
            rbnNoTemplateFile.Checked = True
            txtTemplateFile.Text = ""
        Else
            rbnUseTemplateFile.Checked = True
            txtTemplateFile.Text = sTemplateFile
        End If
        tabMain.TabPages(0).Select()
    End Sub

    ''' <summary>
    ''' Only the Other option enables the custom viewer text box; the other three handlers disable
    ''' it.
    ''' </summary>
    Private Sub rbnViewPreferenceNotepad_CheckedChanged(sender As Object, e As EventArgs) Handles rbnViewPreferenceNotepad.CheckedChanged
        txtUserViewPreference.Enabled = False
    End Sub

    Private Sub rbnViewPreferenceWordpad_CheckedChanged(sender As Object, e As EventArgs) Handles rbnViewPreferenceWordpad.CheckedChanged
        txtUserViewPreference.Enabled = False
    End Sub

    Private Sub rbnViewPreferenceExcel_CheckedChanged(sender As Object, e As EventArgs) Handles rbnViewPreferenceExcel.CheckedChanged
        txtUserViewPreference.Enabled = False
    End Sub

    Private Sub rbnViewPreferenceOther_CheckedChanged(sender As Object, e As EventArgs) Handles rbnViewPreferenceOther.CheckedChanged
        txtUserViewPreference.Enabled = True
    End Sub

    ''' <summary>
    ''' The path box and the browse button follow the template option.
    ''' </summary>
    Private Sub rbnNoTemplateFile_CheckedChanged(sender As Object, e As EventArgs) Handles rbnNoTemplateFile.CheckedChanged
        txtTemplateFile.Enabled = False
        cmdBrowseForTemplate.Enabled = False
    End Sub

    Private Sub rbnUseTemplateFile_CheckedChanged(sender As Object, e As EventArgs) Handles rbnUseTemplateFile.CheckedChanged
        txtTemplateFile.Enabled = True
        cmdBrowseForTemplate.Enabled = True
    End Sub

    Private Function bTemplateFileIsValid() As Boolean
        Dim sTemplateFile As String

        sTemplateFile = txtTemplateFile.Text
        ' The check fails only when a template is wanted and the path is blank or not an existing
        ' file. With No template checked and an empty box, it returns True.
        If rbnUseTemplateFile.Checked And (sTemplateFile = "" Or Not System.IO.File.Exists(sTemplateFile)) Then
            MsgBox(gRM().LoadResString(10505))
            Return False
        End If

        Return True

    End Function
    Private Sub txtTemplateFile_Validating(sender As Object, e As CancelEventArgs) Handles txtTemplateFile.Validating
        ' Cancelling the event keeps focus in the text box until the path passes the check.
        e.Cancel = Not bTemplateFileIsValid()
    End Sub

    Private Sub cmdBrowseForTemplate_Click(sender As Object, e As EventArgs) Handles cmdBrowseForTemplate.Click

        Dim sTemplateFile As String = vbNullString
        Dim bOK As Boolean
        ' The file filter is read from the Appearance section of the application INI file, with an
        ' empty default.
        Dim sFilter As String = GetStringFromINI(AppINIFile(), "Appearance", "FileFilter", "")

        Call OpenDialog(sTemplateFile, bOK, sFilter, txtTemplateFile.Text)

        ' The current path is passed to the dialog as a starting point, and it is replaced only
        ' when the dialog reports OK.
        If bOK Then txtTemplateFile.Text = sTemplateFile

    End Sub

End Class
