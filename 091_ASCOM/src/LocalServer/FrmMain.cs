/*
 * A Windows Forms control panel for a telescope driver. The constructor chooses the UI culture,
 * wires press and release handlers for the jog buttons, and fills the serial port list. User
 * actions are forwarded to the static TelescopeHardware members and to PtlJson protocol calls. The
 * shared connection state lives in SharedResources.SharedSerial and TelescopeHardware. The public
 * display methods format a value and then use Control.Invoke to hand the text to a private setter,
 * so they can be called from any thread while the label is still changed on the thread that owns
 * the form.
 */
using System;
using System.Diagnostics;
using System.Threading;
using System.Globalization;
using System.Windows.Forms;

using ASCOM.Utilities;
using ASCOM.DeviceInterface;

using ASCOM.DalsaBex.Telescope;

namespace ASCOM.LocalServer
{
    public partial class FrmMain : Form
    {

        #region Variables

        /// <summary>
        /// These delegate types are used with Control.Invoke to run a setter on the form's thread.
        /// One takes the text for a label or text box, and the other takes the work-mode combo
        /// index.
        /// </summary>
        delegate void SetTextCallback(string text);
        delegate void SetIntCallback(int val);

        /// <summary>
        /// Dispose releases this container only when disposing is true and the container is not
        /// null.
        /// </summary>
        private System.ComponentModel.IContainer components;

        /// <summary>
        /// This ASCOM helper is used both ways: it formats hours and degrees into HMS and DMS text
        /// for display, and it parses DMS text back when the site is synced.
        /// </summary>
        Util util = new Util();

        /// <summary>
        /// This text is added as the only item when port enumeration returns nothing. It is also
        /// selected, so the combo box does not start with an empty selection.
        /// </summary>
        private const string NO_PORTS_MESSAGE = "No COM ports found";

        #endregion

        #region Constructors
        public FrmMain()
        {
            string _userLocal = CultureInfo.CurrentCulture.Name;
            CultureInfo culture = CultureInfo.CurrentCulture;
            // The matching uses Contains on the culture name. For example, "zh-CN" or "zh-Hans-HK"
            // selects the Chinese resources, while "zh-TW" or "en-US" falls through to the
            // invariant culture. The UI culture has to be set before InitializeComponent, because
            // ApplyResources reads the localized resources for CurrentUICulture.
            if (culture.Name.Contains("zh-CN") || culture.Name.Contains("zh-SG") || culture.Name.Contains("zh-Hans-HK") || culture.Name.Contains("zh-Hans-MO") || culture.Name.Contains("zh-CHS") || culture.Name.Contains("zh-Hans"))
            {//中文简体包含
                Thread.CurrentThread.CurrentUICulture = new CultureInfo("zh-CN");
            }
            else
            {
                // CultureInfo("") is the invariant culture, so the neutral resource set is
                // applied.
                Thread.CurrentThread.CurrentUICulture = new CultureInfo("");
            }
            InitializeComponent();
            // The form starts hidden and is kept out of the taskbar.
            ShowInTaskbar = false;
            this.Visible = false;

            // Manuance button initial
            Button_Up.MouseDown += Button_Up_Click_Enter;
            // MouseDown and MouseUp are used here instead of Click. Pressing a button starts a
            // move with action code 1, and releasing it stops the move with action code 2.
            Button_Up.MouseUp += Button_Up_Click_Release;
            Button_Down.MouseDown += Button_Down_Click_Enter;
            Button_Down.MouseUp += Button_Down_Click_Release;
            Button_Left.MouseDown += Button_Left_Click_Enter;
            Button_Left.MouseUp += Button_Left_Click_Release;
            Button_Right.MouseDown += Button_Right_Click_Enter;
            Button_Right.MouseUp += Button_Right_Click_Release;

            this.BringToFront();

            //Find serial port name
            comboBox_ComPort.Items.Clear();
            // Serial is disposed as soon as its list of port names has been copied into the combo
            // box.
            using (Serial com = new Serial())
            {
                comboBox_ComPort.Items.AddRange(com.AvailableCOMPorts);
            }
            if (comboBox_ComPort.Items.Count == 0)
            {
                comboBox_ComPort.Items.Add(NO_PORTS_MESSAGE);
                comboBox_ComPort.SelectedItem = NO_PORTS_MESSAGE;
            }
            // The Park button is hidden at startup, but its Click handler is still wired by
            // InitializeComponent.
            Button_Park.Hide();
        }

        #endregion

        #region Implementation
        /// <summary>
        /// The handler decides between connecting and disconnecting from SharedSerial.Connected,
        /// not from the button's caption.
        /// </summary>
        private void Button_Connect_Click(object sender, EventArgs e)
        {
            if (!SharedResources.SharedSerial.Connected)
            {
                if (comboBox_ComPort.SelectedItem == null)
                {
                    // With no port selected, an error box is shown and nothing is changed.
                    MessageBox.Show(" 请先选中端口 ", "错误");
                    return;
                }

        
                // The port name is stored before Connected is set to true, so it is already in
                // place when the connection is made.
                TelescopeHardware.comPort = comboBox_ComPort.SelectedItem.ToString();
                TelescopeHardware.Connected = true;
                this.Button_Connect.Text = "Disconnet";
            }
            else
            {
                // The disconnect path clears both the shared serial link and the hardware flag.
                SharedResources.SharedSerial.Connected = false;
                TelescopeHardware.Connected = false;
                this.Button_Connect.Text = "Connet";
            }
        }

        #region "Button Click Event"

        private void ComboBox_TrackSpeed_SelectedIndexChanged(object sender, EventArgs e)
        {
            // The index is cast straight to the ASCOM DriveRates enum: 0 is driveSidereal, 1
            // driveLunar, 2 driveSolar and 3 driveKing. The four combo items must therefore stay
            // in that order.
            TelescopeHardware.TrackingRate = (DriveRates)this.ComboBox_TrackSpeed.SelectedIndex;
        }

        private void CheckBox_Track_On_CheckedChanged(object sender, EventArgs e)
        {
            // This runs on every change of the check state, including changes made through the
            // TrackOnStatus setter, and each one is written to TelescopeHardware.Tracking.
            TelescopeHardware.Tracking = this.CheckBox_Track_On.Checked;
        }

        #endregion

