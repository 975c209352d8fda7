namespace ASCOM.TorlaRio
{
    partial class FWUpdate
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
            this.components = new System.ComponentModel.Container();
            this.btnOpenFile = new System.Windows.Forms.Button();
            this.tbFilePath = new System.Windows.Forms.TextBox();
            this.pbUpdate = new System.Windows.Forms.ProgressBar();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.lbFWType = new System.Windows.Forms.Label();
            this.cbFWType = new System.Windows.Forms.ComboBox();
            this.lbCurrentFwVer = new System.Windows.Forms.Label();
            this.lbInfoShow = new System.Windows.Forms.Label();
            this.btnOnlineUpdate = new System.Windows.Forms.Button();
            this.lbCurrentFwVerText = new System.Windows.Forms.Label();
            this.lbLastestFwVerText = new System.Windows.Forms.Label();
            this.lbLastestFwVer = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // btnOpenFile
            // 
            this.btnOpenFile.Location = new System.Drawing.Point(458, 76);
            this.btnOpenFile.Name = "btnOpenFile";
            this.btnOpenFile.Size = new System.Drawing.Size(96, 23);
            this.btnOpenFile.TabIndex = 1;
            this.btnOpenFile.Text = "OpenFile";
            this.btnOpenFile.UseVisualStyleBackColor = true;
            this.btnOpenFile.Click += new System.EventHandler(this.btnOpenFile_Click);
            // 
            // tbFilePath
            // 
            this.tbFilePath.Enabled = false;
            this.tbFilePath.Location = new System.Drawing.Point(22, 78);
            this.tbFilePath.Name = "tbFilePath";
            this.tbFilePath.Size = new System.Drawing.Size(402, 21);
            this.tbFilePath.TabIndex = 2;
            // 
            // pbUpdate
            // 
            this.pbUpdate.Location = new System.Drawing.Point(22, 125);
            this.pbUpdate.Name = "pbUpdate";
            this.pbUpdate.Size = new System.Drawing.Size(402, 23);
            this.pbUpdate.TabIndex = 3;
            // 
            // timer1
            // 
            this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
            // 
            // lbFWType
            // 
            this.lbFWType.AutoSize = true;
            this.lbFWType.Location = new System.Drawing.Point(24, 36);
            this.lbFWType.Name = "lbFWType";
            this.lbFWType.Size = new System.Drawing.Size(83, 12);
            this.lbFWType.TabIndex = 5;
            this.lbFWType.Text = "Firmware Type";
            // 
            // cbFWType
            // 
            this.cbFWType.FormattingEnabled = true;
            this.cbFWType.Location = new System.Drawing.Point(118, 33);
            this.cbFWType.Name = "cbFWType";
            this.cbFWType.Size = new System.Drawing.Size(121, 20);
            this.cbFWType.TabIndex = 6;
            this.cbFWType.SelectedIndexChanged += new System.EventHandler(this.cbFWType_SelectedIndexChanged);
            // 
            // lbCurrentFwVer
            // 
            this.lbCurrentFwVer.AutoSize = true;
            this.lbCurrentFwVer.Location = new System.Drawing.Point(360, 36);
            this.lbCurrentFwVer.Name = "lbCurrentFwVer";
            this.lbCurrentFwVer.Size = new System.Drawing.Size(23, 12);
            this.lbCurrentFwVer.TabIndex = 7;
            this.lbCurrentFwVer.Text = "0.0";
            // 
            // lbInfoShow
            // 
            this.lbInfoShow.AutoSize = true;
            this.lbInfoShow.Font = new System.Drawing.Font("等线", 10F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lbInfoShow.Location = new System.Drawing.Point(22, 171);
            this.lbInfoShow.Name = "lbInfoShow";
            this.lbInfoShow.Size = new System.Drawing.Size(30, 14);
            this.lbInfoShow.TabIndex = 8;
            this.lbInfoShow.Text = "Info";
            // 
            // btnOnlineUpdate
            // 
            this.btnOnlineUpdate.Location = new System.Drawing.Point(458, 125);
            this.btnOnlineUpdate.Name = "btnOnlineUpdate";
            this.btnOnlineUpdate.Size = new System.Drawing.Size(96, 23);
            this.btnOnlineUpdate.TabIndex = 10;
            this.btnOnlineUpdate.Text = "OnlineUpdate";
            this.btnOnlineUpdate.UseVisualStyleBackColor = true;
            this.btnOnlineUpdate.Click += new System.EventHandler(this.btnOnlineUpdate_Click);
            // 
            // lbCurrentFwVerText
            // 
            this.lbCurrentFwVerText.AutoSize = true;
            this.lbCurrentFwVerText.Location = new System.Drawing.Point(271, 36);
            this.lbCurrentFwVerText.Name = "lbCurrentFwVerText";
            this.lbCurrentFwVerText.Size = new System.Drawing.Size(83, 12);
            this.lbCurrentFwVerText.TabIndex = 11;
            this.lbCurrentFwVerText.Text = "CurrentFwVer:";
            // 
            // lbLastestFwVerText
            // 
            this.lbLastestFwVerText.AutoSize = true;
            this.lbLastestFwVerText.Location = new System.Drawing.Point(425, 36);
            this.lbLastestFwVerText.Name = "lbLastestFwVerText";
            this.lbLastestFwVerText.Size = new System.Drawing.Size(77, 12);
            this.lbLastestFwVerText.TabIndex = 13;
            this.lbLastestFwVerText.Text = "LatestFwVer:";
            // 
            // lbLastestFwVer
            // 
            this.lbLastestFwVer.AutoSize = true;
            this.lbLastestFwVer.Location = new System.Drawing.Point(514, 36);
            this.lbLastestFwVer.Name = "lbLastestFwVer";
            this.lbLastestFwVer.Size = new System.Drawing.Size(23, 12);
            this.lbLastestFwVer.TabIndex = 12;
            this.lbLastestFwVer.Text = "0.0";
            // 
            // FWUpdate
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(584, 211);
            this.Controls.Add(this.lbLastestFwVerText);
            this.Controls.Add(this.lbLastestFwVer);
            this.Controls.Add(this.lbCurrentFwVerText);
            this.Controls.Add(this.btnOnlineUpdate);
            this.Controls.Add(this.lbInfoShow);
            this.Controls.Add(this.lbCurrentFwVer);
            this.Controls.Add(this.cbFWType);
            this.Controls.Add(this.lbFWType);
            this.Controls.Add(this.pbUpdate);
            this.Controls.Add(this.tbFilePath);
            this.Controls.Add(this.btnOpenFile);
            this.MaximumSize = new System.Drawing.Size(600, 250);
            this.MinimumSize = new System.Drawing.Size(600, 250);
            this.Name = "FWUpdate";
            this.Text = "FWUpdate";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.FWUpdate_FormClosing);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        private System.Windows.Forms.Button btnOpenFile;
        private System.Windows.Forms.TextBox tbFilePath;
        private System.Windows.Forms.ProgressBar pbUpdate;
        private System.Windows.Forms.Timer timer1;
        private System.Windows.Forms.Label lbFWType;
        private System.Windows.Forms.ComboBox cbFWType;
        private System.Windows.Forms.Label lbCurrentFwVer;
        private System.Windows.Forms.Label lbInfoShow;
        private System.Windows.Forms.Button btnOnlineUpdate;
        private System.Windows.Forms.Label lbCurrentFwVerText;
        private System.Windows.Forms.Label lbLastestFwVerText;
        private System.Windows.Forms.Label lbLastestFwVer;
    }
}
