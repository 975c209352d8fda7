/*
 * Shows the current COM port and trace flag, then on OK writes the edited port back to the static
 * CameraHardware.comPort and sets Enabled on the logger passed in; Cancel closes without writing
 * either.
 */
using System;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ASCOM.Utilities;

namespace ASCOM.VELLEVAN_CAMERA.Camera
{
    /// <summary>
    /// Setup dialog: the trace flag and the COM port that the hardware class keeps in the Profile, which OK leaves
    /// in the hardware class for it to save.
    /// </summary>
    [ComVisible(false)]
    public class SetupDialogForm : Form
    {
        private readonly TraceLogger tl;
        private ComboBox comboBoxComPort;
        private CheckBox chkTrace;
        private Button cmdOK, cmdCancel;

        public SetupDialogForm(TraceLogger tl)
        {
            this.tl = tl;
            InitializeComponent();
            // The combo box stays editable, so a saved port that is no longer attached still shows
            // as its text.
            comboBoxComPort.Items.AddRange(SerialPort.GetPortNames());
            comboBoxComPort.Text = CameraHardware.comPort;
            chkTrace.Checked = tl.Enabled;
        }

        private void cmdOK_Click(object sender, EventArgs e)
        {
            CameraHardware.comPort = comboBoxComPort.Text.Trim();
            tl.Enabled = chkTrace.Checked;
            DialogResult = DialogResult.OK;
        }

        private void InitializeComponent()
        {
            comboBoxComPort = new ComboBox { Name = "comboBoxComPort", Location = new System.Drawing.Point(90, 12), Size = new System.Drawing.Size(180, 21) };
            chkTrace = new CheckBox { Name = "chkTrace", Text = "Trace on", Location = new System.Drawing.Point(90, 40), AutoSize = true };
            cmdOK = new Button { Name = "cmdOK", Text = "OK", Location = new System.Drawing.Point(114, 70), Size = new System.Drawing.Size(75, 23) };
            cmdOK.Click += cmdOK_Click;
            cmdCancel = new Button { Name = "cmdCancel", Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new System.Drawing.Point(195, 70), Size = new System.Drawing.Size(75, 23) };
            Controls.AddRange(new Control[] { new Label { Text = "COM Port", Location = new System.Drawing.Point(12, 15), AutoSize = true },
                comboBoxComPort, chkTrace, cmdOK, cmdCancel });
            AcceptButton = cmdOK;
            CancelButton = cmdCancel;
            ClientSize = new System.Drawing.Size(282, 105);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.CenterScreen;
            Name = "SetupDialogForm";
            Text = "VELLEVAN CAMERA Setup";
        }
    }
}