        #region "            TEST FUNCTION                     "
        /// <summary>
        /// Every public updater follows the same pattern. It builds a delegate to a private setter,
        /// and Invoke blocks until that setter has run on the form's thread. Any exception from
        /// Invoke, for example when the form has no handle yet, is caught and that single update is
        /// dropped.
        /// </summary>
        public void ConnectBotton(string value)
        {
            SetTextCallback d = new SetTextCallback(SetConnectBotton);
            string val = value;

            try { this.Invoke(d, new object[] { val }); }
            catch { }
        }

        public void RightAscension(double value)
        {
            SetTextCallback d = new SetTextCallback(SetRaText);

             // Hours are turned into hours, minutes and seconds text. For example, 5.5 becomes 5 h
             // 30 m 0 s.
             string val = util.HoursToHMS(value);        

            try { this.Invoke(d, new object[] { val }); }
            catch { }
        }

        public void Declination(double value)
        {
            SetTextCallback d = new SetTextCallback(SetDecText);


            // Degrees are turned into degrees, minutes and seconds text. For example, -12.5
            // becomes -12 degrees 30 minutes 0 seconds.
            string val = util.DegreesToDMS(value);

            try { this.Invoke(d, new object[] { val }); }
            catch { }
        }

        public void Altitude(double value)
        {
            SetTextCallback d = new SetTextCallback(SetAltitudeText);
            string val = util.DegreesToDMS(value);

            try { this.Invoke(d, new object[] { val }); }
            catch { }
        }

        public void Azimuth(double value)
        {
            SetTextCallback d = new SetTextCallback(SetAzimuthText);

            string val = util.DegreesToDMS(value);

            try { this.Invoke(d, new object[] { val }); }
            catch { }
        }

        public void SiteLongitude(double value)
        {
            SetTextCallback d = new SetTextCallback(SetSiteLongitudeText);
            string val = util.DegreesToDMS(value);

            try { this.Invoke(d, new object[] { val }); }
            catch { }
        }
        public void SiteLatitude(double value)
        {
            SetTextCallback d = new SetTextCallback(SetSiteLatitudeText);

            string val = util.DegreesToDMS(value);

            try { this.Invoke(d, new object[] { val }); }
            catch { }
        }

        public void SiteElevation(double value)
        {
            SetTextCallback d = new SetTextCallback(SetSiteElevationText);
            // This uses the current culture's number format, and Button_SiteSync_Click reads the
            // field back with Double.Parse in the same culture, so the text round-trips.
            string val = value.ToString();

            try { this.Invoke(d, new object[] { val }); }
            catch { }
        }

        public void DeviceName(string value)
        {
            SetTextCallback d = new SetTextCallback(SetDeviceNameText);
            try { this.Invoke(d, new object[] { value }); }
            catch { }
        }

        public void DeviceVersion(string value)
        {
            SetTextCallback d = new SetTextCallback(SetDeviceVersionText);
            try { this.Invoke(d, new object[] { value }); }
            catch { }
        }
        /// <summary>
        /// Setting the index through SetWorkModeInt raises ComboBox_WorkMode_SelectedIndexChanged
        /// when the index actually changes. That handler sends the mode to PtlJson and enables or
        /// disables the guiding and tracking groups.
        /// </summary>
        public void WorkMode(int value)
        {
            SetIntCallback d = new SetIntCallback(SetWorkModeInt);
            try { this.Invoke(d, new object[] { value }); }
            catch { }
        }
        public void CurrentTime(string value)
        {
            SetTextCallback d = new SetTextCallback(SetCurrentTimeText);

            try { this.Invoke(d, new object[] { value }); }
            catch { }
        }
        public void CurrentDate(string value)
        {
            SetTextCallback d = new SetTextCallback(SetCurrentDateText);
            try { this.Invoke(d, new object[] { value }); }
            catch { }
        }
        public void CurrentLST(double value)
        {
            SetTextCallback d = new SetTextCallback(SetCurrentLSTText);

            // Local sidereal time arrives in hours and is shown in the same HMS form as right
            // ascension.
            string val = util.HoursToHMS(value);

            try { this.Invoke(d, new object[] { val }); }
            catch { }
        }
        public void SysVoltage(double value)
        {
            SetTextCallback d = new SetTextCallback(SetVoltageText);

            // For example, 12.3 is shown as "12.3 V".
            string val = value.ToString() + " V";
            try { this.Invoke(d, new object[] { val }); }
            catch { }
        }

        /// <summary>
        /// This swaps the port picker and Connect button for the device labels. Nothing shown here
        /// reverses the swap, and DefaultHide hides only the two device labels.
        /// </summary>
        public void ConnectShowHide()
        {
            label_Device.Show();
            label_dev_type.Show();
            label_comm.Hide();
            comboBox_ComPort.Hide();
            Button_Connect.Hide();
        }

        public void DefaultHide()
        {
            label_Device.Hide();
            label_dev_type.Hide();
        }

        #endregion

        #region "            GET FORM STATUS                     "
        /// <summary>
        /// Setting this property raises CheckedChanged when the value differs, which also writes
        /// TelescopeHardware.Tracking.
        /// </summary>
        public bool TrackOnStatus
        {
            get => CheckBox_Track_On.Checked;
            set => CheckBox_Track_On.Checked = value;
        }

        #endregion

        /// <summary>
        /// The setters below touch controls directly, so they must run on the form's thread. Here
        /// they are only reached through the Invoke wrappers above.
        /// </summary>
        private void SetConnectBotton(string text)
        {
            this.Button_Connect.Text = text;
        }

        private void SetRaText(string text)
        {
            this.label_RA.Text = text;
        }

        private void SetDecText(string text)
        {
            this.label_DEC.Text = text;
        }

        private void SetAltitudeText(string text)
        {
            this.label_ALT.Text = text;
        }

        private void SetAzimuthText(string text)
        {
            this.label_AZM.Text = text;
        }

        private void SetSiteLongitudeText(string text)
        {
            this.textBox_Longitud.Text = text;
        }
        private void SetSiteLatitudeText(string text)
        {
            this.textBox_Latitude.Text = text;
        }
        private void SetSiteElevationText(string text)
        {
            this.textBox_Elevation.Text = text;
        }
        private void SetDeviceNameText(string text)
        {
            this.label_Device.Text = text;
        }
        private void SetDeviceVersionText(string text)
        {
            this.label_FwVersion.Text = text;
        }
        private void SetWorkModeInt(int index)
        {
            // If the index is outside 0 to 1, an ArgumentOutOfRangeException is thrown inside
            // Invoke and is caught by WorkMode. An index of -1 clears the selection.
            this.ComboBox_WorkMode.SelectedIndex = index;
        }
        private void SetCurrentTimeText(string text)
        {
            this.label_TimeCurrent.Text = text;
        }
        private void SetCurrentDateText(string text)
        {
            this.label_DateCurrent.Text = text;
        }
        private void SetCurrentLSTText(string text)
        {
            this.label_Lst.Text = text;
        }
        private void SetVoltageText(string text)
        {
            this.label_volt.Text = text;
        }

