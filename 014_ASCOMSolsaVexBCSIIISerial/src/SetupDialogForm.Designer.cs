namespace ASCOM.SolsaVex.BCSIIISerial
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
            this.cmdOK = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.picASCOM = new System.Windows.Forms.PictureBox();
            this.label1 = new System.Windows.Forms.Label();
            this.comboBoxComPort = new System.Windows.Forms.ComboBox();
            this.picDL = new System.Windows.Forms.PictureBox();
            this.connectBtn = new System.Windows.Forms.Button();
            this.connectStatus = new System.Windows.Forms.TextBox();
            this.serialSettingsGroupBox = new System.Windows.Forms.GroupBox();
            this.disconnectBtn = new System.Windows.Forms.Button();
            this.label5 = new System.Windows.Forms.Label();
            this.conditionsGroupBox = new System.Windows.Forms.GroupBox();
            this.fetchBtn = new System.Windows.Forms.Button();
            this.panel13 = new System.Windows.Forms.Panel();
            this.voltageHighUpDown = new System.Windows.Forms.NumericUpDown();
            this.voltageLowUpDown = new System.Windows.Forms.NumericUpDown();
            this.label23 = new System.Windows.Forms.Label();
            this.voltageHighChkBox = new System.Windows.Forms.CheckBox();
            this.voltageLowChkBox = new System.Windows.Forms.CheckBox();
            this.label22 = new System.Windows.Forms.Label();
            this.saveBtn = new System.Windows.Forms.Button();
            this.label4 = new System.Windows.Forms.Label();
            this.panel9 = new System.Windows.Forms.Panel();
            this.pressureHighUpDown = new System.Windows.Forms.NumericUpDown();
            this.pressureLowUpDown = new System.Windows.Forms.NumericUpDown();
            this.label20 = new System.Windows.Forms.Label();
            this.pressureHighChkBox = new System.Windows.Forms.CheckBox();
            this.pressureLowChkBox = new System.Windows.Forms.CheckBox();
            this.label19 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.panel14 = new System.Windows.Forms.Panel();
            this.label21 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.panel10 = new System.Windows.Forms.Panel();
            this.label18 = new System.Windows.Forms.Label();
            this.panel1 = new System.Windows.Forms.Panel();
            this.panel11 = new System.Windows.Forms.Panel();
            this.humidityHighUpDown = new System.Windows.Forms.NumericUpDown();
            this.humidityLowUpDown = new System.Windows.Forms.NumericUpDown();
            this.label17 = new System.Windows.Forms.Label();
            this.humidityHighChkBox = new System.Windows.Forms.CheckBox();
            this.humidityLowChkBox = new System.Windows.Forms.CheckBox();
            this.label16 = new System.Windows.Forms.Label();
            this.panel3 = new System.Windows.Forms.Panel();
            this.cloudyUpDown = new System.Windows.Forms.NumericUpDown();
            this.label6 = new System.Windows.Forms.Label();
            this.cloudyChkBox = new System.Windows.Forms.CheckBox();
            this.veryCloudyChkBox = new System.Windows.Forms.CheckBox();
            this.label7 = new System.Windows.Forms.Label();
            this.veryCloudyUpDown = new System.Windows.Forms.NumericUpDown();
            this.panel12 = new System.Windows.Forms.Panel();
            this.label15 = new System.Windows.Forms.Label();
            this.panel8 = new System.Windows.Forms.Panel();
            this.label11 = new System.Windows.Forms.Label();
            this.panel5 = new System.Windows.Forms.Panel();
            this.rainSensetivity = new System.Windows.Forms.Label();
            this.rainSensitivityUpDown = new System.Windows.Forms.NumericUpDown();
            this.rainDpmUpDown = new System.Windows.Forms.NumericUpDown();
            this.rainDpmChkBox = new System.Windows.Forms.CheckBox();
            this.panel7 = new System.Windows.Forms.Panel();
            this.veryLightUpDown = new System.Windows.Forms.NumericUpDown();
            this.lightUpDown = new System.Windows.Forms.NumericUpDown();
            this.label13 = new System.Windows.Forms.Label();
            this.veryLightChkBox = new System.Windows.Forms.CheckBox();
            this.lightChkBox = new System.Windows.Forms.CheckBox();
            this.label12 = new System.Windows.Forms.Label();
            this.panel2 = new System.Windows.Forms.Panel();
            this.veryWindyUpDown = new System.Windows.Forms.NumericUpDown();
            this.veryWindyChkBox = new System.Windows.Forms.CheckBox();
            this.label10 = new System.Windows.Forms.Label();
            this.windyChkBox = new System.Windows.Forms.CheckBox();
            this.windyUpDown = new System.Windows.Forms.NumericUpDown();
            this.label9 = new System.Windows.Forms.Label();
            this.panel4 = new System.Windows.Forms.Panel();
            this.label8 = new System.Windows.Forms.Label();
            this.panel6 = new System.Windows.Forms.Panel();
            this.label14 = new System.Windows.Forms.Label();
            this.errorProvider = new System.Windows.Forms.ErrorProvider(this.components);
            this.log = new System.Windows.Forms.TextBox();
            this.btnPollState = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picDL)).BeginInit();
            this.serialSettingsGroupBox.SuspendLayout();
            this.conditionsGroupBox.SuspendLayout();
            this.panel13.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.voltageHighUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.voltageLowUpDown)).BeginInit();
            this.panel9.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pressureHighUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pressureLowUpDown)).BeginInit();
            this.panel14.SuspendLayout();
            this.panel10.SuspendLayout();
            this.panel1.SuspendLayout();
            this.panel11.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.humidityHighUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.humidityLowUpDown)).BeginInit();
            this.panel3.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.cloudyUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.veryCloudyUpDown)).BeginInit();
            this.panel12.SuspendLayout();
            this.panel8.SuspendLayout();
            this.panel5.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.rainSensitivityUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.rainDpmUpDown)).BeginInit();
            this.panel7.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.veryLightUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lightUpDown)).BeginInit();
            this.panel2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.veryWindyUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.windyUpDown)).BeginInit();
            this.panel4.SuspendLayout();
            this.panel6.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.errorProvider)).BeginInit();
            this.SuspendLayout();
            // 
            // cmdOK
            // 
            this.cmdOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.Enabled = false;
            this.cmdOK.Location = new System.Drawing.Point(251, 655);
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Size = new System.Drawing.Size(65, 25);
            this.cmdOK.TabIndex = 0;
            this.cmdOK.Text = "OK";
            this.cmdOK.UseVisualStyleBackColor = true;
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.Location = new System.Drawing.Point(322, 655);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(65, 25);
            this.cmdCancel.TabIndex = 1;
            this.cmdCancel.Text = "Cancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
            // 
            // picASCOM
            // 
            this.picASCOM.Cursor = System.Windows.Forms.Cursors.Hand;
            this.picASCOM.Image = ((System.Drawing.Image)(resources.GetObject("picASCOM.Image")));
            this.picASCOM.Location = new System.Drawing.Point(340, 18);
            this.picASCOM.Name = "picASCOM";
            this.picASCOM.Size = new System.Drawing.Size(48, 56);
            this.picASCOM.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.picASCOM.TabIndex = 3;
            this.picASCOM.TabStop = false;
            this.picASCOM.Click += new System.EventHandler(this.BrowseToAscom);
            this.picASCOM.DoubleClick += new System.EventHandler(this.BrowseToAscom);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(15, 21);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(53, 13);
            this.label1.TabIndex = 5;
            this.label1.Text = "COM Port";
            // 
            // comboBoxComPort
            // 
            this.comboBoxComPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxComPort.FormattingEnabled = true;
            this.comboBoxComPort.Location = new System.Drawing.Point(74, 17);
            this.comboBoxComPort.Name = "comboBoxComPort";
            this.comboBoxComPort.Size = new System.Drawing.Size(165, 21);
            this.comboBoxComPort.TabIndex = 7;
            // 
            // picDL
            // 
            this.picDL.Cursor = System.Windows.Forms.Cursors.Hand;
            this.picDL.Image = ((System.Drawing.Image)(resources.GetObject("picDL.Image")));
            this.picDL.Location = new System.Drawing.Point(269, 14);
            this.picDL.Name = "picDL";
            this.picDL.Size = new System.Drawing.Size(65, 65);
            this.picDL.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.picDL.TabIndex = 8;
            this.picDL.TabStop = false;
            this.picDL.Click += new System.EventHandler(this.picDL_Click);
            // 
            // connectBtn
            // 
            this.connectBtn.Enabled = false;
            this.connectBtn.Location = new System.Drawing.Point(73, 41);
            this.connectBtn.Name = "connectBtn";
            this.connectBtn.Size = new System.Drawing.Size(71, 23);
            this.connectBtn.TabIndex = 9;
            this.connectBtn.Text = "Connect";
            this.connectBtn.UseVisualStyleBackColor = true;
            this.connectBtn.Click += new System.EventHandler(this.ConnectBtn_Click);
            // 
            // connectStatus
            // 
            this.connectStatus.BackColor = System.Drawing.Color.Silver;
            this.connectStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.connectStatus.Enabled = false;
            this.connectStatus.Location = new System.Drawing.Point(219, 42);
            this.connectStatus.Name = "connectStatus";
            this.connectStatus.Size = new System.Drawing.Size(20, 20);
            this.connectStatus.TabIndex = 36;
            // 
            // serialSettingsGroupBox
            // 
            this.serialSettingsGroupBox.Controls.Add(this.disconnectBtn);
            this.serialSettingsGroupBox.Controls.Add(this.comboBoxComPort);
            this.serialSettingsGroupBox.Controls.Add(this.connectStatus);
            this.serialSettingsGroupBox.Controls.Add(this.label1);
            this.serialSettingsGroupBox.Controls.Add(this.connectBtn);
            this.serialSettingsGroupBox.Location = new System.Drawing.Point(13, 12);
            this.serialSettingsGroupBox.Name = "serialSettingsGroupBox";
            this.serialSettingsGroupBox.Size = new System.Drawing.Size(250, 71);
            this.serialSettingsGroupBox.TabIndex = 37;
            this.serialSettingsGroupBox.TabStop = false;
            this.serialSettingsGroupBox.Text = "Serial Settings";
            // 
            // disconnectBtn
            // 
            this.disconnectBtn.Enabled = false;
            this.disconnectBtn.Location = new System.Drawing.Point(146, 41);
            this.disconnectBtn.Name = "disconnectBtn";
            this.disconnectBtn.Size = new System.Drawing.Size(71, 23);
            this.disconnectBtn.TabIndex = 37;
            this.disconnectBtn.Text = "Disconnect";
            this.disconnectBtn.UseVisualStyleBackColor = true;
            this.disconnectBtn.Click += new System.EventHandler(this.DisconnectBtn_Click);
            // 
            // label5
            // 
            this.label5.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.label5.AutoSize = true;
            this.label5.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label5.Location = new System.Drawing.Point(22, 15);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(45, 15);
            this.label5.TabIndex = 15;
            this.label5.Text = "Clouds";
            // 
            // conditionsGroupBox
            // 
            this.conditionsGroupBox.Controls.Add(this.fetchBtn);
            this.conditionsGroupBox.Controls.Add(this.panel13);
            this.conditionsGroupBox.Controls.Add(this.saveBtn);
            this.conditionsGroupBox.Controls.Add(this.label4);
            this.conditionsGroupBox.Controls.Add(this.panel9);
            this.conditionsGroupBox.Controls.Add(this.label3);
            this.conditionsGroupBox.Controls.Add(this.panel14);
            this.conditionsGroupBox.Controls.Add(this.label2);
            this.conditionsGroupBox.Controls.Add(this.panel10);
            this.conditionsGroupBox.Controls.Add(this.panel1);
            this.conditionsGroupBox.Controls.Add(this.panel11);
            this.conditionsGroupBox.Controls.Add(this.panel3);
            this.conditionsGroupBox.Controls.Add(this.panel12);
            this.conditionsGroupBox.Controls.Add(this.panel8);
            this.conditionsGroupBox.Controls.Add(this.panel5);
            this.conditionsGroupBox.Controls.Add(this.panel7);
            this.conditionsGroupBox.Controls.Add(this.panel2);
            this.conditionsGroupBox.Controls.Add(this.panel4);
            this.conditionsGroupBox.Controls.Add(this.panel6);
            this.conditionsGroupBox.Enabled = false;
            this.conditionsGroupBox.Location = new System.Drawing.Point(13, 89);
            this.conditionsGroupBox.Name = "conditionsGroupBox";
            this.conditionsGroupBox.Size = new System.Drawing.Size(375, 437);
            this.conditionsGroupBox.TabIndex = 38;
            this.conditionsGroupBox.TabStop = false;
            this.conditionsGroupBox.Text = "Safe/Unsafe Conditions";
            // 
            // fetchBtn
            // 
            this.fetchBtn.Location = new System.Drawing.Point(191, 405);
            this.fetchBtn.Name = "fetchBtn";
            this.fetchBtn.Size = new System.Drawing.Size(171, 23);
            this.fetchBtn.TabIndex = 54;
            this.fetchBtn.Text = "Fetch";
            this.fetchBtn.UseVisualStyleBackColor = true;
            this.fetchBtn.Click += new System.EventHandler(this.fetchBtn_Click);
            // 
            // panel13
            // 
            this.panel13.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel13.Controls.Add(this.voltageHighUpDown);
            this.panel13.Controls.Add(this.voltageLowUpDown);
            this.panel13.Controls.Add(this.label23);
            this.panel13.Controls.Add(this.voltageHighChkBox);
            this.panel13.Controls.Add(this.voltageLowChkBox);
            this.panel13.Controls.Add(this.label22);
            this.panel13.Location = new System.Drawing.Point(105, 349);
            this.panel13.Name = "panel13";
            this.panel13.Size = new System.Drawing.Size(257, 50);
            this.panel13.TabIndex = 52;
            // 
            // voltageHighUpDown
            // 
            this.voltageHighUpDown.DecimalPlaces = 1;
            this.voltageHighUpDown.Location = new System.Drawing.Point(135, 25);
            this.voltageHighUpDown.Maximum = new decimal(new int[] { 2000, 0, 0, 0 });
            this.voltageHighUpDown.Minimum = new decimal(new int[] { 2000, 0, 0, -2147483648 });
            this.voltageHighUpDown.Name = "voltageHighUpDown";
            this.voltageHighUpDown.Size = new System.Drawing.Size(75, 20);
            this.voltageHighUpDown.TabIndex = 12;
            this.voltageHighUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.voltageHighUpDown.Validating += new System.ComponentModel.CancelEventHandler(this.voltageHighUpDown_Validating);
            // 
            // voltageLowUpDown
            // 
            this.voltageLowUpDown.DecimalPlaces = 1;
            this.voltageLowUpDown.Location = new System.Drawing.Point(135, 3);
            this.voltageLowUpDown.Maximum = new decimal(new int[] { 2000, 0, 0, 0 });
            this.voltageLowUpDown.Minimum = new decimal(new int[] { 2000, 0, 0, -2147483648 });
            this.voltageLowUpDown.Name = "voltageLowUpDown";
            this.voltageLowUpDown.Size = new System.Drawing.Size(75, 20);
            this.voltageLowUpDown.TabIndex = 11;
            this.voltageLowUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.voltageLowUpDown.Validating += new System.ComponentModel.CancelEventHandler(this.voltageLowUpDown_Validating);
            // 
            // label23
            // 
            this.label23.AutoSize = true;
            this.label23.Location = new System.Drawing.Point(212, 28);
            this.label23.Name = "label23";
            this.label23.Size = new System.Drawing.Size(14, 13);
            this.label23.TabIndex = 19;
            this.label23.Text = "V";
            // 
            // voltageHighChkBox
            // 
            this.voltageHighChkBox.AutoSize = true;
            this.voltageHighChkBox.Location = new System.Drawing.Point(11, 26);
            this.voltageHighChkBox.Name = "voltageHighChkBox";
            this.voltageHighChkBox.Size = new System.Drawing.Size(48, 17);
            this.voltageHighChkBox.TabIndex = 17;
            this.voltageHighChkBox.Text = "High";
            this.voltageHighChkBox.UseVisualStyleBackColor = true;
            // 
            // voltageLowChkBox
            // 
            this.voltageLowChkBox.AutoSize = true;
            this.voltageLowChkBox.Location = new System.Drawing.Point(11, 5);
            this.voltageLowChkBox.Name = "voltageLowChkBox";
            this.voltageLowChkBox.Size = new System.Drawing.Size(46, 17);
            this.voltageLowChkBox.TabIndex = 16;
            this.voltageLowChkBox.Text = "Low";
            this.voltageLowChkBox.UseVisualStyleBackColor = true;
            // 
            // label22
            // 
            this.label22.AutoSize = true;
            this.label22.Location = new System.Drawing.Point(212, 7);
            this.label22.Name = "label22";
            this.label22.Size = new System.Drawing.Size(14, 13);
            this.label22.TabIndex = 18;
            this.label22.Text = "V";
            // 
            // saveBtn
            // 
            this.saveBtn.Enabled = false;
            this.saveBtn.Location = new System.Drawing.Point(9, 405);
            this.saveBtn.Name = "saveBtn";
            this.saveBtn.Size = new System.Drawing.Size(176, 23);
            this.saveBtn.TabIndex = 53;
            this.saveBtn.Text = "Save";
            this.saveBtn.UseVisualStyleBackColor = true;
            this.saveBtn.Click += new System.EventHandler(this.saveThresholdsBtn_Click);
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label4.Location = new System.Drawing.Point(255, 24);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(38, 15);
            this.label4.TabIndex = 46;
            this.label4.Text = "Value";
            // 
            // panel9
            // 
            this.panel9.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel9.Controls.Add(this.pressureHighUpDown);
            this.panel9.Controls.Add(this.pressureLowUpDown);
            this.panel9.Controls.Add(this.label20);
            this.panel9.Controls.Add(this.pressureHighChkBox);
            this.panel9.Controls.Add(this.pressureLowChkBox);
            this.panel9.Controls.Add(this.label19);
            this.panel9.Location = new System.Drawing.Point(105, 298);
            this.panel9.Name = "panel9";
            this.panel9.Size = new System.Drawing.Size(257, 50);
            this.panel9.TabIndex = 50;
            // 
            // pressureHighUpDown
            // 
            this.pressureHighUpDown.DecimalPlaces = 1;
            this.pressureHighUpDown.Location = new System.Drawing.Point(135, 24);
            this.pressureHighUpDown.Maximum = new decimal(new int[] { 2000, 0, 0, 0 });
            this.pressureHighUpDown.Minimum = new decimal(new int[] { 2000, 0, 0, -2147483648 });
            this.pressureHighUpDown.Name = "pressureHighUpDown";
            this.pressureHighUpDown.Size = new System.Drawing.Size(75, 20);
            this.pressureHighUpDown.TabIndex = 12;
            this.pressureHighUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.pressureHighUpDown.Validating += new System.ComponentModel.CancelEventHandler(this.pressureHighUpDown_Validating);
            // 
            // pressureLowUpDown
            // 
            this.pressureLowUpDown.DecimalPlaces = 1;
            this.pressureLowUpDown.Location = new System.Drawing.Point(135, 2);
            this.pressureLowUpDown.Maximum = new decimal(new int[] { 2000, 0, 0, 0 });
            this.pressureLowUpDown.Minimum = new decimal(new int[] { 2000, 0, 0, -2147483648 });
            this.pressureLowUpDown.Name = "pressureLowUpDown";
            this.pressureLowUpDown.Size = new System.Drawing.Size(75, 20);
            this.pressureLowUpDown.TabIndex = 11;
            this.pressureLowUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.pressureLowUpDown.Validating += new System.ComponentModel.CancelEventHandler(this.pressureLowUpDown_Validating);
            // 
            // label20
            // 
            this.label20.AutoSize = true;
            this.label20.Location = new System.Drawing.Point(212, 27);
            this.label20.Name = "label20";
            this.label20.Size = new System.Drawing.Size(26, 13);
            this.label20.TabIndex = 19;
            this.label20.Text = "hPa";
            // 
            // pressureHighChkBox
            // 
            this.pressureHighChkBox.AutoSize = true;
            this.pressureHighChkBox.Location = new System.Drawing.Point(11, 26);
            this.pressureHighChkBox.Name = "pressureHighChkBox";
            this.pressureHighChkBox.Size = new System.Drawing.Size(48, 17);
            this.pressureHighChkBox.TabIndex = 17;
            this.pressureHighChkBox.Text = "High";
            this.pressureHighChkBox.UseVisualStyleBackColor = true;
            // 
            // pressureLowChkBox
            // 
            this.pressureLowChkBox.AutoSize = true;
            this.pressureLowChkBox.Location = new System.Drawing.Point(11, 5);
            this.pressureLowChkBox.Name = "pressureLowChkBox";
            this.pressureLowChkBox.Size = new System.Drawing.Size(46, 17);
            this.pressureLowChkBox.TabIndex = 16;
            this.pressureLowChkBox.Text = "Low";
            this.pressureLowChkBox.UseVisualStyleBackColor = true;
            // 
            // label19
            // 
            this.label19.AutoSize = true;
            this.label19.Location = new System.Drawing.Point(212, 6);
            this.label19.Name = "label19";
            this.label19.Size = new System.Drawing.Size(26, 13);
            this.label19.TabIndex = 18;
            this.label19.Text = "hPa";
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label3.Location = new System.Drawing.Point(118, 24);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(67, 15);
            this.label3.TabIndex = 45;
            this.label3.Text = "Close Roof";
            // 
            // panel14
            // 
            this.panel14.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel14.Controls.Add(this.label21);
            this.panel14.Location = new System.Drawing.Point(10, 349);
            this.panel14.Name = "panel14";
            this.panel14.Size = new System.Drawing.Size(94, 50);
            this.panel14.TabIndex = 51;
            // 
            // label21
            // 
            this.label21.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.label21.AutoSize = true;
            this.label21.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label21.Location = new System.Drawing.Point(21, 16);
            this.label21.Name = "label21";
            this.label21.Size = new System.Drawing.Size(48, 15);
            this.label21.TabIndex = 15;
            this.label21.Text = "Voltage";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label2.Location = new System.Drawing.Point(25, 24);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(62, 15);
            this.label2.TabIndex = 44;
            this.label2.Text = "Threshold";
            // 
            // panel10
            // 
            this.panel10.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel10.Controls.Add(this.label18);
            this.panel10.Location = new System.Drawing.Point(10, 298);
            this.panel10.Name = "panel10";
            this.panel10.Size = new System.Drawing.Size(94, 50);
            this.panel10.TabIndex = 49;
            // 
            // label18
            // 
            this.label18.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.label18.AutoSize = true;
            this.label18.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label18.Location = new System.Drawing.Point(17, 17);
            this.label18.Name = "label18";
            this.label18.Size = new System.Drawing.Size(56, 15);
            this.label18.TabIndex = 15;
            this.label18.Text = "Pressure";
            // 
            // panel1
            // 
            this.panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel1.Controls.Add(this.label5);
            this.panel1.Location = new System.Drawing.Point(10, 43);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(94, 50);
            this.panel1.TabIndex = 39;
            // 
            // panel11
            // 
            this.panel11.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel11.Controls.Add(this.humidityHighUpDown);
            this.panel11.Controls.Add(this.humidityLowUpDown);
            this.panel11.Controls.Add(this.label17);
            this.panel11.Controls.Add(this.humidityHighChkBox);
            this.panel11.Controls.Add(this.humidityLowChkBox);
            this.panel11.Controls.Add(this.label16);
            this.panel11.Location = new System.Drawing.Point(105, 247);
            this.panel11.Name = "panel11";
            this.panel11.Size = new System.Drawing.Size(257, 50);
            this.panel11.TabIndex = 48;
            // 
            // humidityHighUpDown
            // 
            this.humidityHighUpDown.DecimalPlaces = 1;
            this.humidityHighUpDown.Location = new System.Drawing.Point(135, 25);
            this.humidityHighUpDown.Maximum = new decimal(new int[] { 2000, 0, 0, 0 });
            this.humidityHighUpDown.Minimum = new decimal(new int[] { 2000, 0, 0, -2147483648 });
            this.humidityHighUpDown.Name = "humidityHighUpDown";
            this.humidityHighUpDown.Size = new System.Drawing.Size(75, 20);
            this.humidityHighUpDown.TabIndex = 12;
            this.humidityHighUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.humidityHighUpDown.Validating += new System.ComponentModel.CancelEventHandler(this.humidityHighUpDown_Validating);
            // 
            // humidityLowUpDown
            // 
            this.humidityLowUpDown.DecimalPlaces = 1;
            this.humidityLowUpDown.Location = new System.Drawing.Point(135, 3);
            this.humidityLowUpDown.Maximum = new decimal(new int[] { 2000, 0, 0, 0 });
            this.humidityLowUpDown.Minimum = new decimal(new int[] { 2000, 0, 0, -2147483648 });
            this.humidityLowUpDown.Name = "humidityLowUpDown";
            this.humidityLowUpDown.Size = new System.Drawing.Size(75, 20);
            this.humidityLowUpDown.TabIndex = 11;
            this.humidityLowUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.humidityLowUpDown.Validating += new System.ComponentModel.CancelEventHandler(this.humidityLowUpDown_Validating);
            // 
            // label17
            // 
            this.label17.AutoSize = true;
            this.label17.Location = new System.Drawing.Point(212, 28);
            this.label17.Name = "label17";
            this.label17.Size = new System.Drawing.Size(15, 13);
            this.label17.TabIndex = 19;
            this.label17.Text = "%";
            // 
            // humidityHighChkBox
            // 
            this.humidityHighChkBox.AutoSize = true;
            this.humidityHighChkBox.Location = new System.Drawing.Point(11, 26);
            this.humidityHighChkBox.Name = "humidityHighChkBox";
            this.humidityHighChkBox.Size = new System.Drawing.Size(48, 17);
            this.humidityHighChkBox.TabIndex = 17;
            this.humidityHighChkBox.Text = "High";
            this.humidityHighChkBox.UseVisualStyleBackColor = true;
            // 
            // humidityLowChkBox
            // 
            this.humidityLowChkBox.AutoSize = true;
            this.humidityLowChkBox.Location = new System.Drawing.Point(11, 5);
            this.humidityLowChkBox.Name = "humidityLowChkBox";
            this.humidityLowChkBox.Size = new System.Drawing.Size(46, 17);
            this.humidityLowChkBox.TabIndex = 16;
            this.humidityLowChkBox.Text = "Low";
            this.humidityLowChkBox.UseVisualStyleBackColor = true;
            // 
            // label16
            // 
            this.label16.AutoSize = true;
            this.label16.Location = new System.Drawing.Point(212, 7);
            this.label16.Name = "label16";
            this.label16.Size = new System.Drawing.Size(15, 13);
            this.label16.TabIndex = 18;
            this.label16.Text = "%";
            // 
            // panel3
            // 
            this.panel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel3.Controls.Add(this.cloudyUpDown);
            this.panel3.Controls.Add(this.label6);
            this.panel3.Controls.Add(this.cloudyChkBox);
            this.panel3.Controls.Add(this.veryCloudyChkBox);
            this.panel3.Controls.Add(this.label7);
            this.panel3.Controls.Add(this.veryCloudyUpDown);
            this.panel3.Location = new System.Drawing.Point(105, 43);
            this.panel3.Name = "panel3";
            this.panel3.Size = new System.Drawing.Size(257, 50);
            this.panel3.TabIndex = 40;
            // 
            // cloudyUpDown
            // 
            this.cloudyUpDown.DecimalPlaces = 1;
            this.cloudyUpDown.Location = new System.Drawing.Point(135, 3);
            this.cloudyUpDown.Maximum = new decimal(new int[] { 2000, 0, 0, 0 });
            this.cloudyUpDown.Minimum = new decimal(new int[] { 2000, 0, 0, -2147483648 });
            this.cloudyUpDown.Name = "cloudyUpDown";
            this.cloudyUpDown.Size = new System.Drawing.Size(76, 20);
            this.cloudyUpDown.TabIndex = 11;
            this.cloudyUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.cloudyUpDown.Validating += new System.ComponentModel.CancelEventHandler(this.cloudyUpDown_Validating);
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point(213, 7);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(18, 13);
            this.label6.TabIndex = 18;
            this.label6.Text = "°C";
            // 
            // cloudyChkBox
            // 
            this.cloudyChkBox.AutoSize = true;
            this.cloudyChkBox.Location = new System.Drawing.Point(11, 5);
            this.cloudyChkBox.Name = "cloudyChkBox";
            this.cloudyChkBox.Size = new System.Drawing.Size(58, 17);
            this.cloudyChkBox.TabIndex = 16;
            this.cloudyChkBox.Text = "Cloudy";
            this.cloudyChkBox.UseVisualStyleBackColor = true;
            // 
            // veryCloudyChkBox
            // 
            this.veryCloudyChkBox.AutoSize = true;
            this.veryCloudyChkBox.Location = new System.Drawing.Point(11, 26);
            this.veryCloudyChkBox.Name = "veryCloudyChkBox";
            this.veryCloudyChkBox.Size = new System.Drawing.Size(82, 17);
            this.veryCloudyChkBox.TabIndex = 17;
            this.veryCloudyChkBox.Text = "Very Cloudy";
            this.veryCloudyChkBox.UseVisualStyleBackColor = true;
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point(213, 28);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(18, 13);
            this.label7.TabIndex = 19;
            this.label7.Text = "°C";
            // 
            // veryCloudyUpDown
            // 
            this.veryCloudyUpDown.DecimalPlaces = 1;
            this.veryCloudyUpDown.Location = new System.Drawing.Point(135, 25);
            this.veryCloudyUpDown.Maximum = new decimal(new int[] { 2000, 0, 0, 0 });
            this.veryCloudyUpDown.Minimum = new decimal(new int[] { 2000, 0, 0, -2147483648 });
            this.veryCloudyUpDown.Name = "veryCloudyUpDown";
            this.veryCloudyUpDown.Size = new System.Drawing.Size(76, 20);
            this.veryCloudyUpDown.TabIndex = 12;
            this.veryCloudyUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.veryCloudyUpDown.Validating += new System.ComponentModel.CancelEventHandler(this.veryCloudyUpDown_Validating);
            // 
            // panel12
            // 
            this.panel12.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel12.Controls.Add(this.label15);
            this.panel12.Location = new System.Drawing.Point(10, 247);
            this.panel12.Name = "panel12";
            this.panel12.Size = new System.Drawing.Size(94, 50);
            this.panel12.TabIndex = 47;
            // 
            // label15
            // 
            this.label15.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.label15.AutoSize = true;
            this.label15.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label15.Location = new System.Drawing.Point(18, 17);
            this.label15.Name = "label15";
            this.label15.Size = new System.Drawing.Size(55, 15);
            this.label15.TabIndex = 15;
            this.label15.Text = "Humidity";
            // 
            // panel8
            // 
            this.panel8.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel8.Controls.Add(this.label11);
            this.panel8.Location = new System.Drawing.Point(10, 145);
            this.panel8.Name = "panel8";
            this.panel8.Size = new System.Drawing.Size(94, 50);
            this.panel8.TabIndex = 43;
            // 
            // label11
            // 
            this.label11.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.label11.AutoSize = true;
            this.label11.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label11.Location = new System.Drawing.Point(15, 16);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(65, 15);
            this.label11.TabIndex = 15;
            this.label11.Text = "Brightness";
            // 
            // panel5
            // 
            this.panel5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel5.Controls.Add(this.rainSensetivity);
            this.panel5.Controls.Add(this.rainSensitivityUpDown);
            this.panel5.Controls.Add(this.rainDpmUpDown);
            this.panel5.Controls.Add(this.rainDpmChkBox);
            this.panel5.Location = new System.Drawing.Point(105, 196);
            this.panel5.Name = "panel5";
            this.panel5.Size = new System.Drawing.Size(257, 50);
            this.panel5.TabIndex = 46;
            // 
            // rainSensetivity
            // 
            this.rainSensetivity.AutoSize = true;
            this.rainSensetivity.Location = new System.Drawing.Point(28, 26);
            this.rainSensetivity.Name = "rainSensetivity";
            this.rainSensetivity.Size = new System.Drawing.Size(54, 13);
            this.rainSensetivity.TabIndex = 40;
            this.rainSensetivity.Text = "Sensitivity";
            // 
            // rainSensitivityUpDown
            // 
            this.rainSensitivityUpDown.DecimalPlaces = 1;
            this.rainSensitivityUpDown.Location = new System.Drawing.Point(135, 25);
            this.rainSensitivityUpDown.Maximum = new decimal(new int[] { 2000, 0, 0, 0 });
            this.rainSensitivityUpDown.Minimum = new decimal(new int[] { 2000, 0, 0, -2147483648 });
            this.rainSensitivityUpDown.Name = "rainSensitivityUpDown";
            this.rainSensitivityUpDown.Size = new System.Drawing.Size(75, 20);
            this.rainSensitivityUpDown.TabIndex = 12;
            this.rainSensitivityUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.rainSensitivityUpDown.Validating += new System.ComponentModel.CancelEventHandler(this.rainSensitivityUpDown_Validating);
            // 
            // rainDpmUpDown
            // 
            this.rainDpmUpDown.DecimalPlaces = 1;
            this.rainDpmUpDown.Location = new System.Drawing.Point(135, 3);
            this.rainDpmUpDown.Maximum = new decimal(new int[] { 2000, 0, 0, 0 });
            this.rainDpmUpDown.Minimum = new decimal(new int[] { 2000, 0, 0, -2147483648 });
            this.rainDpmUpDown.Name = "rainDpmUpDown";
            this.rainDpmUpDown.Size = new System.Drawing.Size(75, 20);
            this.rainDpmUpDown.TabIndex = 11;
            this.rainDpmUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.rainDpmUpDown.Validating += new System.ComponentModel.CancelEventHandler(this.rainDpmUpDown_Validating);
            // 
            // rainDpmChkBox
            // 
            this.rainDpmChkBox.AutoCheck = false;
            this.rainDpmChkBox.AutoSize = true;
            this.rainDpmChkBox.Location = new System.Drawing.Point(11, 5);
            this.rainDpmChkBox.Name = "rainDpmChkBox";
            this.rainDpmChkBox.Size = new System.Drawing.Size(75, 17);
            this.rainDpmChkBox.TabIndex = 16;
            this.rainDpmChkBox.Text = "Drops/min";
            this.rainDpmChkBox.UseVisualStyleBackColor = true;
            // 
            // panel7
            // 
            this.panel7.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel7.Controls.Add(this.veryLightUpDown);
            this.panel7.Controls.Add(this.lightUpDown);
            this.panel7.Controls.Add(this.label13);
            this.panel7.Controls.Add(this.veryLightChkBox);
            this.panel7.Controls.Add(this.lightChkBox);
            this.panel7.Controls.Add(this.label12);
            this.panel7.Location = new System.Drawing.Point(105, 145);
            this.panel7.Name = "panel7";
            this.panel7.Size = new System.Drawing.Size(257, 50);
            this.panel7.TabIndex = 44;
            // 
            // veryLightUpDown
            // 
            this.veryLightUpDown.DecimalPlaces = 1;
            this.veryLightUpDown.Location = new System.Drawing.Point(135, 25);
            this.veryLightUpDown.Maximum = new decimal(new int[] { 2000, 0, 0, 0 });
            this.veryLightUpDown.Minimum = new decimal(new int[] { 2000, 0, 0, -2147483648 });
            this.veryLightUpDown.Name = "veryLightUpDown";
            this.veryLightUpDown.Size = new System.Drawing.Size(75, 20);
            this.veryLightUpDown.TabIndex = 12;
            this.veryLightUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.veryLightUpDown.Validating += new System.ComponentModel.CancelEventHandler(this.veryLightUpDown_Validating);
            // 
            // lightUpDown
            // 
            this.lightUpDown.DecimalPlaces = 1;
            this.lightUpDown.Location = new System.Drawing.Point(135, 3);
            this.lightUpDown.Maximum = new decimal(new int[] { 2000, 0, 0, 0 });
            this.lightUpDown.Minimum = new decimal(new int[] { 2000, 0, 0, -2147483648 });
            this.lightUpDown.Name = "lightUpDown";
            this.lightUpDown.Size = new System.Drawing.Size(75, 20);
            this.lightUpDown.TabIndex = 11;
            this.lightUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.lightUpDown.Validating += new System.ComponentModel.CancelEventHandler(this.lightUpDown_Validating);
            // 
            // label13
            // 
            this.label13.AutoSize = true;
            this.label13.Location = new System.Drawing.Point(212, 28);
            this.label13.Name = "label13";
            this.label13.Size = new System.Drawing.Size(15, 13);
            this.label13.TabIndex = 19;
            this.label13.Text = "%";
            // 
            // veryLightChkBox
            // 
            this.veryLightChkBox.AutoSize = true;
            this.veryLightChkBox.Location = new System.Drawing.Point(11, 27);
            this.veryLightChkBox.Name = "veryLightChkBox";
            this.veryLightChkBox.Size = new System.Drawing.Size(73, 17);
            this.veryLightChkBox.TabIndex = 17;
            this.veryLightChkBox.Text = "Very Light";
            this.veryLightChkBox.UseVisualStyleBackColor = true;
            // 
            // lightChkBox
            // 
            this.lightChkBox.AutoSize = true;
            this.lightChkBox.Location = new System.Drawing.Point(11, 6);
            this.lightChkBox.Name = "lightChkBox";
            this.lightChkBox.Size = new System.Drawing.Size(49, 17);
            this.lightChkBox.TabIndex = 16;
            this.lightChkBox.Text = "Light";
            this.lightChkBox.UseVisualStyleBackColor = true;
            // 
            // label12
            // 
            this.label12.AutoSize = true;
            this.label12.Location = new System.Drawing.Point(212, 7);
            this.label12.Name = "label12";
            this.label12.Size = new System.Drawing.Size(15, 13);
            this.label12.TabIndex = 18;
            this.label12.Text = "%";
            // 
            // panel2
            // 
            this.panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel2.Controls.Add(this.veryWindyUpDown);
            this.panel2.Controls.Add(this.veryWindyChkBox);
            this.panel2.Controls.Add(this.label10);
            this.panel2.Controls.Add(this.windyChkBox);
            this.panel2.Controls.Add(this.windyUpDown);
            this.panel2.Controls.Add(this.label9);
            this.panel2.Location = new System.Drawing.Point(105, 94);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(257, 50);
            this.panel2.TabIndex = 42;
            // 
            // veryWindyUpDown
            // 
            this.veryWindyUpDown.DecimalPlaces = 1;
            this.veryWindyUpDown.Location = new System.Drawing.Point(135, 25);
            this.veryWindyUpDown.Maximum = new decimal(new int[] { 2000, 0, 0, 0 });
            this.veryWindyUpDown.Minimum = new decimal(new int[] { 2000, 0, 0, -2147483648 });
            this.veryWindyUpDown.Name = "veryWindyUpDown";
            this.veryWindyUpDown.Size = new System.Drawing.Size(76, 20);
            this.veryWindyUpDown.TabIndex = 12;
            this.veryWindyUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.veryWindyUpDown.Validating += new System.ComponentModel.CancelEventHandler(this.veryWindyUpDown_Validating);
            // 
            // veryWindyChkBox
            // 
            this.veryWindyChkBox.AutoSize = true;
            this.veryWindyChkBox.Location = new System.Drawing.Point(11, 26);
            this.veryWindyChkBox.Name = "veryWindyChkBox";
            this.veryWindyChkBox.Size = new System.Drawing.Size(80, 17);
            this.veryWindyChkBox.TabIndex = 17;
            this.veryWindyChkBox.Text = "Very Windy";
            this.veryWindyChkBox.UseVisualStyleBackColor = true;
            // 
            // label10
            // 
            this.label10.AutoSize = true;
            this.label10.Location = new System.Drawing.Point(213, 28);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(32, 13);
            this.label10.TabIndex = 19;
            this.label10.Text = "km/h";
            // 
            // windyChkBox
            // 
            this.windyChkBox.AutoSize = true;
            this.windyChkBox.Location = new System.Drawing.Point(11, 5);
            this.windyChkBox.Name = "windyChkBox";
            this.windyChkBox.Size = new System.Drawing.Size(56, 17);
            this.windyChkBox.TabIndex = 16;
            this.windyChkBox.Text = "Windy";
            this.windyChkBox.UseVisualStyleBackColor = true;
            // 
            // windyUpDown
            // 
            this.windyUpDown.DecimalPlaces = 1;
            this.windyUpDown.Location = new System.Drawing.Point(135, 3);
            this.windyUpDown.Maximum = new decimal(new int[] { 2000, 0, 0, 0 });
            this.windyUpDown.Minimum = new decimal(new int[] { 2000, 0, 0, -2147483648 });
            this.windyUpDown.Name = "windyUpDown";
            this.windyUpDown.Size = new System.Drawing.Size(76, 20);
            this.windyUpDown.TabIndex = 11;
            this.windyUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.windyUpDown.Validating += new System.ComponentModel.CancelEventHandler(this.windyUpDown_Validating);
            // 
            // label9
            // 
            this.label9.AutoSize = true;
            this.label9.Location = new System.Drawing.Point(213, 7);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(32, 13);
            this.label9.TabIndex = 18;
            this.label9.Text = "km/h";
            // 
            // panel4
            // 
            this.panel4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel4.Controls.Add(this.label8);
            this.panel4.Location = new System.Drawing.Point(10, 94);
            this.panel4.Name = "panel4";
            this.panel4.Size = new System.Drawing.Size(94, 50);
            this.panel4.TabIndex = 41;
            // 
            // label8
            // 
            this.label8.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.label8.AutoSize = true;
            this.label8.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label8.Location = new System.Drawing.Point(27, 17);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(35, 15);
            this.label8.TabIndex = 15;
            this.label8.Text = "Wind";
            // 
            // panel6
            // 
            this.panel6.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel6.Controls.Add(this.label14);
            this.panel6.Location = new System.Drawing.Point(10, 196);
            this.panel6.Name = "panel6";
            this.panel6.Size = new System.Drawing.Size(94, 50);
            this.panel6.TabIndex = 45;
            // 
            // label14
            // 
            this.label14.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.label14.AutoSize = true;
            this.label14.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label14.Location = new System.Drawing.Point(27, 16);
            this.label14.Name = "label14";
            this.label14.Size = new System.Drawing.Size(33, 15);
            this.label14.TabIndex = 15;
            this.label14.Text = "Rain";
            // 
            // errorProvider
            // 
            this.errorProvider.ContainerControl = this;
            // 
            // log
            // 
            this.log.Font = new System.Drawing.Font("Consolas", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.log.Location = new System.Drawing.Point(13, 533);
            this.log.Multiline = true;
            this.log.Name = "log";
            this.log.ReadOnly = true;
            this.log.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.log.Size = new System.Drawing.Size(375, 116);
            this.log.TabIndex = 39;
            // 
            // btnPollState
            // 
            this.btnPollState.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnPollState.Enabled = false;
            this.btnPollState.Location = new System.Drawing.Point(180, 655);
            this.btnPollState.Name = "btnPollState";
            this.btnPollState.Size = new System.Drawing.Size(65, 25);
            this.btnPollState.TabIndex = 40;
            this.btnPollState.Text = "Poll";
            this.btnPollState.UseVisualStyleBackColor = true;
            this.btnPollState.Click += new System.EventHandler(this.btnPollState_Click);
            // 
            // SetupDialogForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(399, 692);
            this.Controls.Add(this.btnPollState);
            this.Controls.Add(this.log);
            this.Controls.Add(this.conditionsGroupBox);
            this.Controls.Add(this.serialSettingsGroupBox);
            this.Controls.Add(this.picDL);
            this.Controls.Add(this.picASCOM);
            this.Controls.Add(this.cmdCancel);
            this.Controls.Add(this.cmdOK);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Fenbevex CS III Setup";
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.SetupDialogForm_FormClosed);
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picDL)).EndInit();
            this.serialSettingsGroupBox.ResumeLayout(false);
            this.serialSettingsGroupBox.PerformLayout();
            this.conditionsGroupBox.ResumeLayout(false);
            this.conditionsGroupBox.PerformLayout();
            this.panel13.ResumeLayout(false);
            this.panel13.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.voltageHighUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.voltageLowUpDown)).EndInit();
            this.panel9.ResumeLayout(false);
            this.panel9.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pressureHighUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pressureLowUpDown)).EndInit();
            this.panel14.ResumeLayout(false);
            this.panel14.PerformLayout();
            this.panel10.ResumeLayout(false);
            this.panel10.PerformLayout();
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.panel11.ResumeLayout(false);
            this.panel11.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.humidityHighUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.humidityLowUpDown)).EndInit();
            this.panel3.ResumeLayout(false);
            this.panel3.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.cloudyUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.veryCloudyUpDown)).EndInit();
            this.panel12.ResumeLayout(false);
            this.panel12.PerformLayout();
            this.panel8.ResumeLayout(false);
            this.panel8.PerformLayout();
            this.panel5.ResumeLayout(false);
            this.panel5.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.rainSensitivityUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.rainDpmUpDown)).EndInit();
            this.panel7.ResumeLayout(false);
            this.panel7.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.veryLightUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lightUpDown)).EndInit();
            this.panel2.ResumeLayout(false);
            this.panel2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.veryWindyUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.windyUpDown)).EndInit();
            this.panel4.ResumeLayout(false);
            this.panel4.PerformLayout();
            this.panel6.ResumeLayout(false);
            this.panel6.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.errorProvider)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;
        private System.Windows.Forms.PictureBox picASCOM;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.ComboBox comboBoxComPort;
        private System.Windows.Forms.PictureBox picDL;
        private System.Windows.Forms.Button connectBtn;
        private System.Windows.Forms.TextBox connectStatus;
        private System.Windows.Forms.GroupBox serialSettingsGroupBox;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.GroupBox conditionsGroupBox;
        private System.Windows.Forms.NumericUpDown veryWindyUpDown;
        private System.Windows.Forms.Label label10;
        private System.Windows.Forms.CheckBox windyChkBox;
        private System.Windows.Forms.NumericUpDown windyUpDown;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.CheckBox veryWindyChkBox;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.NumericUpDown veryLightUpDown;
        private System.Windows.Forms.Label label13;
        private System.Windows.Forms.CheckBox lightChkBox;
        private System.Windows.Forms.NumericUpDown lightUpDown;
        private System.Windows.Forms.Label label12;
        private System.Windows.Forms.CheckBox veryLightChkBox;
        private System.Windows.Forms.NumericUpDown humidityHighUpDown;
        private System.Windows.Forms.Label label17;
        private System.Windows.Forms.NumericUpDown humidityLowUpDown;
        private System.Windows.Forms.Label label16;
        private System.Windows.Forms.CheckBox humidityHighChkBox;
        private System.Windows.Forms.NumericUpDown rainSensitivityUpDown;
        private System.Windows.Forms.CheckBox rainDpmChkBox;
        private System.Windows.Forms.NumericUpDown rainDpmUpDown;
        private System.Windows.Forms.NumericUpDown voltageHighUpDown;
        private System.Windows.Forms.Label label23;
        private System.Windows.Forms.CheckBox voltageLowChkBox;
        private System.Windows.Forms.NumericUpDown voltageLowUpDown;
        private System.Windows.Forms.Label label22;
        private System.Windows.Forms.CheckBox voltageHighChkBox;
        private System.Windows.Forms.NumericUpDown pressureHighUpDown;
        private System.Windows.Forms.Label label20;
        private System.Windows.Forms.CheckBox pressureLowChkBox;
        private System.Windows.Forms.NumericUpDown pressureLowUpDown;
        private System.Windows.Forms.Label label19;
        private System.Windows.Forms.CheckBox pressureHighChkBox;
        private System.Windows.Forms.CheckBox humidityLowChkBox;
        private System.Windows.Forms.Panel panel13;
        private System.Windows.Forms.Panel panel9;
        private System.Windows.Forms.Panel panel14;
        private System.Windows.Forms.Label label21;
        private System.Windows.Forms.Panel panel10;
        private System.Windows.Forms.Label label18;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Panel panel11;
        private System.Windows.Forms.Panel panel12;
        private System.Windows.Forms.Label label15;
        private System.Windows.Forms.Panel panel8;
        private System.Windows.Forms.Label label11;
        private System.Windows.Forms.Panel panel5;
        private System.Windows.Forms.Panel panel7;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.Panel panel4;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.Panel panel6;
        private System.Windows.Forms.Label label14;
        private System.Windows.Forms.Button disconnectBtn;
        private System.Windows.Forms.Button saveBtn;
        private System.Windows.Forms.Button fetchBtn;
        private System.Windows.Forms.Label rainSensetivity;
        private System.Windows.Forms.ErrorProvider errorProvider;
        private System.Windows.Forms.Panel panel3;
        private System.Windows.Forms.NumericUpDown cloudyUpDown;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.CheckBox cloudyChkBox;
        private System.Windows.Forms.CheckBox veryCloudyChkBox;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.NumericUpDown veryCloudyUpDown;
        private System.Windows.Forms.Button btnPollState;
        private System.Windows.Forms.TextBox log;
    }
}
