using System;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.jalvanor
{
    // The settings that the driver keeps (Switch.WriteProfile): the trace flag and the COM port.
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
            Switch.comPort = comboBoxComPort.Text;
            Switch.tl.Enabled = chkTrace.Checked;
        }

        private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
        {
            Close();
        }

        private void InitUI()
        {
            chkTrace.Checked = Switch.tl.Enabled;
            comboBoxComPort.Items.Clear();
            comboBoxComPort.Items.AddRange(SerialPort.GetPortNames());
            comboBoxComPort.Text = Switch.comPort;
        }
    }
}
