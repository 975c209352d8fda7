<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormStatus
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
        Me.gbDetails = New System.Windows.Forms.GroupBox
        Me.lblTrackingRead = New System.Windows.Forms.Label
        Me.lblTargetDECValue = New System.Windows.Forms.Label
        Me.lblTargetRAValue = New System.Windows.Forms.Label
        Me.lblSyncToCoTarget = New System.Windows.Forms.Label
        Me.lblSyncToCoOrdinates = New System.Windows.Forms.Label
        Me.btnUnPark = New System.Windows.Forms.Button
        Me.btnPark = New System.Windows.Forms.Button
        Me.lblParkStatus = New System.Windows.Forms.Label
        Me.lblAlignmentMode = New System.Windows.Forms.Label
        Me.lblIsMountParkingThrottle = New System.Windows.Forms.Label
        Me.lblPulseGuideStatus = New System.Windows.Forms.Label
        Me.lblCommandBool = New System.Windows.Forms.Label
        Me.lblPulseguide = New System.Windows.Forms.Label
        Me.lblIsSlewingThrottle = New System.Windows.Forms.Label
        Me.lblTrackingRequested = New System.Windows.Forms.Label
        Me.lblIsSlewing = New System.Windows.Forms.Label
        Me.lblSlewing = New System.Windows.Forms.Label
        Me.lblTracking = New System.Windows.Forms.Label
        Me.lblMSRequeted = New System.Windows.Forms.Label
        Me.lblVersion = New System.Windows.Forms.Label
        Me.pnlCommands = New System.Windows.Forms.Panel
        Me.gbCommand = New System.Windows.Forms.GroupBox
        Me.lblPECPos = New System.Windows.Forms.Label
        Me.lblTargetRA = New System.Windows.Forms.Label
        Me.lblSexa = New System.Windows.Forms.Label
        Me.lblCommandBlind = New System.Windows.Forms.Label
        Me.lblALTCommand = New System.Windows.Forms.Label
        Me.lblAZCommand = New System.Windows.Forms.Label
        Me.lblLStCommand = New System.Windows.Forms.Label
        Me.lblDECCommand = New System.Windows.Forms.Label
        Me.lblRACommand = New System.Windows.Forms.Label
        Me.lblLSTThrottle = New System.Windows.Forms.Label
        Me.lblRAThrottle = New System.Windows.Forms.Label
        Me.lblLastRequest = New System.Windows.Forms.Label
        Me.lblAzThrottle = New System.Windows.Forms.Label
        Me.lblDECThrottle = New System.Windows.Forms.Label
        Me.lblAltThrottle = New System.Windows.Forms.Label
        Me.pnlButtons = New System.Windows.Forms.Panel
        Me.chkBoxThrowError = New System.Windows.Forms.CheckBox
        Me.btnDummyTimeOut = New System.Windows.Forms.Button
        Me.Button1 = New System.Windows.Forms.Button
        Me.btnShowAll = New System.Windows.Forms.Button
        Me.btnSlewingDataOnly = New System.Windows.Forms.Button
        Me.btnShowCommandDataOnly = New System.Windows.Forms.Button
        Me.pnlSlewing = New System.Windows.Forms.Panel
        Me.gbSlewing = New System.Windows.Forms.GroupBox
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.lblLST = New System.Windows.Forms.Label
        Me.lblPulsarDisplay = New System.Windows.Forms.Label
        Me.chkStartTimer = New System.Windows.Forms.CheckBox
        Me.lblErrorMessage = New System.Windows.Forms.Label
        Me.btnMoveUpOneLevel = New System.Windows.Forms.Button
        Me.btnTrackingOff = New System.Windows.Forms.Button
        Me.chkShowAzAlt = New System.Windows.Forms.CheckBox
        Me.chkPECPos = New System.Windows.Forms.CheckBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Button4 = New System.Windows.Forms.Button
        Me.Button3 = New System.Windows.Forms.Button
        Me.chkBoxViewCommandString = New System.Windows.Forms.CheckBox
        Me.Button2 = New System.Windows.Forms.Button
        Me.NumericUpDown1 = New System.Windows.Forms.NumericUpDown
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.ListBox1 = New System.Windows.Forms.ListBox
        Me.lstError = New System.Windows.Forms.ListView
        Me.gbDetails.SuspendLayout()
        Me.pnlCommands.SuspendLayout()
        Me.gbCommand.SuspendLayout()
        Me.pnlButtons.SuspendLayout()
        Me.pnlSlewing.SuspendLayout()
        Me.gbSlewing.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'gbDetails
        '
        Me.gbDetails.Controls.Add(Me.lblTrackingRead)
        Me.gbDetails.Controls.Add(Me.lblTargetDECValue)
        Me.gbDetails.Controls.Add(Me.lblTargetRAValue)
        Me.gbDetails.Controls.Add(Me.lblSyncToCoTarget)
        Me.gbDetails.Controls.Add(Me.lblSyncToCoOrdinates)
        Me.gbDetails.Controls.Add(Me.btnUnPark)
        Me.gbDetails.Controls.Add(Me.btnPark)
        Me.gbDetails.Controls.Add(Me.lblParkStatus)
        Me.gbDetails.Controls.Add(Me.lblAlignmentMode)
        Me.gbDetails.Controls.Add(Me.lblIsMountParkingThrottle)
        Me.gbDetails.Controls.Add(Me.lblPulseGuideStatus)
        Me.gbDetails.Controls.Add(Me.lblCommandBool)
        Me.gbDetails.Controls.Add(Me.lblPulseguide)
        Me.gbDetails.ForeColor = System.Drawing.Color.White
        Me.gbDetails.Location = New System.Drawing.Point(12, 411)
        Me.gbDetails.Name = "gbDetails"
        Me.gbDetails.Size = New System.Drawing.Size(412, 211)
        Me.gbDetails.TabIndex = 0
        Me.gbDetails.TabStop = False
        Me.gbDetails.Text = "Details"
        '
        'lblTrackingRead
        '
        Me.lblTrackingRead.AutoSize = True
        Me.lblTrackingRead.Location = New System.Drawing.Point(9, 187)
        Me.lblTrackingRead.Name = "lblTrackingRead"
        Me.lblTrackingRead.Size = New System.Drawing.Size(157, 13)
        Me.lblTrackingRead.TabIndex = 31
        Me.lblTrackingRead.Text = "Tracking Read : Not yet read ..."
        '
        'lblTargetDECValue
        '
        Me.lblTargetDECValue.AutoSize = True
        Me.lblTargetDECValue.Location = New System.Drawing.Point(9, 171)
        Me.lblTargetDECValue.Name = "lblTargetDECValue"
        Me.lblTargetDECValue.Size = New System.Drawing.Size(163, 13)
        Me.lblTargetDECValue.TabIndex = 30
        Me.lblTargetDECValue.Text = "TargetDECValue : Not yet read .."
        '
        'lblTargetRAValue
        '
        Me.lblTargetRAValue.AutoSize = True
        Me.lblTargetRAValue.Location = New System.Drawing.Point(9, 155)
        Me.lblTargetRAValue.Name = "lblTargetRAValue"
        Me.lblTargetRAValue.Size = New System.Drawing.Size(159, 13)
        Me.lblTargetRAValue.TabIndex = 29
        Me.lblTargetRAValue.Text = "TargetRA Value : Not yet read .."
        '
        'lblSyncToCoTarget
        '
        Me.lblSyncToCoTarget.AutoSize = True
        Me.lblSyncToCoTarget.Location = New System.Drawing.Point(9, 139)
        Me.lblSyncToCoTarget.Name = "lblSyncToCoTarget"
        Me.lblSyncToCoTarget.Size = New System.Drawing.Size(210, 13)
        Me.lblSyncToCoTarget.TabIndex = 28
        Me.lblSyncToCoTarget.Text = "Target SyncToCoordinates : Not yet read .."
        '
        'lblSyncToCoOrdinates
        '
        Me.lblSyncToCoOrdinates.AutoSize = True
        Me.lblSyncToCoOrdinates.Location = New System.Drawing.Point(9, 123)
        Me.lblSyncToCoOrdinates.Name = "lblSyncToCoOrdinates"
        Me.lblSyncToCoOrdinates.Size = New System.Drawing.Size(176, 13)
        Me.lblSyncToCoOrdinates.TabIndex = 27
        Me.lblSyncToCoOrdinates.Text = "SyncToCoordinates : Not yet read .."
        '
        'btnUnPark
        '
        Me.btnUnPark.ForeColor = System.Drawing.Color.Black
        Me.btnUnPark.Location = New System.Drawing.Point(320, 49)
        Me.btnUnPark.Name = "btnUnPark"
        Me.btnUnPark.Size = New System.Drawing.Size(76, 25)
        Me.btnUnPark.TabIndex = 26
        Me.btnUnPark.Text = "UnPark"
        Me.btnUnPark.UseVisualStyleBackColor = True
        '
        'btnPark
        '
        Me.btnPark.ForeColor = System.Drawing.Color.Black
        Me.btnPark.Location = New System.Drawing.Point(320, 19)
        Me.btnPark.Name = "btnPark"
        Me.btnPark.Size = New System.Drawing.Size(76, 25)
        Me.btnPark.TabIndex = 25
        Me.btnPark.Text = "Park"
        Me.btnPark.UseVisualStyleBackColor = True
        '
        'lblParkStatus
        '
        Me.lblParkStatus.AutoSize = True
        Me.lblParkStatus.Location = New System.Drawing.Point(9, 106)
        Me.lblParkStatus.Name = "lblParkStatus"
        Me.lblParkStatus.Size = New System.Drawing.Size(138, 13)
        Me.lblParkStatus.TabIndex = 24
        Me.lblParkStatus.Text = "Park Status : Not yet read .."
        '
        'lblAlignmentMode
        '
        Me.lblAlignmentMode.AutoSize = True
        Me.lblAlignmentMode.Location = New System.Drawing.Point(9, 89)
        Me.lblAlignmentMode.Name = "lblAlignmentMode"
        Me.lblAlignmentMode.Size = New System.Drawing.Size(156, 13)
        Me.lblAlignmentMode.TabIndex = 23
        Me.lblAlignmentMode.Text = "AlignmentMode : Not yet read .."
        '
        'lblIsMountParkingThrottle
        '
        Me.lblIsMountParkingThrottle.AutoSize = True
        Me.lblIsMountParkingThrottle.Location = New System.Drawing.Point(9, 72)
        Me.lblIsMountParkingThrottle.Name = "lblIsMountParkingThrottle"
        Me.lblIsMountParkingThrottle.Size = New System.Drawing.Size(157, 13)
        Me.lblIsMountParkingThrottle.TabIndex = 22
        Me.lblIsMountParkingThrottle.Text = "IsMountParking : Not yet read .."
        '
        'lblPulseGuideStatus
        '
        Me.lblPulseGuideStatus.AutoSize = True
        Me.lblPulseGuideStatus.Location = New System.Drawing.Point(9, 55)
        Me.lblPulseGuideStatus.Name = "lblPulseGuideStatus"
        Me.lblPulseGuideStatus.Size = New System.Drawing.Size(170, 13)
        Me.lblPulseGuideStatus.TabIndex = 21
        Me.lblPulseGuideStatus.Text = "PulseGuide Status : Not yet read .."
        '
        'lblCommandBool
        '
        Me.lblCommandBool.Location = New System.Drawing.Point(9, 19)
        Me.lblCommandBool.Name = "lblCommandBool"
        Me.lblCommandBool.Size = New System.Drawing.Size(308, 19)
        Me.lblCommandBool.TabIndex = 14
        Me.lblCommandBool.Text = "CommandBool : Not yet read .."
        '
        'lblPulseguide
        '
        Me.lblPulseguide.AutoSize = True
        Me.lblPulseguide.Location = New System.Drawing.Point(9, 38)
        Me.lblPulseguide.Name = "lblPulseguide"
        Me.lblPulseguide.Size = New System.Drawing.Size(140, 13)
        Me.lblPulseguide.TabIndex = 2
        Me.lblPulseguide.Text = "Pulse Guide : Not yet read .."
        '
        'lblIsSlewingThrottle
        '
        Me.lblIsSlewingThrottle.AutoSize = True
        Me.lblIsSlewingThrottle.Location = New System.Drawing.Point(318, 65)
        Me.lblIsSlewingThrottle.Name = "lblIsSlewingThrottle"
        Me.lblIsSlewingThrottle.Size = New System.Drawing.Size(60, 13)
        Me.lblIsSlewingThrottle.TabIndex = 20
        Me.lblIsSlewingThrottle.Text = "Throttle Off"
        '
        'lblTrackingRequested
        '
        Me.lblTrackingRequested.AutoSize = True
        Me.lblTrackingRequested.Location = New System.Drawing.Point(6, 86)
        Me.lblTrackingRequested.Name = "lblTrackingRequested"
        Me.lblTrackingRequested.Size = New System.Drawing.Size(104, 13)
        Me.lblTrackingRequested.TabIndex = 11
        Me.lblTrackingRequested.Text = "Tracking Requested"
        '
        'lblIsSlewing
        '
        Me.lblIsSlewing.AutoSize = True
        Me.lblIsSlewing.Location = New System.Drawing.Point(6, 65)
        Me.lblIsSlewing.Name = "lblIsSlewing"
        Me.lblIsSlewing.Size = New System.Drawing.Size(42, 13)
        Me.lblIsSlewing.TabIndex = 3
        Me.lblIsSlewing.Text = "Flag : 0"
        '
        'lblSlewing
        '
        Me.lblSlewing.AutoSize = True
        Me.lblSlewing.Location = New System.Drawing.Point(6, 44)
        Me.lblSlewing.Name = "lblSlewing"
        Me.lblSlewing.Size = New System.Drawing.Size(67, 13)
        Me.lblSlewing.TabIndex = 1
        Me.lblSlewing.Text = "Slewing : No"
        '
        'lblTracking
        '
        Me.lblTracking.ForeColor = System.Drawing.Color.White
        Me.lblTracking.Location = New System.Drawing.Point(15, 247)
        Me.lblTracking.Name = "lblTracking"
        Me.lblTracking.Size = New System.Drawing.Size(332, 18)
        Me.lblTracking.TabIndex = 0
        Me.lblTracking.Text = "Tracking"
        '
        'lblMSRequeted
        '
        Me.lblMSRequeted.AutoSize = True
        Me.lblMSRequeted.Location = New System.Drawing.Point(6, 23)
        Me.lblMSRequeted.Name = "lblMSRequeted"
        Me.lblMSRequeted.Size = New System.Drawing.Size(109, 13)
        Me.lblMSRequeted.TabIndex = 4
        Me.lblMSRequeted.Text = "SlewToTarget : None"
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.lblVersion.ForeColor = System.Drawing.Color.White
        Me.lblVersion.Location = New System.Drawing.Point(23, 9)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(48, 13)
        Me.lblVersion.TabIndex = 1
        Me.lblVersion.Text = "Version :"
        '
        'pnlCommands
        '
        Me.pnlCommands.Controls.Add(Me.gbCommand)
        Me.pnlCommands.Location = New System.Drawing.Point(15, 50)
        Me.pnlCommands.Name = "pnlCommands"
        Me.pnlCommands.Size = New System.Drawing.Size(415, 189)
        Me.pnlCommands.TabIndex = 2
        '
        'gbCommand
        '
        Me.gbCommand.Controls.Add(Me.lblPECPos)
        Me.gbCommand.Controls.Add(Me.lblTargetRA)
        Me.gbCommand.Controls.Add(Me.lblSexa)
        Me.gbCommand.Controls.Add(Me.lblCommandBlind)
        Me.gbCommand.Controls.Add(Me.lblALTCommand)
        Me.gbCommand.Controls.Add(Me.lblAZCommand)
        Me.gbCommand.Controls.Add(Me.lblLStCommand)
        Me.gbCommand.Controls.Add(Me.lblDECCommand)
        Me.gbCommand.Controls.Add(Me.lblRACommand)
        Me.gbCommand.Controls.Add(Me.lblLSTThrottle)
        Me.gbCommand.Controls.Add(Me.lblRAThrottle)
        Me.gbCommand.Controls.Add(Me.lblLastRequest)
        Me.gbCommand.Controls.Add(Me.lblAzThrottle)
        Me.gbCommand.Controls.Add(Me.lblDECThrottle)
        Me.gbCommand.Controls.Add(Me.lblAltThrottle)
        Me.gbCommand.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gbCommand.ForeColor = System.Drawing.Color.White
        Me.gbCommand.Location = New System.Drawing.Point(0, 0)
        Me.gbCommand.Name = "gbCommand"
        Me.gbCommand.Size = New System.Drawing.Size(415, 189)
        Me.gbCommand.TabIndex = 1
        Me.gbCommand.TabStop = False
        Me.gbCommand.Text = "Command Data"
        '
        'lblPECPos
        '
        Me.lblPECPos.AutoSize = True
        Me.lblPECPos.Location = New System.Drawing.Point(8, 170)
        Me.lblPECPos.Name = "lblPECPos"
        Me.lblPECPos.Size = New System.Drawing.Size(64, 13)
        Me.lblPECPos.TabIndex = 23
        Me.lblPECPos.Text = "PEC Pos : 0"
        '
        'lblTargetRA
        '
        Me.lblTargetRA.AutoSize = True
        Me.lblTargetRA.Location = New System.Drawing.Point(7, 119)
        Me.lblTargetRA.Name = "lblTargetRA"
        Me.lblTargetRA.Size = New System.Drawing.Size(59, 13)
        Me.lblTargetRA.TabIndex = 22
        Me.lblTargetRA.Text = "TargetRA :"
        '
        'lblSexa
        '
        Me.lblSexa.AutoSize = True
        Me.lblSexa.Location = New System.Drawing.Point(7, 103)
        Me.lblSexa.Name = "lblSexa"
        Me.lblSexa.Size = New System.Drawing.Size(66, 13)
        Me.lblSexa.TabIndex = 21
        Me.lblSexa.Text = "TargetDEC :"
        '
        'lblCommandBlind
        '
        Me.lblCommandBlind.AutoSize = True
        Me.lblCommandBlind.Location = New System.Drawing.Point(8, 154)
        Me.lblCommandBlind.Name = "lblCommandBlind"
        Me.lblCommandBlind.Size = New System.Drawing.Size(36, 13)
        Me.lblCommandBlind.TabIndex = 20
        Me.lblCommandBlind.Text = "Blind :"
        '
        'lblALTCommand
        '
        Me.lblALTCommand.Location = New System.Drawing.Point(7, 87)
        Me.lblALTCommand.Name = "lblALTCommand"
        Me.lblALTCommand.Size = New System.Drawing.Size(294, 13)
        Me.lblALTCommand.TabIndex = 4
        Me.lblALTCommand.Text = "Alt :"
        '
        'lblAZCommand
        '
        Me.lblAZCommand.Location = New System.Drawing.Point(7, 71)
        Me.lblAZCommand.Name = "lblAZCommand"
        Me.lblAZCommand.Size = New System.Drawing.Size(294, 13)
        Me.lblAZCommand.TabIndex = 3
        Me.lblAZCommand.Text = "Az :"
        '
        'lblLStCommand
        '
        Me.lblLStCommand.Location = New System.Drawing.Point(7, 55)
        Me.lblLStCommand.Name = "lblLStCommand"
        Me.lblLStCommand.Size = New System.Drawing.Size(294, 13)
        Me.lblLStCommand.TabIndex = 2
        Me.lblLStCommand.Text = "LST :"
        '
        'lblDECCommand
        '
        Me.lblDECCommand.Location = New System.Drawing.Point(7, 39)
        Me.lblDECCommand.Name = "lblDECCommand"
        Me.lblDECCommand.Size = New System.Drawing.Size(294, 13)
        Me.lblDECCommand.TabIndex = 1
        Me.lblDECCommand.Text = "DEC :"
        '
        'lblRACommand
        '
        Me.lblRACommand.Location = New System.Drawing.Point(7, 22)
        Me.lblRACommand.Name = "lblRACommand"
        Me.lblRACommand.Size = New System.Drawing.Size(294, 13)
        Me.lblRACommand.TabIndex = 0
        Me.lblRACommand.Text = "RA :"
        '
        'lblLSTThrottle
        '
        Me.lblLSTThrottle.AutoSize = True
        Me.lblLSTThrottle.Location = New System.Drawing.Point(310, 55)
        Me.lblLSTThrottle.Name = "lblLSTThrottle"
        Me.lblLSTThrottle.Size = New System.Drawing.Size(60, 13)
        Me.lblLSTThrottle.TabIndex = 19
        Me.lblLSTThrottle.Text = "Throttle Off"
        '
        'lblRAThrottle
        '
        Me.lblRAThrottle.AutoSize = True
        Me.lblRAThrottle.Location = New System.Drawing.Point(310, 22)
        Me.lblRAThrottle.Name = "lblRAThrottle"
        Me.lblRAThrottle.Size = New System.Drawing.Size(60, 13)
        Me.lblRAThrottle.TabIndex = 15
        Me.lblRAThrottle.Text = "Throttle Off"
        '
        'lblLastRequest
        '
        Me.lblLastRequest.Location = New System.Drawing.Point(7, 137)
        Me.lblLastRequest.Name = "lblLastRequest"
        Me.lblLastRequest.Size = New System.Drawing.Size(388, 17)
        Me.lblLastRequest.TabIndex = 5
        Me.lblLastRequest.Text = "Others : None"
        '
        'lblAzThrottle
        '
        Me.lblAzThrottle.AutoSize = True
        Me.lblAzThrottle.Location = New System.Drawing.Point(310, 71)
        Me.lblAzThrottle.Name = "lblAzThrottle"
        Me.lblAzThrottle.Size = New System.Drawing.Size(60, 13)
        Me.lblAzThrottle.TabIndex = 18
        Me.lblAzThrottle.Text = "Throttle Off"
        '
        'lblDECThrottle
        '
        Me.lblDECThrottle.AutoSize = True
        Me.lblDECThrottle.Location = New System.Drawing.Point(310, 39)
        Me.lblDECThrottle.Name = "lblDECThrottle"
        Me.lblDECThrottle.Size = New System.Drawing.Size(60, 13)
        Me.lblDECThrottle.TabIndex = 16
        Me.lblDECThrottle.Text = "Throttle Off"
        '
        'lblAltThrottle
        '
        Me.lblAltThrottle.AutoSize = True
        Me.lblAltThrottle.Location = New System.Drawing.Point(310, 87)
        Me.lblAltThrottle.Name = "lblAltThrottle"
        Me.lblAltThrottle.Size = New System.Drawing.Size(60, 13)
        Me.lblAltThrottle.TabIndex = 17
        Me.lblAltThrottle.Text = "Throttle Off"
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.chkBoxThrowError)
        Me.pnlButtons.Controls.Add(Me.btnDummyTimeOut)
        Me.pnlButtons.Controls.Add(Me.Button1)
        Me.pnlButtons.Controls.Add(Me.btnShowAll)
        Me.pnlButtons.Controls.Add(Me.btnSlewingDataOnly)
        Me.pnlButtons.Controls.Add(Me.btnShowCommandDataOnly)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(0, 630)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Size = New System.Drawing.Size(920, 47)
        Me.pnlButtons.TabIndex = 3
        '
        'chkBoxThrowError
        '
        Me.chkBoxThrowError.AutoSize = True
        Me.chkBoxThrowError.ForeColor = System.Drawing.Color.White
        Me.chkBoxThrowError.Location = New System.Drawing.Point(555, 15)
        Me.chkBoxThrowError.Name = "chkBoxThrowError"
        Me.chkBoxThrowError.Size = New System.Drawing.Size(81, 17)
        Me.chkBoxThrowError.TabIndex = 5
        Me.chkBoxThrowError.Text = "Throw Error"
        Me.chkBoxThrowError.UseVisualStyleBackColor = True
        '
        'btnDummyTimeOut
        '
        Me.btnDummyTimeOut.Location = New System.Drawing.Point(442, 10)
        Me.btnDummyTimeOut.Name = "btnDummyTimeOut"
        Me.btnDummyTimeOut.Size = New System.Drawing.Size(107, 24)
        Me.btnDummyTimeOut.TabIndex = 4
        Me.btnDummyTimeOut.Text = "Dummy Time Out"
        Me.btnDummyTimeOut.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(671, 10)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(111, 26)
        Me.Button1.TabIndex = 3
        Me.Button1.Text = "Clear Error Data"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'btnShowAll
        '
        Me.btnShowAll.Location = New System.Drawing.Point(327, 13)
        Me.btnShowAll.Name = "btnShowAll"
        Me.btnShowAll.Size = New System.Drawing.Size(95, 23)
        Me.btnShowAll.TabIndex = 2
        Me.btnShowAll.Text = "Show All Data"
        Me.btnShowAll.UseVisualStyleBackColor = True
        '
        'btnSlewingDataOnly
        '
        Me.btnSlewingDataOnly.Location = New System.Drawing.Point(143, 13)
        Me.btnSlewingDataOnly.Name = "btnSlewingDataOnly"
        Me.btnSlewingDataOnly.Size = New System.Drawing.Size(178, 23)
        Me.btnSlewingDataOnly.TabIndex = 1
        Me.btnSlewingDataOnly.Text = "Slewing/Command Data Only"
        Me.btnSlewingDataOnly.UseVisualStyleBackColor = True
        '
        'btnShowCommandDataOnly
        '
        Me.btnShowCommandDataOnly.Location = New System.Drawing.Point(10, 13)
        Me.btnShowCommandDataOnly.Name = "btnShowCommandDataOnly"
        Me.btnShowCommandDataOnly.Size = New System.Drawing.Size(127, 23)
        Me.btnShowCommandDataOnly.TabIndex = 0
        Me.btnShowCommandDataOnly.Text = "Command Data Only"
        Me.btnShowCommandDataOnly.UseVisualStyleBackColor = True
        '
        'pnlSlewing
        '
        Me.pnlSlewing.Controls.Add(Me.gbSlewing)
        Me.pnlSlewing.Location = New System.Drawing.Point(12, 289)
        Me.pnlSlewing.Name = "pnlSlewing"
        Me.pnlSlewing.Size = New System.Drawing.Size(415, 116)
        Me.pnlSlewing.TabIndex = 4
        '
        'gbSlewing
        '
        Me.gbSlewing.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbSlewing.Controls.Add(Me.lblMSRequeted)
        Me.gbSlewing.Controls.Add(Me.lblIsSlewingThrottle)
        Me.gbSlewing.Controls.Add(Me.lblSlewing)
        Me.gbSlewing.Controls.Add(Me.lblIsSlewing)
        Me.gbSlewing.Controls.Add(Me.lblTrackingRequested)
        Me.gbSlewing.ForeColor = System.Drawing.Color.White
        Me.gbSlewing.Location = New System.Drawing.Point(3, 0)
        Me.gbSlewing.Name = "gbSlewing"
        Me.gbSlewing.Size = New System.Drawing.Size(409, 113)
        Me.gbSlewing.TabIndex = 0
        Me.gbSlewing.TabStop = False
        Me.gbSlewing.Text = "Slewing Data"
        '
        'Timer1
        '
        Me.Timer1.Interval = 2000
        '
        'lblLST
        '
        Me.lblLST.AutoSize = True
        Me.lblLST.ForeColor = System.Drawing.Color.White
        Me.lblLST.Location = New System.Drawing.Point(192, 8)
        Me.lblLST.Name = "lblLST"
        Me.lblLST.Size = New System.Drawing.Size(33, 13)
        Me.lblLST.TabIndex = 5
        Me.lblLST.Text = "LST :"
        '
        'lblPulsarDisplay
        '
        Me.lblPulsarDisplay.BackColor = System.Drawing.Color.Black
        Me.lblPulsarDisplay.ForeColor = System.Drawing.Color.Yellow
        Me.lblPulsarDisplay.Location = New System.Drawing.Point(23, 27)
        Me.lblPulsarDisplay.Name = "lblPulsarDisplay"
        Me.lblPulsarDisplay.Size = New System.Drawing.Size(295, 16)
        Me.lblPulsarDisplay.TabIndex = 6
        Me.lblPulsarDisplay.Text = "Pulsar Display :"
        Me.lblPulsarDisplay.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkStartTimer
        '
        Me.chkStartTimer.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkStartTimer.ForeColor = System.Drawing.Color.White
        Me.chkStartTimer.Location = New System.Drawing.Point(301, 5)
        Me.chkStartTimer.Name = "chkStartTimer"
        Me.chkStartTimer.Size = New System.Drawing.Size(129, 17)
        Me.chkStartTimer.TabIndex = 7
        Me.chkStartTimer.Text = "Show Display Data"
        Me.chkStartTimer.UseVisualStyleBackColor = True
        '
        'lblErrorMessage
        '
        Me.lblErrorMessage.AutoSize = True
        Me.lblErrorMessage.ForeColor = System.Drawing.Color.White
        Me.lblErrorMessage.Location = New System.Drawing.Point(17, 266)
        Me.lblErrorMessage.Name = "lblErrorMessage"
        Me.lblErrorMessage.Size = New System.Drawing.Size(84, 13)
        Me.lblErrorMessage.TabIndex = 8
        Me.lblErrorMessage.Text = "Error Message : "
        '
        'btnMoveUpOneLevel
        '
        Me.btnMoveUpOneLevel.Location = New System.Drawing.Point(332, 269)
        Me.btnMoveUpOneLevel.Name = "btnMoveUpOneLevel"
        Me.btnMoveUpOneLevel.Size = New System.Drawing.Size(94, 23)
        Me.btnMoveUpOneLevel.TabIndex = 9
        Me.btnMoveUpOneLevel.Text = "Up One Level"
        Me.btnMoveUpOneLevel.UseVisualStyleBackColor = True
        Me.btnMoveUpOneLevel.Visible = False
        '
        'btnTrackingOff
        '
        Me.btnTrackingOff.Location = New System.Drawing.Point(332, 242)
        Me.btnTrackingOff.Name = "btnTrackingOff"
        Me.btnTrackingOff.Size = New System.Drawing.Size(93, 23)
        Me.btnTrackingOff.TabIndex = 10
        Me.btnTrackingOff.Text = "Toggle Tracking"
        Me.btnTrackingOff.UseVisualStyleBackColor = True
        '
        'chkShowAzAlt
        '
        Me.chkShowAzAlt.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkShowAzAlt.ForeColor = System.Drawing.Color.White
        Me.chkShowAzAlt.Location = New System.Drawing.Point(301, 20)
        Me.chkShowAzAlt.Name = "chkShowAzAlt"
        Me.chkShowAzAlt.Size = New System.Drawing.Size(129, 18)
        Me.chkShowAzAlt.TabIndex = 11
        Me.chkShowAzAlt.Text = "Show Alt/Az Data"
        Me.chkShowAzAlt.UseVisualStyleBackColor = True
        '
        'chkPECPos
        '
        Me.chkPECPos.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkPECPos.ForeColor = System.Drawing.Color.White
        Me.chkPECPos.Location = New System.Drawing.Point(301, 34)
        Me.chkPECPos.Name = "chkPECPos"
        Me.chkPECPos.Size = New System.Drawing.Size(129, 21)
        Me.chkPECPos.TabIndex = 12
        Me.chkPECPos.Text = "Show PEC Pos"
        Me.chkPECPos.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Button4)
        Me.GroupBox1.Controls.Add(Me.Button3)
        Me.GroupBox1.Controls.Add(Me.chkBoxViewCommandString)
        Me.GroupBox1.Controls.Add(Me.Button2)
        Me.GroupBox1.Controls.Add(Me.NumericUpDown1)
        Me.GroupBox1.Controls.Add(Me.CheckBox1)
        Me.GroupBox1.Controls.Add(Me.ListBox1)
        Me.GroupBox1.Controls.Add(Me.lstError)
        Me.GroupBox1.ForeColor = System.Drawing.Color.White
        Me.GroupBox1.Location = New System.Drawing.Point(442, 2)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(466, 621)
        Me.GroupBox1.TabIndex = 13
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Error Data"
        '
        'Button4
        '
        Me.Button4.ForeColor = System.Drawing.Color.Black
        Me.Button4.Location = New System.Drawing.Point(333, 293)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(108, 24)
        Me.Button4.TabIndex = 7
        Me.Button4.Text = "Copy Data"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.ForeColor = System.Drawing.Color.Black
        Me.Button3.Location = New System.Drawing.Point(199, 293)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(128, 22)
        Me.Button3.TabIndex = 6
        Me.Button3.Text = "Clear CommandStrings"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'chkBoxViewCommandString
        '
        Me.chkBoxViewCommandString.AutoSize = True
        Me.chkBoxViewCommandString.Checked = True
        Me.chkBoxViewCommandString.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkBoxViewCommandString.Location = New System.Drawing.Point(9, 296)
        Me.chkBoxViewCommandString.Name = "chkBoxViewCommandString"
        Me.chkBoxViewCommandString.Size = New System.Drawing.Size(178, 17)
        Me.chkBoxViewCommandString.TabIndex = 5
        Me.chkBoxViewCommandString.Text = "View Returned CommandStrings"
        Me.chkBoxViewCommandString.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.ForeColor = System.Drawing.Color.Black
        Me.Button2.Location = New System.Drawing.Point(324, 582)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(119, 25)
        Me.Button2.TabIndex = 4
        Me.Button2.Text = "Apply"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'NumericUpDown1
        '
        Me.NumericUpDown1.Location = New System.Drawing.Point(242, 584)
        Me.NumericUpDown1.Maximum = New Decimal(New Integer() {200, 0, 0, 0})
        Me.NumericUpDown1.Name = "NumericUpDown1"
        Me.NumericUpDown1.Size = New System.Drawing.Size(62, 20)
        Me.NumericUpDown1.TabIndex = 3
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(123, 587)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(113, 17)
        Me.CheckBox1.TabIndex = 2
        Me.CheckBox1.Text = "Use Waiting Time "
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'ListBox1
        '
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.HorizontalScrollbar = True
        Me.ListBox1.Location = New System.Drawing.Point(8, 332)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.ScrollAlwaysVisible = True
        Me.ListBox1.Size = New System.Drawing.Size(435, 238)
        Me.ListBox1.TabIndex = 1
        '
        'lstError
        '
        Me.lstError.Location = New System.Drawing.Point(13, 27)
        Me.lstError.Name = "lstError"
        Me.lstError.Size = New System.Drawing.Size(430, 256)
        Me.lstError.TabIndex = 0
        Me.lstError.UseCompatibleStateImageBehavior = False
        '
        'FormStatus
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(920, 677)
        Me.ControlBox = False
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.chkPECPos)
        Me.Controls.Add(Me.chkShowAzAlt)
        Me.Controls.Add(Me.btnTrackingOff)
        Me.Controls.Add(Me.btnMoveUpOneLevel)
        Me.Controls.Add(Me.pnlButtons)
        Me.Controls.Add(Me.lblErrorMessage)
        Me.Controls.Add(Me.chkStartTimer)
        Me.Controls.Add(Me.lblPulsarDisplay)
        Me.Controls.Add(Me.lblLST)
        Me.Controls.Add(Me.pnlSlewing)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.gbDetails)
        Me.Controls.Add(Me.lblTracking)
        Me.Controls.Add(Me.pnlCommands)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormStatus"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Pulsar Status"
        Me.gbDetails.ResumeLayout(False)
        Me.gbDetails.PerformLayout()
        Me.pnlCommands.ResumeLayout(False)
        Me.gbCommand.ResumeLayout(False)
        Me.gbCommand.PerformLayout()
        Me.pnlButtons.ResumeLayout(False)
        Me.pnlButtons.PerformLayout()
        Me.pnlSlewing.ResumeLayout(False)
        Me.gbSlewing.ResumeLayout(False)
        Me.gbSlewing.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents gbDetails As System.Windows.Forms.GroupBox
    Friend WithEvents lblTracking As System.Windows.Forms.Label
    Friend WithEvents lblSlewing As System.Windows.Forms.Label
    Friend WithEvents lblPulseguide As System.Windows.Forms.Label
    Friend WithEvents lblIsSlewing As System.Windows.Forms.Label
    Friend WithEvents lblMSRequeted As System.Windows.Forms.Label
    Friend WithEvents lblTrackingRequested As System.Windows.Forms.Label
    Friend WithEvents lblCommandBool As System.Windows.Forms.Label
    Friend WithEvents lblIsSlewingThrottle As System.Windows.Forms.Label
    Friend WithEvents lblPulseGuideStatus As System.Windows.Forms.Label
    Friend WithEvents lblIsMountParkingThrottle As System.Windows.Forms.Label
    Friend WithEvents lblAlignmentMode As System.Windows.Forms.Label
    Friend WithEvents lblParkStatus As System.Windows.Forms.Label
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents pnlCommands As System.Windows.Forms.Panel
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents btnShowCommandDataOnly As System.Windows.Forms.Button
    Friend WithEvents pnlSlewing As System.Windows.Forms.Panel
    Friend WithEvents btnSlewingDataOnly As System.Windows.Forms.Button
    Friend WithEvents gbSlewing As System.Windows.Forms.GroupBox
    Friend WithEvents btnShowAll As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents lblLST As System.Windows.Forms.Label
    Friend WithEvents lblPulsarDisplay As System.Windows.Forms.Label
    Friend WithEvents chkStartTimer As System.Windows.Forms.CheckBox
    Friend WithEvents lblErrorMessage As System.Windows.Forms.Label
    Friend WithEvents btnMoveUpOneLevel As System.Windows.Forms.Button
    Friend WithEvents gbCommand As System.Windows.Forms.GroupBox
    Friend WithEvents lblTargetRA As System.Windows.Forms.Label
    Friend WithEvents lblSexa As System.Windows.Forms.Label
    Friend WithEvents lblCommandBlind As System.Windows.Forms.Label
    Friend WithEvents lblALTCommand As System.Windows.Forms.Label
    Friend WithEvents lblAZCommand As System.Windows.Forms.Label
    Friend WithEvents lblLStCommand As System.Windows.Forms.Label
    Friend WithEvents lblDECCommand As System.Windows.Forms.Label
    Friend WithEvents lblRACommand As System.Windows.Forms.Label
    Friend WithEvents lblLSTThrottle As System.Windows.Forms.Label
    Friend WithEvents lblRAThrottle As System.Windows.Forms.Label
    Friend WithEvents lblLastRequest As System.Windows.Forms.Label
    Friend WithEvents lblAzThrottle As System.Windows.Forms.Label
    Friend WithEvents lblDECThrottle As System.Windows.Forms.Label
    Friend WithEvents lblAltThrottle As System.Windows.Forms.Label
    Friend WithEvents btnTrackingOff As System.Windows.Forms.Button
    Friend WithEvents btnPark As System.Windows.Forms.Button
    Friend WithEvents btnUnPark As System.Windows.Forms.Button
    Friend WithEvents chkShowAzAlt As System.Windows.Forms.CheckBox
    Friend WithEvents lblSyncToCoOrdinates As System.Windows.Forms.Label
    Friend WithEvents lblSyncToCoTarget As System.Windows.Forms.Label
    Friend WithEvents lblTargetDECValue As System.Windows.Forms.Label
    Friend WithEvents lblTargetRAValue As System.Windows.Forms.Label
    Friend WithEvents lblTrackingRead As System.Windows.Forms.Label
    Friend WithEvents chkPECPos As System.Windows.Forms.CheckBox
    Friend WithEvents lblPECPos As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lstError As System.Windows.Forms.ListView
    Friend WithEvents btnDummyTimeOut As System.Windows.Forms.Button
    Friend WithEvents chkBoxThrowError As System.Windows.Forms.CheckBox
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents NumericUpDown1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents chkBoxViewCommandString As System.Windows.Forms.CheckBox
    Friend WithEvents Button4 As System.Windows.Forms.Button

End Class
