/*
 * Shows the driver's serial and connect options for editing. The constructor fills each control
 * from Settings.Default. The OK handler copies the values back and turns the shared trace logger
 * on or off.
 */
using ASCOM.BravoTra.Properties;
using ASCOM.Utilities;
using System;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.BravoTra
{
    [ComVisible(false)]					// Form not registered for COM!
    public partial class SetupDialogForm : Form
    {
        TraceLogger tl;

        public SetupDialogForm(TraceLogger tlDriver)
        {
            // The controls must exist before InitUI writes into them, so this call comes first.
            InitializeComponent();
            tl = tlDriver;
            InitUI();
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            // The edits go into Settings.Default; the driver's SetupDialog saves them.
            Settings.Default.MyComPort = comboBoxComPort.Text;
            // InitUI selects each speed item by its text, and Convert.ToInt32 parses that text
            // back. It gives 0 when nothing is selected.
            Settings.Default.ComPortSpeed = Convert.ToInt32(comboBoxSpeed.SelectedItem);
            Settings.Default.SerialPortReadTimeout = numericUpDownTimeout.Value;
            Settings.Default.DelayOnConnect = numericUpDownDelay.Value;
            Settings.Default.TFTDisplay = chkTFTDisplay.Checked;
            Settings.Default.ResetControllerOnConnect = chkReset.Checked;
            Settings.Default.EnableTCOnConnect = chkEnableTC.Checked;
            Settings.Default.TraceEnabled = chkTrace.Checked;
            // The logger the driver passed in changes at once, so tracing follows the checkbox
            // before the settings are saved.
            tl.Enabled = chkTrace.Checked;
        }

        private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
        {
            Close();
        }

        private void InitUI()
        {
            comboBoxComPort.Items.Clear();
            comboBoxComPort.Items.AddRange(SerialPort.GetPortNames());
            comboBoxComPort.Text = Settings.Default.MyComPort;
            // If the stored speed matches no item, SelectedIndex stays at -1 and the first item is
            // used instead.
            comboBoxSpeed.SelectedItem = Settings.Default.ComPortSpeed.ToString();
            if (comboBoxSpeed.SelectedIndex < 0)
                comboBoxSpeed.SelectedIndex = 0;
            // A stored value outside the control's Minimum..Maximum range makes this assignment
            // throw.
            numericUpDownTimeout.Value = Settings.Default.SerialPortReadTimeout;
            numericUpDownDelay.Value = Settings.Default.DelayOnConnect;
            chkTFTDisplay.Checked = Settings.Default.TFTDisplay;
            chkReset.Checked = Settings.Default.ResetControllerOnConnect;
            chkEnableTC.Checked = Settings.Default.EnableTCOnConnect;
            chkTrace.Checked = Settings.Default.TraceEnabled;
        }
    }
}
