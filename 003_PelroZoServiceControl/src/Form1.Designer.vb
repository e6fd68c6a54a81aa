<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.TemperatureLabel = New System.Windows.Forms.Label
        Me.TemperatureStopButton = New System.Windows.Forms.Button
        Me.TemperatureStartButton = New System.Windows.Forms.Button
        Me.TGroupBox = New System.Windows.Forms.GroupBox
        Me.MagnetGroupBox = New System.Windows.Forms.GroupBox
        Me.MagnetLabel = New System.Windows.Forms.Label
        Me.MagnetStartButton = New System.Windows.Forms.Button
        Me.MagnetStopButton = New System.Windows.Forms.Button
        Me.CryostatGroupBox = New System.Windows.Forms.GroupBox
        Me.CryostatLabel = New System.Windows.Forms.Label
        Me.CryostatStartButton = New System.Windows.Forms.Button
        Me.CryostatStopButton = New System.Windows.Forms.Button
        Me.StartAllButton = New System.Windows.Forms.Button
        Me.StopAllButton = New System.Windows.Forms.Button
        Me.btnMinToTray = New System.Windows.Forms.Button
        Me.lblNoServices = New System.Windows.Forms.Label
        Me.TGroupBox.SuspendLayout()
        Me.MagnetGroupBox.SuspendLayout()
        Me.CryostatGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 300
        '
        'TemperatureLabel
        '
        Me.TemperatureLabel.AutoSize = True
        Me.TemperatureLabel.Location = New System.Drawing.Point(6, 25)
        Me.TemperatureLabel.Name = "TemperatureLabel"
        Me.TemperatureLabel.Size = New System.Drawing.Size(33, 13)
        Me.TemperatureLabel.TabIndex = 5
        Me.TemperatureLabel.Text = "None"
        '
        'TemperatureStopButton
        '
        Me.TemperatureStopButton.Location = New System.Drawing.Point(87, 53)
        Me.TemperatureStopButton.Name = "TemperatureStopButton"
        Me.TemperatureStopButton.Size = New System.Drawing.Size(75, 23)
        Me.TemperatureStopButton.TabIndex = 4
        Me.TemperatureStopButton.Text = "Stop"
        Me.TemperatureStopButton.UseVisualStyleBackColor = True
        '
        'TemperatureStartButton
        '
        Me.TemperatureStartButton.Location = New System.Drawing.Point(6, 53)
        Me.TemperatureStartButton.Name = "TemperatureStartButton"
        Me.TemperatureStartButton.Size = New System.Drawing.Size(75, 23)
        Me.TemperatureStartButton.TabIndex = 3
        Me.TemperatureStartButton.Text = "Start"
        Me.TemperatureStartButton.UseVisualStyleBackColor = True
        '
        'TGroupBox
        '
        Me.TGroupBox.Controls.Add(Me.lblNoServices)
        Me.TGroupBox.Controls.Add(Me.TemperatureLabel)
        Me.TGroupBox.Controls.Add(Me.TemperatureStartButton)
        Me.TGroupBox.Controls.Add(Me.TemperatureStopButton)
        Me.TGroupBox.Location = New System.Drawing.Point(12, 12)
        Me.TGroupBox.Name = "TGroupBox"
        Me.TGroupBox.Size = New System.Drawing.Size(169, 82)
        Me.TGroupBox.TabIndex = 6
        Me.TGroupBox.TabStop = False
        Me.TGroupBox.Text = "Temperature Service"
        '
        'MagnetGroupBox
        '
        Me.MagnetGroupBox.Controls.Add(Me.MagnetLabel)
        Me.MagnetGroupBox.Controls.Add(Me.MagnetStartButton)
        Me.MagnetGroupBox.Controls.Add(Me.MagnetStopButton)
        Me.MagnetGroupBox.Location = New System.Drawing.Point(187, 12)
        Me.MagnetGroupBox.Name = "MagnetGroupBox"
        Me.MagnetGroupBox.Size = New System.Drawing.Size(169, 82)
        Me.MagnetGroupBox.TabIndex = 7
        Me.MagnetGroupBox.TabStop = False
        Me.MagnetGroupBox.Text = "Magnet Service"
        '
        'MagnetLabel
        '
        Me.MagnetLabel.AutoSize = True
        Me.MagnetLabel.Location = New System.Drawing.Point(6, 25)
        Me.MagnetLabel.Name = "MagnetLabel"
        Me.MagnetLabel.Size = New System.Drawing.Size(33, 13)
        Me.MagnetLabel.TabIndex = 5
        Me.MagnetLabel.Text = "None"
        '
        'MagnetStartButton
        '
        Me.MagnetStartButton.Location = New System.Drawing.Point(6, 53)
        Me.MagnetStartButton.Name = "MagnetStartButton"
        Me.MagnetStartButton.Size = New System.Drawing.Size(75, 23)
        Me.MagnetStartButton.TabIndex = 3
        Me.MagnetStartButton.Text = "Start"
        Me.MagnetStartButton.UseVisualStyleBackColor = True
        '
        'MagnetStopButton
        '
        Me.MagnetStopButton.Location = New System.Drawing.Point(87, 53)
        Me.MagnetStopButton.Name = "MagnetStopButton"
        Me.MagnetStopButton.Size = New System.Drawing.Size(75, 23)
        Me.MagnetStopButton.TabIndex = 4
        Me.MagnetStopButton.Text = "Stop"
        Me.MagnetStopButton.UseVisualStyleBackColor = True
        '
        'CryostatGroupBox
        '
        Me.CryostatGroupBox.Controls.Add(Me.CryostatLabel)
        Me.CryostatGroupBox.Controls.Add(Me.CryostatStartButton)
        Me.CryostatGroupBox.Controls.Add(Me.CryostatStopButton)
        Me.CryostatGroupBox.Location = New System.Drawing.Point(362, 12)
        Me.CryostatGroupBox.Name = "CryostatGroupBox"
        Me.CryostatGroupBox.Size = New System.Drawing.Size(169, 82)
        Me.CryostatGroupBox.TabIndex = 8
        Me.CryostatGroupBox.TabStop = False
        Me.CryostatGroupBox.Text = "Cryostat Service"
        '
        'CryostatLabel
        '
        Me.CryostatLabel.AutoSize = True
        Me.CryostatLabel.Location = New System.Drawing.Point(6, 25)
        Me.CryostatLabel.Name = "CryostatLabel"
        Me.CryostatLabel.Size = New System.Drawing.Size(33, 13)
        Me.CryostatLabel.TabIndex = 5
        Me.CryostatLabel.Text = "None"
        '
        'CryostatStartButton
        '
        Me.CryostatStartButton.Location = New System.Drawing.Point(6, 53)
        Me.CryostatStartButton.Name = "CryostatStartButton"
        Me.CryostatStartButton.Size = New System.Drawing.Size(75, 23)
        Me.CryostatStartButton.TabIndex = 3
        Me.CryostatStartButton.Text = "Start"
        Me.CryostatStartButton.UseVisualStyleBackColor = True
        '
        'CryostatStopButton
        '
        Me.CryostatStopButton.Location = New System.Drawing.Point(87, 53)
        Me.CryostatStopButton.Name = "CryostatStopButton"
        Me.CryostatStopButton.Size = New System.Drawing.Size(75, 23)
        Me.CryostatStopButton.TabIndex = 4
        Me.CryostatStopButton.Text = "Stop"
        Me.CryostatStopButton.UseVisualStyleBackColor = True
        '
        'StartAllButton
        '
        Me.StartAllButton.AutoSize = True
        Me.StartAllButton.Location = New System.Drawing.Point(12, 100)
        Me.StartAllButton.Name = "StartAllButton"
        Me.StartAllButton.Size = New System.Drawing.Size(108, 23)
        Me.StartAllButton.TabIndex = 9
        Me.StartAllButton.Text = "Start Both Services"
        Me.StartAllButton.UseVisualStyleBackColor = True
        '
        'StopAllButton
        '
        Me.StopAllButton.AutoSize = True
        Me.StopAllButton.Location = New System.Drawing.Point(126, 100)
        Me.StopAllButton.Name = "StopAllButton"
        Me.StopAllButton.Size = New System.Drawing.Size(108, 23)
        Me.StopAllButton.TabIndex = 10
        Me.StopAllButton.Text = "Stop Both Services"
        Me.StopAllButton.UseVisualStyleBackColor = True
        '
        'btnMinToTray
        '
        Me.btnMinToTray.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnMinToTray.AutoSize = True
        Me.btnMinToTray.Location = New System.Drawing.Point(401, 100)
        Me.btnMinToTray.Name = "btnMinToTray"
        Me.btnMinToTray.Size = New System.Drawing.Size(130, 23)
        Me.btnMinToTray.TabIndex = 11
        Me.btnMinToTray.Text = "Minimize to System Tray"
        Me.btnMinToTray.UseVisualStyleBackColor = True
        '
        'lblNoServices
        '
        Me.lblNoServices.AutoSize = True
        Me.lblNoServices.Location = New System.Drawing.Point(6, 25)
        Me.lblNoServices.Name = "lblNoServices"
        Me.lblNoServices.Size = New System.Drawing.Size(134, 13)
        Me.lblNoServices.TabIndex = 12
        Me.lblNoServices.Text = "No Services. Check ini file."
        Me.lblNoServices.Visible = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(537, 127)
        Me.Controls.Add(Me.btnMinToTray)
        Me.Controls.Add(Me.StopAllButton)
        Me.Controls.Add(Me.StartAllButton)
        Me.Controls.Add(Me.CryostatGroupBox)
        Me.Controls.Add(Me.MagnetGroupBox)
        Me.Controls.Add(Me.TGroupBox)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(553, 165)
        Me.MinimumSize = New System.Drawing.Size(553, 165)
        Me.Name = "Form1"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Dynacool Services"
        Me.TGroupBox.ResumeLayout(False)
        Me.TGroupBox.PerformLayout()
        Me.MagnetGroupBox.ResumeLayout(False)
        Me.MagnetGroupBox.PerformLayout()
        Me.CryostatGroupBox.ResumeLayout(False)
        Me.CryostatGroupBox.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents TemperatureLabel As System.Windows.Forms.Label
    Friend WithEvents TemperatureStopButton As System.Windows.Forms.Button
    Friend WithEvents TemperatureStartButton As System.Windows.Forms.Button
    Friend WithEvents TGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents MagnetGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents MagnetLabel As System.Windows.Forms.Label
    Friend WithEvents MagnetStartButton As System.Windows.Forms.Button
    Friend WithEvents MagnetStopButton As System.Windows.Forms.Button
    Friend WithEvents CryostatGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents CryostatLabel As System.Windows.Forms.Label
    Friend WithEvents CryostatStartButton As System.Windows.Forms.Button
    Friend WithEvents CryostatStopButton As System.Windows.Forms.Button
    Friend WithEvents StartAllButton As System.Windows.Forms.Button
    Friend WithEvents StopAllButton As System.Windows.Forms.Button
    Friend WithEvents btnMinToTray As System.Windows.Forms.Button
    Friend WithEvents lblNoServices As System.Windows.Forms.Label

End Class
