<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormPEC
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
        Me.btnEast = New System.Windows.Forms.Button()
        Me.btnWest = New System.Windows.Forms.Button()
        Me.btnNorth = New System.Windows.Forms.Button()
        Me.btnSouth = New System.Windows.Forms.Button()
        Me.btnAbort = New System.Windows.Forms.Button()
        Me.btnCancelRequested = New System.Windows.Forms.Button()
        Me.btnTurnPECON = New System.Windows.Forms.Button()
        Me.btnTurnPECOff = New System.Windows.Forms.Button()
        Me.lblMovement = New System.Windows.Forms.Label()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbDuration = New System.Windows.Forms.ComboBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.lblPulsarDisplay = New System.Windows.Forms.Label()
        Me.chkStartPulseGuiding = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblPECCounter = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblPECStartedAt = New System.Windows.Forms.Label()
        Me.btnStopPECRecording = New System.Windows.Forms.Button()
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.chkAutoStartPEC = New System.Windows.Forms.CheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblPECRunningFor = New System.Windows.Forms.Label()
        Me.chkStartPECTimer = New System.Windows.Forms.CheckBox()
        Me.gbManualControls = New System.Windows.Forms.GroupBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblStartIN = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cmbStartIN = New System.Windows.Forms.ComboBox()
        Me.Timer3 = New System.Windows.Forms.Timer(Me.components)
        Me.txtViewPEC = New System.Windows.Forms.TextBox()
        Me.btnCommandString = New System.Windows.Forms.Button()
        Me.btnCommandBool = New System.Windows.Forms.Button()
        Me.txtCommand = New System.Windows.Forms.TextBox()
        Me.btnCommandBlind = New System.Windows.Forms.Button()
        Me.pnlMovement = New System.Windows.Forms.Panel()
        Me.chkPulseGuide = New System.Windows.Forms.CheckBox()
        Me.lstBuffer = New System.Windows.Forms.ListBox()
        Me.gbManualControls.SuspendLayout()
        Me.pnlMovement.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnEast
        '
        Me.btnEast.BackColor = System.Drawing.Color.LightGray
        Me.btnEast.Location = New System.Drawing.Point(12, 57)
        Me.btnEast.Name = "btnEast"
        Me.btnEast.Size = New System.Drawing.Size(63, 24)
        Me.btnEast.TabIndex = 0
        Me.btnEast.TabStop = False
        Me.btnEast.Text = "East"
        Me.btnEast.UseVisualStyleBackColor = False
        '
        'btnWest
        '
        Me.btnWest.BackColor = System.Drawing.Color.LightGray
        Me.btnWest.Location = New System.Drawing.Point(150, 57)
        Me.btnWest.Name = "btnWest"
        Me.btnWest.Size = New System.Drawing.Size(63, 24)
        Me.btnWest.TabIndex = 1
        Me.btnWest.TabStop = False
        Me.btnWest.Text = "West"
        Me.btnWest.UseVisualStyleBackColor = False
        '
        'btnNorth
        '
        Me.btnNorth.BackColor = System.Drawing.Color.LightGray
        Me.btnNorth.Location = New System.Drawing.Point(81, 30)
        Me.btnNorth.Name = "btnNorth"
        Me.btnNorth.Size = New System.Drawing.Size(63, 24)
        Me.btnNorth.TabIndex = 2
        Me.btnNorth.TabStop = False
        Me.btnNorth.Text = "North"
        Me.btnNorth.UseVisualStyleBackColor = False
        '
        'btnSouth
        '
        Me.btnSouth.BackColor = System.Drawing.Color.LightGray
        Me.btnSouth.Location = New System.Drawing.Point(81, 87)
        Me.btnSouth.Name = "btnSouth"
        Me.btnSouth.Size = New System.Drawing.Size(63, 24)
        Me.btnSouth.TabIndex = 3
        Me.btnSouth.TabStop = False
        Me.btnSouth.Text = "South"
        Me.btnSouth.UseVisualStyleBackColor = False
        '
        'btnAbort
        '
        Me.btnAbort.BackColor = System.Drawing.Color.Red
        Me.btnAbort.Location = New System.Drawing.Point(81, 57)
        Me.btnAbort.Name = "btnAbort"
        Me.btnAbort.Size = New System.Drawing.Size(63, 24)
        Me.btnAbort.TabIndex = 4
        Me.btnAbort.Text = "STOP"
        Me.btnAbort.UseVisualStyleBackColor = False
        '
        'btnCancelRequested
        '
        Me.btnCancelRequested.BackColor = System.Drawing.Color.LightGray
        Me.btnCancelRequested.ForeColor = System.Drawing.Color.Black
        Me.btnCancelRequested.Location = New System.Drawing.Point(16, 61)
        Me.btnCancelRequested.Name = "btnCancelRequested"
        Me.btnCancelRequested.Size = New System.Drawing.Size(181, 24)
        Me.btnCancelRequested.TabIndex = 4
        Me.btnCancelRequested.TabStop = False
        Me.btnCancelRequested.Text = "Menu Back One Level"
        Me.btnCancelRequested.UseVisualStyleBackColor = False
        '
        'btnTurnPECON
        '
        Me.btnTurnPECON.BackColor = System.Drawing.Color.LightGray
        Me.btnTurnPECON.ForeColor = System.Drawing.Color.Black
        Me.btnTurnPECON.Location = New System.Drawing.Point(114, 30)
        Me.btnTurnPECON.Name = "btnTurnPECON"
        Me.btnTurnPECON.Size = New System.Drawing.Size(83, 25)
        Me.btnTurnPECON.TabIndex = 1
        Me.btnTurnPECON.TabStop = False
        Me.btnTurnPECON.Text = "Turn PEC On"
        Me.btnTurnPECON.UseVisualStyleBackColor = False
        '
        'btnTurnPECOff
        '
        Me.btnTurnPECOff.BackColor = System.Drawing.Color.LightGray
        Me.btnTurnPECOff.ForeColor = System.Drawing.Color.Black
        Me.btnTurnPECOff.Location = New System.Drawing.Point(16, 30)
        Me.btnTurnPECOff.Name = "btnTurnPECOff"
        Me.btnTurnPECOff.Size = New System.Drawing.Size(92, 25)
        Me.btnTurnPECOff.TabIndex = 0
        Me.btnTurnPECOff.TabStop = False
        Me.btnTurnPECOff.Text = "Turn PEC Off"
        Me.btnTurnPECOff.UseVisualStyleBackColor = False
        '
        'lblMovement
        '
        Me.lblMovement.AutoSize = True
        Me.lblMovement.ForeColor = System.Drawing.Color.White
        Me.lblMovement.Location = New System.Drawing.Point(65, 119)
        Me.lblMovement.Name = "lblMovement"
        Me.lblMovement.Size = New System.Drawing.Size(92, 13)
        Me.lblMovement.TabIndex = 6
        Me.lblMovement.Text = "Movement : None"
        '
        'lblMessage
        '
        Me.lblMessage.AutoSize = True
        Me.lblMessage.ForeColor = System.Drawing.Color.White
        Me.lblMessage.Location = New System.Drawing.Point(12, 269)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(56, 13)
        Me.lblMessage.TabIndex = 7
        Me.lblMessage.Text = "Message :"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(267, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(113, 13)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Pulse Guide Duration :"
        '
        'cmbDuration
        '
        Me.cmbDuration.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDuration.FormattingEnabled = True
        Me.cmbDuration.Items.AddRange(New Object() {"10", "20", "30", "40", "50", "60", "70", "80", "90", "100", "110", "120", "130", "140", "150", "160", "170", "180", "190", "200", "1000", "2000", "3000", "4000", "5000", "6000", "7000", "8000", "9000", "10000"})
        Me.cmbDuration.Location = New System.Drawing.Point(386, 19)
        Me.cmbDuration.Name = "cmbDuration"
        Me.cmbDuration.Size = New System.Drawing.Size(109, 21)
        Me.cmbDuration.TabIndex = 10
        Me.cmbDuration.TabStop = False
        '
        'Timer1
        '
        Me.Timer1.Interval = 600
        '
        'lblPulsarDisplay
        '
        Me.lblPulsarDisplay.AutoSize = True
        Me.lblPulsarDisplay.ForeColor = System.Drawing.Color.Yellow
        Me.lblPulsarDisplay.Location = New System.Drawing.Point(266, 128)
        Me.lblPulsarDisplay.Name = "lblPulsarDisplay"
        Me.lblPulsarDisplay.Size = New System.Drawing.Size(168, 13)
        Me.lblPulsarDisplay.TabIndex = 12
        Me.lblPulsarDisplay.Text = "Pulsar Display : PEC not running .."
        '
        'chkStartPulseGuiding
        '
        Me.chkStartPulseGuiding.AutoSize = True
        Me.chkStartPulseGuiding.ForeColor = System.Drawing.Color.White
        Me.chkStartPulseGuiding.Location = New System.Drawing.Point(386, 50)
        Me.chkStartPulseGuiding.Name = "chkStartPulseGuiding"
        Me.chkStartPulseGuiding.Size = New System.Drawing.Size(125, 17)
        Me.chkStartPulseGuiding.TabIndex = 13
        Me.chkStartPulseGuiding.Text = "Start Pulse Guiding .."
        Me.chkStartPulseGuiding.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(267, 101)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(74, 13)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "PEC Counter :"
        '
        'lblPECCounter
        '
        Me.lblPECCounter.AutoSize = True
        Me.lblPECCounter.ForeColor = System.Drawing.Color.White
        Me.lblPECCounter.Location = New System.Drawing.Point(347, 101)
        Me.lblPECCounter.Name = "lblPECCounter"
        Me.lblPECCounter.Size = New System.Drawing.Size(13, 13)
        Me.lblPECCounter.TabIndex = 16
        Me.lblPECCounter.Text = "0"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.ForeColor = System.Drawing.Color.White
        Me.Label4.Location = New System.Drawing.Point(375, 101)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(83, 13)
        Me.Label4.TabIndex = 17
        Me.Label4.Text = "PEC Started at :"
        '
        'lblPECStartedAt
        '
        Me.lblPECStartedAt.AutoSize = True
        Me.lblPECStartedAt.ForeColor = System.Drawing.Color.White
        Me.lblPECStartedAt.Location = New System.Drawing.Point(461, 101)
        Me.lblPECStartedAt.Name = "lblPECStartedAt"
        Me.lblPECStartedAt.Size = New System.Drawing.Size(13, 13)
        Me.lblPECStartedAt.TabIndex = 18
        Me.lblPECStartedAt.Text = "0"
        '
        'btnStopPECRecording
        '
        Me.btnStopPECRecording.BackColor = System.Drawing.Color.LightGray
        Me.btnStopPECRecording.Enabled = False
        Me.btnStopPECRecording.ForeColor = System.Drawing.Color.Black
        Me.btnStopPECRecording.Location = New System.Drawing.Point(16, 94)
        Me.btnStopPECRecording.Name = "btnStopPECRecording"
        Me.btnStopPECRecording.Size = New System.Drawing.Size(181, 25)
        Me.btnStopPECRecording.TabIndex = 19
        Me.btnStopPECRecording.Text = "Stop Manual PEC Recording .."
        Me.btnStopPECRecording.UseVisualStyleBackColor = False
        '
        'Timer2
        '
        Me.Timer2.Interval = 550
        '
        'chkAutoStartPEC
        '
        Me.chkAutoStartPEC.AutoSize = True
        Me.chkAutoStartPEC.ForeColor = System.Drawing.Color.White
        Me.chkAutoStartPEC.Location = New System.Drawing.Point(15, 21)
        Me.chkAutoStartPEC.Name = "chkAutoStartPEC"
        Me.chkAutoStartPEC.Size = New System.Drawing.Size(154, 17)
        Me.chkAutoStartPEC.TabIndex = 23
        Me.chkAutoStartPEC.Text = "Autostart Manual  PEC In  :"
        Me.chkAutoStartPEC.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.ForeColor = System.Drawing.Color.White
        Me.Label3.Location = New System.Drawing.Point(375, 82)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(77, 13)
        Me.Label3.TabIndex = 24
        Me.Label3.Text = "PEC Running :"
        '
        'lblPECRunningFor
        '
        Me.lblPECRunningFor.AutoSize = True
        Me.lblPECRunningFor.ForeColor = System.Drawing.Color.White
        Me.lblPECRunningFor.Location = New System.Drawing.Point(462, 81)
        Me.lblPECRunningFor.Name = "lblPECRunningFor"
        Me.lblPECRunningFor.Size = New System.Drawing.Size(49, 13)
        Me.lblPECRunningFor.TabIndex = 25
        Me.lblPECRunningFor.Text = "00:00:00"
        '
        'chkStartPECTimer
        '
        Me.chkStartPECTimer.AutoSize = True
        Me.chkStartPECTimer.ForeColor = System.Drawing.Color.White
        Me.chkStartPECTimer.Location = New System.Drawing.Point(270, 50)
        Me.chkStartPECTimer.Name = "chkStartPECTimer"
        Me.chkStartPECTimer.Size = New System.Drawing.Size(112, 17)
        Me.chkStartPECTimer.TabIndex = 27
        Me.chkStartPECTimer.Text = "Start PEC Counter"
        Me.chkStartPECTimer.UseVisualStyleBackColor = True
        '
        'gbManualControls
        '
        Me.gbManualControls.Controls.Add(Me.btnCancelRequested)
        Me.gbManualControls.Controls.Add(Me.btnStopPECRecording)
        Me.gbManualControls.Controls.Add(Me.btnTurnPECON)
        Me.gbManualControls.Controls.Add(Me.btnTurnPECOff)
        Me.gbManualControls.ForeColor = System.Drawing.Color.White
        Me.gbManualControls.Location = New System.Drawing.Point(15, 56)
        Me.gbManualControls.Name = "gbManualControls"
        Me.gbManualControls.Size = New System.Drawing.Size(214, 134)
        Me.gbManualControls.TabIndex = 28
        Me.gbManualControls.TabStop = False
        Me.gbManualControls.Text = "PEC Manual Controls"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.ForeColor = System.Drawing.Color.White
        Me.Label5.Location = New System.Drawing.Point(214, 22)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(29, 13)
        Me.Label5.TabIndex = 30
        Me.Label5.Text = "secs"
        '
        'lblStartIN
        '
        Me.lblStartIN.AutoSize = True
        Me.lblStartIN.ForeColor = System.Drawing.Color.White
        Me.lblStartIN.Location = New System.Drawing.Point(320, 81)
        Me.lblStartIN.Name = "lblStartIN"
        Me.lblStartIN.Size = New System.Drawing.Size(19, 13)
        Me.lblStartIN.TabIndex = 31
        Me.lblStartIN.Text = "00"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.ForeColor = System.Drawing.Color.White
        Me.Label7.Location = New System.Drawing.Point(267, 81)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(47, 13)
        Me.Label7.TabIndex = 32
        Me.Label7.Text = "Start In :"
        '
        'cmbStartIN
        '
        Me.cmbStartIN.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbStartIN.FormattingEnabled = True
        Me.cmbStartIN.Items.AddRange(New Object() {"3", "5", "10", "20", "30"})
        Me.cmbStartIN.Location = New System.Drawing.Point(166, 18)
        Me.cmbStartIN.Name = "cmbStartIN"
        Me.cmbStartIN.Size = New System.Drawing.Size(48, 21)
        Me.cmbStartIN.TabIndex = 33
        '
        'Timer3
        '
        Me.Timer3.Interval = 1000
        '
        'txtViewPEC
        '
        Me.txtViewPEC.Location = New System.Drawing.Point(550, 62)
        Me.txtViewPEC.Multiline = True
        Me.txtViewPEC.Name = "txtViewPEC"
        Me.txtViewPEC.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtViewPEC.Size = New System.Drawing.Size(160, 230)
        Me.txtViewPEC.TabIndex = 35
        Me.txtViewPEC.Text = "Empty"
        '
        'btnCommandString
        '
        Me.btnCommandString.Location = New System.Drawing.Point(549, 6)
        Me.btnCommandString.Name = "btnCommandString"
        Me.btnCommandString.Size = New System.Drawing.Size(134, 22)
        Me.btnCommandString.TabIndex = 36
        Me.btnCommandString.Text = "Send CommandString"
        Me.btnCommandString.UseVisualStyleBackColor = True
        '
        'btnCommandBool
        '
        Me.btnCommandBool.Location = New System.Drawing.Point(547, 34)
        Me.btnCommandBool.Name = "btnCommandBool"
        Me.btnCommandBool.Size = New System.Drawing.Size(135, 22)
        Me.btnCommandBool.TabIndex = 37
        Me.btnCommandBool.Text = "Send CommandBool"
        Me.btnCommandBool.UseVisualStyleBackColor = True
        '
        'txtCommand
        '
        Me.txtCommand.Location = New System.Drawing.Point(700, 8)
        Me.txtCommand.Name = "txtCommand"
        Me.txtCommand.Size = New System.Drawing.Size(48, 20)
        Me.txtCommand.TabIndex = 38
        Me.txtCommand.Text = "YPD"
        '
        'btnCommandBlind
        '
        Me.btnCommandBlind.Location = New System.Drawing.Point(702, 34)
        Me.btnCommandBlind.Name = "btnCommandBlind"
        Me.btnCommandBlind.Size = New System.Drawing.Size(131, 22)
        Me.btnCommandBlind.TabIndex = 39
        Me.btnCommandBlind.Text = "Send CommandBlind"
        Me.btnCommandBlind.UseVisualStyleBackColor = True
        '
        'pnlMovement
        '
        Me.pnlMovement.Controls.Add(Me.chkPulseGuide)
        Me.pnlMovement.Controls.Add(Me.btnWest)
        Me.pnlMovement.Controls.Add(Me.btnAbort)
        Me.pnlMovement.Controls.Add(Me.btnNorth)
        Me.pnlMovement.Controls.Add(Me.btnSouth)
        Me.pnlMovement.Controls.Add(Me.btnEast)
        Me.pnlMovement.Controls.Add(Me.lblMovement)
        Me.pnlMovement.Location = New System.Drawing.Point(269, 150)
        Me.pnlMovement.Name = "pnlMovement"
        Me.pnlMovement.Size = New System.Drawing.Size(218, 144)
        Me.pnlMovement.TabIndex = 40
        '
        'chkPulseGuide
        '
        Me.chkPulseGuide.AutoSize = True
        Me.chkPulseGuide.ForeColor = System.Drawing.Color.White
        Me.chkPulseGuide.Location = New System.Drawing.Point(37, 8)
        Me.chkPulseGuide.Name = "chkPulseGuide"
        Me.chkPulseGuide.Size = New System.Drawing.Size(143, 17)
        Me.chkPulseGuide.TabIndex = 7
        Me.chkPulseGuide.Text = "Use Arrow Keys to Move"
        Me.chkPulseGuide.UseVisualStyleBackColor = True
        '
        'lstBuffer
        '
        Me.lstBuffer.FormattingEnabled = True
        Me.lstBuffer.Location = New System.Drawing.Point(725, 67)
        Me.lstBuffer.Name = "lstBuffer"
        Me.lstBuffer.Size = New System.Drawing.Size(158, 225)
        Me.lstBuffer.TabIndex = 41
        '
        'FormPEC
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(527, 296)
        Me.ControlBox = False
        Me.Controls.Add(Me.lstBuffer)
        Me.Controls.Add(Me.pnlMovement)
        Me.Controls.Add(Me.btnCommandBlind)
        Me.Controls.Add(Me.txtCommand)
        Me.Controls.Add(Me.btnCommandBool)
        Me.Controls.Add(Me.btnCommandString)
        Me.Controls.Add(Me.txtViewPEC)
        Me.Controls.Add(Me.cmbStartIN)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.lblStartIN)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.gbManualControls)
        Me.Controls.Add(Me.chkStartPECTimer)
        Me.Controls.Add(Me.lblPECRunningFor)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.chkAutoStartPEC)
        Me.Controls.Add(Me.lblPECStartedAt)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.lblPECCounter)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.chkStartPulseGuiding)
        Me.Controls.Add(Me.lblPulsarDisplay)
        Me.Controls.Add(Me.cmbDuration)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblMessage)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormPEC"
        Me.Text = "PEC/Motion Control Manager"
        Me.gbManualControls.ResumeLayout(False)
        Me.pnlMovement.ResumeLayout(False)
        Me.pnlMovement.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnEast As System.Windows.Forms.Button
    Friend WithEvents btnWest As System.Windows.Forms.Button
    Friend WithEvents btnNorth As System.Windows.Forms.Button
    Friend WithEvents btnSouth As System.Windows.Forms.Button
    Friend WithEvents btnAbort As System.Windows.Forms.Button
    Friend WithEvents lblMovement As System.Windows.Forms.Label
    Friend WithEvents btnTurnPECOff As System.Windows.Forms.Button
    Friend WithEvents btnTurnPECON As System.Windows.Forms.Button
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents btnCancelRequested As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbDuration As System.Windows.Forms.ComboBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents lblPulsarDisplay As System.Windows.Forms.Label
    Friend WithEvents chkStartPulseGuiding As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblPECCounter As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblPECStartedAt As System.Windows.Forms.Label
    Friend WithEvents btnStopPECRecording As System.Windows.Forms.Button
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents chkAutoStartPEC As System.Windows.Forms.CheckBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblPECRunningFor As System.Windows.Forms.Label
    Friend WithEvents chkStartPECTimer As System.Windows.Forms.CheckBox
    Friend WithEvents gbManualControls As System.Windows.Forms.GroupBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblStartIN As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cmbStartIN As System.Windows.Forms.ComboBox
    Friend WithEvents Timer3 As System.Windows.Forms.Timer
    Friend WithEvents txtViewPEC As System.Windows.Forms.TextBox
    Friend WithEvents btnCommandString As System.Windows.Forms.Button
    Friend WithEvents btnCommandBool As System.Windows.Forms.Button
    Friend WithEvents txtCommand As System.Windows.Forms.TextBox
    Friend WithEvents btnCommandBlind As System.Windows.Forms.Button
    Friend WithEvents pnlMovement As System.Windows.Forms.Panel
    Friend WithEvents chkPulseGuide As System.Windows.Forms.CheckBox
    Friend WithEvents lstBuffer As System.Windows.Forms.ListBox
End Class
