using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;

namespace ASCOM.RPI_Camera_V3
{
    public partial class debugForm : Form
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

        private void InitializeComponent()
        {
            this.textBoxDebug = new System.Windows.Forms.TextBox();
            this.SuspendLayout();
            //
            // textBoxDebug
            //
            this.textBoxDebug.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.textBoxDebug.BackColor = System.Drawing.SystemColors.InfoText;
            this.textBoxDebug.ForeColor = System.Drawing.Color.Red;
            this.textBoxDebug.Location = new System.Drawing.Point(12, 12);
            this.textBoxDebug.Multiline = true;
            this.textBoxDebug.Name = "textBoxDebug";
            this.textBoxDebug.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.textBoxDebug.Size = new System.Drawing.Size(1241, 237);
            this.textBoxDebug.TabIndex = 0;
            this.textBoxDebug.Text = "First test line...";
            this.textBoxDebug.SelectionStart = textBoxDebug.TextLength;
            this.textBoxDebug.ScrollToCaret();
            //
            // debugForm
            //
            this.BackColor = Color.FromArgb(0x40, 0x40, 0x40);
            this.ClientSize = new System.Drawing.Size(1265, 261);
            this.Controls.Add(this.textBoxDebug);
            this.ForeColor = System.Drawing.Color.DarkRed;
            this.Name = "debugForm";
            this.Text = "RPi HQ debug form";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        internal System.Windows.Forms.TextBox textBoxDebug;
    }
}
