namespace ASCOM.Beaver
{
    partial class SetupDialogForm
    {
        private System.Windows.Forms.RadioButton radioSerial;
        private System.Windows.Forms.RadioButton radioUdp;
        private System.Windows.Forms.ComboBox comboBoxComPort;
        private System.Windows.Forms.TextBox textBoxIP;
        private System.Windows.Forms.TextBox textBoxPort;
        private System.Windows.Forms.CheckBox chkStatusWin;
        private System.Windows.Forms.CheckBox chkAlwaysVisible;
        private System.Windows.Forms.CheckBox chkTrace;
        private System.Windows.Forms.Button cmdFWUpdate;
        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;

        private void InitializeComponent()
        {
            this.radioSerial = new System.Windows.Forms.RadioButton();
            this.radioUdp = new System.Windows.Forms.RadioButton();
            this.comboBoxComPort = new System.Windows.Forms.ComboBox();
            this.textBoxIP = new System.Windows.Forms.TextBox();
            this.textBoxPort = new System.Windows.Forms.TextBox();
            this.chkStatusWin = new System.Windows.Forms.CheckBox();
            this.chkAlwaysVisible = new System.Windows.Forms.CheckBox();
            this.chkTrace = new System.Windows.Forms.CheckBox();
            this.cmdFWUpdate = new System.Windows.Forms.Button();
            this.cmdOK = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // radioSerial
            // 
            this.radioSerial.Location = new System.Drawing.Point(12, 12);
            this.radioSerial.Name = "radioSerial";
            this.radioSerial.Size = new System.Drawing.Size(110, 20);
            this.radioSerial.Text = "COM Port";
            // 
            // comboBoxComPort
            // 
            this.comboBoxComPort.Location = new System.Drawing.Point(128, 12);
            this.comboBoxComPort.Name = "comboBoxComPort";
            this.comboBoxComPort.Size = new System.Drawing.Size(180, 21);
            // 
            // radioUdp
            // 
            this.radioUdp.Location = new System.Drawing.Point(12, 42);
            this.radioUdp.Name = "radioUdp";
            this.radioUdp.Size = new System.Drawing.Size(110, 20);
            this.radioUdp.Text = "IP / UDP port";
            // 
            // textBoxIP
            // 
            this.textBoxIP.Location = new System.Drawing.Point(128, 42);
            this.textBoxIP.Name = "textBoxIP";
            this.textBoxIP.Size = new System.Drawing.Size(120, 20);
            // 
            // textBoxPort
            // 
            this.textBoxPort.Location = new System.Drawing.Point(254, 42);
            this.textBoxPort.Name = "textBoxPort";
            this.textBoxPort.Size = new System.Drawing.Size(54, 20);
            // 
            // chkStatusWin
            // 
            this.chkStatusWin.Location = new System.Drawing.Point(12, 74);
            this.chkStatusWin.Name = "chkStatusWin";
            this.chkStatusWin.Size = new System.Drawing.Size(296, 20);
            this.chkStatusWin.Text = "Use status window";
            // 
            // chkAlwaysVisible
            // 
            this.chkAlwaysVisible.Location = new System.Drawing.Point(12, 98);
            this.chkAlwaysVisible.Name = "chkAlwaysVisible";
            this.chkAlwaysVisible.Size = new System.Drawing.Size(296, 20);
            this.chkAlwaysVisible.Text = "Status window always visible";
            // 
            // chkTrace
            // 
            this.chkTrace.Location = new System.Drawing.Point(12, 122);
            this.chkTrace.Name = "chkTrace";
            this.chkTrace.Size = new System.Drawing.Size(296, 20);
            this.chkTrace.Text = "Trace on";
            // 
            // cmdFWUpdate
            // 
            this.cmdFWUpdate.Location = new System.Drawing.Point(12, 154);
            this.cmdFWUpdate.Name = "cmdFWUpdate";
            this.cmdFWUpdate.Size = new System.Drawing.Size(110, 24);
            this.cmdFWUpdate.Text = "Firmware update";
            this.cmdFWUpdate.Click += new System.EventHandler(this.cmdFWUpdate_Click);
            // 
            // cmdOK
            // 
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.Location = new System.Drawing.Point(168, 154);
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Size = new System.Drawing.Size(67, 24);
            this.cmdOK.Text = "OK";
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.Location = new System.Drawing.Point(241, 154);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(67, 24);
            this.cmdCancel.Text = "Cancel";
            // 
            // SetupDialogForm
            // 
            this.AcceptButton = this.cmdOK;
            this.CancelButton = this.cmdCancel;
            this.ClientSize = new System.Drawing.Size(320, 190);
            this.Controls.AddRange(new System.Windows.Forms.Control[] { this.radioSerial, this.comboBoxComPort, this.radioUdp,
                this.textBoxIP, this.textBoxPort, this.chkStatusWin, this.chkAlwaysVisible, this.chkTrace, this.cmdFWUpdate,
                this.cmdOK, this.cmdCancel });
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Beaver Dome Setup";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
