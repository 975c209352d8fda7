#pragma warning disable CA1416
namespace ASCOM.LocalServer {
    partial class ErrorDialog {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            this.lbWarning = new System.Windows.Forms.Label();
            this.panelError = new System.Windows.Forms.Panel();
            this.lbTitle = new System.Windows.Forms.Label();
            this.panelError.SuspendLayout();
            this.SuspendLayout();
            // 
            // lbWarning
            // 
            this.lbWarning.Font = new System.Drawing.Font("Segoe UI", 10F);
            this.lbWarning.ForeColor = System.Drawing.SystemColors.ButtonFace;
            this.lbWarning.Location = new System.Drawing.Point(25, 48);
            this.lbWarning.Name = "lbWarning";
            this.lbWarning.Size = new System.Drawing.Size(271, 62);
            this.lbWarning.TabIndex = 0;
            this.lbWarning.Text = "Device error.\r\nPlease disconnect and check your device.";
            this.lbWarning.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // panelError
            // 
            this.panelError.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(25)))), ((int)(((byte)(25)))), ((int)(((byte)(25)))));
            this.panelError.Controls.Add(this.lbTitle);
            this.panelError.Controls.Add(this.lbWarning);
            this.panelError.Location = new System.Drawing.Point(24, 12);
            this.panelError.Name = "panelError";
            this.panelError.Size = new System.Drawing.Size(321, 135);
            this.panelError.TabIndex = 1;
            // 
            // lbTitle
            // 
            this.lbTitle.Font = new System.Drawing.Font("Segoe UI", 12F);
            this.lbTitle.ForeColor = System.Drawing.Color.IndianRed;
            this.lbTitle.Location = new System.Drawing.Point(103, 18);
            this.lbTitle.Name = "lbTitle";
            this.lbTitle.Size = new System.Drawing.Size(118, 30);
            this.lbTitle.TabIndex = 1;
            this.lbTitle.Text = "SytedorFD Error";
            this.lbTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // ErrorDialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Desktop;
            this.ClientSize = new System.Drawing.Size(370, 159);
            this.Controls.Add(this.panelError);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "ErrorDialog";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Warning";
            this.TopMost = true;
            this.Load += new System.EventHandler(this.ErrorDialog_Load);
            this.panelError.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Label lbWarning;
        private System.Windows.Forms.Panel panelError;
        private System.Windows.Forms.Label lbTitle;
        /// <summary>
        /// A delegate type for safe cross thread calls.
        /// </summary>
        private delegate void SetTextCallback(string text);
    }
}
