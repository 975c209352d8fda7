/*
 * Builds its controls in code and edits the HttpCom settings directly. The constructor fills the
 * controls from HttpCom, and Check stores the typed address in HttpCom before asking the
 * controller for its firmware version. A successful answer sets bChkFirme and enables the J2000
 * and Now buttons, which set the controller's coordinate type and then read it back. OK copies the
 * address and options into HttpCom and saves them. Cancel copies nothing, but an address already
 * used by Check stays in HttpCom.
 */
namespace ASCOM.StarBookTen
{
    using System;
    using System.Runtime.InteropServices;
    using System.Windows.Forms;

    /// <summary>
    /// Setup dialog: the StarBook TEN address, the firmware check that Connected waits for, the log and
    /// start-up options and the coordinate epoch. OK saves the settings to the registry.
    /// </summary>
    [ComVisible(false)]
    public class SetupDialogForm : Form
    {
        private readonly HttpCom httpcom;
        private TextBox txtUrl;
        private Label lblFirmeVer, lblEquatorialSystem;
        private CheckBox chkSaveLog, chkInitOff;
        private Button cmdCheck, cmdJ2000, cmdNow, cmdOK, cmdCancel;

        public SetupDialogForm(HttpCom httpcom, Telescope scope)
        {
            this.httpcom = httpcom;
            // The controls are created here, so this call must come before the lines below that
            // fill them.
            InitializeComponent();
            txtUrl.Text = httpcom.strUrl;
            chkSaveLog.Checked = httpcom.bSaveLog;
            chkInitOff.Checked = httpcom.bInitOff;
            // On opening, the label shows only whether an earlier check passed, not the version
            // number.
            lblFirmeVer.Text = httpcom.bChkFirme ? "checked" : "---";
            setControlEnable(httpcom.bChkFirme);
        }

        /// <summary>The controls that talk to the mount work once the firmware has been checked.</summary>
        private void setControlEnable(bool enb)
        {
            cmdJ2000.Enabled = cmdNow.Enabled = enb;
        }

        /// <summary>Asks the controller at the typed address for its firmware version; an answer checks it.</summary>
        private void cmdCheck_Click(object sender, EventArgs e)
        {
            httpcom.strUrl = txtUrl.Text.Trim();
            int ver = 0;
            httpcom.bChkFirme = httpcom.GetFirmewareVersion(ref ver);
            // The version comes as an integer in hundredths, so 123 is shown as "1.23".
            lblFirmeVer.Text = httpcom.bChkFirme ? (ver / 100.0).ToString("f2") : "Can not connect!";
            setControlEnable(httpcom.bChkFirme);
        }

        private void cmdJ2000_Click(object sender, EventArgs e) { httpcom.SetRadecType(true); ShowEquatorialSystemType(); }

        private void cmdNow_Click(object sender, EventArgs e) { httpcom.SetRadecType(false); ShowEquatorialSystemType(); }

        private void ShowEquatorialSystemType()
        {
            bool j2000 = false;
            // The label shows what the controller reports back, not what was requested; "Error"
            // means the read failed.
            lblEquatorialSystem.Text = httpcom.GetRadecType(ref j2000) ? (j2000 ? "J2000" : "Now") : "Error";
        }

        private void cmdOK_Click(object sender, EventArgs e)
        {
            httpcom.strUrl = txtUrl.Text.Trim();
            httpcom.bSaveLog = chkSaveLog.Checked;
            httpcom.bInitOff = chkInitOff.Checked;
            // The OK button's DialogResult closes the dialog after this handler has saved the
            // settings.
            httpcom.SaveRegistry();
        }

        private void InitializeComponent()
        {
            Label lblUrl = new Label { Text = "StarBook TEN URL:", Location = new System.Drawing.Point(12, 15), AutoSize = true };
            txtUrl = new TextBox { Location = new System.Drawing.Point(125, 12), Size = new System.Drawing.Size(200, 20) };
            cmdCheck = new Button { Text = "Check", Location = new System.Drawing.Point(335, 10), Size = new System.Drawing.Size(75, 23) };
            Label lblFirme = new Label { Text = "Firmware:", Location = new System.Drawing.Point(12, 45), AutoSize = true };
            lblFirmeVer = new Label { Location = new System.Drawing.Point(125, 45), Size = new System.Drawing.Size(285, 15) };
            chkSaveLog = new CheckBox { Text = "Save command log", Location = new System.Drawing.Point(15, 70), AutoSize = true };
            chkInitOff = new CheckBox { Text = "Use Last Mount Setting", Location = new System.Drawing.Point(200, 70), AutoSize = true };
            GroupBox grpEquatorial = new GroupBox { Text = "EquatorialCoordinateType", Location = new System.Drawing.Point(12, 98), Size = new System.Drawing.Size(398, 50) };
            cmdJ2000 = new Button { Text = "J2000", Location = new System.Drawing.Point(10, 18), Size = new System.Drawing.Size(75, 23) };
            cmdNow = new Button { Text = "Now", Location = new System.Drawing.Point(95, 18), Size = new System.Drawing.Size(75, 23) };
            lblEquatorialSystem = new Label { Location = new System.Drawing.Point(185, 19), Size = new System.Drawing.Size(80, 20), BorderStyle = BorderStyle.Fixed3D };
            grpEquatorial.Controls.AddRange(new Control[] { cmdJ2000, cmdNow, lblEquatorialSystem });
            cmdOK = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new System.Drawing.Point(254, 160), Size = new System.Drawing.Size(75, 23) };
            cmdCancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new System.Drawing.Point(335, 160), Size = new System.Drawing.Size(75, 23) };
            cmdCheck.Click += cmdCheck_Click;
            cmdJ2000.Click += cmdJ2000_Click;
            cmdNow.Click += cmdNow_Click;
            cmdOK.Click += cmdOK_Click;
            Controls.AddRange(new Control[] { lblUrl, txtUrl, cmdCheck, lblFirme, lblFirmeVer, chkSaveLog, chkInitOff, grpEquatorial, cmdOK, cmdCancel });
            AcceptButton = cmdOK;
            CancelButton = cmdCancel;
            ClientSize = new System.Drawing.Size(422, 195);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "StarBook TEN Setup";
        }
    }
}
