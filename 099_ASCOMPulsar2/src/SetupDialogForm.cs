using ASCOM.Pulsar2.Properties;
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.Pulsar2
{
    [ComVisible(false)]					// Form not registered for COM!
    public partial class SetupDialogForm : Form
    {
        public SetupDialogForm()
        {
            InitializeComponent();
            comboBoxComPort.Text = Settings.Default.CommPort;
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            // The edit goes into Settings.Default; the driver's SetupDialog saves it.
            Settings.Default.CommPort = comboBoxComPort.Text;
        }
    }
}
