namespace ASCOM.ElbeRa
{
	partial class frmMain
	{
		private System.Windows.Forms.Label labelServer;

		private void InitializeComponent()
		{
			this.labelServer = new System.Windows.Forms.Label();
			this.SuspendLayout();
			//
			// labelServer
			//
			this.labelServer.Dock = System.Windows.Forms.DockStyle.Fill;
			this.labelServer.Name = "labelServer";
			this.labelServer.Text = "ElbeRa ASCOM local server";
			this.labelServer.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			//
			// frmMain
			//
			this.ClientSize = new System.Drawing.Size(300, 80);
			this.Controls.Add(this.labelServer);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.MaximizeBox = false;
			this.Name = "frmMain";
			this.Text = "ElbeRaServer";
			this.ResumeLayout(false);
		}
	}
}
