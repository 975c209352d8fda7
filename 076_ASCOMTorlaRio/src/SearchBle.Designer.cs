namespace ASCOM.TorlaRio
{
    partial class SearchBle
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ASCOM.TorlaRio.SearchBle));
            this.listBox = new System.Windows.Forms.ListBox();
            this.lb_search = new System.Windows.Forms.Label();
            this.btnSearch = new System.Windows.Forms.Button();
            this.lbTip = new System.Windows.Forms.Label();
            this.lbnext = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // listBox
            // 
            this.listBox.FormattingEnabled = true;
            this.listBox.ItemHeight = 12;
            this.listBox.Location = new System.Drawing.Point(-1, 52);
            this.listBox.Name = "listBox";
            this.listBox.Size = new System.Drawing.Size(226, 124);
            this.listBox.TabIndex = 0;
            this.listBox.DoubleClick += new System.EventHandler(this.listBox_DoubleClick);
            // 
            // lb_search
            // 
            this.lb_search.AutoSize = true;
            this.lb_search.Location = new System.Drawing.Point(-1, 28);
            this.lb_search.Name = "lb_search";
            this.lb_search.Size = new System.Drawing.Size(119, 12);
            this.lb_search.TabIndex = 1;
            this.lb_search.Text = "Search in Bluetooth";
            // 
            // btnSearch
            // 
            this.btnSearch.Location = new System.Drawing.Point(137, 21);
            this.btnSearch.Name = "btnSearch";
            this.btnSearch.Size = new System.Drawing.Size(75, 23);
            this.btnSearch.TabIndex = 2;
            this.btnSearch.Text = "Search";
            this.btnSearch.UseVisualStyleBackColor = true;
            this.btnSearch.Click += new System.EventHandler(this.btnSearch_Click);
            // 
            // lbTip
            // 
            this.lbTip.AutoSize = true;
            this.lbTip.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lbTip.ForeColor = System.Drawing.Color.DodgerBlue;
            this.lbTip.Location = new System.Drawing.Point(0, 185);
            this.lbTip.Name = "lbTip";
            this.lbTip.Size = new System.Drawing.Size(215, 12);
            this.lbTip.TabIndex = 3;
            this.lbTip.Text = "Double click to connect device";
            // 
            // lbnext
            // 
            this.lbnext.AutoSize = true;
            this.lbnext.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lbnext.ForeColor = System.Drawing.Color.DodgerBlue;
            this.lbnext.Location = new System.Drawing.Point(0, 206);
            this.lbnext.Name = "lbnext";
            this.lbnext.Size = new System.Drawing.Size(47, 12);
            this.lbnext.TabIndex = 4;
            this.lbnext.Text = "label1";
            // 
            // SearchBle
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(222, 225);
            this.Controls.Add(this.lbnext);
            this.Controls.Add(this.lbTip);
            this.Controls.Add(this.btnSearch);
            this.Controls.Add(this.lb_search);
            this.Controls.Add(this.listBox);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(238, 264);
            this.MinimumSize = new System.Drawing.Size(238, 264);
            this.Name = "SearchBle";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Search Bluetooth devices";
            this.TopMost = true;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.SearchBle_FormClosing);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.SearchBle_FormClosed);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.ListBox listBox;
        private System.Windows.Forms.Label lb_search;
        private System.Windows.Forms.Button btnSearch;
        private System.Windows.Forms.Label lbTip;
        private System.Windows.Forms.Label lbnext;
    }
}
