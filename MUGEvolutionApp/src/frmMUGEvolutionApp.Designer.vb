<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMUGEvolutionApp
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMUGEvolutionApp))
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.nIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.mnuIdent = New System.Windows.Forms.MenuStrip()
        Me.mnuConfigure = New System.Windows.Forms.ToolStripMenuItem()
        Me.TestModeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UpdateEvolutionFirmwareToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblFP2 = New System.Windows.Forms.Label()
        Me.TimerDeviceMessage = New System.Windows.Forms.Timer(Me.components)
        Me.TimerProcess = New System.Windows.Forms.Timer(Me.components)
        Me.tssStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ssStatus = New System.Windows.Forms.StatusStrip()
        Me.ttsEvolutionStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ttsServerStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.cmsMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.pbFP2 = New System.Windows.Forms.PictureBox()
        Me.lblFP1 = New System.Windows.Forms.Label()
        Me.pbFP1 = New System.Windows.Forms.PictureBox()
        Me.mnuLogon = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIdent.SuspendLayout()
        Me.ssStatus.SuspendLayout()
        Me.cmsMenu.SuspendLayout()
        CType(Me.pbFP2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbFP1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(37, 20)
        Me.mnuExit.Text = "Exit"
        '
        'nIcon
        '
        Me.nIcon.Icon = CType(resources.GetObject("nIcon.Icon"), System.Drawing.Icon)
        Me.nIcon.Text = "PELLETO Evolution Monitor"
        Me.nIcon.Visible = True
        '
        'mnuIdent
        '
        Me.mnuIdent.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExit, Me.mnuConfigure, Me.mnuLogon})
        Me.mnuIdent.Location = New System.Drawing.Point(0, 0)
        Me.mnuIdent.Name = "mnuIdent"
        Me.mnuIdent.Size = New System.Drawing.Size(713, 24)
        Me.mnuIdent.TabIndex = 21
        Me.mnuIdent.Text = "MenuStrip1"
        '
        'mnuConfigure
        '
        Me.mnuConfigure.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TestModeToolStripMenuItem, Me.UpdateEvolutionFirmwareToolStripMenuItem})
        Me.mnuConfigure.Name = "mnuConfigure"
        Me.mnuConfigure.ShowShortcutKeys = False
        Me.mnuConfigure.Size = New System.Drawing.Size(72, 20)
        Me.mnuConfigure.Text = "Configure"
        '
        'TestModeToolStripMenuItem
        '
        Me.TestModeToolStripMenuItem.Enabled = False
        Me.TestModeToolStripMenuItem.Name = "TestModeToolStripMenuItem"
        Me.TestModeToolStripMenuItem.Size = New System.Drawing.Size(226, 22)
        Me.TestModeToolStripMenuItem.Text = "Test Mode"
        '
        'UpdateEvolutionFirmwareToolStripMenuItem
        '
        Me.UpdateEvolutionFirmwareToolStripMenuItem.Enabled = False
        Me.UpdateEvolutionFirmwareToolStripMenuItem.Name = "UpdateEvolutionFirmwareToolStripMenuItem"
        Me.UpdateEvolutionFirmwareToolStripMenuItem.Size = New System.Drawing.Size(226, 22)
        Me.UpdateEvolutionFirmwareToolStripMenuItem.Text = "Update Evolution Firmware..."
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblStatus.Location = New System.Drawing.Point(12, 33)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(526, 487)
        Me.lblStatus.TabIndex = 20
        '
        'lblFP2
        '
        Me.lblFP2.BackColor = System.Drawing.Color.Transparent
        Me.lblFP2.Location = New System.Drawing.Point(553, 507)
        Me.lblFP2.Name = "lblFP2"
        Me.lblFP2.Size = New System.Drawing.Size(147, 13)
        Me.lblFP2.TabIndex = 25
        Me.lblFP2.Text = "FP2"
        Me.lblFP2.Visible = False
        '
        'TimerProcess
        '
        Me.TimerProcess.Interval = 1000
        '
        'tssStatusLabel
        '
        Me.tssStatusLabel.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.tssStatusLabel.Name = "tssStatusLabel"
        Me.tssStatusLabel.Size = New System.Drawing.Size(43, 19)
        Me.tssStatusLabel.Text = "Status"
        '
        'ssStatus
        '
        Me.ssStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tssStatusLabel, Me.ttsEvolutionStatus, Me.ttsServerStatus})
        Me.ssStatus.Location = New System.Drawing.Point(0, 530)
        Me.ssStatus.Name = "ssStatus"
        Me.ssStatus.Size = New System.Drawing.Size(713, 24)
        Me.ssStatus.SizingGrip = False
        Me.ssStatus.TabIndex = 22
        Me.ssStatus.Text = "Evolution Status:"
        '
        'ttsEvolutionStatus
        '
        Me.ttsEvolutionStatus.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.ttsEvolutionStatus.Name = "ttsEvolutionStatus"
        Me.ttsEvolutionStatus.Size = New System.Drawing.Size(174, 19)
        Me.ttsEvolutionStatus.Text = "Evolution Status: Disconnected"
        '
        'ttsServerStatus
        '
        Me.ttsServerStatus.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.ttsServerStatus.Name = "ttsServerStatus"
        Me.ttsServerStatus.Size = New System.Drawing.Size(156, 19)
        Me.ttsServerStatus.Text = "Server Status: Disconnected"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(103, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'ShowToolStripMenuItem
        '
        Me.ShowToolStripMenuItem.Name = "ShowToolStripMenuItem"
        Me.ShowToolStripMenuItem.Size = New System.Drawing.Size(103, 22)
        Me.ShowToolStripMenuItem.Text = "Show"
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(469, 499)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(69, 21)
        Me.btnClose.TabIndex = 19
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'cmsMenu
        '
        Me.cmsMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ShowToolStripMenuItem, Me.ExitToolStripMenuItem})
        Me.cmsMenu.Name = "cmsMenu"
        Me.cmsMenu.Size = New System.Drawing.Size(104, 48)
        '
        'pbFP2
        '
        Me.pbFP2.Location = New System.Drawing.Point(556, 279)
        Me.pbFP2.Name = "pbFP2"
        Me.pbFP2.Size = New System.Drawing.Size(144, 225)
        Me.pbFP2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pbFP2.TabIndex = 24
        Me.pbFP2.TabStop = False
        '
        'lblFP1
        '
        Me.lblFP1.BackColor = System.Drawing.Color.Transparent
        Me.lblFP1.Location = New System.Drawing.Point(553, 260)
        Me.lblFP1.Name = "lblFP1"
        Me.lblFP1.Size = New System.Drawing.Size(148, 16)
        Me.lblFP1.TabIndex = 26
        Me.lblFP1.Text = "FP1"
        Me.lblFP1.Visible = False
        '
        'pbFP1
        '
        Me.pbFP1.Location = New System.Drawing.Point(556, 32)
        Me.pbFP1.Name = "pbFP1"
        Me.pbFP1.Size = New System.Drawing.Size(144, 225)
        Me.pbFP1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pbFP1.TabIndex = 23
        Me.pbFP1.TabStop = False
        '
        'mnuLogon
        '
        Me.mnuLogon.Name = "mnuLogon"
        Me.mnuLogon.Size = New System.Drawing.Size(53, 20)
        Me.mnuLogon.Text = "Logon"
        '
        'frmMUGEvolutionApp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(713, 554)
        Me.Controls.Add(Me.mnuIdent)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.lblFP2)
        Me.Controls.Add(Me.ssStatus)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.pbFP2)
        Me.Controls.Add(Me.lblFP1)
        Me.Controls.Add(Me.pbFP1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.Name = "frmMUGEvolutionApp"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MUG Evolution Monitor"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.mnuIdent.ResumeLayout(False)
        Me.mnuIdent.PerformLayout()
        Me.ssStatus.ResumeLayout(False)
        Me.ssStatus.PerformLayout()
        Me.cmsMenu.ResumeLayout(False)
        CType(Me.pbFP2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbFP1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents nIcon As System.Windows.Forms.NotifyIcon
    Friend WithEvents mnuIdent As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuConfigure As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TestModeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lblFP2 As System.Windows.Forms.Label
    Friend WithEvents TimerDeviceMessage As System.Windows.Forms.Timer
    Friend WithEvents TimerProcess As System.Windows.Forms.Timer
    Friend WithEvents tssStatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ssStatus As System.Windows.Forms.StatusStrip
    Friend WithEvents ttsEvolutionStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ttsServerStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ShowToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents cmsMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents pbFP2 As System.Windows.Forms.PictureBox
    Friend WithEvents lblFP1 As System.Windows.Forms.Label
    Friend WithEvents pbFP1 As System.Windows.Forms.PictureBox
    Friend WithEvents UpdateEvolutionFirmwareToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLogon As System.Windows.Forms.ToolStripMenuItem

End Class
