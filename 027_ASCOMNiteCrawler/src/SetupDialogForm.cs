using System;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.NiteCrawler
{
    /// <summary>
    /// Edits the settings of one NiteCrawlerHardware that have no driver property of their own; on OK
    /// they go into the object, and its SetupDialog writes them to the profile.
    /// </summary>
    [ComVisible(false)]					// Form not registered for COM!
    public partial class SetupDialogForm : Form
    {
        private readonly NiteCrawlerHardware niteCrawler;

        public SetupDialogForm(NiteCrawlerHardware niteCrawler)
        {
            InitializeComponent();
            this.niteCrawler = niteCrawler;
            comboBoxPort.Items.AddRange(SerialPort.GetPortNames());
            comboBoxPort.Text = niteCrawler.portName;
            numericMinTurns.Value = (decimal)niteCrawler.minTurns;
            numericMaxTurns.Value = (decimal)niteCrawler.maxTurns;
            numericSteps.Value = niteCrawler.focuserSteps;
            numericCoefficient.Value = niteCrawler.temperatureCoefficient;
            numericHysteresis.Value = niteCrawler.tempCompHysteresis;
            chkTrace.Checked = Log.trace.Enabled;
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            niteCrawler.portName = comboBoxPort.Text;
            niteCrawler.minTurns = (double)numericMinTurns.Value;
            niteCrawler.maxTurns = (double)numericMaxTurns.Value;
            niteCrawler.focuserSteps = (int)numericSteps.Value;
            niteCrawler.temperatureCoefficient = (int)numericCoefficient.Value;
            niteCrawler.tempCompHysteresis = (int)numericHysteresis.Value;
            Log.trace.Enabled = chkTrace.Checked;
        }
    }
}
