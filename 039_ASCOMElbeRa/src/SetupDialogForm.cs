using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ASCOM.Utilities;
using System.Reflection;
using System.Linq;
using System.IO;
using ASCOM.ElbeRa.Properties;

// Also used for the NUnit tests.  To Include a form in the tests
// Target platform must .NET 4 Client profile
#if SETUP || NUNIT

namespace ASCOM.ElbeRa
{
    [ComVisible(false)] // Form not registered for COM!
    internal partial class SetupDialogForm : Form
    {
        internal SetupDialogForm()
        {
            InitializeComponent();
            // Initialise current values of user settings
            InitUI();
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            string selectedPort = (string)comboBoxComPort.SelectedItem;
            if (!string.IsNullOrEmpty(selectedPort) && portList.ContainsKey(selectedPort)) {
                HcVersion version = portList[selectedPort];
                if (!ElbeRaMount.CheckHcVersion(version)) {
                    switch (version.Major) {
                        case 2:
                            MessageBox.Show("This Version 2 HC will only give limited functionlity (if it works at all)\r\nPlease upgrade to a version 3 or 4 HC.");
                            break;

                        case 3:
                            MessageBox.Show(string.Format("HC Version {0} is less than the minimum required version {1},\r\nNot all functionality will be available, please upgrade your HC to the latest version.", version, ElbeRaMount.minimumV3Version));
                            break;

                        case 4:
                            MessageBox.Show(string.Format("HC Version {0} is less than the minimum required version {1},\r\nNot all functionality will be available, please upgrade your HC to the latest version.", version, ElbeRaMount.minimumV4Version));
                            break;
                    }
                }
            }
            Serial.ComPort = (string)comboBoxComPort.SelectedItem;
            Log.trace.Enabled = chkTrace.Checked;

            double latitude = SUtil.DMSToDegrees(textBoxLatitude.Text);
            if (comboBoxNS.SelectedIndex == 1)
                latitude = -latitude;
            ElbeRa.Location.Latitude = latitude;

            double longitude = SUtil.DMSToDegrees(textBoxLongitude.Text);
            if (comboBoxEW.SelectedIndex == 1)
                longitude = -longitude;
            ElbeRa.Location.Longitude = longitude;

            double elevation;
            if (Double.TryParse(textBoxElevation.Text, out elevation)) {
                ElbeRa.Location.Elevation = elevation;
            }

            switch (comboBoxTrackMode.SelectedIndex) {
                case 0:
                    ElbeRaMount.TrackMode = TrackMode.altAz;
                    break;

                case 1:
                    switch (ElbeRaMount.TrackMode) {
                        case TrackMode.off:
                        case TrackMode.altAz:
                            ElbeRaMount.TrackMode = TrackMode.equatorial;
                            break;
                    }
                    break;
            }

            Optics.ObstructionDiameter = (double)numericUpDownObstruction.Value;
            Optics.FocalLength = (double)numericUpDownFocalLength.Value;
            Optics.ApertureDiameter = (double)numericUpDownAperture.Value;
            ElbeRaMount.showHc = checkBoxShowHc.Checked;
            ElbeRaMount.SlewSettleTime = (int)numericUpDownSlewSettleTime.Value;
        }

        private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
        {
            Close();
        }

        private void BrowseToAscom(object sender, EventArgs e) // Click on ASCOM logo event handler
        {
            try {
                System.Diagnostics.Process.Start("http://ascom-standards.org/");
            }
            catch (System.ComponentModel.Win32Exception noBrowser) {
                if (noBrowser.ErrorCode == -2147467259)
                    MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other) {
                MessageBox.Show(other.Message);
            }
        }

        private void InitUI() {
            chkTrace.Checked = Log.trace.Enabled;
            comboBoxTrackMode.SelectedIndex = ElbeRaMount.TrackMode == TrackMode.altAz ? 0 : 1;
            double latitude = ElbeRa.Location.Latitude;
            textBoxLatitude.Text = SUtil.DegreesToDM(Math.Abs(latitude), "° ", "' ", 0);
            comboBoxNS.SelectedIndex = (latitude >= 0.0) ? 0 : 1;
            double longitude = ElbeRa.Location.Longitude;
            comboBoxEW.SelectedIndex = (longitude >= 0.0) ? 0 : 1;
            textBoxLongitude.Text = SUtil.DegreesToDM(Math.Abs(longitude), "° ", "' ", 0);
            textBoxElevation.Text = ElbeRa.Location.Elevation.ToString("F0");
            numericUpDownAperture.Value = (decimal)Optics.ApertureDiameter;
            numericUpDownFocalLength.Value = (decimal)Optics.FocalLength;
            numericUpDownObstruction.Value = (decimal)Optics.ObstructionDiameter;
            checkBoxShowHc.Checked = ElbeRaMount.showHc;
            numericUpDownSlewSettleTime.Value = ElbeRaMount.SlewSettleTime;
        }

        private void buttonHelp_Click(object sender, EventArgs e) {
            try {
                Assembly currentAssembly = Assembly.GetExecutingAssembly();
                string assemblyDirectory = System.IO.Path.GetDirectoryName(currentAssembly.Location);
                Process.Start(System.IO.Path.Combine(assemblyDirectory, "ASCOM.ElbeRa.Telescope.pdf"));
            }
            catch (Exception ex) {
                MessageBox.Show("Failed to show help file ASCOM.ElbeRa.Telescope.pdf, error: " + ex);
            }
        }

        private Dictionary<string, HcVersion> portList = new Dictionary<string, HcVersion>();

        private void SetupDialogForm_Load(object sender, EventArgs e) {
            comboBoxComPort.Items.Clear();
            Cursor = Cursors.WaitCursor;
            portList = Serial.SynScanPorts(false);
            comboBoxComPort.Items.AddRange(portList.Keys.ToArray());
            Cursor = Cursors.Default;
            if (comboBoxComPort.Items.Count == 1) {
                comboBoxComPort.SelectedIndex = 0;
            }
            else if (!string.IsNullOrEmpty(Serial.ComPort)) {
                comboBoxComPort.SelectedIndex = comboBoxComPort.Items.IndexOf(Serial.ComPort);
            }
            Assembly assembly = Assembly.GetExecutingAssembly();
            AssemblyName assemblyName = assembly.GetName();
            labelVersion.Text = string.Format("Version: {0}", assemblyName.Version);
            WindowState = FormWindowState.Minimized;
            Show();
            WindowState = FormWindowState.Normal;
        }


        private void SetupDialogForm_HelpButtonClicked(object sender, System.ComponentModel.CancelEventArgs e) {
            buttonHelp_Click(sender, null);
        }
    }
}
#endif // SETUP
