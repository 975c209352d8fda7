using System;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.Dorvitra
{
    /// <summary>
    /// Chooses the DorviTra motor (the serial port it answers on, its key) and the trace. The drivers read
    /// SelectedKey and TraceState after OK and store them.
    /// </summary>
    [ComVisible(false)]					// Form not registered for COM!
    public partial class SetupDialogForm : Form
    {
        public SetupDialogForm(string driverID) : this(driverID, null) { }

        public SetupDialogForm(string driverID, string selectedKey)
        {
            InitializeComponent();
            Text = driverID + " Setup";
            comboBoxKey.Items.AddRange(SerialPort.GetPortNames());
            SelectedKey = selectedKey;
        }

        public string SelectedKey
        {
            get { return comboBoxKey.Text.Trim(); }
            set { comboBoxKey.Text = value ?? ""; }
        }

        public bool TraceState
        {
            get { return chkTrace.Checked; }
            set { chkTrace.Checked = value; }
        }
    }
}