        private void ComboBox_WorkMode_SelectedIndexChanged(object sender, EventArgs e)
        {
            int val = ComboBox_WorkMode.SelectedIndex;
            String mode = null;
            // Index 0 sends "AZ" and disables the guiding and tracking groups, and index 1 sends
            // "EQ" and enables them. Any other index, such as -1, leaves both groups as they were
            // and passes a null mode to Potocol_WorkMode.
            switch (val)
            {
                case 0:
                    mode = "AZ";
                    this.groupBox_guiding.Enabled = false;
                    this.groupBox_track.Enabled = false;
                    break;
                case 1:
                    mode = "EQ";
                    this.groupBox_guiding.Enabled = true;
                    this.groupBox_track.Enabled = true;
                    break;
                default:
                    break;
            }
            PtlJson.Potocol_WorkMode(mode);
        }

        private void Button_SiteSync_Click(object sender, EventArgs e)
        {
            try
            {
                // All three fields are parsed before any site value is assigned. A bad entry
                // therefore throws before TelescopeHardware changes, and its message is shown.
                double longitude = util.DMSToDegrees(this.textBox_Longitud.Text);
                double latitude = util.DMSToDegrees(this.textBox_Latitude.Text);
                double height = Double.Parse(this.textBox_Elevation.Text);
                TelescopeHardware.SiteLongitude = longitude;
                TelescopeHardware.SiteLatitude = latitude;
                TelescopeHardware.SiteElevation = height;

            }
            catch (System.Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }
        private void Button_TimeSync_Click(object sender, EventArgs e)
        {
            try
            {
                string time = null;
                string date = null;
                // The epoch DateTime has an unspecified Kind, and the subtraction works on ticks
                // alone. The result is the number of whole seconds from 1970-01-01 to the current
                // UTC time.
                long itimestamp = (long)(DateTime.UtcNow - new DateTime(1970, 1, 1, 0, 0, 0)).TotalSeconds;

                // The date and time returned through the out parameters are kept only in locals.
                // The call is made with the stored latitude, which is then logged.
                PtlJson.Potocol_GetInfor((int)itimestamp, TelescopeHardware.SiteLatitude, out date, out time);
                TelescopeHardware.LogMessage("hardware", "" + TelescopeHardware.SiteLatitude);
            }
            catch (System.Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        private void ComboBox_Guide_Factor_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                // The factor is sent only while the hardware reports that it is connected.
                if (TelescopeHardware.Connected)
                {
                    int oldValue = 0;

                    // Combo indices 0 to 8 are sent as factors 1 to 9. On success, the returned
                    // oldValue is written back as index oldValue - 1. If that changes the index,
                    // this handler runs again and sends that value.
                    if (PtlJson.Potocol_GuideFactor(ComboBox_Guide_Factor.SelectedIndex + 1, out oldValue))
                    {
                        this.ComboBox_Guide_Factor.SelectedIndex = (oldValue - 1);
                    }
                }

            }
            catch (System.Exception ex)
            {
                MessageBox.Show(ex.Message);
                // The exception ends here after the message box and does not leave the event handler.
            }
        }

        private void Button_Up_Click_Enter(object sender, MouseEventArgs e)
        {
            // The speed is the combo index plus one, so items 0 to 8 map to speeds 1 to 9, and no
            // selection (-1) gives 0. The direction codes are 1 for up, 2 for down, 3 for left and
            // 4 for right, with action 1 on press and 2 on release.
            int val = this.comboBox_Manuanle_Speed.SelectedIndex + 1;
            PtlJson.Potocol_ManualKey(1, val, 1);
        }

        private void Button_Up_Click_Release(object sender, MouseEventArgs e)
        {
            // Release repeats the same direction and speed with action 2. If the speed combo
            // changes while the button is held, the release carries the new speed.
            int val = this.comboBox_Manuanle_Speed.SelectedIndex + 1;
            PtlJson.Potocol_ManualKey(1, val, 2);
        }
        private void Button_Down_Click_Enter(object sender, MouseEventArgs e)
        {
            int val = this.comboBox_Manuanle_Speed.SelectedIndex + 1;
            PtlJson.Potocol_ManualKey(2, val, 1);
        }
        private void Button_Down_Click_Release(object sender, MouseEventArgs e)
        {
            int val = this.comboBox_Manuanle_Speed.SelectedIndex + 1;
            PtlJson.Potocol_ManualKey(2, val, 2);
        }
        private void Button_Left_Click_Enter(object sender, MouseEventArgs e)
        {
            int val = this.comboBox_Manuanle_Speed.SelectedIndex + 1;
            PtlJson.Potocol_ManualKey(3, val, 1);
        }
        private void Button_Left_Click_Release(object sender, MouseEventArgs e)
        {
            int val = this.comboBox_Manuanle_Speed.SelectedIndex + 1;
            PtlJson.Potocol_ManualKey(3, val, 2);
        }
        private void Button_Right_Click_Enter(object sender, MouseEventArgs e)
        {
            int val = this.comboBox_Manuanle_Speed.SelectedIndex + 1;
            PtlJson.Potocol_ManualKey(4, val, 1);
        }
        private void Button_Right_Click_Release(object sender, MouseEventArgs e)
        {
            int val = this.comboBox_Manuanle_Speed.SelectedIndex + 1;
            PtlJson.Potocol_ManualKey(4, val, 2);
        }

        private void Button_Park_Click(object sender, EventArgs e)
        {
            // Park and FindHome are forwarded without checking whether the hardware is connected.
            TelescopeHardware.Park();
        }

        private void Button_Home_Click(object sender, EventArgs e)
        {
            TelescopeHardware.FindHome();
        }

        private void pictureBox1_Click(object sender, EventArgs e)
        {
            string targetURL = "https://www.telescope-vendor.example";
            // Passing a link string to Process.Start relies on the shell to open it in the default
            // browser.
            Process.Start(targetURL);    
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // Only the designer component container is released here; the controls are disposed by
            // the base Form.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmMain));
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.tableLayoutPanel8 = new System.Windows.Forms.TableLayoutPanel();
            this.label_comm = new System.Windows.Forms.Label();
            this.label_Device = new System.Windows.Forms.Label();
            this.label_dev_type = new System.Windows.Forms.Label();
            this.comboBox_ComPort = new System.Windows.Forms.ComboBox();
            this.Button_Connect = new System.Windows.Forms.Button();
            this.picASCOM = new System.Windows.Forms.PictureBox();
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.tableLayoutPanel6 = new System.Windows.Forms.TableLayoutPanel();
            this.label6 = new System.Windows.Forms.Label();
            this.Button_SiteSync = new System.Windows.Forms.Button();
            this.textBox_Longitud = new System.Windows.Forms.TextBox();
            this.label8 = new System.Windows.Forms.Label();
            this.textBox_Elevation = new System.Windows.Forms.TextBox();
            this.textBox_Latitude = new System.Windows.Forms.TextBox();
            this.label9 = new System.Windows.Forms.Label();
            this.button1 = new System.Windows.Forms.Button();
            this.groupBox4 = new System.Windows.Forms.GroupBox();
            this.tableLayoutPanel7 = new System.Windows.Forms.TableLayoutPanel();
            this.label4 = new System.Windows.Forms.Label();
            this.label_volt = new System.Windows.Forms.Label();
            this.groupBox5 = new System.Windows.Forms.GroupBox();
            this.tableLayoutPanel5 = new System.Windows.Forms.TableLayoutPanel();
            this.label10 = new System.Windows.Forms.Label();
            this.Button_TimeSync = new System.Windows.Forms.Button();
            this.label12 = new System.Windows.Forms.Label();
            this.label_TimeCurrent = new System.Windows.Forms.Label();
            this.label_DateCurrent = new System.Windows.Forms.Label();
            this.groupBox_track = new System.Windows.Forms.GroupBox();
            this.tableLayoutPanel4 = new System.Windows.Forms.TableLayoutPanel();
            this.CheckBox_Track_On = new System.Windows.Forms.CheckBox();
            this.label11 = new System.Windows.Forms.Label();
            this.ComboBox_TrackSpeed = new System.Windows.Forms.ComboBox();
            this.groupBox7 = new System.Windows.Forms.GroupBox();
            this.tableLayoutPanel11 = new System.Windows.Forms.TableLayoutPanel();
            this.Button_Up = new System.Windows.Forms.Button();
            this.comboBox_Manuanle_Speed = new System.Windows.Forms.ComboBox();
            this.Button_Park = new System.Windows.Forms.Button();
            this.Button_Down = new System.Windows.Forms.Button();
            this.Button_Home = new System.Windows.Forms.Button();
            this.Button_Left = new System.Windows.Forms.Button();
            this.Button_Right = new System.Windows.Forms.Button();
            this.button3 = new System.Windows.Forms.Button();
            this.groupBox_guiding = new System.Windows.Forms.GroupBox();
            this.tableLayoutPanel3 = new System.Windows.Forms.TableLayoutPanel();
            this.label13 = new System.Windows.Forms.Label();
            this.ComboBox_Guide_Factor = new System.Windows.Forms.ComboBox();
            this.groupBox9 = new System.Windows.Forms.GroupBox();
            this.tableLayoutPanel9 = new System.Windows.Forms.TableLayoutPanel();
            this.label16 = new System.Windows.Forms.Label();
            this.label_FwVersion = new System.Windows.Forms.Label();
            this.label15 = new System.Windows.Forms.Label();
            this.ComboBox_WorkMode = new System.Windows.Forms.ComboBox();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.label1 = new System.Windows.Forms.Label();
            this.label_Lst = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.label_RA = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.label_DEC = new System.Windows.Forms.Label();
            this.label7 = new System.Windows.Forms.Label();
            this.label_AZM = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.label_ALT = new System.Windows.Forms.Label();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.tableLayoutPanel10 = new System.Windows.Forms.TableLayoutPanel();
            this.pictureBox2 = new System.Windows.Forms.PictureBox();
            this.panel1 = new System.Windows.Forms.Panel();
            this.pageSetupDialog1 = new System.Windows.Forms.PageSetupDialog();
            this.groupBox1.SuspendLayout();
            this.tableLayoutPanel8.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).BeginInit();
            this.groupBox3.SuspendLayout();
            this.tableLayoutPanel6.SuspendLayout();
            this.groupBox4.SuspendLayout();
            this.tableLayoutPanel7.SuspendLayout();
            this.groupBox5.SuspendLayout();
            this.tableLayoutPanel5.SuspendLayout();
            this.groupBox_track.SuspendLayout();
            this.tableLayoutPanel4.SuspendLayout();
            this.groupBox7.SuspendLayout();
            this.tableLayoutPanel11.SuspendLayout();
            this.groupBox_guiding.SuspendLayout();
            this.tableLayoutPanel3.SuspendLayout();
            this.groupBox9.SuspendLayout();
            this.tableLayoutPanel9.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.groupBox2.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            this.tableLayoutPanel10.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).BeginInit();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.tableLayoutPanel8);
            resources.ApplyResources(this.groupBox1, "groupBox1");
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.TabStop = false;
            // 
            // tableLayoutPanel8
            // 
            resources.ApplyResources(this.tableLayoutPanel8, "tableLayoutPanel8");
            this.tableLayoutPanel8.Controls.Add(this.label_comm, 0, 0);
            this.tableLayoutPanel8.Controls.Add(this.label_Device, 1, 1);
            this.tableLayoutPanel8.Controls.Add(this.label_dev_type, 0, 1);
            this.tableLayoutPanel8.Controls.Add(this.comboBox_ComPort, 1, 0);
            this.tableLayoutPanel8.Controls.Add(this.Button_Connect, 2, 0);
            this.tableLayoutPanel8.Name = "tableLayoutPanel8";
            // 
            // label_comm
            // 
            resources.ApplyResources(this.label_comm, "label_comm");
            this.label_comm.Name = "label_comm";
            // 
            // label_Device
            // 
            resources.ApplyResources(this.label_Device, "label_Device");
            this.tableLayoutPanel8.SetColumnSpan(this.label_Device, 2);
            this.label_Device.Name = "label_Device";
            // 
            // label_dev_type
            // 
            resources.ApplyResources(this.label_dev_type, "label_dev_type");
            this.label_dev_type.Name = "label_dev_type";
            // 
            // comboBox_ComPort
            // 
            resources.ApplyResources(this.comboBox_ComPort, "comboBox_ComPort");
            this.comboBox_ComPort.FormattingEnabled = true;
            this.comboBox_ComPort.Name = "comboBox_ComPort";
            // 
            // Button_Connect
            // 
            resources.ApplyResources(this.Button_Connect, "Button_Connect");
            this.Button_Connect.Name = "Button_Connect";
            this.tableLayoutPanel8.SetRowSpan(this.Button_Connect, 2);
            this.Button_Connect.UseVisualStyleBackColor = true;
            this.Button_Connect.Click += new System.EventHandler(this.Button_Connect_Click);
            // 
            // picASCOM
            // 
            resources.ApplyResources(this.picASCOM, "picASCOM");
            this.picASCOM.Cursor = System.Windows.Forms.Cursors.Hand;
            this.picASCOM.Name = "picASCOM";
            this.picASCOM.TabStop = false;
            // 
            // groupBox3
            // 
            this.groupBox3.Controls.Add(this.tableLayoutPanel6);
            this.groupBox3.Controls.Add(this.button1);
            resources.ApplyResources(this.groupBox3, "groupBox3");
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.TabStop = false;
            // 
            // tableLayoutPanel6
            // 
            resources.ApplyResources(this.tableLayoutPanel6, "tableLayoutPanel6");
            this.tableLayoutPanel6.Controls.Add(this.label6, 0, 0);
            this.tableLayoutPanel6.Controls.Add(this.Button_SiteSync, 0, 3);
            this.tableLayoutPanel6.Controls.Add(this.textBox_Longitud, 1, 0);
            this.tableLayoutPanel6.Controls.Add(this.label8, 0, 1);
            this.tableLayoutPanel6.Controls.Add(this.textBox_Elevation, 1, 2);
            this.tableLayoutPanel6.Controls.Add(this.textBox_Latitude, 1, 1);
            this.tableLayoutPanel6.Controls.Add(this.label9, 0, 2);
            this.tableLayoutPanel6.Name = "tableLayoutPanel6";
            // 
            // label6
            // 
            resources.ApplyResources(this.label6, "label6");
            this.label6.Name = "label6";
            // 
            // Button_SiteSync
            // 
            this.tableLayoutPanel6.SetColumnSpan(this.Button_SiteSync, 2);
            resources.ApplyResources(this.Button_SiteSync, "Button_SiteSync");
            this.Button_SiteSync.Name = "Button_SiteSync";
            this.Button_SiteSync.UseVisualStyleBackColor = true;
            this.Button_SiteSync.Click += new System.EventHandler(this.Button_SiteSync_Click);
            // 
            // textBox_Longitud
            // 
            resources.ApplyResources(this.textBox_Longitud, "textBox_Longitud");
            this.textBox_Longitud.Name = "textBox_Longitud";
            // 
            // label8
            // 
            resources.ApplyResources(this.label8, "label8");
            this.label8.Name = "label8";
            // 
            // textBox_Elevation
            // 
            resources.ApplyResources(this.textBox_Elevation, "textBox_Elevation");
            this.textBox_Elevation.Name = "textBox_Elevation";
            // 
            // textBox_Latitude
            // 
            resources.ApplyResources(this.textBox_Latitude, "textBox_Latitude");
            this.textBox_Latitude.Name = "textBox_Latitude";
            // 
            // label9
            // 
            resources.ApplyResources(this.label9, "label9");
            this.label9.Name = "label9";
            // 
            // button1
            // 
            resources.ApplyResources(this.button1, "button1");
            this.button1.Name = "button1";
            this.button1.UseVisualStyleBackColor = true;
            // 
            // groupBox4
            // 
            this.groupBox4.Controls.Add(this.tableLayoutPanel7);
            resources.ApplyResources(this.groupBox4, "groupBox4");
            this.groupBox4.Name = "groupBox4";
            this.groupBox4.TabStop = false;
            // 
            // tableLayoutPanel7
            // 
            resources.ApplyResources(this.tableLayoutPanel7, "tableLayoutPanel7");
            this.tableLayoutPanel7.Controls.Add(this.label4, 0, 0);
            this.tableLayoutPanel7.Controls.Add(this.label_volt, 1, 0);
            this.tableLayoutPanel7.Name = "tableLayoutPanel7";
            // 
            // label4
            // 
            resources.ApplyResources(this.label4, "label4");
            this.label4.Name = "label4";
            // 
            // label_volt
            // 
            resources.ApplyResources(this.label_volt, "label_volt");
            this.label_volt.Name = "label_volt";
            // 
            // groupBox5
            // 
            this.groupBox5.Controls.Add(this.tableLayoutPanel5);
            resources.ApplyResources(this.groupBox5, "groupBox5");
            this.groupBox5.Name = "groupBox5";
            this.groupBox5.TabStop = false;
            // 
            // tableLayoutPanel5
            // 
            resources.ApplyResources(this.tableLayoutPanel5, "tableLayoutPanel5");
            this.tableLayoutPanel5.Controls.Add(this.label10, 0, 0);
            this.tableLayoutPanel5.Controls.Add(this.Button_TimeSync, 0, 2);
            this.tableLayoutPanel5.Controls.Add(this.label12, 0, 1);
            this.tableLayoutPanel5.Controls.Add(this.label_TimeCurrent, 1, 1);
            this.tableLayoutPanel5.Controls.Add(this.label_DateCurrent, 1, 0);
            this.tableLayoutPanel5.Name = "tableLayoutPanel5";
            // 
            // label10
            // 
            resources.ApplyResources(this.label10, "label10");
            this.label10.Name = "label10";
            // 
            // Button_TimeSync
            // 
            this.tableLayoutPanel5.SetColumnSpan(this.Button_TimeSync, 2);
            resources.ApplyResources(this.Button_TimeSync, "Button_TimeSync");
            this.Button_TimeSync.Name = "Button_TimeSync";
            this.Button_TimeSync.UseVisualStyleBackColor = true;
            this.Button_TimeSync.Click += new System.EventHandler(this.Button_TimeSync_Click);
            // 
            // label12
            // 
            resources.ApplyResources(this.label12, "label12");
            this.label12.Name = "label12";
            // 
            // label_TimeCurrent
            // 
            resources.ApplyResources(this.label_TimeCurrent, "label_TimeCurrent");
            this.label_TimeCurrent.Name = "label_TimeCurrent";
            // 
            // label_DateCurrent
            // 
            resources.ApplyResources(this.label_DateCurrent, "label_DateCurrent");
            this.label_DateCurrent.Name = "label_DateCurrent";
            // 
            // groupBox_track
            // 
            this.groupBox_track.Controls.Add(this.tableLayoutPanel4);
            resources.ApplyResources(this.groupBox_track, "groupBox_track");
            this.groupBox_track.Name = "groupBox_track";
            this.groupBox_track.TabStop = false;
            // 
            // tableLayoutPanel4
            // 
            resources.ApplyResources(this.tableLayoutPanel4, "tableLayoutPanel4");
            this.tableLayoutPanel4.Controls.Add(this.CheckBox_Track_On, 0, 1);
            this.tableLayoutPanel4.Controls.Add(this.label11, 0, 0);
            this.tableLayoutPanel4.Controls.Add(this.ComboBox_TrackSpeed, 1, 0);
            this.tableLayoutPanel4.Name = "tableLayoutPanel4";
            // 
            // CheckBox_Track_On
            // 
            resources.ApplyResources(this.CheckBox_Track_On, "CheckBox_Track_On");
            this.CheckBox_Track_On.Name = "CheckBox_Track_On";
            this.CheckBox_Track_On.UseVisualStyleBackColor = true;
            this.CheckBox_Track_On.CheckedChanged += new System.EventHandler(this.CheckBox_Track_On_CheckedChanged);
            // 
            // label11
            // 
            resources.ApplyResources(this.label11, "label11");
            this.label11.Name = "label11";
            // 
            // ComboBox_TrackSpeed
            // 
            resources.ApplyResources(this.ComboBox_TrackSpeed, "ComboBox_TrackSpeed");
            this.ComboBox_TrackSpeed.FormattingEnabled = true;
            this.ComboBox_TrackSpeed.Items.AddRange(new object[] {
            resources.GetString("ComboBox_TrackSpeed.Items"),
            resources.GetString("ComboBox_TrackSpeed.Items1"),
            resources.GetString("ComboBox_TrackSpeed.Items2"),
            resources.GetString("ComboBox_TrackSpeed.Items3")});
            this.ComboBox_TrackSpeed.Name = "ComboBox_TrackSpeed";
            this.ComboBox_TrackSpeed.SelectedIndexChanged += new System.EventHandler(this.ComboBox_TrackSpeed_SelectedIndexChanged);
            // 
            // groupBox7
            // 
            this.groupBox7.Controls.Add(this.tableLayoutPanel11);
            this.groupBox7.Controls.Add(this.button3);
            resources.ApplyResources(this.groupBox7, "groupBox7");
            this.groupBox7.Name = "groupBox7";
            this.tableLayoutPanel10.SetRowSpan(this.groupBox7, 2);
            this.groupBox7.TabStop = false;
            // 
            // tableLayoutPanel11
            // 
            resources.ApplyResources(this.tableLayoutPanel11, "tableLayoutPanel11");
            this.tableLayoutPanel11.Controls.Add(this.Button_Up, 1, 1);
            this.tableLayoutPanel11.Controls.Add(this.comboBox_Manuanle_Speed, 3, 0);
            this.tableLayoutPanel11.Controls.Add(this.Button_Park, 3, 5);
            this.tableLayoutPanel11.Controls.Add(this.Button_Down, 1, 3);
            this.tableLayoutPanel11.Controls.Add(this.Button_Home, 3, 4);
            this.tableLayoutPanel11.Controls.Add(this.Button_Left, 0, 2);
            this.tableLayoutPanel11.Controls.Add(this.Button_Right, 2, 2);
            this.tableLayoutPanel11.Name = "tableLayoutPanel11";
            // 
            // Button_Up
            // 
            resources.ApplyResources(this.Button_Up, "Button_Up");
            this.Button_Up.Name = "Button_Up";
            this.Button_Up.UseVisualStyleBackColor = true;
            // 
            // comboBox_Manuanle_Speed
            // 
            resources.ApplyResources(this.comboBox_Manuanle_Speed, "comboBox_Manuanle_Speed");
            this.comboBox_Manuanle_Speed.FormattingEnabled = true;
            this.comboBox_Manuanle_Speed.Items.AddRange(new object[] {
            resources.GetString("comboBox_Manuanle_Speed.Items"),
            resources.GetString("comboBox_Manuanle_Speed.Items1"),
            resources.GetString("comboBox_Manuanle_Speed.Items2"),
            resources.GetString("comboBox_Manuanle_Speed.Items3"),
            resources.GetString("comboBox_Manuanle_Speed.Items4"),
            resources.GetString("comboBox_Manuanle_Speed.Items5"),
            resources.GetString("comboBox_Manuanle_Speed.Items6"),
            resources.GetString("comboBox_Manuanle_Speed.Items7"),
            resources.GetString("comboBox_Manuanle_Speed.Items8")});
            this.comboBox_Manuanle_Speed.Name = "comboBox_Manuanle_Speed";
            // 
            // Button_Park
            // 
            resources.ApplyResources(this.Button_Park, "Button_Park");
            this.Button_Park.Name = "Button_Park";
            this.Button_Park.UseVisualStyleBackColor = true;
            this.Button_Park.Click += new System.EventHandler(this.Button_Park_Click);
            // 
            // Button_Down
            // 
            resources.ApplyResources(this.Button_Down, "Button_Down");
            this.Button_Down.Name = "Button_Down";
            this.Button_Down.UseVisualStyleBackColor = true;
            // 
            // Button_Home
            // 
            resources.ApplyResources(this.Button_Home, "Button_Home");
            this.Button_Home.Name = "Button_Home";
            this.Button_Home.UseVisualStyleBackColor = true;
            this.Button_Home.Click += new System.EventHandler(this.Button_Home_Click);
            // 
            // Button_Left
            // 
            resources.ApplyResources(this.Button_Left, "Button_Left");
            this.Button_Left.Name = "Button_Left";
            this.Button_Left.UseVisualStyleBackColor = true;
            // 
            // Button_Right
            // 
            resources.ApplyResources(this.Button_Right, "Button_Right");
            this.Button_Right.Name = "Button_Right";
            this.Button_Right.UseVisualStyleBackColor = true;
            // 
            // button3
            // 
            resources.ApplyResources(this.button3, "button3");
            this.button3.Name = "button3";
            this.button3.UseVisualStyleBackColor = true;
            // 
            // groupBox_guiding
            // 
            this.groupBox_guiding.Controls.Add(this.tableLayoutPanel3);
            resources.ApplyResources(this.groupBox_guiding, "groupBox_guiding");
            this.groupBox_guiding.Name = "groupBox_guiding";
            this.groupBox_guiding.TabStop = false;
            // 
            // tableLayoutPanel3
            // 
            resources.ApplyResources(this.tableLayoutPanel3, "tableLayoutPanel3");
            this.tableLayoutPanel3.Controls.Add(this.label13, 0, 0);
            this.tableLayoutPanel3.Controls.Add(this.ComboBox_Guide_Factor, 1, 0);
            this.tableLayoutPanel3.Name = "tableLayoutPanel3";
            // 
            // label13
            // 
            resources.ApplyResources(this.label13, "label13");
            this.label13.Name = "label13";
            // 
            // ComboBox_Guide_Factor
            // 
            resources.ApplyResources(this.ComboBox_Guide_Factor, "ComboBox_Guide_Factor");
            this.ComboBox_Guide_Factor.FormattingEnabled = true;
            this.ComboBox_Guide_Factor.Items.AddRange(new object[] {
            resources.GetString("ComboBox_Guide_Factor.Items"),
            resources.GetString("ComboBox_Guide_Factor.Items1"),
            resources.GetString("ComboBox_Guide_Factor.Items2"),
            resources.GetString("ComboBox_Guide_Factor.Items3"),
            resources.GetString("ComboBox_Guide_Factor.Items4"),
            resources.GetString("ComboBox_Guide_Factor.Items5"),
            resources.GetString("ComboBox_Guide_Factor.Items6"),
            resources.GetString("ComboBox_Guide_Factor.Items7"),
            resources.GetString("ComboBox_Guide_Factor.Items8")});
            this.ComboBox_Guide_Factor.Name = "ComboBox_Guide_Factor";
            this.ComboBox_Guide_Factor.SelectedIndexChanged += new System.EventHandler(this.ComboBox_Guide_Factor_SelectedIndexChanged);
            // 
            // groupBox9
            // 
            this.groupBox9.Controls.Add(this.tableLayoutPanel9);
            resources.ApplyResources(this.groupBox9, "groupBox9");
            this.groupBox9.Name = "groupBox9";
            this.groupBox9.TabStop = false;
            // 
            // tableLayoutPanel9
            // 
            resources.ApplyResources(this.tableLayoutPanel9, "tableLayoutPanel9");
            this.tableLayoutPanel9.Controls.Add(this.label16, 0, 1);
            this.tableLayoutPanel9.Controls.Add(this.label_FwVersion, 1, 1);
            this.tableLayoutPanel9.Controls.Add(this.label15, 0, 0);
            this.tableLayoutPanel9.Controls.Add(this.ComboBox_WorkMode, 1, 0);
            this.tableLayoutPanel9.Name = "tableLayoutPanel9";
            // 
            // label16
            // 
            resources.ApplyResources(this.label16, "label16");
            this.label16.Name = "label16";
            // 
            // label_FwVersion
            // 
            resources.ApplyResources(this.label_FwVersion, "label_FwVersion");
            this.label_FwVersion.Name = "label_FwVersion";
            // 
            // label15
            // 
            resources.ApplyResources(this.label15, "label15");
            this.label15.Name = "label15";
            // 
            // ComboBox_WorkMode
            // 
            resources.ApplyResources(this.ComboBox_WorkMode, "ComboBox_WorkMode");
            this.ComboBox_WorkMode.FormattingEnabled = true;
            this.ComboBox_WorkMode.Items.AddRange(new object[] {
            resources.GetString("ComboBox_WorkMode.Items"),
            resources.GetString("ComboBox_WorkMode.Items1")});
            this.ComboBox_WorkMode.Name = "ComboBox_WorkMode";
            this.ComboBox_WorkMode.SelectedIndexChanged += new System.EventHandler(this.ComboBox_WorkMode_SelectedIndexChanged);
            // 
            // pictureBox1
            // 
            this.pictureBox1.Cursor = System.Windows.Forms.Cursors.Hand;
            resources.ApplyResources(this.pictureBox1, "pictureBox1");
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.TabStop = false;
            this.pictureBox1.Click += new System.EventHandler(this.pictureBox1_Click);
            // 
            // label1
            // 
            resources.ApplyResources(this.label1, "label1");
            this.label1.Name = "label1";
            // 
            // label_Lst
            // 
            resources.ApplyResources(this.label_Lst, "label_Lst");
            this.label_Lst.Name = "label_Lst";
            // 
            // label3
            // 
            resources.ApplyResources(this.label3, "label3");
            this.label3.Name = "label3";
            // 
            // label_RA
            // 
            resources.ApplyResources(this.label_RA, "label_RA");
            this.label_RA.Name = "label_RA";
            // 
            // label5
            // 
            resources.ApplyResources(this.label5, "label5");
            this.label5.Name = "label5";
            // 
            // label_DEC
            // 
            resources.ApplyResources(this.label_DEC, "label_DEC");
            this.label_DEC.Name = "label_DEC";
            // 
            // label7
            // 
            resources.ApplyResources(this.label7, "label7");
            this.label7.Name = "label7";
            // 
            // label_AZM
            // 
            resources.ApplyResources(this.label_AZM, "label_AZM");
            this.label_AZM.Name = "label_AZM";
            // 
            // label2
            // 
            resources.ApplyResources(this.label2, "label2");
            this.label2.Name = "label2";
            // 
            // label_ALT
            // 
            resources.ApplyResources(this.label_ALT, "label_ALT");
            this.label_ALT.Name = "label_ALT";
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.tableLayoutPanel1);
            resources.ApplyResources(this.groupBox2, "groupBox2");
            this.groupBox2.Name = "groupBox2";
            this.tableLayoutPanel10.SetRowSpan(this.groupBox2, 2);
            this.groupBox2.TabStop = false;
            // 
            // tableLayoutPanel1
            // 
            resources.ApplyResources(this.tableLayoutPanel1, "tableLayoutPanel1");
            this.tableLayoutPanel1.Controls.Add(this.label_ALT, 1, 4);
            this.tableLayoutPanel1.Controls.Add(this.label1, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this.label_AZM, 1, 3);
            this.tableLayoutPanel1.Controls.Add(this.label2, 0, 4);
            this.tableLayoutPanel1.Controls.Add(this.label_DEC, 1, 2);
            this.tableLayoutPanel1.Controls.Add(this.label_RA, 1, 1);
            this.tableLayoutPanel1.Controls.Add(this.label_Lst, 1, 0);
            this.tableLayoutPanel1.Controls.Add(this.label7, 0, 3);
            this.tableLayoutPanel1.Controls.Add(this.label3, 0, 1);
            this.tableLayoutPanel1.Controls.Add(this.label5, 0, 2);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            // 
            // tableLayoutPanel10
            // 
            resources.ApplyResources(this.tableLayoutPanel10, "tableLayoutPanel10");
            this.tableLayoutPanel10.Controls.Add(this.pictureBox2, 0, 6);
            this.tableLayoutPanel10.Controls.Add(this.panel1, 0, 0);
            this.tableLayoutPanel10.Controls.Add(this.groupBox5, 0, 2);
            this.tableLayoutPanel10.Controls.Add(this.groupBox1, 2, 0);
            this.tableLayoutPanel10.Controls.Add(this.groupBox_track, 0, 5);
            this.tableLayoutPanel10.Controls.Add(this.groupBox3, 0, 3);
            this.tableLayoutPanel10.Controls.Add(this.groupBox9, 2, 1);
            this.tableLayoutPanel10.Controls.Add(this.groupBox2, 2, 2);
            this.tableLayoutPanel10.Controls.Add(this.groupBox4, 2, 4);
            this.tableLayoutPanel10.Controls.Add(this.groupBox7, 2, 5);
            this.tableLayoutPanel10.Controls.Add(this.groupBox_guiding, 0, 4);
            this.tableLayoutPanel10.Name = "tableLayoutPanel10";
            // 
            // pictureBox2
            // 
            this.pictureBox2.Cursor = System.Windows.Forms.Cursors.Hand;
            resources.ApplyResources(this.pictureBox2, "pictureBox2");
            this.pictureBox2.Name = "pictureBox2";
            this.pictureBox2.TabStop = false;
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.pictureBox1);
            resources.ApplyResources(this.panel1, "panel1");
            this.panel1.Name = "panel1";
            this.tableLayoutPanel10.SetRowSpan(this.panel1, 2);
            // 
            // FrmMain
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.tableLayoutPanel10);
            this.Controls.Add(this.picASCOM);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.Name = "FrmMain";
            this.groupBox1.ResumeLayout(false);
            this.tableLayoutPanel8.ResumeLayout(false);
            this.tableLayoutPanel8.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).EndInit();
            this.groupBox3.ResumeLayout(false);
            this.tableLayoutPanel6.ResumeLayout(false);
            this.tableLayoutPanel6.PerformLayout();
            this.groupBox4.ResumeLayout(false);
            this.tableLayoutPanel7.ResumeLayout(false);
            this.tableLayoutPanel7.PerformLayout();
            this.groupBox5.ResumeLayout(false);
            this.tableLayoutPanel5.ResumeLayout(false);
            this.tableLayoutPanel5.PerformLayout();
            this.groupBox_track.ResumeLayout(false);
            this.tableLayoutPanel4.ResumeLayout(false);
            this.tableLayoutPanel4.PerformLayout();
            this.groupBox7.ResumeLayout(false);
            this.tableLayoutPanel11.ResumeLayout(false);
            this.groupBox_guiding.ResumeLayout(false);
            this.tableLayoutPanel3.ResumeLayout(false);
            this.tableLayoutPanel3.PerformLayout();
            this.groupBox9.ResumeLayout(false);
            this.tableLayoutPanel9.ResumeLayout(false);
            this.tableLayoutPanel9.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.groupBox2.ResumeLayout(false);
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            this.tableLayoutPanel10.ResumeLayout(false);
            this.tableLayoutPanel10.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).EndInit();
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
        /// <summary>
        /// These controls are created and laid out by InitializeComponent, and the handlers above
        /// reach them by these field names.
        /// </summary>
        private GroupBox groupBox1;
        private PictureBox picASCOM;
        private ComboBox comboBox_ComPort;
        private Label label_comm;
        private Label label_dev_type;
        private Label label_Device;
        private GroupBox groupBox3;
        private Label label6;
        private GroupBox groupBox4;
        private Label label_volt;
        private Label label4;
        private Button Button_SiteSync;
        private Button button1;
        private TextBox textBox_Elevation;
        private TextBox textBox_Latitude;
        private TextBox textBox_Longitud;
        private Label label9;
        private Label label8;
        private GroupBox groupBox5;
        private Button Button_TimeSync;
        private Label label_TimeCurrent;
        private Label label_DateCurrent;
        private Label label12;
        private Label label10;
        private GroupBox groupBox_track;
        private CheckBox CheckBox_Track_On;
        private Label label11;
        private ComboBox ComboBox_TrackSpeed;
        private GroupBox groupBox7;
        private GroupBox groupBox_guiding;
        private Label label13;
        private ComboBox ComboBox_Guide_Factor;
        private ComboBox comboBox_Manuanle_Speed;
        private Button Button_Up;
        private Button button3;
        private Button Button_Right;
        private Button Button_Left;
        private Button Button_Down;
        private Button Button_Park;
        private Button Button_Home;
        private GroupBox groupBox9;
        private Label label_FwVersion;
        private Label label16;
        private Label label15;
        private ComboBox ComboBox_WorkMode;
        private PictureBox pictureBox1;
        private Label label1;
        private Label label_Lst;
        private Label label3;
        private Label label_RA;
        private Label label5;
        private Label label_DEC;
        private Label label7;
        private Label label_AZM;
        private Label label2;
        private Label label_ALT;
        private GroupBox groupBox2;
        private Button Button_Connect;
        private TableLayoutPanel tableLayoutPanel1;
        private TableLayoutPanel tableLayoutPanel3;
        private TableLayoutPanel tableLayoutPanel4;
        private TableLayoutPanel tableLayoutPanel5;
        private TableLayoutPanel tableLayoutPanel6;
        private TableLayoutPanel tableLayoutPanel8;
        private TableLayoutPanel tableLayoutPanel7;
        private TableLayoutPanel tableLayoutPanel9;
        private TableLayoutPanel tableLayoutPanel10;
        private TableLayoutPanel tableLayoutPanel11;
        private Panel panel1;
        private PictureBox pictureBox2;
        private PageSetupDialog pageSetupDialog1;
        #endregion
    }
}
