namespace ASCOM.ZalteVan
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
            this.comboBoxComPort = new System.Windows.Forms.ComboBox();
            this.chkManual = new System.Windows.Forms.CheckBox();
            this.label2 = new System.Windows.Forms.Label();
            this.comboBoxLang = new System.Windows.Forms.ComboBox();
            this.chkTrace = new System.Windows.Forms.CheckBox();
            this.cmdOK = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            this.label1.Location = new System.Drawing.Point(12, 15);
            this.label1.Size = new System.Drawing.Size(70, 18);
            this.label1.Text = "COM Port";
            this.comboBoxComPort.Location = new System.Drawing.Point(90, 12);
            this.comboBoxComPort.Size = new System.Drawing.Size(160, 21);
            this.chkManual.Location = new System.Drawing.Point(12, 40);
            this.chkManual.Size = new System.Drawing.Size(238, 20);
            this.chkManual.Text = "Manual COM (no scan of every port)";
            this.label2.Location = new System.Drawing.Point(12, 69);
            this.label2.Size = new System.Drawing.Size(70, 18);
            this.label2.Text = "Language";
            this.comboBoxLang.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxLang.Items.AddRange(new object[] { "en", "zh" });
            this.comboBoxLang.Location = new System.Drawing.Point(90, 66);
            this.comboBoxLang.Size = new System.Drawing.Size(160, 21);
            this.chkTrace.Location = new System.Drawing.Point(12, 94);
            this.chkTrace.Size = new System.Drawing.Size(200, 20);
            this.chkTrace.Text = "Trace on";
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.Location = new System.Drawing.Point(94, 124);
            this.cmdOK.Size = new System.Drawing.Size(75, 24);
            this.cmdOK.Text = "OK";
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.Location = new System.Drawing.Point(175, 124);
            this.cmdCancel.Size = new System.Drawing.Size(75, 24);
            this.cmdCancel.Text = "Cancel";
            this.AcceptButton = this.cmdOK;
            this.CancelButton = this.cmdCancel;
            this.ClientSize = new System.Drawing.Size(262, 160);
            this.Controls.AddRange(new System.Windows.Forms.Control[] { this.label1, this.comboBoxComPort, this.chkManual,
                this.label2, this.comboBoxLang, this.chkTrace, this.cmdOK, this.cmdCancel });
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.Text = "WelriDexs Setup";
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.ComboBox comboBoxComPort;
        private System.Windows.Forms.CheckBox chkManual;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.ComboBox comboBoxLang;
        private System.Windows.Forms.CheckBox chkTrace;
        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;
    }
}
