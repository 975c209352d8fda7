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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.buttonConnect = New System.Windows.Forms.Button()
        Me.buttonChoose = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.ButtonFocusIn = New System.Windows.Forms.Button()
        Me.ButtonFocusOut = New System.Windows.Forms.Button()
        Me.ButtonFocusStop = New System.Windows.Forms.Button()
        Me.labelDriverId = New System.Windows.Forms.Label()
        Me.ButtonFocusPos = New System.Windows.Forms.Button()
        Me.TextBoxPos = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ButtonFocusSet = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.LabelMoving = New System.Windows.Forms.Label()
        Me.TimerIsMoving = New System.Windows.Forms.Timer(Me.components)
        Me.LabelMaxStep = New System.Windows.Forms.Label()
        Me.LabelStepSize = New System.Windows.Forms.Label()
        Me.ButtonInitSOLROREL = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.NumericUpDownMoveSize = New System.Windows.Forms.NumericUpDown()
        Me.LabelInfo = New System.Windows.Forms.Label()
        Me.LabelMaxInc = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.LabelMoveTime = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.LabelDriverVersion = New System.Windows.Forms.Label()
        Me.LabelLastCmd = New System.Windows.Forms.Label()
        Me.LabelAGFbox = New System.Windows.Forms.Label()
        Me.LabelFocusMotor = New System.Windows.Forms.Label()
        Me.LabelComPort = New System.Windows.Forms.Label()
        Me.LabelLastMove = New System.Windows.Forms.Label()
        Me.ButtonProp = New System.Windows.Forms.Button()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownMoveSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'buttonConnect
        '
        Me.buttonConnect.Location = New System.Drawing.Point(316, 36)
        Me.buttonConnect.Name = "buttonConnect"
        Me.buttonConnect.Size = New System.Drawing.Size(72, 23)
        Me.buttonConnect.TabIndex = 4
        Me.buttonConnect.Text = "Connect"
        Me.buttonConnect.UseVisualStyleBackColor = True
        '
        'buttonChoose
        '
        Me.buttonChoose.Location = New System.Drawing.Point(316, 7)
        Me.buttonChoose.Name = "buttonChoose"
        Me.buttonChoose.Size = New System.Drawing.Size(72, 23)
        Me.buttonChoose.TabIndex = 3
        Me.buttonChoose.Text = "Choose"
        Me.buttonChoose.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.ASCOM
        Me.PictureBox1.Location = New System.Drawing.Point(328, 97)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(48, 56)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 6
        Me.PictureBox1.TabStop = False
        '
        'ButtonFocusIn
        '
        Me.ButtonFocusIn.Enabled = False
        Me.ButtonFocusIn.Location = New System.Drawing.Point(14, 75)
        Me.ButtonFocusIn.Name = "ButtonFocusIn"
        Me.ButtonFocusIn.Size = New System.Drawing.Size(72, 23)
        Me.ButtonFocusIn.TabIndex = 7
        Me.ButtonFocusIn.Text = "Focus In"
        Me.ButtonFocusIn.UseVisualStyleBackColor = True
        '
        'ButtonFocusOut
        '
        Me.ButtonFocusOut.Enabled = False
        Me.ButtonFocusOut.Location = New System.Drawing.Point(110, 75)
        Me.ButtonFocusOut.Name = "ButtonFocusOut"
        Me.ButtonFocusOut.Size = New System.Drawing.Size(72, 23)
        Me.ButtonFocusOut.TabIndex = 8
        Me.ButtonFocusOut.Text = "Focus Out"
        Me.ButtonFocusOut.UseVisualStyleBackColor = True
        '
        'ButtonFocusStop
        '
        Me.ButtonFocusStop.Enabled = False
        Me.ButtonFocusStop.Location = New System.Drawing.Point(218, 75)
        Me.ButtonFocusStop.Name = "ButtonFocusStop"
        Me.ButtonFocusStop.Size = New System.Drawing.Size(72, 23)
        Me.ButtonFocusStop.TabIndex = 9
        Me.ButtonFocusStop.Text = "Focus Stop"
        Me.ButtonFocusStop.UseVisualStyleBackColor = True
        '
        'labelDriverId
        '
        Me.labelDriverId.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.labelDriverId.DataBindings.Add(New System.Windows.Forms.Binding("Text", My.MySettings.Default, "DriverId", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.labelDriverId.Location = New System.Drawing.Point(12, 37)
        Me.labelDriverId.Name = "labelDriverId"
        Me.labelDriverId.Size = New System.Drawing.Size(291, 21)
        Me.labelDriverId.TabIndex = 5
        Me.labelDriverId.Text = My.MySettings.Default.DriverId
        Me.labelDriverId.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ButtonFocusPos
        '
        Me.ButtonFocusPos.Enabled = False
        Me.ButtonFocusPos.Location = New System.Drawing.Point(16, 165)
        Me.ButtonFocusPos.Name = "ButtonFocusPos"
        Me.ButtonFocusPos.Size = New System.Drawing.Size(113, 23)
        Me.ButtonFocusPos.TabIndex = 10
        Me.ButtonFocusPos.Text = "Get Focus Position"
        Me.ButtonFocusPos.UseVisualStyleBackColor = True
        '
        'TextBoxPos
        '
        Me.TextBoxPos.Location = New System.Drawing.Point(218, 156)
        Me.TextBoxPos.Name = "TextBoxPos"
        Me.TextBoxPos.Size = New System.Drawing.Size(72, 20)
        Me.TextBoxPos.TabIndex = 11
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 2)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(191, 15)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "Test virtual absolute focuser driver"
        '
        'ButtonFocusSet
        '
        Me.ButtonFocusSet.Enabled = False
        Me.ButtonFocusSet.Location = New System.Drawing.Point(16, 195)
        Me.ButtonFocusSet.Name = "ButtonFocusSet"
        Me.ButtonFocusSet.Size = New System.Drawing.Size(113, 23)
        Me.ButtonFocusSet.TabIndex = 13
        Me.ButtonFocusSet.Text = "Set Focus Position"
        Me.ButtonFocusSet.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(164, 153)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(48, 26)
        Me.Label2.TabIndex = 14
        Me.Label2.Text = "Absolute" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Position"
        '
        'LabelMoving
        '
        Me.LabelMoving.AutoSize = True
        Me.LabelMoving.BackColor = System.Drawing.Color.Blue
        Me.LabelMoving.ForeColor = System.Drawing.Color.Yellow
        Me.LabelMoving.Location = New System.Drawing.Point(328, 160)
        Me.LabelMoving.Name = "LabelMoving"
        Me.LabelMoving.Padding = New System.Windows.Forms.Padding(3)
        Me.LabelMoving.Size = New System.Drawing.Size(48, 19)
        Me.LabelMoving.TabIndex = 15
        Me.LabelMoving.Text = "Moving"
        Me.LabelMoving.Visible = False
        '
        'TimerIsMoving
        '
        Me.TimerIsMoving.Interval = 200
        '
        'LabelMaxStep
        '
        Me.LabelMaxStep.AutoSize = True
        Me.LabelMaxStep.Location = New System.Drawing.Point(14, 109)
        Me.LabelMaxStep.Name = "LabelMaxStep"
        Me.LabelMaxStep.Size = New System.Drawing.Size(61, 13)
        Me.LabelMaxStep.TabIndex = 16
        Me.LabelMaxStep.Text = "MaxStep = "
        Me.ToolTip1.SetToolTip(Me.LabelMaxStep, "Use Chooser Properties" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "to change this value.")
        '
        'LabelStepSize
        '
        Me.LabelStepSize.AutoSize = True
        Me.LabelStepSize.Location = New System.Drawing.Point(14, 125)
        Me.LabelStepSize.Name = "LabelStepSize"
        Me.LabelStepSize.Size = New System.Drawing.Size(61, 13)
        Me.LabelStepSize.TabIndex = 17
        Me.LabelStepSize.Text = "StepSize = "
        Me.ToolTip1.SetToolTip(Me.LabelStepSize, "Use Chooser Properties" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "to change this value.")
        '
        'ButtonInitSOLROREL
        '
        Me.ButtonInitSOLROREL.Enabled = False
        Me.ButtonInitSOLROREL.Location = New System.Drawing.Point(316, 188)
        Me.ButtonInitSOLROREL.Name = "ButtonInitSOLROREL"
        Me.ButtonInitSOLROREL.Size = New System.Drawing.Size(72, 23)
        Me.ButtonInitSOLROREL.TabIndex = 18
        Me.ButtonInitSOLROREL.Text = "SOLROREL Init"
        Me.ToolTip1.SetToolTip(Me.ButtonInitSOLROREL, "Sends "":I#"" to an SOLROREL focuser" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "box for initialization, resets all" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "outputs to low" & _
        " (off)." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        Me.ButtonInitSOLROREL.UseVisualStyleBackColor = True
        '
        'NumericUpDownMoveSize
        '
        Me.NumericUpDownMoveSize.DataBindings.Add(New System.Windows.Forms.Binding("Value", My.MySettings.Default, "MoveInc", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.NumericUpDownMoveSize.Location = New System.Drawing.Point(218, 113)
        Me.NumericUpDownMoveSize.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.NumericUpDownMoveSize.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownMoveSize.Name = "NumericUpDownMoveSize"
        Me.NumericUpDownMoveSize.Size = New System.Drawing.Size(72, 20)
        Me.NumericUpDownMoveSize.TabIndex = 21
        Me.ToolTip1.SetToolTip(Me.NumericUpDownMoveSize, "Focus In/Out move size")
        Me.NumericUpDownMoveSize.Value = My.MySettings.Default.MoveInc
        '
        'LabelInfo
        '
        Me.LabelInfo.AutoSize = True
        Me.LabelInfo.Location = New System.Drawing.Point(14, 233)
        Me.LabelInfo.Name = "LabelInfo"
        Me.LabelInfo.Size = New System.Drawing.Size(59, 13)
        Me.LabelInfo.TabIndex = 24
        Me.LabelInfo.Text = "Driver Info."
        Me.ToolTip1.SetToolTip(Me.LabelInfo, "Get DriverInfo" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Property.")
        '
        'LabelMaxInc
        '
        Me.LabelMaxInc.AutoSize = True
        Me.LabelMaxInc.Location = New System.Drawing.Point(14, 140)
        Me.LabelMaxInc.Name = "LabelMaxInc"
        Me.LabelMaxInc.Size = New System.Drawing.Size(86, 13)
        Me.LabelMaxInc.TabIndex = 25
        Me.LabelMaxInc.Text = "MaxIncrement = "
        Me.ToolTip1.SetToolTip(Me.LabelMaxInc, "Use Chooser Properties" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "to change this value.")
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(164, 186)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(117, 13)
        Me.Label3.TabIndex = 19
        Me.Label3.Text = "Last move time in ms = "
        '
        'LabelMoveTime
        '
        Me.LabelMoveTime.AutoSize = True
        Me.LabelMoveTime.Location = New System.Drawing.Point(275, 188)
        Me.LabelMoveTime.Name = "LabelMoveTime"
        Me.LabelMoveTime.Size = New System.Drawing.Size(16, 13)
        Me.LabelMoveTime.TabIndex = 20
        Me.LabelMoveTime.Text = "0 "
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(148, 109)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(66, 26)
        Me.Label4.TabIndex = 22
        Me.Label4.Text = "Focus Move" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Multiplier"
        '
        'LabelDriverVersion
        '
        Me.LabelDriverVersion.AutoSize = True
        Me.LabelDriverVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelDriverVersion.Location = New System.Drawing.Point(12, 17)
        Me.LabelDriverVersion.Name = "LabelDriverVersion"
        Me.LabelDriverVersion.Size = New System.Drawing.Size(81, 15)
        Me.LabelDriverVersion.TabIndex = 23
        Me.LabelDriverVersion.Text = "Driver version"
        '
        'LabelLastCmd
        '
        Me.LabelLastCmd.AutoSize = True
        Me.LabelLastCmd.Location = New System.Drawing.Point(164, 219)
        Me.LabelLastCmd.Name = "LabelLastCmd"
        Me.LabelLastCmd.Size = New System.Drawing.Size(86, 13)
        Me.LabelLastCmd.TabIndex = 26
        Me.LabelLastCmd.Text = "Last Command ="
        '
        'LabelAGFbox
        '
        Me.LabelAGFbox.AutoSize = True
        Me.LabelAGFbox.Location = New System.Drawing.Point(310, 215)
        Me.LabelAGFbox.Name = "LabelAGFbox"
        Me.LabelAGFbox.Size = New System.Drawing.Size(61, 13)
        Me.LabelAGFbox.TabIndex = 27
        Me.LabelAGFbox.Text = "SOLROREL Box = "
        '
        'LabelFocusMotor
        '
        Me.LabelFocusMotor.AutoSize = True
        Me.LabelFocusMotor.Location = New System.Drawing.Point(310, 232)
        Me.LabelFocusMotor.Name = "LabelFocusMotor"
        Me.LabelFocusMotor.Size = New System.Drawing.Size(78, 13)
        Me.LabelFocusMotor.TabIndex = 28
        Me.LabelFocusMotor.Text = "Focus Motor = "
        '
        'LabelComPort
        '
        Me.LabelComPort.AutoSize = True
        Me.LabelComPort.Location = New System.Drawing.Point(164, 236)
        Me.LabelComPort.Name = "LabelComPort"
        Me.LabelComPort.Size = New System.Drawing.Size(62, 13)
        Me.LabelComPort.TabIndex = 29
        Me.LabelComPort.Text = "Com Port = "
        '
        'LabelLastMove
        '
        Me.LabelLastMove.AutoSize = True
        Me.LabelLastMove.Location = New System.Drawing.Point(164, 204)
        Me.LabelLastMove.Name = "LabelLastMove"
        Me.LabelLastMove.Size = New System.Drawing.Size(66, 13)
        Me.LabelLastMove.TabIndex = 30
        Me.LabelLastMove.Text = "Last Move ="
        '
        'ButtonProp
        '
        Me.ButtonProp.Location = New System.Drawing.Point(316, 65)
        Me.ButtonProp.Name = "ButtonProp"
        Me.ButtonProp.Size = New System.Drawing.Size(72, 23)
        Me.ButtonProp.TabIndex = 31
        Me.ButtonProp.Text = "Properties..."
        Me.ButtonProp.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(400, 255)
        Me.Controls.Add(Me.ButtonProp)
        Me.Controls.Add(Me.LabelLastMove)
        Me.Controls.Add(Me.LabelComPort)
        Me.Controls.Add(Me.LabelFocusMotor)
        Me.Controls.Add(Me.LabelAGFbox)
        Me.Controls.Add(Me.LabelLastCmd)
        Me.Controls.Add(Me.LabelMaxInc)
        Me.Controls.Add(Me.LabelInfo)
        Me.Controls.Add(Me.LabelDriverVersion)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.NumericUpDownMoveSize)
        Me.Controls.Add(Me.LabelMoveTime)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.ButtonInitSOLROREL)
        Me.Controls.Add(Me.LabelStepSize)
        Me.Controls.Add(Me.LabelMaxStep)
        Me.Controls.Add(Me.LabelMoving)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.ButtonFocusSet)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextBoxPos)
        Me.Controls.Add(Me.ButtonFocusPos)
        Me.Controls.Add(Me.ButtonFocusStop)
        Me.Controls.Add(Me.ButtonFocusOut)
        Me.Controls.Add(Me.ButtonFocusIn)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.labelDriverId)
        Me.Controls.Add(Me.buttonConnect)
        Me.Controls.Add(Me.buttonChoose)
        Me.DataBindings.Add(New System.Windows.Forms.Binding("Location", My.MySettings.Default, "FormPos", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = My.MySettings.Default.FormPos
        Me.Name = "Form1"
        Me.Text = "ASCOM - LANDANO foucser driver test v1.3"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownMoveSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents labelDriverId As System.Windows.Forms.Label
    Private WithEvents buttonConnect As System.Windows.Forms.Button
    Private WithEvents buttonChoose As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Private WithEvents ButtonFocusIn As System.Windows.Forms.Button
    Private WithEvents ButtonFocusOut As System.Windows.Forms.Button
    Private WithEvents ButtonFocusStop As System.Windows.Forms.Button
    Private WithEvents ButtonFocusPos As System.Windows.Forms.Button
    Friend WithEvents TextBoxPos As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents ButtonFocusSet As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents LabelMoving As System.Windows.Forms.Label
    Friend WithEvents TimerIsMoving As System.Windows.Forms.Timer
    Friend WithEvents LabelMaxStep As System.Windows.Forms.Label
    Friend WithEvents LabelStepSize As System.Windows.Forms.Label
    Private WithEvents ButtonInitSOLROREL As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents LabelMoveTime As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownMoveSize As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents LabelDriverVersion As System.Windows.Forms.Label
    Friend WithEvents LabelInfo As System.Windows.Forms.Label
    Friend WithEvents LabelMaxInc As System.Windows.Forms.Label
    Friend WithEvents LabelLastCmd As System.Windows.Forms.Label
    Friend WithEvents LabelAGFbox As System.Windows.Forms.Label
    Friend WithEvents LabelFocusMotor As System.Windows.Forms.Label
    Friend WithEvents LabelComPort As System.Windows.Forms.Label
    Friend WithEvents LabelLastMove As System.Windows.Forms.Label
    Private WithEvents ButtonProp As System.Windows.Forms.Button
End Class
