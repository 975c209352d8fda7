using ASCOM.Utilities;
using System;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.ZalteVan
{
    /// <summary>
    /// The driver's settings: the port of a manual connect (the driver keeps the digits of its name), whether to use
    /// it rather than scan every port, the language and the trace. The driver's SetupDialog saves them on OK.
    /// </summary>
    [ComVisible(false)]					// Form not registered for COM!
    public partial class SetupDialogForm : Form
    {
        TraceLogger tl;

        public SetupDialogForm(TraceLogger tlDriver)
        {
            InitializeComponent();
            tl = tlDriver;
            comboBoxComPort.Items.AddRange(SerialPort.GetPortNames());
            comboBoxComPort.Text = CoverCalibrator.comPort;
            chkManual.Checked = CoverCalibrator.manualCOM;
            comboBoxLang.Text = CoverCalibrator.lang;
            chkTrace.Checked = tl.Enabled;
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            tl.Enabled = chkTrace.Checked;
            CoverCalibrator.comPort = comboBoxComPort.Text;
            CoverCalibrator.manualCOM = chkManual.Checked;
            CoverCalibrator.lang = comboBoxLang.Text;
        }
    }
}
