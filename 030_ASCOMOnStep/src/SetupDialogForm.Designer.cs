namespace ASCOM.OnStep
{
  partial class SetupDialogForm
  {
    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.PictureBox picASCOM;
    private System.Windows.Forms.GroupBox TcfGroupBox;
    private System.Windows.Forms.Label TcfComp;
    private System.Windows.Forms.Label label11;
    private System.Windows.Forms.Label label9;
    private System.Windows.Forms.Label TcfTemp;
    private System.Windows.Forms.CheckBox TcfEnable;
    private System.Windows.Forms.Label label7;
    private System.Windows.Forms.TextBox TcfCoef;
    private System.Windows.Forms.GroupBox MotionGroupBox;
    private System.Windows.Forms.Label label1;
    private System.Windows.Forms.TextBox BacklashAmount;
    private System.Windows.Forms.GroupBox DcPowerGroupBox;
    private System.Windows.Forms.Label DcPowerLabel;
    private System.Windows.Forms.TrackBar DcPower;
    private System.Windows.Forms.Label DriverVersion;
    private System.Windows.Forms.PictureBox pictureBox2;
    private System.Windows.Forms.Label TimeoutLabel;
    private System.Windows.Forms.TrackBar TimeoutTrackBar;
    private System.Windows.Forms.Label label14;
    private System.Windows.Forms.TextBox IPAddress;
    private System.Windows.Forms.Label RS232_Label;
    private System.Windows.Forms.ComboBox comboBoxComPort;
    private System.Windows.Forms.TextBox connectedDevice;
    private System.Windows.Forms.Label Connect_Label;
    private System.Windows.Forms.CheckBox chkTrace;
    private System.Windows.Forms.Button cmdCancel;
    private System.Windows.Forms.Button cmdOK;
    private System.Windows.Forms.Timer startupTimer;
    private System.Windows.Forms.Timer refreshTimer;
    private System.Windows.Forms.GroupBox TravelGroupBox;
    private System.Windows.Forms.Label label4;
    private System.Windows.Forms.TextBox DeadbandAmount;
    private System.Windows.Forms.Button HalfTravel;
    private System.Windows.Forms.Button ReturnHome;
    private System.Windows.Forms.Label label5;
    private System.Windows.Forms.Label label3;
    private System.Windows.Forms.Label label8;
    private System.Windows.Forms.RadioButton DefaultFocuser;
    private System.Windows.Forms.RadioButton AlwaysFocuser1;
    private System.Windows.Forms.GroupBox FocuserSelectGroupBox;
    private System.Windows.Forms.RadioButton AlwaysFocuser2;
    private System.Windows.Forms.Label MicronsPerStep;
    private System.Windows.Forms.Label label6;
    private System.Windows.Forms.Label LimitMax;
    private System.Windows.Forms.Label CurrentPosition;
    private System.Windows.Forms.Label LimitMin;
    private System.Windows.Forms.Button AtZero;
    private System.Windows.Forms.CheckBox ChecksumCheckBox;
    private System.Windows.Forms.CheckBox EnableDTRcheckBox;
    private System.Windows.Forms.RadioButton AlwaysFocuser6;
    private System.Windows.Forms.RadioButton AlwaysFocuser5;
    private System.Windows.Forms.RadioButton AlwaysFocuser4;
    private System.Windows.Forms.RadioButton AlwaysFocuser3;
    private System.Windows.Forms.Label label2;

    private void InitializeComponent()
    {
      this.components = new System.ComponentModel.Container();
      this.picASCOM = new System.Windows.Forms.PictureBox();
      this.TcfGroupBox = new System.Windows.Forms.GroupBox();
      this.TcfComp = new System.Windows.Forms.Label();
      this.label11 = new System.Windows.Forms.Label();
      this.label9 = new System.Windows.Forms.Label();
      this.TcfTemp = new System.Windows.Forms.Label();
      this.TcfEnable = new System.Windows.Forms.CheckBox();
      this.label7 = new System.Windows.Forms.Label();
      this.TcfCoef = new System.Windows.Forms.TextBox();
      this.MotionGroupBox = new System.Windows.Forms.GroupBox();
      this.MicronsPerStep = new System.Windows.Forms.Label();
      this.label6 = new System.Windows.Forms.Label();
      this.label4 = new System.Windows.Forms.Label();
      this.DeadbandAmount = new System.Windows.Forms.TextBox();
      this.label1 = new System.Windows.Forms.Label();
      this.BacklashAmount = new System.Windows.Forms.TextBox();
      this.DcPowerGroupBox = new System.Windows.Forms.GroupBox();
      this.DcPowerLabel = new System.Windows.Forms.Label();
      this.DcPower = new System.Windows.Forms.TrackBar();
      this.DriverVersion = new System.Windows.Forms.Label();
      this.pictureBox2 = new System.Windows.Forms.PictureBox();
      this.TimeoutLabel = new System.Windows.Forms.Label();
      this.TimeoutTrackBar = new System.Windows.Forms.TrackBar();
      this.label14 = new System.Windows.Forms.Label();
      this.IPAddress = new System.Windows.Forms.TextBox();
      this.RS232_Label = new System.Windows.Forms.Label();
      this.comboBoxComPort = new System.Windows.Forms.ComboBox();
      this.connectedDevice = new System.Windows.Forms.TextBox();
      this.Connect_Label = new System.Windows.Forms.Label();
      this.chkTrace = new System.Windows.Forms.CheckBox();
      this.cmdCancel = new System.Windows.Forms.Button();
      this.cmdOK = new System.Windows.Forms.Button();
      this.startupTimer = new System.Windows.Forms.Timer(this.components);
      this.refreshTimer = new System.Windows.Forms.Timer(this.components);
      this.TravelGroupBox = new System.Windows.Forms.GroupBox();
      this.AtZero = new System.Windows.Forms.Button();
      this.LimitMax = new System.Windows.Forms.Label();
      this.CurrentPosition = new System.Windows.Forms.Label();
      this.LimitMin = new System.Windows.Forms.Label();
      this.HalfTravel = new System.Windows.Forms.Button();
      this.ReturnHome = new System.Windows.Forms.Button();
      this.label5 = new System.Windows.Forms.Label();
      this.label3 = new System.Windows.Forms.Label();
      this.label8 = new System.Windows.Forms.Label();
      this.DefaultFocuser = new System.Windows.Forms.RadioButton();
      this.AlwaysFocuser1 = new System.Windows.Forms.RadioButton();
      this.FocuserSelectGroupBox = new System.Windows.Forms.GroupBox();
      this.AlwaysFocuser6 = new System.Windows.Forms.RadioButton();
      this.AlwaysFocuser5 = new System.Windows.Forms.RadioButton();
      this.AlwaysFocuser4 = new System.Windows.Forms.RadioButton();
      this.AlwaysFocuser3 = new System.Windows.Forms.RadioButton();
      this.label2 = new System.Windows.Forms.Label();
      this.AlwaysFocuser2 = new System.Windows.Forms.RadioButton();
      this.ChecksumCheckBox = new System.Windows.Forms.CheckBox();
      this.EnableDTRcheckBox = new System.Windows.Forms.CheckBox();
      ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).BeginInit();
      this.TcfGroupBox.SuspendLayout();
      this.MotionGroupBox.SuspendLayout();
      this.DcPowerGroupBox.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.DcPower)).BeginInit();
      ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).BeginInit();
      ((System.ComponentModel.ISupportInitialize)(this.TimeoutTrackBar)).BeginInit();
      this.TravelGroupBox.SuspendLayout();
      this.FocuserSelectGroupBox.SuspendLayout();
      this.SuspendLayout();
      // 
      // picASCOM
      // 
      this.picASCOM.Cursor = System.Windows.Forms.Cursors.Hand;
      this.picASCOM.Image = global::ASCOM.OnStep.Properties.Resources.ASCOM;
      this.picASCOM.Location = new System.Drawing.Point(12, 11);
      this.picASCOM.Name = "picASCOM";
      this.picASCOM.Size = new System.Drawing.Size(48, 56);
      this.picASCOM.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
      this.picASCOM.TabIndex = 3;
      this.picASCOM.TabStop = false;
      this.picASCOM.Click += new System.EventHandler(this.BrowseToAscom);
      this.picASCOM.DoubleClick += new System.EventHandler(this.BrowseToAscom);
      // 
      // TcfGroupBox
      // 
      this.TcfGroupBox.Controls.Add(this.TcfComp);
      this.TcfGroupBox.Controls.Add(this.label11);
      this.TcfGroupBox.Controls.Add(this.label9);
      this.TcfGroupBox.Controls.Add(this.TcfTemp);
      this.TcfGroupBox.Controls.Add(this.TcfEnable);
      this.TcfGroupBox.Controls.Add(this.label7);
      this.TcfGroupBox.Controls.Add(this.TcfCoef);
      this.TcfGroupBox.Location = new System.Drawing.Point(49, 289);
      this.TcfGroupBox.Name = "TcfGroupBox";
      this.TcfGroupBox.Size = new System.Drawing.Size(595, 75);
      this.TcfGroupBox.TabIndex = 63;
      this.TcfGroupBox.TabStop = false;
      this.TcfGroupBox.Text = "Temperature Compensation";
      // 
      // TcfComp
      // 
      this.TcfComp.AutoSize = true;
      this.TcfComp.Font = new System.Drawing.Font("Courier New", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.TcfComp.Location = new System.Drawing.Point(491, 50);
      this.TcfComp.Name = "TcfComp";
      this.TcfComp.Size = new System.Drawing.Size(15, 16);
      this.TcfComp.TabIndex = 31;
      this.TcfComp.Text = "-";
      // 
      // label11
      // 
      this.label11.Location = new System.Drawing.Point(364, 51);
      this.label11.Name = "label11";
      this.label11.Size = new System.Drawing.Size(123, 17);
      this.label11.TabIndex = 30;
      this.label11.Text = "Compensation amount:";
      this.label11.TextAlign = System.Drawing.ContentAlignment.TopRight;
      // 
      // label9
      // 
      this.label9.Location = new System.Drawing.Point(49, 51);
      this.label9.Name = "label9";
      this.label9.Size = new System.Drawing.Size(154, 17);
      this.label9.TabIndex = 28;
      this.label9.Text = "Focuser Temperature Δ:";
      this.label9.TextAlign = System.Drawing.ContentAlignment.TopRight;
      // 
      // TcfTemp
      // 
      this.TcfTemp.AutoSize = true;
      this.TcfTemp.Font = new System.Drawing.Font("Courier New", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.TcfTemp.Location = new System.Drawing.Point(206, 50);
      this.TcfTemp.Name = "TcfTemp";
      this.TcfTemp.Size = new System.Drawing.Size(15, 16);
      this.TcfTemp.TabIndex = 29;
      this.TcfTemp.Text = "-";
      // 
      // TcfEnable
      // 
      this.TcfEnable.AutoSize = true;
      this.TcfEnable.Location = new System.Drawing.Point(46, 22);
      this.TcfEnable.Name = "TcfEnable";
      this.TcfEnable.Size = new System.Drawing.Size(29, 17);
      this.TcfEnable.TabIndex = 13;
      this.TcfEnable.Text = "-";
      this.TcfEnable.UseVisualStyleBackColor = true;
      // 
      // label7
      // 
      this.label7.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.label7.Location = new System.Drawing.Point(173, 23);
      this.label7.Name = "label7";
      this.label7.Size = new System.Drawing.Size(291, 18);
      this.label7.TabIndex = 27;
      this.label7.Text = "Coefficient (in µm per deg/C, + moves out as temp. falls):";
      this.label7.TextAlign = System.Drawing.ContentAlignment.TopRight;
      // 
      // TcfCoef
      // 
      this.TcfCoef.Location = new System.Drawing.Point(472, 20);
      this.TcfCoef.Name = "TcfCoef";
      this.TcfCoef.Size = new System.Drawing.Size(77, 20);
      this.TcfCoef.TabIndex = 14;
      // 
      // MotionGroupBox
      // 
      this.MotionGroupBox.Controls.Add(this.MicronsPerStep);
      this.MotionGroupBox.Controls.Add(this.label6);
      this.MotionGroupBox.Controls.Add(this.label4);
      this.MotionGroupBox.Controls.Add(this.DeadbandAmount);
      this.MotionGroupBox.Controls.Add(this.label1);
      this.MotionGroupBox.Controls.Add(this.BacklashAmount);
      this.MotionGroupBox.Location = new System.Drawing.Point(381, 115);
      this.MotionGroupBox.Name = "MotionGroupBox";
      this.MotionGroupBox.Size = new System.Drawing.Size(263, 105);
      this.MotionGroupBox.TabIndex = 62;
      this.MotionGroupBox.TabStop = false;
      this.MotionGroupBox.Text = "Motion (in steps)";
      // 
      // MicronsPerStep
      // 
      this.MicronsPerStep.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.MicronsPerStep.Location = new System.Drawing.Point(142, 23);
      this.MicronsPerStep.Name = "MicronsPerStep";
      this.MicronsPerStep.Size = new System.Drawing.Size(72, 18);
      this.MicronsPerStep.TabIndex = 16;
      this.MicronsPerStep.Text = "-";
      this.MicronsPerStep.TextAlign = System.Drawing.ContentAlignment.TopRight;
      // 
      // label6
      // 
      this.label6.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.label6.Location = new System.Drawing.Point(23, 23);
      this.label6.Name = "label6";
      this.label6.Size = new System.Drawing.Size(111, 18);
      this.label6.TabIndex = 15;
      this.label6.Text = "Microns (µm)/step:";
      this.label6.TextAlign = System.Drawing.ContentAlignment.TopRight;
      // 
      // label4
      // 
      this.label4.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.label4.Location = new System.Drawing.Point(23, 79);
      this.label4.Name = "label4";
      this.label4.Size = new System.Drawing.Size(111, 18);
      this.label4.TabIndex = 14;
      this.label4.Text = "Deadband Amount:";
      this.label4.TextAlign = System.Drawing.ContentAlignment.TopRight;
      // 
      // DeadbandAmount
      // 
      this.DeadbandAmount.Location = new System.Drawing.Point(137, 77);
      this.DeadbandAmount.Name = "DeadbandAmount";
      this.DeadbandAmount.Size = new System.Drawing.Size(77, 20);
      this.DeadbandAmount.TabIndex = 13;
      // 
      // label1
      // 
      this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.label1.Location = new System.Drawing.Point(23, 50);
      this.label1.Name = "label1";
      this.label1.Size = new System.Drawing.Size(111, 18);
      this.label1.TabIndex = 12;
      this.label1.Text = "Backlash Amount:";
      this.label1.TextAlign = System.Drawing.ContentAlignment.TopRight;
      // 
      // BacklashAmount
      // 
      this.BacklashAmount.Location = new System.Drawing.Point(137, 48);
      this.BacklashAmount.Name = "BacklashAmount";
      this.BacklashAmount.Size = new System.Drawing.Size(77, 20);
      this.BacklashAmount.TabIndex = 10;
      // 
      // DcPowerGroupBox
      // 
      this.DcPowerGroupBox.Controls.Add(this.DcPowerLabel);
      this.DcPowerGroupBox.Controls.Add(this.DcPower);
      this.DcPowerGroupBox.Location = new System.Drawing.Point(381, 228);
      this.DcPowerGroupBox.Name = "DcPowerGroupBox";
      this.DcPowerGroupBox.Size = new System.Drawing.Size(263, 53);
      this.DcPowerGroupBox.TabIndex = 61;
      this.DcPowerGroupBox.TabStop = false;
      this.DcPowerGroupBox.Text = "DC Motor Power";
      // 
      // DcPowerLabel
      // 
      this.DcPowerLabel.AutoSize = true;
      this.DcPowerLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.DcPowerLabel.Location = new System.Drawing.Point(206, 22);
      this.DcPowerLabel.Name = "DcPowerLabel";
      this.DcPowerLabel.Size = new System.Drawing.Size(10, 13);
      this.DcPowerLabel.TabIndex = 1;
      this.DcPowerLabel.Text = "-";
      // 
      // DcPower
      // 
      this.DcPower.AutoSize = false;
      this.DcPower.LargeChange = 20;
      this.DcPower.Location = new System.Drawing.Point(13, 17);
      this.DcPower.Maximum = 100;
      this.DcPower.Name = "DcPower";
      this.DcPower.Size = new System.Drawing.Size(183, 29);
      this.DcPower.TabIndex = 12;
      this.DcPower.TickFrequency = 10;
      this.DcPower.Scroll += new System.EventHandler(this.DcPower_Scroll);
      // 
      // DriverVersion
      // 
      this.DriverVersion.AutoSize = true;
      this.DriverVersion.BackColor = System.Drawing.Color.White;
      this.DriverVersion.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.DriverVersion.Location = new System.Drawing.Point(69, 13);
      this.DriverVersion.Name = "DriverVersion";
      this.DriverVersion.Size = new System.Drawing.Size(11, 15);
      this.DriverVersion.TabIndex = 64;
      this.DriverVersion.Text = "-";
      // 
      // pictureBox2
      // 
      this.pictureBox2.BackColor = System.Drawing.Color.White;
      this.pictureBox2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
      this.pictureBox2.Image = global::ASCOM.OnStep.Properties.Resources.OnStep_Logo;
      this.pictureBox2.Location = new System.Drawing.Point(67, 11);
      this.pictureBox2.Name = "pictureBox2";
      this.pictureBox2.Size = new System.Drawing.Size(273, 57);
      this.pictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
      this.pictureBox2.TabIndex = 65;
      this.pictureBox2.TabStop = false;
      // 
      // TimeoutLabel
      // 
      this.TimeoutLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.TimeoutLabel.Location = new System.Drawing.Point(350, 50);
      this.TimeoutLabel.Name = "TimeoutLabel";
      this.TimeoutLabel.Size = new System.Drawing.Size(130, 18);
      this.TimeoutLabel.TabIndex = 71;
      this.TimeoutLabel.Text = "Retry Timeout (3000ms):";
      this.TimeoutLabel.TextAlign = System.Drawing.ContentAlignment.TopRight;
      // 
      // TimeoutTrackBar
      // 
      this.TimeoutTrackBar.AutoSize = false;
      this.TimeoutTrackBar.Location = new System.Drawing.Point(477, 48);
      this.TimeoutTrackBar.Maximum = 500;
      this.TimeoutTrackBar.Minimum = 100;
      this.TimeoutTrackBar.Name = "TimeoutTrackBar";
      this.TimeoutTrackBar.Size = new System.Drawing.Size(216, 20);
      this.TimeoutTrackBar.TabIndex = 70;
      this.TimeoutTrackBar.TickFrequency = 50;
      this.TimeoutTrackBar.Value = 300;
      this.TimeoutTrackBar.ValueChanged += new System.EventHandler(this.TimeoutTrackBar_ValueChanged);
      // 
      // label14
      // 
      this.label14.AutoSize = true;
      this.label14.Location = new System.Drawing.Point(516, 19);
      this.label14.Name = "label14";
      this.label14.Size = new System.Drawing.Size(61, 13);
      this.label14.TabIndex = 69;
      this.label14.Text = "IP Address:";
      // 
      // IPAddress
      // 
      this.IPAddress.Location = new System.Drawing.Point(583, 16);
      this.IPAddress.Name = "IPAddress";
      this.IPAddress.Size = new System.Drawing.Size(107, 20);
      this.IPAddress.TabIndex = 68;
      this.IPAddress.Text = "192.168.0.1:9998";
      // 
      // RS232_Label
      // 
      this.RS232_Label.AutoSize = true;
      this.RS232_Label.Location = new System.Drawing.Point(357, 19);
      this.RS232_Label.Name = "RS232_Label";
      this.RS232_Label.Size = new System.Drawing.Size(29, 13);
      this.RS232_Label.TabIndex = 67;
      this.RS232_Label.Text = "Port:";
      // 
      // comboBoxComPort
      // 
      this.comboBoxComPort.FormattingEnabled = true;
      this.comboBoxComPort.Location = new System.Drawing.Point(392, 16);
      this.comboBoxComPort.Name = "comboBoxComPort";
      this.comboBoxComPort.Size = new System.Drawing.Size(90, 21);
      this.comboBoxComPort.TabIndex = 66;
      this.comboBoxComPort.TextChanged += new System.EventHandler(this.comboBoxComPort_TextChanged);
      // 
      // connectedDevice
      // 
      this.connectedDevice.Location = new System.Drawing.Point(152, 80);
      this.connectedDevice.Name = "connectedDevice";
      this.connectedDevice.ReadOnly = true;
      this.connectedDevice.Size = new System.Drawing.Size(152, 20);
      this.connectedDevice.TabIndex = 75;
      this.connectedDevice.Text = "None";
      this.connectedDevice.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
      // 
      // Connect_Label
      // 
      this.Connect_Label.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.Connect_Label.Location = new System.Drawing.Point(22, 83);
      this.Connect_Label.Name = "Connect_Label";
      this.Connect_Label.Size = new System.Drawing.Size(125, 18);
      this.Connect_Label.TabIndex = 74;
      this.Connect_Label.Text = "Currently connected to:";
      this.Connect_Label.TextAlign = System.Drawing.ContentAlignment.TopRight;
      // 
      // chkTrace
      // 
      this.chkTrace.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
      this.chkTrace.AutoSize = true;
      this.chkTrace.Location = new System.Drawing.Point(477, 401);
      this.chkTrace.Name = "chkTrace";
      this.chkTrace.Size = new System.Drawing.Size(69, 17);
      this.chkTrace.TabIndex = 78;
      this.chkTrace.Text = "Trace on";
      this.chkTrace.UseVisualStyleBackColor = true;
      // 
      // cmdCancel
      // 
      this.cmdCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
      this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      this.cmdCancel.Location = new System.Drawing.Point(631, 397);
      this.cmdCancel.Name = "cmdCancel";
      this.cmdCancel.Size = new System.Drawing.Size(59, 25);
      this.cmdCancel.TabIndex = 77;
      this.cmdCancel.Text = "Cancel";
      this.cmdCancel.UseVisualStyleBackColor = true;
      this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click_1);
      // 
      // cmdOK
      // 
      this.cmdOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
      this.cmdOK.Location = new System.Drawing.Point(566, 397);
      this.cmdOK.Name = "cmdOK";
      this.cmdOK.Size = new System.Drawing.Size(59, 25);
      this.cmdOK.TabIndex = 76;
      this.cmdOK.Text = "OK";
      this.cmdOK.UseVisualStyleBackColor = true;
      this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click_1);
      // 
      // startupTimer
      // 
      this.startupTimer.Interval = 500;
      this.startupTimer.Tick += new System.EventHandler(this.startupTimer_Tick);
      // 
      // refreshTimer
      // 
      this.refreshTimer.Interval = 1000;
      this.refreshTimer.Tick += new System.EventHandler(this.refreshTimer_Tick);
      // 
      // TravelGroupBox
      // 
      this.TravelGroupBox.Controls.Add(this.AtZero);
      this.TravelGroupBox.Controls.Add(this.LimitMax);
      this.TravelGroupBox.Controls.Add(this.CurrentPosition);
      this.TravelGroupBox.Controls.Add(this.LimitMin);
      this.TravelGroupBox.Controls.Add(this.HalfTravel);
      this.TravelGroupBox.Controls.Add(this.ReturnHome);
      this.TravelGroupBox.Controls.Add(this.label5);
      this.TravelGroupBox.Controls.Add(this.label3);
      this.TravelGroupBox.Controls.Add(this.label8);
      this.TravelGroupBox.Location = new System.Drawing.Point(49, 115);
      this.TravelGroupBox.Name = "TravelGroupBox";
      this.TravelGroupBox.Size = new System.Drawing.Size(292, 166);
      this.TravelGroupBox.TabIndex = 79;
      this.TravelGroupBox.TabStop = false;
      this.TravelGroupBox.Text = "Travel (in steps)";
      // 
      // AtZero
      // 
      this.AtZero.Location = new System.Drawing.Point(49, 49);
      this.AtZero.Name = "AtZero";
      this.AtZero.Size = new System.Drawing.Size(63, 23);
      this.AtZero.TabIndex = 72;
      this.AtZero.Text = "At Zero";
      this.AtZero.UseVisualStyleBackColor = true;
      this.AtZero.Click += new System.EventHandler(this.AtZero_Click);
      // 
      // LimitMax
      // 
      this.LimitMax.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.LimitMax.Location = new System.Drawing.Point(143, 136);
      this.LimitMax.Name = "LimitMax";
      this.LimitMax.Size = new System.Drawing.Size(90, 18);
      this.LimitMax.TabIndex = 71;
      this.LimitMax.Text = "-";
      this.LimitMax.TextAlign = System.Drawing.ContentAlignment.TopRight;
      // 
      // CurrentPosition
      // 
      this.CurrentPosition.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.CurrentPosition.Location = new System.Drawing.Point(143, 110);
      this.CurrentPosition.Name = "CurrentPosition";
      this.CurrentPosition.Size = new System.Drawing.Size(90, 18);
      this.CurrentPosition.TabIndex = 70;
      this.CurrentPosition.Text = "-";
      this.CurrentPosition.TextAlign = System.Drawing.ContentAlignment.TopRight;
      // 
      // LimitMin
      // 
      this.LimitMin.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.LimitMin.Location = new System.Drawing.Point(143, 84);
      this.LimitMin.Name = "LimitMin";
      this.LimitMin.Size = new System.Drawing.Size(90, 18);
      this.LimitMin.TabIndex = 69;
      this.LimitMin.Text = "-";
      this.LimitMin.TextAlign = System.Drawing.ContentAlignment.TopRight;
      // 
      // HalfTravel
      // 
      this.HalfTravel.Location = new System.Drawing.Point(117, 49);
      this.HalfTravel.Name = "HalfTravel";
      this.HalfTravel.Size = new System.Drawing.Size(120, 23);
      this.HalfTravel.TabIndex = 62;
      this.HalfTravel.Text = "At Home (Half-Travel)";
      this.HalfTravel.UseVisualStyleBackColor = true;
      this.HalfTravel.Click += new System.EventHandler(this.HalfTravel_Click);
      // 
      // ReturnHome
      // 
      this.ReturnHome.Location = new System.Drawing.Point(49, 20);
      this.ReturnHome.Name = "ReturnHome";
      this.ReturnHome.Size = new System.Drawing.Size(188, 23);
      this.ReturnHome.TabIndex = 61;
      this.ReturnHome.Text = "Return Home";
      this.ReturnHome.UseVisualStyleBackColor = true;
      this.ReturnHome.Click += new System.EventHandler(this.ReturnHome_Click);
      // 
      // label5
      // 
      this.label5.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.label5.Location = new System.Drawing.Point(34, 110);
      this.label5.Name = "label5";
      this.label5.Size = new System.Drawing.Size(102, 18);
      this.label5.TabIndex = 67;
      this.label5.Text = "Current position:";
      this.label5.TextAlign = System.Drawing.ContentAlignment.TopRight;
      // 
      // label3
      // 
      this.label3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.label3.Location = new System.Drawing.Point(35, 136);
      this.label3.Name = "label3";
      this.label3.Size = new System.Drawing.Size(102, 18);
      this.label3.TabIndex = 68;
      this.label3.Text = "Maximum position:";
      this.label3.TextAlign = System.Drawing.ContentAlignment.TopRight;
      // 
      // label8
      // 
      this.label8.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.label8.Location = new System.Drawing.Point(35, 84);
      this.label8.Name = "label8";
      this.label8.Size = new System.Drawing.Size(102, 18);
      this.label8.TabIndex = 66;
      this.label8.Text = "Minimum position:";
      this.label8.TextAlign = System.Drawing.ContentAlignment.TopRight;
      // 
      // DefaultFocuser
      // 
      this.DefaultFocuser.AutoSize = true;
      this.DefaultFocuser.Checked = true;
      this.DefaultFocuser.Location = new System.Drawing.Point(31, 16);
      this.DefaultFocuser.Name = "DefaultFocuser";
      this.DefaultFocuser.Size = new System.Drawing.Size(71, 17);
      this.DefaultFocuser.TabIndex = 81;
      this.DefaultFocuser.TabStop = true;
      this.DefaultFocuser.Text = "Default (-)";
      this.DefaultFocuser.UseVisualStyleBackColor = true;
      this.DefaultFocuser.CheckedChanged += new System.EventHandler(this.DefaultFocuser_CheckedChanged);
      // 
      // AlwaysFocuser1
      // 
      this.AlwaysFocuser1.AutoSize = true;
      this.AlwaysFocuser1.Location = new System.Drawing.Point(170, 16);
      this.AlwaysFocuser1.Name = "AlwaysFocuser1";
      this.AlwaysFocuser1.Size = new System.Drawing.Size(31, 17);
      this.AlwaysFocuser1.TabIndex = 82;
      this.AlwaysFocuser1.Text = "1";
      this.AlwaysFocuser1.UseVisualStyleBackColor = true;
      this.AlwaysFocuser1.CheckedChanged += new System.EventHandler(this.AlwaysFocuser1_CheckedChanged);
      // 
      // FocuserSelectGroupBox
      // 
      this.FocuserSelectGroupBox.Controls.Add(this.AlwaysFocuser6);
      this.FocuserSelectGroupBox.Controls.Add(this.AlwaysFocuser5);
      this.FocuserSelectGroupBox.Controls.Add(this.AlwaysFocuser4);
      this.FocuserSelectGroupBox.Controls.Add(this.AlwaysFocuser3);
      this.FocuserSelectGroupBox.Controls.Add(this.label2);
      this.FocuserSelectGroupBox.Controls.Add(this.AlwaysFocuser2);
      this.FocuserSelectGroupBox.Controls.Add(this.DefaultFocuser);
      this.FocuserSelectGroupBox.Controls.Add(this.AlwaysFocuser1);
      this.FocuserSelectGroupBox.Location = new System.Drawing.Point(49, 376);
      this.FocuserSelectGroupBox.Name = "FocuserSelectGroupBox";
      this.FocuserSelectGroupBox.Size = new System.Drawing.Size(405, 42);
      this.FocuserSelectGroupBox.TabIndex = 84;
      this.FocuserSelectGroupBox.TabStop = false;
      this.FocuserSelectGroupBox.Text = "Focuser selection";
      // 
      // AlwaysFocuser6
      // 
      this.AlwaysFocuser6.AutoSize = true;
      this.AlwaysFocuser6.Location = new System.Drawing.Point(352, 16);
      this.AlwaysFocuser6.Name = "AlwaysFocuser6";
      this.AlwaysFocuser6.Size = new System.Drawing.Size(31, 17);
      this.AlwaysFocuser6.TabIndex = 89;
      this.AlwaysFocuser6.Text = "6";
      this.AlwaysFocuser6.UseVisualStyleBackColor = true;
      this.AlwaysFocuser6.CheckedChanged += new System.EventHandler(this.AlwaysFocuser6_CheckedChanged);
      // 
      // AlwaysFocuser5
      // 
      this.AlwaysFocuser5.AutoSize = true;
      this.AlwaysFocuser5.Location = new System.Drawing.Point(316, 16);
      this.AlwaysFocuser5.Name = "AlwaysFocuser5";
      this.AlwaysFocuser5.Size = new System.Drawing.Size(31, 17);
      this.AlwaysFocuser5.TabIndex = 88;
      this.AlwaysFocuser5.Text = "5";
      this.AlwaysFocuser5.UseVisualStyleBackColor = true;
      this.AlwaysFocuser5.CheckedChanged += new System.EventHandler(this.AlwaysFocuser5_CheckedChanged);
      // 
      // AlwaysFocuser4
      // 
      this.AlwaysFocuser4.AutoSize = true;
      this.AlwaysFocuser4.Location = new System.Drawing.Point(279, 16);
      this.AlwaysFocuser4.Name = "AlwaysFocuser4";
      this.AlwaysFocuser4.Size = new System.Drawing.Size(31, 17);
      this.AlwaysFocuser4.TabIndex = 87;
      this.AlwaysFocuser4.Text = "4";
      this.AlwaysFocuser4.UseVisualStyleBackColor = true;
      this.AlwaysFocuser4.CheckedChanged += new System.EventHandler(this.AlwaysFocuser4_CheckedChanged);
      // 
      // AlwaysFocuser3
      // 
      this.AlwaysFocuser3.AutoSize = true;
      this.AlwaysFocuser3.Location = new System.Drawing.Point(244, 16);
      this.AlwaysFocuser3.Name = "AlwaysFocuser3";
      this.AlwaysFocuser3.Size = new System.Drawing.Size(31, 17);
      this.AlwaysFocuser3.TabIndex = 86;
      this.AlwaysFocuser3.Text = "3";
      this.AlwaysFocuser3.UseVisualStyleBackColor = true;
      this.AlwaysFocuser3.CheckedChanged += new System.EventHandler(this.AlwaysFocuser3_CheckedChanged);
      // 
      // label2
      // 
      this.label2.AutoSize = true;
      this.label2.Location = new System.Drawing.Point(116, 18);
      this.label2.Name = "label2";
      this.label2.Size = new System.Drawing.Size(48, 13);
      this.label2.TabIndex = 85;
      this.label2.Text = "Focuser:";
      // 
      // AlwaysFocuser2
      // 
      this.AlwaysFocuser2.AutoSize = true;
      this.AlwaysFocuser2.Location = new System.Drawing.Point(207, 16);
      this.AlwaysFocuser2.Name = "AlwaysFocuser2";
      this.AlwaysFocuser2.Size = new System.Drawing.Size(31, 17);
      this.AlwaysFocuser2.TabIndex = 84;
      this.AlwaysFocuser2.Text = "2";
      this.AlwaysFocuser2.UseVisualStyleBackColor = true;
      this.AlwaysFocuser2.CheckedChanged += new System.EventHandler(this.AlwaysFocuser2_CheckedChanged);
      // 
      // ChecksumCheckBox
      // 
      this.ChecksumCheckBox.AutoSize = true;
      this.ChecksumCheckBox.Location = new System.Drawing.Point(530, 83);
      this.ChecksumCheckBox.Name = "ChecksumCheckBox";
      this.ChecksumCheckBox.Size = new System.Drawing.Size(163, 17);
      this.ChecksumCheckBox.TabIndex = 73;
      this.ChecksumCheckBox.Text = "Use Error Correction Protocol";
      this.ChecksumCheckBox.UseVisualStyleBackColor = true;
      // 
      // EnableDTRcheckBox
      // 
      this.EnableDTRcheckBox.AutoSize = true;
      this.EnableDTRcheckBox.Checked = true;
      this.EnableDTRcheckBox.CheckState = System.Windows.Forms.CheckState.Checked;
      this.EnableDTRcheckBox.Location = new System.Drawing.Point(338, 83);
      this.EnableDTRcheckBox.Name = "EnableDTRcheckBox";
      this.EnableDTRcheckBox.Size = new System.Drawing.Size(172, 17);
      this.EnableDTRcheckBox.TabIndex = 72;
      this.EnableDTRcheckBox.Text = "Enable Serial Port DTR Control";
      this.EnableDTRcheckBox.UseVisualStyleBackColor = true;
      this.EnableDTRcheckBox.CheckedChanged += new System.EventHandler(this.EnableDTRcheckBox_CheckedChanged);
      // 
      // SetupDialogForm
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.ClientSize = new System.Drawing.Size(702, 431);
      this.Controls.Add(this.FocuserSelectGroupBox);
      this.Controls.Add(this.TravelGroupBox);
      this.Controls.Add(this.chkTrace);
      this.Controls.Add(this.cmdCancel);
      this.Controls.Add(this.cmdOK);
      this.Controls.Add(this.connectedDevice);
      this.Controls.Add(this.Connect_Label);
      this.Controls.Add(this.ChecksumCheckBox);
      this.Controls.Add(this.EnableDTRcheckBox);
      this.Controls.Add(this.TimeoutLabel);
      this.Controls.Add(this.TimeoutTrackBar);
      this.Controls.Add(this.label14);
      this.Controls.Add(this.IPAddress);
      this.Controls.Add(this.RS232_Label);
      this.Controls.Add(this.comboBoxComPort);
      this.Controls.Add(this.DriverVersion);
      this.Controls.Add(this.TcfGroupBox);
      this.Controls.Add(this.MotionGroupBox);
      this.Controls.Add(this.DcPowerGroupBox);
      this.Controls.Add(this.picASCOM);
      this.Controls.Add(this.pictureBox2);
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.Name = "SetupDialogForm";
      this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
      this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
      this.Text = "OnStep Focuser Setup";
      this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.SetupDialogForm_FormClosing);
      this.Shown += new System.EventHandler(this.SetupDialogForm_Shown);
      ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).EndInit();
      this.TcfGroupBox.ResumeLayout(false);
      this.TcfGroupBox.PerformLayout();
      this.MotionGroupBox.ResumeLayout(false);
      this.MotionGroupBox.PerformLayout();
      this.DcPowerGroupBox.ResumeLayout(false);
      this.DcPowerGroupBox.PerformLayout();
      ((System.ComponentModel.ISupportInitialize)(this.DcPower)).EndInit();
      ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).EndInit();
      ((System.ComponentModel.ISupportInitialize)(this.TimeoutTrackBar)).EndInit();
      this.TravelGroupBox.ResumeLayout(false);
      this.FocuserSelectGroupBox.ResumeLayout(false);
      this.FocuserSelectGroupBox.PerformLayout();
      this.ResumeLayout(false);
      this.PerformLayout();
    }
  }
}
