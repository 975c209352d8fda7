<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SetupDialogForm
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
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.lblDriverInfo = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.cmbPulseGuide = New System.Windows.Forms.ComboBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.btnAdvanced = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.lbPort = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.cmbSettleTime = New System.Windows.Forms.ComboBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.cmbPollingRate = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.cmbSecOffset = New System.Windows.Forms.ComboBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.chUpdateTime = New System.Windows.Forms.CheckBox
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.cmbAutomatedTracking = New System.Windows.Forms.ComboBox
        Me.lblAutomatedTracking = New System.Windows.Forms.Label
        Me.chkAutoUnPark = New System.Windows.Forms.CheckBox
        Me.cmbTrackingRate = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.PictureBox1.Image = My.Resources.Resources.ASCOM
        Me.PictureBox1.Location = New System.Drawing.Point(280, 9)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(48, 56)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 2
        Me.PictureBox1.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.Color.LightGray
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(284, 378)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(66, 24)
        Me.cmdCancel.TabIndex = 10
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.Color.LightGray
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(212, 377)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(66, 24)
        Me.cmdOK.TabIndex = 8
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'lblDriverInfo
        '
        Me.lblDriverInfo.BackColor = System.Drawing.Color.Black
        Me.lblDriverInfo.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDriverInfo.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDriverInfo.ForeColor = System.Drawing.Color.White
        Me.lblDriverInfo.Location = New System.Drawing.Point(12, 423)
        Me.lblDriverInfo.Name = "lblDriverInfo"
        Me.lblDriverInfo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDriverInfo.Size = New System.Drawing.Size(313, 18)
        Me.lblDriverInfo.TabIndex = 12
        Me.lblDriverInfo.Text = "<run time version>"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(134, 222)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(151, 13)
        Me.Label5.TabIndex = 13
        Me.Label5.Text = "Minimum Pulse Guide Duration"
        Me.Label5.Visible = False
        '
        'cmbPulseGuide
        '
        Me.cmbPulseGuide.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPulseGuide.FormattingEnabled = True
        Me.cmbPulseGuide.Items.AddRange(New Object() {"0", "10", "20", "30", "40", "50", "60", "70", "80", "90", "100", "110", "120", "130", "140", "150", "160", "170", "180", "190", "200", "210", "220", "230", "240", "250", "260", "270", "280", "290", "300"})
        Me.cmbPulseGuide.Location = New System.Drawing.Point(292, 420)
        Me.cmbPulseGuide.Name = "cmbPulseGuide"
        Me.cmbPulseGuide.Size = New System.Drawing.Size(62, 21)
        Me.cmbPulseGuide.TabIndex = 14
        Me.cmbPulseGuide.Visible = False
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(365, 216)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(32, 13)
        Me.Label6.TabIndex = 15
        Me.Label6.Text = "msec"
        Me.Label6.Visible = False
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(240, 94)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(49, 13)
        Me.Label10.TabIndex = 21
        Me.Label10.Text = "Seconds"
        '
        'btnAdvanced
        '
        Me.btnAdvanced.BackColor = System.Drawing.Color.LightGray
        Me.btnAdvanced.Location = New System.Drawing.Point(12, 377)
        Me.btnAdvanced.Name = "btnAdvanced"
        Me.btnAdvanced.Size = New System.Drawing.Size(194, 24)
        Me.btnAdvanced.TabIndex = 25
        Me.btnAdvanced.Text = "Show Advanced Setup"
        Me.btnAdvanced.UseVisualStyleBackColor = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lbPort)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.PictureBox1)
        Me.GroupBox1.ForeColor = System.Drawing.Color.White
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(333, 68)
        Me.GroupBox1.TabIndex = 26
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Communications"
        '
        'lbPort
        '
        Me.lbPort.BackColor = System.Drawing.SystemColors.Window
        Me.lbPort.Cursor = System.Windows.Forms.Cursors.Default
        Me.lbPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.lbPort.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbPort.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lbPort.Items.AddRange(New Object() {"COM 1", "COM 2", "COM 3", "COM 4", "COM 5", "COM 6", "COM 7", "COM 8", "COM 9", "COM 10", "COM 11", "COM 12", "COM 13", "COM 14", "COM 15", "COM 16", "COM 17", "COM 18", "COM 19", "COM 20", "COM 21", "COM 22", "COM 23", "COM 24", "COM 25", "COM 26", "COM 27", "COM 28", "COM 29", "COM 30"})
        Me.lbPort.Location = New System.Drawing.Point(88, 26)
        Me.lbPort.Name = "lbPort"
        Me.lbPort.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lbPort.Size = New System.Drawing.Size(63, 22)
        Me.lbPort.TabIndex = 10
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Black
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(22, 29)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(89, 14)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "Serial Port:"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cmbSettleTime)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.cmbPollingRate)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.cmbSecOffset)
        Me.GroupBox2.Controls.Add(Me.Label9)
        Me.GroupBox2.Controls.Add(Me.chUpdateTime)
        Me.GroupBox2.ForeColor = System.Drawing.Color.White
        Me.GroupBox2.Location = New System.Drawing.Point(12, 89)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(333, 155)
        Me.GroupBox2.TabIndex = 27
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Time Management"
        '
        'cmbSettleTime
        '
        Me.cmbSettleTime.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSettleTime.FormattingEnabled = True
        Me.cmbSettleTime.Items.AddRange(New Object() {"0", "5", "10", "15", "20"})
        Me.cmbSettleTime.Location = New System.Drawing.Point(120, 118)
        Me.cmbSettleTime.Name = "cmbSettleTime"
        Me.cmbSettleTime.Size = New System.Drawing.Size(99, 21)
        Me.cmbSettleTime.TabIndex = 29
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(15, 121)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(80, 13)
        Me.Label4.TabIndex = 28
        Me.Label4.Text = "Settle Time (s) :"
        '
        'cmbPollingRate
        '
        Me.cmbPollingRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPollingRate.FormattingEnabled = True
        Me.cmbPollingRate.Items.AddRange(New Object() {"Slow", "Normal", "Fast"})
        Me.cmbPollingRate.Location = New System.Drawing.Point(120, 91)
        Me.cmbPollingRate.Name = "cmbPollingRate"
        Me.cmbPollingRate.Size = New System.Drawing.Size(100, 21)
        Me.cmbPollingRate.TabIndex = 27
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(15, 94)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(70, 13)
        Me.Label3.TabIndex = 26
        Me.Label3.Text = "Polling Rate :"
        '
        'cmbSecOffset
        '
        Me.cmbSecOffset.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSecOffset.FormattingEnabled = True
        Me.cmbSecOffset.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "-1", "-2", "-3", "-4", "-5", "-6", "-7", "-8", "-9", "-10"})
        Me.cmbSecOffset.Location = New System.Drawing.Point(159, 62)
        Me.cmbSecOffset.Name = "cmbSecOffset"
        Me.cmbSecOffset.Size = New System.Drawing.Size(61, 21)
        Me.cmbSecOffset.TabIndex = 25
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(15, 65)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(138, 13)
        Me.Label9.TabIndex = 24
        Me.Label9.Text = "LST Seconds Time Offset : "
        '
        'chUpdateTime
        '
        Me.chUpdateTime.AutoSize = True
        Me.chUpdateTime.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chUpdateTime.Checked = True
        Me.chUpdateTime.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chUpdateTime.Location = New System.Drawing.Point(15, 31)
        Me.chUpdateTime.Name = "chUpdateTime"
        Me.chUpdateTime.Size = New System.Drawing.Size(271, 17)
        Me.chUpdateTime.TabIndex = 23
        Me.chUpdateTime.Text = "Update Pulsar with Computer Time (UT) on Connect"
        Me.chUpdateTime.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.cmbAutomatedTracking)
        Me.GroupBox3.Controls.Add(Me.lblAutomatedTracking)
        Me.GroupBox3.Controls.Add(Me.chkAutoUnPark)
        Me.GroupBox3.Controls.Add(Me.cmbTrackingRate)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.ForeColor = System.Drawing.Color.White
        Me.GroupBox3.Location = New System.Drawing.Point(12, 250)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(333, 121)
        Me.GroupBox3.TabIndex = 28
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Tracking && Parking"
        '
        'cmbAutomatedTracking
        '
        Me.cmbAutomatedTracking.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAutomatedTracking.FormattingEnabled = True
        Me.cmbAutomatedTracking.Items.AddRange(New Object() {"Do Nothing", "Stop Tracking on Disconnect", ""})
        Me.cmbAutomatedTracking.Location = New System.Drawing.Point(146, 83)
        Me.cmbAutomatedTracking.Name = "cmbAutomatedTracking"
        Me.cmbAutomatedTracking.Size = New System.Drawing.Size(167, 21)
        Me.cmbAutomatedTracking.TabIndex = 29
        '
        'lblAutomatedTracking
        '
        Me.lblAutomatedTracking.AutoSize = True
        Me.lblAutomatedTracking.Location = New System.Drawing.Point(22, 88)
        Me.lblAutomatedTracking.Name = "lblAutomatedTracking"
        Me.lblAutomatedTracking.Size = New System.Drawing.Size(103, 13)
        Me.lblAutomatedTracking.TabIndex = 28
        Me.lblAutomatedTracking.Text = "Automated Tracking"
        '
        'chkAutoUnPark
        '
        Me.chkAutoUnPark.AutoSize = True
        Me.chkAutoUnPark.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkAutoUnPark.Checked = True
        Me.chkAutoUnPark.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAutoUnPark.Location = New System.Drawing.Point(23, 28)
        Me.chkAutoUnPark.Name = "chkAutoUnPark"
        Me.chkAutoUnPark.Size = New System.Drawing.Size(190, 17)
        Me.chkAutoUnPark.TabIndex = 27
        Me.chkAutoUnPark.Text = "Auto UnPark if Parked on Connect"
        Me.chkAutoUnPark.UseVisualStyleBackColor = True
        '
        'cmbTrackingRate
        '
        Me.cmbTrackingRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTrackingRate.FormattingEnabled = True
        Me.cmbTrackingRate.Items.AddRange(New Object() {"Sidereal Rate", "Lunar Rate", "Solar Rate", "User Rate 1", "User Rate 2", "User Rate 3"})
        Me.cmbTrackingRate.Location = New System.Drawing.Point(146, 54)
        Me.cmbTrackingRate.Name = "cmbTrackingRate"
        Me.cmbTrackingRate.Size = New System.Drawing.Size(167, 21)
        Me.cmbTrackingRate.TabIndex = 26
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(22, 57)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(118, 13)
        Me.Label2.TabIndex = 25
        Me.Label2.Text = "Default Tracking Rate :"
        '
        'SetupDialogForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(362, 450)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnAdvanced)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.cmbPulseGuide)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.lblDriverInfo)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SetupDialogForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Pulsar Setup"
        Me.TopMost = True
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Public WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents lblDriverInfo As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmbPulseGuide As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents btnAdvanced As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Public WithEvents lbPort As System.Windows.Forms.ComboBox
    Public WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbSecOffset As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents chUpdateTime As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbTrackingRate As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbPollingRate As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmbSettleTime As System.Windows.Forms.ComboBox
    Friend WithEvents chkAutoUnPark As System.Windows.Forms.CheckBox
    Friend WithEvents cmbAutomatedTracking As System.Windows.Forms.ComboBox
    Friend WithEvents lblAutomatedTracking As System.Windows.Forms.Label

End Class
