/*
 * Lets the user pick the filter wheel's serial port and the trace flag, and work the wheel from
 * the setup window. OK stores the trimmed port in FilterWheelHardware.comPort and the flag in the
 * shared trace logger, but only once a port is given. Move and Read go through OnPort, which opens
 * the chosen port at 115200 baud around one helper call and closes it even when the helper throws.
 * Calibrate hands the port to its own helper instead. Work runs each of these off the UI thread
 * with every button disabled, then writes the result or the error message to the status label.
 */
using ASCOM.Utilities;
using System;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace ASCOM.SelvaNo.FilterWheel
{
    /// <summary>
    /// Setup dialog: the wheel's port and the trace flag, which OK leaves in the hardware class for it to save.
    /// Calibrate, Move and Read work the wheel on the chosen port through the hardware's setup-time helpers, each
    /// opening the port for its own time only.
    /// </summary>
    [ComVisible(false)]
    public class SetupDialogForm : Form
    {
        /// <summary>
        /// Indexed by the state byte the wheel reports; a byte of 4 or more is shown as "state n"
        /// instead.
        /// </summary>
        private static readonly string[] stateNames = { "idle", "calibrating", "moving", "in error" };
        private readonly TraceLogger tl;
        private ComboBox comboBoxComPort;
        private CheckBox chkTrace;
        private NumericUpDown numericPosition;
        private Button buttonCalibrate, buttonMove, buttonRead, cmdOK, cmdCancel;
        private Label labelStatus;

        /// <summary>
        /// The logger belongs to the hardware class, so its Enabled flag is both shown and changed
        /// here.
        /// </summary>
        public SetupDialogForm(TraceLogger tl)
        {
            this.tl = tl;
            InitializeComponent();
            comboBoxComPort.Items.AddRange(SerialPort.GetPortNames());
            comboBoxComPort.Text = FilterWheelHardware.comPort;
            chkTrace.Checked = tl.Enabled;
        }

        private string Port => comboBoxComPort.Text.Trim();

        private void cmdOK_Click(object sender, EventArgs e)
        {
            // cmdOK has no DialogResult of its own, so returning here keeps the dialog open until
            // a port is chosen.
            if (Port.Length == 0)
            {
                labelStatus.Text = "Choose the wheel's COM port.";
                return;
            }
            FilterWheelHardware.comPort = Port;
            tl.Enabled = chkTrace.Checked;
            DialogResult = DialogResult.OK;
        }

        /// <summary>Runs a helper on a worker thread with the buttons off, then shows what it gave or why it failed.</summary>
        private void Work(Func<string> helper)
        {
            // OK and Cancel are disabled too, so the dialog cannot close while a helper still
            // holds the port.
            buttonCalibrate.Enabled = buttonMove.Enabled = buttonRead.Enabled = cmdOK.Enabled = cmdCancel.Enabled = false;
            labelStatus.Text = "Working...";
            // The continuation runs on a pool thread, so BeginInvoke moves the label and button
            // updates back to the UI thread. A faulted task wraps the helper's exception, hence
            // InnerException.
            Task.Run(helper).ContinueWith(t => BeginInvoke(new Action(() =>
            {
                labelStatus.Text = t.IsFaulted ? t.Exception.InnerException.Message : t.Result;
                buttonCalibrate.Enabled = buttonMove.Enabled = buttonRead.Enabled = cmdOK.Enabled = cmdCancel.Enabled = true;
            })));
        }

        /// <summary>Opens the chosen port for the helper and closes it again, whatever the helper gives.</summary>
        private static string OnPort(string port, Func<string> helper)
        {
            FilterWheelHardware.Connect(port, 115200);
            try { return helper(); }
            finally { FilterWheelHardware.Disconnect(); }
        }

        private void buttonCalibrate_Click(object sender, EventArgs e)
        {
            // The port is read here on the UI thread, because the worker must not touch the
            // controls.
            string port = Port;
            Work(() =>
            {
                FilterWheelHardware.CalibrateFromSetup(port);
                return "Calibrated.";
            });
        }

        private void buttonMove_Click(object sender, EventArgs e)
        {
            string port = Port;
            int target = (int)numericPosition.Value;
            Work(() => OnPort(port, () =>
            {
                FilterWheelHardware.MoveToFromSetup(target);
                return $"At position {target}.";
            }));
        }

        private void buttonRead_Click(object sender, EventArgs e)
        {
            string port = Port;
            Work(() => OnPort(port, () =>
            {
                int slots = FilterWheelHardware.GetSlotCount();
                if (!FilterWheelHardware.TryGetState(out byte state, out byte position, out byte reported))
                    return $"{slots} slots; the wheel gives no state.";
                // A reported slot count of 0 is shown as not calibrated, with the count from
                // GetSlotCount given in its place.
                return (reported == 0 ? $"Not calibrated (taken as {slots} slots); " : $"{slots} slots; ")
                    + $"{(state < stateNames.Length ? stateNames[state] : "state " + state)} at position {position}.";
            }));
        }

        private void InitializeComponent()
        {
            comboBoxComPort = new ComboBox { Name = "comboBoxComPort", Location = new System.Drawing.Point(90, 12), Size = new System.Drawing.Size(180, 21) };
            chkTrace = new CheckBox { Name = "chkTrace", Text = "Trace on", Location = new System.Drawing.Point(90, 40), AutoSize = true };
            var grbWheel = new GroupBox { Text = "Wheel", Location = new System.Drawing.Point(12, 68), Size = new System.Drawing.Size(270, 110) };
            buttonCalibrate = new Button { Name = "buttonCalibrate", Text = "Calibrate", Location = new System.Drawing.Point(10, 20), Size = new System.Drawing.Size(75, 23) };
            buttonRead = new Button { Name = "buttonRead", Text = "Read", Location = new System.Drawing.Point(95, 20), Size = new System.Drawing.Size(75, 23) };
            numericPosition = new NumericUpDown { Name = "numericPosition", Minimum = 0, Maximum = 31, Location = new System.Drawing.Point(10, 50), Size = new System.Drawing.Size(75, 20) };
            buttonMove = new Button { Name = "buttonMove", Text = "Move", Location = new System.Drawing.Point(95, 48), Size = new System.Drawing.Size(75, 23) };
            labelStatus = new Label { Name = "labelStatus", Location = new System.Drawing.Point(10, 76), Size = new System.Drawing.Size(250, 28) };
            grbWheel.Controls.AddRange(new Control[] { buttonCalibrate, buttonRead, numericPosition, buttonMove, labelStatus });
            buttonCalibrate.Click += buttonCalibrate_Click;
            buttonRead.Click += buttonRead_Click;
            buttonMove.Click += buttonMove_Click;

            cmdOK = new Button { Name = "cmdOK", Text = "OK", Location = new System.Drawing.Point(126, 188), Size = new System.Drawing.Size(75, 23) };
            cmdOK.Click += cmdOK_Click;
            cmdCancel = new Button { Name = "cmdCancel", Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new System.Drawing.Point(207, 188), Size = new System.Drawing.Size(75, 23) };
            Controls.AddRange(new Control[] { new Label { Text = "COM Port", Location = new System.Drawing.Point(12, 15), AutoSize = true },
                comboBoxComPort, chkTrace, grbWheel, cmdOK, cmdCancel });
            AcceptButton = cmdOK;
            CancelButton = cmdCancel;
            ClientSize = new System.Drawing.Size(294, 223);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.CenterScreen;
            Name = "SetupDialogForm";
            Text = "SelvaNo Filter Wheel Setup";
        }
    }
}
