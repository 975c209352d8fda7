namespace ASCOM.PELSAVEL
{
    partial class DDRStatusInfo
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DDRStatusInfo));
            this.textBox_ddrInfo = new System.Windows.Forms.TextBox();
            this.button_hide = new System.Windows.Forms.Button();
            this.button_clear = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // textBox_ddrInfo
            // 
            this.textBox_ddrInfo.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.textBox_ddrInfo.HideSelection = false;
            this.textBox_ddrInfo.Location = new System.Drawing.Point(12, 12);
            this.textBox_ddrInfo.Multiline = true;
            this.textBox_ddrInfo.Name = "textBox_ddrInfo";
            this.textBox_ddrInfo.ReadOnly = true;
            this.textBox_ddrInfo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.textBox_ddrInfo.Size = new System.Drawing.Size(392, 376);
            this.textBox_ddrInfo.TabIndex = 0;
            this.textBox_ddrInfo.TextChanged += new System.EventHandler(this.textBox_ddrInfo_TextChanged);
            // 
            // button_hide
            // 
            this.button_hide.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.button_hide.Location = new System.Drawing.Point(329, 394);
            this.button_hide.Name = "button_hide";
            this.button_hide.Size = new System.Drawing.Size(75, 23);
            this.button_hide.TabIndex = 1;
            this.button_hide.Text = "Hide";
            this.button_hide.UseVisualStyleBackColor = true;
            this.button_hide.Click += new System.EventHandler(this.button_hide_Click);
            // 
            // button_clear
            // 
            this.button_clear.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.button_clear.Location = new System.Drawing.Point(12, 394);
            this.button_clear.Name = "button_clear";
            this.button_clear.Size = new System.Drawing.Size(75, 23);
            this.button_clear.TabIndex = 2;
            this.button_clear.Text = "Clear";
            this.button_clear.UseVisualStyleBackColor = true;
            this.button_clear.Click += new System.EventHandler(this.button_clear_Click);
            // 
            // DDRStatusInfo
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(416, 422);
            this.ControlBox = false;
            this.Controls.Add(this.button_clear);
            this.Controls.Add(this.button_hide);
            this.Controls.Add(this.textBox_ddrInfo);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "DDRStatusInfo";
            this.Text = "DDR Status Logger";
            this.TopMost = true;
            this.Load += new System.EventHandler(this.DDRStatusInfo_Load);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.TextBox textBox_ddrInfo;
        private System.Windows.Forms.Button button_hide;
        private System.Windows.Forms.Button button_clear;
    }
}
