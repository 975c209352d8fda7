namespace ASCOM.HUBOI
{
    partial class frmMain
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
            this.layout = new System.Windows.Forms.TableLayoutPanel();
            this.lblPort = new System.Windows.Forms.Label();
            this.lblRa = new System.Windows.Forms.Label();
            this.lblDec = new System.Windows.Forms.Label();
            this.lblAltAz = new System.Windows.Forms.Label();
            this.lblPier = new System.Windows.Forms.Label();
            this.lblState = new System.Windows.Forms.Label();
            this.layout.SuspendLayout();
            this.SuspendLayout();
            //
            // layout
            //
            this.layout.ColumnCount = 2;
            this.layout.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 90F));
            this.layout.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.layout.Dock = System.Windows.Forms.DockStyle.Fill;
            this.layout.Padding = new System.Windows.Forms.Padding(8);
            this.layout.RowCount = 6;
            string[] captions = { "Port", "RA", "Dec", "Alt / Az", "Pier side", "State" };
            System.Windows.Forms.Label[] values = { this.lblPort, this.lblRa, this.lblDec, this.lblAltAz, this.lblPier, this.lblState };
            for (int i = 0; i < values.Length; i++)
            {
                this.layout.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24F));
                this.layout.Controls.Add(new System.Windows.Forms.Label { Text = captions[i], AutoSize = true }, 0, i);
                values[i].AutoSize = true;
                this.layout.Controls.Add(values[i], 1, i);
            }
            this.lblPort.Name = "lblPort";
            this.lblPort.Text = "Not connected";
            this.lblRa.Name = "lblRa";
            this.lblDec.Name = "lblDec";
            this.lblAltAz.Name = "lblAltAz";
            this.lblPier.Name = "lblPier";
            this.lblState.Name = "lblState";
            //
            // frmMain
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(300, 170);
            this.Controls.Add(this.layout);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.Name = "frmMain";
            this.Text = "Hubo-i Server";
            this.layout.ResumeLayout(false);
            this.layout.PerformLayout();
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.TableLayoutPanel layout;
        private System.Windows.Forms.Label lblPort;
        private System.Windows.Forms.Label lblRa;
        private System.Windows.Forms.Label lblDec;
        private System.Windows.Forms.Label lblAltAz;
        private System.Windows.Forms.Label lblPier;
        private System.Windows.Forms.Label lblState;
    }
}
