Partial Class SetupDialogForm
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.Label2 = New System.Windows.Forms.Label
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.btnFindHome = New System.Windows.Forms.Button
        Me.btnTracking = New System.Windows.Forms.Button
        Me.btnSetPark = New System.Windows.Forms.Button
        Me.btnPark = New System.Windows.Forms.Button
        Me.cbxUserLXFormat = New System.Windows.Forms.CheckBox
        Me.cbxUserFirmware = New System.Windows.Forms.CheckBox
        Me.cbxUserHardware = New System.Windows.Forms.CheckBox
        Me.rtnUser = New System.Windows.Forms.RadioButton
        Me.rtnPhoto = New System.Windows.Forms.RadioButton
        Me.rtnUniversal = New System.Windows.Forms.RadioButton
        Me.cbxComPort = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.btnConnect = New System.Windows.Forms.Button
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.nudTimeZone = New System.Windows.Forms.NumericUpDown
        Me.nudYearDate = New System.Windows.Forms.NumericUpDown
        Me.nudMonthDate = New System.Windows.Forms.NumericUpDown
        Me.nudDayDate = New System.Windows.Forms.NumericUpDown
        Me.Label55 = New System.Windows.Forms.Label
        Me.Label56 = New System.Windows.Forms.Label
        Me.Label57 = New System.Windows.Forms.Label
        Me.nudSecTime = New System.Windows.Forms.NumericUpDown
        Me.nudMinTime = New System.Windows.Forms.NumericUpDown
        Me.nudHourTime = New System.Windows.Forms.NumericUpDown
        Me.nudElevation = New System.Windows.Forms.NumericUpDown
        Me.nudSecLongitude = New System.Windows.Forms.NumericUpDown
        Me.nudMinLongitude = New System.Windows.Forms.NumericUpDown
        Me.nudDegLongitude = New System.Windows.Forms.NumericUpDown
        Me.Label48 = New System.Windows.Forms.Label
        Me.Label53 = New System.Windows.Forms.Label
        Me.Label54 = New System.Windows.Forms.Label
        Me.nudSecLatitude = New System.Windows.Forms.NumericUpDown
        Me.nudMinLatitude = New System.Windows.Forms.NumericUpDown
        Me.nudDegLatitude = New System.Windows.Forms.NumericUpDown
        Me.btnTimeSet = New System.Windows.Forms.Button
        Me.Label21 = New System.Windows.Forms.Label
        Me.btnPCTimeSet = New System.Windows.Forms.Button
        Me.cbxDayLightON = New System.Windows.Forms.CheckBox
        Me.Label20 = New System.Windows.Forms.Label
        Me.Label19 = New System.Windows.Forms.Label
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label17 = New System.Windows.Forms.Label
        Me.Label18 = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.cbxLongitude = New System.Windows.Forms.ComboBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.cbxLatitude = New System.Windows.Forms.ComboBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.cbxUseLFFormat = New System.Windows.Forms.CheckBox
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.nudDiameter = New System.Windows.Forms.NumericUpDown
        Me.nudFocalLength = New System.Windows.Forms.NumericUpDown
        Me.nudArea = New System.Windows.Forms.NumericUpDown
        Me.Label26 = New System.Windows.Forms.Label
        Me.Label27 = New System.Windows.Forms.Label
        Me.Label24 = New System.Windows.Forms.Label
        Me.Label25 = New System.Windows.Forms.Label
        Me.Label22 = New System.Windows.Forms.Label
        Me.Label23 = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.rtnEast = New System.Windows.Forms.RadioButton
        Me.rtnWest = New System.Windows.Forms.RadioButton
        Me.rtnGermanPolar = New System.Windows.Forms.RadioButton
        Me.rtnPolar = New System.Windows.Forms.RadioButton
        Me.rtnAltAz = New System.Windows.Forms.RadioButton
        Me.TabPage4 = New System.Windows.Forms.TabPage
        Me.Label35 = New System.Windows.Forms.Label
        Me.GroupBox5 = New System.Windows.Forms.GroupBox
        Me.nudDecMotorAngle = New System.Windows.Forms.NumericUpDown
        Me.nudDecGear = New System.Windows.Forms.NumericUpDown
        Me.nudDecWorm = New System.Windows.Forms.NumericUpDown
        Me.Label31 = New System.Windows.Forms.Label
        Me.Label32 = New System.Windows.Forms.Label
        Me.Label33 = New System.Windows.Forms.Label
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.nudRaMotorAngle = New System.Windows.Forms.NumericUpDown
        Me.nudRaGear = New System.Windows.Forms.NumericUpDown
        Me.nudRaWorm = New System.Windows.Forms.NumericUpDown
        Me.Label28 = New System.Windows.Forms.Label
        Me.Label29 = New System.Windows.Forms.Label
        Me.Label30 = New System.Windows.Forms.Label
        Me.TabPage5 = New System.Windows.Forms.TabPage
        Me.Label8 = New System.Windows.Forms.Label
        Me.GroupBox7 = New System.Windows.Forms.GroupBox
        Me.rtnLunar = New System.Windows.Forms.RadioButton
        Me.rtnSolar = New System.Windows.Forms.RadioButton
        Me.rtnSidereal = New System.Windows.Forms.RadioButton
        Me.GroupBox8 = New System.Windows.Forms.GroupBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.labRate2x = New System.Windows.Forms.Label
        Me.cbxRate2x = New System.Windows.Forms.ComboBox
        Me.Label40 = New System.Windows.Forms.Label
        Me.labRateBacklash = New System.Windows.Forms.Label
        Me.cbxRateBacklash = New System.Windows.Forms.ComboBox
        Me.Label42 = New System.Windows.Forms.Label
        Me.labRateGoto = New System.Windows.Forms.Label
        Me.cbxRateGoto = New System.Windows.Forms.ComboBox
        Me.Label38 = New System.Windows.Forms.Label
        Me.labRate16x = New System.Windows.Forms.Label
        Me.cbxRate16x = New System.Windows.Forms.ComboBox
        Me.Label36 = New System.Windows.Forms.Label
        Me.labRate8x = New System.Windows.Forms.Label
        Me.cbxRate8x = New System.Windows.Forms.ComboBox
        Me.TabPage7 = New System.Windows.Forms.TabPage
        Me.GroupBox16 = New System.Windows.Forms.GroupBox
        Me.rtnRoboType = New System.Windows.Forms.RadioButton
        Me.rtnFocuserType = New System.Windows.Forms.RadioButton
        Me.cbxFocuserHandBox = New System.Windows.Forms.CheckBox
        Me.GroupBox6 = New System.Windows.Forms.GroupBox
        Me.rtnFocuserAbsolute = New System.Windows.Forms.RadioButton
        Me.rtnFocuserRelative = New System.Windows.Forms.RadioButton
        Me.GroupBox13 = New System.Windows.Forms.GroupBox
        Me.nudFocuserPosition = New System.Windows.Forms.NumericUpDown
        Me.GroupBox14 = New System.Windows.Forms.GroupBox
        Me.Label14 = New System.Windows.Forms.Label
        Me.rtnFocuserBacklashOut = New System.Windows.Forms.RadioButton
        Me.nudFocuserMaxStep = New System.Windows.Forms.NumericUpDown
        Me.nudFocuserBacklash = New System.Windows.Forms.NumericUpDown
        Me.Label15 = New System.Windows.Forms.Label
        Me.rtnFocuserBacklashIn = New System.Windows.Forms.RadioButton
        Me.GroupBox15 = New System.Windows.Forms.GroupBox
        Me.nudFocuserStepSpeed = New System.Windows.Forms.NumericUpDown
        Me.Label37 = New System.Windows.Forms.Label
        Me.TabPage6 = New System.Windows.Forms.TabPage
        Me.GroupBox12 = New System.Windows.Forms.GroupBox
        Me.rtnRoboAbsolute = New System.Windows.Forms.RadioButton
        Me.rtnRoboRelative = New System.Windows.Forms.RadioButton
        Me.GroupBox11 = New System.Windows.Forms.GroupBox
        Me.nudRoboPosition = New System.Windows.Forms.NumericUpDown
        Me.GroupBox10 = New System.Windows.Forms.GroupBox
        Me.Label34 = New System.Windows.Forms.Label
        Me.rtnRoboBacklashOut = New System.Windows.Forms.RadioButton
        Me.rtnRoboBacklashIn = New System.Windows.Forms.RadioButton
        Me.nudRoboMaxStep = New System.Windows.Forms.NumericUpDown
        Me.nudRoboBacklash = New System.Windows.Forms.NumericUpDown
        Me.Label50 = New System.Windows.Forms.Label
        Me.GroupBox9 = New System.Windows.Forms.GroupBox
        Me.nudRoboStepDegrees = New System.Windows.Forms.NumericUpDown
        Me.nudRoboStepSize = New System.Windows.Forms.NumericUpDown
        Me.nudRoboStepDelay = New System.Windows.Forms.NumericUpDown
        Me.nudRoboDutyCycle = New System.Windows.Forms.NumericUpDown
        Me.Label51 = New System.Windows.Forms.Label
        Me.Label52 = New System.Windows.Forms.Label
        Me.Label46 = New System.Windows.Forms.Label
        Me.Label47 = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.labTracking = New System.Windows.Forms.Label
        Me.cbxIsMoving = New System.Windows.Forms.CheckBox
        Me.cbxSlewing = New System.Windows.Forms.CheckBox
        Me.cbxSync = New System.Windows.Forms.CheckBox
        Me.cbxTracking = New System.Windows.Forms.CheckBox
        Me.cbxAtPark = New System.Windows.Forms.CheckBox
        Me.cbxAtHome = New System.Windows.Forms.CheckBox
        Me.cbxConnected = New System.Windows.Forms.CheckBox
        Me.btnRelaise1 = New System.Windows.Forms.Button
        Me.btnRelaise3 = New System.Windows.Forms.Button
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnSet = New System.Windows.Forms.Button
        Me.btnRelaise4 = New System.Windows.Forms.Button
        Me.btnRelaise2 = New System.Windows.Forms.Button
        Me.timTicker = New System.Windows.Forms.Timer(Me.components)
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.nudTimeZone, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudYearDate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMonthDate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudDayDate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudSecTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMinTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudHourTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudElevation, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudSecLongitude, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMinLongitude, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudDegLongitude, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudSecLatitude, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMinLatitude, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudDegLatitude, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        CType(Me.nudDiameter, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudFocalLength, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudArea, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        CType(Me.nudDecMotorAngle, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudDecGear, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudDecWorm, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        CType(Me.nudRaMotorAngle, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudRaGear, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudRaWorm, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage5.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        Me.GroupBox8.SuspendLayout()
        Me.TabPage7.SuspendLayout()
        Me.GroupBox16.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.GroupBox13.SuspendLayout()
        CType(Me.nudFocuserPosition, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox14.SuspendLayout()
        CType(Me.nudFocuserMaxStep, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudFocuserBacklash, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox15.SuspendLayout()
        CType(Me.nudFocuserStepSpeed, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage6.SuspendLayout()
        Me.GroupBox12.SuspendLayout()
        Me.GroupBox11.SuspendLayout()
        CType(Me.nudRoboPosition, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox10.SuspendLayout()
        CType(Me.nudRoboMaxStep, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudRoboBacklash, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox9.SuspendLayout()
        CType(Me.nudRoboStepDegrees, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudRoboStepSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudRoboStepDelay, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudRoboDutyCycle, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(87, 330)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(201, 13)
        Me.Label2.TabIndex = 94
        Me.Label2.Text = "Copyright by Alex Sample, Vienna 2009"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Controls.Add(Me.TabPage5)
        Me.TabControl1.Controls.Add(Me.TabPage7)
        Me.TabControl1.Controls.Add(Me.TabPage6)
        Me.TabControl1.Location = New System.Drawing.Point(132, 12)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(430, 262)
        Me.TabControl1.TabIndex = 89
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.Color.Transparent
        Me.TabPage1.Controls.Add(Me.btnFindHome)
        Me.TabPage1.Controls.Add(Me.btnTracking)
        Me.TabPage1.Controls.Add(Me.btnSetPark)
        Me.TabPage1.Controls.Add(Me.btnPark)
        Me.TabPage1.Controls.Add(Me.cbxUserLXFormat)
        Me.TabPage1.Controls.Add(Me.cbxUserFirmware)
        Me.TabPage1.Controls.Add(Me.cbxUserHardware)
        Me.TabPage1.Controls.Add(Me.rtnUser)
        Me.TabPage1.Controls.Add(Me.rtnPhoto)
        Me.TabPage1.Controls.Add(Me.rtnUniversal)
        Me.TabPage1.Controls.Add(Me.cbxComPort)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.btnConnect)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(422, 236)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "COM"
        '
        'btnFindHome
        '
        Me.btnFindHome.Location = New System.Drawing.Point(316, 190)
        Me.btnFindHome.Name = "btnFindHome"
        Me.btnFindHome.Size = New System.Drawing.Size(75, 23)
        Me.btnFindHome.TabIndex = 13
        Me.btnFindHome.Text = "FindHome"
        Me.btnFindHome.UseVisualStyleBackColor = True
        '
        'btnTracking
        '
        Me.btnTracking.Location = New System.Drawing.Point(316, 78)
        Me.btnTracking.Name = "btnTracking"
        Me.btnTracking.Size = New System.Drawing.Size(75, 23)
        Me.btnTracking.TabIndex = 12
        Me.btnTracking.Text = "Tracking"
        Me.btnTracking.UseVisualStyleBackColor = True
        '
        'btnSetPark
        '
        Me.btnSetPark.Location = New System.Drawing.Point(316, 161)
        Me.btnSetPark.Name = "btnSetPark"
        Me.btnSetPark.Size = New System.Drawing.Size(75, 23)
        Me.btnSetPark.TabIndex = 8
        Me.btnSetPark.Text = "SetPark"
        Me.btnSetPark.UseVisualStyleBackColor = True
        '
        'btnPark
        '
        Me.btnPark.Location = New System.Drawing.Point(316, 132)
        Me.btnPark.Name = "btnPark"
        Me.btnPark.Size = New System.Drawing.Size(75, 23)
        Me.btnPark.TabIndex = 9
        Me.btnPark.Text = "Park"
        Me.btnPark.UseVisualStyleBackColor = True
        '
        'cbxUserLXFormat
        '
        Me.cbxUserLXFormat.AutoSize = True
        Me.cbxUserLXFormat.Location = New System.Drawing.Point(71, 193)
        Me.cbxUserLXFormat.Name = "cbxUserLXFormat"
        Me.cbxUserLXFormat.Size = New System.Drawing.Size(150, 17)
        Me.cbxUserLXFormat.TabIndex = 11
        Me.cbxUserLXFormat.Text = "Can Long  LX200 - Format"
        Me.cbxUserLXFormat.UseVisualStyleBackColor = True
        '
        'cbxUserFirmware
        '
        Me.cbxUserFirmware.AutoSize = True
        Me.cbxUserFirmware.Location = New System.Drawing.Point(71, 170)
        Me.cbxUserFirmware.Name = "cbxUserFirmware"
        Me.cbxUserFirmware.Size = New System.Drawing.Size(149, 17)
        Me.cbxUserFirmware.TabIndex = 10
        Me.cbxUserFirmware.Text = "Firmware lower then V5.xx"
        Me.cbxUserFirmware.UseVisualStyleBackColor = True
        '
        'cbxUserHardware
        '
        Me.cbxUserHardware.AutoSize = True
        Me.cbxUserHardware.Location = New System.Drawing.Point(71, 147)
        Me.cbxUserHardware.Name = "cbxUserHardware"
        Me.cbxUserHardware.Size = New System.Drawing.Size(91, 17)
        Me.cbxUserHardware.TabIndex = 9
        Me.cbxUserHardware.Text = "Internal Clock"
        Me.cbxUserHardware.UseVisualStyleBackColor = True
        '
        'rtnUser
        '
        Me.rtnUser.AutoSize = True
        Me.rtnUser.Location = New System.Drawing.Point(35, 124)
        Me.rtnUser.Name = "rtnUser"
        Me.rtnUser.Size = New System.Drawing.Size(143, 17)
        Me.rtnUser.TabIndex = 8
        Me.rtnUser.TabStop = True
        Me.rtnUser.Text = "User setting for hardware"
        Me.rtnUser.UseVisualStyleBackColor = True
        '
        'rtnPhoto
        '
        Me.rtnPhoto.AutoSize = True
        Me.rtnPhoto.Location = New System.Drawing.Point(35, 101)
        Me.rtnPhoto.Name = "rtnPhoto"
        Me.rtnPhoto.Size = New System.Drawing.Size(240, 17)
        Me.rtnPhoto.TabIndex = 7
        Me.rtnPhoto.TabStop = True
        Me.rtnPhoto.Text = "Little Foot Elegance Photo (Version up V5.82)"
        Me.rtnPhoto.UseVisualStyleBackColor = True
        '
        'rtnUniversal
        '
        Me.rtnUniversal.AutoSize = True
        Me.rtnUniversal.Location = New System.Drawing.Point(35, 78)
        Me.rtnUniversal.Name = "rtnUniversal"
        Me.rtnUniversal.Size = New System.Drawing.Size(194, 17)
        Me.rtnUniversal.TabIndex = 6
        Me.rtnUniversal.TabStop = True
        Me.rtnUniversal.Text = "Universal LittleFoot / MCU - Update"
        Me.rtnUniversal.UseVisualStyleBackColor = True
        '
        'cbxComPort
        '
        Me.cbxComPort.FormattingEnabled = True
        Me.cbxComPort.Location = New System.Drawing.Point(70, 32)
        Me.cbxComPort.Name = "cbxComPort"
        Me.cbxComPort.Size = New System.Drawing.Size(83, 21)
        Me.cbxComPort.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(32, 35)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(32, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Port :"
        '
        'btnConnect
        '
        Me.btnConnect.Location = New System.Drawing.Point(154, 31)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(75, 23)
        Me.btnConnect.TabIndex = 5
        Me.btnConnect.Text = "Connect"
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.Color.Transparent
        Me.TabPage2.Controls.Add(Me.nudTimeZone)
        Me.TabPage2.Controls.Add(Me.nudYearDate)
        Me.TabPage2.Controls.Add(Me.nudMonthDate)
        Me.TabPage2.Controls.Add(Me.nudDayDate)
        Me.TabPage2.Controls.Add(Me.Label55)
        Me.TabPage2.Controls.Add(Me.Label56)
        Me.TabPage2.Controls.Add(Me.Label57)
        Me.TabPage2.Controls.Add(Me.nudSecTime)
        Me.TabPage2.Controls.Add(Me.nudMinTime)
        Me.TabPage2.Controls.Add(Me.nudHourTime)
        Me.TabPage2.Controls.Add(Me.nudElevation)
        Me.TabPage2.Controls.Add(Me.nudSecLongitude)
        Me.TabPage2.Controls.Add(Me.nudMinLongitude)
        Me.TabPage2.Controls.Add(Me.nudDegLongitude)
        Me.TabPage2.Controls.Add(Me.Label48)
        Me.TabPage2.Controls.Add(Me.Label53)
        Me.TabPage2.Controls.Add(Me.Label54)
        Me.TabPage2.Controls.Add(Me.nudSecLatitude)
        Me.TabPage2.Controls.Add(Me.nudMinLatitude)
        Me.TabPage2.Controls.Add(Me.nudDegLatitude)
        Me.TabPage2.Controls.Add(Me.btnTimeSet)
        Me.TabPage2.Controls.Add(Me.Label21)
        Me.TabPage2.Controls.Add(Me.btnPCTimeSet)
        Me.TabPage2.Controls.Add(Me.cbxDayLightON)
        Me.TabPage2.Controls.Add(Me.Label20)
        Me.TabPage2.Controls.Add(Me.Label19)
        Me.TabPage2.Controls.Add(Me.Label16)
        Me.TabPage2.Controls.Add(Me.Label17)
        Me.TabPage2.Controls.Add(Me.Label18)
        Me.TabPage2.Controls.Add(Me.Label12)
        Me.TabPage2.Controls.Add(Me.Label11)
        Me.TabPage2.Controls.Add(Me.Label10)
        Me.TabPage2.Controls.Add(Me.cbxLongitude)
        Me.TabPage2.Controls.Add(Me.Label9)
        Me.TabPage2.Controls.Add(Me.Label5)
        Me.TabPage2.Controls.Add(Me.Label4)
        Me.TabPage2.Controls.Add(Me.Label6)
        Me.TabPage2.Controls.Add(Me.cbxLatitude)
        Me.TabPage2.Controls.Add(Me.Label7)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(422, 236)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Location"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'nudTimeZone
        '
        Me.nudTimeZone.Location = New System.Drawing.Point(109, 187)
        Me.nudTimeZone.Maximum = New Decimal(New Integer() {12, 0, 0, 0})
        Me.nudTimeZone.Minimum = New Decimal(New Integer() {12, 0, 0, -2147483648})
        Me.nudTimeZone.Name = "nudTimeZone"
        Me.nudTimeZone.Size = New System.Drawing.Size(43, 20)
        Me.nudTimeZone.TabIndex = 89
        Me.nudTimeZone.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'nudYearDate
        '
        Me.nudYearDate.Location = New System.Drawing.Point(233, 160)
        Me.nudYearDate.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.nudYearDate.Name = "nudYearDate"
        Me.nudYearDate.Size = New System.Drawing.Size(57, 20)
        Me.nudYearDate.TabIndex = 88
        Me.nudYearDate.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nudYearDate.Value = New Decimal(New Integer() {2009, 0, 0, 0})
        '
        'nudMonthDate
        '
        Me.nudMonthDate.Location = New System.Drawing.Point(171, 160)
        Me.nudMonthDate.Maximum = New Decimal(New Integer() {12, 0, 0, 0})
        Me.nudMonthDate.Name = "nudMonthDate"
        Me.nudMonthDate.Size = New System.Drawing.Size(43, 20)
        Me.nudMonthDate.TabIndex = 87
        Me.nudMonthDate.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nudMonthDate.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nudDayDate
        '
        Me.nudDayDate.Location = New System.Drawing.Point(109, 160)
        Me.nudDayDate.Maximum = New Decimal(New Integer() {31, 0, 0, 0})
        Me.nudDayDate.Name = "nudDayDate"
        Me.nudDayDate.Size = New System.Drawing.Size(43, 20)
        Me.nudDayDate.TabIndex = 86
        Me.nudDayDate.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nudDayDate.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label55
        '
        Me.Label55.AutoSize = True
        Me.Label55.Location = New System.Drawing.Point(292, 163)
        Me.Label55.Name = "Label55"
        Me.Label55.Size = New System.Drawing.Size(14, 13)
        Me.Label55.TabIndex = 85
        Me.Label55.Text = "Y"
        '
        'Label56
        '
        Me.Label56.AutoSize = True
        Me.Label56.Location = New System.Drawing.Point(216, 163)
        Me.Label56.Name = "Label56"
        Me.Label56.Size = New System.Drawing.Size(16, 13)
        Me.Label56.TabIndex = 84
        Me.Label56.Text = "M"
        '
        'Label57
        '
        Me.Label57.AutoSize = True
        Me.Label57.Location = New System.Drawing.Point(154, 163)
        Me.Label57.Name = "Label57"
        Me.Label57.Size = New System.Drawing.Size(15, 13)
        Me.Label57.TabIndex = 83
        Me.Label57.Text = "D"
        '
        'nudSecTime
        '
        Me.nudSecTime.Location = New System.Drawing.Point(233, 133)
        Me.nudSecTime.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.nudSecTime.Name = "nudSecTime"
        Me.nudSecTime.Size = New System.Drawing.Size(43, 20)
        Me.nudSecTime.TabIndex = 82
        Me.nudSecTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'nudMinTime
        '
        Me.nudMinTime.Location = New System.Drawing.Point(171, 133)
        Me.nudMinTime.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.nudMinTime.Name = "nudMinTime"
        Me.nudMinTime.Size = New System.Drawing.Size(43, 20)
        Me.nudMinTime.TabIndex = 81
        Me.nudMinTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'nudHourTime
        '
        Me.nudHourTime.Location = New System.Drawing.Point(109, 133)
        Me.nudHourTime.Maximum = New Decimal(New Integer() {23, 0, 0, 0})
        Me.nudHourTime.Name = "nudHourTime"
        Me.nudHourTime.Size = New System.Drawing.Size(43, 20)
        Me.nudHourTime.TabIndex = 80
        Me.nudHourTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'nudElevation
        '
        Me.nudElevation.DecimalPlaces = 2
        Me.nudElevation.Location = New System.Drawing.Point(103, 82)
        Me.nudElevation.Maximum = New Decimal(New Integer() {1000000, 0, 0, 131072})
        Me.nudElevation.Name = "nudElevation"
        Me.nudElevation.Size = New System.Drawing.Size(74, 20)
        Me.nudElevation.TabIndex = 79
        Me.nudElevation.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'nudSecLongitude
        '
        Me.nudSecLongitude.Enabled = False
        Me.nudSecLongitude.Location = New System.Drawing.Point(292, 55)
        Me.nudSecLongitude.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.nudSecLongitude.Name = "nudSecLongitude"
        Me.nudSecLongitude.Size = New System.Drawing.Size(43, 20)
        Me.nudSecLongitude.TabIndex = 78
        Me.nudSecLongitude.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'nudMinLongitude
        '
        Me.nudMinLongitude.Location = New System.Drawing.Point(230, 55)
        Me.nudMinLongitude.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.nudMinLongitude.Name = "nudMinLongitude"
        Me.nudMinLongitude.Size = New System.Drawing.Size(43, 20)
        Me.nudMinLongitude.TabIndex = 77
        Me.nudMinLongitude.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'nudDegLongitude
        '
        Me.nudDegLongitude.Location = New System.Drawing.Point(162, 55)
        Me.nudDegLongitude.Maximum = New Decimal(New Integer() {180, 0, 0, 0})
        Me.nudDegLongitude.Name = "nudDegLongitude"
        Me.nudDegLongitude.Size = New System.Drawing.Size(49, 20)
        Me.nudDegLongitude.TabIndex = 76
        Me.nudDegLongitude.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label48
        '
        Me.Label48.AutoSize = True
        Me.Label48.Location = New System.Drawing.Point(337, 58)
        Me.Label48.Name = "Label48"
        Me.Label48.Size = New System.Drawing.Size(12, 13)
        Me.Label48.TabIndex = 75
        Me.Label48.Text = """"
        '
        'Label53
        '
        Me.Label53.AutoSize = True
        Me.Label53.Location = New System.Drawing.Point(275, 58)
        Me.Label53.Name = "Label53"
        Me.Label53.Size = New System.Drawing.Size(9, 13)
        Me.Label53.TabIndex = 74
        Me.Label53.Text = "'"
        '
        'Label54
        '
        Me.Label54.AutoSize = True
        Me.Label54.Location = New System.Drawing.Point(213, 58)
        Me.Label54.Name = "Label54"
        Me.Label54.Size = New System.Drawing.Size(11, 13)
        Me.Label54.TabIndex = 73
        Me.Label54.Text = "°"
        '
        'nudSecLatitude
        '
        Me.nudSecLatitude.Enabled = False
        Me.nudSecLatitude.Location = New System.Drawing.Point(292, 29)
        Me.nudSecLatitude.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.nudSecLatitude.Name = "nudSecLatitude"
        Me.nudSecLatitude.Size = New System.Drawing.Size(43, 20)
        Me.nudSecLatitude.TabIndex = 72
        Me.nudSecLatitude.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'nudMinLatitude
        '
        Me.nudMinLatitude.Location = New System.Drawing.Point(230, 29)
        Me.nudMinLatitude.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.nudMinLatitude.Name = "nudMinLatitude"
        Me.nudMinLatitude.Size = New System.Drawing.Size(43, 20)
        Me.nudMinLatitude.TabIndex = 71
        Me.nudMinLatitude.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'nudDegLatitude
        '
        Me.nudDegLatitude.Location = New System.Drawing.Point(162, 29)
        Me.nudDegLatitude.Maximum = New Decimal(New Integer() {90, 0, 0, 0})
        Me.nudDegLatitude.Name = "nudDegLatitude"
        Me.nudDegLatitude.Size = New System.Drawing.Size(49, 20)
        Me.nudDegLatitude.TabIndex = 70
        Me.nudDegLatitude.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'btnTimeSet
        '
        Me.btnTimeSet.Location = New System.Drawing.Point(326, 169)
        Me.btnTimeSet.Name = "btnTimeSet"
        Me.btnTimeSet.Size = New System.Drawing.Size(75, 23)
        Me.btnTimeSet.TabIndex = 55
        Me.btnTimeSet.Text = "Edit Time"
        Me.btnTimeSet.UseVisualStyleBackColor = True
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(154, 188)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(13, 13)
        Me.Label21.TabIndex = 37
        Me.Label21.Text = "h"
        '
        'btnPCTimeSet
        '
        Me.btnPCTimeSet.Location = New System.Drawing.Point(326, 198)
        Me.btnPCTimeSet.Name = "btnPCTimeSet"
        Me.btnPCTimeSet.Size = New System.Drawing.Size(75, 23)
        Me.btnPCTimeSet.TabIndex = 36
        Me.btnPCTimeSet.Text = "Set PC Time"
        Me.btnPCTimeSet.UseVisualStyleBackColor = True
        '
        'cbxDayLightON
        '
        Me.cbxDayLightON.AutoSize = True
        Me.cbxDayLightON.Location = New System.Drawing.Point(179, 190)
        Me.cbxDayLightON.Name = "cbxDayLightON"
        Me.cbxDayLightON.Size = New System.Drawing.Size(87, 17)
        Me.cbxDayLightON.TabIndex = 35
        Me.cbxDayLightON.Text = "DayLight ON"
        Me.cbxDayLightON.UseVisualStyleBackColor = True
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(32, 188)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(64, 13)
        Me.Label20.TabIndex = 33
        Me.Label20.Text = "Time Zone :"
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(32, 162)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(65, 13)
        Me.Label19.TabIndex = 32
        Me.Label19.Text = "Local Date :"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(278, 136)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(12, 13)
        Me.Label16.TabIndex = 31
        Me.Label16.Text = "s"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(216, 136)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(15, 13)
        Me.Label17.TabIndex = 29
        Me.Label17.Text = "m"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(154, 136)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(13, 13)
        Me.Label18.TabIndex = 27
        Me.Label18.Text = "h"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(32, 136)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(65, 13)
        Me.Label12.TabIndex = 19
        Me.Label12.Text = "Local Time :"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(179, 84)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(34, 13)
        Me.Label11.TabIndex = 18
        Me.Label11.Text = "Meter"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(32, 84)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(57, 13)
        Me.Label10.TabIndex = 16
        Me.Label10.Text = "Elevation :"
        '
        'cbxLongitude
        '
        Me.cbxLongitude.FormattingEnabled = True
        Me.cbxLongitude.Location = New System.Drawing.Point(103, 55)
        Me.cbxLongitude.Name = "cbxLongitude"
        Me.cbxLongitude.Size = New System.Drawing.Size(43, 21)
        Me.cbxLongitude.TabIndex = 10
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(32, 58)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(60, 13)
        Me.Label9.TabIndex = 8
        Me.Label9.Text = "Longitude :"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(337, 32)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(12, 13)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = """"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(275, 32)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(9, 13)
        Me.Label4.TabIndex = 5
        Me.Label4.Text = "'"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(213, 32)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(11, 13)
        Me.Label6.TabIndex = 3
        Me.Label6.Text = "°"
        '
        'cbxLatitude
        '
        Me.cbxLatitude.FormattingEnabled = True
        Me.cbxLatitude.Location = New System.Drawing.Point(103, 29)
        Me.cbxLatitude.Name = "cbxLatitude"
        Me.cbxLatitude.Size = New System.Drawing.Size(43, 21)
        Me.cbxLatitude.TabIndex = 2
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(32, 32)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(51, 13)
        Me.Label7.TabIndex = 0
        Me.Label7.Text = "Latitude :"
        '
        'TabPage3
        '
        Me.TabPage3.BackColor = System.Drawing.Color.Transparent
        Me.TabPage3.Controls.Add(Me.cbxUseLFFormat)
        Me.TabPage3.Controls.Add(Me.GroupBox4)
        Me.TabPage3.Controls.Add(Me.GroupBox2)
        Me.TabPage3.ForeColor = System.Drawing.Color.Transparent
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(422, 236)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Telescope"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'cbxUseLFFormat
        '
        Me.cbxUseLFFormat.AutoSize = True
        Me.cbxUseLFFormat.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbxUseLFFormat.Location = New System.Drawing.Point(162, 158)
        Me.cbxUseLFFormat.Name = "cbxUseLFFormat"
        Me.cbxUseLFFormat.Size = New System.Drawing.Size(170, 17)
        Me.cbxUseLFFormat.TabIndex = 2
        Me.cbxUseLFFormat.Text = "Set LittleFoot Format (SHORT)"
        Me.cbxUseLFFormat.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.nudDiameter)
        Me.GroupBox4.Controls.Add(Me.nudFocalLength)
        Me.GroupBox4.Controls.Add(Me.nudArea)
        Me.GroupBox4.Controls.Add(Me.Label26)
        Me.GroupBox4.Controls.Add(Me.Label27)
        Me.GroupBox4.Controls.Add(Me.Label24)
        Me.GroupBox4.Controls.Add(Me.Label25)
        Me.GroupBox4.Controls.Add(Me.Label22)
        Me.GroupBox4.Controls.Add(Me.Label23)
        Me.GroupBox4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.GroupBox4.Location = New System.Drawing.Point(149, 15)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(259, 128)
        Me.GroupBox4.TabIndex = 1
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Aperture"
        '
        'nudDiameter
        '
        Me.nudDiameter.DecimalPlaces = 2
        Me.nudDiameter.Location = New System.Drawing.Point(113, 81)
        Me.nudDiameter.Maximum = New Decimal(New Integer() {9999900, 0, 0, 131072})
        Me.nudDiameter.Name = "nudDiameter"
        Me.nudDiameter.Size = New System.Drawing.Size(74, 20)
        Me.nudDiameter.TabIndex = 82
        Me.nudDiameter.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'nudFocalLength
        '
        Me.nudFocalLength.DecimalPlaces = 2
        Me.nudFocalLength.Location = New System.Drawing.Point(113, 55)
        Me.nudFocalLength.Maximum = New Decimal(New Integer() {9999900, 0, 0, 131072})
        Me.nudFocalLength.Name = "nudFocalLength"
        Me.nudFocalLength.Size = New System.Drawing.Size(74, 20)
        Me.nudFocalLength.TabIndex = 81
        Me.nudFocalLength.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'nudArea
        '
        Me.nudArea.DecimalPlaces = 2
        Me.nudArea.Location = New System.Drawing.Point(113, 29)
        Me.nudArea.Maximum = New Decimal(New Integer() {9999900, 0, 0, 131072})
        Me.nudArea.Name = "nudArea"
        Me.nudArea.Size = New System.Drawing.Size(74, 20)
        Me.nudArea.TabIndex = 80
        Me.nudArea.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(188, 84)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(23, 13)
        Me.Label26.TabIndex = 46
        Me.Label26.Text = "mm"
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(32, 84)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(55, 13)
        Me.Label27.TabIndex = 44
        Me.Label27.Text = "Diameter :"
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(188, 60)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(23, 13)
        Me.Label24.TabIndex = 43
        Me.Label24.Text = "mm"
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(32, 58)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(75, 13)
        Me.Label25.TabIndex = 41
        Me.Label25.Text = "Focal Length :"
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(188, 31)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(26, 13)
        Me.Label22.TabIndex = 40
        Me.Label22.Text = "mm²"
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(32, 32)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(35, 13)
        Me.Label23.TabIndex = 38
        Me.Label23.Text = "Area :"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Panel1)
        Me.GroupBox2.Controls.Add(Me.rtnGermanPolar)
        Me.GroupBox2.Controls.Add(Me.rtnPolar)
        Me.GroupBox2.Controls.Add(Me.rtnAltAz)
        Me.GroupBox2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.GroupBox2.Location = New System.Drawing.Point(15, 15)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(128, 183)
        Me.GroupBox2.TabIndex = 0
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Agliment"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.rtnEast)
        Me.Panel1.Controls.Add(Me.rtnWest)
        Me.Panel1.Location = New System.Drawing.Point(40, 111)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(53, 49)
        Me.Panel1.TabIndex = 8
        '
        'rtnEast
        '
        Me.rtnEast.AutoSize = True
        Me.rtnEast.Location = New System.Drawing.Point(0, 0)
        Me.rtnEast.Name = "rtnEast"
        Me.rtnEast.Size = New System.Drawing.Size(46, 17)
        Me.rtnEast.TabIndex = 9
        Me.rtnEast.TabStop = True
        Me.rtnEast.Text = "East"
        Me.rtnEast.UseVisualStyleBackColor = True
        '
        'rtnWest
        '
        Me.rtnWest.AutoSize = True
        Me.rtnWest.Location = New System.Drawing.Point(0, 26)
        Me.rtnWest.Name = "rtnWest"
        Me.rtnWest.Size = New System.Drawing.Size(50, 17)
        Me.rtnWest.TabIndex = 4
        Me.rtnWest.TabStop = True
        Me.rtnWest.Text = "West"
        Me.rtnWest.UseVisualStyleBackColor = True
        '
        'rtnGermanPolar
        '
        Me.rtnGermanPolar.AutoSize = True
        Me.rtnGermanPolar.Location = New System.Drawing.Point(20, 84)
        Me.rtnGermanPolar.Name = "rtnGermanPolar"
        Me.rtnGermanPolar.Size = New System.Drawing.Size(86, 17)
        Me.rtnGermanPolar.TabIndex = 2
        Me.rtnGermanPolar.TabStop = True
        Me.rtnGermanPolar.Text = "GermanPolar"
        Me.rtnGermanPolar.UseVisualStyleBackColor = True
        '
        'rtnPolar
        '
        Me.rtnPolar.AutoSize = True
        Me.rtnPolar.Location = New System.Drawing.Point(20, 58)
        Me.rtnPolar.Name = "rtnPolar"
        Me.rtnPolar.Size = New System.Drawing.Size(49, 17)
        Me.rtnPolar.TabIndex = 1
        Me.rtnPolar.TabStop = True
        Me.rtnPolar.Text = "Polar"
        Me.rtnPolar.UseVisualStyleBackColor = True
        '
        'rtnAltAz
        '
        Me.rtnAltAz.AutoSize = True
        Me.rtnAltAz.Location = New System.Drawing.Point(20, 32)
        Me.rtnAltAz.Name = "rtnAltAz"
        Me.rtnAltAz.Size = New System.Drawing.Size(49, 17)
        Me.rtnAltAz.TabIndex = 0
        Me.rtnAltAz.TabStop = True
        Me.rtnAltAz.Text = "AltAz"
        Me.rtnAltAz.UseVisualStyleBackColor = True
        '
        'TabPage4
        '
        Me.TabPage4.BackColor = System.Drawing.Color.Transparent
        Me.TabPage4.Controls.Add(Me.Label35)
        Me.TabPage4.Controls.Add(Me.GroupBox5)
        Me.TabPage4.Controls.Add(Me.GroupBox3)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(422, 236)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "MountGear"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'Label35
        '
        Me.Label35.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label35.ForeColor = System.Drawing.Color.Red
        Me.Label35.Location = New System.Drawing.Point(234, 164)
        Me.Label35.Name = "Label35"
        Me.Label35.Size = New System.Drawing.Size(170, 54)
        Me.Label35.TabIndex = 3
        Me.Label35.Text = "Be very careful with this setting! Change it at your own risk!!!"
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.nudDecMotorAngle)
        Me.GroupBox5.Controls.Add(Me.nudDecGear)
        Me.GroupBox5.Controls.Add(Me.nudDecWorm)
        Me.GroupBox5.Controls.Add(Me.Label31)
        Me.GroupBox5.Controls.Add(Me.Label32)
        Me.GroupBox5.Controls.Add(Me.Label33)
        Me.GroupBox5.Location = New System.Drawing.Point(213, 17)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(191, 129)
        Me.GroupBox5.TabIndex = 1
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "AxisSecondary (Dec)"
        '
        'nudDecMotorAngle
        '
        Me.nudDecMotorAngle.Location = New System.Drawing.Point(113, 81)
        Me.nudDecMotorAngle.Maximum = New Decimal(New Integer() {250, 0, 0, 0})
        Me.nudDecMotorAngle.Name = "nudDecMotorAngle"
        Me.nudDecMotorAngle.Size = New System.Drawing.Size(55, 20)
        Me.nudDecMotorAngle.TabIndex = 69
        Me.nudDecMotorAngle.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'nudDecGear
        '
        Me.nudDecGear.Location = New System.Drawing.Point(113, 55)
        Me.nudDecGear.Maximum = New Decimal(New Integer() {250, 0, 0, 0})
        Me.nudDecGear.Name = "nudDecGear"
        Me.nudDecGear.Size = New System.Drawing.Size(55, 20)
        Me.nudDecGear.TabIndex = 68
        Me.nudDecGear.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'nudDecWorm
        '
        Me.nudDecWorm.Location = New System.Drawing.Point(113, 29)
        Me.nudDecWorm.Maximum = New Decimal(New Integer() {250, 0, 0, 0})
        Me.nudDecWorm.Name = "nudDecWorm"
        Me.nudDecWorm.Size = New System.Drawing.Size(55, 20)
        Me.nudDecWorm.TabIndex = 66
        Me.nudDecWorm.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.Location = New System.Drawing.Point(17, 84)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(69, 13)
        Me.Label31.TabIndex = 50
        Me.Label31.Text = "Motor angle :"
        '
        'Label32
        '
        Me.Label32.AutoSize = True
        Me.Label32.Location = New System.Drawing.Point(17, 58)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(59, 13)
        Me.Label32.TabIndex = 48
        Me.Label32.Text = "Gear ratio :"
        '
        'Label33
        '
        Me.Label33.AutoSize = True
        Me.Label33.Location = New System.Drawing.Point(17, 32)
        Me.Label33.Name = "Label33"
        Me.Label33.Size = New System.Drawing.Size(69, 13)
        Me.Label33.TabIndex = 46
        Me.Label33.Text = "Wormwheel :"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.nudRaMotorAngle)
        Me.GroupBox3.Controls.Add(Me.nudRaGear)
        Me.GroupBox3.Controls.Add(Me.nudRaWorm)
        Me.GroupBox3.Controls.Add(Me.Label28)
        Me.GroupBox3.Controls.Add(Me.Label29)
        Me.GroupBox3.Controls.Add(Me.Label30)
        Me.GroupBox3.Location = New System.Drawing.Point(16, 17)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(191, 129)
        Me.GroupBox3.TabIndex = 0
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "AxisPrimary (Ra)"
        '
        'nudRaMotorAngle
        '
        Me.nudRaMotorAngle.Location = New System.Drawing.Point(109, 81)
        Me.nudRaMotorAngle.Maximum = New Decimal(New Integer() {250, 0, 0, 0})
        Me.nudRaMotorAngle.Name = "nudRaMotorAngle"
        Me.nudRaMotorAngle.Size = New System.Drawing.Size(55, 20)
        Me.nudRaMotorAngle.TabIndex = 67
        Me.nudRaMotorAngle.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'nudRaGear
        '
        Me.nudRaGear.Location = New System.Drawing.Point(109, 55)
        Me.nudRaGear.Maximum = New Decimal(New Integer() {250, 0, 0, 0})
        Me.nudRaGear.Name = "nudRaGear"
        Me.nudRaGear.Size = New System.Drawing.Size(55, 20)
        Me.nudRaGear.TabIndex = 66
        Me.nudRaGear.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'nudRaWorm
        '
        Me.nudRaWorm.Location = New System.Drawing.Point(109, 29)
        Me.nudRaWorm.Maximum = New Decimal(New Integer() {250, 0, 0, 0})
        Me.nudRaWorm.Name = "nudRaWorm"
        Me.nudRaWorm.Size = New System.Drawing.Size(55, 20)
        Me.nudRaWorm.TabIndex = 65
        Me.nudRaWorm.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(17, 84)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(69, 13)
        Me.Label28.TabIndex = 50
        Me.Label28.Text = "Motor angle :"
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(17, 58)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(59, 13)
        Me.Label29.TabIndex = 48
        Me.Label29.Text = "Gear ratio :"
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Location = New System.Drawing.Point(17, 32)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(69, 13)
        Me.Label30.TabIndex = 46
        Me.Label30.Text = "Wormwheel :"
        '
        'TabPage5
        '
        Me.TabPage5.BackColor = System.Drawing.Color.Transparent
        Me.TabPage5.Controls.Add(Me.Label8)
        Me.TabPage5.Controls.Add(Me.GroupBox7)
        Me.TabPage5.Controls.Add(Me.GroupBox8)
        Me.TabPage5.Location = New System.Drawing.Point(4, 22)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage5.Size = New System.Drawing.Size(422, 236)
        Me.TabPage5.TabIndex = 4
        Me.TabPage5.Text = "Rates"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.Color.Red
        Me.Label8.Location = New System.Drawing.Point(3, 208)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(416, 22)
        Me.Label8.TabIndex = 5
        Me.Label8.Text = "Be very careful with this setting! Change it at your own risk!!!"
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.rtnLunar)
        Me.GroupBox7.Controls.Add(Me.rtnSolar)
        Me.GroupBox7.Controls.Add(Me.rtnSidereal)
        Me.GroupBox7.Location = New System.Drawing.Point(288, 17)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(120, 181)
        Me.GroupBox7.TabIndex = 4
        Me.GroupBox7.TabStop = False
        Me.GroupBox7.Text = "Tracking Rate Start"
        '
        'rtnLunar
        '
        Me.rtnLunar.AutoSize = True
        Me.rtnLunar.Location = New System.Drawing.Point(32, 84)
        Me.rtnLunar.Name = "rtnLunar"
        Me.rtnLunar.Size = New System.Drawing.Size(52, 17)
        Me.rtnLunar.TabIndex = 2
        Me.rtnLunar.TabStop = True
        Me.rtnLunar.Text = "Lunar"
        Me.rtnLunar.UseVisualStyleBackColor = True
        '
        'rtnSolar
        '
        Me.rtnSolar.AutoSize = True
        Me.rtnSolar.Location = New System.Drawing.Point(32, 58)
        Me.rtnSolar.Name = "rtnSolar"
        Me.rtnSolar.Size = New System.Drawing.Size(49, 17)
        Me.rtnSolar.TabIndex = 1
        Me.rtnSolar.TabStop = True
        Me.rtnSolar.Text = "Solar"
        Me.rtnSolar.UseVisualStyleBackColor = True
        '
        'rtnSidereal
        '
        Me.rtnSidereal.AutoSize = True
        Me.rtnSidereal.Location = New System.Drawing.Point(32, 32)
        Me.rtnSidereal.Name = "rtnSidereal"
        Me.rtnSidereal.Size = New System.Drawing.Size(63, 17)
        Me.rtnSidereal.TabIndex = 0
        Me.rtnSidereal.TabStop = True
        Me.rtnSidereal.Text = "Sidereal"
        Me.rtnSidereal.UseVisualStyleBackColor = True
        '
        'GroupBox8
        '
        Me.GroupBox8.Controls.Add(Me.Label13)
        Me.GroupBox8.Controls.Add(Me.labRate2x)
        Me.GroupBox8.Controls.Add(Me.cbxRate2x)
        Me.GroupBox8.Controls.Add(Me.Label40)
        Me.GroupBox8.Controls.Add(Me.labRateBacklash)
        Me.GroupBox8.Controls.Add(Me.cbxRateBacklash)
        Me.GroupBox8.Controls.Add(Me.Label42)
        Me.GroupBox8.Controls.Add(Me.labRateGoto)
        Me.GroupBox8.Controls.Add(Me.cbxRateGoto)
        Me.GroupBox8.Controls.Add(Me.Label38)
        Me.GroupBox8.Controls.Add(Me.labRate16x)
        Me.GroupBox8.Controls.Add(Me.cbxRate16x)
        Me.GroupBox8.Controls.Add(Me.Label36)
        Me.GroupBox8.Controls.Add(Me.labRate8x)
        Me.GroupBox8.Controls.Add(Me.cbxRate8x)
        Me.GroupBox8.Location = New System.Drawing.Point(16, 17)
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.Size = New System.Drawing.Size(266, 181)
        Me.GroupBox8.TabIndex = 3
        Me.GroupBox8.TabStop = False
        Me.GroupBox8.Text = "All Axis Rates"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(27, 32)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(56, 13)
        Me.Label13.TabIndex = 17
        Me.Label13.Text = "paddle 2 x"
        '
        'labRate2x
        '
        Me.labRate2x.Location = New System.Drawing.Point(171, 32)
        Me.labRate2x.Name = "labRate2x"
        Me.labRate2x.Size = New System.Drawing.Size(69, 13)
        Me.labRate2x.TabIndex = 16
        Me.labRate2x.Text = "0 ArcSec"
        Me.labRate2x.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cbxRate2x
        '
        Me.cbxRate2x.FormattingEnabled = True
        Me.cbxRate2x.Location = New System.Drawing.Point(101, 29)
        Me.cbxRate2x.Name = "cbxRate2x"
        Me.cbxRate2x.Size = New System.Drawing.Size(64, 21)
        Me.cbxRate2x.TabIndex = 15
        Me.cbxRate2x.Text = "0,3 x"
        '
        'Label40
        '
        Me.Label40.AutoSize = True
        Me.Label40.Location = New System.Drawing.Point(27, 142)
        Me.Label40.Name = "Label40"
        Me.Label40.Size = New System.Drawing.Size(57, 13)
        Me.Label40.TabIndex = 11
        Me.Label40.Text = "Backlash :"
        '
        'labRateBacklash
        '
        Me.labRateBacklash.Location = New System.Drawing.Point(171, 142)
        Me.labRateBacklash.Name = "labRateBacklash"
        Me.labRateBacklash.Size = New System.Drawing.Size(69, 13)
        Me.labRateBacklash.TabIndex = 10
        Me.labRateBacklash.Text = "0 ArcSec"
        Me.labRateBacklash.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cbxRateBacklash
        '
        Me.cbxRateBacklash.FormattingEnabled = True
        Me.cbxRateBacklash.Location = New System.Drawing.Point(101, 139)
        Me.cbxRateBacklash.Name = "cbxRateBacklash"
        Me.cbxRateBacklash.Size = New System.Drawing.Size(64, 21)
        Me.cbxRateBacklash.TabIndex = 9
        Me.cbxRateBacklash.Text = "4x"
        '
        'Label42
        '
        Me.Label42.AutoSize = True
        Me.Label42.Location = New System.Drawing.Point(27, 113)
        Me.Label42.Name = "Label42"
        Me.Label42.Size = New System.Drawing.Size(36, 13)
        Me.Label42.TabIndex = 8
        Me.Label42.Text = "Goto :"
        '
        'labRateGoto
        '
        Me.labRateGoto.Location = New System.Drawing.Point(171, 114)
        Me.labRateGoto.Name = "labRateGoto"
        Me.labRateGoto.Size = New System.Drawing.Size(69, 13)
        Me.labRateGoto.TabIndex = 7
        Me.labRateGoto.Text = "0 ArcSec"
        Me.labRateGoto.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cbxRateGoto
        '
        Me.cbxRateGoto.FormattingEnabled = True
        Me.cbxRateGoto.Location = New System.Drawing.Point(101, 111)
        Me.cbxRateGoto.Name = "cbxRateGoto"
        Me.cbxRateGoto.Size = New System.Drawing.Size(64, 21)
        Me.cbxRateGoto.TabIndex = 6
        Me.cbxRateGoto.Text = "4x"
        '
        'Label38
        '
        Me.Label38.AutoSize = True
        Me.Label38.Location = New System.Drawing.Point(27, 87)
        Me.Label38.Name = "Label38"
        Me.Label38.Size = New System.Drawing.Size(68, 13)
        Me.Label38.TabIndex = 5
        Me.Label38.Text = "paddle 16 x :"
        '
        'labRate16x
        '
        Me.labRate16x.Location = New System.Drawing.Point(171, 87)
        Me.labRate16x.Name = "labRate16x"
        Me.labRate16x.Size = New System.Drawing.Size(69, 13)
        Me.labRate16x.TabIndex = 4
        Me.labRate16x.Text = "0 ArcSec"
        Me.labRate16x.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cbxRate16x
        '
        Me.cbxRate16x.FormattingEnabled = True
        Me.cbxRate16x.Location = New System.Drawing.Point(101, 84)
        Me.cbxRate16x.Name = "cbxRate16x"
        Me.cbxRate16x.Size = New System.Drawing.Size(64, 21)
        Me.cbxRate16x.TabIndex = 3
        Me.cbxRate16x.Text = "4x"
        '
        'Label36
        '
        Me.Label36.AutoSize = True
        Me.Label36.Location = New System.Drawing.Point(27, 59)
        Me.Label36.Name = "Label36"
        Me.Label36.Size = New System.Drawing.Size(62, 13)
        Me.Label36.TabIndex = 2
        Me.Label36.Text = "paddle 8 x :"
        '
        'labRate8x
        '
        Me.labRate8x.Location = New System.Drawing.Point(171, 59)
        Me.labRate8x.Name = "labRate8x"
        Me.labRate8x.Size = New System.Drawing.Size(69, 13)
        Me.labRate8x.TabIndex = 1
        Me.labRate8x.Text = "0 ArcSec"
        Me.labRate8x.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cbxRate8x
        '
        Me.cbxRate8x.FormattingEnabled = True
        Me.cbxRate8x.Location = New System.Drawing.Point(101, 56)
        Me.cbxRate8x.Name = "cbxRate8x"
        Me.cbxRate8x.Size = New System.Drawing.Size(64, 21)
        Me.cbxRate8x.TabIndex = 0
        Me.cbxRate8x.Text = "4x"
        '
        'TabPage7
        '
        Me.TabPage7.BackColor = System.Drawing.Color.Transparent
        Me.TabPage7.Controls.Add(Me.GroupBox16)
        Me.TabPage7.Controls.Add(Me.GroupBox6)
        Me.TabPage7.Controls.Add(Me.GroupBox13)
        Me.TabPage7.Controls.Add(Me.GroupBox14)
        Me.TabPage7.Controls.Add(Me.GroupBox15)
        Me.TabPage7.Location = New System.Drawing.Point(4, 22)
        Me.TabPage7.Name = "TabPage7"
        Me.TabPage7.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage7.Size = New System.Drawing.Size(422, 236)
        Me.TabPage7.TabIndex = 6
        Me.TabPage7.Text = "Focuser"
        Me.TabPage7.UseVisualStyleBackColor = True
        '
        'GroupBox16
        '
        Me.GroupBox16.Controls.Add(Me.rtnRoboType)
        Me.GroupBox16.Controls.Add(Me.rtnFocuserType)
        Me.GroupBox16.Controls.Add(Me.cbxFocuserHandBox)
        Me.GroupBox16.Location = New System.Drawing.Point(116, 17)
        Me.GroupBox16.Name = "GroupBox16"
        Me.GroupBox16.Size = New System.Drawing.Size(114, 203)
        Me.GroupBox16.TabIndex = 8
        Me.GroupBox16.TabStop = False
        Me.GroupBox16.Text = "Use for ASCOM"
        '
        'rtnRoboType
        '
        Me.rtnRoboType.AutoSize = True
        Me.rtnRoboType.Location = New System.Drawing.Point(13, 61)
        Me.rtnRoboType.Name = "rtnRoboType"
        Me.rtnRoboType.Size = New System.Drawing.Size(89, 17)
        Me.rtnRoboType.TabIndex = 6
        Me.rtnRoboType.TabStop = True
        Me.rtnRoboType.Text = "RoboFocuser"
        Me.rtnRoboType.UseVisualStyleBackColor = True
        '
        'rtnFocuserType
        '
        Me.rtnFocuserType.AutoSize = True
        Me.rtnFocuserType.Checked = True
        Me.rtnFocuserType.Location = New System.Drawing.Point(13, 30)
        Me.rtnFocuserType.Name = "rtnFocuserType"
        Me.rtnFocuserType.Size = New System.Drawing.Size(63, 17)
        Me.rtnFocuserType.TabIndex = 4
        Me.rtnFocuserType.TabStop = True
        Me.rtnFocuserType.Text = "Focuser"
        Me.rtnFocuserType.UseVisualStyleBackColor = True
        '
        'cbxFocuserHandBox
        '
        Me.cbxFocuserHandBox.AutoSize = True
        Me.cbxFocuserHandBox.Location = New System.Drawing.Point(32, 111)
        Me.cbxFocuserHandBox.Name = "cbxFocuserHandBox"
        Me.cbxFocuserHandBox.Size = New System.Drawing.Size(70, 17)
        Me.cbxFocuserHandBox.TabIndex = 1
        Me.cbxFocuserHandBox.Text = "HandBox"
        Me.cbxFocuserHandBox.UseVisualStyleBackColor = True
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.rtnFocuserAbsolute)
        Me.GroupBox6.Controls.Add(Me.rtnFocuserRelative)
        Me.GroupBox6.Location = New System.Drawing.Point(15, 121)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(88, 99)
        Me.GroupBox6.TabIndex = 7
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Set Function"
        '
        'rtnFocuserAbsolute
        '
        Me.rtnFocuserAbsolute.AutoSize = True
        Me.rtnFocuserAbsolute.Location = New System.Drawing.Point(14, 30)
        Me.rtnFocuserAbsolute.Name = "rtnFocuserAbsolute"
        Me.rtnFocuserAbsolute.Size = New System.Drawing.Size(66, 17)
        Me.rtnFocuserAbsolute.TabIndex = 71
        Me.rtnFocuserAbsolute.TabStop = True
        Me.rtnFocuserAbsolute.Text = "Absolute"
        Me.rtnFocuserAbsolute.UseVisualStyleBackColor = True
        '
        'rtnFocuserRelative
        '
        Me.rtnFocuserRelative.AutoSize = True
        Me.rtnFocuserRelative.Location = New System.Drawing.Point(14, 58)
        Me.rtnFocuserRelative.Name = "rtnFocuserRelative"
        Me.rtnFocuserRelative.Size = New System.Drawing.Size(64, 17)
        Me.rtnFocuserRelative.TabIndex = 70
        Me.rtnFocuserRelative.TabStop = True
        Me.rtnFocuserRelative.Text = "Relative"
        Me.rtnFocuserRelative.UseVisualStyleBackColor = True
        '
        'GroupBox13
        '
        Me.GroupBox13.Controls.Add(Me.nudFocuserPosition)
        Me.GroupBox13.Location = New System.Drawing.Point(15, 17)
        Me.GroupBox13.Name = "GroupBox13"
        Me.GroupBox13.Size = New System.Drawing.Size(88, 99)
        Me.GroupBox13.TabIndex = 6
        Me.GroupBox13.TabStop = False
        Me.GroupBox13.Text = "Set Position"
        '
        'nudFocuserPosition
        '
        Me.nudFocuserPosition.Location = New System.Drawing.Point(16, 30)
        Me.nudFocuserPosition.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudFocuserPosition.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudFocuserPosition.Name = "nudFocuserPosition"
        Me.nudFocuserPosition.Size = New System.Drawing.Size(55, 20)
        Me.nudFocuserPosition.TabIndex = 75
        Me.nudFocuserPosition.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nudFocuserPosition.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'GroupBox14
        '
        Me.GroupBox14.Controls.Add(Me.Label14)
        Me.GroupBox14.Controls.Add(Me.rtnFocuserBacklashOut)
        Me.GroupBox14.Controls.Add(Me.nudFocuserMaxStep)
        Me.GroupBox14.Controls.Add(Me.nudFocuserBacklash)
        Me.GroupBox14.Controls.Add(Me.Label15)
        Me.GroupBox14.Controls.Add(Me.rtnFocuserBacklashIn)
        Me.GroupBox14.Location = New System.Drawing.Point(245, 97)
        Me.GroupBox14.Name = "GroupBox14"
        Me.GroupBox14.Size = New System.Drawing.Size(162, 123)
        Me.GroupBox14.TabIndex = 5
        Me.GroupBox14.TabStop = False
        Me.GroupBox14.Text = "Set Focuser"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(14, 32)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(57, 13)
        Me.Label14.TabIndex = 66
        Me.Label14.Text = "Backlash :"
        '
        'rtnFocuserBacklashOut
        '
        Me.rtnFocuserBacklashOut.AutoSize = True
        Me.rtnFocuserBacklashOut.Location = New System.Drawing.Point(57, 54)
        Me.rtnFocuserBacklashOut.Name = "rtnFocuserBacklashOut"
        Me.rtnFocuserBacklashOut.Size = New System.Drawing.Size(42, 17)
        Me.rtnFocuserBacklashOut.TabIndex = 70
        Me.rtnFocuserBacklashOut.TabStop = True
        Me.rtnFocuserBacklashOut.Text = "Out"
        Me.rtnFocuserBacklashOut.UseVisualStyleBackColor = True
        '
        'nudFocuserMaxStep
        '
        Me.nudFocuserMaxStep.Location = New System.Drawing.Point(88, 84)
        Me.nudFocuserMaxStep.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudFocuserMaxStep.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudFocuserMaxStep.Name = "nudFocuserMaxStep"
        Me.nudFocuserMaxStep.Size = New System.Drawing.Size(55, 20)
        Me.nudFocuserMaxStep.TabIndex = 66
        Me.nudFocuserMaxStep.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nudFocuserMaxStep.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nudFocuserBacklash
        '
        Me.nudFocuserBacklash.Location = New System.Drawing.Point(88, 30)
        Me.nudFocuserBacklash.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudFocuserBacklash.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudFocuserBacklash.Name = "nudFocuserBacklash"
        Me.nudFocuserBacklash.Size = New System.Drawing.Size(55, 20)
        Me.nudFocuserBacklash.TabIndex = 67
        Me.nudFocuserBacklash.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nudFocuserBacklash.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(14, 86)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(58, 13)
        Me.Label15.TabIndex = 56
        Me.Label15.Text = "Max Step :"
        '
        'rtnFocuserBacklashIn
        '
        Me.rtnFocuserBacklashIn.AutoSize = True
        Me.rtnFocuserBacklashIn.Location = New System.Drawing.Point(17, 54)
        Me.rtnFocuserBacklashIn.Name = "rtnFocuserBacklashIn"
        Me.rtnFocuserBacklashIn.Size = New System.Drawing.Size(34, 17)
        Me.rtnFocuserBacklashIn.TabIndex = 69
        Me.rtnFocuserBacklashIn.TabStop = True
        Me.rtnFocuserBacklashIn.Text = "In"
        Me.rtnFocuserBacklashIn.UseVisualStyleBackColor = True
        '
        'GroupBox15
        '
        Me.GroupBox15.Controls.Add(Me.nudFocuserStepSpeed)
        Me.GroupBox15.Controls.Add(Me.Label37)
        Me.GroupBox15.Location = New System.Drawing.Point(245, 17)
        Me.GroupBox15.Name = "GroupBox15"
        Me.GroupBox15.Size = New System.Drawing.Size(162, 76)
        Me.GroupBox15.TabIndex = 4
        Me.GroupBox15.TabStop = False
        Me.GroupBox15.Text = "Set Motor"
        '
        'nudFocuserStepSpeed
        '
        Me.nudFocuserStepSpeed.Location = New System.Drawing.Point(88, 28)
        Me.nudFocuserStepSpeed.Maximum = New Decimal(New Integer() {64, 0, 0, 0})
        Me.nudFocuserStepSpeed.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudFocuserStepSpeed.Name = "nudFocuserStepSpeed"
        Me.nudFocuserStepSpeed.Size = New System.Drawing.Size(55, 20)
        Me.nudFocuserStepSpeed.TabIndex = 66
        Me.nudFocuserStepSpeed.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nudFocuserStepSpeed.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label37
        '
        Me.Label37.AutoSize = True
        Me.Label37.Location = New System.Drawing.Point(14, 32)
        Me.Label37.Name = "Label37"
        Me.Label37.Size = New System.Drawing.Size(57, 13)
        Me.Label37.TabIndex = 56
        Me.Label37.Text = "Step/sec :"
        '
        'TabPage6
        '
        Me.TabPage6.BackColor = System.Drawing.Color.Transparent
        Me.TabPage6.Controls.Add(Me.GroupBox12)
        Me.TabPage6.Controls.Add(Me.GroupBox11)
        Me.TabPage6.Controls.Add(Me.GroupBox10)
        Me.TabPage6.Controls.Add(Me.GroupBox9)
        Me.TabPage6.Location = New System.Drawing.Point(4, 22)
        Me.TabPage6.Name = "TabPage6"
        Me.TabPage6.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage6.Size = New System.Drawing.Size(422, 236)
        Me.TabPage6.TabIndex = 5
        Me.TabPage6.Text = "RoboFocuser"
        Me.TabPage6.UseVisualStyleBackColor = True
        '
        'GroupBox12
        '
        Me.GroupBox12.Controls.Add(Me.rtnRoboAbsolute)
        Me.GroupBox12.Controls.Add(Me.rtnRoboRelative)
        Me.GroupBox12.Location = New System.Drawing.Point(15, 121)
        Me.GroupBox12.Name = "GroupBox12"
        Me.GroupBox12.Size = New System.Drawing.Size(88, 99)
        Me.GroupBox12.TabIndex = 3
        Me.GroupBox12.TabStop = False
        Me.GroupBox12.Text = "Set Function"
        '
        'rtnRoboAbsolute
        '
        Me.rtnRoboAbsolute.AutoSize = True
        Me.rtnRoboAbsolute.Location = New System.Drawing.Point(14, 30)
        Me.rtnRoboAbsolute.Name = "rtnRoboAbsolute"
        Me.rtnRoboAbsolute.Size = New System.Drawing.Size(66, 17)
        Me.rtnRoboAbsolute.TabIndex = 71
        Me.rtnRoboAbsolute.TabStop = True
        Me.rtnRoboAbsolute.Text = "Absolute"
        Me.rtnRoboAbsolute.UseVisualStyleBackColor = True
        '
        'rtnRoboRelative
        '
        Me.rtnRoboRelative.AutoSize = True
        Me.rtnRoboRelative.Location = New System.Drawing.Point(14, 58)
        Me.rtnRoboRelative.Name = "rtnRoboRelative"
        Me.rtnRoboRelative.Size = New System.Drawing.Size(64, 17)
        Me.rtnRoboRelative.TabIndex = 70
        Me.rtnRoboRelative.TabStop = True
        Me.rtnRoboRelative.Text = "Relative"
        Me.rtnRoboRelative.UseVisualStyleBackColor = True
        '
        'GroupBox11
        '
        Me.GroupBox11.Controls.Add(Me.nudRoboPosition)
        Me.GroupBox11.Location = New System.Drawing.Point(15, 17)
        Me.GroupBox11.Name = "GroupBox11"
        Me.GroupBox11.Size = New System.Drawing.Size(88, 99)
        Me.GroupBox11.TabIndex = 2
        Me.GroupBox11.TabStop = False
        Me.GroupBox11.Text = "Set Position"
        '
        'nudRoboPosition
        '
        Me.nudRoboPosition.Location = New System.Drawing.Point(16, 30)
        Me.nudRoboPosition.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudRoboPosition.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudRoboPosition.Name = "nudRoboPosition"
        Me.nudRoboPosition.Size = New System.Drawing.Size(55, 20)
        Me.nudRoboPosition.TabIndex = 75
        Me.nudRoboPosition.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nudRoboPosition.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'GroupBox10
        '
        Me.GroupBox10.Controls.Add(Me.Label34)
        Me.GroupBox10.Controls.Add(Me.rtnRoboBacklashOut)
        Me.GroupBox10.Controls.Add(Me.rtnRoboBacklashIn)
        Me.GroupBox10.Controls.Add(Me.nudRoboMaxStep)
        Me.GroupBox10.Controls.Add(Me.nudRoboBacklash)
        Me.GroupBox10.Controls.Add(Me.Label50)
        Me.GroupBox10.Location = New System.Drawing.Point(116, 121)
        Me.GroupBox10.Name = "GroupBox10"
        Me.GroupBox10.Size = New System.Drawing.Size(291, 99)
        Me.GroupBox10.TabIndex = 1
        Me.GroupBox10.TabStop = False
        Me.GroupBox10.Text = "Set Focuser"
        '
        'Label34
        '
        Me.Label34.AutoSize = True
        Me.Label34.Location = New System.Drawing.Point(14, 32)
        Me.Label34.Name = "Label34"
        Me.Label34.Size = New System.Drawing.Size(57, 13)
        Me.Label34.TabIndex = 66
        Me.Label34.Text = "Backlash :"
        '
        'rtnRoboBacklashOut
        '
        Me.rtnRoboBacklashOut.AutoSize = True
        Me.rtnRoboBacklashOut.Location = New System.Drawing.Point(186, 30)
        Me.rtnRoboBacklashOut.Name = "rtnRoboBacklashOut"
        Me.rtnRoboBacklashOut.Size = New System.Drawing.Size(42, 17)
        Me.rtnRoboBacklashOut.TabIndex = 70
        Me.rtnRoboBacklashOut.TabStop = True
        Me.rtnRoboBacklashOut.Text = "Out"
        Me.rtnRoboBacklashOut.UseVisualStyleBackColor = True
        '
        'rtnRoboBacklashIn
        '
        Me.rtnRoboBacklashIn.AutoSize = True
        Me.rtnRoboBacklashIn.Location = New System.Drawing.Point(146, 30)
        Me.rtnRoboBacklashIn.Name = "rtnRoboBacklashIn"
        Me.rtnRoboBacklashIn.Size = New System.Drawing.Size(34, 17)
        Me.rtnRoboBacklashIn.TabIndex = 69
        Me.rtnRoboBacklashIn.TabStop = True
        Me.rtnRoboBacklashIn.Text = "In"
        Me.rtnRoboBacklashIn.UseVisualStyleBackColor = True
        '
        'nudRoboMaxStep
        '
        Me.nudRoboMaxStep.Location = New System.Drawing.Point(85, 57)
        Me.nudRoboMaxStep.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudRoboMaxStep.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudRoboMaxStep.Name = "nudRoboMaxStep"
        Me.nudRoboMaxStep.Size = New System.Drawing.Size(55, 20)
        Me.nudRoboMaxStep.TabIndex = 66
        Me.nudRoboMaxStep.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nudRoboMaxStep.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nudRoboBacklash
        '
        Me.nudRoboBacklash.Location = New System.Drawing.Point(85, 30)
        Me.nudRoboBacklash.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudRoboBacklash.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudRoboBacklash.Name = "nudRoboBacklash"
        Me.nudRoboBacklash.Size = New System.Drawing.Size(55, 20)
        Me.nudRoboBacklash.TabIndex = 67
        Me.nudRoboBacklash.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nudRoboBacklash.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label50
        '
        Me.Label50.AutoSize = True
        Me.Label50.Location = New System.Drawing.Point(14, 59)
        Me.Label50.Name = "Label50"
        Me.Label50.Size = New System.Drawing.Size(58, 13)
        Me.Label50.TabIndex = 56
        Me.Label50.Text = "Max Step :"
        '
        'GroupBox9
        '
        Me.GroupBox9.Controls.Add(Me.nudRoboStepDegrees)
        Me.GroupBox9.Controls.Add(Me.nudRoboStepSize)
        Me.GroupBox9.Controls.Add(Me.nudRoboStepDelay)
        Me.GroupBox9.Controls.Add(Me.nudRoboDutyCycle)
        Me.GroupBox9.Controls.Add(Me.Label51)
        Me.GroupBox9.Controls.Add(Me.Label52)
        Me.GroupBox9.Controls.Add(Me.Label46)
        Me.GroupBox9.Controls.Add(Me.Label47)
        Me.GroupBox9.Location = New System.Drawing.Point(116, 17)
        Me.GroupBox9.Name = "GroupBox9"
        Me.GroupBox9.Size = New System.Drawing.Size(291, 99)
        Me.GroupBox9.TabIndex = 0
        Me.GroupBox9.TabStop = False
        Me.GroupBox9.Text = "Set Motor"
        '
        'nudRoboStepDegrees
        '
        Me.nudRoboStepDegrees.DecimalPlaces = 2
        Me.nudRoboStepDegrees.Location = New System.Drawing.Point(217, 55)
        Me.nudRoboStepDegrees.Maximum = New Decimal(New Integer() {999, 0, 0, 131072})
        Me.nudRoboStepDegrees.Minimum = New Decimal(New Integer() {1, 0, 0, 131072})
        Me.nudRoboStepDegrees.Name = "nudRoboStepDegrees"
        Me.nudRoboStepDegrees.Size = New System.Drawing.Size(55, 20)
        Me.nudRoboStepDegrees.TabIndex = 69
        Me.nudRoboStepDegrees.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nudRoboStepDegrees.Value = New Decimal(New Integer() {10, 0, 0, 131072})
        '
        'nudRoboStepSize
        '
        Me.nudRoboStepSize.Location = New System.Drawing.Point(217, 28)
        Me.nudRoboStepSize.Maximum = New Decimal(New Integer() {64, 0, 0, 0})
        Me.nudRoboStepSize.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudRoboStepSize.Name = "nudRoboStepSize"
        Me.nudRoboStepSize.Size = New System.Drawing.Size(55, 20)
        Me.nudRoboStepSize.TabIndex = 66
        Me.nudRoboStepSize.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nudRoboStepSize.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nudRoboStepDelay
        '
        Me.nudRoboStepDelay.Location = New System.Drawing.Point(85, 55)
        Me.nudRoboStepDelay.Maximum = New Decimal(New Integer() {64, 0, 0, 0})
        Me.nudRoboStepDelay.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudRoboStepDelay.Name = "nudRoboStepDelay"
        Me.nudRoboStepDelay.Size = New System.Drawing.Size(55, 20)
        Me.nudRoboStepDelay.TabIndex = 65
        Me.nudRoboStepDelay.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nudRoboStepDelay.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nudRoboDutyCycle
        '
        Me.nudRoboDutyCycle.Location = New System.Drawing.Point(85, 28)
        Me.nudRoboDutyCycle.Maximum = New Decimal(New Integer() {250, 0, 0, 0})
        Me.nudRoboDutyCycle.Name = "nudRoboDutyCycle"
        Me.nudRoboDutyCycle.Size = New System.Drawing.Size(55, 20)
        Me.nudRoboDutyCycle.TabIndex = 64
        Me.nudRoboDutyCycle.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label51
        '
        Me.Label51.AutoSize = True
        Me.Label51.Location = New System.Drawing.Point(150, 58)
        Me.Label51.Name = "Label51"
        Me.Label51.Size = New System.Drawing.Size(61, 13)
        Me.Label51.TabIndex = 57
        Me.Label51.Text = "Step Deg. :"
        '
        'Label52
        '
        Me.Label52.AutoSize = True
        Me.Label52.Location = New System.Drawing.Point(150, 32)
        Me.Label52.Name = "Label52"
        Me.Label52.Size = New System.Drawing.Size(58, 13)
        Me.Label52.TabIndex = 56
        Me.Label52.Text = "Step Size :"
        '
        'Label46
        '
        Me.Label46.AutoSize = True
        Me.Label46.Location = New System.Drawing.Point(14, 58)
        Me.Label46.Name = "Label46"
        Me.Label46.Size = New System.Drawing.Size(65, 13)
        Me.Label46.TabIndex = 52
        Me.Label46.Text = "Step Delay :"
        '
        'Label47
        '
        Me.Label47.AutoSize = True
        Me.Label47.Location = New System.Drawing.Point(14, 32)
        Me.Label47.Name = "Label47"
        Me.Label47.Size = New System.Drawing.Size(64, 13)
        Me.Label47.TabIndex = 50
        Me.Label47.Text = "Duty Cycle :"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.labTracking)
        Me.GroupBox1.Controls.Add(Me.cbxIsMoving)
        Me.GroupBox1.Controls.Add(Me.cbxSlewing)
        Me.GroupBox1.Controls.Add(Me.cbxSync)
        Me.GroupBox1.Controls.Add(Me.cbxTracking)
        Me.GroupBox1.Controls.Add(Me.cbxAtPark)
        Me.GroupBox1.Controls.Add(Me.cbxAtHome)
        Me.GroupBox1.Controls.Add(Me.cbxConnected)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(114, 262)
        Me.GroupBox1.TabIndex = 88
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Controller Status"
        '
        'labTracking
        '
        Me.labTracking.AutoSize = True
        Me.labTracking.Location = New System.Drawing.Point(55, 170)
        Me.labTracking.Name = "labTracking"
        Me.labTracking.Size = New System.Drawing.Size(45, 13)
        Me.labTracking.TabIndex = 7
        Me.labTracking.Text = "(Sideral)"
        '
        'cbxIsMoving
        '
        Me.cbxIsMoving.AutoSize = True
        Me.cbxIsMoving.Location = New System.Drawing.Point(17, 216)
        Me.cbxIsMoving.Name = "cbxIsMoving"
        Me.cbxIsMoving.Size = New System.Drawing.Size(90, 17)
        Me.cbxIsMoving.TabIndex = 6
        Me.cbxIsMoving.Text = "Foc.IsMoving"
        Me.cbxIsMoving.UseVisualStyleBackColor = True
        '
        'cbxSlewing
        '
        Me.cbxSlewing.AutoSize = True
        Me.cbxSlewing.Location = New System.Drawing.Point(17, 193)
        Me.cbxSlewing.Name = "cbxSlewing"
        Me.cbxSlewing.Size = New System.Drawing.Size(63, 17)
        Me.cbxSlewing.TabIndex = 5
        Me.cbxSlewing.Text = "Slewing"
        Me.cbxSlewing.UseVisualStyleBackColor = True
        '
        'cbxSync
        '
        Me.cbxSync.AutoSize = True
        Me.cbxSync.Location = New System.Drawing.Point(17, 124)
        Me.cbxSync.Name = "cbxSync"
        Me.cbxSync.Size = New System.Drawing.Size(50, 17)
        Me.cbxSync.TabIndex = 4
        Me.cbxSync.Text = "Sync"
        Me.cbxSync.UseVisualStyleBackColor = True
        '
        'cbxTracking
        '
        Me.cbxTracking.AutoSize = True
        Me.cbxTracking.Location = New System.Drawing.Point(17, 147)
        Me.cbxTracking.Name = "cbxTracking"
        Me.cbxTracking.Size = New System.Drawing.Size(68, 17)
        Me.cbxTracking.TabIndex = 3
        Me.cbxTracking.Text = "Tracking"
        Me.cbxTracking.UseVisualStyleBackColor = True
        '
        'cbxAtPark
        '
        Me.cbxAtPark.AutoSize = True
        Me.cbxAtPark.Location = New System.Drawing.Point(17, 78)
        Me.cbxAtPark.Name = "cbxAtPark"
        Me.cbxAtPark.Size = New System.Drawing.Size(58, 17)
        Me.cbxAtPark.TabIndex = 2
        Me.cbxAtPark.Text = "AtPark"
        Me.cbxAtPark.UseVisualStyleBackColor = True
        '
        'cbxAtHome
        '
        Me.cbxAtHome.AutoSize = True
        Me.cbxAtHome.Location = New System.Drawing.Point(17, 101)
        Me.cbxAtHome.Name = "cbxAtHome"
        Me.cbxAtHome.Size = New System.Drawing.Size(64, 17)
        Me.cbxAtHome.TabIndex = 1
        Me.cbxAtHome.Text = "AtHome"
        Me.cbxAtHome.UseVisualStyleBackColor = True
        '
        'cbxConnected
        '
        Me.cbxConnected.AutoSize = True
        Me.cbxConnected.Location = New System.Drawing.Point(17, 32)
        Me.cbxConnected.Name = "cbxConnected"
        Me.cbxConnected.Size = New System.Drawing.Size(78, 17)
        Me.cbxConnected.TabIndex = 0
        Me.cbxConnected.Text = "Connected"
        Me.cbxConnected.UseVisualStyleBackColor = True
        '
        'btnRelaise1
        '
        Me.btnRelaise1.Location = New System.Drawing.Point(178, 282)
        Me.btnRelaise1.Name = "btnRelaise1"
        Me.btnRelaise1.Size = New System.Drawing.Size(75, 23)
        Me.btnRelaise1.TabIndex = 90
        Me.btnRelaise1.Text = "Rel 1 OFF"
        Me.btnRelaise1.UseVisualStyleBackColor = True
        '
        'btnRelaise3
        '
        Me.btnRelaise3.Location = New System.Drawing.Point(354, 282)
        Me.btnRelaise3.Name = "btnRelaise3"
        Me.btnRelaise3.Size = New System.Drawing.Size(75, 23)
        Me.btnRelaise3.TabIndex = 92
        Me.btnRelaise3.Text = "Rel 3 OFF"
        Me.btnRelaise3.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel2.ColumnCount = 2
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.btnCancel, 1, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.btnSet, 0, 0)
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(415, 320)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 1
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel2.TabIndex = 87
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(76, 3)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(67, 23)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        '
        'btnSet
        '
        Me.btnSet.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnSet.Location = New System.Drawing.Point(3, 3)
        Me.btnSet.Name = "btnSet"
        Me.btnSet.Size = New System.Drawing.Size(67, 23)
        Me.btnSet.TabIndex = 0
        Me.btnSet.Text = "Set"
        '
        'btnRelaise4
        '
        Me.btnRelaise4.Location = New System.Drawing.Point(441, 282)
        Me.btnRelaise4.Name = "btnRelaise4"
        Me.btnRelaise4.Size = New System.Drawing.Size(75, 23)
        Me.btnRelaise4.TabIndex = 93
        Me.btnRelaise4.Text = "Rel 4 OFF"
        Me.btnRelaise4.UseVisualStyleBackColor = True
        '
        'btnRelaise2
        '
        Me.btnRelaise2.Location = New System.Drawing.Point(265, 282)
        Me.btnRelaise2.Name = "btnRelaise2"
        Me.btnRelaise2.Size = New System.Drawing.Size(75, 23)
        Me.btnRelaise2.TabIndex = 91
        Me.btnRelaise2.Text = "Rel 2 OFF"
        Me.btnRelaise2.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.PictureBox1.Image = My.Resources.Resources.ASCOM
        Me.PictureBox1.Location = New System.Drawing.Point(12, 287)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(48, 56)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 2
        Me.PictureBox1.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(328, 334)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(39, 13)
        Me.Label1.TabIndex = 95
        Me.Label1.Text = "Label1"
        '
        'SetupDialogForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(573, 361)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnRelaise1)
        Me.Controls.Add(Me.btnRelaise3)
        Me.Controls.Add(Me.TableLayoutPanel2)
        Me.Controls.Add(Me.btnRelaise4)
        Me.Controls.Add(Me.btnRelaise2)
        Me.Controls.Add(Me.PictureBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SetupDialogForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "LittleFootClassic Setup"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        CType(Me.nudTimeZone, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudYearDate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMonthDate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudDayDate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudSecTime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMinTime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudHourTime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudElevation, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudSecLongitude, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMinLongitude, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudDegLongitude, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudSecLatitude, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMinLatitude, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudDegLatitude, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        CType(Me.nudDiameter, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudFocalLength, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudArea, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.TabPage4.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        CType(Me.nudDecMotorAngle, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudDecGear, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudDecWorm, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.nudRaMotorAngle, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudRaGear, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudRaWorm, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage5.ResumeLayout(False)
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox7.PerformLayout()
        Me.GroupBox8.ResumeLayout(False)
        Me.GroupBox8.PerformLayout()
        Me.TabPage7.ResumeLayout(False)
        Me.GroupBox16.ResumeLayout(False)
        Me.GroupBox16.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.GroupBox13.ResumeLayout(False)
        CType(Me.nudFocuserPosition, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox14.ResumeLayout(False)
        Me.GroupBox14.PerformLayout()
        CType(Me.nudFocuserMaxStep, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudFocuserBacklash, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox15.ResumeLayout(False)
        Me.GroupBox15.PerformLayout()
        CType(Me.nudFocuserStepSpeed, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage6.ResumeLayout(False)
        Me.GroupBox12.ResumeLayout(False)
        Me.GroupBox12.PerformLayout()
        Me.GroupBox11.ResumeLayout(False)
        CType(Me.nudRoboPosition, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox10.ResumeLayout(False)
        Me.GroupBox10.PerformLayout()
        CType(Me.nudRoboMaxStep, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudRoboBacklash, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox9.ResumeLayout(False)
        Me.GroupBox9.PerformLayout()
        CType(Me.nudRoboStepDegrees, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudRoboStepSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudRoboStepDelay, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudRoboDutyCycle, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TableLayoutPanel2.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
