namespace ASCOM.ZalteVan
{
    partial class Form1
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
            this.labelFirmware = new System.Windows.Forms.Label();
            this.labelClose = new System.Windows.Forms.Label();
            this.labelOpen = new System.Windows.Forms.Label();
            this.labelPosition = new System.Windows.Forms.Label();
            this.labelVoltage = new System.Windows.Forms.Label();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.SuspendLayout();
            this.labelFirmware.Location = new System.Drawing.Point(12, 12);
            this.labelFirmware.Size = new System.Drawing.Size(200, 18);
            this.labelClose.Location = new System.Drawing.Point(12, 34);
            this.labelClose.Size = new System.Drawing.Size(200, 18);
            this.labelOpen.Location = new System.Drawing.Point(12, 56);
            this.labelOpen.Size = new System.Drawing.Size(200, 18);
            this.labelPosition.Location = new System.Drawing.Point(12, 78);
            this.labelPosition.Size = new System.Drawing.Size(200, 18);
            this.labelVoltage.Location = new System.Drawing.Point(12, 100);
            this.labelVoltage.Size = new System.Drawing.Size(200, 18);
            this.timer1.Interval = 500;
            this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
            this.ClientSize = new System.Drawing.Size(224, 130);
            this.Controls.AddRange(new System.Windows.Forms.Control[] { this.labelFirmware, this.labelClose, this.labelOpen,
                this.labelPosition, this.labelVoltage });
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.Name = "Form1";
            this.Text = "ZalteVan";
            this.Load += new System.EventHandler(this.Form1_Load);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.Form1_FormClosed);
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.Label labelFirmware;
        private System.Windows.Forms.Label labelClose;
        private System.Windows.Forms.Label labelOpen;
        private System.Windows.Forms.Label labelPosition;
        private System.Windows.Forms.Label labelVoltage;
        private System.Windows.Forms.Timer timer1;
    }
}
