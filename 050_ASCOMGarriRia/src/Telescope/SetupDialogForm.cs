/*
 * Edits the settings held by the driver's shared WirelessUnit object. The address, mount
 * initialisation flag and trace flag are written only on OK. The mount and Wi-Fi controls act on
 * the unit the moment they are clicked and report through the status labels. Reads and the
 * firmware update run on worker threads; results return to the form's thread through BeginInvoke,
 * and progress steps arrive through the progress bar's Invoke.
 */
using ASCOM.GarriRia.Connection;
using ASCOM.GarriRia.Device;
using ASCOM.GarriRia.TelescopeDriver;
using ASCOM.GarriRia.Update;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace ASCOM.GarriRia.Telescope
{
    /// <summary>
    /// Setup dialog: the unit's address ("Auto" or an IPv4 address), mount initialisation and trace settings,
    /// which OK hands to the hardware class to save; CONNECT reads the unit's settings through
    /// <see cref="WirelessUnit.StartSetup"/>, after which the mount settings, the Wi-Fi station mode and the
    /// firmware update go to the unit straight away.
    /// </summary>
    [ComVisible(false)]
    public class SetupDialogForm : Form
    {
        /// <summary>
        /// Captured from TelescopeHardware when the form is built, so every read and write here
        /// works on the driver's own object.
        /// </summary>
        private readonly WirelessUnit device = TelescopeHardware.device;
        private TextBox txtIPAddress, txtSSID, txtPassword;
        private CheckBox chkInitMount, chkTrace, chkAutoConnect;
        private Button btnConnect, btnUpdate, btnOK, btnCancel, btnStationConnect;
        private ProgressBar prbProgress;
        private Label lblStatus, lblStation;
        private GroupBox grbMount, grbWifi;
        private NumericUpDown nudGotoSpeed, nudGuideRa, nudGuideDec, nudBacklashRa, nudBacklashDec, nudMountType,
            nudMotorPower, nudStoppoint, nudFlip, nudLed, nudPolarLed;

        public SetupDialogForm()
        {
            InitializeComponent();
            txtIPAddress.Text = device.connectIPAddress;
            chkInitMount.Checked = device.initMount;
            chkTrace.Checked = TelescopeHardware.tl.Enabled;
            // Until a read-out succeeds these controls would show defaults rather than the unit's
            // values, so they start disabled.
            grbMount.Enabled = grbWifi.Enabled = btnUpdate.Enabled = false;
        }

        /// <summary>
        /// Accepts exactly the hardware's default address text or an address that TelescopeUtil
        /// accepts as IPv4. Both OK and CONNECT test it first.
        /// </summary>
        private bool IsValidAddress => txtIPAddress.Text == TelescopeHardware.ipAddressDefault || TelescopeUtil.IsValidIPv4(txtIPAddress.Text);

        /// <summary>
        /// An invalid address returns before DialogResult is set, so the form stays open and the
        /// stored values stay as they were.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            if (!IsValidAddress)
            {
                MessageBox.Show("The IP address must be Auto or an IPv4 address.", "Input Error");
                return;
            }
            device.connectIPAddress = txtIPAddress.Text;
            device.initMount = chkInitMount.Checked;
            TelescopeHardware.tl.Enabled = chkTrace.Checked;
            DialogResult = DialogResult.OK;
        }

        /// <summary>
        /// Reads every setting from the unit on a worker thread (the read-out reports its progress through the
        /// progress bar's Invoke): over the driver's open link when connected, else over a new link to the address.
        /// </summary>
        private void btnConnect_Click(object sender, EventArgs e)
        {
            if (!IsValidAddress)
            {
                lblStatus.Text = "The IP address must be Auto or an IPv4 address.";
                return;
            }
            // The default address reuses the hardware's udpParam object. Any other address gets a
            // fresh UDP parameter on port 60023.
            ConnectionParam param = txtIPAddress.Text == TelescopeHardware.ipAddressDefault ? TelescopeHardware.udpParam
                : new ConnectionParam { type = ConnectionType.UDP, ipAddress = txtIPAddress.Text, port = 60023 };
            // The check box is read here on the UI thread, so the worker gets a plain bool.
            bool init = chkInitMount.Checked;
            // Clamped because ProgressBar.Value throws when set above Maximum. With Maximum 100, a
            // report of 120 shows as 100.
            Action<int> progress = value => prbProgress.Value = Math.Min(value, prbProgress.Maximum);
            btnConnect.Enabled = false;
            lblStatus.Text = "please wait...";
            // IsConnected is tested on the worker. ContinueWith runs off the UI thread, so
            // BeginInvoke posts ShowSettings back to the form's thread with the read result.
            Task.Run(() => device.IsConnected ? device.StartSetupIsConnected(init, prbProgress, progress) : device.StartSetup(param, init, prbProgress, progress))
                .ContinueWith(t => BeginInvoke(new Action(() => ShowSettings(t.Result))));
        }

        private void ShowSettings(bool read)
        {
            btnConnect.Enabled = true;
            // Both groups follow the result, so a failed read after a good one disables them
            // again.
            grbMount.Enabled = grbWifi.Enabled = read;
            if (!read)
            {
                lblStatus.Text = "Can not connect!";
                return;
            }
            // The version note is added only when the firmware is below REQUIRE_FIRMWARE_VERSION.
            lblStatus.Text = string.Format("Firmware {0:f2}, mount {1} {2:f2}", device.firmwareVersion, device.GetMountName(), device.mountVersion)
                + (device.firmwareVersion < WirelessUnit.REQUIRE_FIRMWARE_VERSION ? string.Format(" ({0} or later needed)", WirelessUnit.REQUIRE_FIRMWARE_VERSION) : "");
            btnUpdate.Enabled = device.firmwareVersion < WirelessUnit.LATEST_FIRMWARE_VERSION;
            // Maximum is raised first so the unit's current speed always fits. With maxGotoSpeed
            // 800 and gotoSpeed 900 the maximum becomes 900, since setting Value above Maximum
            // would throw.
            nudGotoSpeed.Maximum = Math.Max(device.maxGotoSpeed, device.gotoSpeed);
            nudGotoSpeed.Value = device.gotoSpeed;
            nudGuideRa.Value = (decimal)device.guideSpeedRA;
            nudGuideDec.Value = (decimal)device.guideSpeedDEC;
            nudBacklashRa.Value = device.backlashCompensationRA;
            nudBacklashDec.Value = device.backlashCompensationDEC;
            nudMountType.Value = device.mountType;
            nudMotorPower.Value = device.mountDrivePower;
            nudStoppoint.Value = device.crossoverMeridianStoppoint;
            nudFlip.Value = device.crossoverMeridianGotoFlip;
            nudLed.Value = device.ledPower;
            nudPolarLed.Value = device.polarLEDPower;
            txtSSID.Text = device.stationModeSSID;
            txtPassword.Text = device.stationModePassword;
            // Only the value 1 counts as enabled.
            chkAutoConnect.Checked = device.enableAutoConnect == 1;
            ShowStation();
        }

        private void Send(bool sent) => lblStatus.Text = sent ? "Sent." : "Failed to send the command";

        private void ShowStation() => lblStation.Text = device.stationModeConnected == 1 ? "Station mode: connected, " + device.stationModeIPAddress : "Station mode: not connected";

        private void btnScan_Click(object sender, EventArgs e)
        {
            // listSSID is shown right after the request returns, whether or not the request
            // reported success.
            Send(device.RequestAvalableAPLists());
            lblStation.Text = "Access points: " + string.Join(", ", device.listSSID);
        }

        private void btnStationSet_Click(object sender, EventArgs e) => Send(device.SetStateWifiStationMode(txtSSID.Text, txtPassword.Text, chkAutoConnect.Checked));

        /// <summary>
        /// Shared by the station CONNECT and DISCONNECT buttons, which are told apart by sender.
        /// Because of &amp;&amp;, the status request is sent only if the connect or disconnect
        /// command succeeded, and the label is refreshed either way from what the device holds.
        /// </summary>
        private void btnStationConnect_Click(object sender, EventArgs e)
        {
            Send((sender == btnStationConnect ? device.ConnectStationMode() : device.DisconnectStationMode()) && device.RequestConnectionStationMode());
            ShowStation();
        }

        /// <summary>
        /// Sends the firmware file that the driver carries to the unit block by block, then ends the update.
        /// </summary>
        private void btnUpdate_Click(object sender, EventArgs e)
        {
            var reader = new UpdateDataReader();
            // Stops before any block is sent when the file cannot be read.
            if (!reader.ReadMotorolaFile())
            {
                lblStatus.Text = "The firmware file can not be read.";
                return;
            }
            // Materialised once so its count can size the progress bar, one step per block.
            var queries = reader.UpdateQueries.ToList();
            prbProgress.Value = 0;
            prbProgress.Maximum = queries.Count;
            btnUpdate.Enabled = btnConnect.Enabled = false;
            lblStatus.Text = string.Format("Updating to {0:f2}...", reader.GetVersion());
            Task.Run(() =>
            {
                foreach (UpdateQuery query in queries)
                {
                    // The first block the unit refuses ends the loop with false, so no later block
                    // and no finish command is sent.
                    if (!device.SystemUpdate(query)) return false;
                    // Invoke waits for the UI thread, so the bar advances in step with the blocks
                    // sent.
                    prbProgress.Invoke(new Action(() => prbProgress.Value++));
                }
                // Finish is sent only after every block succeeded, and the version is requested
                // only if finish succeeded. The firmware version shown afterwards is therefore
                // freshly read only on success.
                return device.SystemUpdateFinish() && device.RequestSystemVersion();
            }).ContinueWith(t => BeginInvoke(new Action(() =>
            {
                btnConnect.Enabled = true;
                // Restores the 100-step scale that the connect read-out's clamp uses. btnUpdate
                // stays disabled after an update.
                prbProgress.Maximum = 100;
                lblStatus.Text = t.Result ? string.Format("Updated: firmware {0:f2}", device.firmwareVersion) : "The update failed.";
            })));
        }

        /// <summary>
        /// Fields with decimals step by 0.1; whole-number fields step by 1.
        /// </summary>
        private static NumericUpDown Number(decimal min, decimal max, int decimals) =>
            new NumericUpDown { Minimum = min, Maximum = max, DecimalPlaces = decimals, Increment = decimals > 0 ? 0.1m : 1, Size = new System.Drawing.Size(60, 20) };

        /// <summary>One mount setting: its name, one or two values and a SET button that sends them.</summary>
        private int row;
        private void Setting(string name, NumericUpDown first, NumericUpDown second, Func<bool> set)
        {
            // Each call takes the next 27-pixel row: the first setting sits at y 20 and the fourth
            // at 101, so the order of Setting calls fixes the layout.
            int y = 20 + 27 * row++;
            grbMount.Controls.Add(new Label { Text = name, Location = new System.Drawing.Point(10, y + 3), AutoSize = true });
            first.Location = new System.Drawing.Point(150, y);
            grbMount.Controls.Add(first);
            if (second != null)
            {
                second.Location = new System.Drawing.Point(215, y);
                grbMount.Controls.Add(second);
            }
            var button = new Button { Text = "SET", Location = new System.Drawing.Point(285, y - 1), Size = new System.Drawing.Size(50, 23), Tag = name };
            // The set delegate reads its controls when clicked, so it sends the values shown at
            // that moment.
            button.Click += (s, e) => Send(set());
            grbMount.Controls.Add(button);
        }

        private void InitializeComponent()
        {
            var grbConnection = new GroupBox { Text = "Connection", Location = new System.Drawing.Point(12, 12), Size = new System.Drawing.Size(345, 125) };
            txtIPAddress = new TextBox { Location = new System.Drawing.Point(100, 20), Size = new System.Drawing.Size(120, 20) };
            btnConnect = new Button { Text = "CONNECT", Location = new System.Drawing.Point(235, 18), Size = new System.Drawing.Size(100, 23) };
            chkInitMount = new CheckBox { Text = "Initialise mount", Location = new System.Drawing.Point(10, 48), AutoSize = true };
            chkTrace = new CheckBox { Text = "Trace on", Location = new System.Drawing.Point(150, 48), AutoSize = true };
            prbProgress = new ProgressBar { Location = new System.Drawing.Point(10, 75), Size = new System.Drawing.Size(325, 10) };
            lblStatus = new Label { Text = "Disconnected", Location = new System.Drawing.Point(10, 92), Size = new System.Drawing.Size(325, 28) };
            grbConnection.Controls.AddRange(new Control[] { new Label { Text = "IP Address:", Location = new System.Drawing.Point(10, 23), AutoSize = true },
                txtIPAddress, btnConnect, chkInitMount, chkTrace, prbProgress, lblStatus });
            btnConnect.Click += btnConnect_Click;

            grbMount = new GroupBox { Text = "Mount", Location = new System.Drawing.Point(12, 143), Size = new System.Drawing.Size(345, 245) };
            Setting("Goto speed", nudGotoSpeed = Number(0, 1000, 0), null, () => device.SetGoToSpeed((int)nudGotoSpeed.Value));
            Setting("Auto guider RA/DEC", nudGuideRa = Number(0, 10, 2), nudGuideDec = Number(0, 10, 2),
                () => device.SetAutoguideSpeed((float)nudGuideRa.Value, (float)nudGuideDec.Value));
            Setting("Backlash RA/DEC", nudBacklashRa = Number(0, 9999, 0), nudBacklashDec = Number(0, 9999, 0),
                () => device.SetBacklashCompensation((int)nudBacklashRa.Value, (int)nudBacklashDec.Value));
            Setting("Mount type", nudMountType = Number(0, 99, 0), null, () => device.SetMountType((int)nudMountType.Value));
            Setting("Motor power", nudMotorPower = Number(0, 100, 0), null, () => device.SetMotorPower((int)nudMotorPower.Value));
            Setting("Meridian stop/flip (h)", nudStoppoint = Number(-12, 12, 0), nudFlip = Number(-12, 12, 0),
                () => device.SetCrossoverMeridianSettings((int)nudStoppoint.Value, (int)nudFlip.Value));
            Setting("LED brightness (%)", nudLed = Number(0, 100, 0), null, () => device.SetLEDPower((int)nudLed.Value));
            Setting("Polar LED brightness (%)", nudPolarLed = Number(0, 100, 0), null, () => device.SetPolarLEDPower((int)nudPolarLed.Value));

            grbWifi = new GroupBox { Text = "Wi-Fi station mode", Location = new System.Drawing.Point(12, 394), Size = new System.Drawing.Size(345, 105) };
            txtSSID = new TextBox { Location = new System.Drawing.Point(75, 18), Size = new System.Drawing.Size(120, 20) };
            txtPassword = new TextBox { Location = new System.Drawing.Point(75, 44), Size = new System.Drawing.Size(120, 20), UseSystemPasswordChar = true };
            chkAutoConnect = new CheckBox { Text = "Auto connect", Location = new System.Drawing.Point(205, 20), AutoSize = true };
            var btnScan = new Button { Text = "SCAN", Location = new System.Drawing.Point(205, 42), Size = new System.Drawing.Size(60, 23) };
            var btnStationSet = new Button { Text = "SET", Location = new System.Drawing.Point(275, 42), Size = new System.Drawing.Size(60, 23) };
            btnStationConnect = new Button { Text = "CONNECT", Location = new System.Drawing.Point(10, 72), Size = new System.Drawing.Size(80, 23) };
            var btnStationDisconnect = new Button { Text = "DISCONNECT", Location = new System.Drawing.Point(95, 72), Size = new System.Drawing.Size(90, 23) };
            lblStation = new Label { Location = new System.Drawing.Point(190, 70), Size = new System.Drawing.Size(150, 30) };
            grbWifi.Controls.AddRange(new Control[] { new Label { Text = "SSID:", Location = new System.Drawing.Point(10, 21), AutoSize = true }, txtSSID,
                new Label { Text = "Password:", Location = new System.Drawing.Point(10, 47), AutoSize = true }, txtPassword, chkAutoConnect, btnScan,
                btnStationSet, btnStationConnect, btnStationDisconnect, lblStation });
            btnScan.Click += btnScan_Click;
            btnStationSet.Click += btnStationSet_Click;
            btnStationConnect.Click += btnStationConnect_Click;
            btnStationDisconnect.Click += btnStationConnect_Click;

            btnUpdate = new Button { Text = "UPDATE FIRMWARE", Location = new System.Drawing.Point(12, 508), Size = new System.Drawing.Size(130, 23) };
            btnUpdate.Click += btnUpdate_Click;
            btnOK = new Button { Text = "OK", Location = new System.Drawing.Point(201, 508), Size = new System.Drawing.Size(75, 23) };
            btnOK.Click += btnOK_Click;
            btnCancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new System.Drawing.Point(282, 508), Size = new System.Drawing.Size(75, 23) };
            Controls.AddRange(new Control[] { grbConnection, grbMount, grbWifi, btnUpdate, btnOK, btnCancel });
            CancelButton = btnCancel;
            ClientSize = new System.Drawing.Size(369, 543);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "GarriRia Wireless Unit Setup";
        }
    }
}
