<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Calibration
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    Public WithEvents lblModel As System.Windows.Forms.Label
    Public WithEvents _mnuCom_1 As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents _mnuCom_2 As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents _mnuCom_3 As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents _mnuCom_4 As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuCalibratorCommPort As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuLocalIP As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuInfo As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuSetup As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents MainMenu1 As System.Windows.Forms.MenuStrip

    'Required by the Visual Basic Form Designer
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblModel = New System.Windows.Forms.Label()
        Me._mnuCom_1 = New System.Windows.Forms.ToolStripMenuItem()
        Me._mnuCom_2 = New System.Windows.Forms.ToolStripMenuItem()
        Me._mnuCom_3 = New System.Windows.Forms.ToolStripMenuItem()
        Me._mnuCom_4 = New System.Windows.Forms.ToolStripMenuItem()
        Me.MainMenu1 = New System.Windows.Forms.MenuStrip()
        Me.mnuSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCalibratorCommPort = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocalIP = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuInfo = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnProgramDFU = New System.Windows.Forms.Button()
        Me.Label33 = New System.Windows.Forms.Label()
        Me.Combo2 = New System.Windows.Forms.ComboBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.MainMenu1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblModel
        '
        Me.lblModel.AutoSize = True
        Me.lblModel.BackColor = System.Drawing.SystemColors.Control
        Me.lblModel.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblModel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblModel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblModel.Location = New System.Drawing.Point(18, 69)
        Me.lblModel.Name = "lblModel"
        Me.lblModel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblModel.Size = New System.Drawing.Size(75, 14)
        Me.lblModel.TabIndex = 15
        Me.lblModel.Text = "Model Number"
        Me.lblModel.Visible = False
        '
        '_mnuCom_1
        '
        Me._mnuCom_1.Checked = True
        Me._mnuCom_1.CheckState = System.Windows.Forms.CheckState.Checked
        Me._mnuCom_1.Name = "_mnuCom_1"
        Me._mnuCom_1.Size = New System.Drawing.Size(106, 22)
        Me._mnuCom_1.Text = "Com&1"
        '
        '_mnuCom_2
        '
        Me._mnuCom_2.Name = "_mnuCom_2"
        Me._mnuCom_2.Size = New System.Drawing.Size(106, 22)
        Me._mnuCom_2.Text = "Com&2"
        '
        '_mnuCom_3
        '
        Me._mnuCom_3.Name = "_mnuCom_3"
        Me._mnuCom_3.Size = New System.Drawing.Size(106, 22)
        Me._mnuCom_3.Text = "Com&3"
        '
        '_mnuCom_4
        '
        Me._mnuCom_4.Name = "_mnuCom_4"
        Me._mnuCom_4.Size = New System.Drawing.Size(106, 22)
        Me._mnuCom_4.Text = "Com&4"
        '
        'MainMenu1
        '
        Me.MainMenu1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSetup})
        Me.MainMenu1.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu1.Name = "MainMenu1"
        Me.MainMenu1.Size = New System.Drawing.Size(425, 24)
        Me.MainMenu1.TabIndex = 100
        '
        'mnuSetup
        '
        Me.mnuSetup.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCalibratorCommPort, Me.mnuLocalIP, Me.mnuInfo})
        Me.mnuSetup.Name = "mnuSetup"
        Me.mnuSetup.Size = New System.Drawing.Size(49, 20)
        Me.mnuSetup.Text = "&Setup"
        Me.mnuSetup.Visible = False
        '
        'mnuCalibratorCommPort
        '
        Me.mnuCalibratorCommPort.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me._mnuCom_1, Me._mnuCom_2, Me._mnuCom_3, Me._mnuCom_4})
        Me.mnuCalibratorCommPort.Name = "mnuCalibratorCommPort"
        Me.mnuCalibratorCommPort.Size = New System.Drawing.Size(191, 22)
        Me.mnuCalibratorCommPort.Text = "Calibrator Comm &Port"
        '
        'mnuLocalIP
        '
        Me.mnuLocalIP.Name = "mnuLocalIP"
        Me.mnuLocalIP.Size = New System.Drawing.Size(191, 22)
        Me.mnuLocalIP.Text = "Local IP"
        '
        'mnuInfo
        '
        Me.mnuInfo.Name = "mnuInfo"
        Me.mnuInfo.Size = New System.Drawing.Size(191, 22)
        Me.mnuInfo.Text = "Session Info"
        '
        'btnProgramDFU
        '
        Me.btnProgramDFU.Location = New System.Drawing.Point(12, 12)
        Me.btnProgramDFU.Name = "btnProgramDFU"
        Me.btnProgramDFU.Size = New System.Drawing.Size(81, 39)
        Me.btnProgramDFU.TabIndex = 135
        Me.btnProgramDFU.Text = "Update Firmware"
        Me.btnProgramDFU.UseVisualStyleBackColor = True
        '
        'Label33
        '
        Me.Label33.BackColor = System.Drawing.SystemColors.Control
        Me.Label33.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label33.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label33.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label33.Location = New System.Drawing.Point(132, 49)
        Me.Label33.Name = "Label33"
        Me.Label33.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label33.Size = New System.Drawing.Size(41, 17)
        Me.Label33.TabIndex = 79
        Me.Label33.Text = "Status:"
        '
        'Combo2
        '
        Me.Combo2.BackColor = System.Drawing.SystemColors.Window
        Me.Combo2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Combo2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.Combo2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Combo2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Combo2.Location = New System.Drawing.Point(18, 85)
        Me.Combo2.Name = "Combo2"
        Me.Combo2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Combo2.Size = New System.Drawing.Size(161, 22)
        Me.Combo2.TabIndex = 27
        Me.Combo2.Visible = False
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(174, 49)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(239, 20)
        Me.lblStatus.TabIndex = 130
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(132, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(281, 20)
        Me.Label1.TabIndex = 136
        '
        'Calibration
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(425, 106)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnProgramDFU)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.Combo2)
        Me.Controls.Add(Me.Label33)
        Me.Controls.Add(Me.lblModel)
        Me.Controls.Add(Me.MainMenu1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Location = New System.Drawing.Point(1290, 67)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Calibration"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "DI-2008 Firmware Update"
        Me.MainMenu1.ResumeLayout(False)
        Me.MainMenu1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnProgramDFU As System.Windows.Forms.Button
    Public WithEvents Label33 As System.Windows.Forms.Label
    Public WithEvents Combo2 As System.Windows.Forms.ComboBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
