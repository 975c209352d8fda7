namespace ASCOM.GeminiAutoCover2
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
            this.cmdOK = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.comboBoxComPort = new System.Windows.Forms.ComboBox();
            this.chkAutoSearch = new System.Windows.Forms.CheckBox();
            this.label2 = new System.Windows.Forms.Label();
            this.numPresetA = new System.Windows.Forms.NumericUpDown();
            this.numPresetB = new System.Windows.Forms.NumericUpDown();
            this.numPresetC = new System.Windows.Forms.NumericUpDown();
            this.numPresetD = new System.Windows.Forms.NumericUpDown();
            this.numPresetE = new System.Windows.Forms.NumericUpDown();
            this.chkHighBri = new System.Windows.Forms.CheckBox();
            this.chkBeepOff = new System.Windows.Forms.CheckBox();
            this.chkTrace = new System.Windows.Forms.CheckBox();
            ((System.ComponentModel.ISupportInitialize)(this.numPresetA)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numPresetB)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numPresetC)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numPresetD)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numPresetE)).BeginInit();
            this.SuspendLayout();
            // 
            // cmdOK
            // 
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.Location = new System.Drawing.Point(196, 176);
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Size = new System.Drawing.Size(75, 24);
            this.cmdOK.TabIndex = 20;
            this.cmdOK.Text = "OK";
            this.cmdOK.UseVisualStyleBackColor = true;
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.Location = new System.Drawing.Point(277, 176);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(75, 24);
            this.cmdCancel.TabIndex = 21;
            this.cmdCancel.Text = "Cancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(12, 15);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(53, 13);
            this.label1.TabIndex = 0;
            this.label1.Text = "COM Port";
            // 
            // comboBoxComPort
            // 
            this.comboBoxComPort.FormattingEnabled = true;
            this.comboBoxComPort.Location = new System.Drawing.Point(122, 12);
            this.comboBoxComPort.Name = "comboBoxComPort";
            this.comboBoxComPort.Size = new System.Drawing.Size(230, 21);
            this.comboBoxComPort.TabIndex = 1;
            // 
            // chkAutoSearch
            // 
            this.chkAutoSearch.AutoSize = true;
            this.chkAutoSearch.Location = new System.Drawing.Point(15, 39);
            this.chkAutoSearch.Name = "chkAutoSearch";
            this.chkAutoSearch.Size = new System.Drawing.Size(200, 17);
            this.chkAutoSearch.TabIndex = 2;
            this.chkAutoSearch.Text = "Auto search the COM port";
            this.chkAutoSearch.UseVisualStyleBackColor = true;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(12, 69);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(100, 13);
            this.label2.TabIndex = 3;
            this.label2.Text = "IR presets A-E";
            // 
            // numPresetA
            // 
            this.numPresetA.Location = new System.Drawing.Point(122, 66);
            this.numPresetA.Maximum = new decimal(new int[] {
            255,
            0,
            0,
            0});
            this.numPresetA.Name = "numPresetA";
            this.numPresetA.Size = new System.Drawing.Size(42, 20);
            this.numPresetA.TabIndex = 4;
            // 
            // numPresetB
            // 
            this.numPresetB.Location = new System.Drawing.Point(168, 66);
            this.numPresetB.Maximum = new decimal(new int[] {
            255,
            0,
            0,
            0});
            this.numPresetB.Name = "numPresetB";
            this.numPresetB.Size = new System.Drawing.Size(42, 20);
            this.numPresetB.TabIndex = 5;
            // 
            // numPresetC
            // 
            this.numPresetC.Location = new System.Drawing.Point(214, 66);
            this.numPresetC.Maximum = new decimal(new int[] {
            255,
            0,
            0,
            0});
            this.numPresetC.Name = "numPresetC";
            this.numPresetC.Size = new System.Drawing.Size(42, 20);
            this.numPresetC.TabIndex = 6;
            // 
            // numPresetD
            // 
            this.numPresetD.Location = new System.Drawing.Point(260, 66);
            this.numPresetD.Maximum = new decimal(new int[] {
            255,
            0,
            0,
            0});
            this.numPresetD.Name = "numPresetD";
            this.numPresetD.Size = new System.Drawing.Size(42, 20);
            this.numPresetD.TabIndex = 7;
            // 
            // numPresetE
            // 
            this.numPresetE.Location = new System.Drawing.Point(306, 66);
            this.numPresetE.Maximum = new decimal(new int[] {
            255,
            0,
            0,
            0});
            this.numPresetE.Name = "numPresetE";
            this.numPresetE.Size = new System.Drawing.Size(42, 20);
            this.numPresetE.TabIndex = 8;
            // 
            // chkHighBri
            // 
            this.chkHighBri.AutoSize = true;
            this.chkHighBri.Location = new System.Drawing.Point(15, 96);
            this.chkHighBri.Name = "chkHighBri";
            this.chkHighBri.Size = new System.Drawing.Size(200, 17);
            this.chkHighBri.TabIndex = 9;
            this.chkHighBri.Text = "High brightness mode";
            this.chkHighBri.UseVisualStyleBackColor = true;
            // 
            // chkBeepOff
            // 
            this.chkBeepOff.AutoSize = true;
            this.chkBeepOff.Location = new System.Drawing.Point(15, 120);
            this.chkBeepOff.Name = "chkBeepOff";
            this.chkBeepOff.Size = new System.Drawing.Size(200, 17);
            this.chkBeepOff.TabIndex = 10;
            this.chkBeepOff.Text = "Beep off";
            this.chkBeepOff.UseVisualStyleBackColor = true;
            // 
            // chkTrace
            // 
            this.chkTrace.AutoSize = true;
            this.chkTrace.Location = new System.Drawing.Point(15, 144);
            this.chkTrace.Name = "chkTrace";
            this.chkTrace.Size = new System.Drawing.Size(200, 17);
            this.chkTrace.TabIndex = 11;
            this.chkTrace.Text = "Trace on";
            this.chkTrace.UseVisualStyleBackColor = true;
            // 
            // SetupDialogForm
            // 
            this.AcceptButton = this.cmdOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.cmdCancel;
            this.ClientSize = new System.Drawing.Size(364, 212);
            this.Controls.Add(this.chkTrace);
            this.Controls.Add(this.chkBeepOff);
            this.Controls.Add(this.chkHighBri);
            this.Controls.Add(this.numPresetE);
            this.Controls.Add(this.numPresetD);
            this.Controls.Add(this.numPresetC);
            this.Controls.Add(this.numPresetB);
            this.Controls.Add(this.numPresetA);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.chkAutoSearch);
            this.Controls.Add(this.comboBoxComPort);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.cmdCancel);
            this.Controls.Add(this.cmdOK);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Gemini Motorized FlatPanel Setup";
            ((System.ComponentModel.ISupportInitialize)(this.numPresetA)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numPresetB)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numPresetC)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numPresetD)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numPresetE)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.ComboBox comboBoxComPort;
        private System.Windows.Forms.CheckBox chkAutoSearch;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.NumericUpDown numPresetA;
        private System.Windows.Forms.NumericUpDown numPresetB;
        private System.Windows.Forms.NumericUpDown numPresetC;
        private System.Windows.Forms.NumericUpDown numPresetD;
        private System.Windows.Forms.NumericUpDown numPresetE;
        private System.Windows.Forms.CheckBox chkHighBri;
        private System.Windows.Forms.CheckBox chkBeepOff;
        private System.Windows.Forms.CheckBox chkTrace;
    }
}
