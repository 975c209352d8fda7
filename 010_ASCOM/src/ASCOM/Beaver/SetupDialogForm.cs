using System;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ASCOM.GarviTia;
using ASCOM.Utilities;

namespace ASCOM.Beaver
{
    /// <summary>
    /// Edits the dome's shared link and status-window settings; the driver's SetupDialog saves them on OK.
    /// The firmware update runs from here, on the link as it is set now.
    /// </summary>
    [ComVisible(false)]
    public partial class SetupDialogForm : Form
    {
        TraceLogger tl;

        public SetupDialogForm(TraceLogger tlDriver)
        {
            InitializeComponent();
            tl = tlDriver;
            comboBoxComPort.Items.AddRange(SerialPort.GetPortNames());
            comboBoxComPort.Text = Dome.comPort;
            radioUdp.Checked = Dome.connType == 2;
            radioSerial.Checked = !radioUdp.Checked;
            textBoxIP.Text = Dome.ip;
            textBoxPort.Text = Dome.puerto;
            chkStatusWin.Checked = Dome.bStatusWin;
            chkAlwaysVisible.Checked = Dome.bStatusAlwaysVisible;
            chkTrace.Checked = tl.Enabled;
        }

        private void cmdOK_Click(object sender, EventArgs e)
        {
            Dome.connType = radioUdp.Checked ? 2 : 1;
            Dome.comPort = comboBoxComPort.Text;
            Dome.ip = textBoxIP.Text;
            Dome.puerto = textBoxPort.Text;
            Dome.bStatusWin = chkStatusWin.Checked;
            Dome.bStatusAlwaysVisible = chkAlwaysVisible.Checked;
            tl.Enabled = chkTrace.Checked;
        }

        private void cmdFWUpdate_Click(object sender, EventArgs e)
        {
            // The update window shows itself as it is made and gives the button back when it closes.
            cmdFWUpdate.Enabled = false;
            new FormFirmwareUpdate(this);
        }

        public void ReenableFWUpdate()
        {
            cmdFWUpdate.Enabled = true;
        }
    }
}
