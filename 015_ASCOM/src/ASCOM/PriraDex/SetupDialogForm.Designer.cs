namespace ASCOM.PriraDex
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
            this.picASCOM = new System.Windows.Forms.PictureBox();
            this.lblCamera = new System.Windows.Forms.Label();
            this.comboCamera = new System.Windows.Forms.ComboBox();
            this.chkExtSensor = new System.Windows.Forms.CheckBox();
            this.groupOptions = new System.Windows.Forms.GroupBox();
            this.chkOverscan = new System.Windows.Forms.CheckBox();
            this.chkExtTrigger = new System.Windows.Forms.CheckBox();
            this.chkOnChipBin = new System.Windows.Forms.CheckBox();
            this.chkDefog = new System.Windows.Forms.CheckBox();
            this.chkStatusLED = new System.Windows.Forms.CheckBox();
            this.chkFWAsShutter = new System.Windows.Forms.CheckBox();
            this.chkAutoFan = new System.Windows.Forms.CheckBox();
            this.chkRBI = new System.Windows.Forms.CheckBox();
            this.lblFanSpeed = new System.Windows.Forms.Label();
            this.numFanSpeed = new System.Windows.Forms.NumericUpDown();
            this.lblSubExp = new System.Windows.Forms.Label();
            this.numSubExp = new System.Windows.Forms.NumericUpDown();
            this.lblRBIDuration = new System.Windows.Forms.Label();
            this.numRBIDuration = new System.Windows.Forms.NumericUpDown();
            this.lblRBIFlushes = new System.Windows.Forms.Label();
            this.numRBIFlushes = new System.Windows.Forms.NumericUpDown();
            this.lblReadoutMode = new System.Windows.Forms.Label();
            this.numReadoutMode = new System.Windows.Forms.NumericUpDown();
            this.lblGainHi = new System.Windows.Forms.Label();
            this.numGainHi = new System.Windows.Forms.NumericUpDown();
            this.lblGainLo = new System.Windows.Forms.Label();
            this.numGainLo = new System.Windows.Forms.NumericUpDown();
            this.chkTrace = new System.Windows.Forms.CheckBox();
            this.cmdOK = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numFanSpeed)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numSubExp)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numRBIDuration)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numRBIFlushes)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numReadoutMode)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numGainHi)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numGainLo)).BeginInit();
            this.groupOptions.SuspendLayout();
            this.SuspendLayout();
            // 
            // picASCOM
            // 
            this.picASCOM.Image = global::ASCOM.PriraDex.Properties.Resources.ASCOM;
            this.picASCOM.Location = new System.Drawing.Point(370, 9);
            this.picASCOM.Name = "picASCOM";
            this.picASCOM.Size = new System.Drawing.Size(48, 56);
            this.picASCOM.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            // 
            // lblCamera
            // 
            this.lblCamera.AutoSize = true;
            this.lblCamera.Location = new System.Drawing.Point(12, 15);
            this.lblCamera.Name = "lblCamera";
            this.lblCamera.Text = "Camera";
            // 
            // comboCamera
            // 
            this.comboCamera.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboCamera.Location = new System.Drawing.Point(100, 12);
            this.comboCamera.Name = "comboCamera";
            this.comboCamera.Size = new System.Drawing.Size(150, 21);
            this.comboCamera.SelectedIndexChanged += new System.EventHandler(this.comboCamera_SelectedIndexChanged);
            // 
            // chkExtSensor
            // 
            this.chkExtSensor.AutoSize = true;
            this.chkExtSensor.Location = new System.Drawing.Point(100, 42);
            this.chkExtSensor.Name = "chkExtSensor";
            this.chkExtSensor.Text = "Use the external (guide) sensor";
            this.chkExtSensor.UseVisualStyleBackColor = true;
            // 
            // groupOptions
            // 
            this.groupOptions.Controls.Add(this.chkOverscan);
            this.groupOptions.Controls.Add(this.chkExtTrigger);
            this.groupOptions.Controls.Add(this.chkOnChipBin);
            this.groupOptions.Controls.Add(this.chkDefog);
            this.groupOptions.Controls.Add(this.chkStatusLED);
            this.groupOptions.Controls.Add(this.chkFWAsShutter);
            this.groupOptions.Controls.Add(this.chkAutoFan);
            this.groupOptions.Controls.Add(this.chkRBI);
            this.groupOptions.Controls.Add(this.lblFanSpeed);
            this.groupOptions.Controls.Add(this.numFanSpeed);
            this.groupOptions.Controls.Add(this.lblSubExp);
            this.groupOptions.Controls.Add(this.numSubExp);
            this.groupOptions.Controls.Add(this.lblRBIDuration);
            this.groupOptions.Controls.Add(this.numRBIDuration);
            this.groupOptions.Controls.Add(this.lblRBIFlushes);
            this.groupOptions.Controls.Add(this.numRBIFlushes);
            this.groupOptions.Controls.Add(this.lblReadoutMode);
            this.groupOptions.Controls.Add(this.numReadoutMode);
            this.groupOptions.Controls.Add(this.lblGainHi);
            this.groupOptions.Controls.Add(this.numGainHi);
            this.groupOptions.Controls.Add(this.lblGainLo);
            this.groupOptions.Controls.Add(this.numGainLo);
            this.groupOptions.Location = new System.Drawing.Point(12, 75);
            this.groupOptions.Name = "groupOptions";
            this.groupOptions.Size = new System.Drawing.Size(406, 316);
            this.groupOptions.Text = "Sensor options";
            // 
            // chkOverscan
            // 
            this.chkOverscan.AutoSize = true;
            this.chkOverscan.Location = new System.Drawing.Point(10, 20);
            this.chkOverscan.Name = "chkOverscan";
            this.chkOverscan.Text = "Overscan";
            this.chkOverscan.UseVisualStyleBackColor = true;
            // 
            // chkExtTrigger
            // 
            this.chkExtTrigger.AutoSize = true;
            this.chkExtTrigger.Location = new System.Drawing.Point(200, 20);
            this.chkExtTrigger.Name = "chkExtTrigger";
            this.chkExtTrigger.Text = "External trigger";
            this.chkExtTrigger.UseVisualStyleBackColor = true;
            // 
            // chkOnChipBin
            // 
            this.chkOnChipBin.AutoSize = true;
            this.chkOnChipBin.Location = new System.Drawing.Point(10, 46);
            this.chkOnChipBin.Name = "chkOnChipBin";
            this.chkOnChipBin.Text = "On-chip binning";
            this.chkOnChipBin.UseVisualStyleBackColor = true;
            // 
            // chkDefog
            // 
            this.chkDefog.AutoSize = true;
            this.chkDefog.Location = new System.Drawing.Point(200, 46);
            this.chkDefog.Name = "chkDefog";
            this.chkDefog.Text = "Window heater";
            this.chkDefog.UseVisualStyleBackColor = true;
            // 
            // chkStatusLED
            // 
            this.chkStatusLED.AutoSize = true;
            this.chkStatusLED.Location = new System.Drawing.Point(10, 72);
            this.chkStatusLED.Name = "chkStatusLED";
            this.chkStatusLED.Text = "Status LED";
            this.chkStatusLED.UseVisualStyleBackColor = true;
            // 
            // chkFWAsShutter
            // 
            this.chkFWAsShutter.AutoSize = true;
            this.chkFWAsShutter.Location = new System.Drawing.Point(200, 72);
            this.chkFWAsShutter.Name = "chkFWAsShutter";
            this.chkFWAsShutter.Text = "Filter wheel as shutter";
            this.chkFWAsShutter.UseVisualStyleBackColor = true;
            // 
            // chkAutoFan
            // 
            this.chkAutoFan.AutoSize = true;
            this.chkAutoFan.Location = new System.Drawing.Point(10, 98);
            this.chkAutoFan.Name = "chkAutoFan";
            this.chkAutoFan.Text = "Automatic fan";
            this.chkAutoFan.UseVisualStyleBackColor = true;
            // 
            // chkRBI
            // 
            this.chkRBI.AutoSize = true;
            this.chkRBI.Location = new System.Drawing.Point(10, 154);
            this.chkRBI.Name = "chkRBI";
            this.chkRBI.Text = "RBI preflash";
            this.chkRBI.UseVisualStyleBackColor = true;
            // 
            // lblFanSpeed
            // 
            this.lblFanSpeed.AutoSize = true;
            this.lblFanSpeed.Location = new System.Drawing.Point(200, 100);
            this.lblFanSpeed.Name = "lblFanSpeed";
            this.lblFanSpeed.Text = "Fan speed";
            // 
            // numFanSpeed
            // 
            this.numFanSpeed.Location = new System.Drawing.Point(300, 98);
            this.numFanSpeed.Minimum = new decimal(new int[] { 0, 0, 0, 0 });
            this.numFanSpeed.Maximum = new decimal(new int[] { 255, 0, 0, 0 });
            this.numFanSpeed.Name = "numFanSpeed";
            this.numFanSpeed.Size = new System.Drawing.Size(80, 20);
            // 
            // lblSubExp
            // 
            this.lblSubExp.AutoSize = true;
            this.lblSubExp.Location = new System.Drawing.Point(10, 130);
            this.lblSubExp.Name = "lblSubExp";
            this.lblSubExp.Text = "Partial exposure length";
            // 
            // numSubExp
            // 
            this.numSubExp.Location = new System.Drawing.Point(300, 128);
            this.numSubExp.Minimum = new decimal(new int[] { 0, 0, 0, 0 });
            this.numSubExp.Maximum = new decimal(new int[] { 100, 0, 0, 0 });
            this.numSubExp.Name = "numSubExp";
            this.numSubExp.Size = new System.Drawing.Size(80, 20);
            // 
            // lblRBIDuration
            // 
            this.lblRBIDuration.AutoSize = true;
            this.lblRBIDuration.Location = new System.Drawing.Point(10, 182);
            this.lblRBIDuration.Name = "lblRBIDuration";
            this.lblRBIDuration.Text = "RBI duration (ms)";
            // 
            // numRBIDuration
            // 
            this.numRBIDuration.Location = new System.Drawing.Point(300, 180);
            this.numRBIDuration.Minimum = new decimal(new int[] { 0, 0, 0, 0 });
            this.numRBIDuration.Maximum = new decimal(new int[] { 60000, 0, 0, 0 });
            this.numRBIDuration.Name = "numRBIDuration";
            this.numRBIDuration.Size = new System.Drawing.Size(80, 20);
            // 
            // lblRBIFlushes
            // 
            this.lblRBIFlushes.AutoSize = true;
            this.lblRBIFlushes.Location = new System.Drawing.Point(10, 208);
            this.lblRBIFlushes.Name = "lblRBIFlushes";
            this.lblRBIFlushes.Text = "RBI flushes";
            // 
            // numRBIFlushes
            // 
            this.numRBIFlushes.Location = new System.Drawing.Point(300, 206);
            this.numRBIFlushes.Minimum = new decimal(new int[] { 0, 0, 0, 0 });
            this.numRBIFlushes.Maximum = new decimal(new int[] { 100, 0, 0, 0 });
            this.numRBIFlushes.Name = "numRBIFlushes";
            this.numRBIFlushes.Size = new System.Drawing.Size(80, 20);
            // 
            // lblReadoutMode
            // 
            this.lblReadoutMode.AutoSize = true;
            this.lblReadoutMode.Location = new System.Drawing.Point(10, 234);
            this.lblReadoutMode.Name = "lblReadoutMode";
            this.lblReadoutMode.Text = "Default readout mode (-1: the model's)";
            // 
            // numReadoutMode
            // 
            this.numReadoutMode.Location = new System.Drawing.Point(300, 232);
            this.numReadoutMode.Minimum = new decimal(new int[] { 1, 0, 0, -2147483648 });
            this.numReadoutMode.Maximum = new decimal(new int[] { 10, 0, 0, 0 });
            this.numReadoutMode.Name = "numReadoutMode";
            this.numReadoutMode.Size = new System.Drawing.Size(80, 20);
            // 
            // lblGainHi
            // 
            this.lblGainHi.AutoSize = true;
            this.lblGainHi.Location = new System.Drawing.Point(10, 260);
            this.lblGainHi.Name = "lblGainHi";
            this.lblGainHi.Text = "Analog gain, high (-1: keep)";
            // 
            // numGainHi
            // 
            this.numGainHi.Location = new System.Drawing.Point(300, 258);
            this.numGainHi.Minimum = new decimal(new int[] { 1, 0, 0, -2147483648 });
            this.numGainHi.Maximum = new decimal(new int[] { 31, 0, 0, 0 });
            this.numGainHi.Name = "numGainHi";
            this.numGainHi.Size = new System.Drawing.Size(80, 20);
            // 
            // lblGainLo
            // 
            this.lblGainLo.AutoSize = true;
            this.lblGainLo.Location = new System.Drawing.Point(10, 286);
            this.lblGainLo.Name = "lblGainLo";
            this.lblGainLo.Text = "Analog gain, low (-1: keep)";
            // 
            // numGainLo
            // 
            this.numGainLo.Location = new System.Drawing.Point(300, 284);
            this.numGainLo.Minimum = new decimal(new int[] { 1, 0, 0, -2147483648 });
            this.numGainLo.Maximum = new decimal(new int[] { 31, 0, 0, 0 });
            this.numGainLo.Name = "numGainLo";
            this.numGainLo.Size = new System.Drawing.Size(80, 20);
            // 
            // chkTrace
            // 
            this.chkTrace.AutoSize = true;
            this.chkTrace.Location = new System.Drawing.Point(12, 400);
            this.chkTrace.Name = "chkTrace";
            this.chkTrace.Text = "Trace on";
            this.chkTrace.UseVisualStyleBackColor = true;
            // 
            // cmdOK
            // 
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.Location = new System.Drawing.Point(262, 440);
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Size = new System.Drawing.Size(75, 24);
            this.cmdOK.Text = "OK";
            this.cmdOK.UseVisualStyleBackColor = true;
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.Location = new System.Drawing.Point(343, 440);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(75, 24);
            this.cmdCancel.Text = "Cancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
            // 
            // SetupDialogForm
            // 
            this.AcceptButton = this.cmdOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.cmdCancel;
            this.ClientSize = new System.Drawing.Size(430, 476);
            this.Controls.Add(this.picASCOM);
            this.Controls.Add(this.lblCamera);
            this.Controls.Add(this.comboCamera);
            this.Controls.Add(this.chkExtSensor);
            this.Controls.Add(this.groupOptions);
            this.Controls.Add(this.chkTrace);
            this.Controls.Add(this.cmdOK);
            this.Controls.Add(this.cmdCancel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "PriraDex Setup";
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numFanSpeed)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numSubExp)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numRBIDuration)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numRBIFlushes)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numReadoutMode)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numGainHi)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numGainLo)).EndInit();
            this.groupOptions.ResumeLayout(false);
            this.groupOptions.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.PictureBox picASCOM;
        private System.Windows.Forms.Label lblCamera;
        private System.Windows.Forms.ComboBox comboCamera;
        private System.Windows.Forms.CheckBox chkExtSensor;
        private System.Windows.Forms.GroupBox groupOptions;
        private System.Windows.Forms.CheckBox chkOverscan;
        private System.Windows.Forms.CheckBox chkExtTrigger;
        private System.Windows.Forms.CheckBox chkOnChipBin;
        private System.Windows.Forms.CheckBox chkDefog;
        private System.Windows.Forms.CheckBox chkStatusLED;
        private System.Windows.Forms.CheckBox chkFWAsShutter;
        private System.Windows.Forms.CheckBox chkAutoFan;
        private System.Windows.Forms.CheckBox chkRBI;
        private System.Windows.Forms.Label lblFanSpeed;
        private System.Windows.Forms.NumericUpDown numFanSpeed;
        private System.Windows.Forms.Label lblSubExp;
        private System.Windows.Forms.NumericUpDown numSubExp;
        private System.Windows.Forms.Label lblRBIDuration;
        private System.Windows.Forms.NumericUpDown numRBIDuration;
        private System.Windows.Forms.Label lblRBIFlushes;
        private System.Windows.Forms.NumericUpDown numRBIFlushes;
        private System.Windows.Forms.Label lblReadoutMode;
        private System.Windows.Forms.NumericUpDown numReadoutMode;
        private System.Windows.Forms.Label lblGainHi;
        private System.Windows.Forms.NumericUpDown numGainHi;
        private System.Windows.Forms.Label lblGainLo;
        private System.Windows.Forms.NumericUpDown numGainLo;
        private System.Windows.Forms.CheckBox chkTrace;
        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;
    }
}
