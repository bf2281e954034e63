<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPreferences
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.tabMain = New System.Windows.Forms.TabControl
        Me.tabPreferences = New System.Windows.Forms.TabPage
        Me.fraViewPreference = New System.Windows.Forms.GroupBox
        Me.txtUserViewPreference = New System.Windows.Forms.TextBox
        Me.rbnViewPreferenceOther = New System.Windows.Forms.RadioButton
        Me.rbnViewPreferenceExcel = New System.Windows.Forms.RadioButton
        Me.rbnViewPreferenceWordpad = New System.Windows.Forms.RadioButton
        Me.rbnViewPreferenceNotepad = New System.Windows.Forms.RadioButton
        Me.tabTemplate = New System.Windows.Forms.TabPage
        Me.fraTemplateFile = New System.Windows.Forms.GroupBox
        Me.cmdBrowseForTemplate = New System.Windows.Forms.Button
        Me.txtTemplateFile = New System.Windows.Forms.TextBox
        Me.rbnUseTemplateFile = New System.Windows.Forms.RadioButton
        Me.rbnNoTemplateFile = New System.Windows.Forms.RadioButton
        Me.tabMain.SuspendLayout()
        Me.tabPreferences.SuspendLayout()
        Me.fraViewPreference.SuspendLayout()
        Me.tabTemplate.SuspendLayout()
        Me.fraTemplateFile.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(377, 184)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(128, 28)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.CausesValidation = False
        Me.cmdCancel.Location = New System.Drawing.Point(377, 218)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(128, 28)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'tabMain
        '
        Me.tabMain.Controls.Add(Me.tabPreferences)
        Me.tabMain.Controls.Add(Me.tabTemplate)
        Me.tabMain.Location = New System.Drawing.Point(12, 12)
        Me.tabMain.Name = "tabMain"
        Me.tabMain.SelectedIndex = 0
        Me.tabMain.Size = New System.Drawing.Size(497, 166)
        Me.tabMain.TabIndex = 3
        '
        'tabPreferences
        '
        Me.tabPreferences.Controls.Add(Me.fraViewPreference)
        Me.tabPreferences.Location = New System.Drawing.Point(4, 22)
        Me.tabPreferences.Name = "tabPreferences"
        Me.tabPreferences.Padding = New System.Windows.Forms.Padding(3)
        Me.tabPreferences.Size = New System.Drawing.Size(489, 140)
        Me.tabPreferences.TabIndex = 0
        Me.tabPreferences.Text = "Viewing"
        Me.tabPreferences.UseVisualStyleBackColor = True
        '
        'fraViewPreference
        '
        Me.fraViewPreference.Controls.Add(Me.txtUserViewPreference)
        Me.fraViewPreference.Controls.Add(Me.rbnViewPreferenceOther)
        Me.fraViewPreference.Controls.Add(Me.rbnViewPreferenceExcel)
        Me.fraViewPreference.Controls.Add(Me.rbnViewPreferenceWordpad)
        Me.fraViewPreference.Controls.Add(Me.rbnViewPreferenceNotepad)
        Me.fraViewPreference.Location = New System.Drawing.Point(6, 6)
        Me.fraViewPreference.Name = "fraViewPreference"
        Me.fraViewPreference.Size = New System.Drawing.Size(476, 128)
        Me.fraViewPreference.TabIndex = 1
        Me.fraViewPreference.TabStop = False
        Me.fraViewPreference.Text = "Application to use for viewing files"
        '
        'txtUserViewPreference
        '
        Me.txtUserViewPreference.Location = New System.Drawing.Point(101, 93)
        Me.txtUserViewPreference.Name = "txtUserViewPreference"
        Me.txtUserViewPreference.Size = New System.Drawing.Size(365, 20)
        Me.txtUserViewPreference.TabIndex = 4
        '
        'rbnViewPreferenceOther
        '
        Me.rbnViewPreferenceOther.AutoSize = True
        Me.rbnViewPreferenceOther.Location = New System.Drawing.Point(18, 94)
        Me.rbnViewPreferenceOther.Name = "rbnViewPreferenceOther"
        Me.rbnViewPreferenceOther.Size = New System.Drawing.Size(51, 17)
        Me.rbnViewPreferenceOther.TabIndex = 3
        Me.rbnViewPreferenceOther.TabStop = True
        Me.rbnViewPreferenceOther.Text = "Other"
        Me.rbnViewPreferenceOther.UseVisualStyleBackColor = True
        '
        'rbnViewPreferenceExcel
        '
        Me.rbnViewPreferenceExcel.AutoSize = True
        Me.rbnViewPreferenceExcel.Location = New System.Drawing.Point(18, 71)
        Me.rbnViewPreferenceExcel.Name = "rbnViewPreferenceExcel"
        Me.rbnViewPreferenceExcel.Size = New System.Drawing.Size(97, 17)
        Me.rbnViewPreferenceExcel.TabIndex = 2
        Me.rbnViewPreferenceExcel.TabStop = True
        Me.rbnViewPreferenceExcel.Text = "Microsoft Excel"
        Me.rbnViewPreferenceExcel.UseVisualStyleBackColor = True
        '
        'rbnViewPreferenceWordpad
        '
        Me.rbnViewPreferenceWordpad.AutoSize = True
        Me.rbnViewPreferenceWordpad.Location = New System.Drawing.Point(18, 48)
        Me.rbnViewPreferenceWordpad.Name = "rbnViewPreferenceWordpad"
        Me.rbnViewPreferenceWordpad.Size = New System.Drawing.Size(69, 17)
        Me.rbnViewPreferenceWordpad.TabIndex = 1
        Me.rbnViewPreferenceWordpad.TabStop = True
        Me.rbnViewPreferenceWordpad.Text = "Wordpad"
        Me.rbnViewPreferenceWordpad.UseVisualStyleBackColor = True
        '
        'rbnViewPreferenceNotepad
        '
        Me.rbnViewPreferenceNotepad.AutoSize = True
        Me.rbnViewPreferenceNotepad.Location = New System.Drawing.Point(18, 25)
        Me.rbnViewPreferenceNotepad.Name = "rbnViewPreferenceNotepad"
        Me.rbnViewPreferenceNotepad.Size = New System.Drawing.Size(66, 17)
        Me.rbnViewPreferenceNotepad.TabIndex = 0
        Me.rbnViewPreferenceNotepad.TabStop = True
        Me.rbnViewPreferenceNotepad.Text = "Notepad"
        Me.rbnViewPreferenceNotepad.UseVisualStyleBackColor = True
        '
        'tabTemplate
        '
        Me.tabTemplate.Controls.Add(Me.fraTemplateFile)
        Me.tabTemplate.Location = New System.Drawing.Point(4, 22)
        Me.tabTemplate.Name = "tabTemplate"
        Me.tabTemplate.Padding = New System.Windows.Forms.Padding(3)
        Me.tabTemplate.Size = New System.Drawing.Size(489, 140)
        Me.tabTemplate.TabIndex = 1
        Me.tabTemplate.Text = "Template"
        Me.tabTemplate.UseVisualStyleBackColor = True
        '
        'fraTemplateFile
        '
        Me.fraTemplateFile.Controls.Add(Me.cmdBrowseForTemplate)
        Me.fraTemplateFile.Controls.Add(Me.txtTemplateFile)
        Me.fraTemplateFile.Controls.Add(Me.rbnUseTemplateFile)
        Me.fraTemplateFile.Controls.Add(Me.rbnNoTemplateFile)
        Me.fraTemplateFile.Location = New System.Drawing.Point(6, 6)
        Me.fraTemplateFile.Name = "fraTemplateFile"
        Me.fraTemplateFile.Size = New System.Drawing.Size(476, 128)
        Me.fraTemplateFile.TabIndex = 2
        Me.fraTemplateFile.TabStop = False
        Me.fraTemplateFile.Text = "Template data file to use"
        '
        'cmdBrowseForTemplate
        '
        Me.cmdBrowseForTemplate.CausesValidation = False
        Me.cmdBrowseForTemplate.Location = New System.Drawing.Point(440, 71)
        Me.cmdBrowseForTemplate.Name = "cmdBrowseForTemplate"
        Me.cmdBrowseForTemplate.Size = New System.Drawing.Size(25, 20)
        Me.cmdBrowseForTemplate.TabIndex = 5
        Me.cmdBrowseForTemplate.UseVisualStyleBackColor = True
        '
        'txtTemplateFile
        '
        Me.txtTemplateFile.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtTemplateFile.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystem
        Me.txtTemplateFile.Location = New System.Drawing.Point(37, 71)
        Me.txtTemplateFile.Name = "txtTemplateFile"
        Me.txtTemplateFile.Size = New System.Drawing.Size(397, 20)
        Me.txtTemplateFile.TabIndex = 4
        '
        'rbnUseTemplateFile
        '
        Me.rbnUseTemplateFile.AutoSize = True
        Me.rbnUseTemplateFile.Location = New System.Drawing.Point(18, 48)
        Me.rbnUseTemplateFile.Name = "rbnUseTemplateFile"
        Me.rbnUseTemplateFile.Size = New System.Drawing.Size(136, 17)
        Me.rbnUseTemplateFile.TabIndex = 1
        Me.rbnUseTemplateFile.TabStop = True
        Me.rbnUseTemplateFile.Text = "Use a template data file"
        Me.rbnUseTemplateFile.UseVisualStyleBackColor = True
        '
        'rbnNoTemplateFile
        '
        Me.rbnNoTemplateFile.AutoSize = True
        Me.rbnNoTemplateFile.CausesValidation = False
        Me.rbnNoTemplateFile.Location = New System.Drawing.Point(18, 25)
        Me.rbnNoTemplateFile.Name = "rbnNoTemplateFile"
        Me.rbnNoTemplateFile.Size = New System.Drawing.Size(103, 17)
        Me.rbnNoTemplateFile.TabIndex = 0
        Me.rbnNoTemplateFile.TabStop = True
        Me.rbnNoTemplateFile.Text = "Use default data"
        Me.rbnNoTemplateFile.UseVisualStyleBackColor = True
        '
        'frmPreferences
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(518, 258)
        Me.ControlBox = False
        Me.Controls.Add(Me.tabMain)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPreferences"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Preferences"
        Me.tabMain.ResumeLayout(False)
        Me.tabPreferences.ResumeLayout(False)
        Me.fraViewPreference.ResumeLayout(False)
        Me.fraViewPreference.PerformLayout()
        Me.tabTemplate.ResumeLayout(False)
        Me.fraTemplateFile.ResumeLayout(False)
        Me.fraTemplateFile.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents tabMain As System.Windows.Forms.TabControl
    Friend WithEvents tabPreferences As System.Windows.Forms.TabPage
    Friend WithEvents fraViewPreference As System.Windows.Forms.GroupBox
    Friend WithEvents txtUserViewPreference As System.Windows.Forms.TextBox
    Friend WithEvents rbnViewPreferenceOther As System.Windows.Forms.RadioButton
    Friend WithEvents rbnViewPreferenceExcel As System.Windows.Forms.RadioButton
    Friend WithEvents rbnViewPreferenceWordpad As System.Windows.Forms.RadioButton
    Friend WithEvents rbnViewPreferenceNotepad As System.Windows.Forms.RadioButton
    Friend WithEvents tabTemplate As System.Windows.Forms.TabPage
    Friend WithEvents fraTemplateFile As System.Windows.Forms.GroupBox
    Friend WithEvents txtTemplateFile As System.Windows.Forms.TextBox
    Friend WithEvents rbnUseTemplateFile As System.Windows.Forms.RadioButton
    Friend WithEvents rbnNoTemplateFile As System.Windows.Forms.RadioButton
    Friend WithEvents cmdBrowseForTemplate As System.Windows.Forms.Button
End Class
