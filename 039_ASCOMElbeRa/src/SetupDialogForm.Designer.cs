// Also used for the NUnit tests.  To Include a form in the tests
// Target platform must .NET 4 Client profile
#if SETUP  || NUNIT

namespace ASCOM.ElbeRa
{
    partial class SetupDialogForm
    {
        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;
        private System.Windows.Forms.PictureBox picASCOM;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.CheckBox chkTrace;
        private System.Windows.Forms.ComboBox comboBoxComPort;
        private System.Windows.Forms.Button buttonHelp;
        private System.Windows.Forms.GroupBox groupBoxSite;
        private System.Windows.Forms.TextBox textBoxElevation;
        private System.Windows.Forms.Label labelElevation;
        private System.Windows.Forms.TextBox textBoxLongitude;
        private System.Windows.Forms.Label labelLongitude;
        private System.Windows.Forms.TextBox textBoxLatitude;
        private System.Windows.Forms.Label labelLatitude;
        private System.Windows.Forms.GroupBox groupBoxOptics;
        private System.Windows.Forms.NumericUpDown numericUpDownObstruction;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.NumericUpDown numericUpDownFocalLength;
        private System.Windows.Forms.Label labelFocalLength;
        private System.Windows.Forms.NumericUpDown numericUpDownAperture;
        private System.Windows.Forms.Label labelAperture;
        private System.Windows.Forms.ComboBox comboBoxTrackMode;
        private System.Windows.Forms.Label labelTrackMode;
        private System.Windows.Forms.Label labelVersion;
        private System.Windows.Forms.CheckBox checkBoxShowHc;

        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null)) {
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
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SetupDialogForm));
            this.cmdOK = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.picASCOM = new System.Windows.Forms.PictureBox();
            this.label2 = new System.Windows.Forms.Label();
            this.chkTrace = new System.Windows.Forms.CheckBox();
            this.comboBoxComPort = new System.Windows.Forms.ComboBox();
            this.buttonHelp = new System.Windows.Forms.Button();
            this.groupBoxSite = new System.Windows.Forms.GroupBox();
            this.comboBoxEW = new System.Windows.Forms.ComboBox();
            this.comboBoxNS = new System.Windows.Forms.ComboBox();
            this.textBoxElevation = new System.Windows.Forms.TextBox();
            this.labelElevation = new System.Windows.Forms.Label();
            this.textBoxLongitude = new System.Windows.Forms.TextBox();
            this.labelLongitude = new System.Windows.Forms.Label();
            this.textBoxLatitude = new System.Windows.Forms.TextBox();
            this.labelLatitude = new System.Windows.Forms.Label();
            this.groupBoxOptics = new System.Windows.Forms.GroupBox();
            this.numericUpDownObstruction = new System.Windows.Forms.NumericUpDown();
            this.label4 = new System.Windows.Forms.Label();
            this.numericUpDownFocalLength = new System.Windows.Forms.NumericUpDown();
            this.labelFocalLength = new System.Windows.Forms.Label();
            this.numericUpDownAperture = new System.Windows.Forms.NumericUpDown();
            this.labelAperture = new System.Windows.Forms.Label();
            this.comboBoxTrackMode = new System.Windows.Forms.ComboBox();
            this.labelTrackMode = new System.Windows.Forms.Label();
            this.labelVersion = new System.Windows.Forms.Label();
            this.checkBoxShowHc = new System.Windows.Forms.CheckBox();
            this.numericUpDownSlewSettleTime = new System.Windows.Forms.NumericUpDown();
            this.labelSlewSettleTime = new System.Windows.Forms.Label();
            this.toolTip = new System.Windows.Forms.ToolTip(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).BeginInit();
            this.groupBoxSite.SuspendLayout();
            this.groupBoxOptics.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownObstruction)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownFocalLength)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownAperture)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownSlewSettleTime)).BeginInit();
            this.SuspendLayout();
            // 
            // cmdOK
            // 
            this.cmdOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.Location = new System.Drawing.Point(260, 188);
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Size = new System.Drawing.Size(59, 24);
            this.cmdOK.TabIndex = 0;
            this.cmdOK.Text = "OK";
            this.cmdOK.UseVisualStyleBackColor = true;
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.Location = new System.Drawing.Point(195, 188);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(59, 25);
            this.cmdCancel.TabIndex = 1;
            this.cmdCancel.Text = "Cancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
            // 
            // picASCOM
            // 
            this.picASCOM.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.picASCOM.Cursor = System.Windows.Forms.Cursors.Hand;
            this.picASCOM.Image = global::ASCOM.ElbeRa.Properties.Resources.ASCOM;
            this.picASCOM.Location = new System.Drawing.Point(12, 157);
            this.picASCOM.Name = "picASCOM";
            this.picASCOM.Size = new System.Drawing.Size(48, 56);
            this.picASCOM.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.picASCOM.TabIndex = 3;
            this.picASCOM.TabStop = false;
            this.picASCOM.Click += new System.EventHandler(this.BrowseToAscom);
            this.picASCOM.DoubleClick += new System.EventHandler(this.BrowseToAscom);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(8, 15);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(50, 13);
            this.label2.TabIndex = 5;
            this.label2.Text = "Com Port";
            // 
            // chkTrace
            // 
            this.chkTrace.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.chkTrace.AutoSize = true;
            this.chkTrace.Location = new System.Drawing.Point(66, 193);
            this.chkTrace.Name = "chkTrace";
            this.chkTrace.Size = new System.Drawing.Size(64, 17);
            this.chkTrace.TabIndex = 6;
            this.chkTrace.Text = "Logging";
            this.toolTip.SetToolTip(this.chkTrace, "Check this to enable logging of driver information.\r\nThis will be useful for dia" +
        "gnosing mount control problems.\r\nLog files are in \"My Documents\\ASCOM\\Logs yyyy" +
        "-mm-dd\".");
            this.chkTrace.UseVisualStyleBackColor = true;
            // 
            // comboBoxComPort
            // 
            this.comboBoxComPort.FormattingEnabled = true;
            this.comboBoxComPort.Location = new System.Drawing.Point(66, 12);
            this.comboBoxComPort.Name = "comboBoxComPort";
            this.comboBoxComPort.Size = new System.Drawing.Size(62, 21);
            this.comboBoxComPort.TabIndex = 7;
            this.toolTip.SetToolTip(this.comboBoxComPort, "Set the serial port the mount is using.\r\nThe driver will only show ports where a" +
        "\r\nElbeRa mount has been detected\r\nso ensure that the mont is connected an" +
        "d turned on.");
            // 
            // buttonHelp
            // 
            this.buttonHelp.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.buttonHelp.Location = new System.Drawing.Point(130, 188);
            this.buttonHelp.Name = "buttonHelp";
            this.buttonHelp.Size = new System.Drawing.Size(59, 25);
            this.buttonHelp.TabIndex = 8;
            this.buttonHelp.Text = "Help";
            this.toolTip.SetToolTip(this.buttonHelp, "Click to show the help file.");
            this.buttonHelp.UseVisualStyleBackColor = true;
            this.buttonHelp.Click += new System.EventHandler(this.buttonHelp_Click);
            // 
            // groupBoxSite
            // 
            this.groupBoxSite.Controls.Add(this.comboBoxEW);
            this.groupBoxSite.Controls.Add(this.comboBoxNS);
            this.groupBoxSite.Controls.Add(this.textBoxElevation);
            this.groupBoxSite.Controls.Add(this.labelElevation);
            this.groupBoxSite.Controls.Add(this.textBoxLongitude);
            this.groupBoxSite.Controls.Add(this.labelLongitude);
            this.groupBoxSite.Controls.Add(this.textBoxLatitude);
            this.groupBoxSite.Controls.Add(this.labelLatitude);
            this.groupBoxSite.Location = new System.Drawing.Point(171, 39);
            this.groupBoxSite.Name = "groupBoxSite";
            this.groupBoxSite.Size = new System.Drawing.Size(148, 98);
            this.groupBoxSite.TabIndex = 9;
            this.groupBoxSite.TabStop = false;
            this.groupBoxSite.Text = "Site";
            // 
            // comboBoxEW
            // 
            this.comboBoxEW.DropDownWidth = 24;
            this.comboBoxEW.Items.AddRange(new object[] {
            "E",
            "W"});
            this.comboBoxEW.Location = new System.Drawing.Point(108, 43);
            this.comboBoxEW.Name = "comboBoxEW";
            this.comboBoxEW.Size = new System.Drawing.Size(34, 21);
            this.comboBoxEW.TabIndex = 9;
            this.comboBoxEW.Text = "W";
            this.toolTip.SetToolTip(this.comboBoxEW, "Set if the mount Longitude is East or West.\r\nThis will be read from the mount fo" +
        "r HC versions x.37.9 or more.");
            // 
            // comboBoxNS
            // 
            this.comboBoxNS.FormattingEnabled = true;
            this.comboBoxNS.Items.AddRange(new object[] {
            "N",
            "S"});
            this.comboBoxNS.Location = new System.Drawing.Point(108, 16);
            this.comboBoxNS.Name = "comboBoxNS";
            this.comboBoxNS.Size = new System.Drawing.Size(34, 21);
            this.comboBoxNS.TabIndex = 8;
            this.comboBoxNS.Text = "N";
            this.toolTip.SetToolTip(this.comboBoxNS, "Set if the mount is North or South of the equator.\r\nThis will be read from the m" +
        "ount for HC versions x.37.9 or more.");
            // 
            // textBoxElevation
            // 
            this.textBoxElevation.Location = new System.Drawing.Point(57, 70);
            this.textBoxElevation.Name = "textBoxElevation";
            this.textBoxElevation.Size = new System.Drawing.Size(49, 20);
            this.textBoxElevation.TabIndex = 5;
            this.toolTip.SetToolTip(this.textBoxElevation, "Set the mount elevation in metres.");
            // 
            // labelElevation
            // 
            this.labelElevation.AutoSize = true;
            this.labelElevation.Location = new System.Drawing.Point(6, 73);
            this.labelElevation.Name = "labelElevation";
            this.labelElevation.Size = new System.Drawing.Size(51, 13);
            this.labelElevation.TabIndex = 4;
            this.labelElevation.Text = "Elevation";
            // 
            // textBoxLongitude
            // 
            this.textBoxLongitude.Location = new System.Drawing.Point(57, 43);
            this.textBoxLongitude.Name = "textBoxLongitude";
            this.textBoxLongitude.Size = new System.Drawing.Size(49, 20);
            this.textBoxLongitude.TabIndex = 3;
            this.textBoxLongitude.Text = "118d 55\'";
            this.toolTip.SetToolTip(this.textBoxLongitude, "Set the mount Longitude.\r\nThis will be read from the mount for HC versions x.37." +
        "9 or more.");
            // 
            // labelLongitude
            // 
            this.labelLongitude.AutoSize = true;
            this.labelLongitude.Location = new System.Drawing.Point(3, 46);
            this.labelLongitude.Margin = new System.Windows.Forms.Padding(0);
            this.labelLongitude.Name = "labelLongitude";
            this.labelLongitude.Size = new System.Drawing.Size(54, 13);
            this.labelLongitude.TabIndex = 2;
            this.labelLongitude.Text = "Longitude";
            // 
            // textBoxLatitude
            // 
            this.textBoxLatitude.Location = new System.Drawing.Point(57, 17);
            this.textBoxLatitude.Name = "textBoxLatitude";
            this.textBoxLatitude.Size = new System.Drawing.Size(49, 20);
            this.textBoxLatitude.TabIndex = 1;
            this.textBoxLatitude.Text = "51d 43\'";
            this.toolTip.SetToolTip(this.textBoxLatitude, "Set the mount Latitude.\r\nThis will be read from the mount for HC versions x.37.9" +
        " or more.");
            // 
            // labelLatitude
            // 
            this.labelLatitude.AutoSize = true;
            this.labelLatitude.Location = new System.Drawing.Point(12, 21);
            this.labelLatitude.Name = "labelLatitude";
            this.labelLatitude.Size = new System.Drawing.Size(45, 13);
            this.labelLatitude.TabIndex = 0;
            this.labelLatitude.Text = "Latitude";
            // 
            // groupBoxOptics
            // 
            this.groupBoxOptics.Controls.Add(this.numericUpDownObstruction);
            this.groupBoxOptics.Controls.Add(this.label4);
            this.groupBoxOptics.Controls.Add(this.numericUpDownFocalLength);
            this.groupBoxOptics.Controls.Add(this.labelFocalLength);
            this.groupBoxOptics.Controls.Add(this.numericUpDownAperture);
            this.groupBoxOptics.Controls.Add(this.labelAperture);
            this.groupBoxOptics.Location = new System.Drawing.Point(11, 39);
            this.groupBoxOptics.Name = "groupBoxOptics";
            this.groupBoxOptics.Size = new System.Drawing.Size(154, 98);
            this.groupBoxOptics.TabIndex = 10;
            this.groupBoxOptics.TabStop = false;
            this.groupBoxOptics.Text = "Optics";
            // 
            // numericUpDownObstruction
            // 
            this.numericUpDownObstruction.Location = new System.Drawing.Point(101, 71);
            this.numericUpDownObstruction.Maximum = new decimal(new int[] {
            250,
            0,
            0,
            0});
            this.numericUpDownObstruction.Name = "numericUpDownObstruction";
            this.numericUpDownObstruction.Size = new System.Drawing.Size(44, 20);
            this.numericUpDownObstruction.TabIndex = 5;
            this.toolTip.SetToolTip(this.numericUpDownObstruction, "Set the telescope obstruction size in mm or 0 for a refractor.");
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(9, 73);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(86, 13);
            this.label4.TabIndex = 4;
            this.label4.Text = "Obstruction (mm)";
            // 
            // numericUpDownFocalLength
            // 
            this.numericUpDownFocalLength.Location = new System.Drawing.Point(101, 45);
            this.numericUpDownFocalLength.Maximum = new decimal(new int[] {
            5000,
            0,
            0,
            0});
            this.numericUpDownFocalLength.Minimum = new decimal(new int[] {
            10,
            0,
            0,
            0});
            this.numericUpDownFocalLength.Name = "numericUpDownFocalLength";
            this.numericUpDownFocalLength.Size = new System.Drawing.Size(44, 20);
            this.numericUpDownFocalLength.TabIndex = 3;
            this.toolTip.SetToolTip(this.numericUpDownFocalLength, "Set the telescope focal length in mm.");
            this.numericUpDownFocalLength.Value = new decimal(new int[] {
            10,
            0,
            0,
            0});
            // 
            // labelFocalLength
            // 
            this.labelFocalLength.AutoSize = true;
            this.labelFocalLength.Location = new System.Drawing.Point(1, 47);
            this.labelFocalLength.Name = "labelFocalLength";
            this.labelFocalLength.Size = new System.Drawing.Size(94, 13);
            this.labelFocalLength.TabIndex = 2;
            this.labelFocalLength.Text = "Focal Length (mm)";
            // 
            // numericUpDownAperture
            // 
            this.numericUpDownAperture.Location = new System.Drawing.Point(101, 19);
            this.numericUpDownAperture.Maximum = new decimal(new int[] {
            500,
            0,
            0,
            0});
            this.numericUpDownAperture.Minimum = new decimal(new int[] {
            10,
            0,
            0,
            0});
            this.numericUpDownAperture.Name = "numericUpDownAperture";
            this.numericUpDownAperture.Size = new System.Drawing.Size(44, 20);
            this.numericUpDownAperture.TabIndex = 1;
            this.toolTip.SetToolTip(this.numericUpDownAperture, "Set the Telescope aperture in mm.");
            this.numericUpDownAperture.Value = new decimal(new int[] {
            10,
            0,
            0,
            0});
            // 
            // labelAperture
            // 
            this.labelAperture.AutoSize = true;
            this.labelAperture.Location = new System.Drawing.Point(23, 21);
            this.labelAperture.Name = "labelAperture";
            this.labelAperture.Size = new System.Drawing.Size(72, 13);
            this.labelAperture.TabIndex = 0;
            this.labelAperture.Text = "Aperture (mm)";
            // 
            // comboBoxTrackMode
            // 
            this.comboBoxTrackMode.FormattingEnabled = true;
            this.comboBoxTrackMode.Items.AddRange(new object[] {
            "AltAz",
            "Equatorial"});
            this.comboBoxTrackMode.Location = new System.Drawing.Point(241, 12);
            this.comboBoxTrackMode.Name = "comboBoxTrackMode";
            this.comboBoxTrackMode.Size = new System.Drawing.Size(69, 21);
            this.comboBoxTrackMode.TabIndex = 12;
            this.comboBoxTrackMode.Text = "Equatorial";
            this.toolTip.SetToolTip(this.comboBoxTrackMode, "Set the Alignment Mode.  AltAz for a fork mount or\r\nEquatorial for an equatorial" +
        " mount.  This will be read from the\r\nmount for HC version x.37.9 or more.");
            // 
            // labelTrackMode
            // 
            this.labelTrackMode.AutoSize = true;
            this.labelTrackMode.Location = new System.Drawing.Point(183, 15);
            this.labelTrackMode.Name = "labelTrackMode";
            this.labelTrackMode.Size = new System.Drawing.Size(53, 13);
            this.labelTrackMode.TabIndex = 11;
            this.labelTrackMode.Text = "Alignment";
            // 
            // labelVersion
            // 
            this.labelVersion.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.labelVersion.AutoSize = true;
            this.labelVersion.Location = new System.Drawing.Point(202, 166);
            this.labelVersion.Name = "labelVersion";
            this.labelVersion.Size = new System.Drawing.Size(117, 13);
            this.labelVersion.TabIndex = 13;
            this.labelVersion.Text = "Version: 6.0.1234.5678";
            // 
            // checkBoxShowHc
            // 
            this.checkBoxShowHc.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.checkBoxShowHc.AutoSize = true;
            this.checkBoxShowHc.Checked = true;
            this.checkBoxShowHc.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkBoxShowHc.Location = new System.Drawing.Point(66, 165);
            this.checkBoxShowHc.Name = "checkBoxShowHc";
            this.checkBoxShowHc.Size = new System.Drawing.Size(71, 17);
            this.checkBoxShowHc.TabIndex = 17;
            this.checkBoxShowHc.Text = "Show HC";
            this.toolTip.SetToolTip(this.checkBoxShowHc, "Check this to show the small HC movement control window.");
            this.checkBoxShowHc.UseVisualStyleBackColor = true;
            // 
            // numericUpDownSlewSettleTime
            // 
            this.numericUpDownSlewSettleTime.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.numericUpDownSlewSettleTime.Location = new System.Drawing.Point(279, 143);
            this.numericUpDownSlewSettleTime.Name = "numericUpDownSlewSettleTime";
            this.numericUpDownSlewSettleTime.Size = new System.Drawing.Size(40, 20);
            this.numericUpDownSlewSettleTime.TabIndex = 18;
            this.toolTip.SetToolTip(this.numericUpDownSlewSettleTime, "Set the time the driver will wait after the mount has reported\r\nthat a slew has" +
        " finished  before reportin gthat it has finished.");
            // 
            // labelSlewSettleTime
            // 
            this.labelSlewSettleTime.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.labelSlewSettleTime.AutoSize = true;
            this.labelSlewSettleTime.Location = new System.Drawing.Point(160, 145);
            this.labelSlewSettleTime.Name = "labelSlewSettleTime";
            this.labelSlewSettleTime.Size = new System.Drawing.Size(117, 13);
            this.labelSlewSettleTime.TabIndex = 19;
            this.labelSlewSettleTime.Text = "Slew Settle Time (secs)";
            // 
            // SetupDialogForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(331, 224);
            this.Controls.Add(this.labelSlewSettleTime);
            this.Controls.Add(this.numericUpDownSlewSettleTime);
            this.Controls.Add(this.checkBoxShowHc);
            this.Controls.Add(this.labelVersion);
            this.Controls.Add(this.comboBoxTrackMode);
            this.Controls.Add(this.labelTrackMode);
            this.Controls.Add(this.groupBoxOptics);
            this.Controls.Add(this.groupBoxSite);
            this.Controls.Add(this.buttonHelp);
            this.Controls.Add(this.comboBoxComPort);
            this.Controls.Add(this.chkTrace);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.picASCOM);
            this.Controls.Add(this.cmdCancel);
            this.Controls.Add(this.cmdOK);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.HelpButton = true;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "ElbeRa Setup";
            this.HelpButtonClicked += new System.ComponentModel.CancelEventHandler(this.SetupDialogForm_HelpButtonClicked);
            this.Load += new System.EventHandler(this.SetupDialogForm_Load);
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).EndInit();
            this.groupBoxSite.ResumeLayout(false);
            this.groupBoxSite.PerformLayout();
            this.groupBoxOptics.ResumeLayout(false);
            this.groupBoxOptics.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownObstruction)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownFocalLength)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownAperture)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownSlewSettleTime)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion

        private System.Windows.Forms.NumericUpDown numericUpDownSlewSettleTime;
        private System.Windows.Forms.Label labelSlewSettleTime;
        private System.Windows.Forms.ComboBox comboBoxEW;
        private System.Windows.Forms.ComboBox comboBoxNS;
        private System.Windows.Forms.ToolTip toolTip;
    }
}
#endif // SETUP
