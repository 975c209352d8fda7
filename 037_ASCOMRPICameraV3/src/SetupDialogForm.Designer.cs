namespace ASCOM.RPI_Camera_V3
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

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SetupDialogForm));
            this.labelIntro = new System.Windows.Forms.Label();
            this.picASCOM = new System.Windows.Forms.PictureBox();
            this.labelIPAddress = new System.Windows.Forms.Label();
            this.textboxIPAddress = new System.Windows.Forms.TextBox();
            this.label11 = new System.Windows.Forms.Label();
            this.labelPort = new System.Windows.Forms.Label();
            this.textboxPort = new System.Windows.Forms.TextBox();
            this.label12 = new System.Windows.Forms.Label();
            this.labelBinning = new System.Windows.Forms.Label();
            this.comboboxBinning = new System.Windows.Forms.ComboBox();
            this.labelExposure = new System.Windows.Forms.Label();
            this.comboboxExposure = new System.Windows.Forms.ComboBox();
            this.labelAnalogGain = new System.Windows.Forms.Label();
            this.textboxAnalogGain = new System.Windows.Forms.TextBox();
            this.labelWhiteBalance = new System.Windows.Forms.Label();
            this.comboboxWhiteBalance = new System.Windows.Forms.ComboBox();
            this.labelImageFormat = new System.Windows.Forms.Label();
            this.comboboxImageFormat = new System.Windows.Forms.ComboBox();
            this.labelApplication = new System.Windows.Forms.Label();
            this.comboboxApplication = new System.Windows.Forms.ComboBox();
            this.labelConvertToFits = new System.Windows.Forms.Label();
            this.checkboxConvertToFits = new System.Windows.Forms.CheckBox();
            this.labelTracing = new System.Windows.Forms.Label();
            this.checkboxTracing = new System.Windows.Forms.CheckBox();
            this.labelDebugConsole = new System.Windows.Forms.Label();
            this.checkBoxDebugConsole = new System.Windows.Forms.CheckBox();
            this.labelVersion = new System.Windows.Forms.Label();
            this.cmdOK = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).BeginInit();
            this.SuspendLayout();
            // 
            // labelIntro
            // 
            this.labelIntro.Location = new System.Drawing.Point(12, 19);
            this.labelIntro.Name = "labelIntro";
            this.labelIntro.Size = new System.Drawing.Size(326, 18);
            this.labelIntro.TabIndex = 1;
            this.labelIntro.Text = "Please select the IP address and port number of your Raspberry Pi .";
            this.labelIntro.Click += new System.EventHandler(this.labelIntro_Click);
            // 
            // picASCOM
            // 
            this.picASCOM.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.picASCOM.Cursor = System.Windows.Forms.Cursors.Hand;
            this.picASCOM.Location = new System.Drawing.Point(392, 9);
            this.picASCOM.Name = "picASCOM";
            this.picASCOM.Size = new System.Drawing.Size(48, 56);
            this.picASCOM.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.picASCOM.TabIndex = 2;
            this.picASCOM.TabStop = false;
            this.picASCOM.Click += new System.EventHandler(this.picASCOM_Click);
            this.picASCOM.DoubleClick += new System.EventHandler(this.picASCOM_Click);
            // 
            // labelIPAddress
            // 
            this.labelIPAddress.AutoSize = true;
            this.labelIPAddress.Location = new System.Drawing.Point(12, 52);
            this.labelIPAddress.Name = "labelIPAddress";
            this.labelIPAddress.Size = new System.Drawing.Size(61, 13);
            this.labelIPAddress.TabIndex = 3;
            this.labelIPAddress.Text = "IP Address:";
            this.labelIPAddress.Click += new System.EventHandler(this.labelIPAddress_Click);
            // 
            // textboxIPAddress
            // 
            this.textboxIPAddress.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(32)))), ((int)(((byte)(32)))), ((int)(((byte)(32)))));
            this.textboxIPAddress.ForeColor = System.Drawing.Color.Red;
            this.textboxIPAddress.Location = new System.Drawing.Point(103, 49);
            this.textboxIPAddress.Name = "textboxIPAddress";
            this.textboxIPAddress.Size = new System.Drawing.Size(100, 20);
            this.textboxIPAddress.TabIndex = 4;
            this.textboxIPAddress.Tag = "IP Address";
            this.toolTip1.SetToolTip(this.textboxIPAddress, "Fill in the IP address of your Raspberry Pi, this can be found by typing hostname -I in a terminal session on your Pi.");
            this.textboxIPAddress.TextChanged += new System.EventHandler(this.textBoxIPAddress_TextChanged);
            // 
            // label11
            // 
            this.label11.AutoSize = true;
            this.label11.Location = new System.Drawing.Point(209, 93);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(105, 13);
            this.label11.TabIndex = 5;
            this.label11.Text = "1 - 65536, default 80";
            this.label11.Click += new System.EventHandler(this.label11_Click);
            // 
            // labelPort
            // 
            this.labelPort.AutoSize = true;
            this.labelPort.Location = new System.Drawing.Point(12, 93);
            this.labelPort.Name = "labelPort";
            this.labelPort.Size = new System.Drawing.Size(29, 13);
            this.labelPort.TabIndex = 6;
            this.labelPort.Text = "Port:";
            this.labelPort.Click += new System.EventHandler(this.labelPort_Click);
            // 
            // textboxPort
            // 
            this.textboxPort.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(32)))), ((int)(((byte)(32)))), ((int)(((byte)(32)))));
            this.textboxPort.ForeColor = System.Drawing.Color.Red;
            this.textboxPort.Location = new System.Drawing.Point(103, 90);
            this.textboxPort.Name = "textboxPort";
            this.textboxPort.Size = new System.Drawing.Size(100, 20);
            this.textboxPort.TabIndex = 7;
            this.textboxPort.Tag = "Port";
            this.toolTip1.SetToolTip(this.textboxPort, "Select the configured port for your web server on your Raspberry Pi, default value is 80 or 443 when a secure connection has been configured (via https)..");
            this.textboxPort.TextChanged += new System.EventHandler(this.textBoxPort_TextChanged);
            // 
            // label12
            // 
            this.label12.AutoSize = true;
            this.label12.Location = new System.Drawing.Point(209, 52);
            this.label12.Name = "label12";
            this.label12.Size = new System.Drawing.Size(120, 13);
            this.label12.TabIndex = 8;
            this.label12.Text = "IP address Raspberry Pi";
            this.label12.Click += new System.EventHandler(this.label12_Click);
            // 
            // labelBinning
            // 
            this.labelBinning.AutoSize = true;
            this.labelBinning.Location = new System.Drawing.Point(12, 135);
            this.labelBinning.Name = "labelBinning";
            this.labelBinning.Size = new System.Drawing.Size(45, 13);
            this.labelBinning.TabIndex = 9;
            this.labelBinning.Text = "Binning:";
            this.labelBinning.Click += new System.EventHandler(this.labelBinning_Click);
            // 
            // comboboxBinning
            // 
            this.comboboxBinning.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(32)))), ((int)(((byte)(32)))), ((int)(((byte)(32)))));
            this.comboboxBinning.ForeColor = System.Drawing.Color.Red;
            this.comboboxBinning.FormattingEnabled = true;
            this.comboboxBinning.Items.AddRange(new object[] {
            "1x1",
            "2x2",
            "3x3",
            "4x4"});
            this.comboboxBinning.Location = new System.Drawing.Point(103, 132);
            this.comboboxBinning.Name = "comboboxBinning";
            this.comboboxBinning.Size = new System.Drawing.Size(100, 21);
            this.comboboxBinning.TabIndex = 10;
            this.toolTip1.SetToolTip(this.comboboxBinning, "Select the desired binning factor. This might also be overwritten by a binning setting in your client application.");
            this.comboboxBinning.SelectedIndexChanged += new System.EventHandler(this.comboBoxBinning_SelectedIndexChanged);
            // 
            // labelExposure
            // 
            this.labelExposure.AutoSize = true;
            this.labelExposure.Location = new System.Drawing.Point(12, 178);
            this.labelExposure.Name = "labelExposure";
            this.labelExposure.Size = new System.Drawing.Size(54, 13);
            this.labelExposure.TabIndex = 11;
            this.labelExposure.Text = "Exposure:";
            this.labelExposure.Click += new System.EventHandler(this.labelExposure_Click);
            // 
            // comboboxExposure
            // 
            this.comboboxExposure.AutoCompleteCustomSource.AddRange(new string[] {
            "Auto",
            "Fireworks",
            "Night",
            "Nightpreview",
            "Raw",
            "Verylong"});
            this.comboboxExposure.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(32)))), ((int)(((byte)(32)))), ((int)(((byte)(32)))));
            this.comboboxExposure.ForeColor = System.Drawing.Color.Red;
            this.comboboxExposure.FormattingEnabled = true;
            this.comboboxExposure.Items.AddRange(new object[] {
            "Auto",
            "Fireworks",
            "Off",
            "Night",
            "Nightpreview",
            "Raw"});
            this.comboboxExposure.Location = new System.Drawing.Point(103, 175);
            this.comboboxExposure.Name = "comboboxExposure";
            this.comboboxExposure.Size = new System.Drawing.Size(100, 21);
            this.comboboxExposure.TabIndex = 12;
            this.toolTip1.SetToolTip(this.comboboxExposure, "Select the exposure mode, for astro-photography leave this setting on \"off\".");
            this.comboboxExposure.SelectedIndexChanged += new System.EventHandler(this.comboBoxExposure_SelectedIndexChanged);
            // 
            // labelAnalogGain
            // 
            this.labelAnalogGain.AutoSize = true;
            this.labelAnalogGain.Location = new System.Drawing.Point(12, 224);
            this.labelAnalogGain.Name = "labelAnalogGain";
            this.labelAnalogGain.Size = new System.Drawing.Size(68, 13);
            this.labelAnalogGain.TabIndex = 13;
            this.labelAnalogGain.Text = "Analog Gain:";
            this.labelAnalogGain.Click += new System.EventHandler(this.labelAnalogGain_Click);
            // 
            // textboxAnalogGain
            // 
            this.textboxAnalogGain.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(32)))), ((int)(((byte)(32)))), ((int)(((byte)(32)))));
            this.textboxAnalogGain.ForeColor = System.Drawing.Color.Red;
            this.textboxAnalogGain.Location = new System.Drawing.Point(103, 221);
            this.textboxAnalogGain.Name = "textboxAnalogGain";
            this.textboxAnalogGain.Size = new System.Drawing.Size(100, 20);
            this.textboxAnalogGain.TabIndex = 14;
            this.textboxAnalogGain.Tag = "";
            this.toolTip1.SetToolTip(this.textboxAnalogGain, "Select the desired analog gain for your camera sensor (this corresponse with an ISO setting for a DSLR). Selected value should be between 1 and 16.");
            this.textboxAnalogGain.TextChanged += new System.EventHandler(this.textBoxAnalogGain_TextChanged);
            // 
            // labelWhiteBalance
            // 
            this.labelWhiteBalance.AutoSize = true;
            this.labelWhiteBalance.Location = new System.Drawing.Point(12, 267);
            this.labelWhiteBalance.Name = "labelWhiteBalance";
            this.labelWhiteBalance.Size = new System.Drawing.Size(80, 13);
            this.labelWhiteBalance.TabIndex = 15;
            this.labelWhiteBalance.Text = "White Balance:";
            this.labelWhiteBalance.Click += new System.EventHandler(this.labelWhiteBalance_Click);
            // 
            // comboboxWhiteBalance
            // 
            this.comboboxWhiteBalance.AutoCompleteCustomSource.AddRange(new string[] {
            "Auto",
            "Cloud",
            "Flash",
            "Florescemt",
            "GreyWorld",
            "Horizon",
            "Incandescent",
            "Off",
            "Shade",
            "Tungsten",
            "Sun"});
            this.comboboxWhiteBalance.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(32)))), ((int)(((byte)(32)))), ((int)(((byte)(32)))));
            this.comboboxWhiteBalance.ForeColor = System.Drawing.Color.Red;
            this.comboboxWhiteBalance.FormattingEnabled = true;
            this.comboboxWhiteBalance.Items.AddRange(new object[] {
            "Auto",
            "Cloud",
            "Flash",
            "Fluorescent",
            "Greyworld",
            "Horizon",
            "Incandescent",
            "Off",
            "Shade",
            "Sun",
            "Tungsten"});
            this.comboboxWhiteBalance.Location = new System.Drawing.Point(103, 264);
            this.comboboxWhiteBalance.Name = "comboboxWhiteBalance";
            this.comboboxWhiteBalance.Size = new System.Drawing.Size(100, 21);
            this.comboboxWhiteBalance.TabIndex = 16;
            this.toolTip1.SetToolTip(this.comboboxWhiteBalance, "Select the desired white balance. For astro-photography it is recommended to switch it \"off\" or use the \"auto\" setting..");
            this.comboboxWhiteBalance.SelectedIndexChanged += new System.EventHandler(this.comboBoxWhiteBalance_SelectedIndexChanged);
            // 
            // labelImageFormat
            // 
            this.labelImageFormat.AutoSize = true;
            this.labelImageFormat.Location = new System.Drawing.Point(12, 311);
            this.labelImageFormat.Name = "labelImageFormat";
            this.labelImageFormat.Size = new System.Drawing.Size(74, 13);
            this.labelImageFormat.TabIndex = 17;
            this.labelImageFormat.Text = "Image Format:";
            this.labelImageFormat.Click += new System.EventHandler(this.labelImageFormat_Click);
            // 
            // comboboxImageFormat
            // 
            this.comboboxImageFormat.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(32)))), ((int)(((byte)(32)))), ((int)(((byte)(32)))));
            this.comboboxImageFormat.ForeColor = System.Drawing.Color.Red;
            this.comboboxImageFormat.FormattingEnabled = true;
            this.comboboxImageFormat.ItemHeight = 13;
            this.comboboxImageFormat.Items.AddRange(new object[] {
            "bmp",
            "png",
            "jpg (fastest)"});
            this.comboboxImageFormat.Location = new System.Drawing.Point(103, 308);
            this.comboboxImageFormat.Name = "comboboxImageFormat";
            this.comboboxImageFormat.Size = new System.Drawing.Size(100, 21);
            this.comboboxImageFormat.TabIndex = 19;
            this.toolTip1.SetToolTip(this.comboboxImageFormat, "Select the desired image format. JPG provides the fastest download (raw and 100% quality option is selected for jpg). Nevertheless the bmp option is available to use as well.");
            this.comboboxImageFormat.SelectedIndexChanged += new System.EventHandler(this.comboBoxImageFormat_SelectedIndexChanged);
            // 
            // labelApplication
            // 
            this.labelApplication.AutoSize = true;
            this.labelApplication.Location = new System.Drawing.Point(12, 358);
            this.labelApplication.Name = "labelApplication";
            this.labelApplication.Size = new System.Drawing.Size(62, 13);
            this.labelApplication.TabIndex = 20;
            this.labelApplication.Text = "Application:";
            this.labelApplication.Click += new System.EventHandler(this.labelApplication_Click);
            // 
            // comboboxApplication
            // 
            this.comboboxApplication.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(32)))), ((int)(((byte)(32)))), ((int)(((byte)(32)))));
            this.comboboxApplication.ForeColor = System.Drawing.Color.Red;
            this.comboboxApplication.FormattingEnabled = true;
            this.comboboxApplication.Items.AddRange(new object[] {
            "SGP < v3.1.0.480",
            "SGP (Newer Versions)",
            "Other"});
            this.comboboxApplication.Location = new System.Drawing.Point(103, 355);
            this.comboboxApplication.Name = "comboboxApplication";
            this.comboboxApplication.Size = new System.Drawing.Size(121, 21);
            this.comboboxApplication.TabIndex = 21;
            this.toolTip1.SetToolTip(this.comboboxApplication, resources.GetString("comboboxApplication.ToolTip"));
            this.comboboxApplication.SelectedIndexChanged += new System.EventHandler(this.comboBoxApplication_SelectedIndexChanged);
            // 
            // labelConvertToFits
            // 
            this.labelConvertToFits.AutoSize = true;
            this.labelConvertToFits.Location = new System.Drawing.Point(12, 454);
            this.labelConvertToFits.Name = "labelConvertToFits";
            this.labelConvertToFits.Size = new System.Drawing.Size(75, 13);
            this.labelConvertToFits.TabIndex = 24;
            this.labelConvertToFits.Text = "Convert to fits:";
            this.labelConvertToFits.Click += new System.EventHandler(this.labelConvertToFits_Click);
            // 
            // checkboxConvertToFits
            // 
            this.checkboxConvertToFits.AutoSize = true;
            this.checkboxConvertToFits.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(32)))), ((int)(((byte)(32)))), ((int)(((byte)(32)))));
            this.checkboxConvertToFits.Location = new System.Drawing.Point(103, 452);
            this.checkboxConvertToFits.Name = "checkboxConvertToFits";
            this.checkboxConvertToFits.Size = new System.Drawing.Size(15, 14);
            this.checkboxConvertToFits.TabIndex = 25;
            this.toolTip1.SetToolTip(this.checkboxConvertToFits, "Tick this option to enable conversion of the original image files into the fits file format (on the Raspberry Pi).");
            this.checkboxConvertToFits.UseVisualStyleBackColor = false;
            this.checkboxConvertToFits.CheckedChanged += new System.EventHandler(this.checkboxConvertToFits_CheckedChanged);
            // 
            // labelTracing
            // 
            this.labelTracing.AutoSize = true;
            this.labelTracing.Location = new System.Drawing.Point(12, 495);
            this.labelTracing.Name = "labelTracing";
            this.labelTracing.Size = new System.Drawing.Size(46, 13);
            this.labelTracing.TabIndex = 26;
            this.labelTracing.Text = "Tracing:";
            this.labelTracing.Click += new System.EventHandler(this.labelTracing_Click);
            // 
            // checkboxTracing
            // 
            this.checkboxTracing.AutoSize = true;
            this.checkboxTracing.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(32)))), ((int)(((byte)(32)))), ((int)(((byte)(32)))));
            this.checkboxTracing.Location = new System.Drawing.Point(103, 495);
            this.checkboxTracing.Name = "checkboxTracing";
            this.checkboxTracing.Size = new System.Drawing.Size(15, 14);
            this.checkboxTracing.TabIndex = 27;
            this.checkboxTracing.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.toolTip1.SetToolTip(this.checkboxTracing, "Tick this option to enable trace information of the ASCOM driver.");
            this.checkboxTracing.UseVisualStyleBackColor = false;
            this.checkboxTracing.CheckedChanged += new System.EventHandler(this.checkBoxTrace_CheckedChanged);
            // 
            // labelDebugConsole
            // 
            this.labelDebugConsole.AutoSize = true;
            this.labelDebugConsole.Location = new System.Drawing.Point(12, 536);
            this.labelDebugConsole.Name = "labelDebugConsole";
            this.labelDebugConsole.Size = new System.Drawing.Size(83, 13);
            this.labelDebugConsole.TabIndex = 28;
            this.labelDebugConsole.Text = "Dëbug Console:";
            this.labelDebugConsole.Click += new System.EventHandler(this.labelDebugConsole_Click);
            // 
            // checkBoxDebugConsole
            // 
            this.checkBoxDebugConsole.AutoSize = true;
            this.checkBoxDebugConsole.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(32)))), ((int)(((byte)(32)))), ((int)(((byte)(32)))));
            this.checkBoxDebugConsole.Location = new System.Drawing.Point(103, 536);
            this.checkBoxDebugConsole.Name = "checkBoxDebugConsole";
            this.checkBoxDebugConsole.Size = new System.Drawing.Size(15, 14);
            this.checkBoxDebugConsole.TabIndex = 29;
            this.toolTip1.SetToolTip(this.checkBoxDebugConsole, "Tick this option when the debug console should be displayed.");
            this.checkBoxDebugConsole.UseVisualStyleBackColor = false;
            this.checkBoxDebugConsole.CheckedChanged += new System.EventHandler(this.checkBoxDebugConsole_CheckedChanged);
            // 
            // labelVersion
            // 
            this.labelVersion.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.labelVersion.AutoSize = true;
            this.labelVersion.Location = new System.Drawing.Point(146, 641);
            this.labelVersion.Name = "labelVersion";
            this.labelVersion.Size = new System.Drawing.Size(72, 13);
            this.labelVersion.TabIndex = 30;
            this.labelVersion.Text = "Version: 1.7.3";
            this.labelVersion.Click += new System.EventHandler(this.labelVersion_Click);
            // 
            // cmdOK
            // 
            this.cmdOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdOK.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(32)))), ((int)(((byte)(32)))), ((int)(((byte)(32)))));
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.Location = new System.Drawing.Point(365, 591);
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Size = new System.Drawing.Size(59, 24);
            this.cmdOK.TabIndex = 31;
            this.cmdOK.Text = "OK";
            this.toolTip1.SetToolTip(this.cmdOK, "Press the Ok button to use the selected options.");
            this.cmdOK.UseVisualStyleBackColor = false;
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdCancel.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(32)))), ((int)(((byte)(32)))), ((int)(((byte)(32)))));
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.Location = new System.Drawing.Point(365, 619);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(59, 25);
            this.cmdCancel.TabIndex = 32;
            this.cmdCancel.Text = "Cancel";
            this.toolTip1.SetToolTip(this.cmdCancel, "Press the Cancel option to cancel the changed settings in this dialogue.");
            this.cmdCancel.UseVisualStyleBackColor = false;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
            // 
            // SetupDialogForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.Black;
            this.ClientSize = new System.Drawing.Size(436, 662);
            this.Controls.Add(this.labelIntro);
            this.Controls.Add(this.picASCOM);
            this.Controls.Add(this.labelIPAddress);
            this.Controls.Add(this.textboxIPAddress);
            this.Controls.Add(this.label11);
            this.Controls.Add(this.labelPort);
            this.Controls.Add(this.textboxPort);
            this.Controls.Add(this.label12);
            this.Controls.Add(this.labelBinning);
            this.Controls.Add(this.comboboxBinning);
            this.Controls.Add(this.labelExposure);
            this.Controls.Add(this.comboboxExposure);
            this.Controls.Add(this.labelAnalogGain);
            this.Controls.Add(this.textboxAnalogGain);
            this.Controls.Add(this.labelWhiteBalance);
            this.Controls.Add(this.comboboxWhiteBalance);
            this.Controls.Add(this.labelImageFormat);
            this.Controls.Add(this.comboboxImageFormat);
            this.Controls.Add(this.labelApplication);
            this.Controls.Add(this.comboboxApplication);
            this.Controls.Add(this.labelConvertToFits);
            this.Controls.Add(this.checkboxConvertToFits);
            this.Controls.Add(this.labelTracing);
            this.Controls.Add(this.checkboxTracing);
            this.Controls.Add(this.labelDebugConsole);
            this.Controls.Add(this.checkBoxDebugConsole);
            this.Controls.Add(this.labelVersion);
            this.Controls.Add(this.cmdOK);
            this.Controls.Add(this.cmdCancel);
            this.ForeColor = System.Drawing.Color.Red;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "RPI_Camera_V3 Setup";
            this.Load += new System.EventHandler(this.SetupDialogForm_Load);
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Label labelIntro;
        private System.Windows.Forms.PictureBox picASCOM;
        private System.Windows.Forms.Label labelIPAddress;
        private System.Windows.Forms.TextBox textboxIPAddress;
        private System.Windows.Forms.Label label11;
        private System.Windows.Forms.Label labelBinning;
        private System.Windows.Forms.ComboBox comboboxBinning;
        private System.Windows.Forms.Label label12;
        private System.Windows.Forms.Label labelPort;
        private System.Windows.Forms.TextBox textboxPort;
        private System.Windows.Forms.Label labelExposure;
        private System.Windows.Forms.ComboBox comboboxExposure;
        private System.Windows.Forms.Label labelAnalogGain;
        private System.Windows.Forms.TextBox textboxAnalogGain;
        private System.Windows.Forms.Label labelWhiteBalance;
        private System.Windows.Forms.ComboBox comboboxWhiteBalance;
        private System.Windows.Forms.Label labelImageFormat;
        private System.Windows.Forms.ComboBox comboboxImageFormat;
        private System.Windows.Forms.Label labelApplication;
        private System.Windows.Forms.ComboBox comboboxApplication;
        private System.Windows.Forms.Label labelConvertToFits;
        private System.Windows.Forms.CheckBox checkboxConvertToFits;
        private System.Windows.Forms.Label labelTracing;
        private System.Windows.Forms.CheckBox checkboxTracing;
        private System.Windows.Forms.Label labelDebugConsole;
        private System.Windows.Forms.CheckBox checkBoxDebugConsole;
        private System.Windows.Forms.Label labelVersion;
        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;
        private System.Windows.Forms.ToolTip toolTip1;
    }
}
