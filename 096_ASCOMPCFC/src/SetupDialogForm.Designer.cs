namespace ASCOM.PCFC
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
            this.components = new System.ComponentModel.Container();
            this.cmdOK = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.picASCOM = new System.Windows.Forms.PictureBox();
            this.chkTrace = new System.Windows.Forms.CheckBox();
            this.tabControl1 = new System.Windows.Forms.TabControl();
            this.tabPage1 = new System.Windows.Forms.TabPage();
            this.labelPositionNote = new System.Windows.Forms.Label();
            this.labelPosition = new System.Windows.Forms.Label();
            this.numericPosition = new System.Windows.Forms.NumericUpDown();
            this.groupBoxFocuserType = new System.Windows.Forms.GroupBox();
            this.radioButtonAbsolute = new System.Windows.Forms.RadioButton();
            this.radioButtonRelative = new System.Windows.Forms.RadioButton();
            this.checkBoxReverse = new System.Windows.Forms.CheckBox();
            this.checkBoxLEDEnabled = new System.Windows.Forms.CheckBox();
            this.tabPage2 = new System.Windows.Forms.TabPage();
            this.checkBoxStepSizeEnabled = new System.Windows.Forms.CheckBox();
            this.labelStepSize = new System.Windows.Forms.Label();
            this.numericStepSize = new System.Windows.Forms.NumericUpDown();
            this.label5 = new System.Windows.Forms.Label();
            this.numericMaxIncrement = new System.Windows.Forms.NumericUpDown();
            this.label4 = new System.Windows.Forms.Label();
            this.numericMaxStep = new System.Windows.Forms.NumericUpDown();
            this.tabPage3 = new System.Windows.Forms.TabPage();
            this.groupBoxPWMFreq = new System.Windows.Forms.GroupBox();
            this.radioButtonPWM1x = new System.Windows.Forms.RadioButton();
            this.radioButtonPWM4x = new System.Windows.Forms.RadioButton();
            this.radioButtonPWM16x = new System.Windows.Forms.RadioButton();
            this.numericMotorSpeed = new System.Windows.Forms.NumericUpDown();
            this.label2 = new System.Windows.Forms.Label();
            this.cmdHelp = new System.Windows.Forms.Button();
            this.groupBoxInterfaceHardware = new System.Windows.Forms.GroupBox();
            this.radioButtonFCUSB2 = new System.Windows.Forms.RadioButton();
            this.radioButtonFCUSB = new System.Windows.Forms.RadioButton();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).BeginInit();
            this.tabControl1.SuspendLayout();
            this.tabPage1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericPosition)).BeginInit();
            this.groupBoxFocuserType.SuspendLayout();
            this.tabPage2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericStepSize)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericMaxIncrement)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericMaxStep)).BeginInit();
            this.tabPage3.SuspendLayout();
            this.groupBoxPWMFreq.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericMotorSpeed)).BeginInit();
            this.groupBoxInterfaceHardware.SuspendLayout();
            this.SuspendLayout();
            // 
            // cmdOK
            // 
            this.cmdOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.Location = new System.Drawing.Point(65, 310);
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
            this.cmdCancel.Location = new System.Drawing.Point(153, 309);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(59, 25);
            this.cmdCancel.TabIndex = 1;
            this.cmdCancel.Text = "Cancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
            // 
            // picASCOM
            // 
            this.picASCOM.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.picASCOM.Cursor = System.Windows.Forms.Cursors.Hand;
            this.picASCOM.Image = global::ASCOM.PCFC.Properties.Resources.ASCOM;
            this.picASCOM.Location = new System.Drawing.Point(3, 3);
            this.picASCOM.Name = "picASCOM";
            this.picASCOM.Size = new System.Drawing.Size(48, 56);
            this.picASCOM.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.picASCOM.TabIndex = 3;
            this.picASCOM.TabStop = false;
            this.picASCOM.Click += new System.EventHandler(this.BrowseToAscom);
            this.picASCOM.DoubleClick += new System.EventHandler(this.BrowseToAscom);
            // 
            // chkTrace
            // 
            this.chkTrace.AutoSize = true;
            this.chkTrace.Location = new System.Drawing.Point(17, 151);
            this.chkTrace.Name = "chkTrace";
            this.chkTrace.Size = new System.Drawing.Size(106, 17);
            this.chkTrace.TabIndex = 4;
            this.chkTrace.Text = "Debug Trace On";
            this.chkTrace.UseVisualStyleBackColor = true;
            this.chkTrace.CheckedChanged += new System.EventHandler(this.chkTrace_CheckedChanged);
            // 
            // tabControl1
            // 
            this.tabControl1.Controls.Add(this.tabPage1);
            this.tabControl1.Controls.Add(this.tabPage2);
            this.tabControl1.Controls.Add(this.tabPage3);
            this.tabControl1.Location = new System.Drawing.Point(65, 102);
            this.tabControl1.Name = "tabControl1";
            this.tabControl1.SelectedIndex = 0;
            this.tabControl1.Size = new System.Drawing.Size(232, 201);
            this.tabControl1.TabIndex = 4;
            // 
            // tabPage1
            // 
            this.tabPage1.Controls.Add(this.labelPositionNote);
            this.tabPage1.Controls.Add(this.labelPosition);
            this.tabPage1.Controls.Add(this.chkTrace);
            this.tabPage1.Controls.Add(this.numericPosition);
            this.tabPage1.Controls.Add(this.groupBoxFocuserType);
            this.tabPage1.Controls.Add(this.checkBoxReverse);
            this.tabPage1.Controls.Add(this.checkBoxLEDEnabled);
            this.tabPage1.Location = new System.Drawing.Point(4, 22);
            this.tabPage1.Name = "tabPage1";
            this.tabPage1.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage1.Size = new System.Drawing.Size(224, 175);
            this.tabPage1.TabIndex = 0;
            this.tabPage1.Text = "Basic";
            this.tabPage1.UseVisualStyleBackColor = true;
            // 
            // labelPositionNote
            // 
            this.labelPositionNote.AutoSize = true;
            this.labelPositionNote.ForeColor = System.Drawing.SystemColors.InactiveCaption;
            this.labelPositionNote.Location = new System.Drawing.Point(139, 83);
            this.labelPositionNote.Name = "labelPositionNote";
            this.labelPositionNote.Size = new System.Drawing.Size(76, 13);
            this.labelPositionNote.TabIndex = 6;
            this.labelPositionNote.Text = "(Absolute only)";
            // 
            // labelPosition
            // 
            this.labelPosition.AutoSize = true;
            this.labelPosition.ForeColor = System.Drawing.SystemColors.InactiveCaption;
            this.labelPosition.Location = new System.Drawing.Point(17, 83);
            this.labelPosition.Name = "labelPosition";
            this.labelPosition.Size = new System.Drawing.Size(44, 13);
            this.labelPosition.TabIndex = 5;
            this.labelPosition.Text = "Position";
            // 
            // numericPosition
            // 
            this.numericPosition.Enabled = false;
            this.numericPosition.ForeColor = System.Drawing.SystemColors.InactiveCaption;
            this.numericPosition.Increment = new decimal(new int[] {
            1000,
            0,
            0,
            0});
            this.numericPosition.Location = new System.Drawing.Point(67, 79);
            this.numericPosition.Maximum = new decimal(new int[] {
            100000,
            0,
            0,
            0});
            this.numericPosition.Name = "numericPosition";
            this.numericPosition.Size = new System.Drawing.Size(66, 20);
            this.numericPosition.TabIndex = 1;
            this.numericPosition.Value = new decimal(new int[] {
            50000,
            0,
            0,
            0});
            this.numericPosition.ValueChanged += new System.EventHandler(this.numericPosition_ValueChanged);
            // 
            // groupBoxFocuserType
            // 
            this.groupBoxFocuserType.Controls.Add(this.radioButtonAbsolute);
            this.groupBoxFocuserType.Controls.Add(this.radioButtonRelative);
            this.groupBoxFocuserType.Location = new System.Drawing.Point(17, 7);
            this.groupBoxFocuserType.Name = "groupBoxFocuserType";
            this.groupBoxFocuserType.Size = new System.Drawing.Size(116, 64);
            this.groupBoxFocuserType.TabIndex = 0;
            this.groupBoxFocuserType.TabStop = false;
            this.groupBoxFocuserType.Text = "Focuser Type";
            // 
            // radioButtonAbsolute
            // 
            this.radioButtonAbsolute.AutoSize = true;
            this.radioButtonAbsolute.Location = new System.Drawing.Point(7, 41);
            this.radioButtonAbsolute.Name = "radioButtonAbsolute";
            this.radioButtonAbsolute.Size = new System.Drawing.Size(66, 17);
            this.radioButtonAbsolute.TabIndex = 1;
            this.radioButtonAbsolute.Text = "Absolute";
            this.radioButtonAbsolute.UseVisualStyleBackColor = true;
            this.radioButtonAbsolute.CheckedChanged += new System.EventHandler(this.radioButtonAbsolute_CheckedChanged);
            // 
            // radioButtonRelative
            // 
            this.radioButtonRelative.AutoSize = true;
            this.radioButtonRelative.Checked = true;
            this.radioButtonRelative.Location = new System.Drawing.Point(7, 20);
            this.radioButtonRelative.Name = "radioButtonRelative";
            this.radioButtonRelative.Size = new System.Drawing.Size(64, 17);
            this.radioButtonRelative.TabIndex = 0;
            this.radioButtonRelative.TabStop = true;
            this.radioButtonRelative.Text = "Relative";
            this.radioButtonRelative.UseVisualStyleBackColor = true;
            this.radioButtonRelative.CheckedChanged += new System.EventHandler(this.radioButtonRelative_CheckedChanged);
            // 
            // checkBoxReverse
            // 
            this.checkBoxReverse.AutoSize = true;
            this.checkBoxReverse.Location = new System.Drawing.Point(17, 105);
            this.checkBoxReverse.Name = "checkBoxReverse";
            this.checkBoxReverse.Size = new System.Drawing.Size(106, 17);
            this.checkBoxReverse.TabIndex = 2;
            this.checkBoxReverse.Text = "Reverse In / Out";
            this.checkBoxReverse.UseVisualStyleBackColor = true;
            this.checkBoxReverse.CheckedChanged += new System.EventHandler(this.checkBoxReverse_CheckedChanged);
            // 
            // checkBoxLEDEnabled
            // 
            this.checkBoxLEDEnabled.AutoSize = true;
            this.checkBoxLEDEnabled.Checked = true;
            this.checkBoxLEDEnabled.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkBoxLEDEnabled.Location = new System.Drawing.Point(17, 128);
            this.checkBoxLEDEnabled.Name = "checkBoxLEDEnabled";
            this.checkBoxLEDEnabled.Size = new System.Drawing.Size(89, 17);
            this.checkBoxLEDEnabled.TabIndex = 3;
            this.checkBoxLEDEnabled.Text = "LED Enabled";
            this.checkBoxLEDEnabled.UseVisualStyleBackColor = true;
            this.checkBoxLEDEnabled.CheckedChanged += new System.EventHandler(this.checkBoxLEDEnabled_CheckedChanged);
            // 
            // tabPage2
            // 
            this.tabPage2.Controls.Add(this.checkBoxStepSizeEnabled);
            this.tabPage2.Controls.Add(this.labelStepSize);
            this.tabPage2.Controls.Add(this.numericStepSize);
            this.tabPage2.Controls.Add(this.label5);
            this.tabPage2.Controls.Add(this.numericMaxIncrement);
            this.tabPage2.Controls.Add(this.label4);
            this.tabPage2.Controls.Add(this.numericMaxStep);
            this.tabPage2.Location = new System.Drawing.Point(4, 22);
            this.tabPage2.Name = "tabPage2";
            this.tabPage2.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage2.Size = new System.Drawing.Size(224, 175);
            this.tabPage2.TabIndex = 2;
            this.tabPage2.Text = "Limits";
            this.tabPage2.UseVisualStyleBackColor = true;
            // 
            // checkBoxStepSizeEnabled
            // 
            this.checkBoxStepSizeEnabled.AutoSize = true;
            this.checkBoxStepSizeEnabled.Location = new System.Drawing.Point(28, 61);
            this.checkBoxStepSizeEnabled.Name = "checkBoxStepSizeEnabled";
            this.checkBoxStepSizeEnabled.Size = new System.Drawing.Size(113, 17);
            this.checkBoxStepSizeEnabled.TabIndex = 2;
            this.checkBoxStepSizeEnabled.Text = "Step Size Enabled";
            this.checkBoxStepSizeEnabled.UseVisualStyleBackColor = true;
            this.checkBoxStepSizeEnabled.CheckedChanged += new System.EventHandler(this.checkBoxStepSizeEnabled_CheckedChanged);
            // 
            // labelStepSize
            // 
            this.labelStepSize.AutoSize = true;
            this.labelStepSize.ForeColor = System.Drawing.SystemColors.InactiveCaption;
            this.labelStepSize.Location = new System.Drawing.Point(4, 88);
            this.labelStepSize.Name = "labelStepSize";
            this.labelStepSize.Size = new System.Drawing.Size(94, 13);
            this.labelStepSize.TabIndex = 6;
            this.labelStepSize.Text = "StepSize (microns)";
            // 
            // numericStepSize
            // 
            this.numericStepSize.DecimalPlaces = 2;
            this.numericStepSize.Enabled = false;
            this.numericStepSize.ForeColor = System.Drawing.SystemColors.InactiveCaption;
            this.numericStepSize.Location = new System.Drawing.Point(104, 86);
            this.numericStepSize.Maximum = new decimal(new int[] {
            1000,
            0,
            0,
            0});
            this.numericStepSize.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.numericStepSize.Name = "numericStepSize";
            this.numericStepSize.Size = new System.Drawing.Size(66, 20);
            this.numericStepSize.TabIndex = 3;
            this.numericStepSize.Value = new decimal(new int[] {
            10,
            0,
            0,
            0});
            this.numericStepSize.ValueChanged += new System.EventHandler(this.numericStepSize_ValueChanged);
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(25, 39);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(77, 13);
            this.label5.TabIndex = 5;
            this.label5.Text = "Max Increment";
            // 
            // numericMaxIncrement
            // 
            this.numericMaxIncrement.Increment = new decimal(new int[] {
            1000,
            0,
            0,
            0});
            this.numericMaxIncrement.Location = new System.Drawing.Point(104, 35);
            this.numericMaxIncrement.Maximum = new decimal(new int[] {
            100000,
            0,
            0,
            0});
            this.numericMaxIncrement.Name = "numericMaxIncrement";
            this.numericMaxIncrement.Size = new System.Drawing.Size(66, 20);
            this.numericMaxIncrement.TabIndex = 1;
            this.toolTip1.SetToolTip(this.numericMaxIncrement, "Maximum travel per move command\r\nCannot exceed Max Step");
            this.numericMaxIncrement.Value = new decimal(new int[] {
            100000,
            0,
            0,
            0});
            this.numericMaxIncrement.ValueChanged += new System.EventHandler(this.numericMaxIncrement_ValueChanged);
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(25, 15);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(52, 13);
            this.label4.TabIndex = 4;
            this.label4.Text = "Max Step";
            // 
            // numericMaxStep
            // 
            this.numericMaxStep.Increment = new decimal(new int[] {
            1000,
            0,
            0,
            0});
            this.numericMaxStep.Location = new System.Drawing.Point(104, 11);
            this.numericMaxStep.Maximum = new decimal(new int[] {
            100000,
            0,
            0,
            0});
            this.numericMaxStep.Name = "numericMaxStep";
            this.numericMaxStep.Size = new System.Drawing.Size(66, 20);
            this.numericMaxStep.TabIndex = 0;
            this.toolTip1.SetToolTip(this.numericMaxStep, "Maximum overall travel limit");
            this.numericMaxStep.Value = new decimal(new int[] {
            100000,
            0,
            0,
            0});
            this.numericMaxStep.ValueChanged += new System.EventHandler(this.numericMaxStep_ValueChanged);
            // 
            // tabPage3
            // 
            this.tabPage3.Controls.Add(this.groupBoxPWMFreq);
            this.tabPage3.Controls.Add(this.numericMotorSpeed);
            this.tabPage3.Controls.Add(this.label2);
            this.tabPage3.Location = new System.Drawing.Point(4, 22);
            this.tabPage3.Name = "tabPage3";
            this.tabPage3.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage3.Size = new System.Drawing.Size(224, 175);
            this.tabPage3.TabIndex = 1;
            this.tabPage3.Text = "Advanced";
            this.tabPage3.UseVisualStyleBackColor = true;
            // 
            // groupBoxPWMFreq
            // 
            this.groupBoxPWMFreq.Controls.Add(this.radioButtonPWM1x);
            this.groupBoxPWMFreq.Controls.Add(this.radioButtonPWM4x);
            this.groupBoxPWMFreq.Controls.Add(this.radioButtonPWM16x);
            this.groupBoxPWMFreq.Location = new System.Drawing.Point(35, 47);
            this.groupBoxPWMFreq.Name = "groupBoxPWMFreq";
            this.groupBoxPWMFreq.Size = new System.Drawing.Size(104, 81);
            this.groupBoxPWMFreq.TabIndex = 1;
            this.groupBoxPWMFreq.TabStop = false;
            this.groupBoxPWMFreq.Text = "PWM Frequency";
            // 
            // radioButtonPWM1x
            // 
            this.radioButtonPWM1x.AutoSize = true;
            this.radioButtonPWM1x.Location = new System.Drawing.Point(6, 59);
            this.radioButtonPWM1x.Name = "radioButtonPWM1x";
            this.radioButtonPWM1x.Size = new System.Drawing.Size(36, 17);
            this.radioButtonPWM1x.TabIndex = 2;
            this.radioButtonPWM1x.Text = "1x";
            this.radioButtonPWM1x.UseVisualStyleBackColor = true;
            this.radioButtonPWM1x.CheckedChanged += new System.EventHandler(this.radioButtonPWM1x_CheckedChanged);
            // 
            // radioButtonPWM4x
            // 
            this.radioButtonPWM4x.AutoSize = true;
            this.radioButtonPWM4x.Location = new System.Drawing.Point(6, 36);
            this.radioButtonPWM4x.Name = "radioButtonPWM4x";
            this.radioButtonPWM4x.Size = new System.Drawing.Size(36, 17);
            this.radioButtonPWM4x.TabIndex = 1;
            this.radioButtonPWM4x.Text = "4x";
            this.radioButtonPWM4x.UseVisualStyleBackColor = true;
            this.radioButtonPWM4x.CheckedChanged += new System.EventHandler(this.radioButtonPWM4x_CheckedChanged);
            // 
            // radioButtonPWM16x
            // 
            this.radioButtonPWM16x.AutoSize = true;
            this.radioButtonPWM16x.Checked = true;
            this.radioButtonPWM16x.Location = new System.Drawing.Point(6, 16);
            this.radioButtonPWM16x.Name = "radioButtonPWM16x";
            this.radioButtonPWM16x.Size = new System.Drawing.Size(42, 17);
            this.radioButtonPWM16x.TabIndex = 0;
            this.radioButtonPWM16x.TabStop = true;
            this.radioButtonPWM16x.Text = "16x";
            this.radioButtonPWM16x.UseVisualStyleBackColor = true;
            this.radioButtonPWM16x.CheckedChanged += new System.EventHandler(this.radioButtonPWM16x_CheckedChanged);
            // 
            // numericMotorSpeed
            // 
            this.numericMotorSpeed.Increment = new decimal(new int[] {
            5,
            0,
            0,
            0});
            this.numericMotorSpeed.Location = new System.Drawing.Point(127, 10);
            this.numericMotorSpeed.Maximum = new decimal(new int[] {
            255,
            0,
            0,
            0});
            this.numericMotorSpeed.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.numericMotorSpeed.Name = "numericMotorSpeed";
            this.numericMotorSpeed.Size = new System.Drawing.Size(48, 20);
            this.numericMotorSpeed.TabIndex = 0;
            this.numericMotorSpeed.Value = new decimal(new int[] {
            255,
            0,
            0,
            0});
            this.numericMotorSpeed.ValueChanged += new System.EventHandler(this.numericMotorSpeed_ValueChanged);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(17, 12);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(104, 13);
            this.label2.TabIndex = 2;
            this.label2.Text = "Motor Speed (1-255)";
            // 
            // cmdHelp
            // 
            this.cmdHelp.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdHelp.DialogResult = System.Windows.Forms.DialogResult.None;
            this.cmdHelp.Location = new System.Drawing.Point(238, 310);
            this.cmdHelp.Name = "cmdHelp";
            this.cmdHelp.Size = new System.Drawing.Size(59, 25);
            this.cmdHelp.TabIndex = 2;
            this.cmdHelp.Text = "Help";
            this.cmdHelp.UseVisualStyleBackColor = true;
            this.cmdHelp.Click += new System.EventHandler(this.cmdHelp_Click);
            // 
            // groupBoxInterfaceHardware
            // 
            this.groupBoxInterfaceHardware.Controls.Add(this.radioButtonFCUSB2);
            this.groupBoxInterfaceHardware.Controls.Add(this.radioButtonFCUSB);
            this.groupBoxInterfaceHardware.Location = new System.Drawing.Point(65, 12);
            this.groupBoxInterfaceHardware.Name = "groupBoxInterfaceHardware";
            this.groupBoxInterfaceHardware.Size = new System.Drawing.Size(116, 84);
            this.groupBoxInterfaceHardware.TabIndex = 3;
            this.groupBoxInterfaceHardware.TabStop = false;
            this.groupBoxInterfaceHardware.Text = "Interface Hardware";
            // 
            // radioButtonFCUSB2
            // 
            this.radioButtonFCUSB2.AutoSize = true;
            this.radioButtonFCUSB2.Location = new System.Drawing.Point(7, 41);
            this.radioButtonFCUSB2.Name = "radioButtonFCUSB2";
            this.radioButtonFCUSB2.Size = new System.Drawing.Size(58, 17);
            this.radioButtonFCUSB2.TabIndex = 1;
            this.radioButtonFCUSB2.TabStop = true;
            this.radioButtonFCUSB2.Text = "PCFC2";
            this.radioButtonFCUSB2.UseVisualStyleBackColor = true;
            this.radioButtonFCUSB2.CheckedChanged += new System.EventHandler(this.radioButtonFCUSB2_CheckedChanged);
            // 
            // radioButtonFCUSB
            // 
            this.radioButtonFCUSB.AutoSize = true;
            this.radioButtonFCUSB.Checked = true;
            this.radioButtonFCUSB.Location = new System.Drawing.Point(7, 20);
            this.radioButtonFCUSB.Name = "radioButtonFCUSB";
            this.radioButtonFCUSB.Size = new System.Drawing.Size(52, 17);
            this.radioButtonFCUSB.TabIndex = 0;
            this.radioButtonFCUSB.TabStop = true;
            this.radioButtonFCUSB.Text = "PCFC";
            this.radioButtonFCUSB.UseVisualStyleBackColor = true;
            this.radioButtonFCUSB.CheckedChanged += new System.EventHandler(this.radioButtonFCUSB_CheckedChanged);
            // 
            // SetupDialogForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(350, 338);
            this.Controls.Add(this.groupBoxInterfaceHardware);
            this.Controls.Add(this.tabControl1);
            this.Controls.Add(this.cmdHelp);
            this.Controls.Add(this.picASCOM);
            this.Controls.Add(this.cmdCancel);
            this.Controls.Add(this.cmdOK);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "TALVAREL PCFC Combined Setup";
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).EndInit();
            this.tabControl1.ResumeLayout(false);
            this.tabPage1.ResumeLayout(false);
            this.tabPage1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericPosition)).EndInit();
            this.groupBoxFocuserType.ResumeLayout(false);
            this.groupBoxFocuserType.PerformLayout();
            this.tabPage2.ResumeLayout(false);
            this.tabPage2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericStepSize)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericMaxIncrement)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericMaxStep)).EndInit();
            this.tabPage3.ResumeLayout(false);
            this.tabPage3.PerformLayout();
            this.groupBoxPWMFreq.ResumeLayout(false);
            this.groupBoxPWMFreq.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericMotorSpeed)).EndInit();
            this.groupBoxInterfaceHardware.ResumeLayout(false);
            this.groupBoxInterfaceHardware.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;
        private System.Windows.Forms.PictureBox picASCOM;
        private System.Windows.Forms.CheckBox chkTrace;
        private System.Windows.Forms.TabControl tabControl1;
        private System.Windows.Forms.TabPage tabPage1;
        private System.Windows.Forms.Label labelPositionNote;
        private System.Windows.Forms.Label labelPosition;
        private System.Windows.Forms.NumericUpDown numericPosition;
        private System.Windows.Forms.GroupBox groupBoxFocuserType;
        private System.Windows.Forms.RadioButton radioButtonAbsolute;
        private System.Windows.Forms.RadioButton radioButtonRelative;
        private System.Windows.Forms.CheckBox checkBoxReverse;
        private System.Windows.Forms.CheckBox checkBoxLEDEnabled;
        private System.Windows.Forms.TabPage tabPage3;
        private System.Windows.Forms.Button cmdHelp;
        private System.Windows.Forms.GroupBox groupBoxInterfaceHardware;
        private System.Windows.Forms.RadioButton radioButtonFCUSB2;
        private System.Windows.Forms.RadioButton radioButtonFCUSB;
        private System.Windows.Forms.GroupBox groupBoxPWMFreq;
        private System.Windows.Forms.RadioButton radioButtonPWM1x;
        private System.Windows.Forms.RadioButton radioButtonPWM4x;
        private System.Windows.Forms.RadioButton radioButtonPWM16x;
        private System.Windows.Forms.NumericUpDown numericMotorSpeed;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.TabPage tabPage2;
        private System.Windows.Forms.CheckBox checkBoxStepSizeEnabled;
        private System.Windows.Forms.Label labelStepSize;
        private System.Windows.Forms.NumericUpDown numericStepSize;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.NumericUpDown numericMaxIncrement;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.NumericUpDown numericMaxStep;
        private System.Windows.Forms.ToolTip toolTip1;
    }
}
