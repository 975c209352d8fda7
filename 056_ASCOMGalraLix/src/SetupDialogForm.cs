using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

// The setup dialog of the two in-process drivers on the ":GSP#" command set. This file builds into 056 as
// ASCOM.GalraLix.SetupDialogForm and into 105 (DORRALIA defined) as ASCOM.DorraLia.SetupDialogForm. It has
// the options of 057's dialog and edits the driver's own settings, the static fields of its Telescope,
// which the driver's SetupDialog stores in the Profile on OK.
#if DORRALIA
namespace ASCOM.DorraLia
#else
namespace ASCOM.GalraLix
#endif
{
    [ComVisible(false)]					// Form not registered for COM!
    public class SetupDialogForm : Form
    {
        private readonly TextBox tfComPort;
        private readonly CheckBox chkBaud115200, chkTrace;
        private readonly CheckBox chkAutoSetTimeUTC, chkAutoUnpark, chkAutoSynchToEncoders, chkAutoStartTrack;
        private readonly CheckBox chkSupressSetTime, chkSupressSetGeoPosition, chkSupressUnpark, chkSupressPark, chkSupressDefinePark;

        /// <summary>
        /// The controls show the settings that the Telescope read from the Profile.
        /// </summary>
        public SetupDialogForm()
        {
            Text = Telescope.driverID + " Setup";
            ClientSize = new Size(400, 280);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.CenterScreen;

            AddLabel("Comm Port:", 13, 45);
            tfComPort = new TextBox { Name = "tfComPort", Location = new Point(90, 42), Size = new Size(158, 20), Text = Telescope.comPort };
            Controls.Add(tfComPort);
            chkBaud115200 = AddCheck("chkBaud115200", "115200 Baud", 90, 70, Telescope.optBaud115200);
            chkTrace = AddCheck("chkTrace", "Trace on", 90, 90, Telescope.traceState);

            AddLabel("Do automatically at startup:", 5, 140);
            chkAutoSetTimeUTC = AddCheck("chkAutoSetTimeUTC", "Set time", 20, 160, Telescope.autoSetTimeAfterConnect);
            chkAutoUnpark = AddCheck("chkAutoUnpark", "Unpark", 20, 180, Telescope.autoUnparkAfterConnect);
            chkAutoSynchToEncoders = AddCheck("chkAutoSynchToEncoders", "Sync to absolute encoders", 20, 200, Telescope.autoSynchToEncoders);
            chkAutoStartTrack = AddCheck("chkAutoStartTrack", "Start sidereal tracking", 20, 220, Telescope.autoStartTrack);

            AddLabel("Supress:", 200, 140);
            chkSupressSetTime = AddCheck("chkSupressSetTime", "Set time", 200, 160, Telescope.supressSetTime);
            chkSupressSetGeoPosition = AddCheck("chkSupressSetGeoPosition", "Set geographic position", 200, 180, Telescope.supressSetGeoPosition);
            chkSupressUnpark = AddCheck("chkSupressUnpark", "Unpark", 200, 200, Telescope.supressUnpark);
            chkSupressPark = AddCheck("chkSupressPark", "Park", 200, 220, Telescope.supressPark);
            chkSupressDefinePark = AddCheck("chkSupressDefinePark", "Define park", 200, 240, Telescope.supressDefinePark);

            Button cmdOK = new Button { Name = "cmdOK", Text = "OK", DialogResult = DialogResult.OK, Location = new Point(320, 80), Size = new Size(59, 24) };
            cmdOK.Click += cmdOK_Click;
            Button cmdCancel = new Button { Name = "cmdCancel", Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(320, 110), Size = new Size(59, 25) };
            Controls.Add(cmdOK);
            Controls.Add(cmdCancel);
            AcceptButton = cmdOK;
            CancelButton = cmdCancel;
        }

        private void AddLabel(string text, int x, int y)
        {
            Controls.Add(new Label { Text = text, Location = new Point(x, y), AutoSize = true });
        }

        private CheckBox AddCheck(string name, string text, int x, int y, bool value)
        {
            CheckBox box = new CheckBox { Name = name, Text = text, Location = new Point(x, y), AutoSize = true, Checked = value };
            Controls.Add(box);
            return box;
        }

        /// <summary>
        /// Copies every control back into the Telescope's settings; Cancel leaves them as they were.
        /// </summary>
        private void cmdOK_Click(object sender, EventArgs e)
        {
            Telescope.comPort = tfComPort.Text;
            Telescope.optBaud115200 = chkBaud115200.Checked;
            Telescope.traceState = chkTrace.Checked;
            Telescope.autoSetTimeAfterConnect = chkAutoSetTimeUTC.Checked;
            Telescope.autoUnparkAfterConnect = chkAutoUnpark.Checked;
            Telescope.autoSynchToEncoders = chkAutoSynchToEncoders.Checked;
            Telescope.autoStartTrack = chkAutoStartTrack.Checked;
            Telescope.supressSetTime = chkSupressSetTime.Checked;
            Telescope.supressSetGeoPosition = chkSupressSetGeoPosition.Checked;
            Telescope.supressUnpark = chkSupressUnpark.Checked;
            Telescope.supressPark = chkSupressPark.Checked;
            Telescope.supressDefinePark = chkSupressDefinePark.Checked;
        }
    }
}
