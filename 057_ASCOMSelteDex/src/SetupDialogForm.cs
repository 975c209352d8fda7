/*
 * Setup dialog for the driver's options. The constructor loads the shared GlobalSettings and
 * copies each value into its control. The Profile is read at most once per process. OK copies the
 * controls back into that same shared object and writes all of them to the ASCOM Profile. Cancel
 * closes the form without touching the settings, so edits made in the dialog are dropped. Clicking
 * the ASCOM logo opens the ASCOM standards site in the default browser.
 */
using ASCOM.SelteDex;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;
using Microsoft.Win32;
using System;

using System.Diagnostics;
using System.IO.Ports;
using System.Management;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.ComponentModel;

namespace ASCOM.SelteDex
{
    [ComVisible(false)]					// Form not registered for COM!
    public partial class SetupDialogForm : System.Windows.Forms.Form
    {

        public SetupDialogForm()
        {
            InitializeComponent();
            GlobalSettings gs = SharedResources.globalSettings;
            // After the first read in this process this call does nothing, so the controls show
            // the in-memory values, including those saved by an earlier OK.
            gs.readProfileIfNecessary();

            // Initialise current values of user settings from the ASCOM Profile
            this.tfComPort.Text = gs.comPortName;
            this.chkBaud115200.Checked = gs.optBaud115200;
            this.chkTrace.Checked = gs.traceState;
            chkAutoSetTimeUTC.Checked = gs.autoSetTimeAfterConnect;
            chkAutoUnpark.Checked = gs.autoUnparkAfterConnect;
            chkAutoSynchToEncoders.Checked = gs.autoSynchToEncoders;
            chkAutoStartTrack.Checked = gs.autoStartTrack;
            chkSupressSetTime.Checked = gs.supressSetTime;
            chkSupressSetGeoPosition.Checked = gs.supressSetGeoPosition;
            chkSupressUnpark.Checked = gs.supressUnpark;
            chkSupressPark.Checked = gs.supressPark;
            chkSupressDefinePark.Checked = gs.supressDefinePark;
        }

        /// <summary>
        /// The form closes through the OK button's DialogResult. This handler only copies the
        /// controls into the shared settings and saves them.
        /// </summary>
        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            GlobalSettings gs = SharedResources.globalSettings;

            gs.comPortName = this.tfComPort.Text;
            gs.optBaud115200 = this.chkBaud115200.Checked;
            gs.traceState = this.chkTrace.Checked;
            gs.autoSetTimeAfterConnect = chkAutoSetTimeUTC.Checked;
            gs.autoUnparkAfterConnect = chkAutoUnpark.Checked;
            gs.autoSynchToEncoders = chkAutoSynchToEncoders.Checked;
            gs.autoStartTrack = chkAutoStartTrack.Checked;
            gs.supressSetTime = chkSupressSetTime.Checked;
            gs.supressSetGeoPosition = chkSupressSetGeoPosition.Checked;
            gs.supressUnpark = chkSupressUnpark.Checked;
            gs.supressPark = chkSupressPark.Checked;
            gs.supressDefinePark = chkSupressDefinePark.Checked;
            gs.writeToProfile();
        }

        /// <summary>
        /// Nothing is copied back here, so the shared settings keep the values they had before the
        /// dialog opened.
        /// </summary>
        private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
        {
            Close();
        }

        private void BrowseToAscom(object sender, EventArgs e) // Click on ASCOM logo event handler
        {
            try
            {
                System.Diagnostics.Process.Start("http://ascom-standards.org/");
            }
            catch (System.ComponentModel.Win32Exception noBrowser)
            {
                // Only this one error code produces a message. Any other Win32Exception is caught
                // and ignored without notice.
                if (noBrowser.ErrorCode == -2147467259)
                    MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other)
            {
                MessageBox.Show(other.Message);
            }
        }
    }
}
