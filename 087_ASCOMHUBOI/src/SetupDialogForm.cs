using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ASCOM.Utilities;

namespace ASCOM.HUBOI
{
    /// <summary>
    /// The driver's settings: the mount's port and the trace. OK puts them into the driver, whose SetupDialog writes
    /// them to the Profile.
    /// </summary>
    [ComVisible(false)]
    public partial class SetupDialogForm : Form
    {
        public SetupDialogForm()
        {
            InitializeComponent();
            using (Serial serial = new Serial())
                comboBoxComPort.Items.AddRange(serial.AvailableCOMPorts);
            comboBoxComPort.Text = Telescope.comPort;
            chkTrace.Checked = Telescope.tl.Enabled;
        }

        private void cmdOK_Click(object sender, EventArgs e)
        {
            Telescope.comPort = comboBoxComPort.Text;
            Telescope.tl.Enabled = SharedResources.tl.Enabled = chkTrace.Checked;
        }
    }
}
