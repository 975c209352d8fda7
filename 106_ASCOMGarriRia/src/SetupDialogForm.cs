/*
 * Runs the setup dialog for an ASCOM telescope driver that talks to a mount's wireless unit
 * through one shared TcpCom instance. The CONNECT handler tries UDP and TCP in turn until a
 * "$SYVER?" query succeeds. Over UDP it then sends the status queries, may correct the unit's
 * clock and site, and fills the mount controls from values held in TcpCom. Later, each mount
 * control sends one "$XXXXX=value" command and checks that the reply echoes the command name
 * before the '='. The bIpCheck and bInitialize flags link these steps: the first gates the test
 * buttons, the second stops command sends while controls are filled by code.
 */
namespace ASCOM.GarriRia
{
    using ASCOM.DeviceInterface;
    using ASCOM.GarriRia.Properties;
    using System;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Drawing;
    using System.Globalization;
    using System.Runtime.InteropServices;
    using System.Threading;
    using System.Windows.Forms;

    /// <summary>
    /// Kept out of COM registration so that only the driver classes are exposed.
    /// </summary>
    [ComVisible(false)]
    public class SetupDialogForm : Form
    {
        private const int FirmwareVer = 320;
        /// <summary>
        /// Shared connection object: every field read or written through it (site strings, LED
        /// levels, speeds, flags) stays on it after the form closes.
        /// </summary>
        private TcpCom tcpcom = TcpCom.GetInstance();
        /// <summary>
        /// Telescope driver instance, used only by the pulse-guide and guide-rate test buttons.
        /// </summary>
        private Telescope scope;
        private IContainer components = null;
        private Button cmdOK;
        private PictureBox picASCOM;
        private GroupBox groupBox1;
        private Button cmdCheckConnect;
        private Label label15;
        private Label lblFirmeVer;
        private Label lblVersion;
        private Label label18;
        private Label label19;
        private Label label20;
        private Button cmdCancel;
        private CheckBox chkSaveLog;
        private ComboBox cmbDir;
        private Button cmdMove;
        private TextBox txtMs;
        private Label label17;
        private GroupBox groupBox5;
        private TextBox txtRate;
        private Label label31;
        private Label label30;
        private Button cmdRate;
        private Button cmdJ2000;
        private Button cmdNow;
        private Label lblEquatiorialSystem;
        private GroupBox groupBox6;
        private CheckBox chkInitOff;
        private Label lblConnetInfo;
        private ProgressBar prbInitialize;
        private GroupBox groupBox4;
        private TextBox txtTimeZone;
        private TextBox txtLongitude2;
        private TextBox txtLatitude2;
        private TextBox txtLongitude1;
        private TextBox txtLatitude1;
        private TextBox txtLongitude0;
        private TextBox txtLatitude0;
        private Label label23;
        private Label label24;
        private Label label25;
        private Label label26;
        private Label label27;
        private Label label28;
        private Label label29;
        private Button btnSiteInfo;
        private GroupBox grbMountSettings;
        private Button btnLedUp;
        private Button btnLedDown;
        private Label label8;
        private Button btnPolarUp;
        private Button btnPolarDown;
        private Label lblPolarUpDown;
        private Label label6;
        private Label label5;
        private Label label4;
        private Label label3;
        private Label label2;
        private NumericUpDown nudGuiderRa;
        private ComboBox cmbMoterPw;
        private ComboBox cmbGotoSpd;
        private Label label11;
        private Label label10;
        private Label label12;
        private Label label9;
        private NumericUpDown nudBklshDec;
        private NumericUpDown nudBklshRa;
        private NumericUpDown nudGuiderDec;
        private ComboBox cmbMountType;
        /// <summary>
        /// True once a connection answered; the pulse-guide, rate and J2000/Now buttons check it
        /// and do nothing else until it is set.
        /// </summary>
        private bool bIpCheck;
        /// <summary>
        /// Set while cmdCheckConnect_Click loads device values into the combo boxes, so their
        /// SelectedIndexChanged handlers skip sending the same values back to the mount.
        /// </summary>
        private bool bInitialize = false;
        private Button btnSubmitGuider;
        private Button btnSubmitBkLash;
        /// <summary>
        /// Goto speed multipliers offered per mount model, indexed by tcpcom.nMountModel, with 17
        /// rows of five choices each; cmbGotoSpd lists the chosen row and sends the multiplier at
        /// the selected index.
        /// </summary>
        public int[][] MaxSpeed = new int[][]{
            new int[] { 100, 200, 400, 600, 800 }
            , new int[] { 100, 200, 400, 600, 800 }
            , new int[] { 100, 200, 400, 700, 1000 }
            , new int[] { 100, 200, 400, 600, 800 }
            , new int[] { 100, 200, 400, 700, 1000 }
            , new int[] { 100, 200, 400, 700, 1000 }
            , new int[] { 30, 40, 60, 80, 100 }
            , new int[] { 100, 200, 400, 700, 1000 }
            , new int[] { 100, 200, 400, 700, 1000 }
            , new int[] { 100, 200, 300, 350, 400 }
            , new int[] { 100, 200, 400, 600, 800 }
            , new int[] { 100, 200, 400, 700, 1000 }
            , new int[] { 100, 200, 400, 600, 800 }
            , new int[] { 100, 200, 400, 600, 800 }
            , new int[] { 100, 200, 400, 600, 800 }
            , new int[] { 100, 200, 400, 600, 800 }
            , new int[] { 100, 200, 400, 600, 800 }
        };
        private Button btnWlUpdate;
        private Label lblUpdate;
        private PictureBox pictureBox1;
        private Label label1;
        private Label label7;

        /// <summary>
        /// Loads the last saved settings from the shared TcpCom into the controls and enables mount
        /// settings only when a connection already exists.
        /// </summary>
        public SetupDialogForm(Telescope scp)
        {
            this.InitializeComponent();
            this.scope = scp;
            this.chkSaveLog.Checked = this.tcpcom.bSaveLog;
            this.chkInitOff.Checked = this.tcpcom.bInitOff;
            this.lblVersion.Text = this.tcpcom.strVersion;
            this.bIpCheck = false;
            // One flag hides the direction, duration, Move and save-log controls together; the
            // rate box and Rate button stay visible.
            bool flag = false;
            this.cmbDir.SelectedIndex = 0;
            this.cmbDir.Visible = flag;
            this.cmdMove.Visible = flag;
            this.txtMs.Visible = flag;
            this.chkSaveLog.Visible = flag;
            this.lblConnetInfo.Text = "Disconnected";
            this.txtLatitude0.Text = this.tcpcom.strLati[0];
            this.txtLatitude1.Text = this.tcpcom.strLati[1];
            this.txtLatitude2.Text = this.tcpcom.strLati[2];
            this.txtLongitude0.Text = this.tcpcom.strLongi[0];
            this.txtLongitude1.Text = this.tcpcom.strLongi[1];
            this.txtLongitude2.Text = this.tcpcom.strLongi[2];
            this.txtTimeZone.Text = this.tcpcom.strTimeZone;
            this.chkInitOff.Checked = this.tcpcom.bInitOff;
            // With an existing connection the progress bar starts at 0 of 20; otherwise it keeps
            // its default until CONNECT sets its range.
            bool tcpConnectStat = this.tcpcom.GetTcpConnectStat();
            if (tcpConnectStat)
            {
                this.lblConnetInfo.Text = "Completion of the connection!";
                this.prbInitialize.Minimum = 0;
                this.prbInitialize.Maximum = 20;
                this.prbInitialize.Value = 0;
            }
            this.setControlEnable(tcpConnectStat);
            // The polar light controls stay hidden until a connect finds mount firmware below 2.0.
            this.lblPolarUpDown.Visible = false;
            this.btnPolarDown.Visible = false;
            this.btnPolarUp.Visible = false;
            this.btnWlUpdate.Enabled = false;
            this.lblUpdate.Enabled = false;
        }
        /// <summary>
        /// Enables or disables every control that sends a mount command, so none can be used before
        /// a connection is made.
        /// </summary>
        private void setControlEnable(bool enb)
        {
            this.btnSiteInfo.Enabled = enb;
            this.nudGuiderRa.Enabled = enb;
            this.nudGuiderDec.Enabled = enb;
            this.btnSubmitGuider.Enabled = enb;
            this.nudBklshRa.Enabled = enb;
            this.nudBklshDec.Enabled = enb;
            this.btnSubmitBkLash.Enabled = enb;
            this.cmbGotoSpd.Enabled = enb;
            this.cmbMoterPw.Enabled = enb;
            this.cmbMountType.Enabled = enb;
            this.btnLedDown.Enabled = enb;
            this.btnLedUp.Enabled = enb;
            this.btnPolarDown.Enabled = enb;
            this.btnPolarUp.Enabled = enb;
        }
        /// <summary>
        /// Copies the two checkbox settings into TcpCom before SaveRegistry, so the saved state
        /// includes them, then disposes the form.
        /// </summary>
        private void cmdOK_Click(object sender, EventArgs e)
        {
            this.tcpcom.bSaveLog = this.chkSaveLog.Checked;
            this.tcpcom.bInitOff = this.chkInitOff.Checked;
            this.tcpcom.SaveRegistry();
            Dispose();
        }

