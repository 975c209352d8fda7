using System.Windows.Forms;

namespace ASCOM.ElbeRa
{
	/// <summary>
	/// The server's window: Server runs it as the main form and shows it minimised when COM started the server.
	/// </summary>
	public partial class frmMain : Form
	{
		public frmMain()
		{
			InitializeComponent();
		}
	}
}
