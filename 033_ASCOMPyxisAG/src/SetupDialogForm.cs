using System;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.PyxisAG
{
    // Chooses the serial port of the rotator and its low-power mode; the driver stores them after OK.
    [ComVisible(false)]					// Form not registered for COM!
    public partial class SetupDialogForm : Form
    {
        public SetupDialogForm()
        {
            InitializeComponent();
            comboBoxComPort.Items.AddRange(SerialPort.GetPortNames());
        }

        public string ComPort
        {
            get { return comboBoxComPort.Text.Trim(); }
            set { comboBoxComPort.Text = value ?? ""; }
        }

        public bool LowPowerMode
        {
            get { return chkLowPower.Checked; }
            set { chkLowPower.Checked = value; }
        }
    }
}
