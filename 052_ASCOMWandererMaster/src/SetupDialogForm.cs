using ASCOM.Utilities;
using System;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.WandererMaster
{
    [ComVisible(false)]					// Form not registered for COM!
    public partial class SetupDialogForm : Form
    {
        /// <summary>
        /// Number of the COM port chosen here ("COM3" gives 3); the driver names its port from it on connect.
        /// </summary>
        internal static int port;

        TraceLogger tl;

        public SetupDialogForm(TraceLogger tlDriver)
        {
            InitializeComponent();
            tl = tlDriver;
            comboBoxComPort.Items.AddRange(SerialPort.GetPortNames());
            comboBoxComPort.Text = Rotator.comPort;
            chkTrace.Checked = tl.Enabled;
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            // The driver's SetupDialog saves these to the Profile.
            tl.Enabled = chkTrace.Checked;
            Rotator.comPort = comboBoxComPort.Text;
            string digits = "";
            foreach (char c in Rotator.comPort)
                if (c >= '0' && c <= '9') digits += c;
            port = digits == "" ? 0 : int.Parse(digits);
        }
    }
}
