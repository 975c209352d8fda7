namespace ASCOM.MelreLia
{
    partial class SetupDialogForm
    {
        private System.ComponentModel.IContainer components = null;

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
            this.picASCOM = new System.Windows.Forms.PictureBox();
            this.label_cameras = new System.Windows.Forms.Label();
            this.comboBox_Cameras = new System.Windows.Forms.ComboBox();
            this.button_customID = new System.Windows.Forms.Button();
            this.label_T = new System.Windows.Forms.Label();
            this.label_USBHost = new System.Windows.Forms.Label();
            this.comboBox_imgFormat = new System.Windows.Forms.ComboBox();
            this.label_imgFormat = new System.Windows.Forms.Label();
            this.checkBox_BinSum = new System.Windows.Forms.CheckBox();
            this.comboBox_SenMode = new System.Windows.Forms.ComboBox();
            this.label_SenMode = new System.Windows.Forms.Label();
            this.track_usbBandwidth = new System.Windows.Forms.TrackBar();
            this.label_usbBandwidth = new System.Windows.Forms.Label();
            this.numericUpDown_usbBandwidth = new System.Windows.Forms.NumericUpDown();
            this.numericUpDown_offset = new System.Windows.Forms.NumericUpDown();
            this.numericUpDown_gain = new System.Windows.Forms.NumericUpDown();
            this.label_preset = new System.Windows.Forms.Label();
            this.comboBox_PreSettings = new System.Windows.Forms.ComboBox();
            this.trackBar_gain = new System.Windows.Forms.TrackBar();
            this.label_gain = new System.Windows.Forms.Label();
            this.track_offset = new System.Windows.Forms.TrackBar();
            this.label_offset = new System.Windows.Forms.Label();
            this.label_Resolution = new System.Windows.Forms.Label();
            this.label_SN = new System.Windows.Forms.Label();
            this.label_SNShow = new System.Windows.Forms.Label();
            this.label_bayerPattern = new System.Windows.Forms.Label();
            this.timerTemp = new System.Windows.Forms.Timer(this.components);
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.toolTip2 = new System.Windows.Forms.ToolTip(this.components);
            this.toolTip3 = new System.Windows.Forms.ToolTip(this.components);
            this.toolTip4 = new System.Windows.Forms.ToolTip(this.components);
            this.tabControl1 = new System.Windows.Forms.TabControl();
            this.tabPage_Settings = new System.Windows.Forms.TabPage();
            this.tabPage_Cooler = new System.Windows.Forms.TabPage();
            this.label_CoolerState = new System.Windows.Forms.Label();
            this.label_TargetTemp = new System.Windows.Forms.Label();
            this.label_IsCoolCameraTip = new System.Windows.Forms.Label();
            this.label_CoolerPower = new System.Windows.Forms.Label();
            this.label_FanPower = new System.Windows.Forms.Label();
            this.trackBar_FanPower = new System.Windows.Forms.TrackBar();
            this.numericUpDown_FanPower = new System.Windows.Forms.NumericUpDown();
            this.label_HeaterPower = new System.Windows.Forms.Label();
            this.trackBar_HeaterPower = new System.Windows.Forms.TrackBar();
            this.numericUpDown_HeaterPower = new System.Windows.Forms.NumericUpDown();
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.track_usbBandwidth)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_usbBandwidth)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_offset)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_gain)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar_gain)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.track_offset)).BeginInit();
            this.tabControl1.SuspendLayout();
            this.tabPage_Settings.SuspendLayout();
            this.tabPage_Cooler.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar_FanPower)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_FanPower)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar_HeaterPower)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_HeaterPower)).BeginInit();
            this.SuspendLayout();
            // 
            // cmdOK
            // 
            this.cmdOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.Location = new System.Drawing.Point(383, 480);
            this.cmdOK.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Size = new System.Drawing.Size(69, 31);
            this.cmdOK.TabIndex = 0;
            this.cmdOK.Text = "OK";
            this.cmdOK.UseVisualStyleBackColor = true;
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.Location = new System.Drawing.Point(469, 480);
            this.cmdCancel.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(69, 31);
            this.cmdCancel.TabIndex = 1;
            this.cmdCancel.Text = "Cancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
            // 
            // picASCOM
            // 
            this.picASCOM.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.picASCOM.Cursor = System.Windows.Forms.Cursors.Hand;
            this.picASCOM.Image = global::ASCOM.MelreLia.Properties.Resources.POALOGO;
            this.picASCOM.Location = new System.Drawing.Point(15, 16);
            this.picASCOM.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.picASCOM.Name = "picASCOM";
            this.picASCOM.Size = new System.Drawing.Size(202, 104);
            this.picASCOM.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.picASCOM.TabIndex = 3;
            this.picASCOM.TabStop = false;
            this.picASCOM.Click += new System.EventHandler(this.BrowseToAscom);
            this.picASCOM.DoubleClick += new System.EventHandler(this.BrowseToAscom);
            // 
            // label_cameras
            // 
            this.label_cameras.AutoSize = true;
            this.label_cameras.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label_cameras.Location = new System.Drawing.Point(217, 9);
            this.label_cameras.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label_cameras.Name = "label_cameras";
            this.label_cameras.Size = new System.Drawing.Size(57, 17);
            this.label_cameras.TabIndex = 13;
            this.label_cameras.Text = "Camera:";
            // 
            // comboBox_Cameras
            // 
            this.comboBox_Cameras.FormattingEnabled = true;
            this.comboBox_Cameras.Location = new System.Drawing.Point(220, 34);
            this.comboBox_Cameras.Margin = new System.Windows.Forms.Padding(2);
            this.comboBox_Cameras.Name = "comboBox_Cameras";
            this.comboBox_Cameras.Size = new System.Drawing.Size(202, 25);
            this.comboBox_Cameras.TabIndex = 2;
            this.comboBox_Cameras.SelectedValueChanged += new System.EventHandler(this.comboBox_Cameras_SelectedValueChanged);
            // 
            // button_customID
            // 
            this.button_customID.AutoSize = true;
            this.button_customID.Location = new System.Drawing.Point(434, 30);
            this.button_customID.Name = "button_customID";
            this.button_customID.Size = new System.Drawing.Size(108, 30);
            this.button_customID.TabIndex = 3;
            this.button_customID.Text = "Custom ID";
            this.button_customID.UseVisualStyleBackColor = true;
            this.button_customID.Click += new System.EventHandler(this.button_customID_Click);
            // 
            // label_T
            // 
            this.label_T.AutoSize = true;
            this.label_T.Location = new System.Drawing.Point(148, 143);
            this.label_T.Name = "label_T";
            this.label_T.Size = new System.Drawing.Size(79, 17);
            this.label_T.TabIndex = 56;
            this.label_T.Text = "Temp: -10 C";
            // 
            // label_USBHost
            // 
            this.label_USBHost.AutoSize = true;
            this.label_USBHost.Location = new System.Drawing.Point(12, 143);
            this.label_USBHost.Name = "label_USBHost";
            this.label_USBHost.Size = new System.Drawing.Size(121, 17);
            this.label_USBHost.TabIndex = 55;
            this.label_USBHost.Text = "Connection: USB3.0";
            // 
            // comboBox_imgFormat
            // 
            this.comboBox_imgFormat.FormattingEnabled = true;
            this.comboBox_imgFormat.Location = new System.Drawing.Point(220, 95);
            this.comboBox_imgFormat.Name = "comboBox_imgFormat";
            this.comboBox_imgFormat.Size = new System.Drawing.Size(202, 25);
            this.comboBox_imgFormat.TabIndex = 4;
            // 
            // label_imgFormat
            // 
            this.label_imgFormat.AutoSize = true;
            this.label_imgFormat.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label_imgFormat.Location = new System.Drawing.Point(217, 68);
            this.label_imgFormat.Name = "label_imgFormat";
            this.label_imgFormat.Size = new System.Drawing.Size(70, 17);
            this.label_imgFormat.TabIndex = 59;
            this.label_imgFormat.Text = "Bit Depth:";
            // 
            // checkBox_BinSum
            // 
            this.checkBox_BinSum.AutoSize = true;
            this.checkBox_BinSum.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.checkBox_BinSum.Location = new System.Drawing.Point(389, 226);
            this.checkBox_BinSum.Name = "checkBox_BinSum";
            this.checkBox_BinSum.Size = new System.Drawing.Size(110, 21);
            this.checkBox_BinSum.TabIndex = 79;
            this.checkBox_BinSum.Text = "Pixels Bin Sum";
            this.checkBox_BinSum.UseVisualStyleBackColor = true;
            this.checkBox_BinSum.CheckStateChanged += new System.EventHandler(this.checkBox_BinSum_CheckStateChanged);
            // 
            // comboBox_SenMode
            // 
            this.comboBox_SenMode.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.comboBox_SenMode.FormattingEnabled = true;
            this.comboBox_SenMode.Location = new System.Drawing.Point(93, 222);
            this.comboBox_SenMode.Name = "comboBox_SenMode";
            this.comboBox_SenMode.Size = new System.Drawing.Size(121, 25);
            this.comboBox_SenMode.TabIndex = 78;
            this.comboBox_SenMode.SelectedValueChanged += new System.EventHandler(this.comboBox_SenMode_SelectedValueChanged);
            // 
            // label_SenMode
            // 
            this.label_SenMode.AutoSize = true;
            this.label_SenMode.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label_SenMode.Location = new System.Drawing.Point(3, 225);
            this.label_SenMode.Name = "label_SenMode";
            this.label_SenMode.Size = new System.Drawing.Size(90, 17);
            this.label_SenMode.TabIndex = 77;
            this.label_SenMode.Text = "Sensor Mode:";
            // 
            // track_usbBandwidth
            // 
            this.track_usbBandwidth.Location = new System.Drawing.Point(83, 172);
            this.track_usbBandwidth.Name = "track_usbBandwidth";
            this.track_usbBandwidth.Size = new System.Drawing.Size(320, 45);
            this.track_usbBandwidth.TabIndex = 76;
            this.track_usbBandwidth.TickFrequency = 10;
            this.track_usbBandwidth.Scroll += new System.EventHandler(this.track_usbBandwidth_Scroll);
            // 
            // label_usbBandwidth
            // 
            this.label_usbBandwidth.AutoSize = true;
            this.label_usbBandwidth.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label_usbBandwidth.Location = new System.Drawing.Point(3, 174);
            this.label_usbBandwidth.Name = "label_usbBandwidth";
            this.label_usbBandwidth.Size = new System.Drawing.Size(82, 17);
            this.label_usbBandwidth.TabIndex = 75;
            this.label_usbBandwidth.Text = "USB BW (%):";
            // 
            // numericUpDown_usbBandwidth
            // 
            this.numericUpDown_usbBandwidth.Increment = new decimal(new int[] { 10, 0, 0, 0 });
            this.numericUpDown_usbBandwidth.Location = new System.Drawing.Point(409, 172);
            this.numericUpDown_usbBandwidth.Name = "numericUpDown_usbBandwidth";
            this.numericUpDown_usbBandwidth.Size = new System.Drawing.Size(90, 23);
            this.numericUpDown_usbBandwidth.TabIndex = 74;
            this.numericUpDown_usbBandwidth.Value = new decimal(new int[] { 100, 0, 0, 0 });
            this.numericUpDown_usbBandwidth.ValueChanged += new System.EventHandler(this.numericUpDown_usbBandwidth_ValueChanged);
            // 
            // numericUpDown_offset
            // 
            this.numericUpDown_offset.Increment = new decimal(new int[] { 10, 0, 0, 0 });
            this.numericUpDown_offset.Location = new System.Drawing.Point(409, 119);
            this.numericUpDown_offset.Name = "numericUpDown_offset";
            this.numericUpDown_offset.Size = new System.Drawing.Size(90, 23);
            this.numericUpDown_offset.TabIndex = 73;
            this.numericUpDown_offset.Value = new decimal(new int[] { 50, 0, 0, 0 });
            this.numericUpDown_offset.ValueChanged += new System.EventHandler(this.numericUpDown_offset_ValueChanged);
            // 
            // numericUpDown_gain
            // 
            this.numericUpDown_gain.Increment = new decimal(new int[] { 10, 0, 0, 0 });
            this.numericUpDown_gain.Location = new System.Drawing.Point(409, 65);
            this.numericUpDown_gain.Name = "numericUpDown_gain";
            this.numericUpDown_gain.Size = new System.Drawing.Size(90, 23);
            this.numericUpDown_gain.TabIndex = 72;
            this.numericUpDown_gain.Value = new decimal(new int[] { 100, 0, 0, 0 });
            this.numericUpDown_gain.ValueChanged += new System.EventHandler(this.numericUpDown_gain_ValueChanged);
            // 
            // label_preset
            // 
            this.label_preset.AutoSize = true;
            this.label_preset.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label_preset.Location = new System.Drawing.Point(3, 22);
            this.label_preset.Name = "label_preset";
            this.label_preset.Size = new System.Drawing.Size(75, 17);
            this.label_preset.TabIndex = 71;
            this.label_preset.Text = "Presettings:";
            // 
            // comboBox_PreSettings
            // 
            this.comboBox_PreSettings.FormattingEnabled = true;
            this.comboBox_PreSettings.Location = new System.Drawing.Point(93, 19);
            this.comboBox_PreSettings.Name = "comboBox_PreSettings";
            this.comboBox_PreSettings.Size = new System.Drawing.Size(254, 25);
            this.comboBox_PreSettings.TabIndex = 6;
            this.comboBox_PreSettings.SelectedValueChanged += new System.EventHandler(this.comboBox_PreSettings_SelectedValueChanged);
            // 
            // trackBar_gain
            // 
            this.trackBar_gain.Location = new System.Drawing.Point(83, 67);
            this.trackBar_gain.Name = "trackBar_gain";
            this.trackBar_gain.Size = new System.Drawing.Size(320, 45);
            this.trackBar_gain.TabIndex = 7;
            this.trackBar_gain.TickFrequency = 10;
            this.trackBar_gain.Scroll += new System.EventHandler(this.trackBar_gain_Scroll);
            // 
            // label_gain
            // 
            this.label_gain.AutoSize = true;
            this.label_gain.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label_gain.Location = new System.Drawing.Point(2, 67);
            this.label_gain.Name = "label_gain";
            this.label_gain.Size = new System.Drawing.Size(37, 17);
            this.label_gain.TabIndex = 62;
            this.label_gain.Text = "Gain:";
            this.label_gain.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // track_offset
            // 
            this.track_offset.Location = new System.Drawing.Point(83, 121);
            this.track_offset.Name = "track_offset";
            this.track_offset.Size = new System.Drawing.Size(320, 45);
            this.track_offset.TabIndex = 8;
            this.track_offset.TickFrequency = 10;
            this.track_offset.Scroll += new System.EventHandler(this.track_offset_Scroll);
            // 
            // label_offset
            // 
            this.label_offset.AutoSize = true;
            this.label_offset.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label_offset.Location = new System.Drawing.Point(2, 121);
            this.label_offset.Name = "label_offset";
            this.label_offset.Size = new System.Drawing.Size(46, 17);
            this.label_offset.TabIndex = 63;
            this.label_offset.Text = "Offset:";
            this.label_offset.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label_Resolution
            // 
            this.label_Resolution.AutoSize = true;
            this.label_Resolution.Location = new System.Drawing.Point(251, 143);
            this.label_Resolution.Name = "label_Resolution";
            this.label_Resolution.Size = new System.Drawing.Size(137, 17);
            this.label_Resolution.TabIndex = 67;
            this.label_Resolution.Text = "Resolution: 4656*3520";
            // 
            // label_SN
            // 
            this.label_SN.AutoSize = true;
            this.label_SN.Location = new System.Drawing.Point(352, 9);
            this.label_SN.Name = "label_SN";
            this.label_SN.Size = new System.Drawing.Size(154, 17);
            this.label_SN.TabIndex = 66;
            this.label_SN.Text = "CamPb221846002709000";
            // 
            // label_SNShow
            // 
            this.label_SNShow.AutoSize = true;
            this.label_SNShow.Location = new System.Drawing.Point(292, 9);
            this.label_SNShow.MinimumSize = new System.Drawing.Size(35, 0);
            this.label_SNShow.Name = "label_SNShow";
            this.label_SNShow.Size = new System.Drawing.Size(35, 17);
            this.label_SNShow.TabIndex = 65;
            this.label_SNShow.Text = "SN:";
            this.label_SNShow.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // label_bayerPattern
            // 
            this.label_bayerPattern.AutoSize = true;
            this.label_bayerPattern.Location = new System.Drawing.Point(411, 143);
            this.label_bayerPattern.Name = "label_bayerPattern";
            this.label_bayerPattern.Size = new System.Drawing.Size(127, 17);
            this.label_bayerPattern.TabIndex = 64;
            this.label_bayerPattern.Text = "Bayer Pattern: RGGB";
            // 
            // timerTemp
            // 
            this.timerTemp.Interval = 2000;
            this.timerTemp.Tick += new System.EventHandler(this.timerTemp_Tick);
            // 
            // tabControl1
            // 
            this.tabControl1.Controls.Add(this.tabPage_Settings);
            this.tabControl1.Controls.Add(this.tabPage_Cooler);
            this.tabControl1.Location = new System.Drawing.Point(15, 178);
            this.tabControl1.Name = "tabControl1";
            this.tabControl1.SelectedIndex = 0;
            this.tabControl1.Size = new System.Drawing.Size(527, 295);
            this.tabControl1.TabIndex = 68;
            // 
            // tabPage_Settings
            // 
            this.tabPage_Settings.BackColor = System.Drawing.SystemColors.Control;
            this.tabPage_Settings.Controls.Add(this.checkBox_BinSum);
            this.tabPage_Settings.Controls.Add(this.track_offset);
            this.tabPage_Settings.Controls.Add(this.comboBox_SenMode);
            this.tabPage_Settings.Controls.Add(this.label_offset);
            this.tabPage_Settings.Controls.Add(this.label_SenMode);
            this.tabPage_Settings.Controls.Add(this.label_gain);
            this.tabPage_Settings.Controls.Add(this.track_usbBandwidth);
            this.tabPage_Settings.Controls.Add(this.trackBar_gain);
            this.tabPage_Settings.Controls.Add(this.label_usbBandwidth);
            this.tabPage_Settings.Controls.Add(this.comboBox_PreSettings);
            this.tabPage_Settings.Controls.Add(this.numericUpDown_usbBandwidth);
            this.tabPage_Settings.Controls.Add(this.label_preset);
            this.tabPage_Settings.Controls.Add(this.numericUpDown_offset);
            this.tabPage_Settings.Controls.Add(this.numericUpDown_gain);
            this.tabPage_Settings.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.tabPage_Settings.Location = new System.Drawing.Point(4, 26);
            this.tabPage_Settings.Name = "tabPage_Settings";
            this.tabPage_Settings.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage_Settings.Size = new System.Drawing.Size(519, 265);
            this.tabPage_Settings.TabIndex = 0;
            this.tabPage_Settings.Text = "Settings";
            // 
            // tabPage_Cooler
            // 
            this.tabPage_Cooler.BackColor = System.Drawing.SystemColors.Control;
            this.tabPage_Cooler.Controls.Add(this.label_CoolerState);
            this.tabPage_Cooler.Controls.Add(this.label_TargetTemp);
            this.tabPage_Cooler.Controls.Add(this.label_IsCoolCameraTip);
            this.tabPage_Cooler.Controls.Add(this.label_CoolerPower);
            this.tabPage_Cooler.Controls.Add(this.label_FanPower);
            this.tabPage_Cooler.Controls.Add(this.trackBar_FanPower);
            this.tabPage_Cooler.Controls.Add(this.numericUpDown_FanPower);
            this.tabPage_Cooler.Controls.Add(this.label_HeaterPower);
            this.tabPage_Cooler.Controls.Add(this.trackBar_HeaterPower);
            this.tabPage_Cooler.Controls.Add(this.numericUpDown_HeaterPower);
            this.tabPage_Cooler.Location = new System.Drawing.Point(4, 26);
            this.tabPage_Cooler.Name = "tabPage_Cooler";
            this.tabPage_Cooler.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage_Cooler.Size = new System.Drawing.Size(519, 265);
            this.tabPage_Cooler.TabIndex = 1;
            this.tabPage_Cooler.Text = "Cooler";
            // 
            // label_CoolerState
            // 
            this.label_CoolerState.AutoSize = true;
            this.label_CoolerState.Location = new System.Drawing.Point(218, 52);
            this.label_CoolerState.Name = "label_CoolerState";
            this.label_CoolerState.Size = new System.Drawing.Size(76, 17);
            this.label_CoolerState.TabIndex = 85;
            this.label_CoolerState.Text = "Cooler: OFF";
            // 
            // label_TargetTemp
            // 
            this.label_TargetTemp.AutoSize = true;
            this.label_TargetTemp.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label_TargetTemp.Location = new System.Drawing.Point(6, 52);
            this.label_TargetTemp.Name = "label_TargetTemp";
            this.label_TargetTemp.Size = new System.Drawing.Size(121, 17);
            this.label_TargetTemp.TabIndex = 84;
            this.label_TargetTemp.Text = "Target Temp: -20 C";
            this.label_TargetTemp.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label_IsCoolCameraTip
            // 
            this.label_IsCoolCameraTip.AutoSize = true;
            this.label_IsCoolCameraTip.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label_IsCoolCameraTip.Location = new System.Drawing.Point(6, 17);
            this.label_IsCoolCameraTip.Name = "label_IsCoolCameraTip";
            this.label_IsCoolCameraTip.Size = new System.Drawing.Size(222, 17);
            this.label_IsCoolCameraTip.TabIndex = 81;
            this.label_IsCoolCameraTip.Text = "This camera is not Cooled Camera!";
            // 
            // label_CoolerPower
            // 
            this.label_CoolerPower.AutoSize = true;
            this.label_CoolerPower.Location = new System.Drawing.Point(390, 52);
            this.label_CoolerPower.Name = "label_CoolerPower";
            this.label_CoolerPower.Size = new System.Drawing.Size(112, 17);
            this.label_CoolerPower.TabIndex = 80;
            this.label_CoolerPower.Text = "Cooler Power: 0%";
            // 
            // label_FanPower
            // 
            this.label_FanPower.AutoSize = true;
            this.label_FanPower.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label_FanPower.Location = new System.Drawing.Point(6, 110);
            this.label_FanPower.Name = "label_FanPower";
            this.label_FanPower.Size = new System.Drawing.Size(94, 17);
            this.label_FanPower.TabIndex = 78;
            this.label_FanPower.Text = "Fan Power (%):";
            this.label_FanPower.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // trackBar_FanPower
            // 
            this.trackBar_FanPower.Location = new System.Drawing.Point(128, 110);
            this.trackBar_FanPower.Maximum = 100;
            this.trackBar_FanPower.Name = "trackBar_FanPower";
            this.trackBar_FanPower.Size = new System.Drawing.Size(305, 45);
            this.trackBar_FanPower.TabIndex = 76;
            this.trackBar_FanPower.TickFrequency = 10;
            this.trackBar_FanPower.Value = 50;
            this.trackBar_FanPower.Scroll += new System.EventHandler(this.trackBar_FanPower_Scroll);
            // 
            // numericUpDown_FanPower
            // 
            this.numericUpDown_FanPower.Increment = new decimal(new int[] { 10, 0, 0, 0 });
            this.numericUpDown_FanPower.Location = new System.Drawing.Point(438, 108);
            this.numericUpDown_FanPower.Name = "numericUpDown_FanPower";
            this.numericUpDown_FanPower.Size = new System.Drawing.Size(64, 23);
            this.numericUpDown_FanPower.TabIndex = 77;
            this.numericUpDown_FanPower.Value = new decimal(new int[] { 50, 0, 0, 0 });
            this.numericUpDown_FanPower.ValueChanged += new System.EventHandler(this.numericUpDown_FanPower_ValueChanged);
            // 
            // label_HeaterPower
            // 
            this.label_HeaterPower.AutoSize = true;
            this.label_HeaterPower.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label_HeaterPower.Location = new System.Drawing.Point(6, 183);
            this.label_HeaterPower.Name = "label_HeaterPower";
            this.label_HeaterPower.Size = new System.Drawing.Size(125, 17);
            this.label_HeaterPower.TabIndex = 75;
            this.label_HeaterPower.Text = "Anti-dew Power (%):";
            this.label_HeaterPower.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // trackBar_HeaterPower
            // 
            this.trackBar_HeaterPower.Location = new System.Drawing.Point(128, 183);
            this.trackBar_HeaterPower.Maximum = 100;
            this.trackBar_HeaterPower.Name = "trackBar_HeaterPower";
            this.trackBar_HeaterPower.Size = new System.Drawing.Size(305, 45);
            this.trackBar_HeaterPower.TabIndex = 73;
            this.trackBar_HeaterPower.TickFrequency = 10;
            this.trackBar_HeaterPower.Value = 50;
            this.trackBar_HeaterPower.Scroll += new System.EventHandler(this.trackBar_HeaterPower_Scroll);
            // 
            // numericUpDown_HeaterPower
            // 
            this.numericUpDown_HeaterPower.Increment = new decimal(new int[] { 10, 0, 0, 0 });
            this.numericUpDown_HeaterPower.Location = new System.Drawing.Point(438, 183);
            this.numericUpDown_HeaterPower.Name = "numericUpDown_HeaterPower";
            this.numericUpDown_HeaterPower.Size = new System.Drawing.Size(65, 23);
            this.numericUpDown_HeaterPower.TabIndex = 74;
            this.numericUpDown_HeaterPower.Value = new decimal(new int[] { 50, 0, 0, 0 });
            this.numericUpDown_HeaterPower.ValueChanged += new System.EventHandler(this.numericUpDown_HeaterPower_ValueChanged);
            // 
            // SetupDialogForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.ClientSize = new System.Drawing.Size(548, 525);
            this.Controls.Add(this.tabControl1);
            this.Controls.Add(this.label_Resolution);
            this.Controls.Add(this.label_bayerPattern);
            this.Controls.Add(this.button_customID);
            this.Controls.Add(this.label_SN);
            this.Controls.Add(this.label_SNShow);
            this.Controls.Add(this.label_T);
            this.Controls.Add(this.label_USBHost);
            this.Controls.Add(this.comboBox_Cameras);
            this.Controls.Add(this.label_cameras);
            this.Controls.Add(this.cmdCancel);
            this.Controls.Add(this.cmdOK);
            this.Controls.Add(this.picASCOM);
            this.Controls.Add(this.label_imgFormat);
            this.Controls.Add(this.comboBox_imgFormat);
            this.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Stellar Optics Camera Setup";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.SetupDialogForm_FormClosing);
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.track_usbBandwidth)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_usbBandwidth)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_offset)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_gain)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar_gain)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.track_offset)).EndInit();
            this.tabControl1.ResumeLayout(false);
            this.tabPage_Settings.ResumeLayout(false);
            this.tabPage_Settings.PerformLayout();
            this.tabPage_Cooler.ResumeLayout(false);
            this.tabPage_Cooler.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar_FanPower)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_FanPower)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar_HeaterPower)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_HeaterPower)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;
        private System.Windows.Forms.PictureBox picASCOM;
        private System.Windows.Forms.Label label_cameras;
        private System.Windows.Forms.ComboBox comboBox_Cameras;
        private System.Windows.Forms.Button button_customID;
        private System.Windows.Forms.Label label_T;
        private System.Windows.Forms.Label label_USBHost;
        private System.Windows.Forms.ComboBox comboBox_imgFormat;
        private System.Windows.Forms.Label label_imgFormat;
        private System.Windows.Forms.Label label_Resolution;
        private System.Windows.Forms.Label label_SN;
        private System.Windows.Forms.Label label_SNShow;
        private System.Windows.Forms.Label label_bayerPattern;
        private System.Windows.Forms.TrackBar track_offset;
        private System.Windows.Forms.TrackBar trackBar_gain;
        private System.Windows.Forms.ComboBox comboBox_PreSettings;
        private System.Windows.Forms.Label label_offset;
        private System.Windows.Forms.Label label_gain;
        private System.Windows.Forms.Timer timerTemp;
        private System.Windows.Forms.Label label_preset;
        private System.Windows.Forms.ToolTip toolTip1;
        private System.Windows.Forms.ToolTip toolTip2;
        private System.Windows.Forms.TrackBar track_usbBandwidth;
        private System.Windows.Forms.Label label_usbBandwidth;
        private System.Windows.Forms.NumericUpDown numericUpDown_usbBandwidth;
        private System.Windows.Forms.NumericUpDown numericUpDown_offset;
        private System.Windows.Forms.NumericUpDown numericUpDown_gain;
        private System.Windows.Forms.CheckBox checkBox_BinSum;
        private System.Windows.Forms.ComboBox comboBox_SenMode;
        private System.Windows.Forms.Label label_SenMode;
        private System.Windows.Forms.ToolTip toolTip3;
        private System.Windows.Forms.ToolTip toolTip4;
        private System.Windows.Forms.TabControl tabControl1;
        private System.Windows.Forms.TabPage tabPage_Settings;
        private System.Windows.Forms.TabPage tabPage_Cooler;
        private System.Windows.Forms.Label label_FanPower;
        private System.Windows.Forms.TrackBar trackBar_FanPower;
        private System.Windows.Forms.NumericUpDown numericUpDown_FanPower;
        private System.Windows.Forms.Label label_HeaterPower;
        private System.Windows.Forms.TrackBar trackBar_HeaterPower;
        private System.Windows.Forms.NumericUpDown numericUpDown_HeaterPower;
        private System.Windows.Forms.Label label_CoolerPower;
        private System.Windows.Forms.Label label_IsCoolCameraTip;
        private System.Windows.Forms.Label label_TargetTemp;
        private System.Windows.Forms.Label label_CoolerState;
    }
}
