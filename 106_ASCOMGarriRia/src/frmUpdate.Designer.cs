namespace ASCOM.GarriRia
{
	partial class frmUpdate
	{
		private System.ComponentModel.IContainer components = null;

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null)) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.prgUpdate = new System.Windows.Forms.ProgressBar();
			this.txtRecived = new System.Windows.Forms.TextBox();
			this.btnStart = new System.Windows.Forms.Button();
			this.timer = new System.Windows.Forms.Timer(this.components);
			this.textBox = new System.Windows.Forms.TextBox();
			this.btnOk = new System.Windows.Forms.Button();
			this.btnCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// prgUpdate
			// 
			this.prgUpdate.Location = new System.Drawing.Point(12, 22);
			this.prgUpdate.Name = "prgUpdate";
			this.prgUpdate.Size = new System.Drawing.Size(346, 8);
			this.prgUpdate.TabIndex = 14;
			// 
			// txtRecived
			// 
			this.txtRecived.Location = new System.Drawing.Point(12, 47);
			this.txtRecived.Multiline = true;
			this.txtRecived.Name = "txtRecived";
			this.txtRecived.Size = new System.Drawing.Size(418, 169);
			this.txtRecived.TabIndex = 12;
			// 
			// btnStart
			// 
			this.btnStart.Location = new System.Drawing.Point(364, 12);
			this.btnStart.Name = "btnStart";
			this.btnStart.Size = new System.Drawing.Size(71, 29);
			this.btnStart.TabIndex = 9;
			this.btnStart.Text = "START";
			this.btnStart.UseVisualStyleBackColor = true;
			this.btnStart.Click += new System.EventHandler(this.btnStart_Click);
			// 
			// timer
			// 
			this.timer.Tick += new System.EventHandler(this.timer_Tick);
			// 
			// textBox
			// 
			this.textBox.Location = new System.Drawing.Point(12, 321);
			this.textBox.Name = "textBox";
			this.textBox.Size = new System.Drawing.Size(254, 19);
			this.textBox.TabIndex = 15;
			// 
			// btnOk
			// 
			this.btnOk.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.btnOk.Location = new System.Drawing.Point(359, 222);
			this.btnOk.Name = "btnOk";
			this.btnOk.Size = new System.Drawing.Size(71, 29);
			this.btnOk.TabIndex = 16;
			this.btnOk.Text = "OK";
			this.btnOk.UseVisualStyleBackColor = true;
			this.btnOk.Click += new System.EventHandler(this.btnOk_Click);
			// 
			// btnCancel
			// 
			this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnCancel.Location = new System.Drawing.Point(282, 222);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(71, 29);
			this.btnCancel.TabIndex = 17;
			this.btnCancel.Text = "Cansel";
			this.btnCancel.UseVisualStyleBackColor = true;
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
			// 
			// frmUpdate
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(444, 259);
			this.ControlBox = false;
			this.Controls.Add(this.btnCancel);
			this.Controls.Add(this.btnOk);
			this.Controls.Add(this.textBox);
			this.Controls.Add(this.prgUpdate);
			this.Controls.Add(this.txtRecived);
			this.Controls.Add(this.btnStart);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.Name = "frmUpdate";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Wireless unit update";
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		private System.Windows.Forms.ProgressBar prgUpdate;
		private System.Windows.Forms.TextBox txtRecived;
		private System.Windows.Forms.Button btnStart;
		private System.Windows.Forms.Timer timer;
		private System.Windows.Forms.TextBox textBox;
		private System.Windows.Forms.Button btnOk;
		private System.Windows.Forms.Button btnCancel;
	}
}
