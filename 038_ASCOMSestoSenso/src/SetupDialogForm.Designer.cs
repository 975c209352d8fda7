namespace ASCOM.SestoSenso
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
            this.buttonSetPosition = new System.Windows.Forms.Button();
            this.comboBoxComPort = new System.Windows.Forms.ComboBox();
            this.label1 = new System.Windows.Forms.Label();
            this.comboBoxSpeed = new System.Windows.Forms.ComboBox();
            this.label2 = new System.Windows.Forms.Label();
            this.numericUpDownTimeout = new System.Windows.Forms.NumericUpDown();
            this.label3 = new System.Windows.Forms.Label();
            this.chkTrace = new System.Windows.Forms.CheckBox();
            this.numericUpDownBacklash = new System.Windows.Forms.NumericUpDown();
            this.label4 = new System.Windows.Forms.Label();
            this.chkLock = new System.Windows.Forms.CheckBox();
            this.numericUpDownPosition = new System.Windows.Forms.NumericUpDown();
            this.label5 = new System.Windows.Forms.Label();
            this.chkTempCompAvailable = new System.Windows.Forms.CheckBox();
            this.numericUpDownTempCompParameter = new System.Windows.Forms.NumericUpDown();
            this.label6 = new System.Windows.Forms.Label();
            this.numericUpDownHysteresis = new System.Windows.Forms.NumericUpDown();
            this.label7 = new System.Windows.Forms.Label();
            this.numericUpDownCheckInterval = new System.Windows.Forms.NumericUpDown();
            this.label8 = new System.Windows.Forms.Label();
            this.chkTempCompReverse = new System.Windows.Forms.CheckBox();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownTimeout)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownBacklash)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownPosition)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownTempCompParameter)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownHysteresis)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownCheckInterval)).BeginInit();
            this.SuspendLayout();
            // 
            // cmdOK
            // 
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.Location = new System.Drawing.Point(196, 340);
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Size = new System.Drawing.Size(70, 24);
            this.cmdOK.Text = "OK";
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.Location = new System.Drawing.Point(270, 340);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(70, 24);
            this.cmdCancel.Text = "Cancel";
            // 
            // buttonSetPosition
            // 
            this.buttonSetPosition.Location = new System.Drawing.Point(260, 172);
            this.buttonSetPosition.Name = "buttonSetPosition";
            this.buttonSetPosition.Size = new System.Drawing.Size(80, 24);
            this.buttonSetPosition.Text = "Set position";
            this.buttonSetPosition.Click += new System.EventHandler(this.buttonSetPosition_Click);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(12, 15);
            this.label1.Name = "label1";
            this.label1.Text = "Port";
            // 
            // comboBoxComPort
            // 
            this.comboBoxComPort.Location = new System.Drawing.Point(150, 12);
            this.comboBoxComPort.Name = "comboBoxComPort";
            this.comboBoxComPort.Size = new System.Drawing.Size(190, 20);
            this.comboBoxComPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(12, 42);
            this.label2.Name = "label2";
            this.label2.Text = "Speed";
            // 
            // comboBoxSpeed
            // 
            this.comboBoxSpeed.Location = new System.Drawing.Point(150, 39);
            this.comboBoxSpeed.Name = "comboBoxSpeed";
            this.comboBoxSpeed.Size = new System.Drawing.Size(190, 20);
            this.comboBoxSpeed.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(12, 69);
            this.label3.Name = "label3";
            this.label3.Text = "Timeout (s)";
            // 
            // numericUpDownTimeout
            // 
            this.numericUpDownTimeout.Location = new System.Drawing.Point(150, 66);
            this.numericUpDownTimeout.Name = "numericUpDownTimeout";
            this.numericUpDownTimeout.Size = new System.Drawing.Size(190, 20);
            this.numericUpDownTimeout.Minimum = 1;
            this.numericUpDownTimeout.Maximum = 60;
            // 
            // chkTrace
            // 
            this.chkTrace.AutoSize = true;
            this.chkTrace.Location = new System.Drawing.Point(12, 95);
            this.chkTrace.Name = "chkTrace";
            this.chkTrace.Text = "Trace on";
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(12, 123);
            this.label4.Name = "label4";
            this.label4.Text = "Backlash (steps)";
            // 
            // numericUpDownBacklash
            // 
            this.numericUpDownBacklash.Location = new System.Drawing.Point(150, 120);
            this.numericUpDownBacklash.Name = "numericUpDownBacklash";
            this.numericUpDownBacklash.Size = new System.Drawing.Size(190, 20);
            this.numericUpDownBacklash.Maximum = 255;
            // 
            // chkLock
            // 
            this.chkLock.AutoSize = true;
            this.chkLock.Location = new System.Drawing.Point(12, 149);
            this.chkLock.Name = "chkLock";
            this.chkLock.Text = "Keep the motor locked on disconnect";
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(12, 177);
            this.label5.Name = "label5";
            this.label5.Text = "Position";
            // 
            // numericUpDownPosition
            // 
            this.numericUpDownPosition.Location = new System.Drawing.Point(150, 174);
            this.numericUpDownPosition.Name = "numericUpDownPosition";
            this.numericUpDownPosition.Size = new System.Drawing.Size(100, 20);
            this.numericUpDownPosition.Maximum = 2097151;
            // 
            // chkTempCompAvailable
            // 
            this.chkTempCompAvailable.AutoSize = true;
            this.chkTempCompAvailable.Location = new System.Drawing.Point(12, 203);
            this.chkTempCompAvailable.Name = "chkTempCompAvailable";
            this.chkTempCompAvailable.Text = "Temperature compensation available";
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point(12, 231);
            this.label6.Name = "label6";
            this.label6.Text = "Steps per degree";
            // 
            // numericUpDownTempCompParameter
            // 
            this.numericUpDownTempCompParameter.Location = new System.Drawing.Point(150, 228);
            this.numericUpDownTempCompParameter.Name = "numericUpDownTempCompParameter";
            this.numericUpDownTempCompParameter.Size = new System.Drawing.Size(190, 20);
            this.numericUpDownTempCompParameter.Maximum = 100000;
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point(12, 258);
            this.label7.Name = "label7";
            this.label7.Text = "Hysteresis (degrees)";
            // 
            // numericUpDownHysteresis
            // 
            this.numericUpDownHysteresis.Location = new System.Drawing.Point(150, 255);
            this.numericUpDownHysteresis.Name = "numericUpDownHysteresis";
            this.numericUpDownHysteresis.Size = new System.Drawing.Size(190, 20);
            this.numericUpDownHysteresis.DecimalPlaces = 2;
            this.numericUpDownHysteresis.Increment = 0.1M;
            this.numericUpDownHysteresis.Maximum = 10;
            // 
            // label8
            // 
            this.label8.AutoSize = true;
            this.label8.Location = new System.Drawing.Point(12, 285);
            this.label8.Name = "label8";
            this.label8.Text = "Check every (s)";
            // 
            // numericUpDownCheckInterval
            // 
            this.numericUpDownCheckInterval.Location = new System.Drawing.Point(150, 282);
            this.numericUpDownCheckInterval.Name = "numericUpDownCheckInterval";
            this.numericUpDownCheckInterval.Size = new System.Drawing.Size(190, 20);
            this.numericUpDownCheckInterval.Minimum = 1;
            this.numericUpDownCheckInterval.Maximum = 3600;
            // 
            // chkTempCompReverse
            // 
            this.chkTempCompReverse.AutoSize = true;
            this.chkTempCompReverse.Location = new System.Drawing.Point(12, 311);
            this.chkTempCompReverse.Name = "chkTempCompReverse";
            this.chkTempCompReverse.Text = "Reverse the compensation";
            // 
            // SetupDialogForm
            // 
            this.AcceptButton = this.cmdOK;
            this.CancelButton = this.cmdCancel;
            this.ClientSize = new System.Drawing.Size(352, 376);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.comboBoxComPort);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.comboBoxSpeed);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.numericUpDownTimeout);
            this.Controls.Add(this.chkTrace);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.numericUpDownBacklash);
            this.Controls.Add(this.chkLock);
            this.Controls.Add(this.label5);
            this.Controls.Add(this.numericUpDownPosition);
            this.Controls.Add(this.chkTempCompAvailable);
            this.Controls.Add(this.label6);
            this.Controls.Add(this.numericUpDownTempCompParameter);
            this.Controls.Add(this.label7);
            this.Controls.Add(this.numericUpDownHysteresis);
            this.Controls.Add(this.label8);
            this.Controls.Add(this.numericUpDownCheckInterval);
            this.Controls.Add(this.chkTempCompReverse);
            this.Controls.Add(this.buttonSetPosition);
            this.Controls.Add(this.cmdOK);
            this.Controls.Add(this.cmdCancel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Sesto Senso Setup";
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownTimeout)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownBacklash)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownPosition)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownTempCompParameter)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownHysteresis)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownCheckInterval)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;
        private System.Windows.Forms.Button buttonSetPosition;
        private System.Windows.Forms.ComboBox comboBoxComPort;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.ComboBox comboBoxSpeed;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.NumericUpDown numericUpDownTimeout;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.CheckBox chkTrace;
        private System.Windows.Forms.NumericUpDown numericUpDownBacklash;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.CheckBox chkLock;
        private System.Windows.Forms.NumericUpDown numericUpDownPosition;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.CheckBox chkTempCompAvailable;
        private System.Windows.Forms.NumericUpDown numericUpDownTempCompParameter;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.NumericUpDown numericUpDownHysteresis;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.NumericUpDown numericUpDownCheckInterval;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.CheckBox chkTempCompReverse;
    }
}
