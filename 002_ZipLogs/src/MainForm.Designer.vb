<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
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
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.btnMakeZip = New System.Windows.Forms.Button()
        Me.cbIncludeSW = New System.Windows.Forms.CheckBox()
        Me.cbIncludeFW = New System.Windows.Forms.CheckBox()
        Me.gbZip = New System.Windows.Forms.GroupBox()
        Me.cbIncludeSROMs = New System.Windows.Forms.CheckBox()
        Me.btnExploreToFile = New System.Windows.Forms.Button()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZipLogsHelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.bwMakeZip = New System.ComponentModel.BackgroundWorker()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.status_Label = New System.Windows.Forms.ToolStripStatusLabel()
        Me.bg_SROM = New System.ComponentModel.BackgroundWorker()
        Me.cbSelectSystem = New System.Windows.Forms.ComboBox()
        Me.lblSelectSystem = New System.Windows.Forms.Label()
        Me.gbZip.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblDescription
        '
        Me.lblDescription.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblDescription.Location = New System.Drawing.Point(14, 37)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(247, 47)
        Me.lblDescription.TabIndex = 1
        Me.lblDescription.Text = "Collect DynaCool log files into a zip archive to send to PelroZo service."
        '
        'btnMakeZip
        '
        Me.btnMakeZip.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnMakeZip.Enabled = False
        Me.btnMakeZip.Location = New System.Drawing.Point(12, 192)
        Me.btnMakeZip.Name = "btnMakeZip"
        Me.btnMakeZip.Size = New System.Drawing.Size(90, 23)
        Me.btnMakeZip.TabIndex = 2
        Me.btnMakeZip.Text = "Zip Logs"
        Me.btnMakeZip.UseVisualStyleBackColor = True
        '
        'cbIncludeSW
        '
        Me.cbIncludeSW.AutoSize = True
        Me.cbIncludeSW.Checked = True
        Me.cbIncludeSW.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbIncludeSW.Location = New System.Drawing.Point(6, 41)
        Me.cbIncludeSW.Name = "cbIncludeSW"
        Me.cbIncludeSW.Size = New System.Drawing.Size(149, 17)
        Me.cbIncludeSW.TabIndex = 3
        Me.cbIncludeSW.Text = "Include Software Versions"
        Me.cbIncludeSW.UseVisualStyleBackColor = True
        '
        'cbIncludeFW
        '
        Me.cbIncludeFW.AutoSize = True
        Me.cbIncludeFW.Checked = True
        Me.cbIncludeFW.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbIncludeFW.Location = New System.Drawing.Point(6, 64)
        Me.cbIncludeFW.Name = "cbIncludeFW"
        Me.cbIncludeFW.Size = New System.Drawing.Size(149, 17)
        Me.cbIncludeFW.TabIndex = 4
        Me.cbIncludeFW.Text = "Include Firmware Versions"
        Me.cbIncludeFW.UseVisualStyleBackColor = True
        '
        'gbZip
        '
        Me.gbZip.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.gbZip.Controls.Add(Me.cbIncludeSROMs)
        Me.gbZip.Controls.Add(Me.cbIncludeSW)
        Me.gbZip.Controls.Add(Me.cbIncludeFW)
        Me.gbZip.Enabled = False
        Me.gbZip.Location = New System.Drawing.Point(11, 87)
        Me.gbZip.Name = "gbZip"
        Me.gbZip.Size = New System.Drawing.Size(267, 94)
        Me.gbZip.TabIndex = 5
        Me.gbZip.TabStop = False
        '
        'cbIncludeSROMs
        '
        Me.cbIncludeSROMs.AutoSize = True
        Me.cbIncludeSROMs.Checked = True
        Me.cbIncludeSROMs.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbIncludeSROMs.Location = New System.Drawing.Point(6, 18)
        Me.cbIncludeSROMs.Name = "cbIncludeSROMs"
        Me.cbIncludeSROMs.Size = New System.Drawing.Size(215, 17)
        Me.cbIncludeSROMs.TabIndex = 5
        Me.cbIncludeSROMs.Text = "Include Module Information and SROMs"
        Me.cbIncludeSROMs.UseVisualStyleBackColor = True
        '
        'btnExploreToFile
        '
        Me.btnExploreToFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnExploreToFile.Enabled = False
        Me.btnExploreToFile.Location = New System.Drawing.Point(151, 192)
        Me.btnExploreToFile.Name = "btnExploreToFile"
        Me.btnExploreToFile.Size = New System.Drawing.Size(127, 23)
        Me.btnExploreToFile.TabIndex = 7
        Me.btnExploreToFile.Text = "Browse To Output File"
        Me.btnExploreToFile.UseVisualStyleBackColor = True
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(290, 24)
        Me.MenuStrip1.TabIndex = 8
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ZipLogsHelpToolStripMenuItem, Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'ZipLogsHelpToolStripMenuItem
        '
        Me.ZipLogsHelpToolStripMenuItem.Name = "ZipLogsHelpToolStripMenuItem"
        Me.ZipLogsHelpToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.ZipLogsHelpToolStripMenuItem.Text = "Zip Logs Help..."
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.AboutToolStripMenuItem.Text = "About..."
        '
        'bwMakeZip
        '
        Me.bwMakeZip.WorkerReportsProgress = True
        Me.bwMakeZip.WorkerSupportsCancellation = True
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.status_Label})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 246)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.ShowItemToolTips = True
        Me.StatusStrip1.Size = New System.Drawing.Size(290, 22)
        Me.StatusStrip1.SizingGrip = False
        Me.StatusStrip1.TabIndex = 9
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'status_Label
        '
        Me.status_Label.Name = "status_Label"
        Me.status_Label.Size = New System.Drawing.Size(0, 17)
        Me.status_Label.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'bg_SROM
        '
        Me.bg_SROM.WorkerReportsProgress = True
        Me.bg_SROM.WorkerSupportsCancellation = True
        '
        'cbSelectSystem
        '
        Me.cbSelectSystem.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbSelectSystem.FormattingEnabled = True
        Me.cbSelectSystem.Location = New System.Drawing.Point(95, 34)
        Me.cbSelectSystem.Name = "cbSelectSystem"
        Me.cbSelectSystem.Size = New System.Drawing.Size(119, 21)
        Me.cbSelectSystem.TabIndex = 10
        Me.cbSelectSystem.Visible = False
        '
        'lblSelectSystem
        '
        Me.lblSelectSystem.AutoSize = True
        Me.lblSelectSystem.Location = New System.Drawing.Point(12, 38)
        Me.lblSelectSystem.Name = "lblSelectSystem"
        Me.lblSelectSystem.Size = New System.Drawing.Size(77, 13)
        Me.lblSelectSystem.TabIndex = 11
        Me.lblSelectSystem.Text = "Select System:"
        Me.lblSelectSystem.Visible = False
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(290, 268)
        Me.Controls.Add(Me.lblSelectSystem)
        Me.Controls.Add(Me.cbSelectSystem)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.btnMakeZip)
        Me.Controls.Add(Me.btnExploreToFile)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.gbZip)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "MainForm"
        Me.Text = "Zip Logs"
        Me.gbZip.ResumeLayout(False)
        Me.gbZip.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents btnMakeZip As System.Windows.Forms.Button
    Friend WithEvents cbIncludeSW As System.Windows.Forms.CheckBox
    Friend WithEvents cbIncludeFW As System.Windows.Forms.CheckBox
    Friend WithEvents gbZip As System.Windows.Forms.GroupBox
    Friend WithEvents btnExploreToFile As System.Windows.Forms.Button
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ZipLogsHelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bwMakeZip As System.ComponentModel.BackgroundWorker
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents status_Label As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents bg_SROM As System.ComponentModel.BackgroundWorker
    Friend WithEvents cbIncludeSROMs As System.Windows.Forms.CheckBox
    Friend WithEvents cbSelectSystem As System.Windows.Forms.ComboBox
    Friend WithEvents lblSelectSystem As System.Windows.Forms.Label
End Class
