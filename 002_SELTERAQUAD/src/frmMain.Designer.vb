<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.statusStripHelpline = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabelHelpline = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabelMinCaption = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabelMin = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabelMaxCaption = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabelMax = New System.Windows.Forms.ToolStripStatusLabel()
        Me.imglstTreeViewIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.timerHelpline = New System.Windows.Forms.Timer(Me.components)
        Me.SplitOKCancel = New System.Windows.Forms.SplitContainer()
        Me.SplitMain = New System.Windows.Forms.SplitContainer()
        Me.treeView = New System.Windows.Forms.TreeView()
        Me.SplitRHS = New System.Windows.Forms.SplitContainer()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.statusStripHelpline.SuspendLayout()
        CType(Me.SplitOKCancel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitOKCancel.Panel1.SuspendLayout()
        Me.SplitOKCancel.Panel2.SuspendLayout()
        Me.SplitOKCancel.SuspendLayout()
        CType(Me.SplitMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitMain.Panel1.SuspendLayout()
        Me.SplitMain.Panel2.SuspendLayout()
        Me.SplitMain.SuspendLayout()
        CType(Me.SplitRHS, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitRHS.SuspendLayout()
        Me.SuspendLayout()
        '
        'statusStripHelpline
        '
        Me.statusStripHelpline.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabelHelpline, Me.ToolStripStatusLabelMinCaption, Me.ToolStripStatusLabelMin, Me.ToolStripStatusLabelMaxCaption, Me.ToolStripStatusLabelMax})
        Me.statusStripHelpline.Location = New System.Drawing.Point(0, 446)
        Me.statusStripHelpline.Name = "statusStripHelpline"
        Me.statusStripHelpline.Size = New System.Drawing.Size(689, 22)
        Me.statusStripHelpline.TabIndex = 1
        Me.statusStripHelpline.Text = "StatusStrip1"
        '
        'ToolStripStatusLabelHelpline
        '
        Me.ToolStripStatusLabelHelpline.AutoSize = False
        Me.ToolStripStatusLabelHelpline.AutoToolTip = True
        Me.ToolStripStatusLabelHelpline.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.ToolStripStatusLabelHelpline.BorderStyle = System.Windows.Forms.Border3DStyle.Sunken
        Me.ToolStripStatusLabelHelpline.Name = "ToolStripStatusLabelHelpline"
        Me.ToolStripStatusLabelHelpline.Size = New System.Drawing.Size(531, 17)
        Me.ToolStripStatusLabelHelpline.Spring = True
        Me.ToolStripStatusLabelHelpline.Text = "(helpline)"
        Me.ToolStripStatusLabelHelpline.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ToolStripStatusLabelMinCaption
        '
        Me.ToolStripStatusLabelMinCaption.Name = "ToolStripStatusLabelMinCaption"
        Me.ToolStripStatusLabelMinCaption.Size = New System.Drawing.Size(31, 17)
        Me.ToolStripStatusLabelMinCaption.Text = "Min:"
        '
        'ToolStripStatusLabelMin
        '
        Me.ToolStripStatusLabelMin.AutoSize = False
        Me.ToolStripStatusLabelMin.AutoToolTip = True
        Me.ToolStripStatusLabelMin.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.ToolStripStatusLabelMin.BorderStyle = System.Windows.Forms.Border3DStyle.Sunken
        Me.ToolStripStatusLabelMin.Name = "ToolStripStatusLabelMin"
        Me.ToolStripStatusLabelMin.Size = New System.Drawing.Size(80, 17)
        Me.ToolStripStatusLabelMin.Text = "(Min)"
        '
        'ToolStripStatusLabelMaxCaption
        '
        Me.ToolStripStatusLabelMaxCaption.Name = "ToolStripStatusLabelMaxCaption"
        Me.ToolStripStatusLabelMaxCaption.Size = New System.Drawing.Size(32, 17)
        Me.ToolStripStatusLabelMaxCaption.Text = "Max:"
        '
        'ToolStripStatusLabelMax
        '
        Me.ToolStripStatusLabelMax.AutoSize = False
        Me.ToolStripStatusLabelMax.AutoToolTip = True
        Me.ToolStripStatusLabelMax.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.ToolStripStatusLabelMax.BorderStyle = System.Windows.Forms.Border3DStyle.Sunken
        Me.ToolStripStatusLabelMax.Name = "ToolStripStatusLabelMax"
        Me.ToolStripStatusLabelMax.Size = New System.Drawing.Size(80, 17)
        Me.ToolStripStatusLabelMax.Text = "(Max)"
        '
        'imglstTreeViewIcons
        '
        Me.imglstTreeViewIcons.ImageStream = CType(resources.GetObject("imglstTreeViewIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imglstTreeViewIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.imglstTreeViewIcons.Images.SetKeyName(0, "Folder")
        Me.imglstTreeViewIcons.Images.SetKeyName(1, "SelectedSection.png")
        Me.imglstTreeViewIcons.Images.SetKeyName(2, "UnselectedSection.png")
        Me.imglstTreeViewIcons.Images.SetKeyName(3, "SelectedRepeatingSectionOverview.png")
        Me.imglstTreeViewIcons.Images.SetKeyName(4, "UnselectedRepeatingSectionOverview.png")
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(689, 24)
        Me.MenuStrip1.TabIndex = 6
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'timerHelpline
        '
        Me.timerHelpline.Enabled = True
        '
        'SplitOKCancel
        '
        Me.SplitOKCancel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitOKCancel.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitOKCancel.IsSplitterFixed = True
        Me.SplitOKCancel.Location = New System.Drawing.Point(0, 24)
        Me.SplitOKCancel.Name = "SplitOKCancel"
        Me.SplitOKCancel.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitOKCancel.Panel1
        '
        Me.SplitOKCancel.Panel1.Controls.Add(Me.SplitMain)
        '
        'SplitOKCancel.Panel2
        '
        Me.SplitOKCancel.Panel2.Controls.Add(Me.cmdCancel)
        Me.SplitOKCancel.Panel2.Controls.Add(Me.cmdOK)
        Me.SplitOKCancel.Size = New System.Drawing.Size(689, 422)
        Me.SplitOKCancel.SplitterDistance = 374
        Me.SplitOKCancel.TabIndex = 7
        '
        'SplitMain
        '
        Me.SplitMain.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SplitMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitMain.Location = New System.Drawing.Point(0, 0)
        Me.SplitMain.Name = "SplitMain"
        '
        'SplitMain.Panel1
        '
        Me.SplitMain.Panel1.Controls.Add(Me.treeView)
        '
        'SplitMain.Panel2
        '
        Me.SplitMain.Panel2.Controls.Add(Me.SplitRHS)
        Me.SplitMain.Size = New System.Drawing.Size(689, 374)
        Me.SplitMain.SplitterDistance = 228
        Me.SplitMain.TabIndex = 8
        '
        'treeView
        '
        Me.treeView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.treeView.ImageIndex = 0
        Me.treeView.ImageList = Me.imglstTreeViewIcons
        Me.treeView.Location = New System.Drawing.Point(0, 0)
        Me.treeView.Name = "treeView"
        Me.treeView.SelectedImageIndex = 0
        Me.treeView.Size = New System.Drawing.Size(226, 372)
        Me.treeView.TabIndex = 9
        Me.treeView.Tag = ""
        '
        'SplitRHS
        '
        Me.SplitRHS.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitRHS.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitRHS.IsSplitterFixed = True
        Me.SplitRHS.Location = New System.Drawing.Point(0, 0)
        Me.SplitRHS.Margin = New System.Windows.Forms.Padding(1)
        Me.SplitRHS.Name = "SplitRHS"
        Me.SplitRHS.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitRHS.Panel1
        '
        Me.SplitRHS.Panel1.BackColor = System.Drawing.SystemColors.ControlDark
        Me.SplitRHS.Panel1MinSize = 0
        Me.SplitRHS.Size = New System.Drawing.Size(455, 372)
        Me.SplitRHS.SplitterDistance = 35
        Me.SplitRHS.SplitterWidth = 1
        Me.SplitRHS.TabIndex = 0
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.CausesValidation = False
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(549, 7)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(128, 28)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(415, 7)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(128, 28)
        Me.cmdOK.TabIndex = 2
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(689, 468)
        Me.Controls.Add(Me.SplitOKCancel)
        Me.Controls.Add(Me.statusStripHelpline)
        Me.Controls.Add(Me.MenuStrip1)
        Me.DoubleBuffered = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MinimumSize = New System.Drawing.Size(350, 250)
        Me.Name = "frmMain"
        Me.Text = "Form1"
        Me.statusStripHelpline.ResumeLayout(False)
        Me.statusStripHelpline.PerformLayout()
        Me.SplitOKCancel.Panel1.ResumeLayout(False)
        Me.SplitOKCancel.Panel2.ResumeLayout(False)
        CType(Me.SplitOKCancel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitOKCancel.ResumeLayout(False)
        Me.SplitMain.Panel1.ResumeLayout(False)
        Me.SplitMain.Panel2.ResumeLayout(False)
        CType(Me.SplitMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitMain.ResumeLayout(False)
        CType(Me.SplitRHS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitRHS.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents statusStripHelpline As System.Windows.Forms.StatusStrip
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents imglstTreeViewIcons As System.Windows.Forms.ImageList
    Friend WithEvents ToolStripStatusLabelHelpline As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabelMinCaption As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabelMin As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabelMaxCaption As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabelMax As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents timerHelpline As System.Windows.Forms.Timer
    Friend WithEvents SplitOKCancel As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitMain As System.Windows.Forms.SplitContainer
    Friend WithEvents treeView As System.Windows.Forms.TreeView
    Friend WithEvents SplitRHS As System.Windows.Forms.SplitContainer
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button

End Class
