namespace ASCOM.NiteCrawler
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
            this.label1 = new System.Windows.Forms.Label();
            this.comboBoxPort = new System.Windows.Forms.ComboBox();
            this.label2 = new System.Windows.Forms.Label();
            this.numericMinTurns = new System.Windows.Forms.NumericUpDown();
            this.label3 = new System.Windows.Forms.Label();
            this.numericMaxTurns = new System.Windows.Forms.NumericUpDown();
            this.label4 = new System.Windows.Forms.Label();
            this.numericSteps = new System.Windows.Forms.NumericUpDown();
            this.label5 = new System.Windows.Forms.Label();
            this.numericCoefficient = new System.Windows.Forms.NumericUpDown();
            this.label6 = new System.Windows.Forms.Label();
            this.numericHysteresis = new System.Windows.Forms.NumericUpDown();
            this.chkTrace = new System.Windows.Forms.CheckBox();
            this.cmdOK = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.numericMinTurns)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericMaxTurns)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericSteps)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericCoefficient)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericHysteresis)).BeginInit();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(12, 15);
            this.label1.Name = "label1";
            this.label1.TabIndex = 0;
            this.label1.Text = "Serial port";
            // 
            // comboBoxPort
            // 
            this.comboBoxPort.Location = new System.Drawing.Point(232, 12);
            this.comboBoxPort.Name = "comboBoxPort";
            this.comboBoxPort.Size = new System.Drawing.Size(120, 20);
            this.comboBoxPort.TabIndex = 1;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(12, 42);
            this.label2.Name = "label2";
            this.label2.TabIndex = 2;
            this.label2.Text = "Minimum turns";
            // 
            // numericMinTurns
            // 
            this.numericMinTurns.DecimalPlaces = 4;
            this.numericMinTurns.Increment = new decimal(new int[] { 1, 0, 0, 131072 });
            this.numericMinTurns.Maximum = new decimal(new int[] { 100, 0, 0, 0 });
            this.numericMinTurns.Minimum = new decimal(new int[] { 100, 0, 0, -2147483648 });
            this.numericMinTurns.Location = new System.Drawing.Point(232, 39);
            this.numericMinTurns.Name = "numericMinTurns";
            this.numericMinTurns.Size = new System.Drawing.Size(120, 20);
            this.numericMinTurns.TabIndex = 3;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(12, 69);
            this.label3.Name = "label3";
            this.label3.TabIndex = 4;
            this.label3.Text = "Maximum turns";
            // 
            // numericMaxTurns
            // 
            this.numericMaxTurns.DecimalPlaces = 4;
            this.numericMaxTurns.Increment = new decimal(new int[] { 1, 0, 0, 131072 });
            this.numericMaxTurns.Maximum = new decimal(new int[] { 100, 0, 0, 0 });
            this.numericMaxTurns.Minimum = new decimal(new int[] { 100, 0, 0, -2147483648 });
            this.numericMaxTurns.Location = new System.Drawing.Point(232, 66);
            this.numericMaxTurns.Name = "numericMaxTurns";
            this.numericMaxTurns.Size = new System.Drawing.Size(120, 20);
            this.numericMaxTurns.TabIndex = 5;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(12, 96);
            this.label4.Name = "label4";
            this.label4.TabIndex = 6;
            this.label4.Text = "Focuser steps";
            // 
            // numericSteps
            // 
            this.numericSteps.Maximum = new decimal(new int[] { 10000000, 0, 0, 0 });
            this.numericSteps.Location = new System.Drawing.Point(232, 93);
            this.numericSteps.Name = "numericSteps";
            this.numericSteps.Size = new System.Drawing.Size(120, 20);
            this.numericSteps.TabIndex = 7;
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(12, 123);
            this.label5.Name = "label5";
            this.label5.TabIndex = 8;
            this.label5.Text = "Temperature coefficient (steps/°C)";
            // 
            // numericCoefficient
            // 
            this.numericCoefficient.Maximum = new decimal(new int[] { 100000, 0, 0, 0 });
            this.numericCoefficient.Minimum = new decimal(new int[] { 100000, 0, 0, -2147483648 });
            this.numericCoefficient.Location = new System.Drawing.Point(232, 120);
            this.numericCoefficient.Name = "numericCoefficient";
            this.numericCoefficient.Size = new System.Drawing.Size(120, 20);
            this.numericCoefficient.TabIndex = 9;
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point(12, 150);
            this.label6.Name = "label6";
            this.label6.TabIndex = 10;
            this.label6.Text = "Compensation hysteresis (steps)";
            // 
            // numericHysteresis
            // 
            this.numericHysteresis.Maximum = new decimal(new int[] { 100000, 0, 0, 0 });
            this.numericHysteresis.Location = new System.Drawing.Point(232, 147);
            this.numericHysteresis.Name = "numericHysteresis";
            this.numericHysteresis.Size = new System.Drawing.Size(120, 20);
            this.numericHysteresis.TabIndex = 11;
            // 
            // chkTrace
            // 
            this.chkTrace.AutoSize = true;
            this.chkTrace.Location = new System.Drawing.Point(15, 177);
            this.chkTrace.Name = "chkTrace";
            this.chkTrace.TabIndex = 12;
            this.chkTrace.Text = "Trace on";
            this.chkTrace.UseVisualStyleBackColor = true;
            // 
            // cmdOK
            // 
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.Location = new System.Drawing.Point(196, 204);
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Size = new System.Drawing.Size(75, 24);
            this.cmdOK.TabIndex = 13;
            this.cmdOK.Text = "OK";
            this.cmdOK.UseVisualStyleBackColor = true;
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.Location = new System.Drawing.Point(277, 204);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(75, 24);
            this.cmdCancel.TabIndex = 14;
            this.cmdCancel.Text = "Cancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            // 
            // SetupDialogForm
            // 
            this.AcceptButton = this.cmdOK;
            this.CancelButton = this.cmdCancel;
            this.ClientSize = new System.Drawing.Size(364, 240);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.comboBoxPort);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.numericMinTurns);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.numericMaxTurns);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.numericSteps);
            this.Controls.Add(this.label5);
            this.Controls.Add(this.numericCoefficient);
            this.Controls.Add(this.label6);
            this.Controls.Add(this.numericHysteresis);
            this.Controls.Add(this.chkTrace);
            this.Controls.Add(this.cmdOK);
            this.Controls.Add(this.cmdCancel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "NiteCrawler Setup";
            ((System.ComponentModel.ISupportInitialize)(this.numericMinTurns)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericMaxTurns)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericSteps)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericCoefficient)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericHysteresis)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.ComboBox comboBoxPort;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.NumericUpDown numericMinTurns;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.NumericUpDown numericMaxTurns;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.NumericUpDown numericSteps;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.NumericUpDown numericCoefficient;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.NumericUpDown numericHysteresis;
        private System.Windows.Forms.CheckBox chkTrace;
        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;
    }
}
