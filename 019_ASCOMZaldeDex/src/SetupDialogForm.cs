using ASCOM.ZaldeDex.Properties;
using ASCOM.Utilities;
using System;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.ZaldeDex
{
    [ComVisible(false)]					// Form not registered for COM!
    public partial class SetupDialogForm : Form
    {
        TraceLogger tl;

        public SetupDialogForm(TraceLogger tlDriver)
        {
            InitializeComponent();
            tl = tlDriver;
            InitUI();
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            // The port goes to the Profile (the driver's SetupDialog writes it) and to Settings, which connect uses.
            CoverCalibrator.comPort = comboBoxComPort.Text;
            tl.Enabled = chkTrace.Checked;
            Settings.Default.MyComPort = comboBoxComPort.Text;
            Settings.Default.PresetA = numPresetA.Value.ToString();
            Settings.Default.PresetB = numPresetB.Value.ToString();
            Settings.Default.PresetC = numPresetC.Value.ToString();
            Settings.Default.PresetD = numPresetD.Value.ToString();
            Settings.Default.PresetE = numPresetE.Value.ToString();
            Settings.Default.isHighBriMode = chkHighBri.Checked;
            Settings.Default.BeepOff = chkBeepOff.Checked;
            Settings.Default.Save();
        }

        private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
        {
            Close();
        }

        private void InitUI()
        {
            chkTrace.Checked = tl.Enabled;
            comboBoxComPort.Items.Clear();
            comboBoxComPort.Items.AddRange(SerialPort.GetPortNames());
            comboBoxComPort.Text = Settings.Default.MyComPort;
            numPresetA.Value = decimal.Parse(Settings.Default.PresetA);
            numPresetB.Value = decimal.Parse(Settings.Default.PresetB);
            numPresetC.Value = decimal.Parse(Settings.Default.PresetC);
            numPresetD.Value = decimal.Parse(Settings.Default.PresetD);
            numPresetE.Value = decimal.Parse(Settings.Default.PresetE);
            chkHighBri.Checked = Settings.Default.isHighBriMode;
            chkBeepOff.Checked = Settings.Default.BeepOff;
        }
    }
}
