namespace ASCOM.ZALDETIACamera2
{
    partial class SetupDialogForm
    {
        private System.ComponentModel.IContainer components;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SetupDialogForm));
            this.cmdOK = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.label_gain = new System.Windows.Forms.Label();
            this.pictureGARRINIX = new System.Windows.Forms.PictureBox();
            this.labelValGain = new System.Windows.Forms.Label();
            this.comboBox_Cameras = new System.Windows.Forms.ComboBox();
            this.label_cameras = new System.Windows.Forms.Label();
            this.comboBox_ImageType = new System.Windows.Forms.ComboBox();
            this.label_imgType = new System.Windows.Forms.Label();
            this.comboBox_Ctrl = new System.Windows.Forms.ComboBox();
            this.trackBar_Ctrl = new System.Windows.Forms.TrackBar();
            this.labelVal_Ctrl = new System.Windows.Forms.Label();
            this.labelValOffset = new System.Windows.Forms.Label();
            this.label_offset = new System.Windows.Forms.Label();
            this.trackBarOffset = new System.Windows.Forms.TrackBar();
            this.label_USBHost = new System.Windows.Forms.Label();
            this.comboBox_PreSetting = new System.Windows.Forms.ComboBox();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.labelValLED = new System.Windows.Forms.Label();
            this.labelValFanSpeed = new System.Windows.Forms.Label();
            this.label_LED = new System.Windows.Forms.Label();
            this.checkBox_AntiDewAndCoolerLinkage = new System.Windows.Forms.CheckBox();
            this.button_presetting_more = new System.Windows.Forms.Button();
            this.label_bayerPattern = new System.Windows.Forms.Label();
            this.checkBox_monoBin = new System.Windows.Forms.CheckBox();
            this.label_T = new System.Windows.Forms.Label();
            this.label_C = new System.Windows.Forms.Label();
            this.button_cameraID = new System.Windows.Forms.Button();
            this.label_predefined_settings = new System.Windows.Forms.Label();
            this.checkBox_advance = new System.Windows.Forms.CheckBox();
            this.comboBox_antiDew = new System.Windows.Forms.ComboBox();
            this.label_antiDew = new System.Windows.Forms.Label();
            this.trackBar_FanSpeed = new System.Windows.Forms.TrackBar();
            this.trackBar_LED = new System.Windows.Forms.TrackBar();
            this.label_FanSpeed = new System.Windows.Forms.Label();
            this.label_USBLimit = new System.Windows.Forms.Label();
            this.checkBoxFanHalfSpeed = new System.Windows.Forms.CheckBox();
            this.checkBoxTurnLED = new System.Windows.Forms.CheckBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.btnDelLog = new System.Windows.Forms.Button();
            this.btnOpenLog = new System.Windows.Forms.Button();
            this.lbLog = new System.Windows.Forms.Label();
            this.text_tips = new System.Windows.Forms.TextBox();
            this.trackBarGain = new MB.Controls.ColorSlider();
            ((System.ComponentModel.ISupportInitialize)(this.pictureGARRINIX)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar_Ctrl)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.trackBarOffset)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar_FanSpeed)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar_LED)).BeginInit();
            this.groupBox1.SuspendLayout();
            this.SuspendLayout();
            // 
            // cmdOK
            // 
            this.cmdOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.Location = new System.Drawing.Point(259, 391);
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Size = new System.Drawing.Size(59, 22);
            this.cmdOK.TabIndex = 0;
            this.cmdOK.Text = "OK";
            this.cmdOK.UseVisualStyleBackColor = true;
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.Location = new System.Drawing.Point(322, 390);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(59, 23);
            this.cmdCancel.TabIndex = 1;
            this.cmdCancel.Text = "Cancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
            // 
            // label_gain
            // 
            this.label_gain.AutoSize = true;
            this.label_gain.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label_gain.Location = new System.Drawing.Point(27, 181);
            this.label_gain.Name = "label_gain";
            this.label_gain.Size = new System.Drawing.Size(40, 16);
            this.label_gain.TabIndex = 6;
            this.label_gain.Text = "Gain";
            this.label_gain.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // pictureGARRINIX
            // 
            this.pictureGARRINIX.Cursor = System.Windows.Forms.Cursors.Hand;
            this.pictureGARRINIX.Image = ((System.Drawing.Image)(resources.GetObject("pictureGARRINIX.Image")));
            this.pictureGARRINIX.Location = new System.Drawing.Point(4, 7);
            this.pictureGARRINIX.Name = "pictureGARRINIX";
            this.pictureGARRINIX.Size = new System.Drawing.Size(125, 90);
            this.pictureGARRINIX.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pictureGARRINIX.TabIndex = 7;
            this.pictureGARRINIX.TabStop = false;
            this.pictureGARRINIX.Click += new System.EventHandler(this.pictureBox1_Click);
            // 
            // labelValGain
            // 
            this.labelValGain.AutoSize = true;
            this.labelValGain.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.labelValGain.ForeColor = System.Drawing.Color.Black;
            this.labelValGain.Location = new System.Drawing.Point(337, 180);
            this.labelValGain.Name = "labelValGain";
            this.labelValGain.Size = new System.Drawing.Size(24, 16);
            this.labelValGain.TabIndex = 8;
            this.labelValGain.Text = "50";
            // 
            // comboBox_Cameras
            // 
            this.comboBox_Cameras.FormattingEnabled = true;
            this.comboBox_Cameras.Location = new System.Drawing.Point(143, 25);
            this.comboBox_Cameras.Margin = new System.Windows.Forms.Padding(2);
            this.comboBox_Cameras.Name = "comboBox_Cameras";
            this.comboBox_Cameras.Size = new System.Drawing.Size(155, 20);
            this.comboBox_Cameras.TabIndex = 11;
            this.comboBox_Cameras.SelectedValueChanged += new System.EventHandler(this.comboBox_Cameras_SelectedValueChanged);
            // 
            // label_cameras
            // 
            this.label_cameras.AutoSize = true;
            this.label_cameras.Location = new System.Drawing.Point(141, 4);
            this.label_cameras.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label_cameras.Name = "label_cameras";
            this.label_cameras.Size = new System.Drawing.Size(107, 12);
            this.label_cameras.TabIndex = 12;
            this.label_cameras.Text = "Connected Cameras";
            // 
            // comboBox_ImageType
            // 
            this.comboBox_ImageType.FormattingEnabled = true;
            this.comboBox_ImageType.Location = new System.Drawing.Point(208, 51);
            this.comboBox_ImageType.Name = "comboBox_ImageType";
            this.comboBox_ImageType.Size = new System.Drawing.Size(62, 20);
            this.comboBox_ImageType.TabIndex = 20;
            this.comboBox_ImageType.SelectedIndexChanged += new System.EventHandler(this.comboBox_ImageType_SelectedValueChanged);
            // 
            // label_imgType
            // 
            this.label_imgType.AutoSize = true;
            this.label_imgType.Location = new System.Drawing.Point(140, 55);
            this.label_imgType.Name = "label_imgType";
            this.label_imgType.Size = new System.Drawing.Size(65, 12);
            this.label_imgType.TabIndex = 21;
            this.label_imgType.Text = "Image Type";
            // 
            // comboBox_Ctrl
            // 
            this.comboBox_Ctrl.FormattingEnabled = true;
            this.comboBox_Ctrl.Location = new System.Drawing.Point(15, 243);
            this.comboBox_Ctrl.Name = "comboBox_Ctrl";
            this.comboBox_Ctrl.Size = new System.Drawing.Size(90, 20);
            this.comboBox_Ctrl.TabIndex = 29;
            this.comboBox_Ctrl.Visible = false;
            this.comboBox_Ctrl.SelectedIndexChanged += new System.EventHandler(this.comboBox_Ctrl_SelectedIndexChanged);
            // 
            // trackBar_Ctrl
            // 
            this.trackBar_Ctrl.Location = new System.Drawing.Point(109, 243);
            this.trackBar_Ctrl.Name = "trackBar_Ctrl";
            this.trackBar_Ctrl.Size = new System.Drawing.Size(221, 45);
            this.trackBar_Ctrl.TabIndex = 35;
            this.trackBar_Ctrl.TickFrequency = 10;
            this.trackBar_Ctrl.Scroll += new System.EventHandler(this.trackBar_Ctrl_Scroll);
            // 
            // labelVal_Ctrl
            // 
            this.labelVal_Ctrl.AutoSize = true;
            this.labelVal_Ctrl.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.labelVal_Ctrl.ForeColor = System.Drawing.Color.Black;
            this.labelVal_Ctrl.Location = new System.Drawing.Point(337, 244);
            this.labelVal_Ctrl.Name = "labelVal_Ctrl";
            this.labelVal_Ctrl.Size = new System.Drawing.Size(32, 16);
            this.labelVal_Ctrl.TabIndex = 31;
            this.labelVal_Ctrl.Text = "150";
            // 
            // labelValOffset
            // 
            this.labelValOffset.AutoSize = true;
            this.labelValOffset.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.labelValOffset.ForeColor = System.Drawing.Color.Black;
            this.labelValOffset.Location = new System.Drawing.Point(337, 210);
            this.labelValOffset.Name = "labelValOffset";
            this.labelValOffset.Size = new System.Drawing.Size(24, 16);
            this.labelValOffset.TabIndex = 33;
            this.labelValOffset.Text = "50";
            // 
            // label_offset
            // 
            this.label_offset.AutoSize = true;
            this.label_offset.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label_offset.Location = new System.Drawing.Point(27, 212);
            this.label_offset.Name = "label_offset";
            this.label_offset.Size = new System.Drawing.Size(56, 16);
            this.label_offset.TabIndex = 32;
            this.label_offset.Text = "Offset";
            this.label_offset.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // trackBarOffset
            // 
            this.trackBarOffset.Location = new System.Drawing.Point(110, 209);
            this.trackBarOffset.Name = "trackBarOffset";
            this.trackBarOffset.Size = new System.Drawing.Size(221, 45);
            this.trackBarOffset.TabIndex = 34;
            this.trackBarOffset.TickFrequency = 10;
            this.trackBarOffset.Scroll += new System.EventHandler(this.trackBarOffset_Scroll);
            // 
            // label_USBHost
            // 
            this.label_USBHost.AutoSize = true;
            this.label_USBHost.Location = new System.Drawing.Point(256, 4);
            this.label_USBHost.Name = "label_USBHost";
            this.label_USBHost.Size = new System.Drawing.Size(53, 12);
            this.label_USBHost.TabIndex = 38;
            this.label_USBHost.Text = "via USB3";
            // 
            // comboBox_PreSetting
            // 
            this.comboBox_PreSetting.FormattingEnabled = true;
            this.comboBox_PreSetting.Location = new System.Drawing.Point(95, 119);
            this.comboBox_PreSetting.Name = "comboBox_PreSetting";
            this.comboBox_PreSetting.Size = new System.Drawing.Size(147, 20);
            this.comboBox_PreSetting.TabIndex = 40;
            this.comboBox_PreSetting.SelectedIndexChanged += new System.EventHandler(this.comboBox_PreSetting_SelectedIndexChanged);
            // 
            // labelValLED
            // 
            this.labelValLED.AutoSize = true;
            this.labelValLED.Font = new System.Drawing.Font("宋体", 12F);
            this.labelValLED.Location = new System.Drawing.Point(337, 325);
            this.labelValLED.Name = "labelValLED";
            this.labelValLED.Size = new System.Drawing.Size(24, 16);
            this.labelValLED.TabIndex = 50;
            this.labelValLED.Text = "50";
            // 
            // labelValFanSpeed
            // 
            this.labelValFanSpeed.AutoSize = true;
            this.labelValFanSpeed.Font = new System.Drawing.Font("宋体", 12F);
            this.labelValFanSpeed.Location = new System.Drawing.Point(337, 281);
            this.labelValFanSpeed.Name = "labelValFanSpeed";
            this.labelValFanSpeed.Size = new System.Drawing.Size(24, 16);
            this.labelValFanSpeed.TabIndex = 38;
            this.labelValFanSpeed.Text = "50";
            // 
            // label_LED
            // 
            this.label_LED.AutoSize = true;
            this.label_LED.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label_LED.Location = new System.Drawing.Point(27, 321);
            this.label_LED.Name = "label_LED";
            this.label_LED.Size = new System.Drawing.Size(32, 16);
            this.label_LED.TabIndex = 34;
            this.label_LED.Text = "LED";
            this.label_LED.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // checkBox_AntiDewAndCoolerLinkage
            // 
            this.checkBox_AntiDewAndCoolerLinkage.AutoSize = true;
            this.checkBox_AntiDewAndCoolerLinkage.Location = new System.Drawing.Point(30, 289);
            this.checkBox_AntiDewAndCoolerLinkage.Name = "checkBox_AntiDewAndCoolerLinkage";
            this.checkBox_AntiDewAndCoolerLinkage.Size = new System.Drawing.Size(186, 16);
            this.checkBox_AntiDewAndCoolerLinkage.TabIndex = 0;
            this.checkBox_AntiDewAndCoolerLinkage.Text = "Anti-Dew and Cooler linkage";
            this.checkBox_AntiDewAndCoolerLinkage.UseVisualStyleBackColor = true;
            this.checkBox_AntiDewAndCoolerLinkage.CheckedChanged += new System.EventHandler(this.checkBox_AntiDewAndCoolerLinkage_CheckedChanged);
            // 
            // button_presetting_more
            // 
            this.button_presetting_more.Location = new System.Drawing.Point(246, 118);
            this.button_presetting_more.Name = "button_presetting_more";
            this.button_presetting_more.Size = new System.Drawing.Size(44, 23);
            this.button_presetting_more.TabIndex = 0;
            this.button_presetting_more.Text = "Edit";
            this.button_presetting_more.UseVisualStyleBackColor = true;
            this.button_presetting_more.Click += new System.EventHandler(this.button_presetting_more_Click);
            // 
            // label_bayerPattern
            // 
            this.label_bayerPattern.AutoSize = true;
            this.label_bayerPattern.Location = new System.Drawing.Point(140, 80);
            this.label_bayerPattern.Name = "label_bayerPattern";
            this.label_bayerPattern.Size = new System.Drawing.Size(83, 12);
            this.label_bayerPattern.TabIndex = 45;
            this.label_bayerPattern.Text = "BayerPattern:";
            // 
            // checkBox_monoBin
            // 
            this.checkBox_monoBin.AutoSize = true;
            this.checkBox_monoBin.Location = new System.Drawing.Point(266, 79);
            this.checkBox_monoBin.Name = "checkBox_monoBin";
            this.checkBox_monoBin.Size = new System.Drawing.Size(66, 16);
            this.checkBox_monoBin.TabIndex = 46;
            this.checkBox_monoBin.Text = "MonoBin";
            this.checkBox_monoBin.UseVisualStyleBackColor = true;
            this.checkBox_monoBin.CheckedChanged += new System.EventHandler(this.checkBox_monoBin_CheckedChanged);
            // 
            // label_T
            // 
            this.label_T.AutoSize = true;
            this.label_T.Location = new System.Drawing.Point(314, 4);
            this.label_T.Name = "label_T";
            this.label_T.Size = new System.Drawing.Size(41, 12);
            this.label_T.TabIndex = 48;
            this.label_T.Text = "T:30.2";
            // 
            // label_C
            // 
            this.label_C.AutoSize = true;
            this.label_C.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.999999F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label_C.Location = new System.Drawing.Point(358, 2);
            this.label_C.Name = "label_C";
            this.label_C.Size = new System.Drawing.Size(20, 15);
            this.label_C.TabIndex = 50;
            this.label_C.Text = "°C";
            // 
            // button_cameraID
            // 
            this.button_cameraID.Location = new System.Drawing.Point(306, 23);
            this.button_cameraID.Name = "button_cameraID";
            this.button_cameraID.Size = new System.Drawing.Size(39, 23);
            this.button_cameraID.TabIndex = 53;
            this.button_cameraID.Text = "Edit";
            this.button_cameraID.UseVisualStyleBackColor = true;
            this.button_cameraID.Click += new System.EventHandler(this.button_cameraID_Click);
            // 
            // label_predefined_settings
            // 
            this.label_predefined_settings.AutoSize = true;
            this.label_predefined_settings.Location = new System.Drawing.Point(15, 123);
            this.label_predefined_settings.Name = "label_predefined_settings";
            this.label_predefined_settings.Size = new System.Drawing.Size(41, 12);
            this.label_predefined_settings.TabIndex = 54;
            this.label_predefined_settings.Text = "Preset";
            // 
            // checkBox_advance
            // 
            this.checkBox_advance.AutoSize = true;
            this.checkBox_advance.Location = new System.Drawing.Point(303, 122);
            this.checkBox_advance.Name = "checkBox_advance";
            this.checkBox_advance.Size = new System.Drawing.Size(72, 16);
            this.checkBox_advance.TabIndex = 55;
            this.checkBox_advance.Text = "Advanced";
            this.checkBox_advance.UseVisualStyleBackColor = true;
            this.checkBox_advance.CheckedChanged += new System.EventHandler(this.checkBox_advance_CheckedChanged);
            // 
            // comboBox_antiDew
            // 
            this.comboBox_antiDew.FormattingEnabled = true;
            this.comboBox_antiDew.Location = new System.Drawing.Point(336, 51);
            this.comboBox_antiDew.Name = "comboBox_antiDew";
            this.comboBox_antiDew.Size = new System.Drawing.Size(50, 20);
            this.comboBox_antiDew.TabIndex = 56;
            this.comboBox_antiDew.SelectedIndexChanged += new System.EventHandler(this.comboBox_antiDew_SelectedIndexChanged);
            // 
            // label_antiDew
            // 
            this.label_antiDew.AutoSize = true;
            this.label_antiDew.Location = new System.Drawing.Point(279, 55);
            this.label_antiDew.Name = "label_antiDew";
            this.label_antiDew.Size = new System.Drawing.Size(53, 12);
            this.label_antiDew.TabIndex = 57;
            this.label_antiDew.Text = "Anti-Dew";
            // 
            // trackBar_FanSpeed
            // 
            this.trackBar_FanSpeed.Location = new System.Drawing.Point(109, 281);
            this.trackBar_FanSpeed.Name = "trackBar_FanSpeed";
            this.trackBar_FanSpeed.Size = new System.Drawing.Size(221, 45);
            this.trackBar_FanSpeed.TabIndex = 58;
            this.trackBar_FanSpeed.TickFrequency = 10;
            this.trackBar_FanSpeed.Scroll += new System.EventHandler(this.trackBar_FanSpeed_Scroll);
            // 
            // trackBar_LED
            // 
            this.trackBar_LED.Location = new System.Drawing.Point(109, 300);
            this.trackBar_LED.Name = "trackBar_LED";
            this.trackBar_LED.Size = new System.Drawing.Size(221, 45);
            this.trackBar_LED.TabIndex = 59;
            this.trackBar_LED.TickFrequency = 10;
            this.trackBar_LED.Scroll += new System.EventHandler(this.trackBar_LED_Scroll);
            // 
            // label_FanSpeed
            // 
            this.label_FanSpeed.AutoSize = true;
            this.label_FanSpeed.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label_FanSpeed.Location = new System.Drawing.Point(27, 286);
            this.label_FanSpeed.Name = "label_FanSpeed";
            this.label_FanSpeed.Size = new System.Drawing.Size(72, 16);
            this.label_FanSpeed.TabIndex = 33;
            this.label_FanSpeed.Text = "FanSpeed";
            this.label_FanSpeed.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label_USBLimit
            // 
            this.label_USBLimit.AutoSize = true;
            this.label_USBLimit.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label_USBLimit.Location = new System.Drawing.Point(18, 96);
            this.label_USBLimit.Name = "label_USBLimit";
            this.label_USBLimit.Size = new System.Drawing.Size(80, 16);
            this.label_USBLimit.TabIndex = 51;
            this.label_USBLimit.Text = "USB Limit";
            this.label_USBLimit.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // checkBoxFanHalfSpeed
            // 
            this.checkBoxFanHalfSpeed.AutoSize = true;
            this.checkBoxFanHalfSpeed.Location = new System.Drawing.Point(30, 319);
            this.checkBoxFanHalfSpeed.Name = "checkBoxFanHalfSpeed";
            this.checkBoxFanHalfSpeed.Size = new System.Drawing.Size(108, 16);
            this.checkBoxFanHalfSpeed.TabIndex = 52;
            this.checkBoxFanHalfSpeed.Text = "Fan Half Speed";
            this.checkBoxFanHalfSpeed.UseVisualStyleBackColor = true;
            this.checkBoxFanHalfSpeed.CheckedChanged += new System.EventHandler(this.checkBoxFanHalfSpeed_CheckedChanged);
            // 
            // checkBoxTurnLED
            // 
            this.checkBoxTurnLED.AutoSize = true;
            this.checkBoxTurnLED.Location = new System.Drawing.Point(161, 319);
            this.checkBoxTurnLED.Name = "checkBoxTurnLED";
            this.checkBoxTurnLED.Size = new System.Drawing.Size(96, 16);
            this.checkBoxTurnLED.TabIndex = 54;
            this.checkBoxTurnLED.Text = "Turn Off LED";
            this.checkBoxTurnLED.UseVisualStyleBackColor = true;
            this.checkBoxTurnLED.CheckedChanged += new System.EventHandler(this.checkBoxTurnLED_CheckedChanged);
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.label_USBLimit);
            this.groupBox1.Location = new System.Drawing.Point(9, 151);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(373, 226);
            this.groupBox1.TabIndex = 43;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Camera Setting";
            // 
            // btnDelLog
            // 
            this.btnDelLog.Location = new System.Drawing.Point(159, 341);
            this.btnDelLog.Name = "btnDelLog";
            this.btnDelLog.Size = new System.Drawing.Size(75, 23);
            this.btnDelLog.TabIndex = 54;
            this.btnDelLog.Text = "Delete Log";
            this.btnDelLog.UseVisualStyleBackColor = true;
            this.btnDelLog.Click += new System.EventHandler(this.btnDelLog_Click);
            // 
            // btnOpenLog
            // 
            this.btnOpenLog.Location = new System.Drawing.Point(64, 341);
            this.btnOpenLog.Name = "btnOpenLog";
            this.btnOpenLog.Size = new System.Drawing.Size(75, 23);
            this.btnOpenLog.TabIndex = 53;
            this.btnOpenLog.Text = "Open Log";
            this.btnOpenLog.UseVisualStyleBackColor = true;
            this.btnOpenLog.Click += new System.EventHandler(this.btnOpenLog_Click);
            // 
            // lbLog
            // 
            this.lbLog.AutoSize = true;
            this.lbLog.Location = new System.Drawing.Point(31, 345);
            this.lbLog.Name = "lbLog";
            this.lbLog.Size = new System.Drawing.Size(23, 12);
            this.lbLog.TabIndex = 52;
            this.lbLog.Text = "Log";
            // 
            // text_tips
            // 
            this.text_tips.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.text_tips.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.text_tips.ForeColor = System.Drawing.Color.Red;
            this.text_tips.Location = new System.Drawing.Point(11, 383);
            this.text_tips.Multiline = true;
            this.text_tips.Name = "text_tips";
            this.text_tips.ReadOnly = true;
            this.text_tips.ScrollBars = System.Windows.Forms.ScrollBars.Horizontal;
            this.text_tips.Size = new System.Drawing.Size(210, 34);
            this.text_tips.TabIndex = 51;
            this.text_tips.Text = "Tip";
            // 
            // trackBarGain
            // 
            this.trackBarGain.BackColor = System.Drawing.Color.Transparent;
            this.trackBarGain.BarInnerColor = System.Drawing.Color.LightGray;
            this.trackBarGain.BarOuterColor = System.Drawing.Color.Gainsboro;
            this.trackBarGain.BarPenColor = System.Drawing.Color.Transparent;
            this.trackBarGain.BorderRoundRectSize = new System.Drawing.Size(8, 8);
            this.trackBarGain.LargeChange = ((uint)(5u));
            this.trackBarGain.Location = new System.Drawing.Point(118, 174);
            this.trackBarGain.Name = "trackBarGain";
            this.trackBarGain.Size = new System.Drawing.Size(200, 30);
            this.trackBarGain.SmallChange = ((uint)(1u));
            this.trackBarGain.TabIndex = 52;
            this.trackBarGain.Text = "colorSlider1";
            this.trackBarGain.ThumbRoundRectSize = new System.Drawing.Size(8, 8);
            this.trackBarGain.ThumbSize = 10;
            this.trackBarGain.Scroll += new System.Windows.Forms.ScrollEventHandler(this.trackBarGain_Scroll);
            // 
            // SetupDialogForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(393, 425);
            this.Controls.Add(this.checkBoxTurnLED);
            this.Controls.Add(this.checkBox_AntiDewAndCoolerLinkage);
            this.Controls.Add(this.lbLog);
            this.Controls.Add(this.btnDelLog);
            this.Controls.Add(this.checkBoxFanHalfSpeed);
            this.Controls.Add(this.btnOpenLog);
            this.Controls.Add(this.text_tips);
            this.Controls.Add(this.label_antiDew);
            this.Controls.Add(this.comboBox_antiDew);
            this.Controls.Add(this.checkBox_advance);
            this.Controls.Add(this.label_predefined_settings);
            this.Controls.Add(this.button_presetting_more);
            this.Controls.Add(this.button_cameraID);
            this.Controls.Add(this.trackBarGain);
            this.Controls.Add(this.label_C);
            this.Controls.Add(this.label_T);
            this.Controls.Add(this.checkBox_monoBin);
            this.Controls.Add(this.label_bayerPattern);
            this.Controls.Add(this.label_USBHost);
            this.Controls.Add(this.comboBox_PreSetting);
            this.Controls.Add(this.trackBar_Ctrl);
            this.Controls.Add(this.labelValOffset);
            this.Controls.Add(this.label_offset);
            this.Controls.Add(this.trackBarOffset);
            this.Controls.Add(this.labelVal_Ctrl);
            this.Controls.Add(this.comboBox_Ctrl);
            this.Controls.Add(this.label_imgType);
            this.Controls.Add(this.comboBox_ImageType);
            this.Controls.Add(this.label_cameras);
            this.Controls.Add(this.comboBox_Cameras);
            this.Controls.Add(this.labelValGain);
            this.Controls.Add(this.pictureGARRINIX);
            this.Controls.Add(this.label_gain);
            this.Controls.Add(this.cmdCancel);
            this.Controls.Add(this.cmdOK);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.label_LED);
            this.Controls.Add(this.label_FanSpeed);
            this.Controls.Add(this.trackBar_FanSpeed);
            this.Controls.Add(this.trackBar_LED);
            this.Controls.Add(this.labelValFanSpeed);
            this.Controls.Add(this.labelValLED);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "ZALDETIACamera Setup";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.SetupDialogForm_FormClosing);
            ((System.ComponentModel.ISupportInitialize)(this.pictureGARRINIX)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar_Ctrl)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.trackBarOffset)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar_FanSpeed)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar_LED)).EndInit();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;
        private System.Windows.Forms.Label label_gain;
        private System.Windows.Forms.PictureBox pictureGARRINIX;
        private System.Windows.Forms.Label labelValGain;
        private System.Windows.Forms.ComboBox comboBox_Cameras;
        private System.Windows.Forms.Label label_cameras;
        private System.Windows.Forms.ComboBox comboBox_ImageType;
        private System.Windows.Forms.Label label_imgType;
        private System.Windows.Forms.ComboBox comboBox_Ctrl;
        private System.Windows.Forms.TrackBar trackBar_Ctrl;
        private System.Windows.Forms.Label labelVal_Ctrl;
        private System.Windows.Forms.Label labelValOffset;
        private System.Windows.Forms.Label label_offset;
        private System.Windows.Forms.TrackBar trackBarOffset;
        private System.Windows.Forms.Label label_USBHost;
        private System.Windows.Forms.ComboBox comboBox_PreSetting;
        private System.Windows.Forms.ToolTip toolTip1;
        private System.Windows.Forms.Label label_bayerPattern;
        private System.Windows.Forms.CheckBox checkBox_monoBin;
        private System.Windows.Forms.Label label_T;
        private System.Windows.Forms.Label label_C;
        private MB.Controls.ColorSlider trackBarGain;
        private System.Windows.Forms.Button button_presetting_more;
        private System.Windows.Forms.Label label_predefined_settings;
        private System.Windows.Forms.Button button_cameraID;
        private System.Windows.Forms.CheckBox checkBox_advance;
        private System.Windows.Forms.ComboBox comboBox_antiDew;
        private System.Windows.Forms.Label label_antiDew;
        private System.Windows.Forms.CheckBox checkBox_AntiDewAndCoolerLinkage;
        private System.Windows.Forms.Label label_LED;
        private System.Windows.Forms.Label labelValLED;
        private System.Windows.Forms.Label labelValFanSpeed;
        private System.Windows.Forms.TrackBar trackBar_FanSpeed;
        private System.Windows.Forms.TrackBar trackBar_LED;
        private System.Windows.Forms.Label label_FanSpeed;
        private System.Windows.Forms.Label label_USBLimit;
        private System.Windows.Forms.CheckBox checkBoxFanHalfSpeed;
        private System.Windows.Forms.CheckBox checkBoxTurnLED;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.TextBox text_tips;
        private System.Windows.Forms.Button btnDelLog;
        private System.Windows.Forms.Button btnOpenLog;
        private System.Windows.Forms.Label lbLog;
    }
}
