namespace ASCOM.VELVETOR
{
    partial class SetupDialogForm
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.cmdOK = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.picASCOM = new System.Windows.Forms.PictureBox();
            this.picNORRETIA = new System.Windows.Forms.PictureBox();
            this.labelVer = new System.Windows.Forms.Label();
            this.btnCalibrateFrame = new System.Windows.Forms.Button();
            this.groupBox_advanced = new System.Windows.Forms.GroupBox();
            this.checkBox_debugLog = new System.Windows.Forms.CheckBox();
            this.checkBox_renlatorGuideMode = new System.Windows.Forms.CheckBox();
            this.checkBox_delRowNoise = new System.Windows.Forms.CheckBox();
            this.chkBox_removeOverscan = new System.Windows.Forms.CheckBox();
            this.groupBox_gainOffset = new System.Windows.Forms.GroupBox();
            this.label_presets = new System.Windows.Forms.Label();
            this.comboBox_presets = new System.Windows.Forms.ComboBox();
            this.btnEditPresets = new System.Windows.Forms.Button();
            this.offsetValue = new System.Windows.Forms.Label();
            this.trackBar_offset = new System.Windows.Forms.TrackBar();
            this.label_offset = new System.Windows.Forms.Label();
            this.trkBarGain = new System.Windows.Forms.TrackBar();
            this.gainValue = new System.Windows.Forms.Label();
            this.labelGain = new System.Windows.Forms.Label();
            this.groupBox_bin = new System.Windows.Forms.GroupBox();
            this.label_binMode = new System.Windows.Forms.Label();
            this.raBtn_1x1 = new System.Windows.Forms.RadioButton();
            this.raBtn_3x3 = new System.Windows.Forms.RadioButton();
            this.raBtn_2x2 = new System.Windows.Forms.RadioButton();
            this.raBtn_4x4 = new System.Windows.Forms.RadioButton();
            this.groupBox_speed = new System.Windows.Forms.GroupBox();
            this.label_usbtraffic = new System.Windows.Forms.Label();
            this.numericUpDown_usbtraffic = new System.Windows.Forms.NumericUpDown();
            this.panel_speed = new System.Windows.Forms.Panel();
            this.label_speed = new System.Windows.Forms.Label();
            this.raBtn_HighSpeed = new System.Windows.Forms.RadioButton();
            this.raBtn_lowSpeed = new System.Windows.Forms.RadioButton();
            this.groupBox_camchooser = new System.Windows.Forms.GroupBox();
            this.label1 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.coboCamereName = new System.Windows.Forms.ComboBox();
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picNORRETIA)).BeginInit();
            this.groupBox_advanced.SuspendLayout();
            this.groupBox_gainOffset.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar_offset)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.trkBarGain)).BeginInit();
            this.groupBox_bin.SuspendLayout();
            this.groupBox_speed.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_usbtraffic)).BeginInit();
            this.panel_speed.SuspendLayout();
            this.groupBox_camchooser.SuspendLayout();
            this.SuspendLayout();
            // 
            // cmdOK
            // 
            this.cmdOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right;
            this.cmdOK.Cursor = System.Windows.Forms.Cursors.Hand;
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.cmdOK.Location = new System.Drawing.Point(369, 307);
            this.cmdOK.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Size = new System.Drawing.Size(69, 28);
            this.cmdOK.TabIndex = 0;
            this.cmdOK.TabStop = false;
            this.cmdOK.Text = "OK";
            this.cmdOK.UseVisualStyleBackColor = true;
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right;
            this.cmdCancel.Cursor = System.Windows.Forms.Cursors.Hand;
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.cmdCancel.Location = new System.Drawing.Point(369, 340);
            this.cmdCancel.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(69, 29);
            this.cmdCancel.TabIndex = 1;
            this.cmdCancel.TabStop = false;
            this.cmdCancel.Text = "Cancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
            // 
            // picASCOM
            // 
            this.picASCOM.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            this.picASCOM.Cursor = System.Windows.Forms.Cursors.Hand;
            this.picASCOM.Image = global::ASCOM.TORVIRA.Properties.Resources.ASCOM;
            this.picASCOM.Location = new System.Drawing.Point(265, 313);
            this.picASCOM.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.picASCOM.Name = "picASCOM";
            this.picASCOM.Size = new System.Drawing.Size(48, 56);
            this.picASCOM.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.picASCOM.TabIndex = 3;
            this.picASCOM.TabStop = false;
            this.picASCOM.DoubleClick += new System.EventHandler(this.BrowseToAscom);
            this.picASCOM.Click += new System.EventHandler(this.BrowseToAscom);
            // 
            // picNORRETIA
            // 
            this.picNORRETIA.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            this.picNORRETIA.Cursor = System.Windows.Forms.Cursors.Hand;
            this.picNORRETIA.Image = global::ASCOM.TORVIRA.Properties.Resources.norretia;
            this.picNORRETIA.Location = new System.Drawing.Point(312, 18);
            this.picNORRETIA.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.picNORRETIA.Name = "picNORRETIA";
            this.picNORRETIA.Size = new System.Drawing.Size(131, 40);
            this.picNORRETIA.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.picNORRETIA.TabIndex = 9;
            this.picNORRETIA.TabStop = false;
            this.picNORRETIA.Click += new System.EventHandler(this.picNORRETIA_Click);
            // 
            // labelVer
            // 
            this.labelVer.AutoSize = true;
            this.labelVer.BackColor = System.Drawing.Color.Transparent;
            this.labelVer.ForeColor = System.Drawing.Color.CornflowerBlue;
            this.labelVer.Location = new System.Drawing.Point(316, 66);
            this.labelVer.Name = "labelVer";
            this.labelVer.Size = new System.Drawing.Size(25, 15);
            this.labelVer.TabIndex = 15;
            this.labelVer.Text = "FW";
            // 
            // btnCalibrateFrame
            // 
            this.btnCalibrateFrame.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.btnCalibrateFrame.ForeColor = System.Drawing.SystemColors.ControlText;
            this.btnCalibrateFrame.Location = new System.Drawing.Point(5, 49);
            this.btnCalibrateFrame.Name = "btnCalibrateFrame";
            this.btnCalibrateFrame.Size = new System.Drawing.Size(155, 25);
            this.btnCalibrateFrame.TabIndex = 57;
            this.btnCalibrateFrame.Text = "Calibrate Frame";
            this.btnCalibrateFrame.UseVisualStyleBackColor = false;
            this.btnCalibrateFrame.MouseClick += new System.Windows.Forms.MouseEventHandler(this.btnCalibrateFrame_MouseClick);
            // 
            // groupBox_advanced
            // 
            this.groupBox_advanced.BackColor = System.Drawing.Color.Transparent;
            this.groupBox_advanced.Controls.Add(this.checkBox_debugLog);
            this.groupBox_advanced.Controls.Add(this.checkBox_renlatorGuideMode);
            this.groupBox_advanced.Controls.Add(this.checkBox_delRowNoise);
            this.groupBox_advanced.Controls.Add(this.chkBox_removeOverscan);
            this.groupBox_advanced.Controls.Add(this.btnCalibrateFrame);
            this.groupBox_advanced.ForeColor = System.Drawing.SystemColors.Info;
            this.groupBox_advanced.Location = new System.Drawing.Point(258, 94);
            this.groupBox_advanced.Name = "groupBox_advanced";
            this.groupBox_advanced.Size = new System.Drawing.Size(185, 191);
            this.groupBox_advanced.TabIndex = 61;
            this.groupBox_advanced.TabStop = false;
            this.groupBox_advanced.Text = "Advanced";
            // 
            // checkBox_debugLog
            // 
            this.checkBox_debugLog.AutoSize = true;
            this.checkBox_debugLog.BackColor = System.Drawing.Color.Transparent;
            this.checkBox_debugLog.ForeColor = System.Drawing.SystemColors.Info;
            this.checkBox_debugLog.Location = new System.Drawing.Point(7, 153);
            this.checkBox_debugLog.Name = "checkBox_debugLog";
            this.checkBox_debugLog.Size = new System.Drawing.Size(133, 19);
            this.checkBox_debugLog.TabIndex = 81;
            this.checkBox_debugLog.Text = "DDR Status Logger";
            this.checkBox_debugLog.UseVisualStyleBackColor = false;
            this.checkBox_debugLog.CheckedChanged += new System.EventHandler(this.checkBox_debugLog_CheckedChanged);
            // 
            // checkBox_renlatorGuideMode
            // 
            this.checkBox_renlatorGuideMode.Location = new System.Drawing.Point(7, 82);
            this.checkBox_renlatorGuideMode.Name = "checkBox_renlatorGuideMode";
            this.checkBox_renlatorGuideMode.Size = new System.Drawing.Size(188, 40);
            this.checkBox_renlatorGuideMode.TabIndex = 80;
            this.checkBox_renlatorGuideMode.Text = "Disable 12bit ADC to enable guiding port";
            this.checkBox_renlatorGuideMode.UseVisualStyleBackColor = true;
            // 
            // checkBox_delRowNoise
            // 
            this.checkBox_delRowNoise.AutoSize = true;
            this.checkBox_delRowNoise.Location = new System.Drawing.Point(7, 128);
            this.checkBox_delRowNoise.Name = "checkBox_delRowNoise";
            this.checkBox_delRowNoise.Size = new System.Drawing.Size(146, 19);
            this.checkBox_delRowNoise.TabIndex = 79;
            this.checkBox_delRowNoise.Text = "Row Noise Reduction";
            this.checkBox_delRowNoise.UseVisualStyleBackColor = true;
            // 
            // chkBox_removeOverscan
            // 
            this.chkBox_removeOverscan.AutoSize = true;
            this.chkBox_removeOverscan.Location = new System.Drawing.Point(7, 24);
            this.chkBox_removeOverscan.Name = "chkBox_removeOverscan";
            this.chkBox_removeOverscan.Size = new System.Drawing.Size(155, 19);
            this.chkBox_removeOverscan.TabIndex = 8;
            this.chkBox_removeOverscan.Text = "Remove OverScan Area";
            this.chkBox_removeOverscan.UseVisualStyleBackColor = true;
            // 
            // groupBox_gainOffset
            // 
            this.groupBox_gainOffset.BackColor = System.Drawing.Color.Transparent;
            this.groupBox_gainOffset.Controls.Add(this.label_presets);
            this.groupBox_gainOffset.Controls.Add(this.comboBox_presets);
            this.groupBox_gainOffset.Controls.Add(this.btnEditPresets);
            this.groupBox_gainOffset.Controls.Add(this.offsetValue);
            this.groupBox_gainOffset.Controls.Add(this.trackBar_offset);
            this.groupBox_gainOffset.Controls.Add(this.label_offset);
            this.groupBox_gainOffset.Controls.Add(this.trkBarGain);
            this.groupBox_gainOffset.Controls.Add(this.gainValue);
            this.groupBox_gainOffset.Controls.Add(this.labelGain);
            this.groupBox_gainOffset.ForeColor = System.Drawing.SystemColors.ButtonHighlight;
            this.groupBox_gainOffset.Location = new System.Drawing.Point(8, 94);
            this.groupBox_gainOffset.Name = "groupBox_gainOffset";
            this.groupBox_gainOffset.Size = new System.Drawing.Size(244, 108);
            this.groupBox_gainOffset.TabIndex = 63;
            this.groupBox_gainOffset.TabStop = false;
            this.groupBox_gainOffset.Text = "Gain/Offset Setting";
            // 
            // label_presets
            // 
            this.label_presets.AutoSize = true;
            this.label_presets.Location = new System.Drawing.Point(6, 25);
            this.label_presets.Name = "label_presets";
            this.label_presets.Size = new System.Drawing.Size(53, 15);
            this.label_presets.TabIndex = 82;
            this.label_presets.Text = "Presets:";
            // 
            // comboBox_presets
            // 
            this.comboBox_presets.BackColor = System.Drawing.SystemColors.Window;
            this.comboBox_presets.Cursor = System.Windows.Forms.Cursors.Hand;
            this.comboBox_presets.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBox_presets.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.comboBox_presets.FormattingEnabled = true;
            this.comboBox_presets.Location = new System.Drawing.Point(61, 21);
            this.comboBox_presets.Name = "comboBox_presets";
            this.comboBox_presets.Size = new System.Drawing.Size(110, 23);
            this.comboBox_presets.TabIndex = 81;
            this.comboBox_presets.SelectedIndexChanged += new System.EventHandler(this.comboBox_presets_SelectedIndexChanged);
            // 
            // btnEditPresets
            // 
            this.btnEditPresets.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.btnEditPresets.ForeColor = System.Drawing.SystemColors.ControlText;
            this.btnEditPresets.Location = new System.Drawing.Point(177, 21);
            this.btnEditPresets.Name = "btnEditPresets";
            this.btnEditPresets.Size = new System.Drawing.Size(43, 23);
            this.btnEditPresets.TabIndex = 78;
            this.btnEditPresets.Text = "Edit";
            this.btnEditPresets.UseVisualStyleBackColor = false;
            this.btnEditPresets.Click += new System.EventHandler(this.btnEditPresets_Click);
            // 
            // offsetValue
            // 
            this.offsetValue.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            this.offsetValue.AutoSize = true;
            this.offsetValue.Location = new System.Drawing.Point(178, 79);
            this.offsetValue.Name = "offsetValue";
            this.offsetValue.Size = new System.Drawing.Size(39, 15);
            this.offsetValue.TabIndex = 80;
            this.offsetValue.Text = "Offset";
            this.offsetValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // trackBar_offset
            // 
            this.trackBar_offset.AutoSize = false;
            this.trackBar_offset.BackColor = System.Drawing.SystemColors.ControlText;
            this.trackBar_offset.Location = new System.Drawing.Point(53, 79);
            this.trackBar_offset.Maximum = 255;
            this.trackBar_offset.Name = "trackBar_offset";
            this.trackBar_offset.Size = new System.Drawing.Size(123, 22);
            this.trackBar_offset.TabIndex = 79;
            this.trackBar_offset.TickStyle = System.Windows.Forms.TickStyle.None;
            this.trackBar_offset.ValueChanged += new System.EventHandler(this.trackBar_offset_ValueChanged);
            // 
            // label_offset
            // 
            this.label_offset.AutoSize = true;
            this.label_offset.Location = new System.Drawing.Point(5, 80);
            this.label_offset.Name = "label_offset";
            this.label_offset.Size = new System.Drawing.Size(42, 15);
            this.label_offset.TabIndex = 77;
            this.label_offset.Text = "Offset:";
            // 
            // trkBarGain
            // 
            this.trkBarGain.AutoSize = false;
            this.trkBarGain.BackColor = System.Drawing.Color.Black;
            this.trkBarGain.Location = new System.Drawing.Point(53, 51);
            this.trkBarGain.Maximum = 100;
            this.trkBarGain.Name = "trkBarGain";
            this.trkBarGain.Size = new System.Drawing.Size(123, 22);
            this.trkBarGain.TabIndex = 76;
            this.trkBarGain.TickStyle = System.Windows.Forms.TickStyle.None;
            this.trkBarGain.ValueChanged += new System.EventHandler(this.trkBarGain_ValueChanged);
            // 
            // gainValue
            // 
            this.gainValue.AutoSize = true;
            this.gainValue.BackColor = System.Drawing.Color.Transparent;
            this.gainValue.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.gainValue.ForeColor = System.Drawing.Color.White;
            this.gainValue.Location = new System.Drawing.Point(179, 52);
            this.gainValue.Name = "gainValue";
            this.gainValue.Size = new System.Drawing.Size(33, 15);
            this.gainValue.TabIndex = 74;
            this.gainValue.Text = "Gain";
            // 
            // labelGain
            // 
            this.labelGain.AutoSize = true;
            this.labelGain.BackColor = System.Drawing.Color.Transparent;
            this.labelGain.Font = new System.Drawing.Font("Arial", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.labelGain.ForeColor = System.Drawing.Color.White;
            this.labelGain.Location = new System.Drawing.Point(5, 52);
            this.labelGain.Name = "labelGain";
            this.labelGain.Size = new System.Drawing.Size(42, 16);
            this.labelGain.TabIndex = 75;
            this.labelGain.Text = "Gain:";
            // 
            // groupBox_bin
            // 
            this.groupBox_bin.BackColor = System.Drawing.Color.Transparent;
            this.groupBox_bin.Controls.Add(this.label_binMode);
            this.groupBox_bin.Controls.Add(this.raBtn_1x1);
            this.groupBox_bin.Controls.Add(this.raBtn_3x3);
            this.groupBox_bin.Controls.Add(this.raBtn_2x2);
            this.groupBox_bin.Controls.Add(this.raBtn_4x4);
            this.groupBox_bin.ForeColor = System.Drawing.SystemColors.ButtonHighlight;
            this.groupBox_bin.Location = new System.Drawing.Point(8, 208);
            this.groupBox_bin.Name = "groupBox_bin";
            this.groupBox_bin.Size = new System.Drawing.Size(244, 77);
            this.groupBox_bin.TabIndex = 64;
            this.groupBox_bin.TabStop = false;
            this.groupBox_bin.Text = "Binning Setting";
            // 
            // label_binMode
            // 
            this.label_binMode.AutoSize = true;
            this.label_binMode.Location = new System.Drawing.Point(5, 22);
            this.label_binMode.Name = "label_binMode";
            this.label_binMode.Size = new System.Drawing.Size(61, 15);
            this.label_binMode.TabIndex = 69;
            this.label_binMode.Text = "Bin Mode:";
            // 
            // raBtn_1x1
            // 
            this.raBtn_1x1.AutoSize = true;
            this.raBtn_1x1.Checked = true;
            this.raBtn_1x1.Location = new System.Drawing.Point(72, 20);
            this.raBtn_1x1.Name = "raBtn_1x1";
            this.raBtn_1x1.Size = new System.Drawing.Size(67, 19);
            this.raBtn_1x1.TabIndex = 65;
            this.raBtn_1x1.TabStop = true;
            this.raBtn_1x1.Text = "BIN 1*1";
            this.raBtn_1x1.UseVisualStyleBackColor = true;
            // 
            // raBtn_3x3
            // 
            this.raBtn_3x3.AutoSize = true;
            this.raBtn_3x3.Location = new System.Drawing.Point(72, 45);
            this.raBtn_3x3.Name = "raBtn_3x3";
            this.raBtn_3x3.Size = new System.Drawing.Size(67, 19);
            this.raBtn_3x3.TabIndex = 67;
            this.raBtn_3x3.Text = "BIN 3*3";
            this.raBtn_3x3.UseVisualStyleBackColor = true;
            // 
            // raBtn_2x2
            // 
            this.raBtn_2x2.AutoSize = true;
            this.raBtn_2x2.Location = new System.Drawing.Point(157, 20);
            this.raBtn_2x2.Name = "raBtn_2x2";
            this.raBtn_2x2.Size = new System.Drawing.Size(67, 19);
            this.raBtn_2x2.TabIndex = 66;
            this.raBtn_2x2.Text = "BIN 2*2";
            this.raBtn_2x2.UseVisualStyleBackColor = true;
            // 
            // raBtn_4x4
            // 
            this.raBtn_4x4.AutoSize = true;
            this.raBtn_4x4.Location = new System.Drawing.Point(157, 45);
            this.raBtn_4x4.Name = "raBtn_4x4";
            this.raBtn_4x4.Size = new System.Drawing.Size(67, 19);
            this.raBtn_4x4.TabIndex = 68;
            this.raBtn_4x4.Text = "BIN 4*4";
            this.raBtn_4x4.UseVisualStyleBackColor = true;
            // 
            // groupBox_speed
            // 
            this.groupBox_speed.BackColor = System.Drawing.Color.Transparent;
            this.groupBox_speed.Controls.Add(this.label_usbtraffic);
            this.groupBox_speed.Controls.Add(this.numericUpDown_usbtraffic);
            this.groupBox_speed.Controls.Add(this.panel_speed);
            this.groupBox_speed.ForeColor = System.Drawing.SystemColors.ButtonHighlight;
            this.groupBox_speed.Location = new System.Drawing.Point(8, 291);
            this.groupBox_speed.Name = "groupBox_speed";
            this.groupBox_speed.Size = new System.Drawing.Size(244, 80);
            this.groupBox_speed.TabIndex = 65;
            this.groupBox_speed.TabStop = false;
            this.groupBox_speed.Text = "Readout Speed";
            // 
            // label_usbtraffic
            // 
            this.label_usbtraffic.AutoSize = true;
            this.label_usbtraffic.Location = new System.Drawing.Point(5, 51);
            this.label_usbtraffic.Name = "label_usbtraffic";
            this.label_usbtraffic.Size = new System.Drawing.Size(68, 15);
            this.label_usbtraffic.TabIndex = 76;
            this.label_usbtraffic.Text = "USBTraffic:";
            // 
            // numericUpDown_usbtraffic
            // 
            this.numericUpDown_usbtraffic.Location = new System.Drawing.Point(82, 49);
            this.numericUpDown_usbtraffic.Name = "numericUpDown_usbtraffic";
            this.numericUpDown_usbtraffic.Size = new System.Drawing.Size(55, 21);
            this.numericUpDown_usbtraffic.TabIndex = 75;
            // 
            // panel_speed
            // 
            this.panel_speed.Controls.Add(this.label_speed);
            this.panel_speed.Controls.Add(this.raBtn_HighSpeed);
            this.panel_speed.Controls.Add(this.raBtn_lowSpeed);
            this.panel_speed.Location = new System.Drawing.Point(0, 17);
            this.panel_speed.Name = "panel_speed";
            this.panel_speed.Size = new System.Drawing.Size(221, 25);
            this.panel_speed.TabIndex = 70;
            // 
            // label_speed
            // 
            this.label_speed.AutoSize = true;
            this.label_speed.Location = new System.Drawing.Point(5, 5);
            this.label_speed.Name = "label_speed";
            this.label_speed.Size = new System.Drawing.Size(46, 15);
            this.label_speed.TabIndex = 70;
            this.label_speed.Text = "Speed:";
            // 
            // raBtn_HighSpeed
            // 
            this.raBtn_HighSpeed.AutoSize = true;
            this.raBtn_HighSpeed.Location = new System.Drawing.Point(72, 5);
            this.raBtn_HighSpeed.Name = "raBtn_HighSpeed";
            this.raBtn_HighSpeed.Size = new System.Drawing.Size(51, 19);
            this.raBtn_HighSpeed.TabIndex = 0;
            this.raBtn_HighSpeed.TabStop = true;
            this.raBtn_HighSpeed.Text = "High";
            this.raBtn_HighSpeed.UseVisualStyleBackColor = true;
            // 
            // raBtn_lowSpeed
            // 
            this.raBtn_lowSpeed.AutoSize = true;
            this.raBtn_lowSpeed.Checked = true;
            this.raBtn_lowSpeed.Location = new System.Drawing.Point(157, 3);
            this.raBtn_lowSpeed.Name = "raBtn_lowSpeed";
            this.raBtn_lowSpeed.Size = new System.Drawing.Size(48, 19);
            this.raBtn_lowSpeed.TabIndex = 2;
            this.raBtn_lowSpeed.TabStop = true;
            this.raBtn_lowSpeed.Text = "Low";
            this.raBtn_lowSpeed.UseVisualStyleBackColor = true;
            // 
            // groupBox_camchooser
            // 
            this.groupBox_camchooser.BackColor = System.Drawing.Color.Transparent;
            this.groupBox_camchooser.Controls.Add(this.label1);
            this.groupBox_camchooser.Controls.Add(this.label3);
            this.groupBox_camchooser.Controls.Add(this.coboCamereName);
            this.groupBox_camchooser.ForeColor = System.Drawing.SystemColors.ButtonHighlight;
            this.groupBox_camchooser.Location = new System.Drawing.Point(8, 8);
            this.groupBox_camchooser.Name = "groupBox_camchooser";
            this.groupBox_camchooser.Size = new System.Drawing.Size(296, 80);
            this.groupBox_camchooser.TabIndex = 66;
            this.groupBox_camchooser.TabStop = false;
            this.groupBox_camchooser.Text = "Camera chooser";
            // 
            // label1
            // 
            this.label1.BackColor = System.Drawing.Color.Transparent;
            this.label1.ForeColor = System.Drawing.Color.White;
            this.label1.Location = new System.Drawing.Point(5, 15);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(225, 25);
            this.label1.TabIndex = 17;
            this.label1.Text = "Please chose one camera to connect";
            this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // label3
            // 
            this.label3.BackColor = System.Drawing.Color.Transparent;
            this.label3.ForeColor = System.Drawing.Color.White;
            this.label3.Location = new System.Drawing.Point(5, 42);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(58, 25);
            this.label3.TabIndex = 19;
            this.label3.Text = "Camera:";
            this.label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // coboCamereName
            // 
            this.coboCamereName.BackColor = System.Drawing.SystemColors.Window;
            this.coboCamereName.Cursor = System.Windows.Forms.Cursors.Hand;
            this.coboCamereName.DisplayMember = "2";
            this.coboCamereName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.coboCamereName.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.coboCamereName.FormattingEnabled = true;
            this.coboCamereName.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.coboCamereName.Location = new System.Drawing.Point(66, 44);
            this.coboCamereName.Name = "coboCamereName";
            this.coboCamereName.Size = new System.Drawing.Size(217, 23);
            this.coboCamereName.TabIndex = 18;
            this.coboCamereName.SelectedIndexChanged += new System.EventHandler(this.coboCamereName_SelectedIndexChanged);
            // 
            // SetupDialogForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackgroundImage = global::ASCOM.TORVIRA.Properties.Resources.background;
            this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.ClientSize = new System.Drawing.Size(450, 379);
            this.Controls.Add(this.groupBox_camchooser);
            this.Controls.Add(this.groupBox_speed);
            this.Controls.Add(this.groupBox_bin);
            this.Controls.Add(this.groupBox_gainOffset);
            this.Controls.Add(this.groupBox_advanced);
            this.Controls.Add(this.labelVer);
            this.Controls.Add(this.picNORRETIA);
            this.Controls.Add(this.picASCOM);
            this.Controls.Add(this.cmdCancel);
            this.Controls.Add(this.cmdOK);
            this.Font = new System.Drawing.Font("Arial", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Skyvend Setup";
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picNORRETIA)).EndInit();
            this.groupBox_advanced.ResumeLayout(false);
            this.groupBox_advanced.PerformLayout();
            this.groupBox_gainOffset.ResumeLayout(false);
            this.groupBox_gainOffset.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar_offset)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.trkBarGain)).EndInit();
            this.groupBox_bin.ResumeLayout(false);
            this.groupBox_bin.PerformLayout();
            this.groupBox_speed.ResumeLayout(false);
            this.groupBox_speed.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_usbtraffic)).EndInit();
            this.panel_speed.ResumeLayout(false);
            this.panel_speed.PerformLayout();
            this.groupBox_camchooser.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;
        private System.Windows.Forms.PictureBox picASCOM;
        private System.Windows.Forms.PictureBox picNORRETIA;
        internal System.Windows.Forms.Label labelVer;
        private System.Windows.Forms.Button btnCalibrateFrame;
        private System.Windows.Forms.GroupBox groupBox_advanced;
        private System.Windows.Forms.CheckBox chkBox_removeOverscan;
        private System.Windows.Forms.GroupBox groupBox_gainOffset;
        private System.Windows.Forms.Label label_presets;
        private System.Windows.Forms.ComboBox comboBox_presets;
        private System.Windows.Forms.Button btnEditPresets;
        private System.Windows.Forms.Label offsetValue;
        private System.Windows.Forms.TrackBar trackBar_offset;
        private System.Windows.Forms.Label label_offset;
        public System.Windows.Forms.TrackBar trkBarGain;
        public System.Windows.Forms.Label gainValue;
        public System.Windows.Forms.Label labelGain;
        private System.Windows.Forms.GroupBox groupBox_bin;
        private System.Windows.Forms.GroupBox groupBox_speed;
        private System.Windows.Forms.GroupBox groupBox_camchooser;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label3;
        public System.Windows.Forms.ComboBox coboCamereName;
        private System.Windows.Forms.Label label_binMode;
        private System.Windows.Forms.RadioButton raBtn_1x1;
        private System.Windows.Forms.RadioButton raBtn_3x3;
        private System.Windows.Forms.RadioButton raBtn_2x2;
        private System.Windows.Forms.RadioButton raBtn_4x4;
        private System.Windows.Forms.Panel panel_speed;
        private System.Windows.Forms.RadioButton raBtn_HighSpeed;
        private System.Windows.Forms.RadioButton raBtn_lowSpeed;
        private System.Windows.Forms.NumericUpDown numericUpDown_usbtraffic;
        private System.Windows.Forms.Label label_speed;
        private System.Windows.Forms.Label label_usbtraffic;
        private System.Windows.Forms.CheckBox checkBox_delRowNoise;
        private System.Windows.Forms.CheckBox checkBox_renlatorGuideMode;
        private System.Windows.Forms.CheckBox checkBox_debugLog;
    }
}