        /// <summary>
        /// Closes without calling SaveRegistry; site strings already stored into TcpCom by a
        /// successful submit stay on that shared object.
        /// </summary>
        private void cmdCancel_Click(object sender, EventArgs e)
        {
            Dispose();
        }

        /// <summary>
        /// Opens the ASCOM standards site in the default browser; only a Win32Exception with this
        /// exact ErrorCode shows its message, and other Win32Exceptions are dropped without a
        /// message.
        /// </summary>
        private void BrowseToAscom(object sender, EventArgs e)
        {
            try
            {
                System.Diagnostics.Process.Start("http://ascom-standards.org/");
            }
            catch (System.ComponentModel.Win32Exception noBrowser)
            {
                if (noBrowser.ErrorCode == -2147467259) MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other)
            {
                MessageBox.Show(other.Message);
            }
        }
        /// <summary>
        /// Connects to the wireless unit, reads its state, and fills the mount controls; this is
        /// the only place that sets bIpCheck true and enables the mount controls after the
        /// constructor.
        /// </summary>
        private void cmdCheckConnect_Click(object sender, EventArgs e)
        {
            string[] strArray ={
                                    "$MTMDL?",
                                    "$WFSID?",
                                    "$WFPWD?",
                                    "$WFCHN?",
                                    "$MTCOM?",
                                    "$MTBLC?",
                                    "$MTGTS?",
                                    "$MTGTS?",
                                    "$MTPWR?",
                                    "$MTAGS?",
                                    "$ALLST?",
                                    "$SYLED?" ,
                                    "$MTTYP?",
                                    "$MTVER?"
                                };
            // Queries sent in order after a UDP connect; the progress bar counts one step per
            // entry, so its range comes from this length (14).
            string[] TcpCmd = strArray;
            this.tcpcom.bInitOff = this.chkInitOff.Checked;

            this.prbInitialize.Minimum = 0;
            this.prbInitialize.Maximum = TcpCmd.Length;
            this.prbInitialize.Value = 0;
            // The result of this first TCP connect becomes bIpCheck and stays in place when the
            // retry loop below gets no answer.
            this.bIpCheck = this.tcpcom.tcpConnect();
            this.lblConnetInfo.Text = "please wait...";
            // Update repaints the label at once, since the retry loop below blocks the UI thread.
            this.lblConnetInfo.Update();
            bool bConnect = false;

            // Up to five rounds alternate transports: rounds 0, 2 and 4 use UDP and rounds 1 and 3
            // use TCP, so when nothing answers the loop ends with bUdp true.
            for(int retry = 0;retry<5;retry++)
            {
                this.tcpcom.bUdp = (retry%2)==0;

                // Each round runs three steps: close the other transport, open the chosen one,
                // then send "$SYVER?". A 300 ms pause follows each step that does not connect, so
                // a total failure waits 5 × 3 × 300 = 4.5 s.
                for (int ix = 0; ix < 3; ix++)
                {
                    switch (ix)
                    {
                        case 0:
                            if (this.tcpcom.bUdp)
                            {
                                this.tcpcom.tcpClose();
                            }
                            else
                            {
                                this.tcpcom.udpClose();
                            }
                            
                            break;
                        case 1:
                            if (this.tcpcom.bUdp)
                            {
                                this.tcpcom.udpConnect();
                            }
                            else
                            {
                                this.tcpcom.tcpConnect();
                            }                            
                            break;
                        case 2:
                            if (this.tcpcom.sendCommand("$SYVER?"))
                            {
                                this.bIpCheck = true;
                                // dWluVersion is shown with two decimals, e.g. 2.1 becomes "2.10".
                                this.lblFirmeVer.Text = this.tcpcom.dWluVersion.ToString("f2");
                                bConnect = true;
                            }
                            break;
                    }
                    if (bConnect)
                        break;

                    System.Threading.Thread.Sleep(300);

                }
                if (bConnect)
                    break;

            }

            // Full setup runs only over UDP; a connection that answered only over TCP gets the
            // firmware-update message instead.
            if (this.bIpCheck)
            {
                if (this.tcpcom.bUdp)
                {
                    this.prbInitialize.Value = 1;
                    bool bTimeSet = false;

                    // Each query's reply is handled inside TcpCom; values such as nMountModel,
                    // nGtSpeed and the guider rates used below come from these replies.
                    for (int index = 0; index < TcpCmd.Length; index++)
                    {
                        string cmd = "";
                        if (TcpCmd[index].Equals("$MTPSL="))
                        {
                            cmd = TcpCmd[index] + this.tcpcom.nMtPolarLed;
                        }
                        else
                        {
                            cmd = TcpCmd[index];
                        }
                        this.tcpcom.sendCommand(cmd);

                        this.prbInitialize.Value = index + 1;
                    }
                    // "$MTINI=1" is sent only when "Use Last Mount Setting" was unchecked at
                    // connect time.
                    if (!this.tcpcom.bInitOff) this.tcpcom.sendCommand("$MTINI=1");

                    // 通信テスト終了後に、WLUの時間値を取得し、WLU時間と現在時間の差が
                    // 1000日を超える場合は、WLUの方が不正と見なし、現在の時間をWLUに送信する。
                    DateTime tdt = new DateTime();
                    this.tcpcom.GetTime(ref tdt);

                    // Example: a unit clock left at the DateTime default is thousands of days
                    // behind, so the local time is sent and the site from the text boxes is pushed
                    // as well, if it parses.
                    TimeSpan ts = DateTime.Now - tdt;
                    if (Math.Abs(ts.TotalDays) > 1000)
                    {
                        this.tcpcom.SetTime(DateTime.Now);
                        double newLngi, newLat, newTmz;
                        bTimeSet = this.GetSiteLocation(out newLngi, out newLat, out newTmz);
                        if (bTimeSet)
                        {
                            bTimeSet = this.tcpcom.SetPlace(newLngi, newLat, newTmz);
                        }
                        // Reads the place back from the unit; the values land in locals and
                        // nothing below uses them.
                        this.tcpcom.GetPlace(out newLngi, out newLat, out newTmz);
                    }

                    this.setControlEnable(true);
                    this.lblConnetInfo.Text = "Completion of the connection!";

                    this.bInitialize = true;
                    this.grbMountSettings.Text = "Mount " + this.tcpcom.strMountModel[this.tcpcom.nMountModel];
                    // The float cast rounds the double before the decimal conversion; a value
                    // above the control's Maximum would make the NumericUpDown setter throw.
                    this.nudGuiderRa.Value = (decimal)(float)this.tcpcom.dAtRa;
                    this.nudGuiderDec.Value = (decimal)(float)this.tcpcom.dAtDec;
                    this.nudBklshRa.Value = (decimal)this.tcpcom.nBkRa;
                    this.nudBklshDec.Value = (decimal)this.tcpcom.nBkDec;
                    // Power levels 1 to 4 map to combo indexes 0 to 3.
                    this.cmbMoterPw.SelectedIndex = this.tcpcom.nMtPower - 1;
                    // Index 1 is "with Polar Setting", index 0 "without".
                    this.cmbMountType.SelectedIndex = this.tcpcom.bMtPolarSet ? 1 : 0 ;
                    // The index is reset, then set to the list position whose multiplier equals
                    // nGtSpeed. Example: row {100,200,400,700,1000} with nGtSpeed 700 gives index
                    // 3 ("x700"); no match leaves index 0.
                    this.tcpcom.nGtSpeedIx = 0;
                    this.cmbGotoSpd.Items.Clear();
                    
                    for(int ix=0;ix<MaxSpeed[this.tcpcom.nMountModel].Length;ix++)
                    {
                        this.cmbGotoSpd.Items.Add("x" + MaxSpeed[this.tcpcom.nMountModel][ix]);
                        if(this.tcpcom.nGtSpeed == MaxSpeed[this.tcpcom.nMountModel][ix])
                        {
                            this.tcpcom.nGtSpeedIx = ix;
                        }
                    }
                    this.cmbGotoSpd.SelectedIndex = this.tcpcom.nGtSpeedIx;
                    // Polar scope light controls are shown only for mount firmware below 2.0.
                    if (this.tcpcom.dFvMount < 2.0f)
                    {
                        lblPolarUpDown.Visible = true;
                        btnPolarDown.Visible = true;
                        btnPolarUp.Visible = true;
                    }

                    this.bInitialize = false;
                    // When the wireless unit reports a lower version than the driver's, the update
                    // button and hint turn red and become usable.
                    if (this.tcpcom.dWluVersion < this.tcpcom.dDrvVersion)
                    {
                        this.btnWlUpdate.ForeColor = Color.Red;
                        this.btnWlUpdate.Enabled = true;
                        this.lblUpdate.ForeColor = Color.Red;
                        this.lblUpdate.Enabled = true;
                    }
                }
                else
                {
                    MessageBox.Show("Please update the Wireless Unit to version 2.0 or higher with the StarBook Wireless app on your smartphone.", "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
            else
            {
                this.bIpCheck = false;
                this.lblConnetInfo.Text = "Can not connect!";
            }

        }

        /// <summary>
        /// Sends the site only when GetSiteLocation accepts every field; that method already shows
        /// the error otherwise.
        /// </summary>
        private void btnSiteInfo_Click(object sender, EventArgs e)
        {
            double newLngi, newLat, newTmz;
            bool bsend = GetSiteLocation(out newLngi, out newLat, out newTmz);
            if (bsend)
            {
                this.tcpcom.SetPlace(newLngi, newLat, newTmz);
            }
        }
        /// <summary>
        /// Turns the degree/minute/second boxes into signed decimal degrees and checks their
        /// ranges. Returns true only when every field parses and |longitude| ≤ 180, |latitude| ≤ 90
        /// and |time zone| ≤ 12. A true result also stores the texts into TcpCom; a false result
        /// shows a message box.
        /// </summary>
        private bool GetSiteLocation(out double lngi,out double lati,out double tmz)
        {
            bool bRet = false;
            try
            {
                // The sign comes from the degree text, so "-0" still makes minutes and seconds
                // negative: "-0","30","0" gives -0.5, and "-139","45","0" gives -139.75.
                int longitudeSign = this.txtLongitude0.Text.Trim().StartsWith("-") ? -1 : 1;
                lngi = int.Parse(this.txtLongitude0.Text);
                lngi += longitudeSign * int.Parse(this.txtLongitude1.Text) / 60d;
                // Seconds and the time zone use Double.Parse with the current culture, so their
                // decimal separator follows the system locale; degrees and minutes must be whole
                // numbers.
                lngi += longitudeSign * Double.Parse(this.txtLongitude2.Text) / 60 / 60;
                int latitudeSign = this.txtLatitude0.Text.Trim().StartsWith("-") ? -1 : 1;
                lati = int.Parse(this.txtLatitude0.Text);
                lati += latitudeSign * int.Parse(this.txtLatitude1.Text) / 60d;
                lati += latitudeSign * Double.Parse(this.txtLatitude2.Text) / 60 / 60;
                tmz = Double.Parse(this.txtTimeZone.Text);
                bRet = true;
                if (Math.Abs(lngi) > 180) {
                    bRet = false;
                }
                if (Math.Abs(lati) > 90)
                {
                    bRet = false;
                }
                if (Math.Abs(tmz) > 12)
                {
                    bRet = false;
                }
            }
            catch
            {
                lati= lngi = tmz = 0;
            }
            if (bRet)
            {
                this.tcpcom.strLongi[0] = this.txtLongitude0.Text.Trim();
                this.tcpcom.strLongi[1] = this.txtLongitude1.Text.Trim();
                this.tcpcom.strLongi[2] = this.txtLongitude2.Text.Trim();
                this.tcpcom.strLati[0] = this.txtLatitude0.Text.Trim();
                this.tcpcom.strLati[1] = this.txtLatitude1.Text.Trim();
                this.tcpcom.strLati[2] = this.txtLatitude2.Text.Trim();
                // Degree parts are stored trimmed; the time zone text is stored as typed.
                this.tcpcom.strTimeZone = this.txtTimeZone.Text;
            }
            else
            {
                MessageBox.Show("There is an error in the input value in the site information.", "Input Error");
            }
            return bRet;
        }
        /// <summary>
        /// After a completed update dialog, the update hint returns to black and disabled, and
        /// TcpCom.resetWait is called.
        /// </summary>
        private void btnWlUpdate_Click(object sender, EventArgs e)
        {
            using (frmUpdate frm = new frmUpdate())
            {
                DialogResult dr = frm.ShowDialog();
                if (dr == DialogResult.OK)
                {
                    this.btnWlUpdate.ForeColor = Color.Black;
                    this.btnWlUpdate.Enabled = false;
                    this.lblUpdate.ForeColor = Color.Black;
                    this.lblUpdate.Enabled = false;
                    this.tcpcom.resetWait();
                }
            }
        }
        /// <summary>
        /// Test pulse: combo index 0–3 (N, S, E, W) is cast straight to the ASCOM GuideDirections
        /// values in that order. N and S need a nonzero declination guide rate, E and W a nonzero
        /// RA rate, and int.Parse throws on a non-numeric duration.
        /// </summary>
        private void cmdMove_Click(object sender, EventArgs e)
        {
            if (this.bIpCheck)
            {
                int di = this.cmbDir.SelectedIndex;
                int ms = int.Parse(this.txtMs.Text);
                bool bAbort = false;
                if (di < 2)
                {
                    if (this.scope.GuideRateDeclination == 0) bAbort = true;
                }
                else
                {
                    if (this.scope.GuideRateRightAscension == 0) bAbort = true;
                }
                if(!bAbort)this.scope.PulseGuide((GuideDirections)di, ms);
                else MessageBox.Show("Rateが0.0ではMoveできません", "Rateチェック", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
            else
            {
                MessageBox.Show("はじめに[Check]ボタンでIPアドレスのチェックを行なって下さい", "IPアドレス未確定", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
        }

        /// <summary>
        /// Sets the declination rate for N/S and the RA rate for E/W from the rate box, e.g.
        /// "0.08"; double.Parse uses the current culture.
        /// </summary>
        private void cmdRate_Click(object sender, EventArgs e)
        {
            if (this.bIpCheck)
            {
                int di = this.cmbDir.SelectedIndex;
                double rt = double.Parse(this.txtRate.Text);
                if (di < 2) this.scope.GuideRateDeclination = rt; else this.scope.GuideRateRightAscension = rt;
            }
            else
            {
                MessageBox.Show("はじめに[Check]ボタンでIPアドレスのチェックを行なって下さい", "IPアドレス未確定", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
        }

        /// <summary>
        /// Sets J2000 coordinates on the unit and shows the type the unit reports back.
        /// </summary>
        private void cmdJ2000_Click(object sender, EventArgs e)
        {
            if (this.bIpCheck)
            {
                this.tcpcom.SetRadecType(true);
                this.ShowEquatiorialSystemType();
            }
        }

        private void cmdNow_Click(object sender, EventArgs e)
        {
            if (this.bIpCheck)
            {
                this.tcpcom.SetRadecType(false);
                ShowEquatiorialSystemType();
            }
        }
        /// <summary>
        /// The label is blanked first so a stale value never remains; GetRadecType's return tells
        /// success, and its ref flag true means J2000.
        /// </summary>
        private void ShowEquatiorialSystemType()
        {
            bool err = false;
            this.lblEquatiorialSystem.Text = "";
            if (this.tcpcom.GetRadecType(ref err))
            {
                this.lblEquatiorialSystem.Text = (err)?"J2000" : "Now";
            }
            else
            {
                this.lblEquatiorialSystem.Text = "Error";
            }
        }
        /// <summary>
        /// Sends both auto-guider rates with one decimal and invariant culture, so 0.5 and 0.3
        /// become "$MTAGS=0.5,0.3" on any locale. An error is shown only when the reply splits into
        /// two parts whose first is not the command name; other replies raise no message.
        /// </summary>
        private void btnSubmitGuider_Click(object sender, EventArgs e)
        {
            float gr = (float)this.nudGuiderRa.Value;
            float gd = (float)this.nudGuiderDec.Value;
            string cmd = "$MTAGS=" + String.Format(CultureInfo.InvariantCulture, "{0:0.0}", gr) + "," +  String.Format(CultureInfo.InvariantCulture, "{0:0.0}", gd) ;
            string result = this.tcpcom.SendTcpCmd(cmd);
            string[] strSplit = result.Split('=');
            if (strSplit.Length == 2) {
                if(!strSplit[0].Equals("$MTAGS")) {
                    MessageBox.Show("Failed to send the command", "Error");
                }
            }
       }

        /// <summary>
        /// Sends RA and DEC backlash as whole numbers, e.g. "$MTBLC=10,20", and checks the echoed
        /// name as the guider submit does.
        /// </summary>
        private void btnSubmitBkLash_Click(object sender, EventArgs e)
        {
            int gr = (int)this.nudBklshRa.Value;
            int gd = (int)this.nudBklshDec.Value;
            string cmd = "$MTBLC=" + String.Format("{0:0}", gr) + "," + String.Format("{0:0}", gd);
            string result = this.tcpcom.SendTcpCmd(cmd);
            string[] strSplit = result.Split('=');
            if (strSplit.Length == 2)
            {
                if (!strSplit[0].Equals("$MTBLC"))
                {
                    MessageBox.Show("Failed to send the command", "Error");
                }
            }
        }

        /// <summary>
        /// Looks up the multiplier for the selected index in the current model's MaxSpeed row and
        /// sends it, e.g. index 2 sends "$MTGTS=400".
        /// </summary>
        private void cmbGotoSpd_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (!this.bInitialize)
            {
                int ix = this.cmbGotoSpd.SelectedIndex;
                int spd = MaxSpeed[this.tcpcom.nMountModel][ix];
                string cmd = "$MTGTS=" + String.Format("{0:0}", spd);
                string result = this.tcpcom.SendTcpCmd(cmd);
                string[] strSplit = result.Split('=');
                if (strSplit.Length == 2)
                {
                    if (!strSplit[0].Equals("$MTGTS"))
                    {
                        MessageBox.Show("Failed to send the command", "Error");
                    }
                }
            }
        }

        /// <summary>
        /// Sends index + 1, so the combo's "1" to "4" go out as power 1 to 4.
        /// </summary>
        private void cmbMoterPw_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (!this.bInitialize)
            {
                int pw = this.cmbMoterPw.SelectedIndex + 1;
                string cmd = "$MTPWR=" + String.Format("{0:0}", pw);
                string result = this.tcpcom.SendTcpCmd(cmd);
                string[] strSplit = result.Split('=');
                if (strSplit.Length == 2)
                {
                    if (!strSplit[0].Equals("$MTPWR"))
                    {
                        MessageBox.Show("Failed to send the command", "Error");
                    }
                }
            }
        }

        /// <summary>
        /// Sends the combo index itself: 0 for without polar setting, 1 for with it.
        /// </summary>
        private void cmbMountType_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (!bInitialize)
            {
                int ix = this.cmbMountType.SelectedIndex;
                string cmd = "$MTTYP=" + ix;
                string result = this.tcpcom.SendTcpCmd(cmd);
                string[] strSplit = result.Split('=');
                if (strSplit.Length == 2)
                {
                    if (!strSplit[0].Equals("$MTTYP"))
                    {
                        MessageBox.Show("Failed to send the command", "Error");
                    }
                }
            }
        }

        /// <summary>
        /// Lowers the LED level and clamps it at 0; at 0 the command still goes out, as
        /// "$SYLED=0,0".
        /// </summary>
        private void btnLedDown_Click(object sender, EventArgs e)
        {
            if (--tcpcom.nMtLedLevel < 0)
                tcpcom.nMtLedLevel = 0;
            string cmd = "$SYLED=" + this.tcpcom.nMtLedLevel + ",0";
            string result = this.tcpcom.SendTcpCmd(cmd);
            string[] strSplit = result.Split('=');
            if (strSplit.Length == 2)
            {
                if (!strSplit[0].Equals("$SYLED"))
                {
                    MessageBox.Show("Failed to send the command", "Error");
                }
            }
        }

        /// <summary>
        /// Raises the LED level and clamps it at 10; the value is kept in TcpCom, so it carries
        /// over while the process runs.
        /// </summary>
        private void btnLedUp_Click(object sender, EventArgs e)
        {
            if (++tcpcom.nMtLedLevel > 10)
                tcpcom.nMtLedLevel = 10;

            string cmd = "$SYLED=" + this.tcpcom.nMtLedLevel + ",0";
            string result = this.tcpcom.SendTcpCmd(cmd);
            string[] strSplit = result.Split('=');
            if (strSplit.Length == 2)
            {
                if (!strSplit[0].Equals("$SYLED"))
                {
                    MessageBox.Show("Failed to send the command", "Error");
                }
            }

        }

        /// <summary>
        /// Lowers the polar scope light level and clamps it at 0, then sends it alone after
        /// "$MTPSL=".
        /// </summary>
        private void btnPolarDown_Click(object sender, EventArgs e)
        {
            if (--tcpcom.nMtPolarLed < 0)
                tcpcom.nMtPolarLed = 0;
            string cmd = "$MTPSL=" + this.tcpcom.nMtPolarLed;
            string result = this.tcpcom.SendTcpCmd(cmd);
            string[] strSplit = result.Split('=');
            if (strSplit.Length == 2)
            {
                if (!strSplit[0].Equals("$MTPSL"))
                {
                    MessageBox.Show("Failed to send the command", "Error");
                }
            }
        }

        /// <summary>
        /// Raises the polar scope light level, clamped at 10, and sends it.
        /// </summary>
        private void btnPolarUp_Click(object sender, EventArgs e)
        {
            if (++tcpcom.nMtPolarLed > 10)
                tcpcom.nMtPolarLed = 10;

            string cmd = "$MTPSL=" + this.tcpcom.nMtPolarLed;
            string result = this.tcpcom.SendTcpCmd(cmd);
            string[] strSplit = result.Split('=');
            if (strSplit.Length == 2)
            {
                if (!strSplit[0].Equals("$MTPSL"))
                {
                    MessageBox.Show("Failed to send the command", "Error");
                }
            }
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Standard form disposal, called by Dispose() in the OK and Cancel handlers; it frees the
        /// designer's component container, then the base form.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        /// <summary>
        /// Designer-built layout: it creates the controls, sets their fixed positions and defaults
        /// (site 35°45′0″, 139°45′0″, time zone 9), and wires their event handlers.
        /// </summary>
        private void InitializeComponent()
        {
            this.cmdOK = new System.Windows.Forms.Button();
            this.picASCOM = new System.Windows.Forms.PictureBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.prbInitialize = new System.Windows.Forms.ProgressBar();
            this.lblConnetInfo = new System.Windows.Forms.Label();
            this.chkInitOff = new System.Windows.Forms.CheckBox();
            this.chkSaveLog = new System.Windows.Forms.CheckBox();
            this.cmdCheckConnect = new System.Windows.Forms.Button();
            this.label17 = new System.Windows.Forms.Label();
            this.txtMs = new System.Windows.Forms.TextBox();
            this.cmbDir = new System.Windows.Forms.ComboBox();
            this.cmdMove = new System.Windows.Forms.Button();
            this.label15 = new System.Windows.Forms.Label();
            this.lblFirmeVer = new System.Windows.Forms.Label();
            this.lblVersion = new System.Windows.Forms.Label();
            this.label18 = new System.Windows.Forms.Label();
            this.label19 = new System.Windows.Forms.Label();
            this.label20 = new System.Windows.Forms.Label();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.groupBox5 = new System.Windows.Forms.GroupBox();
            this.cmdRate = new System.Windows.Forms.Button();
            this.txtRate = new System.Windows.Forms.TextBox();
            this.label31 = new System.Windows.Forms.Label();
            this.label30 = new System.Windows.Forms.Label();
            this.cmdJ2000 = new System.Windows.Forms.Button();
            this.cmdNow = new System.Windows.Forms.Button();
            this.lblEquatiorialSystem = new System.Windows.Forms.Label();
            this.groupBox6 = new System.Windows.Forms.GroupBox();
            this.groupBox4 = new System.Windows.Forms.GroupBox();
            this.btnSiteInfo = new System.Windows.Forms.Button();
            this.txtTimeZone = new System.Windows.Forms.TextBox();
            this.txtLongitude2 = new System.Windows.Forms.TextBox();
            this.txtLatitude2 = new System.Windows.Forms.TextBox();
            this.txtLongitude1 = new System.Windows.Forms.TextBox();
            this.txtLatitude1 = new System.Windows.Forms.TextBox();
            this.txtLongitude0 = new System.Windows.Forms.TextBox();
            this.txtLatitude0 = new System.Windows.Forms.TextBox();
            this.label23 = new System.Windows.Forms.Label();
            this.label24 = new System.Windows.Forms.Label();
            this.label25 = new System.Windows.Forms.Label();
            this.label26 = new System.Windows.Forms.Label();
            this.label27 = new System.Windows.Forms.Label();
            this.label28 = new System.Windows.Forms.Label();
            this.label29 = new System.Windows.Forms.Label();
            this.grbMountSettings = new System.Windows.Forms.GroupBox();
            this.btnSubmitGuider = new System.Windows.Forms.Button();
            this.btnSubmitBkLash = new System.Windows.Forms.Button();
            this.cmbMountType = new System.Windows.Forms.ComboBox();
            this.cmbMoterPw = new System.Windows.Forms.ComboBox();
            this.cmbGotoSpd = new System.Windows.Forms.ComboBox();
            this.label11 = new System.Windows.Forms.Label();
            this.label10 = new System.Windows.Forms.Label();
            this.label12 = new System.Windows.Forms.Label();
            this.label9 = new System.Windows.Forms.Label();
            this.nudBklshDec = new System.Windows.Forms.NumericUpDown();
            this.nudBklshRa = new System.Windows.Forms.NumericUpDown();
            this.nudGuiderDec = new System.Windows.Forms.NumericUpDown();
            this.nudGuiderRa = new System.Windows.Forms.NumericUpDown();
            this.btnLedUp = new System.Windows.Forms.Button();
            this.btnLedDown = new System.Windows.Forms.Button();
            this.label8 = new System.Windows.Forms.Label();
            this.btnPolarUp = new System.Windows.Forms.Button();
            this.btnPolarDown = new System.Windows.Forms.Button();
            this.lblPolarUpDown = new System.Windows.Forms.Label();
            this.label6 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.btnWlUpdate = new System.Windows.Forms.Button();
            this.lblUpdate = new System.Windows.Forms.Label();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.label1 = new System.Windows.Forms.Label();
            this.label7 = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).BeginInit();
            this.groupBox1.SuspendLayout();
            this.groupBox5.SuspendLayout();
            this.groupBox6.SuspendLayout();
            this.groupBox4.SuspendLayout();
            this.grbMountSettings.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudBklshDec)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.nudBklshRa)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.nudGuiderDec)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.nudGuiderRa)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.SuspendLayout();
            // 
            // cmdOK
            // 
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.Location = new System.Drawing.Point(612, 258);
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Size = new System.Drawing.Size(59, 22);
            this.cmdOK.TabIndex = 0;
            this.cmdOK.Text = "OK";
            this.cmdOK.UseVisualStyleBackColor = true;
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // picASCOM
            // 
            this.picASCOM.Cursor = System.Windows.Forms.Cursors.Hand;
            this.picASCOM.Image = global::ASCOM.GarriRia.Properties.Resources.ASCOM;
            this.picASCOM.Location = new System.Drawing.Point(559, 257);
            this.picASCOM.Name = "picASCOM";
            this.picASCOM.Size = new System.Drawing.Size(48, 56);
            this.picASCOM.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.picASCOM.TabIndex = 3;
            this.picASCOM.TabStop = false;
            this.picASCOM.Click += new System.EventHandler(this.BrowseToAscom);
            this.picASCOM.DoubleClick += new System.EventHandler(this.BrowseToAscom);
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.prbInitialize);
            this.groupBox1.Controls.Add(this.lblConnetInfo);
            this.groupBox1.Controls.Add(this.chkInitOff);
            this.groupBox1.Controls.Add(this.chkSaveLog);
            this.groupBox1.Controls.Add(this.cmdCheckConnect);
            this.groupBox1.Location = new System.Drawing.Point(297, 12);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(374, 89);
            this.groupBox1.TabIndex = 4;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Connection";
            // 
            // prbInitialize
            // 
            this.prbInitialize.Location = new System.Drawing.Point(17, 18);
            this.prbInitialize.Name = "prbInitialize";
            this.prbInitialize.Size = new System.Drawing.Size(341, 9);
            this.prbInitialize.TabIndex = 17;
            // 
            // lblConnetInfo
            // 
            this.lblConnetInfo.AutoSize = true;
            this.lblConnetInfo.Location = new System.Drawing.Point(15, 42);
            this.lblConnetInfo.Name = "lblConnetInfo";
            this.lblConnetInfo.Size = new System.Drawing.Size(24, 12);
            this.lblConnetInfo.TabIndex = 16;
            this.lblConnetInfo.Text = "Info";
            // 
            // chkInitOff
            // 
            this.chkInitOff.AutoSize = true;
            this.chkInitOff.Location = new System.Drawing.Point(213, 65);
            this.chkInitOff.Name = "chkInitOff";
            this.chkInitOff.Size = new System.Drawing.Size(145, 16);
            this.chkInitOff.TabIndex = 14;
            this.chkInitOff.Text = "Use Last Mount Setting";
            this.chkInitOff.UseVisualStyleBackColor = true;
            // 
            // chkSaveLog
            // 
            this.chkSaveLog.AutoSize = true;
            this.chkSaveLog.Location = new System.Drawing.Point(17, 65);
            this.chkSaveLog.Name = "chkSaveLog";
            this.chkSaveLog.Size = new System.Drawing.Size(120, 16);
            this.chkSaveLog.TabIndex = 13;
            this.chkSaveLog.Text = "Save command log";
            this.chkSaveLog.UseVisualStyleBackColor = true;
            // 
            // cmdCheckConnect
            // 
            this.cmdCheckConnect.BackColor = System.Drawing.SystemColors.HotTrack;
            this.cmdCheckConnect.ForeColor = System.Drawing.SystemColors.ControlLightLight;
            this.cmdCheckConnect.Location = new System.Drawing.Point(268, 33);
            this.cmdCheckConnect.Name = "cmdCheckConnect";
            this.cmdCheckConnect.Size = new System.Drawing.Size(90, 26);
            this.cmdCheckConnect.TabIndex = 12;
            this.cmdCheckConnect.Text = "CONNECT";
            this.cmdCheckConnect.UseVisualStyleBackColor = false;
            this.cmdCheckConnect.Click += new System.EventHandler(this.cmdCheckConnect_Click);
            // 
            // label17
            // 
            this.label17.AutoSize = true;
            this.label17.Location = new System.Drawing.Point(6, 27);
            this.label17.Name = "label17";
            this.label17.Size = new System.Drawing.Size(51, 12);
            this.label17.TabIndex = 36;
            this.label17.Text = "Direction";
            // 
            // txtMs
            // 
            this.txtMs.Location = new System.Drawing.Point(69, 50);
            this.txtMs.Name = "txtMs";
            this.txtMs.Size = new System.Drawing.Size(61, 19);
            this.txtMs.TabIndex = 35;
            this.txtMs.Text = "1000";
            // 
            // cmbDir
            // 
            this.cmbDir.FormattingEnabled = true;
            this.cmbDir.Items.AddRange(new object[] {
            "N",
            "S",
            "E",
            "W"});
            this.cmbDir.Location = new System.Drawing.Point(69, 24);
            this.cmbDir.Name = "cmbDir";
            this.cmbDir.Size = new System.Drawing.Size(41, 20);
            this.cmbDir.TabIndex = 15;
            // 
            // cmdMove
            // 
            this.cmdMove.Location = new System.Drawing.Point(69, 75);
            this.cmdMove.Name = "cmdMove";
            this.cmdMove.Size = new System.Drawing.Size(56, 24);
            this.cmdMove.TabIndex = 14;
            this.cmdMove.Text = "Move";
            this.cmdMove.UseVisualStyleBackColor = true;
            this.cmdMove.Click += new System.EventHandler(this.cmdMove_Click);
            // 
            // label15
            // 
            this.label15.AutoSize = true;
            this.label15.Location = new System.Drawing.Point(444, 265);
            this.label15.Name = "label15";
            this.label15.Size = new System.Drawing.Size(60, 12);
            this.label15.TabIndex = 7;
            this.label15.Text = "Firmeware:";
            // 
            // lblFirmeVer
            // 
            this.lblFirmeVer.AutoSize = true;
            this.lblFirmeVer.Location = new System.Drawing.Point(510, 265);
            this.lblFirmeVer.Name = "lblFirmeVer";
            this.lblFirmeVer.Size = new System.Drawing.Size(23, 12);
            this.lblFirmeVer.TabIndex = 8;
            this.lblFirmeVer.Text = "---";
            // 
            // lblVersion
            // 
            this.lblVersion.AutoSize = true;
            this.lblVersion.Location = new System.Drawing.Point(510, 283);
            this.lblVersion.Name = "lblVersion";
            this.lblVersion.Size = new System.Drawing.Size(19, 12);
            this.lblVersion.TabIndex = 10;
            this.lblVersion.Text = "1.0";
            // 
            // label18
            // 
            this.label18.AutoSize = true;
            this.label18.Location = new System.Drawing.Point(443, 283);
            this.label18.Name = "label18";
            this.label18.Size = new System.Drawing.Size(59, 12);
            this.label18.TabIndex = 9;
            this.label18.Text = "WU Driver:";
            // 
            // label19
            // 
            this.label19.AutoSize = true;
            this.label19.Location = new System.Drawing.Point(510, 301);
            this.label19.Name = "label19";
            this.label19.Size = new System.Drawing.Size(39, 12);
            this.label19.TabIndex = 12;
            this.label19.Text = "6.6SP1";
            // 
            // label20
            // 
            this.label20.AutoSize = true;
            this.label20.Location = new System.Drawing.Point(454, 301);
            this.label20.Name = "label20";
            this.label20.Size = new System.Drawing.Size(50, 12);
            this.label20.TabIndex = 11;
            this.label20.Text = "Platform:";
            // 
            // cmdCancel
            // 
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.Location = new System.Drawing.Point(613, 291);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(59, 22);
            this.cmdCancel.TabIndex = 13;
            this.cmdCancel.Text = "Cancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
            // 
            // groupBox5
            // 
            this.groupBox5.Controls.Add(this.cmdRate);
            this.groupBox5.Controls.Add(this.txtRate);
            this.groupBox5.Controls.Add(this.label31);
            this.groupBox5.Controls.Add(this.label30);
            this.groupBox5.Controls.Add(this.label17);
            this.groupBox5.Controls.Add(this.txtMs);
            this.groupBox5.Controls.Add(this.cmdMove);
            this.groupBox5.Controls.Add(this.cmbDir);
            this.groupBox5.Location = new System.Drawing.Point(298, 540);
            this.groupBox5.Name = "groupBox5";
            this.groupBox5.Size = new System.Drawing.Size(374, 110);
            this.groupBox5.TabIndex = 15;
            this.groupBox5.TabStop = false;
            this.groupBox5.Text = "PulseGuide Test";
            // 
            // cmdRate
            // 
            this.cmdRate.Location = new System.Drawing.Point(285, 50);
            this.cmdRate.Name = "cmdRate";
            this.cmdRate.Size = new System.Drawing.Size(56, 24);
            this.cmdRate.TabIndex = 40;
            this.cmdRate.Text = "Rate";
            this.cmdRate.UseVisualStyleBackColor = true;
            this.cmdRate.Click += new System.EventHandler(this.cmdRate_Click);
            // 
            // txtRate
            // 
            this.txtRate.Location = new System.Drawing.Point(296, 25);
            this.txtRate.Name = "txtRate";
            this.txtRate.Size = new System.Drawing.Size(45, 19);
            this.txtRate.TabIndex = 39;
            this.txtRate.Text = "0.08";
            // 
            // label31
            // 
            this.label31.AutoSize = true;
            this.label31.Location = new System.Drawing.Point(211, 28);
            this.label31.Name = "label31";
            this.label31.Size = new System.Drawing.Size(79, 12);
            this.label31.TabIndex = 38;
            this.label31.Text = "Rate(deg/sec)";
            // 
            // label30
            // 
            this.label30.AutoSize = true;
            this.label30.Location = new System.Drawing.Point(6, 53);
            this.label30.Name = "label30";
            this.label30.Size = new System.Drawing.Size(53, 12);
            this.label30.TabIndex = 37;
            this.label30.Text = "Time(ms)";
            // 
            // cmdJ2000
            // 
            this.cmdJ2000.Location = new System.Drawing.Point(112, 20);
            this.cmdJ2000.Name = "cmdJ2000";
            this.cmdJ2000.Size = new System.Drawing.Size(53, 22);
            this.cmdJ2000.TabIndex = 16;
            this.cmdJ2000.Text = "J2000";
            this.cmdJ2000.UseVisualStyleBackColor = true;
            this.cmdJ2000.Click += new System.EventHandler(this.cmdJ2000_Click);
            // 
            // cmdNow
            // 
            this.cmdNow.Location = new System.Drawing.Point(171, 20);
            this.cmdNow.Name = "cmdNow";
            this.cmdNow.Size = new System.Drawing.Size(53, 22);
            this.cmdNow.TabIndex = 17;
            this.cmdNow.Text = "Now";
            this.cmdNow.UseVisualStyleBackColor = true;
            this.cmdNow.Click += new System.EventHandler(this.cmdNow_Click);
            // 
            // lblEquatiorialSystem
            // 
            this.lblEquatiorialSystem.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.lblEquatiorialSystem.Location = new System.Drawing.Point(17, 24);
            this.lblEquatiorialSystem.Name = "lblEquatiorialSystem";
            this.lblEquatiorialSystem.Size = new System.Drawing.Size(89, 14);
            this.lblEquatiorialSystem.TabIndex = 18;
            // 
            // groupBox6
            // 
            this.groupBox6.Controls.Add(this.lblEquatiorialSystem);
            this.groupBox6.Controls.Add(this.cmdJ2000);
            this.groupBox6.Controls.Add(this.cmdNow);
            this.groupBox6.Location = new System.Drawing.Point(298, 656);
            this.groupBox6.Name = "groupBox6";
            this.groupBox6.Size = new System.Drawing.Size(374, 51);
            this.groupBox6.TabIndex = 19;
            this.groupBox6.TabStop = false;
            this.groupBox6.Text = "EquatorialCoordinateType";
            // 
            // groupBox4
            // 
            this.groupBox4.Controls.Add(this.btnSiteInfo);
            this.groupBox4.Controls.Add(this.txtTimeZone);
            this.groupBox4.Controls.Add(this.txtLongitude2);
            this.groupBox4.Controls.Add(this.txtLatitude2);
            this.groupBox4.Controls.Add(this.txtLongitude1);
            this.groupBox4.Controls.Add(this.txtLatitude1);
            this.groupBox4.Controls.Add(this.txtLongitude0);
            this.groupBox4.Controls.Add(this.txtLatitude0);
            this.groupBox4.Controls.Add(this.label23);
            this.groupBox4.Controls.Add(this.label24);
            this.groupBox4.Controls.Add(this.label25);
            this.groupBox4.Controls.Add(this.label26);
            this.groupBox4.Controls.Add(this.label27);
            this.groupBox4.Controls.Add(this.label28);
            this.groupBox4.Controls.Add(this.label29);
            this.groupBox4.Location = new System.Drawing.Point(297, 107);
            this.groupBox4.Name = "groupBox4";
            this.groupBox4.Size = new System.Drawing.Size(374, 86);
            this.groupBox4.TabIndex = 20;
            this.groupBox4.TabStop = false;
            this.groupBox4.Text = "Site Information";
            // 
            // btnSiteInfo
            // 
            this.btnSiteInfo.Location = new System.Drawing.Point(268, 46);
            this.btnSiteInfo.Name = "btnSiteInfo";
            this.btnSiteInfo.Size = new System.Drawing.Size(90, 26);
            this.btnSiteInfo.TabIndex = 42;
            this.btnSiteInfo.Text = "SUBMIT";
            this.btnSiteInfo.UseVisualStyleBackColor = true;
            this.btnSiteInfo.Click += new System.EventHandler(this.btnSiteInfo_Click);
            // 
            // txtTimeZone
            // 
            this.txtTimeZone.Location = new System.Drawing.Point(324, 20);
            this.txtTimeZone.Name = "txtTimeZone";
            this.txtTimeZone.Size = new System.Drawing.Size(34, 19);
            this.txtTimeZone.TabIndex = 41;
            this.txtTimeZone.Text = "9";
            // 
            // txtLongitude2
            // 
            this.txtLongitude2.Location = new System.Drawing.Point(180, 49);
            this.txtLongitude2.Name = "txtLongitude2";
            this.txtLongitude2.Size = new System.Drawing.Size(34, 19);
            this.txtLongitude2.TabIndex = 40;
            this.txtLongitude2.Text = "0";
            // 
            // txtLatitude2
            // 
            this.txtLatitude2.Location = new System.Drawing.Point(180, 20);
            this.txtLatitude2.Name = "txtLatitude2";
            this.txtLatitude2.Size = new System.Drawing.Size(34, 19);
            this.txtLatitude2.TabIndex = 39;
            this.txtLatitude2.Text = "0";
            // 
            // txtLongitude1
            // 
            this.txtLongitude1.Location = new System.Drawing.Point(131, 49);
            this.txtLongitude1.Name = "txtLongitude1";
            this.txtLongitude1.Size = new System.Drawing.Size(34, 19);
            this.txtLongitude1.TabIndex = 38;
            this.txtLongitude1.Text = "45";
            // 
            // txtLatitude1
            // 
            this.txtLatitude1.Location = new System.Drawing.Point(131, 21);
            this.txtLatitude1.Name = "txtLatitude1";
            this.txtLatitude1.Size = new System.Drawing.Size(34, 19);
            this.txtLatitude1.TabIndex = 37;
            this.txtLatitude1.Text = "45";
            // 
            // txtLongitude0
            // 
            this.txtLongitude0.Location = new System.Drawing.Point(77, 49);
            this.txtLongitude0.Name = "txtLongitude0";
            this.txtLongitude0.Size = new System.Drawing.Size(34, 19);
            this.txtLongitude0.TabIndex = 36;
            this.txtLongitude0.Text = "139";
            // 
            // txtLatitude0
            // 
            this.txtLatitude0.Location = new System.Drawing.Point(77, 21);
            this.txtLatitude0.Name = "txtLatitude0";
            this.txtLatitude0.Size = new System.Drawing.Size(34, 19);
            this.txtLatitude0.TabIndex = 35;
            this.txtLatitude0.Text = "35";
            // 
            // label23
            // 
            this.label23.AutoSize = true;
            this.label23.Location = new System.Drawing.Point(223, 24);
            this.label23.Name = "label23";
            this.label23.Size = new System.Drawing.Size(95, 12);
            this.label23.TabIndex = 27;
            this.label23.Text = "Timezone (hours):";
            // 
            // label24
            // 
            this.label24.AutoSize = true;
            this.label24.Location = new System.Drawing.Point(165, 52);
            this.label24.Name = "label24";
            this.label24.Size = new System.Drawing.Size(17, 12);
            this.label24.TabIndex = 25;
            this.label24.Text = "′";
            // 
            // label25
            // 
            this.label25.AutoSize = true;
            this.label25.Location = new System.Drawing.Point(113, 51);
            this.label25.Name = "label25";
            this.label25.Size = new System.Drawing.Size(17, 12);
            this.label25.TabIndex = 23;
            this.label25.Text = "°";
            // 
            // label26
            // 
            this.label26.AutoSize = true;
            this.label26.Location = new System.Drawing.Point(15, 52);
            this.label26.Name = "label26";
            this.label26.Size = new System.Drawing.Size(56, 12);
            this.label26.TabIndex = 21;
            this.label26.Text = "Longitude:";
            // 
            // label27
            // 
            this.label27.AutoSize = true;
            this.label27.Location = new System.Drawing.Point(165, 24);
            this.label27.Name = "label27";
            this.label27.Size = new System.Drawing.Size(17, 12);
            this.label27.TabIndex = 19;
            this.label27.Text = "′";
            // 
            // label28
            // 
            this.label28.AutoSize = true;
            this.label28.Location = new System.Drawing.Point(113, 23);
            this.label28.Name = "label28";
            this.label28.Size = new System.Drawing.Size(17, 12);
            this.label28.TabIndex = 17;
            this.label28.Text = "°";
            // 
            // label29
            // 
            this.label29.AutoSize = true;
            this.label29.Location = new System.Drawing.Point(15, 24);
            this.label29.Name = "label29";
            this.label29.Size = new System.Drawing.Size(48, 12);
            this.label29.TabIndex = 15;
            this.label29.Text = "Latitude:";
            // 
            // grbMountSettings
            // 
            this.grbMountSettings.Controls.Add(this.btnSubmitGuider);
            this.grbMountSettings.Controls.Add(this.btnSubmitBkLash);
            this.grbMountSettings.Controls.Add(this.cmbMountType);
            this.grbMountSettings.Controls.Add(this.cmbMoterPw);
            this.grbMountSettings.Controls.Add(this.cmbGotoSpd);
            this.grbMountSettings.Controls.Add(this.label11);
            this.grbMountSettings.Controls.Add(this.label10);
            this.grbMountSettings.Controls.Add(this.label12);
            this.grbMountSettings.Controls.Add(this.label9);
            this.grbMountSettings.Controls.Add(this.nudBklshDec);
            this.grbMountSettings.Controls.Add(this.nudBklshRa);
            this.grbMountSettings.Controls.Add(this.nudGuiderDec);
            this.grbMountSettings.Controls.Add(this.nudGuiderRa);
            this.grbMountSettings.Controls.Add(this.btnLedUp);
            this.grbMountSettings.Controls.Add(this.btnLedDown);
            this.grbMountSettings.Controls.Add(this.label8);
            this.grbMountSettings.Controls.Add(this.btnPolarUp);
            this.grbMountSettings.Controls.Add(this.btnPolarDown);
            this.grbMountSettings.Controls.Add(this.lblPolarUpDown);
            this.grbMountSettings.Controls.Add(this.label6);
            this.grbMountSettings.Controls.Add(this.label5);
            this.grbMountSettings.Controls.Add(this.label4);
            this.grbMountSettings.Controls.Add(this.label3);
            this.grbMountSettings.Controls.Add(this.label2);
            this.grbMountSettings.Location = new System.Drawing.Point(12, 12);
            this.grbMountSettings.Name = "grbMountSettings";
            this.grbMountSettings.Size = new System.Drawing.Size(270, 353);
            this.grbMountSettings.TabIndex = 21;
            this.grbMountSettings.TabStop = false;
            this.grbMountSettings.Text = "Mount";
            // 
            // btnSubmitGuider
            // 
            this.btnSubmitGuider.Location = new System.Drawing.Point(194, 41);
            this.btnSubmitGuider.Name = "btnSubmitGuider";
            this.btnSubmitGuider.Size = new System.Drawing.Size(63, 20);
            this.btnSubmitGuider.TabIndex = 44;
            this.btnSubmitGuider.Text = "SUBMIT";
            this.btnSubmitGuider.UseVisualStyleBackColor = true;
            this.btnSubmitGuider.Click += new System.EventHandler(this.btnSubmitGuider_Click);
            // 
            // btnSubmitBkLash
            // 
            this.btnSubmitBkLash.Location = new System.Drawing.Point(194, 95);
            this.btnSubmitBkLash.Name = "btnSubmitBkLash";
            this.btnSubmitBkLash.Size = new System.Drawing.Size(63, 20);
            this.btnSubmitBkLash.TabIndex = 43;
            this.btnSubmitBkLash.Text = "SUBMIT";
            this.btnSubmitBkLash.UseVisualStyleBackColor = true;
            this.btnSubmitBkLash.Click += new System.EventHandler(this.btnSubmitBkLash_Click);
            // 
            // cmbMountType
            // 
            this.cmbMountType.FormattingEnabled = true;
            this.cmbMountType.Items.AddRange(new object[] {
            "Equatorial without Polar Setting",
            "Equatorial with Polar Setting"});
            this.cmbMountType.Location = new System.Drawing.Point(27, 224);
            this.cmbMountType.Name = "cmbMountType";
            this.cmbMountType.Size = new System.Drawing.Size(230, 20);
            this.cmbMountType.TabIndex = 31;
            this.cmbMountType.SelectedIndexChanged += new System.EventHandler(this.cmbMountType_SelectedIndexChanged);
            // 
            // cmbMoterPw
            // 
            this.cmbMoterPw.FormattingEnabled = true;
            this.cmbMoterPw.Items.AddRange(new object[] {
            "1",
            "2",
            "3",
            "4"});
            this.cmbMoterPw.Location = new System.Drawing.Point(130, 170);
            this.cmbMoterPw.Name = "cmbMoterPw";
            this.cmbMoterPw.Size = new System.Drawing.Size(127, 20);
            this.cmbMoterPw.TabIndex = 30;
            this.cmbMoterPw.SelectedIndexChanged += new System.EventHandler(this.cmbMoterPw_SelectedIndexChanged);
            // 
            // cmbGotoSpd
            // 
            this.cmbGotoSpd.FormattingEnabled = true;
            this.cmbGotoSpd.Items.AddRange(new object[] {
            "x100",
            "x200",
            "x400",
            "x700",
            "x1000"});
            this.cmbGotoSpd.Location = new System.Drawing.Point(130, 132);
            this.cmbGotoSpd.Name = "cmbGotoSpd";
            this.cmbGotoSpd.Size = new System.Drawing.Size(127, 20);
            this.cmbGotoSpd.TabIndex = 22;
            this.cmbGotoSpd.SelectedIndexChanged += new System.EventHandler(this.cmbGotoSpd_SelectedIndexChanged);
            // 
            // label11
            // 
            this.label11.AutoSize = true;
            this.label11.Location = new System.Drawing.Point(175, 72);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(28, 12);
            this.label11.TabIndex = 29;
            this.label11.Text = "DEC";
            // 
            // label10
            // 
            this.label10.AutoSize = true;
            this.label10.Location = new System.Drawing.Point(175, 18);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(28, 12);
            this.label10.TabIndex = 25;
            this.label10.Text = "DEC";
            // 
            // label12
            // 
            this.label12.AutoSize = true;
            this.label12.Location = new System.Drawing.Point(89, 72);
            this.label12.Name = "label12";
            this.label12.Size = new System.Drawing.Size(21, 12);
            this.label12.TabIndex = 27;
            this.label12.Text = "RA";
            // 
            // label9
            // 
            this.label9.AutoSize = true;
            this.label9.Location = new System.Drawing.Point(89, 18);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(21, 12);
            this.label9.TabIndex = 23;
            this.label9.Text = "RA";
            // 
            // nudBklshDec
            // 
            this.nudBklshDec.Location = new System.Drawing.Point(209, 70);
            this.nudBklshDec.Name = "nudBklshDec";
            this.nudBklshDec.Size = new System.Drawing.Size(48, 19);
            this.nudBklshDec.TabIndex = 28;
            // 
            // nudBklshRa
            // 
            this.nudBklshRa.Location = new System.Drawing.Point(116, 70);
            this.nudBklshRa.Name = "nudBklshRa";
            this.nudBklshRa.Size = new System.Drawing.Size(48, 19);
            this.nudBklshRa.TabIndex = 26;
            // 
            // nudGuiderDec
            // 
            this.nudGuiderDec.DecimalPlaces = 1;
            this.nudGuiderDec.Increment = new decimal(new int[] {
            1,
            0,
            0,
            65536});
            this.nudGuiderDec.Location = new System.Drawing.Point(209, 16);
            this.nudGuiderDec.Maximum = new decimal(new int[] {
            100,
            0,
            0,
            65536});
            this.nudGuiderDec.Name = "nudGuiderDec";
            this.nudGuiderDec.Size = new System.Drawing.Size(48, 19);
            this.nudGuiderDec.TabIndex = 24;
            // 
            // nudGuiderRa
            // 
            this.nudGuiderRa.DecimalPlaces = 1;
            this.nudGuiderRa.Increment = new decimal(new int[] {
            1,
            0,
            0,
            65536});
            this.nudGuiderRa.Location = new System.Drawing.Point(116, 16);
            this.nudGuiderRa.Maximum = new decimal(new int[] {
            100,
            0,
            0,
            65536});
            this.nudGuiderRa.Name = "nudGuiderRa";
            this.nudGuiderRa.Size = new System.Drawing.Size(48, 19);
            this.nudGuiderRa.TabIndex = 22;
            // 
            // btnLedUp
            // 
            this.btnLedUp.Location = new System.Drawing.Point(170, 271);
            this.btnLedUp.Name = "btnLedUp";
            this.btnLedUp.Size = new System.Drawing.Size(87, 23);
            this.btnLedUp.TabIndex = 20;
            this.btnLedUp.Text = "↑";
            this.btnLedUp.UseVisualStyleBackColor = true;
            this.btnLedUp.Click += new System.EventHandler(this.btnLedUp_Click);
            // 
            // btnLedDown
            // 
            this.btnLedDown.Location = new System.Drawing.Point(77, 271);
            this.btnLedDown.Name = "btnLedDown";
            this.btnLedDown.Size = new System.Drawing.Size(87, 23);
            this.btnLedDown.TabIndex = 19;
            this.btnLedDown.Text = "↓";
            this.btnLedDown.UseVisualStyleBackColor = true;
            this.btnLedDown.Click += new System.EventHandler(this.btnLedDown_Click);
            // 
            // label8
            // 
            this.label8.AutoSize = true;
            this.label8.Location = new System.Drawing.Point(6, 256);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(85, 12);
            this.label8.TabIndex = 18;
            this.label8.Text = "LED Brightness";
            // 
            // btnPolarUp
            // 
            this.btnPolarUp.Location = new System.Drawing.Point(170, 320);
            this.btnPolarUp.Name = "btnPolarUp";
            this.btnPolarUp.Size = new System.Drawing.Size(87, 23);
            this.btnPolarUp.TabIndex = 17;
            this.btnPolarUp.Text = "↑";
            this.btnPolarUp.UseVisualStyleBackColor = true;
            this.btnPolarUp.Click += new System.EventHandler(this.btnPolarUp_Click);
            // 
            // btnPolarDown
            // 
            this.btnPolarDown.Location = new System.Drawing.Point(77, 320);
            this.btnPolarDown.Name = "btnPolarDown";
            this.btnPolarDown.Size = new System.Drawing.Size(87, 23);
            this.btnPolarDown.TabIndex = 16;
            this.btnPolarDown.Text = "↓";
            this.btnPolarDown.UseVisualStyleBackColor = true;
            this.btnPolarDown.Click += new System.EventHandler(this.btnPolarDown_Click);
            // 
            // lblPolarUpDown
            // 
            this.lblPolarUpDown.AutoSize = true;
            this.lblPolarUpDown.Location = new System.Drawing.Point(6, 305);
            this.lblPolarUpDown.Name = "lblPolarUpDown";
            this.lblPolarUpDown.Size = new System.Drawing.Size(154, 12);
            this.lblPolarUpDown.TabIndex = 15;
            this.lblPolarUpDown.Text = "Polar Scope Light Brightness";
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point(6, 209);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(65, 12);
            this.label6.TabIndex = 10;
            this.label6.Text = "Mount Type";
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(6, 173);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(69, 12);
            this.label5.TabIndex = 8;
            this.label5.Text = "Moter Power";
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(6, 135);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(64, 12);
            this.label4.TabIndex = 6;
            this.label4.Text = "Goto Speed";
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(6, 72);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(52, 12);
            this.label3.TabIndex = 3;
            this.label3.Text = "Backlash";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(6, 18);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(66, 12);
            this.label2.TabIndex = 0;
            this.label2.Text = "Auto Guider";
            // 
            // btnWlUpdate
            // 
            this.btnWlUpdate.ForeColor = System.Drawing.SystemColors.ControlText;
            this.btnWlUpdate.Location = new System.Drawing.Point(565, 199);
            this.btnWlUpdate.Name = "btnWlUpdate";
            this.btnWlUpdate.Size = new System.Drawing.Size(90, 26);
            this.btnWlUpdate.TabIndex = 43;
            this.btnWlUpdate.Text = "UPDATE";
            this.btnWlUpdate.UseVisualStyleBackColor = true;
            this.btnWlUpdate.Click += new System.EventHandler(this.btnWlUpdate_Click);
            // 
            // lblUpdate
            // 
            this.lblUpdate.AutoSize = true;
            this.lblUpdate.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblUpdate.Location = new System.Drawing.Point(295, 206);
            this.lblUpdate.Name = "lblUpdate";
            this.lblUpdate.Size = new System.Drawing.Size(264, 12);
            this.lblUpdate.TabIndex = 44;
            this.lblUpdate.Text = "Please update the firmware of the wireless unit →";
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = global::ASCOM.GarriRia.Properties.Resources.ascom_form;
            this.pictureBox1.Location = new System.Drawing.Point(297, 248);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(115, 115);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pictureBox1.TabIndex = 45;
            this.pictureBox1.TabStop = false;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(421, 351);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(221, 12);
            this.label1.TabIndex = 46;
            this.label1.Text = "https://www.orbix.example/ascom_beta_form/";
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point(421, 332);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(73, 12);
            this.label7.TabIndex = 47;
            this.label7.Text = "Defect report";
            // 
            // SetupDialogForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(684, 372);
            this.Controls.Add(this.label7);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.lblUpdate);
            this.Controls.Add(this.btnWlUpdate);
            this.Controls.Add(this.grbMountSettings);
            this.Controls.Add(this.groupBox4);
            this.Controls.Add(this.groupBox6);
            this.Controls.Add(this.groupBox5);
            this.Controls.Add(this.cmdCancel);
            this.Controls.Add(this.label19);
            this.Controls.Add(this.label20);
            this.Controls.Add(this.lblVersion);
            this.Controls.Add(this.label18);
            this.Controls.Add(this.lblFirmeVer);
            this.Controls.Add(this.label15);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.picASCOM);
            this.Controls.Add(this.cmdOK);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Orbix Wireless Unit Driver Setup";
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).EndInit();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.groupBox5.ResumeLayout(false);
            this.groupBox5.PerformLayout();
            this.groupBox6.ResumeLayout(false);
            this.groupBox4.ResumeLayout(false);
            this.groupBox4.PerformLayout();
            this.grbMountSettings.ResumeLayout(false);
            this.grbMountSettings.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudBklshDec)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.nudBklshRa)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.nudGuiderDec)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.nudGuiderRa)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
