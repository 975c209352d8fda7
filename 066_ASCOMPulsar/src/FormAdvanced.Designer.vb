<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormAdvanced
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
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.txtMotorRes = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtMainGear = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtReduction = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.cmbMountType = New System.Windows.Forms.ComboBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.cmbMotorFreq = New System.Windows.Forms.ComboBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.cmbStopCurrent = New System.Windows.Forms.ComboBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.cmbGotoCurrent = New System.Windows.Forms.ComboBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.cmbTrackingCurrent = New System.Windows.Forms.ComboBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.cmbGotoDEC = New System.Windows.Forms.ComboBox
        Me.cmbGotoRA = New System.Windows.Forms.ComboBox
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.cmbRamp = New System.Windows.Forms.ComboBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.cmbSlew = New System.Windows.Forms.ComboBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.cmbFind = New System.Windows.Forms.ComboBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.cmbCenter = New System.Windows.Forms.ComboBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.cmbGuiding = New System.Windows.Forms.ComboBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.GroupBox5 = New System.Windows.Forms.GroupBox
        Me.cmbBackLashSeconds = New System.Windows.Forms.ComboBox
        Me.cmbBacklashMin = New System.Windows.Forms.ComboBox
        Me.chkEnableRefraction = New System.Windows.Forms.CheckBox
        Me.chkEnablePEC = New System.Windows.Forms.CheckBox
        Me.chkAutoStopLocal = New System.Windows.Forms.CheckBox
        Me.chkAutoStopGlobal = New System.Windows.Forms.CheckBox
        Me.chkPoleCrossing = New System.Windows.Forms.CheckBox
        Me.cmbSwapTubeDelay = New System.Windows.Forms.ComboBox
        Me.Label17 = New System.Windows.Forms.Label
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label23 = New System.Windows.Forms.Label
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Label19 = New System.Windows.Forms.Label
        Me.btnFactoryDefaults = New System.Windows.Forms.Button
        Me.chkShowLST = New System.Windows.Forms.CheckBox
        Me.btnControllersCurrentSettings = New System.Windows.Forms.Button
        Me.GroupBox6 = New System.Windows.Forms.GroupBox
        Me.lblNS = New System.Windows.Forms.Label
        Me.lblEastWest = New System.Windows.Forms.Label
        Me.btnUpdateSiteInformation = New System.Windows.Forms.Button
        Me.txtLat2 = New System.Windows.Forms.TextBox
        Me.cmbLat1 = New System.Windows.Forms.ComboBox
        Me.cmbLong1 = New System.Windows.Forms.ComboBox
        Me.txtLong2 = New System.Windows.Forms.TextBox
        Me.Label21 = New System.Windows.Forms.Label
        Me.lblLST = New System.Windows.Forms.Label
        Me.Label20 = New System.Windows.Forms.Label
        Me.Label18 = New System.Windows.Forms.Label
        Me.Label22 = New System.Windows.Forms.Label
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.lblStatus = New System.Windows.Forms.Label
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lblCurrentVersion = New System.Windows.Forms.Label
        Me.btnSaveSettings = New System.Windows.Forms.Button
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.btnUpdateController = New System.Windows.Forms.Button
        Me.Label24 = New System.Windows.Forms.Label
        Me.txtHomePos = New System.Windows.Forms.TextBox
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtMotorRes)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtMainGear)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.txtReduction)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.ForeColor = System.Drawing.Color.White
        Me.GroupBox1.Location = New System.Drawing.Point(7, 40)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(272, 103)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Mount Parameters (not updateable here )"
        '
        'txtMotorRes
        '
        Me.txtMotorRes.Location = New System.Drawing.Point(202, 72)
        Me.txtMotorRes.MaxLength = 4
        Me.txtMotorRes.Name = "txtMotorRes"
        Me.txtMotorRes.ReadOnly = True
        Me.txtMotorRes.Size = New System.Drawing.Size(58, 20)
        Me.txtMotorRes.TabIndex = 5
        Me.txtMotorRes.Tag = "0200"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(9, 72)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(62, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Motor Res :"
        '
        'txtMainGear
        '
        Me.txtMainGear.Location = New System.Drawing.Point(201, 46)
        Me.txtMainGear.Name = "txtMainGear"
        Me.txtMainGear.ReadOnly = True
        Me.txtMainGear.Size = New System.Drawing.Size(59, 20)
        Me.txtMainGear.TabIndex = 3
        Me.txtMainGear.Tag = "0432"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(9, 49)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(62, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Main Gear :"
        '
        'txtReduction
        '
        Me.txtReduction.Location = New System.Drawing.Point(201, 20)
        Me.txtReduction.Name = "txtReduction"
        Me.txtReduction.ReadOnly = True
        Me.txtReduction.Size = New System.Drawing.Size(59, 20)
        Me.txtReduction.TabIndex = 1
        Me.txtReduction.Tag = "0432"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(9, 25)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(89, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Total Reduction :"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cmbMountType)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.ForeColor = System.Drawing.Color.White
        Me.GroupBox2.Location = New System.Drawing.Point(7, 149)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(272, 50)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Mount Type"
        '
        'cmbMountType
        '
        Me.cmbMountType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMountType.FormattingEnabled = True
        Me.cmbMountType.Items.AddRange(New Object() {"GEM", "Fork"})
        Me.cmbMountType.Location = New System.Drawing.Point(124, 18)
        Me.cmbMountType.Name = "cmbMountType"
        Me.cmbMountType.Size = New System.Drawing.Size(135, 21)
        Me.cmbMountType.TabIndex = 1
        Me.cmbMountType.Tag = "GEM"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(11, 21)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(70, 13)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Mount Type :"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.cmbMotorFreq)
        Me.GroupBox3.Controls.Add(Me.Label8)
        Me.GroupBox3.Controls.Add(Me.cmbStopCurrent)
        Me.GroupBox3.Controls.Add(Me.Label7)
        Me.GroupBox3.Controls.Add(Me.cmbGotoCurrent)
        Me.GroupBox3.Controls.Add(Me.Label6)
        Me.GroupBox3.Controls.Add(Me.cmbTrackingCurrent)
        Me.GroupBox3.Controls.Add(Me.Label5)
        Me.GroupBox3.ForeColor = System.Drawing.Color.White
        Me.GroupBox3.Location = New System.Drawing.Point(8, 205)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(273, 140)
        Me.GroupBox3.TabIndex = 2
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Motor Currents (RA/DEC share same values)"
        '
        'cmbMotorFreq
        '
        Me.cmbMotorFreq.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMotorFreq.FormattingEnabled = True
        Me.cmbMotorFreq.Items.AddRange(New Object() {"190", "200", "210", "220", "230", "240", "250", "255"})
        Me.cmbMotorFreq.Location = New System.Drawing.Point(143, 102)
        Me.cmbMotorFreq.Name = "cmbMotorFreq"
        Me.cmbMotorFreq.Size = New System.Drawing.Size(114, 21)
        Me.cmbMotorFreq.TabIndex = 7
        Me.cmbMotorFreq.Tag = "255"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(9, 105)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(93, 13)
        Me.Label8.TabIndex = 6
        Me.Label8.Text = "Motor Frequency :"
        '
        'cmbStopCurrent
        '
        Me.cmbStopCurrent.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbStopCurrent.FormattingEnabled = True
        Me.cmbStopCurrent.Items.AddRange(New Object() {"0100", "0200", "0300", "0400", "0500", "0600", "0700", "0800", "0900", "1000"})
        Me.cmbStopCurrent.Location = New System.Drawing.Point(143, 75)
        Me.cmbStopCurrent.Name = "cmbStopCurrent"
        Me.cmbStopCurrent.Size = New System.Drawing.Size(114, 21)
        Me.cmbStopCurrent.TabIndex = 5
        Me.cmbStopCurrent.Tag = "0400"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(10, 78)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(72, 13)
        Me.Label7.TabIndex = 4
        Me.Label7.Text = "Stop Current :"
        '
        'cmbGotoCurrent
        '
        Me.cmbGotoCurrent.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbGotoCurrent.FormattingEnabled = True
        Me.cmbGotoCurrent.Items.AddRange(New Object() {"1000", "1200", "1400"})
        Me.cmbGotoCurrent.Location = New System.Drawing.Point(143, 48)
        Me.cmbGotoCurrent.Name = "cmbGotoCurrent"
        Me.cmbGotoCurrent.Size = New System.Drawing.Size(114, 21)
        Me.cmbGotoCurrent.TabIndex = 3
        Me.cmbGotoCurrent.Tag = "1000"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(9, 51)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(73, 13)
        Me.Label6.TabIndex = 2
        Me.Label6.Text = "Goto Current :"
        '
        'cmbTrackingCurrent
        '
        Me.cmbTrackingCurrent.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTrackingCurrent.FormattingEnabled = True
        Me.cmbTrackingCurrent.Items.AddRange(New Object() {"0600", "0700", "0800", "0900", "1000"})
        Me.cmbTrackingCurrent.Location = New System.Drawing.Point(143, 21)
        Me.cmbTrackingCurrent.Name = "cmbTrackingCurrent"
        Me.cmbTrackingCurrent.Size = New System.Drawing.Size(114, 21)
        Me.cmbTrackingCurrent.TabIndex = 1
        Me.cmbTrackingCurrent.Tag = "0800"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(9, 24)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(92, 13)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "Tracking Current :"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.cmbGotoDEC)
        Me.GroupBox4.Controls.Add(Me.cmbGotoRA)
        Me.GroupBox4.Controls.Add(Me.Label15)
        Me.GroupBox4.Controls.Add(Me.Label14)
        Me.GroupBox4.Controls.Add(Me.cmbRamp)
        Me.GroupBox4.Controls.Add(Me.Label13)
        Me.GroupBox4.Controls.Add(Me.cmbSlew)
        Me.GroupBox4.Controls.Add(Me.Label12)
        Me.GroupBox4.Controls.Add(Me.cmbFind)
        Me.GroupBox4.Controls.Add(Me.Label11)
        Me.GroupBox4.Controls.Add(Me.cmbCenter)
        Me.GroupBox4.Controls.Add(Me.Label10)
        Me.GroupBox4.Controls.Add(Me.cmbGuiding)
        Me.GroupBox4.Controls.Add(Me.Label9)
        Me.GroupBox4.ForeColor = System.Drawing.Color.White
        Me.GroupBox4.Location = New System.Drawing.Point(7, 355)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(273, 209)
        Me.GroupBox4.TabIndex = 3
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Speed Settings (RA/DEC share same values)"
        '
        'cmbGotoDEC
        '
        Me.cmbGotoDEC.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbGotoDEC.FormattingEnabled = True
        Me.cmbGotoDEC.Items.AddRange(New Object() {"1000", "2000", "3000", "4000", "5000", "6000", "7000", "8000", "9000", "9999"})
        Me.cmbGotoDEC.Location = New System.Drawing.Point(144, 181)
        Me.cmbGotoDEC.Name = "cmbGotoDEC"
        Me.cmbGotoDEC.Size = New System.Drawing.Size(116, 21)
        Me.cmbGotoDEC.TabIndex = 13
        Me.cmbGotoDEC.Tag = "5000"
        '
        'cmbGotoRA
        '
        Me.cmbGotoRA.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbGotoRA.FormattingEnabled = True
        Me.cmbGotoRA.Items.AddRange(New Object() {"1000", "2000", "3000", "4000", "5000", "6000", "7000", "8000", "9000", "9999"})
        Me.cmbGotoRA.Location = New System.Drawing.Point(144, 154)
        Me.cmbGotoRA.Name = "cmbGotoRA"
        Me.cmbGotoRA.Size = New System.Drawing.Size(116, 21)
        Me.cmbGotoRA.TabIndex = 12
        Me.cmbGotoRA.Tag = "5000"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(11, 184)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(61, 13)
        Me.Label15.TabIndex = 11
        Me.Label15.Text = "Goto DEC :"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(11, 157)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(54, 13)
        Me.Label14.TabIndex = 10
        Me.Label14.Text = "Goto RA :"
        Me.ToolTip1.SetToolTip(Me.Label14, "Max : 9999 (7deg/sec)")
        '
        'cmbRamp
        '
        Me.cmbRamp.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRamp.FormattingEnabled = True
        Me.cmbRamp.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6", "7", "8", "9"})
        Me.cmbRamp.Location = New System.Drawing.Point(144, 127)
        Me.cmbRamp.Name = "cmbRamp"
        Me.cmbRamp.Size = New System.Drawing.Size(116, 21)
        Me.cmbRamp.TabIndex = 9
        Me.cmbRamp.Tag = "3"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(11, 132)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(41, 13)
        Me.Label13.TabIndex = 8
        Me.Label13.Text = "Ramp :"
        Me.ToolTip1.SetToolTip(Me.Label13, "1 - Small Acceleration, 9 - High Acceleration")
        '
        'cmbSlew
        '
        Me.cmbSlew.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSlew.FormattingEnabled = True
        Me.cmbSlew.Items.AddRange(New Object() {"0100", "0200", "0300", "0400", "0500"})
        Me.cmbSlew.Location = New System.Drawing.Point(144, 100)
        Me.cmbSlew.Name = "cmbSlew"
        Me.cmbSlew.Size = New System.Drawing.Size(117, 21)
        Me.cmbSlew.TabIndex = 7
        Me.cmbSlew.Tag = "0500"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(11, 103)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(36, 13)
        Me.Label12.TabIndex = 6
        Me.Label12.Text = "Slew :"
        '
        'cmbFind
        '
        Me.cmbFind.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFind.FormattingEnabled = True
        Me.cmbFind.Items.AddRange(New Object() {"0010", "0020", "0030", "0040", "0050"})
        Me.cmbFind.Location = New System.Drawing.Point(144, 73)
        Me.cmbFind.Name = "cmbFind"
        Me.cmbFind.Size = New System.Drawing.Size(116, 21)
        Me.cmbFind.TabIndex = 5
        Me.cmbFind.Tag = "0050"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(11, 76)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(33, 13)
        Me.Label11.TabIndex = 4
        Me.Label11.Text = "Find :"
        '
        'cmbCenter
        '
        Me.cmbCenter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCenter.FormattingEnabled = True
        Me.cmbCenter.Items.AddRange(New Object() {"0001", "0002", "0003", "0004", "0005", "0006", "0007", "0008", "0009", "0010"})
        Me.cmbCenter.Location = New System.Drawing.Point(144, 46)
        Me.cmbCenter.Name = "cmbCenter"
        Me.cmbCenter.Size = New System.Drawing.Size(116, 21)
        Me.cmbCenter.TabIndex = 3
        Me.cmbCenter.Tag = "0010"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(11, 49)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(44, 13)
        Me.Label10.TabIndex = 2
        Me.Label10.Text = "Centre :"
        Me.ToolTip1.SetToolTip(Me.Label10, "1 = 6x sidereal")
        '
        'cmbGuiding
        '
        Me.cmbGuiding.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbGuiding.FormattingEnabled = True
        Me.cmbGuiding.Items.AddRange(New Object() {"0001", "0002", "0003", "0004", "0005", "0006", "0007", "0008", "0009"})
        Me.cmbGuiding.Location = New System.Drawing.Point(144, 19)
        Me.cmbGuiding.Name = "cmbGuiding"
        Me.cmbGuiding.Size = New System.Drawing.Size(117, 21)
        Me.cmbGuiding.TabIndex = 1
        Me.cmbGuiding.Tag = "0003"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(11, 22)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(49, 13)
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "Guiding :"
        Me.ToolTip1.SetToolTip(Me.Label9, "9 = sidereal")
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.cmbBackLashSeconds)
        Me.GroupBox5.Controls.Add(Me.cmbBacklashMin)
        Me.GroupBox5.Controls.Add(Me.chkEnableRefraction)
        Me.GroupBox5.Controls.Add(Me.chkEnablePEC)
        Me.GroupBox5.Controls.Add(Me.chkAutoStopLocal)
        Me.GroupBox5.Controls.Add(Me.chkAutoStopGlobal)
        Me.GroupBox5.Controls.Add(Me.chkPoleCrossing)
        Me.GroupBox5.Controls.Add(Me.cmbSwapTubeDelay)
        Me.GroupBox5.Controls.Add(Me.Label17)
        Me.GroupBox5.Controls.Add(Me.Label16)
        Me.GroupBox5.Controls.Add(Me.Label23)
        Me.GroupBox5.ForeColor = System.Drawing.Color.White
        Me.GroupBox5.Location = New System.Drawing.Point(286, 14)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(256, 203)
        Me.GroupBox5.TabIndex = 4
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Mount Functions "
        '
        'cmbBackLashSeconds
        '
        Me.cmbBackLashSeconds.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBackLashSeconds.FormattingEnabled = True
        Me.cmbBackLashSeconds.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12", "13", "14", "15", "16", "17", "18", "19", "20", "21", "22", "23", "24", "25", "26", "27", "28", "29", "30", "31", "32", "33", "34", "35", "36", "37", "38", "39", "40", "41", "42", "43", "44", "45", "46", "47", "48", "49", "50", "51", "52", "53", "54", "55", "56", "57", "58", "59"})
        Me.cmbBackLashSeconds.Location = New System.Drawing.Point(208, 19)
        Me.cmbBackLashSeconds.Name = "cmbBackLashSeconds"
        Me.cmbBackLashSeconds.Size = New System.Drawing.Size(37, 21)
        Me.cmbBackLashSeconds.TabIndex = 10
        Me.cmbBackLashSeconds.Tag = "0"
        '
        'cmbBacklashMin
        '
        Me.cmbBacklashMin.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBacklashMin.FormattingEnabled = True
        Me.cmbBacklashMin.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9"})
        Me.cmbBacklashMin.Location = New System.Drawing.Point(168, 19)
        Me.cmbBacklashMin.Name = "cmbBacklashMin"
        Me.cmbBacklashMin.Size = New System.Drawing.Size(34, 21)
        Me.cmbBacklashMin.TabIndex = 9
        Me.cmbBacklashMin.Tag = "0"
        '
        'chkEnableRefraction
        '
        Me.chkEnableRefraction.AutoSize = True
        Me.chkEnableRefraction.Location = New System.Drawing.Point(14, 175)
        Me.chkEnableRefraction.Name = "chkEnableRefraction"
        Me.chkEnableRefraction.Size = New System.Drawing.Size(213, 17)
        Me.chkEnableRefraction.TabIndex = 8
        Me.chkEnableRefraction.Tag = "False"
        Me.chkEnableRefraction.Text = "Enable Refraction Correction (both axis)"
        Me.chkEnableRefraction.UseVisualStyleBackColor = True
        '
        'chkEnablePEC
        '
        Me.chkEnablePEC.AutoSize = True
        Me.chkEnablePEC.Location = New System.Drawing.Point(14, 83)
        Me.chkEnablePEC.Name = "chkEnablePEC"
        Me.chkEnablePEC.Size = New System.Drawing.Size(101, 17)
        Me.chkEnablePEC.TabIndex = 7
        Me.chkEnablePEC.Tag = "False"
        Me.chkEnablePEC.Text = "Enable RA PEC"
        Me.chkEnablePEC.UseVisualStyleBackColor = True
        '
        'chkAutoStopLocal
        '
        Me.chkAutoStopLocal.AutoSize = True
        Me.chkAutoStopLocal.Location = New System.Drawing.Point(14, 106)
        Me.chkAutoStopLocal.Name = "chkAutoStopLocal"
        Me.chkAutoStopLocal.Size = New System.Drawing.Size(133, 17)
        Me.chkAutoStopLocal.TabIndex = 6
        Me.chkAutoStopLocal.Tag = "False"
        Me.chkAutoStopLocal.Text = "Enable Autostop Local"
        Me.chkAutoStopLocal.UseVisualStyleBackColor = True
        '
        'chkAutoStopGlobal
        '
        Me.chkAutoStopGlobal.AutoSize = True
        Me.chkAutoStopGlobal.Location = New System.Drawing.Point(14, 129)
        Me.chkAutoStopGlobal.Name = "chkAutoStopGlobal"
        Me.chkAutoStopGlobal.Size = New System.Drawing.Size(137, 17)
        Me.chkAutoStopGlobal.TabIndex = 5
        Me.chkAutoStopGlobal.Tag = "True"
        Me.chkAutoStopGlobal.Text = "Enable Autostop Global"
        Me.chkAutoStopGlobal.UseVisualStyleBackColor = True
        '
        'chkPoleCrossing
        '
        Me.chkPoleCrossing.AutoSize = True
        Me.chkPoleCrossing.Location = New System.Drawing.Point(14, 152)
        Me.chkPoleCrossing.Name = "chkPoleCrossing"
        Me.chkPoleCrossing.Size = New System.Drawing.Size(126, 17)
        Me.chkPoleCrossing.TabIndex = 4
        Me.chkPoleCrossing.Tag = "True"
        Me.chkPoleCrossing.Text = "Enable Pole Crossing"
        Me.chkPoleCrossing.UseVisualStyleBackColor = True
        '
        'cmbSwapTubeDelay
        '
        Me.cmbSwapTubeDelay.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSwapTubeDelay.FormattingEnabled = True
        Me.cmbSwapTubeDelay.Items.AddRange(New Object() {"01", "02", "03", "04", "05", "06", "07", "08", "09", "10", "11", "12", "13", "14", "15", "16", "17", "18", "19", "20"})
        Me.cmbSwapTubeDelay.Location = New System.Drawing.Point(170, 51)
        Me.cmbSwapTubeDelay.Name = "cmbSwapTubeDelay"
        Me.cmbSwapTubeDelay.Size = New System.Drawing.Size(75, 21)
        Me.cmbSwapTubeDelay.TabIndex = 2
        Me.cmbSwapTubeDelay.Tag = "01"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(11, 54)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(109, 13)
        Me.Label17.TabIndex = 1
        Me.Label17.Text = "Swap Tube Delay (s):"
        Me.ToolTip1.SetToolTip(Me.Label17, "You enter a delay (in secs) for the DEC rotation to start later than the RA")
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(11, 26)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(140, 13)
        Me.Label16.TabIndex = 0
        Me.Label16.Text = "Backlash Comp DEC (M:S) :"
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(201, 23)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(10, 13)
        Me.Label23.TabIndex = 11
        Me.Label23.Text = ":"
        '
        'ToolTip1
        '
        Me.ToolTip1.IsBalloon = True
        Me.ToolTip1.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.ToolTip1.ToolTipTitle = "Pulsar Driver"
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(13, 51)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(60, 13)
        Me.Label19.TabIndex = 12
        Me.Label19.Text = "Longitude :"
        Me.ToolTip1.SetToolTip(Me.Label19, "The longitude will be negative to the East and Positive to the West")
        '
        'btnFactoryDefaults
        '
        Me.btnFactoryDefaults.BackColor = System.Drawing.Color.LightGray
        Me.btnFactoryDefaults.Location = New System.Drawing.Point(287, 410)
        Me.btnFactoryDefaults.Name = "btnFactoryDefaults"
        Me.btnFactoryDefaults.Size = New System.Drawing.Size(256, 26)
        Me.btnFactoryDefaults.TabIndex = 7
        Me.btnFactoryDefaults.Text = "View Controllers Factory Defaults"
        Me.ToolTip1.SetToolTip(Me.btnFactoryDefaults, "All settings will show default settings. It will not change Site Information." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        Me.btnFactoryDefaults.UseVisualStyleBackColor = False
        '
        'chkShowLST
        '
        Me.chkShowLST.AutoSize = True
        Me.chkShowLST.Location = New System.Drawing.Point(175, 117)
        Me.chkShowLST.Name = "chkShowLST"
        Me.chkShowLST.Size = New System.Drawing.Size(53, 17)
        Me.chkShowLST.TabIndex = 16
        Me.chkShowLST.Text = "Show"
        Me.ToolTip1.SetToolTip(Me.chkShowLST, "Display LST")
        Me.chkShowLST.UseVisualStyleBackColor = True
        '
        'btnControllersCurrentSettings
        '
        Me.btnControllersCurrentSettings.BackColor = System.Drawing.Color.LightGray
        Me.btnControllersCurrentSettings.Location = New System.Drawing.Point(287, 442)
        Me.btnControllersCurrentSettings.Name = "btnControllersCurrentSettings"
        Me.btnControllersCurrentSettings.Size = New System.Drawing.Size(135, 26)
        Me.btnControllersCurrentSettings.TabIndex = 5
        Me.btnControllersCurrentSettings.Text = "Get Current Settings"
        Me.btnControllersCurrentSettings.UseVisualStyleBackColor = False
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.txtHomePos)
        Me.GroupBox6.Controls.Add(Me.Label24)
        Me.GroupBox6.Controls.Add(Me.lblNS)
        Me.GroupBox6.Controls.Add(Me.lblEastWest)
        Me.GroupBox6.Controls.Add(Me.btnUpdateSiteInformation)
        Me.GroupBox6.Controls.Add(Me.txtLat2)
        Me.GroupBox6.Controls.Add(Me.cmbLat1)
        Me.GroupBox6.Controls.Add(Me.cmbLong1)
        Me.GroupBox6.Controls.Add(Me.txtLong2)
        Me.GroupBox6.Controls.Add(Me.Label21)
        Me.GroupBox6.Controls.Add(Me.chkShowLST)
        Me.GroupBox6.Controls.Add(Me.lblLST)
        Me.GroupBox6.Controls.Add(Me.Label20)
        Me.GroupBox6.Controls.Add(Me.Label19)
        Me.GroupBox6.Controls.Add(Me.Label18)
        Me.GroupBox6.Controls.Add(Me.Label22)
        Me.GroupBox6.ForeColor = System.Drawing.Color.White
        Me.GroupBox6.Location = New System.Drawing.Point(287, 223)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(256, 181)
        Me.GroupBox6.TabIndex = 6
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Site Information :"
        '
        'lblNS
        '
        Me.lblNS.AutoSize = True
        Me.lblNS.Location = New System.Drawing.Point(76, 24)
        Me.lblNS.Name = "lblNS"
        Me.lblNS.Size = New System.Drawing.Size(13, 13)
        Me.lblNS.TabIndex = 27
        Me.lblNS.Text = "?"
        '
        'lblEastWest
        '
        Me.lblEastWest.AutoSize = True
        Me.lblEastWest.Location = New System.Drawing.Point(76, 51)
        Me.lblEastWest.Name = "lblEastWest"
        Me.lblEastWest.Size = New System.Drawing.Size(13, 13)
        Me.lblEastWest.TabIndex = 26
        Me.lblEastWest.Text = "?"
        '
        'btnUpdateSiteInformation
        '
        Me.btnUpdateSiteInformation.BackColor = System.Drawing.Color.LightGray
        Me.btnUpdateSiteInformation.ForeColor = System.Drawing.Color.Black
        Me.btnUpdateSiteInformation.Location = New System.Drawing.Point(84, 81)
        Me.btnUpdateSiteInformation.Name = "btnUpdateSiteInformation"
        Me.btnUpdateSiteInformation.Size = New System.Drawing.Size(147, 25)
        Me.btnUpdateSiteInformation.TabIndex = 25
        Me.btnUpdateSiteInformation.Text = "Update Site Information"
        Me.btnUpdateSiteInformation.UseVisualStyleBackColor = False
        '
        'txtLat2
        '
        Me.txtLat2.Location = New System.Drawing.Point(183, 20)
        Me.txtLat2.MaxLength = 4
        Me.txtLat2.Name = "txtLat2"
        Me.txtLat2.Size = New System.Drawing.Size(47, 20)
        Me.txtLat2.TabIndex = 23
        Me.txtLat2.Tag = "0000"
        '
        'cmbLat1
        '
        Me.cmbLat1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLat1.FormattingEnabled = True
        Me.cmbLat1.Location = New System.Drawing.Point(113, 19)
        Me.cmbLat1.Name = "cmbLat1"
        Me.cmbLat1.Size = New System.Drawing.Size(64, 21)
        Me.cmbLat1.TabIndex = 22
        Me.cmbLat1.Tag = "+00"
        '
        'cmbLong1
        '
        Me.cmbLong1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLong1.FormattingEnabled = True
        Me.cmbLong1.Location = New System.Drawing.Point(113, 48)
        Me.cmbLong1.Name = "cmbLong1"
        Me.cmbLong1.Size = New System.Drawing.Size(64, 21)
        Me.cmbLong1.TabIndex = 21
        Me.cmbLong1.Tag = "+0000"
        '
        'txtLong2
        '
        Me.txtLong2.Location = New System.Drawing.Point(183, 48)
        Me.txtLong2.MaxLength = 4
        Me.txtLong2.Name = "txtLong2"
        Me.txtLong2.Size = New System.Drawing.Size(48, 20)
        Me.txtLong2.TabIndex = 20
        Me.txtLong2.Tag = "0000"
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label21.Location = New System.Drawing.Point(174, 50)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(14, 20)
        Me.Label21.TabIndex = 18
        Me.Label21.Text = "."
        '
        'lblLST
        '
        Me.lblLST.AutoSize = True
        Me.lblLST.Location = New System.Drawing.Point(118, 118)
        Me.lblLST.Name = "lblLST"
        Me.lblLST.Size = New System.Drawing.Size(49, 13)
        Me.lblLST.TabIndex = 15
        Me.lblLST.Text = "00:00:00"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(23, 118)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(85, 13)
        Me.Label20.TabIndex = 14
        Me.Label20.Text = "Controllers LST :"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(13, 24)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(51, 13)
        Me.Label18.TabIndex = 11
        Me.Label18.Text = "Latitude :"
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label22.Location = New System.Drawing.Point(174, 21)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(14, 20)
        Me.Label22.TabIndex = 24
        Me.Label22.Text = "."
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Yellow
        Me.Panel1.Controls.Add(Me.lblStatus)
        Me.Panel1.Location = New System.Drawing.Point(289, 506)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(253, 57)
        Me.Panel1.TabIndex = 8
        '
        'lblStatus
        '
        Me.lblStatus.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.Black
        Me.lblStatus.Location = New System.Drawing.Point(6, 7)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(241, 43)
        Me.lblStatus.TabIndex = 0
        Me.lblStatus.Text = "Status : Using System Defaults ...."
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.Color.LightGray
        Me.btnCancel.Location = New System.Drawing.Point(447, 474)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(95, 26)
        Me.btnCancel.TabIndex = 10
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'lblCurrentVersion
        '
        Me.lblCurrentVersion.AutoSize = True
        Me.lblCurrentVersion.ForeColor = System.Drawing.Color.Yellow
        Me.lblCurrentVersion.Location = New System.Drawing.Point(13, 12)
        Me.lblCurrentVersion.Name = "lblCurrentVersion"
        Me.lblCurrentVersion.Size = New System.Drawing.Size(88, 13)
        Me.lblCurrentVersion.TabIndex = 11
        Me.lblCurrentVersion.Text = "Current Version : "
        '
        'btnSaveSettings
        '
        Me.btnSaveSettings.BackColor = System.Drawing.Color.LightGray
        Me.btnSaveSettings.Enabled = False
        Me.btnSaveSettings.Location = New System.Drawing.Point(286, 474)
        Me.btnSaveSettings.Name = "btnSaveSettings"
        Me.btnSaveSettings.Size = New System.Drawing.Size(155, 26)
        Me.btnSaveSettings.TabIndex = 12
        Me.btnSaveSettings.Text = "Save Current Settings"
        Me.btnSaveSettings.UseVisualStyleBackColor = False
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'btnUpdateController
        '
        Me.btnUpdateController.BackColor = System.Drawing.Color.LightGray
        Me.btnUpdateController.Location = New System.Drawing.Point(428, 442)
        Me.btnUpdateController.Name = "btnUpdateController"
        Me.btnUpdateController.Size = New System.Drawing.Size(114, 26)
        Me.btnUpdateController.TabIndex = 13
        Me.btnUpdateController.Text = "Send Settings"
        Me.btnUpdateController.UseVisualStyleBackColor = False
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(15, 154)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(104, 13)
        Me.Label24.TabIndex = 28
        Me.Label24.Text = "Last Home Position :"
        '
        'txtHomePos
        '
        Me.txtHomePos.Location = New System.Drawing.Point(124, 150)
        Me.txtHomePos.Name = "txtHomePos"
        Me.txtHomePos.ReadOnly = True
        Me.txtHomePos.Size = New System.Drawing.Size(107, 20)
        Me.txtHomePos.TabIndex = 29
        Me.txtHomePos.TabStop = False
        Me.txtHomePos.Tag = "*00:00:00*"
        Me.txtHomePos.Text = "*00:00:00*"
        '
        'FormAdvanced
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(552, 576)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnUpdateController)
        Me.Controls.Add(Me.btnSaveSettings)
        Me.Controls.Add(Me.lblCurrentVersion)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.btnFactoryDefaults)
        Me.Controls.Add(Me.GroupBox6)
        Me.Controls.Add(Me.btnControllersCurrentSettings)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormAdvanced"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Pulsar Advanced Settings"
        Me.TopMost = True
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtMainGear As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtReduction As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbMountType As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbTrackingCurrent As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmbStopCurrent As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cmbGotoCurrent As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmbMotorFreq As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbCenter As System.Windows.Forms.ComboBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents cmbGuiding As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents cmbSlew As System.Windows.Forms.ComboBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents cmbFind As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbRamp As System.Windows.Forms.ComboBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents cmbGotoDEC As System.Windows.Forms.ComboBox
    Friend WithEvents cmbGotoRA As System.Windows.Forms.ComboBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents cmbSwapTubeDelay As System.Windows.Forms.ComboBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents chkEnablePEC As System.Windows.Forms.CheckBox
    Friend WithEvents chkAutoStopLocal As System.Windows.Forms.CheckBox
    Friend WithEvents chkAutoStopGlobal As System.Windows.Forms.CheckBox
    Friend WithEvents chkPoleCrossing As System.Windows.Forms.CheckBox
    Friend WithEvents btnControllersCurrentSettings As System.Windows.Forms.Button
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents btnFactoryDefaults As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblCurrentVersion As System.Windows.Forms.Label
    Friend WithEvents btnSaveSettings As System.Windows.Forms.Button
    Friend WithEvents chkEnableRefraction As System.Windows.Forms.CheckBox
    Friend WithEvents cmbBackLashSeconds As System.Windows.Forms.ComboBox
    Friend WithEvents cmbBacklashMin As System.Windows.Forms.ComboBox
    Friend WithEvents lblLST As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents chkShowLST As System.Windows.Forms.CheckBox
    Friend WithEvents txtLong2 As System.Windows.Forms.TextBox
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents cmbLong1 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbLat1 As System.Windows.Forms.ComboBox
    Friend WithEvents txtLat2 As System.Windows.Forms.TextBox
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents btnUpdateSiteInformation As System.Windows.Forms.Button
    Friend WithEvents lblEastWest As System.Windows.Forms.Label
    Friend WithEvents lblNS As System.Windows.Forms.Label
    Friend WithEvents btnUpdateController As System.Windows.Forms.Button
    Friend WithEvents txtMotorRes As System.Windows.Forms.TextBox
    Friend WithEvents txtHomePos As System.Windows.Forms.TextBox
    Friend WithEvents Label24 As System.Windows.Forms.Label

End Class
