using System;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.SydeLio
{
    // The settings that the driver keeps (Dome.WriteProfile): the COM port and the trace flag.
    // The driver's SetupDialog saves them when the dialog ends with OK.
    [ComVisible(false)]					// Form not registered for COM!
    public partial class SetupDialogForm : Form
    {
        public SetupDialogForm()
        {
            InitializeComponent();
            InitUI();
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            Dome.comPort = comboBoxComPort.Text;
            Dome.traceState = chkTrace.Checked;
        }

        private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
        {
            Close();
        }

        private void InitUI()
        {
            chkTrace.Checked = Dome.traceState;
            comboBoxComPort.Items.Clear();
            comboBoxComPort.Items.AddRange(SerialPort.GetPortNames());
            comboBoxComPort.Text = Dome.comPort;
        }
    }
}
