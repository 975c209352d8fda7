/*
 * Runs the setup window of a telescope mount driver. It reads the mount's clock, site, position,
 * voltage and rates through static TelescopeHardware calls, shows them in English or Chinese, and
 * sends user changes straight back through the matching setters. The constructor translates the
 * controls, and a one-shot timer then loads the current values. When the mount is connected,
 * InitUI also starts a background thread that polls the mount about once a second and marshals
 * each reply through FreshUI and showGetResult into SetUI. Flags shared with that thread pause
 * parts of the polling while the user types a site coordinate or a PC-to-mount sync runs. Closing
 * only hides the window; the owner calls CloseSetupDialogForm and then WaitForTransFinish, which
 * blocks until the polling loop has ended and only then closes the form.
 */
namespace ASCOM.TorlaRio
{
    using ASCOM.Utilities;
    using System;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Drawing;
    using System.Globalization;
    using System.IO;
    using System.Reflection;
    using System.Runtime.InteropServices;
    using System.Text.RegularExpressions;
    using System.Threading;
    using System.Windows.Forms;
    using ASCOM.Astrometry;

    [ComVisible(false)]
    public class SetupDialogForm : Form
    {
        /// <summary>
        /// These two statics hold the DataProc and UserSettings instances taken from
        /// TelescopeHardware, not copies made here, so the log flag, guide rate, window size and
        /// custom park values this form writes land on the instance TelescopeHardware exposes.
        /// </summary>
        public static DataProc dataProc = TelescopeHardware.dataProc_Driver;
        public static UserSettings userSettings = TelescopeHardware.userSettings_Driver;
        /// <summary>
        /// The degree, minute and second marks serve two purposes: ShowDMS uses them to build the
        /// displayed text, and CheckLongiLatiText searches for them as delimiters. Changing one
        /// mark changes both the shown format and what the latitude and longitude boxes accept.
        /// </summary>
        private const string DEGREE_TEXT = "°";
        private const string MINUTE_TEXT = "'";
        private const string SECOND_TEXT = "\"";
        private const string LONGITUDE = "LONGITUDE";
        private const string LATITUDE = "LATITUDE";
        private const string STR_IP = "192.168.4.1";
        private const FlatStyle FLAT_STYLE = FlatStyle.Flat;
        private bool m_bIsChinese;
        private bool m_bModeSelectedByClick;
        /// <summary>
        /// The designer size, captured in the constructor right after InitializeComponent.
        /// ChangeFormSize falls back to its width or height when the saved size has no positive
        /// value for that dimension.
        /// </summary>
        private Size m_fullFormSize;
        private int m_nLimitAngle;
        /// <summary>
        /// Owner callback invoked with 720 or 1440 after a max-move-rate change succeeds. Both
        /// max-rate handlers call it without a null check, so SetFreshfrmMainCallBack must run
        /// before cbMaxMoveRate or chbHigeLoadMode can change, including the changes GetInitValue
        /// makes.
        /// </summary>
        private FreshfrmMainCallBack m_FreshfrmMainCallBack;
        /// <summary>
        /// Set by the polling thread on entry and cleared on its way out; StartToFreshUI starts no
        /// new thread while it is true.
        /// </summary>
        private bool bIsFreshUIThreadRunning;
        /// <summary>
        /// Loop condition of FreshUIThead. bIsClose, set together with it in StopToFreshUI, is also
        /// checked between the individual mount queries, so a stop request takes effect after at
        /// most one more query rather than a whole pass.
        /// </summary>
        private bool bIsStopFreshUI;
        /// <summary>
        /// While true, the polling thread skips the date, time and time zone queries, so the PC
        /// values that btnSyncFromPC_Click has just written into those boxes are not replaced by
        /// the mount's old values before they are sent.
        /// </summary>
        private bool m_bIsGetFromPcAndSyncToMount;
        private bool bIsClose;
        /// <summary>
        /// Set when the user clicks or tabs into the latitude or longitude box. While either flag
        /// is true, the polling thread skips both site queries so text being typed is not
        /// overwritten. Leave sends the value and clears the flag again.
        /// </summary>
        private bool m_bIsLatitudeInputing;
        private bool m_bIsLongitudeInputing;
        private Color BACK_COLOR_DAY = Color.FromArgb(242, 242, 242);
        private Color FORE_COLOR_DAY = Color.FromArgb(0x20, 0x20, 0x20);
        private Color BACK_COLOR_NIGHT = Color.FromArgb(0x10, 0x10, 0x10);
        private Color FORE_COLOR_NIGHT = Color.FromArgb(0x25, 0x9b, 0x24);
        private string m_strLang = CultureInfo.InstalledUICulture.Name.ToLower();
        /// <summary>
        /// Starts signalled, so WaitForTransFinish returns at once if polling never began.
        /// FreshUIThead resets it when it starts and sets it only after its loop has ended, which
        /// is the point after which the thread no longer queries the mount or updates controls.
        /// </summary>
        private ManualResetEvent mre = new ManualResetEvent(true);
        private IContainer components;
        private GroupBox gbMountInfo;
        private TextBox tbDEC;
        private Label lbDec;
        private TextBox tbRA;
        private Label lbRA;
        private TextBox tbAltitude;
        private Label lbAltitude;
        private TextBox tbAzimuth;
        private Label lbAzimuth;
        private TextBox tbPier;
        private Label lbPier;
        private TextBox tbLST;
        private Label lbLST;
        private TextBox tbLongitude;
        private Label lbLongitude;
        private TextBox tbLatitude;
        private Label lbLatitude;
        private TextBox tbUTCOffset;
        private Label lbUTCOffset;
        private TextBox tbTime;
        private Label lbTime;
        private TextBox tbDate;
        private Label lbDate;
        private Button btnSetLocalToMount;
        private GroupBox gbGuidingRate;
        private Label lbGuidingRate2;
        private Label lbGuidingRate1;
        private CheckBox chkTrace;
        private ComboBox cbGuidingRate;
        private System.Windows.Forms.ToolTip toolTip1;
        private Button btnOpenLog;
        private CheckBox chbDaylightSavingTime;
        private GroupBox gbLog;
        private Label lbTrackRate;
        private ComboBox cbTrackSpeed;
        private System.Windows.Forms.Timer timerSingleShot;
        public GroupBox gbMeridianBehavior;
        public GroupBox gbAltitudeLimit;
        private Label lbAltitudeLowerLimit;
        private NumericUpDown nudAltitudeLowerLimit;
        private Label lbAltitudeUpperLimit;
        private NumericUpDown nudAltitudeUpperLimit;
        private GroupBox gbBeep;
        private Label lbBeepMode;
        private ComboBox cbBeepMode;
        private CheckBox chkEnableAltitudeLimit;
        private ComboBox cbMaxMoveRate;
        private Label lbMaxModeRate;
        private RadioButton radioButtonAfterMeridian;
        private RadioButton radioButtonBeforeMeridian;
        private ComboBox comboBoxAfterMeridian;
        private ComboBox comboBoxBeforeMeridian;
        private Label labelMeridianAfter2;
        private Label labelMeridianAfter1;
        private Label labelMeridianBefore2;
        private Label labelMeridianBefore1;
        public Button btnClearAlignData;
        private Label lbVoltage;
        private TextBox tbVoltage;
        private Button btnDelLog;
        private GroupBox gbPark;
        private TextBox tbDecPark;
        private TextBox tbRAPark;
        private Label lbAziPark;
        private Label lbAltPark;
        private Button btnSetPark;
        private Button btnResetPark;
        private Button btnSetPark2;
        private CheckBox chbHigeLoadMode;
        private Label lbHighLoad;

        /// <summary>
        /// Text and list items are translated in the constructor, before any value is loaded,
        /// because GetInitValue later selects beep and max-rate entries by index from the lists
        /// InitTranslateText fills.
        /// </summary>
        public SetupDialogForm()
        {
            this.InitializeComponent();
            this.m_fullFormSize = base.Size;
            this.gbPark.Visible = false;
            this.chbHigeLoadMode.Visible = false;
            this.lbHighLoad.Visible = false;
            this.WriteToLog("OS", Environment.OSVersion.ToString());
            this.WriteToLog(".NET Framework Ver", Environment.Version.ToString());
            this.InitTranslateText();
            // The rest of setup waits for the first tick of timerSingleShot, whose interval is 300
            // ms, so the constructor itself never queries the mount.
            this.timerSingleShot.Start();
            TelescopeHardware.IsSetupDialogShown(true);
        }

        /// <summary>
        /// The timer is stopped first so this handler runs only once. Values are loaded before
        /// tooltips and styles are applied.
        /// </summary>
        private void timerSingleShot_Tick(object sender, EventArgs e)
        {
            this.timerSingleShot.Stop();
            this.InitUI();
            this.InitToolTip();
            this.InitStyle();
        }

        private void InitUI()
        {
            this.chkTrace.Checked = userSettings.SaveLog;
            if (this.chkTrace.Checked)
            {
                this.btnOpenLog.Visible = true;
            }
            else
            {
                this.btnOpenLog.Visible = false;
            }
            // The order sidereal, lunar, solar must match the index switch in
            // cbTrackSpeed_SelectedIndexChanged, because that handler sends index 0, 1 or 2 as
            // sidereal, lunar or solar.
            this.cbTrackSpeed.Items.AddRange(new object[] { SharedResources.SiderealRateText, SharedResources.LunarRateText, SharedResources.SolarRateText });
            // With no connection, nothing is read and no polling starts. The boxes stay empty, but
            // the change handlers still call the TelescopeHardware setters if the user edits a
            // control.
            if (TelescopeHardware.GetConnectionStatus())
            {
                this.GetInitValue();
                this.StartToFreshUI();
            }
            base.Text = this.GetTitle();
            this.ChangeFormSize();
            // In Chinese the labels beside the meridian combo boxes are shorter, so both boxes
            // move 30 pixels left. The shift is relative to the current location, so it relies on
            // InitUI running once, which the one-shot timer ensures.
            if (TelescopeHardware.m_bIsChinese)
            {
                int offsetX = -30;
                Point beforeLocation = new Point(this.comboBoxBeforeMeridian.Location.X + offsetX, this.comboBoxBeforeMeridian.Location.Y);
                Point afterLocation = new Point(this.comboBoxAfterMeridian.Location.X + offsetX, this.comboBoxAfterMeridian.Location.Y);
                this.comboBoxBeforeMeridian.Location = beforeLocation;
                this.comboBoxAfterMeridian.Location = afterLocation;
            }
            this.gbPark.Visible = false;
        }

        /// <summary>
        /// Each list is cleared and refilled for the chosen language. Item order carries meaning:
        /// the beep index goes to SetBeepMode unchanged and is read back from GetBeepMode as an
        /// index, and max-rate index 0 stands for 720 while index 1 stands for 1440.
        /// </summary>
        private void InitTranslateText()
        {
            this.cbBeepMode.Items.Clear();
            this.cbMaxMoveRate.Items.Clear();
            if (TelescopeHardware.m_bIsChinese)
            {
                this.gbMountInfo.Text = "赤道仪信息";
                this.chbDaylightSavingTime.Text = "夏令时";
                this.btnSetLocalToMount.Text = "更新本地时间至赤道仪";
                this.lbPier.Text = "指向:";
                this.lbLST.Text = "恒星时:";
                this.lbLongitude.Text = "经度:";
                this.lbLatitude.Text = "纬度:";
                this.lbAzimuth.Text = "方位角:";
                this.lbAltitude.Text = "高度角:";
                this.lbDec.Text = "赤纬:";
                this.lbRA.Text = "赤经:";
                this.lbUTCOffset.Text = "时区:";
                this.lbDate.Text = "日期:";
                this.lbTime.Text = "时间:";
                this.gbGuidingRate.Text = "导星";
                this.gbLog.Text = "日志";
                this.lbGuidingRate2.Text = "倍恒星速";
                this.lbGuidingRate1.Text = "导星速率";
                this.chkTrace.Text = "保存日志";
                this.btnOpenLog.Text = "打开日志";
                this.lbAltitudeLowerLimit.Text = "高度角下限(0°- 30°)";
                this.lbAltitudeUpperLimit.Text = "高度角上限(60°- 90°)";
                this.gbBeep.Text = "蜂鸣器设置";
                this.lbBeepMode.Text = "蜂鸣器模式:";
                this.gbAltitudeLimit.Text = "高度角限位设置";
                this.gbMeridianBehavior.Text = "过中天跟踪设置";
                this.chkEnableAltitudeLimit.Text = "启用高度角限位";
                this.cbBeepMode.Items.Add("静音");
                this.cbBeepMode.Items.Add("小声");
                this.cbBeepMode.Items.Add("大声");
                this.cbMaxMoveRate.Items.Add("半速");
                this.cbMaxMoveRate.Items.Add("全速");
                this.lbMaxModeRate.Text = "最大限速:";
                this.chbHigeLoadMode.Text = "重载模式";
                this.labelMeridianBefore1.Text = "中天前";
                this.labelMeridianBefore2.Text = "停止跟踪";
                this.labelMeridianAfter1.Text = "中天后";
                this.labelMeridianAfter2.Text = "停止跟踪";
                this.btnClearAlignData.Text = "清除多星校准数据";
                this.lbVoltage.Text = "输入电压:";
                this.btnDelLog.Text = "删除日志";
                this.gbPark.Text = "自定义 Park";
                this.btnResetPark.Text = "重置Park";
                this.btnSetPark2.Text = "当前位置Park";
                this.lbAltPark.Text = "高度角:";
                this.lbAziPark.Text = "方位角:";
            }
            else
            {
                this.gbMountInfo.Text = "Mount Info";
                this.chbDaylightSavingTime.Text = "Daylight Saving Time";
                this.btnSetLocalToMount.Text = "Sync from PC to mount";
                this.lbPier.Text = "Pier:";
                this.lbLST.Text = "LST:";
                this.lbLongitude.Text = "Longitude:";
                this.lbLatitude.Text = "Latitude:";
                this.lbAzimuth.Text = "Azimuth:";
                this.lbAltitude.Text = "Altitude:";
                this.lbDec.Text = "Dec:";
                this.lbRA.Text = "RA:";
                this.lbUTCOffset.Text = "UTC Offset:";
                this.lbDate.Text = "Date:";
                this.lbTime.Text = "Time:";
                this.gbGuidingRate.Text = "Guiding Rate";
                this.lbGuidingRate2.Text = "x Sidereal";
                this.lbGuidingRate1.Text = "Guiding Rate";
                this.chkTrace.Text = "Save Log";
                this.btnOpenLog.Text = "Open Log";
                this.lbAltitudeLowerLimit.Text = "Lower Limit(0°- 30°)";
                this.lbAltitudeUpperLimit.Text = "Upper Limit(60°- 90°)";
                this.gbBeep.Text = "Beep Setting";
                this.lbBeepMode.Text = "Beep Mode:";
                this.gbAltitudeLimit.Text = "Altitude Limit Setting";
                this.gbMeridianBehavior.Text = "Meridian Track Setting";
                this.chkEnableAltitudeLimit.Text = "Altitude Limit On";
                this.cbBeepMode.Items.Add("Mute");
                this.cbBeepMode.Items.Add("Whisper");
                this.cbBeepMode.Items.Add("Loud");
                this.cbMaxMoveRate.Items.Add("Half Speed");
                this.cbMaxMoveRate.Items.Add("Full Speed");
                this.lbMaxModeRate.Text = "Max Move Rate:";
                this.chbHigeLoadMode.Text = "High Load Mode";
                this.labelMeridianBefore1.Text = "Stop tracking at";
                this.labelMeridianBefore2.Text = "before meridian";
                this.labelMeridianAfter1.Text = "Stop tracking at";
                this.labelMeridianAfter2.Text = "after meridian";
                this.btnClearAlignData.Text = "Clear Align Data";
                this.lbVoltage.Text = "input Voltage:";
                this.btnDelLog.Text = "Delete Log";
                this.gbPark.Text = "Custom Park";
                this.btnResetPark.Text = "reset Park";
                this.btnSetPark2.Text = "current position";
                this.lbAltPark.Text = "Altitude:";
                this.lbAziPark.Text = "Azimuth:";
            }
            // The track rate label comes from SharedResources in both languages, unlike the
            // literal strings above.
            this.lbTrackRate.Text = SharedResources.TrackRateText;
        }

        /// <summary>
        /// Tooltips are attached after the values are loaded, from the one-shot timer tick. The
        /// texts explain the meridian angles as 15° per hour and say where the log folder is.
        /// </summary>
        private void InitToolTip()
        {
            if (TelescopeHardware.m_bIsChinese)
            {
                this.toolTip1.SetToolTip(this.btnSetLocalToMount, "从电脑中获取日期、时间和时区，并将这些信息更新至赤道仪");
                this.toolTip1.SetToolTip(this.chkTrace, "若希望记录日志文件，请勾选此项，日志文件将记录在【我的文档/ASCOM】文件夹中");
                this.toolTip1.SetToolTip(this.chbDaylightSavingTime, "如果您当前正在使用夏令时，请勾选此项");
                this.toolTip1.SetToolTip(this.cbTrackSpeed, "选择赤道仪的跟踪速度");
                this.toolTip1.SetToolTip(this.cbMaxMoveRate, "选择赤道仪的最大限速");
                this.toolTip1.SetToolTip(this.chkEnableAltitudeLimit, "选中后，将会限制赤道仪的高度角，此限制对Slew、Goto和Track都会生效");
                this.toolTip1.SetToolTip(this.nudAltitudeUpperLimit, "设置赤道仪高度角上限");
                this.toolTip1.SetToolTip(this.nudAltitudeLowerLimit, "设置赤道仪高度角下限");
                this.toolTip1.SetToolTip(this.radioButtonBeforeMeridian, "选中则表示赤道仪将会在中天前n°时停止跟踪。（15°等于1小时）");
                this.toolTip1.SetToolTip(this.radioButtonAfterMeridian, "选中则表示赤道仪将会在中天后n°时停止跟踪。（15°等于1小时）");
                this.toolTip1.SetToolTip(this.comboBoxBeforeMeridian, "赤道仪将会在中天前n°时停止跟踪。（15°等于1小时）");
                this.toolTip1.SetToolTip(this.comboBoxAfterMeridian, "赤道仪将会在中天后n°时停止跟踪。（15°等于1小时）");
                this.toolTip1.SetToolTip(this.btnSetPark2, "设置当前位置为Park位置");
                this.toolTip1.SetToolTip(this.btnResetPark, "恢复默认的Park位置");
                this.toolTip1.SetToolTip(this.lbHighLoad, "打开后赤道仪的最高移动速度降为 50%，但负载能力降提升 50% 以上，可以在更低的温度下使用");
            }
            else
            {
                this.toolTip1.SetToolTip(this.btnSetLocalToMount, "Press the button to get the Date,Time and Time Zone from your PC and set the local information to Mount");
                this.toolTip1.SetToolTip(this.chkTrace, "If it is checked, the log will be save at Documents/ASCOM directory");
                this.toolTip1.SetToolTip(this.chbDaylightSavingTime, "Check it if you are using Daylight Saving Time");
                this.toolTip1.SetToolTip(this.cbTrackSpeed, "Select to set the Track speed of the mount");
                this.toolTip1.SetToolTip(this.cbMaxMoveRate, "Select the maximum move rate of the mount");
                this.toolTip1.SetToolTip(this.chkEnableAltitudeLimit, "When it is checked, the altitude range of the mount will be limited. This limitation will take effect for Slew, Goto, and Tracking.");
                this.toolTip1.SetToolTip(this.nudAltitudeUpperLimit, "Set the upper limit of altitude");
                this.toolTip1.SetToolTip(this.nudAltitudeLowerLimit, "Set the lower limit of altitude");
                this.toolTip1.SetToolTip(this.radioButtonBeforeMeridian, "If checked, the mount will stop tracking when it is n° before the meridian flip.(15 degrees equal to 1 hour)");
                this.toolTip1.SetToolTip(this.radioButtonAfterMeridian, "If checked, the mount will stop tracking when it is n° after the meridian flip.(15 degrees equal to 1 hour)");
                this.toolTip1.SetToolTip(this.comboBoxBeforeMeridian, "The mount will stop tracking when it is n° before the meridian flip.(15 degrees equal to 1 hour)");
                this.toolTip1.SetToolTip(this.comboBoxAfterMeridian, "The mount will stop tracking when it is n° after the meridian flip.(15 degrees equal to 1 hour)");
                this.toolTip1.SetToolTip(this.btnSetPark2, "Set the current location to the Park location");
                this.toolTip1.SetToolTip(this.btnResetPark, "Restore the default Park location");
                this.toolTip1.SetToolTip(this.lbHighLoad, "After opening, the maximum moving speed of the mount will be reduced to 50%, and the load capacity will be increased by more than 50%, allowing it to be used at lower temperatures");
            }
        }

        /// <summary>
        /// Applies the day colours to the form and a flat look to the listed group boxes, text
        /// boxes and check boxes. Controls not listed here keep their designer style. The Label
        /// overload and InitBtnBackgroundImage have empty bodies, so those calls change nothing.
        /// </summary>
        private void InitStyle()
        {
            BackColor = BACK_COLOR_DAY;
            ForeColor = FORE_COLOR_DAY;
            InitStyle(lbRA);
            InitStyle(lbDec);
            InitStyle(lbAltitude);
            InitStyle(lbAzimuth);
            InitStyle(lbLST);
            InitStyle(lbPier);
            InitStyle(lbDate);
            InitStyle(lbTime);
            InitStyle(lbUTCOffset);
            InitStyle(lbLatitude);
            InitStyle(lbLongitude);
            InitStyle(lbGuidingRate1);
            InitStyle(lbGuidingRate2);

            InitStyle(gbMountInfo);
            InitStyle(gbGuidingRate);

            InitStyle(tbRA);
            InitStyle(tbDEC);
            InitStyle(tbAltitude);
            InitStyle(tbAzimuth);
            InitStyle(tbLST);
            InitStyle(tbPier);
            InitStyle(tbDate);
            InitStyle(tbTime);
            InitStyle(tbUTCOffset);
            InitStyle(tbLatitude);
            InitStyle(tbLongitude);

            InitStyle(chkTrace);
            InitStyle(chbDaylightSavingTime);

            this.InitBtnBackgroundImage();
        }

        private void InitStyle(Button btn)
        {
            btn.FlatStyle = FLAT_STYLE;
        }

        private void InitStyle(Label lb)
        {
        }

        private void InitStyle(GroupBox gb)
        {
            gb.FlatStyle = FLAT_STYLE;
        }

        private void InitStyle(TextBox tb)
        {
            tb.BorderStyle = BorderStyle.FixedSingle;
        }

        private void InitStyle(ComboBox cb)
        {
            cb.FlatStyle = FLAT_STYLE;
        }

        private void InitStyle(CheckBox ckb)
        {
            ckb.FlatStyle = FLAT_STYLE;
        }

        private void InitStyle(RadioButton rb)
        {
            rb.FlatStyle = FLAT_STYLE;
        }

        private void InitBtnBackgroundImage()
        {
        }

        /// <summary>
        /// Stretches the given bitmap over the whole button face.
        /// </summary>
        private void InitBtnBackgroundImage(Button btn, Bitmap rsc)
        {
            btn.BackgroundImage = rsc;
            btn.BackgroundImageLayout = ImageLayout.Stretch;
        }

        /// <summary>
        /// Builds the window title from the executing assembly's four-part version, with a Chinese
        /// or English suffix.
        /// </summary>
        private string GetTitle()
        {
            string version = Assembly.GetExecutingAssembly().GetName().Version.ToString();
            if (TelescopeHardware.m_bIsChinese)
            {
                return ("ZALDETIA Mount " + version + " 设置");
            }
            return ("ZALDETIA Mount " + version + " Setup");
        }

        /// <summary>
        /// Central display step for mount replies. Most values pass through the matching
        /// TelescopeHardware parser first, and only a reply that parses is written, so a malformed
        /// reply leaves the previous text in place. Pier side, track rate and guide rate are shown
        /// without that check. Because it touches controls, it must run on the UI thread, which
        /// FreshUI arranges.
        /// </summary>
        private void SetUI(DataProc.CMD_ACTION action, string strData)
        {
            bool ok = false;
            switch (action)
            {
                case DataProc.CMD_ACTION.GET_DATETIME:
                    {
                        // Expects "yyyy-MM-dd HH:mm:ss". The date is the first ten characters and
                        // the time is the eight characters after the space. Dropping the first two
                        // year digits and reordering gives "MM/dd/yy#" for the parser, while the
                        // box still shows "yyyy-MM-dd".
                        string date = strData.Substring(0, 10);
                        string time = strData.Substring(11, 8);
                        string[] strDate = date.Remove(0, 2).Split('-');
                        TelescopeHardware.ParseDateTimeString(strDate[1] + "/" + strDate[2] + "/" + strDate[0] + "#", time + "#", out ok);
                        if (ok)
                        {
                            this.tbDate.Text = date;
                            this.tbTime.Text = time;
                        }
                        break;
                    }
                case DataProc.CMD_ACTION.GET_TIMEZONE:
                    // The '#' that showGetResult stripped is appended again because
                    // ParseTimeZoneResult is handed the terminated form. For example, "+08:00" is
                    // checked as "+08:00#".
                    if (TelescopeHardware.ParseTimeZoneResult(strData + "#"))
                    {
                        this.tbUTCOffset.Text = strData;
                    }
                    break;

                case DataProc.CMD_ACTION.GET_DAYLIGHT_SAVING_TIME:
                    this.ShowDaylightSavingStatus(strData);
                    break;

                case DataProc.CMD_ACTION.GET_LATI:
                    // Latitude and longitude arrive in the mount's '*' and ':' notation and are
                    // shown converted by ShowDMS.
                    if (TelescopeHardware.ParseLatiResult(strData))
                    {
                        this.tbLatitude.Text = this.ShowDMS(strData);
                    }
                    break;

                case DataProc.CMD_ACTION.GET_LONGI:
                    if (TelescopeHardware.ParseLongiResult(strData))
                    {
                        this.tbLongitude.Text = this.ShowDMS(strData);
                    }
                    break;

                case DataProc.CMD_ACTION.GET_RA:
                    // RA is shown as received, while Dec, azimuth and altitude are converted to
                    // degree-minute-second marks first.
                    TelescopeHardware.ParseRA(strData, out ok);
                    if (ok)
                    {
                        this.tbRA.Text = strData;
                    }
                    break;

                case DataProc.CMD_ACTION.GET_DEC:
                    TelescopeHardware.ParseDec(strData, out ok);
                    if (ok)
                    {
                        this.tbDEC.Text = this.ShowDMS(strData);
                    }
                    break;

                case DataProc.CMD_ACTION.GET_AZ:
                    TelescopeHardware.ParseAZ(strData, out ok);
                    if (ok)
                    {
                        this.tbAzimuth.Text = this.ShowDMS(strData);
                    }
                    break;

                case DataProc.CMD_ACTION.GET_AL:
                    TelescopeHardware.ParseAL(strData, out ok);
                    if (ok)
                    {
                        this.tbAltitude.Text = this.ShowDMS(strData);
                    }
                    break;

                case DataProc.CMD_ACTION.GET_LST:
                    // LST is checked with ParseTime on its '#'-terminated form, then shown without
                    // the '#'. The custom park code later reads this box back with TimeSpan.Parse.
                    TelescopeHardware.ParseTime(strData + "#", out ok);
                    if (ok)
                    {
                        this.tbLST.Text = strData;
                    }
                    break;

                case DataProc.CMD_ACTION.GET_PIER:
                    this.tbPier.Text = strData;
                    break;
                case DataProc.CMD_ACTION.GET_VOLTAGE:
                    {
                        // The reply is an integer scaled by 6/1000 and shown with one decimal. For
                        // example, 2000 gives 2000 × 6 / 1000 = 12.0, shown as "12.0 V". A
                        // non-numeric reply makes Convert.ToInt32 throw.
                        strData = ((Convert.ToInt32(strData) * 6.0) / 1000.0).ToString("F1");
                        this.tbVoltage.Text = strData + " V";
                        this.WriteToLog("input Voltage : ", strData + " V");
                        break;
                    }
                case DataProc.CMD_ACTION.GET_TRACK_RATE:
                    // Both combo boxes are drop-down lists. Setting Text to a matching item
                    // selects it, and a change of selection raises SelectedIndexChanged, whose
                    // handler sends the rate back to the mount. Repeating the same text every poll
                    // does not change the selection.
                    this.cbTrackSpeed.Text = strData;
                    break;

                case DataProc.CMD_ACTION.GET_GUIDE_RATE:
                    this.cbGuidingRate.Text = strData;
                    WriteToLog("SetUI cbGuidingRate.Text: ", cbGuidingRate.Text);
                    break;

                // Set replies are routed here, but showSetRetResult acts only on SET_LST.
                case DataProc.CMD_ACTION.SET_LST:
                case DataProc.CMD_ACTION.SET_GUIDE_RATE:
                case DataProc.CMD_ACTION.SET_TRACK_RATE:
                    this.showSetRetResult(action, strData);
                    break;
            }
        }

        /// <summary>
        /// Turns mount notation into display notation. For example, "+40*30:15" becomes +40°30'15"
        /// with the second mark appended at the end.
        /// </summary>
        private string ShowDMS(string strOld)
        {
            return (strOld.Replace("*", DEGREE_TEXT).Replace(":", MINUTE_TEXT) + SECOND_TEXT);
        }

        /// <summary>
        /// A single pass on the UI thread. It makes the same queries as the polling thread and also
        /// reads the settings that are not polled: guide rate, max rate, beep mode, firmware-gated
        /// features, meridian behaviour and altitude limits. Selecting values here fires the change
        /// handlers, some of which write the same value back to the mount.
        /// </summary>
        public void GetInitValue()
        {
            string dateTimeStr = TelescopeHardware.GetDateTimeStr_FromMount();
            this.showGetResult(DataProc.CMD_ACTION.GET_DATETIME, dateTimeStr);
            string data = TelescopeHardware.GetTimeZone();
            this.showGetResult(DataProc.CMD_ACTION.GET_TIMEZONE, data);
            string latitude = TelescopeHardware.GetLati();
            this.showGetResult(DataProc.CMD_ACTION.GET_LATI, latitude);
            string longitude = TelescopeHardware.GetLongi();
            this.showGetResult(DataProc.CMD_ACTION.GET_LONGI, longitude);
            string voltage = TelescopeHardware.GetVoltage();
            this.showGetResult(DataProc.CMD_ACTION.GET_VOLTAGE, voltage);
            string raString = TelescopeHardware.GetRAString();
            this.showGetResult(DataProc.CMD_ACTION.GET_RA, raString);
            string decString = TelescopeHardware.GetDecString();
            this.showGetResult(DataProc.CMD_ACTION.GET_DEC, decString);
            string aZString = TelescopeHardware.GetAZString();
            this.showGetResult(DataProc.CMD_ACTION.GET_AZ, aZString);
            string aLString = TelescopeHardware.GetALString();
            this.showGetResult(DataProc.CMD_ACTION.GET_AL, aLString);
            string lSTString = TelescopeHardware.GetLSTString();
            this.showGetResult(DataProc.CMD_ACTION.GET_LST, lSTString);
            string pierSide = TelescopeHardware.GetPierSide();
            this.showGetResult(DataProc.CMD_ACTION.GET_PIER, pierSide);
            double fGuideRate = TelescopeHardware.GetGuideRate();
            WriteToLog("TelescopeHardware.GetGuideRate() fGuideRate: ", fGuideRate.ToString());
            // The guide rate is turned into one-decimal text so it matches one of the "0.1" to
            // "0.9" items in cbGuidingRate; SetUI then selects that item by text.
            string guideRateText = ZALDETIACommon.ConvertDoubleToText(fGuideRate, 1);
            WriteToLog("GetInitValue showGetResult strGuideRate", guideRateText);
            this.showGetResult(DataProc.CMD_ACTION.GET_GUIDE_RATE, guideRateText);
            string trackSpeed;
            switch (TelescopeHardware.GetTrackRate())
            {
                case DataProc.TRACK_RATE.driveSidereal:
                    trackSpeed = SharedResources.SiderealRateText;
                    break;

                case DataProc.TRACK_RATE.driveLunar:
                    trackSpeed = SharedResources.LunarRateText;
                    break;

                case DataProc.TRACK_RATE.driveSolar:
                    trackSpeed = SharedResources.SolarRateText;
                    break;
                default:
                    trackSpeed = SharedResources.SiderealRateText;
                    break;
            }
            this.showGetResult(DataProc.CMD_ACTION.GET_TRACK_RATE, trackSpeed);
            // Selecting index 0 or 1 fires cbMaxMoveRate_SelectedIndexChanged when the index
            // changes, which sends the rate again and calls the owner callback. The high-load box
            // mirrors the 720 case, and checking it fires its own handler.
            this.cbMaxMoveRate.SelectedIndex = (TelescopeHardware.GetMaxMoveRate() == 720) ? 0 : 1;
            this.chbHigeLoadMode.Checked = (TelescopeHardware.GetMaxMoveRate() == 720) ? true : false;
            this.cbBeepMode.SelectedIndex = TelescopeHardware.GetBeepMode();
            // Firmware gates: version 120 or higher enables clearing the alignment data, and
            // versions below 123 disable the altitude limit and meridian groups entirely.
            if (TelescopeHardware.GetFirmwareVerInt() >= 120)
            {
                this.btnClearAlignData.Enabled = true;
            }
            else
            {
                this.btnClearAlignData.Enabled = false;
            }
            if (TelescopeHardware.GetFirmwareVerInt() < 123)
            {
                this.gbAltitudeLimit.Enabled = false;
                this.gbMeridianBehavior.Enabled = false;
            }
            else
            {
                // The meridian group is disabled while its controls are set, because the radio and
                // combo handlers send to the mount only while the group is enabled. It is enabled
                // again only when the mount status contains "G"; otherwise it stays disabled.
                this.gbMeridianBehavior.Enabled = false;
                if (TelescopeHardware.GetStatus().Contains("G"))
                {
                    string meridianBehavior = TelescopeHardware.GetMeridianFlipBehavior();
                    // Character 1 chooses after ('1') or before, and characters 3 and 4 hold the
                    // stop angle. For example, "05" gives 5, and FindString("5") picks the first
                    // item starting with "5", which is "5°". For "1" it finds "1°" before "10°"
                    // because items are searched in order.
                    if (meridianBehavior[1] == '1')
                    {
                        this.radioButtonAfterMeridian.Checked = true;
                        this.radioButtonBeforeMeridian.Checked = false;
                        this.comboBoxAfterMeridian.Enabled = true;
                        this.comboBoxBeforeMeridian.Enabled = false;
                        int stopAngle = Convert.ToInt32(meridianBehavior.Substring(3, 2));
                        this.comboBoxAfterMeridian.SelectedIndex = this.comboBoxAfterMeridian.FindString(stopAngle.ToString());
                    }
                    else
                    {
                        this.radioButtonAfterMeridian.Checked = false;
                        this.radioButtonBeforeMeridian.Checked = true;
                        this.comboBoxAfterMeridian.Enabled = false;
                        this.comboBoxBeforeMeridian.Enabled = true;
                        int stopAngle = Convert.ToInt32(meridianBehavior.Substring(3, 2));
                        this.comboBoxBeforeMeridian.SelectedIndex = this.comboBoxBeforeMeridian.FindString(stopAngle.ToString());
                    }
                    this.gbMeridianBehavior.Enabled = true;
                }
                // The altitude group stays enabled in this branch, so these assignments fire the
                // ValueChanged handlers, which send the limits back to the mount when the value
                // differs. NumericUpDown throws if a value falls outside the designer ranges of
                // 60–90 and 0–30.
                this.nudAltitudeUpperLimit.Value = (decimal)TelescopeHardware.GetAltitudeUpperLimit();
                this.nudAltitudeLowerLimit.Value = (decimal)TelescopeHardware.GetAltitudeLowerLimit();
                if (TelescopeHardware.GetAltitudeLimitEnable())
                {
                    this.chkEnableAltitudeLimit.Checked = true;
                }
                else
                {
                    this.chkEnableAltitudeLimit.Checked = false;
                }
            }
        }

        /// <summary>
        /// Every message is logged before it is shown. An empty caption selects the MessageBox
        /// overload without a title.
        /// </summary>
        private void showMessage(string strMsg, string strCaption)
        {
            this.WriteToLog(strCaption, strMsg);
            if (strCaption == "")
            {
                System.Windows.Forms.MessageBox.Show(strMsg);
            }
            else
            {
                System.Windows.Forms.MessageBox.Show(strMsg, strCaption);
            }
        }

        /// <summary>
        /// An empty reply is dropped without updating the UI. If the reply ends in '#', every '#'
        /// is removed; for example, "12:34:56#" becomes "12:34:56" before SetUI sees it.
        /// </summary>
        private void showGetResult(DataProc.CMD_ACTION action, string strData)
        {
            if (strData.Length >= 1)
            {
                if (strData.EndsWith("#"))
                {
                    strData = strData.Replace("#", "");
                }
                this.SetUI(action, strData);
            }
        }

        /// <summary>
        /// Only SET_LST produces feedback; the other set actions passed in from SetUI end here
        /// without effect.
        /// </summary>
        private void showSetRetResult(DataProc.CMD_ACTION action, string strData)
        {
            if (action == DataProc.CMD_ACTION.SET_LST)
            {
                this.showSetRetResult("Set LST", strData);
            }
        }

        /// <summary>
        /// The reply "1" counts as success and is only logged. Any other reply is logged and shown
        /// as an error code in the current language.
        /// </summary>
        private void showSetRetResult(string strSetType, string strRes)
        {
            if (strRes == "1")
            {
                this.showSetRetResult(strSetType, true);
            }
            else
            {
                this.WriteToLog("strSetType", "Error Code: " + strRes);
                if (TelescopeHardware.m_bIsChinese)
                {
                    this.showMessage("错误代码: " + strRes, strSetType);
                }
                else
                {
                    this.showMessage("Error Code: " + strRes, strSetType);
                }
            }
        }

        /// <summary>
        /// Success is logged only; failure shows a dialog whose caption is the operation name.
        /// </summary>
        private void showSetRetResult(string strSetType, bool bRet)
        {
            if (bRet)
            {
                this.WriteToLog(strSetType, strSetType + " successfully");
            }
            else if (TelescopeHardware.m_bIsChinese)
            {
                this.showMessage(strSetType + "设置参数失败", strSetType);
            }
            else
            {
                this.showMessage("Failed to " + strSetType, strSetType);
            }
        }

        private void WriteToLog(string strToDo, string strLog)
        {
            TelescopeHardware.WriteToLog(strToDo, strLog);
        }

        /// <summary>
        /// Returns the daylight saving check box state, which ShowDaylightSavingStatus sets. The
        /// designer hides this box.
        /// </summary>
        public bool IsDaylightSavingTimeShowInAdvanced()
        {
            return this.chbDaylightSavingTime.Checked;
        }

        public void SetFreshfrmMainCallBack(FreshfrmMainCallBack callBack)
        {
            this.m_FreshfrmMainCallBack = callBack;
        }

        /// <summary>
        /// Called from the polling thread. Invoke is synchronous, so the thread waits for the
        /// control update to finish before its next mount query; a call already on the UI thread
        /// goes straight to showGetResult.
        /// </summary>
        private void FreshUI(DataProc.CMD_ACTION action, string strData)
        {
            if (base.InvokeRequired)
            {
                FreshUICallBack method = new FreshUICallBack(this.showGetResult);
                base.Invoke(method, new object[] { action, strData });
            }
            else
            {
                this.showGetResult(action, strData);
            }
        }

        /// <summary>
        /// Clears the stop and sync flags before starting the thread. bIsClose is reset by the
        /// thread itself when it starts.
        /// </summary>
        private void StartToFreshUI()
        {
            if (!this.bIsFreshUIThreadRunning)
            {
                this.bIsStopFreshUI = false;
                this.m_bIsGetFromPcAndSyncToMount = false;
                Thread thread = new Thread(new ThreadStart(this.FreshUIThead));
                thread.Start();
            }
        }

        /// <summary>
        /// Only raises flags; the thread sees them at its next check and then sets mre. Callers
        /// that must wait for it use WaitForTransFinish.
        /// </summary>
        private void StopToFreshUI()
        {
            this.bIsStopFreshUI = true;
            this.bIsClose = true;
        }

        /// <summary>
        /// Polls the mount while the form is visible: clock and time zone unless a PC sync is
        /// running, site unless the user is typing one, then RA, Dec, azimuth, altitude, LST, pier
        /// side, voltage and track rate, with a one-second pause after each pass. bIsClose is
        /// checked after each step so a stop request exits early.
        /// </summary>
        private void FreshUIThead()
        {
            TelescopeHardware.WriteToLog("SetupDialogForm", "Start to refresh for UI");
            this.bIsFreshUIThreadRunning = true;
            this.mre.Reset();
            this.bIsClose = false;
            while (!this.bIsStopFreshUI)
            {
                // While hidden, the thread idles in one-second sleeps without querying, but it
                // keeps running until a stop flag is set. The hidden check comes before the
                // bIsClose check, so a hidden form leaves only through the loop condition.
                if (!base.Visible)
                {
                    Thread.Sleep(1000);
                    continue;
                }
                if (this.bIsClose)
                {
                    break;
                }
                if (!this.m_bIsGetFromPcAndSyncToMount)
                {
                    string dateTimeStr = TelescopeHardware.GetDateTimeStr_FromMount();
                    this.FreshUI(DataProc.CMD_ACTION.GET_DATETIME, dateTimeStr);
                    string data = TelescopeHardware.GetTimeZone();
                    this.FreshUI(DataProc.CMD_ACTION.GET_TIMEZONE, data);
                }
                if (this.bIsClose)
                {
                    break;
                }
                if (!(this.m_bIsLongitudeInputing || this.m_bIsLatitudeInputing))
                {
                    string latitude = TelescopeHardware.GetLati();
                    this.FreshUI(DataProc.CMD_ACTION.GET_LATI, latitude);
                    string longitude = TelescopeHardware.GetLongi();
                    this.FreshUI(DataProc.CMD_ACTION.GET_LONGI, longitude);
                }
                if (this.bIsClose)
                {
                    break;
                }
                string raString = TelescopeHardware.GetRAString();
                this.FreshUI(DataProc.CMD_ACTION.GET_RA, raString);
                if (this.bIsClose)
                {
                    break;
                }
                string decString = TelescopeHardware.GetDecString();
                this.FreshUI(DataProc.CMD_ACTION.GET_DEC, decString);
                if (this.bIsClose)
                {
                    break;
                }
                string azString = TelescopeHardware.GetAZString();
                this.FreshUI(DataProc.CMD_ACTION.GET_AZ, azString);
                if (this.bIsClose)
                {
                    break;
                }
                string altString = TelescopeHardware.GetALString();
                this.FreshUI(DataProc.CMD_ACTION.GET_AL, altString);
                if (this.bIsClose)
                {
                    break;
                }
                string lstString = TelescopeHardware.GetLSTString();
                this.FreshUI(DataProc.CMD_ACTION.GET_LST, lstString);
                if (this.bIsClose)
                {
                    break;
                }
                string pierSide = TelescopeHardware.GetPierSide();
                this.FreshUI(DataProc.CMD_ACTION.GET_PIER, pierSide);
                if (this.bIsClose)
                {
                    break;
                }
                string voltage = TelescopeHardware.GetVoltage();
                this.FreshUI(DataProc.CMD_ACTION.GET_VOLTAGE, voltage);
                if (this.bIsClose)
                {
                    break;
                }
                string trackSpeed;
                switch (TelescopeHardware.GetTrackRate())
                {
                    case DataProc.TRACK_RATE.driveSidereal:
                        trackSpeed = SharedResources.SiderealRateText;
                        break;

                    case DataProc.TRACK_RATE.driveLunar:
                        trackSpeed = SharedResources.LunarRateText;
                        break;

                    case DataProc.TRACK_RATE.driveSolar:
                        trackSpeed = SharedResources.SolarRateText;
                        break;
                    default:
                        trackSpeed = SharedResources.SiderealRateText;
                        break;
                }
                this.FreshUI(DataProc.CMD_ACTION.GET_TRACK_RATE, trackSpeed);
                if (!this.bIsClose)
                {
                    Thread.Sleep(1000);
                }
            }
            // mre is set before the running flag is cleared, so a waiter in WaitForTransFinish is
            // released as soon as the loop has ended.
            this.mre.Set();
            this.bIsFreshUIThreadRunning = false;
            TelescopeHardware.WriteToLog("SetupDialogForm", "Stop to refresh for UI");
        }

        /// <summary>
        /// Re-invokes itself on the UI thread when called from another thread, as
        /// WaitForTransFinish may be.
        /// </summary>
        private void CloseUI()
        {
            if (base.InvokeRequired)
            {
                CloseUICallBack method = new CloseUICallBack(this.CloseUI);
                base.Invoke(method);
            }
            else
            {
                base.Close();
            }
        }

        /// <summary>
        /// The close request is always cancelled and the form is hidden instead, so the same
        /// instance and its polling thread survive. TelescopeHardware is told that the dialog is no
        /// longer shown.
        /// </summary>
        private void SetupDialogForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            e.Cancel = true;
            base.Hide();
            TelescopeHardware.IsSetupDialogShown(false);
        }

        /// <summary>
        /// First half of shutdown: it flags the polling thread to stop and saves settings, but does
        /// not wait. The caller follows with WaitForTransFinish.
        /// </summary>
        public void CloseSetupDialogForm()
        {
            this.StopToFreshUI();
            this.SaveSettings();
        }

        /// <summary>
        /// Blocks until the polling thread has set mre, then closes the form. Called after
        /// CloseSetupDialogForm; if polling never started, mre is still in its initial signalled
        /// state and this returns at once.
        /// </summary>
        public void WaitForTransFinish()
        {
            this.mre.WaitOne();
            this.CloseUI();
        }

        private void SaveSettings()
        {
            userSettings.SaveLog = this.chkTrace.Checked;
            // The box holds one of its "0.1"…"0.9" items, written with a dot whatever the culture,
            // or nothing while the mount has not given its rate.
            if (this.cbGuidingRate.Text != "")
                userSettings.GuidingRate = double.Parse(this.cbGuidingRate.Text, CultureInfo.InvariantCulture);
            userSettings.Size_Default = base.Size;
            // The scale is the log button's current height over its designer height of 23. At
            // designer DPI it is 1.0, and a 29-pixel button gives about 1.26. ChangeFormSize
            // compares the next run's scale with this saved one.
            float currentScale = ((float)this.btnOpenLog.Height) / 23f;
            userSettings.Size_Scale = currentScale;
        }

        /// <summary>
        /// Only a definite true or false changes the check box; any other parsed value leaves it as
        /// it was.
        /// </summary>
        private void ShowDaylightSavingStatus(string strDaylightSavingStatus)
        {
            Common.ML_BOOL sTrue = Common.Parse_ML_BOOL(strDaylightSavingStatus);
            if (sTrue == Common.ML_BOOL.ML_TRUE)
            {
                this.chbDaylightSavingTime.Checked = true;
            }
            else if (sTrue == Common.ML_BOOL.ML_FALSE)
            {
                this.chbDaylightSavingTime.Checked = false;
            }
        }

        /// <summary>
        /// Entering or clicking the box marks the latitude as being edited, which pauses the site
        /// polling.
        /// </summary>
        private void tbLatitude_Enter(object sender, EventArgs e)
        {
            this.m_bIsLatitudeInputing = true;
        }

        private void tbLatitude_MouseClick(object sender, MouseEventArgs e)
        {
            this.m_bIsLatitudeInputing = true;
        }

        /// <summary>
        /// Leaving sends the latitude only if this box was marked as being edited, then clears the
        /// mark so polling resumes.
        /// </summary>
        private void tbLatitude_Leave(object sender, EventArgs e)
        {
            if (this.m_bIsLatitudeInputing)
            {
                this.SetLatiToMount();
                this.m_bIsLatitudeInputing = false;
            }
        }

        /// <summary>
        /// Return sends the value right away. The flag stays set here, so a later Leave sends the
        /// value once more before clearing it.
        /// </summary>
        private void tbLatitude_KeyUp(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            if (e.KeyCode == System.Windows.Forms.Keys.Return && this.m_bIsLatitudeInputing)
            {
                this.SetLatiToMount();
                this.lbRA.Focus();
            }
        }

        /// <summary>
        /// Validates the box text with CheckLongiLatiText and sends absolute degrees, minutes,
        /// seconds and a sign flag. Invalid text only shows a message and sends nothing. The text
        /// must look like +40°30'15".
        /// </summary>
        private void SetLatiToMount()
        {
            string strLati = this.tbLatitude.Text;
            int degree = 0;
            int minute = 0;
            int second = 0;
            bool bNegative = false;
            if (!this.CheckLongiLatiText(strLati, "LATITUDE", out degree, out minute, out second, out bNegative))
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    this.showMessage("纬度不正确", "检查用户输入");
                }
                else
                {
                    this.showMessage("The latitude is not correct", "Check user input");
                }
            }
            else
            {
                this.WriteToLog("Sync Latitude to Mount", strLati);
                bool ret = TelescopeHardware.SetLati(degree, minute, second, bNegative);
                if (!ret)
                {
                    this.showMessage("Set Lati Fail", "Error");
                }
                this.WriteToLog("Sync Latitude to Mount Result", ret.ToString());
                this.showSetRetResult("Set Latitude to Mount", ret);
            }
        }

        private void tbLongitude_Enter(object sender, EventArgs e)
        {
            this.m_bIsLongitudeInputing = true;
        }

        private void tbLongitude_MouseClick(object sender, MouseEventArgs e)
        {
            this.m_bIsLongitudeInputing = true;
        }

        private void tbLongitude_Leave(object sender, EventArgs e)
        {
            if (this.m_bIsLongitudeInputing)
            {
                this.SetLongToMount();
                this.m_bIsLongitudeInputing = false;
            }
        }

        private void tbLongitude_KeyUp(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            if (e.KeyCode == System.Windows.Forms.Keys.Return && this.m_bIsLongitudeInputing)
            {
                this.SetLongToMount();
                this.lbRA.Focus();
            }
        }

        /// <summary>
        /// Same flow as SetLatiToMount but for longitude, which allows ±180 degrees instead of ±90.
        /// </summary>
        private void SetLongToMount()
        {
            string strLongi = this.tbLongitude.Text;
            int degree = 0;
            int minute = 0;
            int second = 0;
            bool bNegative = false;
            if (!this.CheckLongiLatiText(strLongi, "LONGITUDE", out degree, out minute, out second, out bNegative))
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    this.showMessage("经度不正确", "检查用户输入");
                }
                else
                {
                    this.showMessage("The longitude is not correct", "Check user input");
                }
            }
            else
            {
                this.WriteToLog("Sync Longitude to Mount", strLongi);
                bool ret = TelescopeHardware.SetLongi(degree, minute, second, bNegative);
                this.WriteToLog("Sync Longitude to Mount Result", ret.ToString());
                this.showSetRetResult("Set Longitude to Mount", ret);
            }
        }

        /// <summary>
        /// Fills the date, time, time zone and daylight saving controls from the PC by sending PC
        /// values through the same FreshUI path used for mount replies, so they pass the same
        /// parsers. The time zone cache is cleared first so a zone changed on the PC is picked up.
        /// </summary>
        private void GetLocalInfoAndShowInUI()
        {
            TimeZoneInfo.ClearCachedData();
            DateTime now = TelescopeHardware.GetLocalTime();
            this.WriteToLog("Local time", now.ToString());
            string timeText = now.ToString("HH:mm:ss");
            int month = now.Month;
            int day = now.Day;
            int year = now.Year;
            // Produces "yyyy-MM-dd HH:mm:ss", the same layout SetUI expects from the mount.
            string dateText = string.Format("{0:D4}-{1:D2}-{2:D2}", year, month, day);
            this.WriteToLog("Local time", dateText + " " + timeText);
            this.FreshUI(DataProc.CMD_ACTION.GET_DATETIME, dateText + " " + timeText);
            int nHour = 0;
            int nMinute = 0;
            this.GetTimeZone(out nHour, out nMinute);
            // Positive and zero offsets get an explicit '+', so +8 becomes "+08:00". Negative
            // hours already carry their '-' through D2, so -5 becomes "-05:00".
            if (nHour >= 0)
            {
                this.FreshUI(DataProc.CMD_ACTION.GET_TIMEZONE, "+" + string.Format("{0:D2}:{1:D2}", nHour, nMinute)); //0.1 仿"-"，加"+"
            }
            else
            {
                this.FreshUI(DataProc.CMD_ACTION.GET_TIMEZONE, string.Format("{0:D2}:{1:D2}", nHour, nMinute));
            }
            if (TelescopeHardware.GetLocalDaylightSavingIsOn())
            {
                this.FreshUI(DataProc.CMD_ACTION.GET_DAYLIGHT_SAVING_TIME, Common.ML_BOOL.ML_TRUE.ToString());
            }
            else
            {
                this.FreshUI(DataProc.CMD_ACTION.GET_DAYLIGHT_SAVING_TIME, Common.ML_BOOL.ML_FALSE.ToString());
            }
        }

        /// <summary>
        /// Reads the offset from the local time zone's display name, assumed to be of the form
        /// "(UTC+hh:mm) ...": characters 4–6 give the signed hour and 8–9 the minutes. For
        /// "(UTC+05:30) ..." that is +5 and 30. If parsing fails, the out values are 0, which the
        /// caller shows as "+00:00".
        /// </summary>
        private bool GetTimeZone(out int nHour, out int nMinute)
        {
            string zoneName = TimeZoneInfo.Local.ToString();
            bool hourParsed = int.TryParse(zoneName.Substring(4, 3), out nHour);
            bool minuteParsed = int.TryParse(zoneName.Substring(8, 2), out nMinute);
            return (hourParsed && minuteParsed);
        }

        /// <summary>
        /// The sync flag is raised before the PC values are written, so the polling thread cannot
        /// put the mount's values back between the write and the reads below. Date, time and zone
        /// are then taken from the boxes, not directly from the PC.
        /// </summary>
        private void btnSyncFromPC_Click(object sender, EventArgs e)
        {
            this.m_bIsGetFromPcAndSyncToMount = true;
            this.GetLocalInfoAndShowInUI();

            string date = this.tbDate.Text;
            string time = this.tbTime.Text;
            string timeZone = this.tbUTCOffset.Text;
            int iTimeZone = 0;
            int iTimeZoneMinute = 0;
            bool bIsOK;
            // Accepts "+hh:mm" (six characters): "+08:00" gives hour 8 from "+08" and minute 0
            // from "00". Any other text must be a plain integer hour, with minutes left at 0.
            if (timeZone.Contains(":") && timeZone.Length == 6)
            {
                string strTimeZoneHour = timeZone.Substring(0, 3);
                string strTimeZoneMinute = timeZone.Substring(4, 2);
                int.TryParse(strTimeZoneHour, out iTimeZone);
                bIsOK = int.TryParse(strTimeZoneMinute, out iTimeZoneMinute);
                if (!bIsOK || !bIsOK)
                {
                    WriteToLog("Input check", "Invalid timezone: " + timeZone);
                    if (TelescopeHardware.m_bIsChinese)
                    {
                        this.showMessage("时区无效: " + timeZone, "时区无效");
                    }
                    else
                    {
                        this.showMessage("Invalid timezone: " + timeZone, "Invalid timezone");
                    }
                    return;
                }
            }
            else if (!int.TryParse(timeZone, out iTimeZone))
            {
                WriteToLog("Input check", "Invalid timezone: " + timeZone);
                if (TelescopeHardware.m_bIsChinese)
                {
                    this.showMessage("时区无效: " + timeZone, "时区无效");
                }
                else
                {
                    this.showMessage("Invalid timezone: " + timeZone, "Invalid timezone");
                }
                return;
            }
            bool bDaylightSaving = this.chbDaylightSavingTime.Checked;
            WriteToLog("Sync Local info to Mount", "Date: " + date + ", Time: " + time + ", TimeZone: " + timeZone + ", DaylingSavingTime: " + bDaylightSaving.ToString());
            // The daylight saving box is only logged; the last argument sent is always false.
            bool ret = TelescopeHardware.SyncMountByPC(date, time, iTimeZone, iTimeZoneMinute, false);
            WriteToLog("Sync Local info to Mount Result", ret.ToString());
            this.showSetRetResult("Set Local Time to Mount", ret);
            // After the sync, all values are re-read from the mount before the sync flag is
            // cleared and polling of the clock resumes.
            this.GetInitValue();
            this.m_bIsGetFromPcAndSyncToMount = false;
        }

        /// <summary>
        /// Checks the sign, the three marks and the ranges, then splits the text. The sign is kept
        /// apart from the degrees, so "-0°30'00"" keeps its negative flag even though the degree
        /// value parses to 0. Each failure is logged and returns false with zeroed outputs.
        /// </summary>
        private bool CheckLongiLatiText(string strText, string strType, out int nDegree, out int nMinute, out int nSecond, out bool bNegative)
        {
            this.WriteToLog("Set " + strType, strText);
            nDegree = 0;
            nMinute = 0;
            nSecond = 0;
            bNegative = false;
            if (!strText.Contains(DEGREE_TEXT))
            {
                this.WriteToLog("Set " + strType, strType + " must contains " + DEGREE_TEXT);
                return false;
            }
            if (!strText.Contains(MINUTE_TEXT))
            {
                this.WriteToLog("Set " + strType, strType + " must contains " + MINUTE_TEXT);
                return false;
            }
            if (!strText.Contains(SECOND_TEXT))
            {
                this.WriteToLog("Set " + strType, strType + " must contains " + SECOND_TEXT);
                return false;
            }
            if (!(strText.StartsWith("+") || strText.StartsWith("-")))
            {
                this.WriteToLog("Set " + strType, strType + " must startswith '+' or '-' ");
                return false;
            }
            if (strText.StartsWith("-"))
            {
                bNegative = true;
            }
            // Worked split of +116°23'45": the degree mark is at 4, so "+116" becomes 116; the
            // minute mark is at 7, so characters 5–6 give 23; the second mark is at 10, so
            // characters 8–9 give 45. Minutes and seconds must be 0–59.
            int degreeIndex = strText.IndexOf(DEGREE_TEXT);
            int degree;
            if (!int.TryParse(strText.Substring(0, degreeIndex), out degree))
            {
                this.WriteToLog("Set " + strType, strType + ": degree value is not correct");
                return false;
            }
            if (strType == "LONGITUDE")
            {
                if ((degree < -180) || (degree > 180))
                {
                    this.WriteToLog("Set " + strType, strType + ": degree value is not correct");
                    return false;
                }
            }
            else if ((degree < -90) || (degree > 90))
            {
                this.WriteToLog("Set " + strType, strType + ": degree value is not correct");
                return false;
            }
            int minuteIndex = strText.IndexOf(MINUTE_TEXT);
            int minute;
            if (!int.TryParse(strText.Substring(degreeIndex + 1, (minuteIndex - degreeIndex) - 1), out minute))
            {
                this.WriteToLog("Set " + strType, strType + ": minute value is not correct");
                return false;
            }
            if ((minute < 0) || (minute >= 60))
            {
                this.WriteToLog("Set " + strType, strType + ": minute value is not correct");
                return false;
            }
            int secondIndex = strText.IndexOf(SECOND_TEXT);
            int second;
            if (!int.TryParse(strText.Substring(minuteIndex + 1, (secondIndex - minuteIndex) - 1), out second))
            {
                this.WriteToLog("Set " + strType, strType + ": second value is not correct");
                return false;
            }
            if ((second < 0) || (second >= 60))
            {
                this.WriteToLog("Set " + strType, strType + ": second value is not correct");
                return false;
            }
            // Degrees are returned unsigned; the sign travels only in bNegative.
            nDegree = Math.Abs(degree);
            nMinute = minute;
            nSecond = second;
            return true;
        }

        /// <summary>
        /// Maps the list position to a track rate and sends it. This also runs when SetUI or
        /// GetInitValue changes the selection, not only on user clicks.
        /// </summary>
        private void cbTrackSpeed_SelectedIndexChanged(object sender, EventArgs e)
        {
            int selectedIndex = this.cbTrackSpeed.SelectedIndex;
            DataProc.TRACK_RATE trackRate;
            switch (selectedIndex)
            {
                case 0:
                    trackRate = DataProc.TRACK_RATE.driveSidereal;
                    break;

                case 1:
                    trackRate = DataProc.TRACK_RATE.driveLunar;
                    break;

                case 2:
                    trackRate = DataProc.TRACK_RATE.driveSolar;
                    break;
                default:
                    trackRate = DataProc.TRACK_RATE.driveSidereal;
                    break;
            }
            TelescopeHardware.SetTrackRate(trackRate);
        }

        private void chbDaylightSavingTime_Click(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Toggles log output in TelescopeHardware at once. The log-open button is shown only while
        /// saving is on; the saved flag itself is written later by SaveSettings.
        /// </summary>
        private void chkTrace_CheckedChanged(object sender, EventArgs e)
        {
            WriteToLog("Enable Log Saving", chkTrace.Checked.ToString());
            if (chkTrace.Checked)
            {
                this.btnOpenLog.Visible = true;
                TelescopeHardware.EnableLogOutput(true);
            }
            else
            {
                this.btnOpenLog.Visible = false;
                TelescopeHardware.EnableLogOutput(false);
            }
        }

        /// <summary>
        /// The rate comes from the position, not the text: index 4 ("0.5") gives (4 + 1) × 0.1 =
        /// 0.5. Reordering the items would change what is sent.
        /// </summary>
        private void cbGuidingRate_SelectedIndexChanged(object sender, EventArgs e)
        {
            string strRate = this.cbGuidingRate.Text;
            WriteToLog("Select guiding rate", strRate);
            double fRate = (this.cbGuidingRate.SelectedIndex + 1) * 0.1;
            WriteToLog("Set Guiding Rate to Mount", fRate.ToString());
            TelescopeHardware.SetGuideRate(fRate);
        }

        /// <summary>
        /// Opens the log folder in Explorer only when the path is longer than three characters;
        /// otherwise it reports the path as an access error.
        /// </summary>
        private void btnOpenLog_Click(object sender, EventArgs e)
        {
            string logFilePath = TelescopeHardware.GetLogFilePath();
            if (logFilePath.Length > 3)
            {
                Process.Start("Explorer.exe", logFilePath);
            }
            else
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    this.showMessage("打开目录失败: " + logFilePath, "访问错误");
                }
                else
                {
                    this.showMessage("Failed to open directory: " + logFilePath, "Access error");
                }
            }
        }

        /// <summary>
        /// Rescales the saved size by the ratio of today's scale to the saved one. For example, a
        /// saved width of 700 at scale 1.25 with today's scale of 1.0 gives a factor of 0.8 and a
        /// width of 560. A missing saved dimension uses the designer size instead.
        /// </summary>
        private void ChangeFormSize()
        {
            float currentScale = ((float)this.btnOpenLog.Height) / 23f;
            float savedScale = userSettings.Size_Scale;
            float scaleFactor = currentScale / savedScale;
            Size size = userSettings.Size_Default;
            if (size.Width > 0)
            {
                base.Width = (int)(size.Width * scaleFactor);
            }
            else
            {
                base.Width = this.m_fullFormSize.Width;
            }
            if (size.Height > 0)
            {
                base.Height = (int)(size.Height * scaleFactor);
            }
            else
            {
                base.Height = this.m_fullFormSize.Height;
            }
        }

        /// <summary>
        /// Acts only when the group is enabled, so the selections GetInitValue makes while the
        /// group is disabled are not sent back. Unchecking does nothing here, because the other
        /// button's handler sends its own choice.
        /// </summary>
        private void radioButtonBeforeMeridian_CheckedChanged(object sender, EventArgs e)
        {
            if (this.gbMeridianBehavior.Enabled)
            {
                if (this.radioButtonBeforeMeridian.Checked)
                {
                    this.comboBoxAfterMeridian.Enabled = false;
                    this.comboBoxBeforeMeridian.Enabled = true;
                    this.setBeforeMeridian();
                    this.WriteToLog("Select Radio Button Before Meridian", "");
                }
            }
        }

        /// <summary>
        /// Strips the trailing degree mark and sends the angle as a negative value for "before
        /// meridian". For example, "5°" becomes 5 and is sent as -5. An empty selection sends
        /// nothing, and only a successful send updates m_nLimitAngle.
        /// </summary>
        private void setBeforeMeridian()
        {
            if (this.gbMeridianBehavior.Enabled)
            {
                string strSelected = this.comboBoxBeforeMeridian.Text;
                if (strSelected != string.Empty)
                {
                    this.WriteToLog("Select Stop Track Angle ComboBox Before Meridian", strSelected);
                    int nAngle = Convert.ToInt32(strSelected.Remove(strSelected.Length - 1, 1));
                    if (!TelescopeHardware.SetMeridianFlipBehavior(false, false, -nAngle))
                    {
                        if (TelescopeHardware.m_bIsChinese)
                        {
                            this.showMessage("设置过中天跟踪设置", "错误");
                        }
                        else
                        {
                            this.showMessage("Set Meridian Track Setting", "Error");
                        }
                    }
                    else
                    {
                        this.m_nLimitAngle = nAngle;
                    }
                }
            }
        }

        private void comboBoxBeforeMeridian_SelectedIndexChanged(object sender, EventArgs e)
        {
            this.setBeforeMeridian();
        }

        private void radioButtonAfterMeridian_CheckedChanged(object sender, EventArgs e)
        {
            if (this.gbMeridianBehavior.Enabled)
            {
                if (this.radioButtonAfterMeridian.Checked)
                {
                    this.comboBoxAfterMeridian.Enabled = true;
                    this.comboBoxBeforeMeridian.Enabled = false;
                    this.setAfterMeridian();
                    this.WriteToLog("Select Radio Button After Meridian", "");
                }
            }
        }

        /// <summary>
        /// Same as setBeforeMeridian but sends the angle as a positive value with the after flag:
        /// "12°" is sent as 12.
        /// </summary>
        private void setAfterMeridian()
        {
            if (this.gbMeridianBehavior.Enabled)
            {
                string strSelected = this.comboBoxAfterMeridian.Text;
                if (strSelected != string.Empty)
                {
                    this.WriteToLog("Select Stop Track Angle ComboBox After Meridian", strSelected);
                    int nAngle = Convert.ToInt32(strSelected.Remove(strSelected.Length - 1, 1));
                    if (!TelescopeHardware.SetMeridianFlipBehavior(false, true, nAngle))
                    {
                        if (TelescopeHardware.m_bIsChinese)
                        {
                            this.showMessage("设置过中天跟踪设置", "错误");
                        }
                        else
                        {
                            this.showMessage("Set Meridian Track Setting", "Error");
                        }
                    }
                    else
                    {
                        this.m_nLimitAngle = nAngle;
                    }
                }
            }
        }

        private void comboBoxAfterMeridian_SelectedIndexChanged(object sender, EventArgs e)
        {
            this.setAfterMeridian();
        }

        /// <summary>
        /// Sends enable or disable only while the group is enabled, so firmware below 123 never
        /// gets these requests.
        /// </summary>
        private void chkAltitudeLimitOn_CheckedChanged(object sender, EventArgs e)
        {
            if (this.gbAltitudeLimit.Enabled)
            {
                if (this.chkEnableAltitudeLimit.Checked)
                {
                    TelescopeHardware.SetEnableAltitudeLimit();
                }
                else
                {
                    TelescopeHardware.SetDisableAltitudeLimit();
                }
            }
        }

        /// <summary>
        /// The decimal value is truncated to int before sending. On failure a message is shown; on
        /// success focus is moved away by calling lbRA.Focus().
        /// </summary>
        private void nudAltitudeUpperLimit_ValueChanged(object sender, EventArgs e)
        {
            if (this.gbAltitudeLimit.Enabled)
            {
                string str = this.nudAltitudeUpperLimit.Value.ToString();
                this.WriteToLog("Edit Altitude Upper Limit Angle", str);
                if (!TelescopeHardware.SetAltitudeUpperLimit((int)this.nudAltitudeUpperLimit.Value))
                {
                    if (TelescopeHardware.m_bIsChinese)
                    {
                        this.showMessage("设置高度角上限失败", "");
                    }
                    else
                    {
                        this.showMessage("Set Altitude Upper Limit Fail", "");
                    }
                }
                else
                {
                    this.lbRA.Focus();
                }
            }
        }

        private void nudAltitudeLowerLimit_ValueChanged(object sender, EventArgs e)
        {
            if (this.gbAltitudeLimit.Enabled)
            {
                string str = this.nudAltitudeLowerLimit.Value.ToString();
                this.WriteToLog("Edit Altitude Lower Limit Angle", str);
                if (!TelescopeHardware.SetAltitudeLowerLimit((int)this.nudAltitudeLowerLimit.Value))
                {
                    if (TelescopeHardware.m_bIsChinese)
                    {
                        this.showMessage("设置高度角下限失败", "");
                    }
                    else
                    {
                        this.showMessage("Set Altitude Lower Limit Fail", "");
                    }
                }
                else
                {
                    this.lbRA.Focus();
                }
            }
        }

        /// <summary>
        /// Sends the list position as the beep mode: 0 mute, 1 whisper, 2 loud, in the order
        /// InitTranslateText adds them.
        /// </summary>
        private void cbBeepMode_SelectedIndexChanged(object sender, EventArgs e)
        {
            string strBeepMode = this.cbBeepMode.Text;
            this.WriteToLog("Select Beep Mode", strBeepMode);
            if (!TelescopeHardware.SetBeepMode(this.cbBeepMode.SelectedIndex))
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    this.showMessage("设置蜂鸣器模式失败", "");
                }
                else
                {
                    this.showMessage("Set Beep Mode Fail", "");
                }
            }
        }

        /// <summary>
        /// Index 0 sends 720 and any other index sends 1440. Only a successful send notifies the
        /// owner through the callback.
        /// </summary>
        private void cbMaxMoveRate_SelectedIndexChanged(object sender, EventArgs e)
        {
            string strRate = this.cbMaxMoveRate.Text;
            this.WriteToLog("Select Max MoveRate", strRate);
            int nMaxMoveRate = (this.cbMaxMoveRate.SelectedIndex == 0) ? 720 : 1440;
            if (!TelescopeHardware.SetMaxMoveRate(nMaxMoveRate))
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    this.showMessage("设置最大限速失败", "");
                }
                else
                {
                    this.showMessage("Set Max MoveRate Fail", "");
                }
            }
            else
            {
                this.m_FreshfrmMainCallBack(nMaxMoveRate);
            }
        }

        /// <summary>
        /// Reports success or failure in a dialog either way, unlike most setters here, which stay
        /// silent on success.
        /// </summary>
        private void btnClearAlignData_Click(object sender, EventArgs e)
        {
            if (!TelescopeHardware.SetClearAlignData())
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    this.showMessage("设置清除多星校准数据失败", "");
                }
                else
                {
                    this.showMessage("Set Clear Align Data Fail", "");
                }
            }
            else if (TelescopeHardware.m_bIsChinese)
            {
                this.showMessage("设置清除多星校准数据成功", "");
            }
            else
            {
                this.showMessage("Set Clear Align Data Success", "");
            }
        }

        /// <summary>
        /// Asks for confirmation, then removes the dated log folders under the log path except
        /// today's. Errors during deletion are caught and only logged, so the user sees no message
        /// for them.
        /// </summary>
        private void btnDelLog_Click(object sender, EventArgs e)
        {
            DateTime nowTime = DateTime.Now;
            string formattedDateString = nowTime.ToString("yyyy-MM-dd");
            string strLogPath = TelescopeHardware.GetLogFilePath();
            // Appends today's folder name, "Logs yyyy-MM-dd". GetFileName of the result is that
            // folder name, the one to keep, and GetDirectoryName is the log path itself, whose
            // subfolders are scanned.
            strLogPath += @"\Logs " + formattedDateString;
            Console.WriteLine("strLogPath:" + strLogPath);
            if (strLogPath.Length > 3)
            {
                string lastDirectoryName = Path.GetFileName(strLogPath);
                Console.WriteLine("lastDirectoryName:" + lastDirectoryName);
                string ascomDirectory = Path.GetDirectoryName(strLogPath);
                Console.WriteLine("ascomDirectory:" + ascomDirectory);

                try
                {
                    // 检查ASCOM目录是否存在
                    if (Directory.Exists(ascomDirectory))
                    {
                        // 弹出确认对话框
                        string titleMessageDelete;
                        if (TelescopeHardware.m_bIsChinese)
                        {
                            titleMessageDelete = "您确定要删除日志吗 ？";
                        }
                        else
                        {
                            titleMessageDelete = "Are you sure you want to delete the log ?";
                        }
                        DialogResult result = System.Windows.Forms.MessageBox.Show(titleMessageDelete, "Delete Log", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                        if (result == DialogResult.Yes)
                        {
                            // 获取目录信息
                            DirectoryInfo di = new DirectoryInfo(ascomDirectory);
                            // 遍历各层目录及文件
                            System.Array array = Directory.GetFileSystemEntries(ascomDirectory);
                            foreach (DirectoryInfo fi in di.GetDirectories())
                            {
                                // Every daily log folder except today's is deleted; other folders
                                // stay. Only files directly inside each folder are removed, so a
                                // folder containing subfolders makes Delete throw, which lands in
                                // the catch block.
                                if (fi.Name.StartsWith("Logs ") && fi.Name != lastDirectoryName)
                                {
                                    // 删除各文件
                                    foreach (FileInfo fileInfo in fi.GetFiles())
                                    {
                                        // Delete the file
                                        fileInfo.Delete();
                                    }
                                    // 删除子文件夹
                                    fi.Delete();
                                }
                            }
                            if (TelescopeHardware.m_bIsChinese)
                            {
                                this.showMessage("删除日志成功", "");
                            }
                            else
                            {
                                this.showMessage("Succeeded in deleting logs", "");
                            }
                            Console.WriteLine("删除成功！");
                        }
                        else
                        {
                            if (TelescopeHardware.m_bIsChinese)
                            {
                                WriteToLog("", "删除操作已取消");
                            }
                            else
                            {
                                WriteToLog("", "The deletion operation has been cancelled");
                            }
                        }
                    }
                    else
                    {
                        Console.WriteLine("ASCOM 目录不存在。");
                    }
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.Message + "删除文件时发生错误：");
                    if (TelescopeHardware.m_bIsChinese)
                    {
                        this.WriteToLog(ex.Message, "删除文件时发生错误");
                    }
                    else
                    {
                        this.WriteToLog(ex.Message, "An error occurred while deleting the file:");
                    }
                }
            }
            else
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    this.showMessage("删除失败: " + strLogPath, "访问错误");
                }
                else
                {
                    this.showMessage("Failed to delete Log: " + strLogPath, "Access error");
                }
            }
        }

        /// <summary>
        /// Converts the altitude typed in tbRAPark and the azimuth in tbDecPark into RA and Dec
        /// strings for a custom park, using the site latitude and current LST shown in the form.
        /// Only userSettings is changed; nothing is sent to the mount here.
        /// </summary>
        private void btnSetPark_Click(object sender, EventArgs e)
        {
            //纬度 θ
            double degrees = 0;
            double minutes = 0;
            double seconds = 0;
            bool isPositive = false;
            string strLati = this.tbLatitude.Text;
            LatitudeToInt(strLati, out degrees, out minutes, out seconds, out isPositive);
            double phi = DMStoDecimalDegrees((int)degrees, (int)minutes, (int)seconds, isPositive);
            Console.WriteLine("纬度--DLat:::" + phi.ToString());

            string text = this.tbRAPark.Text;
            // 设定正则表达式来提取高度角度
            if (!LatitudeToInt(text, out degrees, out minutes, out seconds, out isPositive))
            {
                return;
            }
            // 解析匹配结果并转换成十进制
            int upperLimit = int.Parse(nudAltitudeUpperLimit.Value.ToString());
            int lowerLimit = int.Parse(nudAltitudeLowerLimit.Value.ToString());
            if (chkEnableAltitudeLimit.Checked)
            {
                if (degrees > upperLimit || degrees < lowerLimit)
                {
                    if (TelescopeHardware.m_bIsChinese)
                    {
                        System.Windows.Forms.MessageBox.Show("设置失败，启用了高度角限位，高度角不在范围内。");
                    }
                    else
                    {
                        System.Windows.Forms.MessageBox.Show("Setting failed. The height Angle limit is enabled. The height Angle is not in range.");
                    }
                    return;
                }
            }
            double dAltitude = DMStoDecimalDegrees((int)degrees, (int)minutes, (int)seconds, isPositive);
            Console.WriteLine("高度角--dAltitude:::" + dAltitude.ToString());



            // An azimuth typed without a sign gets '+', so it parses as a positive angle.
            text = this.tbDecPark.Text;
            // 设定正则表达式来提取方位角角度
            if (text[0] != '-' && text[0] != '+')
            {
                text = "+" + text;
            }
            if (!LatitudeToInt(text, out degrees, out minutes, out seconds, out isPositive))
            {
                return;
            }
            double Azimuth = DMStoDecimalDegrees((int)degrees, (int)minutes, (int)seconds, isPositive);
            Console.WriteLine("方位角--dAzimuth:::" + Azimuth.ToString());

            //恒星时 θ
            TimeSpan LST_TIM = TimeSpan.Parse(this.tbLST.Text);
            double LST = LST_TIM.TotalHours;
            Console.WriteLine("恒星时--LST::" + LST.ToString());
            double Dec = 0;
            double Ra = 0;
            double RA = 0;
            // ConvertHorToEqu returns an hour angle in degrees, and subtracting it from LST in
            // degrees gives RA. For example, LST 06:00:00 is 90°; with an hour angle of 30°, RA is
            // 60° / 15 = 4 h.
            ConvertHorToEqu(phi, dAltitude, Azimuth, out Ra, out Dec);
            RA = (DegRange(LST * 15.0 - Ra) / 15.0);
            Console.WriteLine(string.Format("得到 Dec: {0},和 Ra: {1}", Dec, RA));

            LST_TIM = TimeSpan.FromHours(RA);
            // RA lies in [0, 24) hours after DegRange and the division by 15, so the hh:mm:ss
            // format covers the value without a day part.
            string sRA = LST_TIM.ToString(@"hh\:mm\:ss");

            string sDec = DecimalDegreesToDMSString(Dec);
            Console.WriteLine("Sdec:::" + sDec);

            // Storing a custom park clears isDefPark. The values are then read back and compared,
            // and the dialog reports success only if the read-back strings equal what was written.
            userSettings.getOrSet_RA = sRA;
            userSettings.getOrSet_Dec = sDec;
            userSettings.isDefPark = false;

            string sra = userSettings.getOrSet_RA;
            string sdec = userSettings.getOrSet_Dec;

            if (sRA == sra && sDec == sdec)
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    System.Windows.Forms.MessageBox.Show("设置成功");
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("successfully set");
                }
            }
            else
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    System.Windows.Forms.MessageBox.Show("设置失败");
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("Setup failure！！！");
                }
            }
            WriteToLog("Set Custom Park", "Altitude:" + tbRAPark.Text + " Azimuth:" + tbDecPark.Text);

        }

        /// <summary>
        /// Clears the park flag and asks TelescopeHardware to refresh the park state in the main
        /// window; nothing is sent to the mount here.
        /// </summary>
        private void btnUnPark_Click(object sender, EventArgs e)
        {
            TelescopeHardware.isPark = false;
            TelescopeHardware.RefreshUI(TelescopeHardware.UI_ACTIONS.PARK, "");//刷新主界面中停放状态
        }

        /// <summary>
        /// Marks the default park as active; the stored custom RA and Dec strings are left in
        /// place.
        /// </summary>
        private void btnResetPark_Click(object sender, EventArgs e)
        {
            userSettings.isDefPark = true;
            if (userSettings.isDefPark)
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    System.Windows.Forms.MessageBox.Show("设置成功");
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("successfully set");
                }
            }
            else
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    System.Windows.Forms.MessageBox.Show("设置失败");
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("Setup failure！！！");
                }
            }
        }

        /// <summary>
        /// Same conversion as btnSetPark, but it takes the altitude and azimuth from the live boxes
        /// the polling thread fills, so the park becomes the mount's current position. The azimuth
        /// is always given a '+' sign before parsing.
        /// </summary>
        private void btnSetPark2_Click(object sender, EventArgs e)
        {
            //当前位置Park
            //纬度 θ
            double degrees = 0;
            double minutes = 0;
            double seconds = 0;
            bool isPositive = false;
            string strLati = this.tbLatitude.Text;
            if (!LatitudeToInt(strLati, out degrees, out minutes, out seconds, out isPositive))
            {
                return;
            }
            // Unlike btnSetPark, this path stops if the latitude text cannot be parsed.
            double phi = DMStoDecimalDegrees((int)degrees, (int)minutes, (int)seconds, isPositive);
            Console.WriteLine("纬度--DLat:::" + phi.ToString());

            //当前高度角
            string text = this.tbAltitude.Text;
            // 设定正则表达式来提取高度角度
            if (!LatitudeToInt(text, out degrees, out minutes, out seconds, out isPositive))
            {
                return;
            }
            // 解析匹配结果并转换成十进制
            double dAltitude = DMStoDecimalDegrees((int)degrees, (int)minutes, (int)seconds, isPositive);
            Console.WriteLine("高度角--dAltitude:::" + dAltitude.ToString());

            //当前方位角
            text = "+" + this.tbAzimuth.Text;

            // 设定正则表达式来提取方位角角度
            if (!LatitudeToInt(text, out degrees, out minutes, out seconds, out isPositive))
            {
                return;
            }
            double Azimuth = DMStoDecimalDegrees((int)degrees, (int)minutes, (int)seconds, isPositive);
            Console.WriteLine("方位角--dAzimuth:::" + Azimuth.ToString());

            //恒星时 θ
            TimeSpan LST_TIM = TimeSpan.Parse(this.tbLST.Text);
            double LST = LST_TIM.TotalHours;
            Console.WriteLine("恒星时--LST::" + LST.ToString());
            double Dec = 0;
            double Ra = 0;
            double RA = 0;
            // The mount's current position goes through the same horizontal-to-equatorial step and
            // LST subtraction as in btnSetPark.
            ConvertHorToEqu(phi, dAltitude, Azimuth, out Ra, out Dec);
            RA = (DegRange(LST * 15.0 - Ra) / 15.0);
            Console.WriteLine(string.Format("得到 Dec: {0},和 Ra: {1}", Dec, RA));

            LST_TIM = TimeSpan.FromHours(RA);
            string sRA = LST_TIM.ToString(@"hh\:mm\:ss");

            string sDec = DecimalDegreesToDMSString(Dec);
            Console.WriteLine("Sdec:::" + sDec);

            userSettings.getOrSet_RA = sRA;
            userSettings.getOrSet_Dec = sDec;
            userSettings.isDefPark = false;

            string sra = userSettings.getOrSet_RA;
            string sdec = userSettings.getOrSet_Dec;

            if (sRA == sra && sDec == sdec)
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    System.Windows.Forms.MessageBox.Show("设置成功");
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("successfully set");
                }
            }
            else
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    System.Windows.Forms.MessageBox.Show("设置失败");
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("Setup failure！！！");
                }
            }
            WriteToLog("Set Custom Park", "Altitude:" + tbRAPark.Text + " Azimuth:" + tbDecPark.Text);
        }


        // 将地平坐标转换为赤道坐标
        static void ConvertHorToEqu(double latitude, double Alt, double Azm, out double HA, out double Dec)
        {
            // 将纬度转换为弧度
            latitude = latitude * Math.PI / 180.0;
            // Inputs are converted to radians. Dec comes from sin Dec = sin Alt·sin φ + cos
            // Alt·cos φ·cos Az; for example, Alt 90° gives Dec equal to the latitude.
            Alt = Alt * Math.PI / 180.0;
            Azm = Azm * Math.PI / 180.0;
            //预计算正余弦积
            double sin_lat, cos_lat;
            cos_lat = Math.Cos(latitude);
            sin_lat = Math.Sin(latitude);
            double cAzm = Math.Cos(Azm);
            double sDec = Math.Sin(Alt) * sin_lat + Math.Cos(Alt) * cos_lat * cAzm;
            Dec = Math.Asin(sDec);
            double y = Math.Sin(Azm);
            // The angle is Atan2 of sin Az over cos Az·sin φ − tan Alt·cos φ, and 180° is added to
            // it. The result is in degrees, and callers fold it into range with DegRange.
            double x = cAzm * sin_lat - Math.Tan(Alt) * cos_lat;
            HA = Math.Atan2(y, x) * 180.0 / Math.PI;
            HA = HA + 180;
            Dec = Dec * 180.0 / Math.PI;
        }
        /// <summary>
        /// Folds an angle into [0, 360) by whole turns: -30 becomes 330 and 725 becomes 5.
        /// </summary>
        static double DegRange(double d)
        {
            while (d >= 360)
                d -= 360.0;
            while (d < 0)
                d += 360.0;
            return d;
        }
        // 将度分秒转换为十进制度
        static double DMStoDecimalDegrees(double degrees, double minutes, double seconds, bool isPositive)
        {
            // Combines the parts and applies the sign separately: 40, 30, 36 gives 40 + 0.5 + 0.01
            // = 40.51, or -40.51 when isPositive is false.
            double decimalDegrees = degrees + minutes / 60 + seconds / 3600;
            if (!isPositive)
            {
                return -decimalDegrees;
            }
            else
            {
                return decimalDegrees;
            }
        }

        /// <summary>
        /// Extracts sign, degrees, minutes and seconds from text such as -12°05'30". The pattern is
        /// not anchored, so the first match anywhere in the string is used. When nothing matches, a
        /// format-error dialog is shown and false is returned with zeroed outputs.
        /// </summary>
        private bool LatitudeToInt(string str, out double degrees, out double minutes, out double seconds, out bool isPositive)
        {
            degrees = 0;
            minutes = 0;
            seconds = 0;
            isPositive = false;
            string regexString = @"([+\-]?)(\d+)°(\d+)'(\d+)""";
            Match match = Regex.Match(str, regexString);
            Console.WriteLine("xxxxxx:::" + str);
            // 检查是否找到匹配项
            if (match.Success)
            {
                // 获取正负号
                string sign = match.Groups[1].Value[0].ToString();
                // Only an explicit '+' counts as positive, so callers add '+' to values they know
                // carry no sign.
                isPositive = sign == "+";

                // 获取度、分和秒
                degrees = int.Parse(match.Groups[2].Value);//度
                minutes = int.Parse(match.Groups[3].Value);//分
                seconds = int.Parse(match.Groups[4].ToString());//秒
                return true;
            }
            else
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    System.Windows.Forms.MessageBox.Show("输入格式错误！");
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("Input format error!");
                }
                return false;
            }
        }

        /// <summary>
        /// Inverse of DMStoDecimalDegrees with whole-number parts: 40.51 gives 40°, 0.51 × 60 =
        /// 30.6 gives 30', and 0.6 × 60 = 36 gives 36", so the result is +40°30'36". Zero and
        /// positive inputs get '+'.
        /// </summary>
        static string DecimalDegreesToDMSString(double decimalDegrees)
        {
            bool isPositive = decimalDegrees >= 0;
            decimalDegrees = Math.Abs(decimalDegrees);

            int degrees = (int)Math.Floor(decimalDegrees);
            double minutesDecimal = (decimalDegrees - degrees) * 60;
            int minutes = (int)Math.Floor(minutesDecimal);
            double secondsDecimal = (minutesDecimal - minutes) * 60;
            int seconds = (int)Math.Round(secondsDecimal);

            string sign = isPositive ? "+" : "-";
            return $"{sign}{degrees}°{minutes}'{seconds}\"";
        }

        /// <summary>
        /// Checked means 720 and unchecked means 1440, the same two values as the max-rate list, so
        /// both controls end up sending through SetMaxMoveRate and notifying the owner on success.
        /// </summary>
        private void chbHigeLoadMode_CheckedChanged(object sender, EventArgs e)
        {
            int nMaxMoveRate = (this.chbHigeLoadMode.Checked) ? 720 : 1440;

            if (!TelescopeHardware.SetMaxMoveRate(nMaxMoveRate))
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    this.showMessage("设置最大限速失败", "");
                }
                else
                {
                    this.showMessage("Set Max MoveRate Fail", "");
                }
            }
            else
            {
                this.m_FreshfrmMainCallBack(nMaxMoveRate);
            }
        }

        /// <summary>
        /// Disposes the designer's component container, which holds the tooltip and the one-shot
        /// timer, before the base form is disposed.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer-generated layout. It creates the controls, nests them in group boxes and wires
        /// their events to the handlers above. Here the designer limits are set (altitude 60–90 and
        /// 0–30, guide rates "0.1" to "0.9", meridian angles 0–15° before and 1–15° after), the
        /// timer interval is 300 ms, and the form starts centred with no minimize or maximize box.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SetupDialogForm));
            this.gbMountInfo = new System.Windows.Forms.GroupBox();
            this.lbHighLoad = new System.Windows.Forms.Label();
            this.chbHigeLoadMode = new System.Windows.Forms.CheckBox();
            this.tbVoltage = new System.Windows.Forms.TextBox();
            this.lbVoltage = new System.Windows.Forms.Label();
            this.chbDaylightSavingTime = new System.Windows.Forms.CheckBox();
            this.btnClearAlignData = new System.Windows.Forms.Button();
            this.cbMaxMoveRate = new System.Windows.Forms.ComboBox();
            this.lbMaxModeRate = new System.Windows.Forms.Label();
            this.lbTrackRate = new System.Windows.Forms.Label();
            this.cbTrackSpeed = new System.Windows.Forms.ComboBox();
            this.tbPier = new System.Windows.Forms.TextBox();
            this.btnSetLocalToMount = new System.Windows.Forms.Button();
            this.lbPier = new System.Windows.Forms.Label();
            this.tbLST = new System.Windows.Forms.TextBox();
            this.lbLST = new System.Windows.Forms.Label();
            this.tbLongitude = new System.Windows.Forms.TextBox();
            this.lbLongitude = new System.Windows.Forms.Label();
            this.tbAzimuth = new System.Windows.Forms.TextBox();
            this.lbAzimuth = new System.Windows.Forms.Label();
            this.tbLatitude = new System.Windows.Forms.TextBox();
            this.tbAltitude = new System.Windows.Forms.TextBox();
            this.lbAltitude = new System.Windows.Forms.Label();
            this.lbLatitude = new System.Windows.Forms.Label();
            this.tbDEC = new System.Windows.Forms.TextBox();
            this.lbDec = new System.Windows.Forms.Label();
            this.tbUTCOffset = new System.Windows.Forms.TextBox();
            this.tbRA = new System.Windows.Forms.TextBox();
            this.lbRA = new System.Windows.Forms.Label();
            this.lbUTCOffset = new System.Windows.Forms.Label();
            this.lbDate = new System.Windows.Forms.Label();
            this.tbDate = new System.Windows.Forms.TextBox();
            this.tbTime = new System.Windows.Forms.TextBox();
            this.lbTime = new System.Windows.Forms.Label();
            this.gbGuidingRate = new System.Windows.Forms.GroupBox();
            this.cbGuidingRate = new System.Windows.Forms.ComboBox();
            this.lbGuidingRate2 = new System.Windows.Forms.Label();
            this.lbGuidingRate1 = new System.Windows.Forms.Label();
            this.chkTrace = new System.Windows.Forms.CheckBox();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.chkEnableAltitudeLimit = new System.Windows.Forms.CheckBox();
            this.cbBeepMode = new System.Windows.Forms.ComboBox();
            this.nudAltitudeLowerLimit = new System.Windows.Forms.NumericUpDown();
            this.nudAltitudeUpperLimit = new System.Windows.Forms.NumericUpDown();
            this.lbAltitudeLowerLimit = new System.Windows.Forms.Label();
            this.lbAltitudeUpperLimit = new System.Windows.Forms.Label();
            this.btnOpenLog = new System.Windows.Forms.Button();
            this.gbLog = new System.Windows.Forms.GroupBox();
            this.btnDelLog = new System.Windows.Forms.Button();
            this.timerSingleShot = new System.Windows.Forms.Timer(this.components);
            this.gbMeridianBehavior = new System.Windows.Forms.GroupBox();
            this.labelMeridianAfter2 = new System.Windows.Forms.Label();
            this.labelMeridianAfter1 = new System.Windows.Forms.Label();
            this.labelMeridianBefore2 = new System.Windows.Forms.Label();
            this.labelMeridianBefore1 = new System.Windows.Forms.Label();
            this.comboBoxAfterMeridian = new System.Windows.Forms.ComboBox();
            this.comboBoxBeforeMeridian = new System.Windows.Forms.ComboBox();
            this.radioButtonAfterMeridian = new System.Windows.Forms.RadioButton();
            this.radioButtonBeforeMeridian = new System.Windows.Forms.RadioButton();
            this.gbAltitudeLimit = new System.Windows.Forms.GroupBox();
            this.gbBeep = new System.Windows.Forms.GroupBox();
            this.lbBeepMode = new System.Windows.Forms.Label();
            this.gbPark = new System.Windows.Forms.GroupBox();
            this.btnSetPark2 = new System.Windows.Forms.Button();
            this.btnResetPark = new System.Windows.Forms.Button();
            this.btnSetPark = new System.Windows.Forms.Button();
            this.tbDecPark = new System.Windows.Forms.TextBox();
            this.tbRAPark = new System.Windows.Forms.TextBox();
            this.lbAziPark = new System.Windows.Forms.Label();
            this.lbAltPark = new System.Windows.Forms.Label();
            this.gbMountInfo.SuspendLayout();
            this.gbGuidingRate.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudAltitudeLowerLimit)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.nudAltitudeUpperLimit)).BeginInit();
            this.gbLog.SuspendLayout();
            this.gbMeridianBehavior.SuspendLayout();
            this.gbAltitudeLimit.SuspendLayout();
            this.gbBeep.SuspendLayout();
            this.gbPark.SuspendLayout();
            this.SuspendLayout();
            // 
            // gbMountInfo
            // 
            this.gbMountInfo.Controls.Add(this.lbHighLoad);
            this.gbMountInfo.Controls.Add(this.chbHigeLoadMode);
            this.gbMountInfo.Controls.Add(this.tbVoltage);
            this.gbMountInfo.Controls.Add(this.lbVoltage);
            this.gbMountInfo.Controls.Add(this.chbDaylightSavingTime);
            this.gbMountInfo.Controls.Add(this.btnClearAlignData);
            this.gbMountInfo.Controls.Add(this.cbMaxMoveRate);
            this.gbMountInfo.Controls.Add(this.lbMaxModeRate);
            this.gbMountInfo.Controls.Add(this.lbTrackRate);
            this.gbMountInfo.Controls.Add(this.cbTrackSpeed);
            this.gbMountInfo.Controls.Add(this.tbPier);
            this.gbMountInfo.Controls.Add(this.btnSetLocalToMount);
            this.gbMountInfo.Controls.Add(this.lbPier);
            this.gbMountInfo.Controls.Add(this.tbLST);
            this.gbMountInfo.Controls.Add(this.lbLST);
            this.gbMountInfo.Controls.Add(this.tbLongitude);
            this.gbMountInfo.Controls.Add(this.lbLongitude);
            this.gbMountInfo.Controls.Add(this.tbAzimuth);
            this.gbMountInfo.Controls.Add(this.lbAzimuth);
            this.gbMountInfo.Controls.Add(this.tbLatitude);
            this.gbMountInfo.Controls.Add(this.tbAltitude);
            this.gbMountInfo.Controls.Add(this.lbAltitude);
            this.gbMountInfo.Controls.Add(this.lbLatitude);
            this.gbMountInfo.Controls.Add(this.tbDEC);
            this.gbMountInfo.Controls.Add(this.lbDec);
            this.gbMountInfo.Controls.Add(this.tbUTCOffset);
            this.gbMountInfo.Controls.Add(this.tbRA);
            this.gbMountInfo.Controls.Add(this.lbRA);
            this.gbMountInfo.Controls.Add(this.lbUTCOffset);
            this.gbMountInfo.Controls.Add(this.lbDate);
            this.gbMountInfo.Controls.Add(this.tbDate);
            this.gbMountInfo.Controls.Add(this.tbTime);
            this.gbMountInfo.Controls.Add(this.lbTime);
            this.gbMountInfo.Location = new System.Drawing.Point(12, 12);
            this.gbMountInfo.Name = "gbMountInfo";
            this.gbMountInfo.Size = new System.Drawing.Size(539, 340);
            this.gbMountInfo.TabIndex = 10;
            this.gbMountInfo.TabStop = false;
            this.gbMountInfo.Text = "Mount Info";
            // 
            // lbHighLoad
            // 
            this.lbHighLoad.AutoSize = true;
            this.lbHighLoad.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lbHighLoad.Location = new System.Drawing.Point(127, 314);
            this.lbHighLoad.Name = "lbHighLoad";
            this.lbHighLoad.Size = new System.Drawing.Size(13, 14);
            this.lbHighLoad.TabIndex = 34;
            this.lbHighLoad.Text = "?";
            // 
            // chbHigeLoadMode
            // 
            this.chbHigeLoadMode.AutoSize = true;
            this.chbHigeLoadMode.Location = new System.Drawing.Point(13, 313);
            this.chbHigeLoadMode.Name = "chbHigeLoadMode";
            this.chbHigeLoadMode.Size = new System.Drawing.Size(108, 16);
            this.chbHigeLoadMode.TabIndex = 33;
            this.chbHigeLoadMode.Text = "High Load Mode";
            this.chbHigeLoadMode.UseVisualStyleBackColor = true;
            this.chbHigeLoadMode.CheckedChanged += new System.EventHandler(this.chbHigeLoadMode_CheckedChanged);
            // 
            // tbVoltage
            // 
            this.tbVoltage.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.tbVoltage.Location = new System.Drawing.Point(392, 225);
            this.tbVoltage.Name = "tbVoltage";
            this.tbVoltage.ReadOnly = true;
            this.tbVoltage.Size = new System.Drawing.Size(107, 21);
            this.tbVoltage.TabIndex = 32;
            // 
            // lbVoltage
            // 
            this.lbVoltage.AutoSize = true;
            this.lbVoltage.Location = new System.Drawing.Point(303, 230);
            this.lbVoltage.Name = "lbVoltage";
            this.lbVoltage.Size = new System.Drawing.Size(89, 12);
            this.lbVoltage.TabIndex = 30;
            this.lbVoltage.Text = "input Voltage:";
            // 
            // chbDaylightSavingTime
            // 
            this.chbDaylightSavingTime.AutoSize = true;
            this.chbDaylightSavingTime.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.chbDaylightSavingTime.Location = new System.Drawing.Point(310, 285);
            this.chbDaylightSavingTime.Name = "chbDaylightSavingTime";
            this.chbDaylightSavingTime.Size = new System.Drawing.Size(141, 16);
            this.chbDaylightSavingTime.TabIndex = 23;
            this.chbDaylightSavingTime.Text = "Daylight Saving Time";
            this.chbDaylightSavingTime.UseVisualStyleBackColor = true;
            this.chbDaylightSavingTime.Visible = false;
            this.chbDaylightSavingTime.Click += new System.EventHandler(this.chbDaylightSavingTime_Click);
            // 
            // btnClearAlignData
            // 
            this.btnClearAlignData.Location = new System.Drawing.Point(82, 285);
            this.btnClearAlignData.Name = "btnClearAlignData";
            this.btnClearAlignData.Size = new System.Drawing.Size(131, 23);
            this.btnClearAlignData.TabIndex = 29;
            this.btnClearAlignData.Text = "Clear Align Data";
            this.btnClearAlignData.UseVisualStyleBackColor = true;
            this.btnClearAlignData.Click += new System.EventHandler(this.btnClearAlignData_Click);
            // 
            // cbMaxMoveRate
            // 
            this.cbMaxMoveRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbMaxMoveRate.FormattingEnabled = true;
            this.cbMaxMoveRate.Items.AddRange(new object[] {
            "Half Speed",
            "Full Speed"});
            this.cbMaxMoveRate.Location = new System.Drawing.Point(392, 256);
            this.cbMaxMoveRate.Name = "cbMaxMoveRate";
            this.cbMaxMoveRate.Size = new System.Drawing.Size(107, 20);
            this.cbMaxMoveRate.TabIndex = 2;
            this.cbMaxMoveRate.SelectedIndexChanged += new System.EventHandler(this.cbMaxMoveRate_SelectedIndexChanged);
            // 
            // lbMaxModeRate
            // 
            this.lbMaxModeRate.AutoSize = true;
            this.lbMaxModeRate.Location = new System.Drawing.Point(303, 259);
            this.lbMaxModeRate.Name = "lbMaxModeRate";
            this.lbMaxModeRate.Size = new System.Drawing.Size(89, 12);
            this.lbMaxModeRate.TabIndex = 28;
            this.lbMaxModeRate.Text = "Max Move Rate:";
            // 
            // lbTrackRate
            // 
            this.lbTrackRate.AutoSize = true;
            this.lbTrackRate.Location = new System.Drawing.Point(17, 262);
            this.lbTrackRate.Name = "lbTrackRate";
            this.lbTrackRate.Size = new System.Drawing.Size(65, 12);
            this.lbTrackRate.TabIndex = 27;
            this.lbTrackRate.Text = "TrackRate:";
            // 
            // cbTrackSpeed
            // 
            this.cbTrackSpeed.BackColor = System.Drawing.SystemColors.Control;
            this.cbTrackSpeed.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbTrackSpeed.FormattingEnabled = true;
            this.cbTrackSpeed.Location = new System.Drawing.Point(82, 259);
            this.cbTrackSpeed.Name = "cbTrackSpeed";
            this.cbTrackSpeed.Size = new System.Drawing.Size(131, 20);
            this.cbTrackSpeed.TabIndex = 26;
            this.cbTrackSpeed.SelectedIndexChanged += new System.EventHandler(this.cbTrackSpeed_SelectedIndexChanged);
            // 
            // tbPier
            // 
            this.tbPier.Location = new System.Drawing.Point(82, 222);
            this.tbPier.Name = "tbPier";
            this.tbPier.ReadOnly = true;
            this.tbPier.Size = new System.Drawing.Size(131, 21);
            this.tbPier.TabIndex = 11;
            // 
            // btnSetLocalToMount
            // 
            this.btnSetLocalToMount.Location = new System.Drawing.Point(305, 285);
            this.btnSetLocalToMount.Name = "btnSetLocalToMount";
            this.btnSetLocalToMount.Size = new System.Drawing.Size(194, 23);
            this.btnSetLocalToMount.TabIndex = 21;
            this.btnSetLocalToMount.Text = "Sync from PC to mount";
            this.btnSetLocalToMount.UseVisualStyleBackColor = true;
            this.btnSetLocalToMount.Click += new System.EventHandler(this.btnSyncFromPC_Click);
            // 
            // lbPier
            // 
            this.lbPier.AutoSize = true;
            this.lbPier.Location = new System.Drawing.Point(17, 225);
            this.lbPier.Name = "lbPier";
            this.lbPier.Size = new System.Drawing.Size(35, 12);
            this.lbPier.TabIndex = 10;
            this.lbPier.Text = "Pier:";
            // 
            // tbLST
            // 
            this.tbLST.Location = new System.Drawing.Point(82, 184);
            this.tbLST.Name = "tbLST";
            this.tbLST.ReadOnly = true;
            this.tbLST.Size = new System.Drawing.Size(131, 21);
            this.tbLST.TabIndex = 9;
            // 
            // lbLST
            // 
            this.lbLST.AutoSize = true;
            this.lbLST.Location = new System.Drawing.Point(17, 187);
            this.lbLST.Name = "lbLST";
            this.lbLST.Size = new System.Drawing.Size(29, 12);
            this.lbLST.TabIndex = 8;
            this.lbLST.Text = "LST:";
            // 
            // tbLongitude
            // 
            this.tbLongitude.Location = new System.Drawing.Point(368, 184);
            this.tbLongitude.Name = "tbLongitude";
            this.tbLongitude.Size = new System.Drawing.Size(131, 21);
            this.tbLongitude.TabIndex = 19;
            this.tbLongitude.MouseClick += new System.Windows.Forms.MouseEventHandler(this.tbLongitude_MouseClick);
            this.tbLongitude.Enter += new System.EventHandler(this.tbLongitude_Enter);
            this.tbLongitude.KeyUp += new System.Windows.Forms.KeyEventHandler(this.tbLongitude_KeyUp);
            this.tbLongitude.Leave += new System.EventHandler(this.tbLongitude_Leave);
            // 
            // lbLongitude
            // 
            this.lbLongitude.AutoSize = true;
            this.lbLongitude.Location = new System.Drawing.Point(303, 187);
            this.lbLongitude.Name = "lbLongitude";
            this.lbLongitude.Size = new System.Drawing.Size(65, 12);
            this.lbLongitude.TabIndex = 18;
            this.lbLongitude.Text = "Longitude:";
            // 
            // tbAzimuth
            // 
            this.tbAzimuth.Location = new System.Drawing.Point(82, 146);
            this.tbAzimuth.Name = "tbAzimuth";
            this.tbAzimuth.ReadOnly = true;
            this.tbAzimuth.Size = new System.Drawing.Size(131, 21);
            this.tbAzimuth.TabIndex = 7;
            // 
            // lbAzimuth
            // 
            this.lbAzimuth.AutoSize = true;
            this.lbAzimuth.Location = new System.Drawing.Point(17, 149);
            this.lbAzimuth.Name = "lbAzimuth";
            this.lbAzimuth.Size = new System.Drawing.Size(53, 12);
            this.lbAzimuth.TabIndex = 6;
            this.lbAzimuth.Text = "Azimuth:";
            // 
            // tbLatitude
            // 
            this.tbLatitude.Location = new System.Drawing.Point(368, 146);
            this.tbLatitude.Name = "tbLatitude";
            this.tbLatitude.Size = new System.Drawing.Size(131, 21);
            this.tbLatitude.TabIndex = 17;
            this.tbLatitude.MouseClick += new System.Windows.Forms.MouseEventHandler(this.tbLatitude_MouseClick);
            this.tbLatitude.Enter += new System.EventHandler(this.tbLatitude_Enter);
            this.tbLatitude.KeyUp += new System.Windows.Forms.KeyEventHandler(this.tbLatitude_KeyUp);
            this.tbLatitude.Leave += new System.EventHandler(this.tbLatitude_Leave);
            // 
            // tbAltitude
            // 
            this.tbAltitude.Location = new System.Drawing.Point(82, 108);
            this.tbAltitude.Name = "tbAltitude";
            this.tbAltitude.ReadOnly = true;
            this.tbAltitude.Size = new System.Drawing.Size(131, 21);
            this.tbAltitude.TabIndex = 5;
            // 
            // lbAltitude
            // 
            this.lbAltitude.AutoSize = true;
            this.lbAltitude.Location = new System.Drawing.Point(17, 111);
            this.lbAltitude.Name = "lbAltitude";
            this.lbAltitude.Size = new System.Drawing.Size(59, 12);
            this.lbAltitude.TabIndex = 4;
            this.lbAltitude.Text = "Altitude:";
            // 
            // lbLatitude
            // 
            this.lbLatitude.AutoSize = true;
            this.lbLatitude.Location = new System.Drawing.Point(303, 149);
            this.lbLatitude.Name = "lbLatitude";
            this.lbLatitude.Size = new System.Drawing.Size(59, 12);
            this.lbLatitude.TabIndex = 16;
            this.lbLatitude.Text = "Latitude:";
            // 
            // tbDEC
            // 
            this.tbDEC.Location = new System.Drawing.Point(82, 68);
            this.tbDEC.Name = "tbDEC";
            this.tbDEC.ReadOnly = true;
            this.tbDEC.Size = new System.Drawing.Size(131, 21);
            this.tbDEC.TabIndex = 3;
            // 
            // lbDec
            // 
            this.lbDec.AutoSize = true;
            this.lbDec.Location = new System.Drawing.Point(17, 71);
            this.lbDec.Name = "lbDec";
            this.lbDec.Size = new System.Drawing.Size(29, 12);
            this.lbDec.TabIndex = 2;
            this.lbDec.Text = "Dec:";
            // 
            // tbUTCOffset
            // 
            this.tbUTCOffset.Location = new System.Drawing.Point(368, 108);
            this.tbUTCOffset.Name = "tbUTCOffset";
            this.tbUTCOffset.ReadOnly = true;
            this.tbUTCOffset.Size = new System.Drawing.Size(131, 21);
            this.tbUTCOffset.TabIndex = 15;
            // 
            // tbRA
            // 
            this.tbRA.Location = new System.Drawing.Point(82, 29);
            this.tbRA.Name = "tbRA";
            this.tbRA.ReadOnly = true;
            this.tbRA.Size = new System.Drawing.Size(131, 21);
            this.tbRA.TabIndex = 1;
            // 
            // lbRA
            // 
            this.lbRA.AutoSize = true;
            this.lbRA.Location = new System.Drawing.Point(17, 32);
            this.lbRA.Name = "lbRA";
            this.lbRA.Size = new System.Drawing.Size(23, 12);
            this.lbRA.TabIndex = 0;
            this.lbRA.Text = "RA:";
            // 
            // lbUTCOffset
            // 
            this.lbUTCOffset.AutoSize = true;
            this.lbUTCOffset.Location = new System.Drawing.Point(303, 111);
            this.lbUTCOffset.Name = "lbUTCOffset";
            this.lbUTCOffset.Size = new System.Drawing.Size(71, 12);
            this.lbUTCOffset.TabIndex = 14;
            this.lbUTCOffset.Text = "UTC Offset:";
            // 
            // lbDate
            // 
            this.lbDate.AutoSize = true;
            this.lbDate.Location = new System.Drawing.Point(303, 32);
            this.lbDate.Name = "lbDate";
            this.lbDate.Size = new System.Drawing.Size(35, 12);
            this.lbDate.TabIndex = 10;
            this.lbDate.Text = "Date:";
            // 
            // tbDate
            // 
            this.tbDate.Location = new System.Drawing.Point(368, 32);
            this.tbDate.Name = "tbDate";
            this.tbDate.ReadOnly = true;
            this.tbDate.Size = new System.Drawing.Size(131, 21);
            this.tbDate.TabIndex = 11;
            // 
            // tbTime
            // 
            this.tbTime.Location = new System.Drawing.Point(368, 68);
            this.tbTime.Name = "tbTime";
            this.tbTime.ReadOnly = true;
            this.tbTime.Size = new System.Drawing.Size(131, 21);
            this.tbTime.TabIndex = 13;
            // 
            // lbTime
            // 
            this.lbTime.AutoSize = true;
            this.lbTime.Location = new System.Drawing.Point(303, 71);
            this.lbTime.Name = "lbTime";
            this.lbTime.Size = new System.Drawing.Size(35, 12);
            this.lbTime.TabIndex = 12;
            this.lbTime.Text = "Time:";
            // 
            // gbGuidingRate
            // 
            this.gbGuidingRate.Controls.Add(this.cbGuidingRate);
            this.gbGuidingRate.Controls.Add(this.lbGuidingRate2);
            this.gbGuidingRate.Controls.Add(this.lbGuidingRate1);
            this.gbGuidingRate.Location = new System.Drawing.Point(12, 361);
            this.gbGuidingRate.Name = "gbGuidingRate";
            this.gbGuidingRate.Size = new System.Drawing.Size(246, 71);
            this.gbGuidingRate.TabIndex = 15;
            this.gbGuidingRate.TabStop = false;
            this.gbGuidingRate.Text = "Guiding Rate";
            // 
            // cbGuidingRate
            // 
            this.cbGuidingRate.BackColor = System.Drawing.SystemColors.Control;
            this.cbGuidingRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbGuidingRate.FormattingEnabled = true;
            this.cbGuidingRate.Items.AddRange(new object[] {
            "0.1",
            "0.2",
            "0.3",
            "0.4",
            "0.5",
            "0.6",
            "0.7",
            "0.8",
            "0.9"});
            this.cbGuidingRate.Location = new System.Drawing.Point(94, 29);
            this.cbGuidingRate.Name = "cbGuidingRate";
            this.cbGuidingRate.Size = new System.Drawing.Size(74, 20);
            this.cbGuidingRate.TabIndex = 19;
            this.cbGuidingRate.SelectedIndexChanged += new System.EventHandler(this.cbGuidingRate_SelectedIndexChanged);
            // 
            // lbGuidingRate2
            // 
            this.lbGuidingRate2.AutoSize = true;
            this.lbGuidingRate2.Location = new System.Drawing.Point(176, 32);
            this.lbGuidingRate2.Name = "lbGuidingRate2";
            this.lbGuidingRate2.Size = new System.Drawing.Size(65, 12);
            this.lbGuidingRate2.TabIndex = 2;
            this.lbGuidingRate2.Text = "x Sidereal";
            // 
            // lbGuidingRate1
            // 
            this.lbGuidingRate1.AutoSize = true;
            this.lbGuidingRate1.Location = new System.Drawing.Point(11, 32);
            this.lbGuidingRate1.Name = "lbGuidingRate1";
            this.lbGuidingRate1.Size = new System.Drawing.Size(77, 12);
            this.lbGuidingRate1.TabIndex = 0;
            this.lbGuidingRate1.Text = "Guiding Rate";
            // 
            // chkTrace
            // 
            this.chkTrace.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.chkTrace.AutoSize = true;
            this.chkTrace.Location = new System.Drawing.Point(14, 30);
            this.chkTrace.Name = "chkTrace";
            this.chkTrace.Size = new System.Drawing.Size(72, 16);
            this.chkTrace.TabIndex = 18;
            this.chkTrace.Text = "Save Log";
            this.chkTrace.UseVisualStyleBackColor = true;
            this.chkTrace.CheckedChanged += new System.EventHandler(this.chkTrace_CheckedChanged);
            // 
            // toolTip1
            // 
            this.toolTip1.AutomaticDelay = 100;
            this.toolTip1.AutoPopDelay = 5000;
            this.toolTip1.InitialDelay = 300;
            this.toolTip1.ReshowDelay = 20;
            this.toolTip1.ShowAlways = true;
            // 
            // chkEnableAltitudeLimit
            // 
            this.chkEnableAltitudeLimit.AutoSize = true;
            this.chkEnableAltitudeLimit.Location = new System.Drawing.Point(55, 20);
            this.chkEnableAltitudeLimit.Name = "chkEnableAltitudeLimit";
            this.chkEnableAltitudeLimit.Size = new System.Drawing.Size(150, 16);
            this.chkEnableAltitudeLimit.TabIndex = 4;
            this.chkEnableAltitudeLimit.Text = "Enable Altitude Limit";
            this.chkEnableAltitudeLimit.UseVisualStyleBackColor = true;
            this.chkEnableAltitudeLimit.CheckedChanged += new System.EventHandler(this.chkAltitudeLimitOn_CheckedChanged);
            // 
            // cbBeepMode
            // 
            this.cbBeepMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbBeepMode.FormattingEnabled = true;
            this.cbBeepMode.Items.AddRange(new object[] {
            "Mute",
            "Whisper",
            "Loud"});
            this.cbBeepMode.Location = new System.Drawing.Point(119, 33);
            this.cbBeepMode.Name = "cbBeepMode";
            this.cbBeepMode.Size = new System.Drawing.Size(93, 20);
            this.cbBeepMode.TabIndex = 0;
            this.cbBeepMode.SelectedIndexChanged += new System.EventHandler(this.cbBeepMode_SelectedIndexChanged);
            // 
            // nudAltitudeLowerLimit
            // 
            this.nudAltitudeLowerLimit.Location = new System.Drawing.Point(15, 70);
            this.nudAltitudeLowerLimit.Maximum = new decimal(new int[] {
            30,
            0,
            0,
            0});
            this.nudAltitudeLowerLimit.Name = "nudAltitudeLowerLimit";
            this.nudAltitudeLowerLimit.Size = new System.Drawing.Size(76, 21);
            this.nudAltitudeLowerLimit.TabIndex = 2;
            this.nudAltitudeLowerLimit.ValueChanged += new System.EventHandler(this.nudAltitudeLowerLimit_ValueChanged);
            // 
            // nudAltitudeUpperLimit
            // 
            this.nudAltitudeUpperLimit.Location = new System.Drawing.Point(15, 45);
            this.nudAltitudeUpperLimit.Maximum = new decimal(new int[] {
            90,
            0,
            0,
            0});
            this.nudAltitudeUpperLimit.Minimum = new decimal(new int[] {
            60,
            0,
            0,
            0});
            this.nudAltitudeUpperLimit.Name = "nudAltitudeUpperLimit";
            this.nudAltitudeUpperLimit.Size = new System.Drawing.Size(76, 21);
            this.nudAltitudeUpperLimit.TabIndex = 0;
            this.nudAltitudeUpperLimit.Value = new decimal(new int[] {
            60,
            0,
            0,
            0});
            this.nudAltitudeUpperLimit.ValueChanged += new System.EventHandler(this.nudAltitudeUpperLimit_ValueChanged);
            // 
            // lbAltitudeLowerLimit
            // 
            this.lbAltitudeLowerLimit.AutoSize = true;
            this.lbAltitudeLowerLimit.Location = new System.Drawing.Point(97, 74);
            this.lbAltitudeLowerLimit.Name = "lbAltitudeLowerLimit";
            this.lbAltitudeLowerLimit.Size = new System.Drawing.Size(137, 12);
            this.lbAltitudeLowerLimit.TabIndex = 3;
            this.lbAltitudeLowerLimit.Text = "Lower Limit(0°- 30°)";
            // 
            // lbAltitudeUpperLimit
            // 
            this.lbAltitudeUpperLimit.AutoSize = true;
            this.lbAltitudeUpperLimit.Location = new System.Drawing.Point(97, 49);
            this.lbAltitudeUpperLimit.Name = "lbAltitudeUpperLimit";
            this.lbAltitudeUpperLimit.Size = new System.Drawing.Size(143, 12);
            this.lbAltitudeUpperLimit.TabIndex = 1;
            this.lbAltitudeUpperLimit.Text = "Upper Limit(60°- 90°)";
            // 
            // btnOpenLog
            // 
            this.btnOpenLog.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.btnOpenLog.Location = new System.Drawing.Point(92, 26);
            this.btnOpenLog.Name = "btnOpenLog";
            this.btnOpenLog.Size = new System.Drawing.Size(93, 23);
            this.btnOpenLog.TabIndex = 19;
            this.btnOpenLog.Text = "Open Log";
            this.btnOpenLog.UseVisualStyleBackColor = true;
            this.btnOpenLog.Click += new System.EventHandler(this.btnOpenLog_Click);
            // 
            // gbLog
            // 
            this.gbLog.Controls.Add(this.btnDelLog);
            this.gbLog.Controls.Add(this.chkTrace);
            this.gbLog.Controls.Add(this.btnOpenLog);
            this.gbLog.Location = new System.Drawing.Point(264, 361);
            this.gbLog.Name = "gbLog";
            this.gbLog.Size = new System.Drawing.Size(287, 71);
            this.gbLog.TabIndex = 20;
            this.gbLog.TabStop = false;
            this.gbLog.Text = "Log";
            // 
            // btnDelLog
            // 
            this.btnDelLog.Location = new System.Drawing.Point(191, 26);
            this.btnDelLog.Name = "btnDelLog";
            this.btnDelLog.Size = new System.Drawing.Size(88, 23);
            this.btnDelLog.TabIndex = 20;
            this.btnDelLog.Text = "Delete Log";
            this.btnDelLog.UseVisualStyleBackColor = true;
            this.btnDelLog.Click += new System.EventHandler(this.btnDelLog_Click);
            // 
            // timerSingleShot
            // 
            this.timerSingleShot.Interval = 300;
            this.timerSingleShot.Tick += new System.EventHandler(this.timerSingleShot_Tick);
            // 
            // gbMeridianBehavior
            // 
            this.gbMeridianBehavior.Controls.Add(this.labelMeridianAfter2);
            this.gbMeridianBehavior.Controls.Add(this.labelMeridianAfter1);
            this.gbMeridianBehavior.Controls.Add(this.labelMeridianBefore2);
            this.gbMeridianBehavior.Controls.Add(this.labelMeridianBefore1);
            this.gbMeridianBehavior.Controls.Add(this.comboBoxAfterMeridian);
            this.gbMeridianBehavior.Controls.Add(this.comboBoxBeforeMeridian);
            this.gbMeridianBehavior.Controls.Add(this.radioButtonAfterMeridian);
            this.gbMeridianBehavior.Controls.Add(this.radioButtonBeforeMeridian);
            this.gbMeridianBehavior.Location = new System.Drawing.Point(264, 438);
            this.gbMeridianBehavior.Name = "gbMeridianBehavior";
            this.gbMeridianBehavior.Size = new System.Drawing.Size(287, 99);
            this.gbMeridianBehavior.TabIndex = 21;
            this.gbMeridianBehavior.TabStop = false;
            this.gbMeridianBehavior.Text = "Meridian Track Setting";
            // 
            // labelMeridianAfter2
            // 
            this.labelMeridianAfter2.AutoSize = true;
            this.labelMeridianAfter2.Location = new System.Drawing.Point(184, 69);
            this.labelMeridianAfter2.Name = "labelMeridianAfter2";
            this.labelMeridianAfter2.Size = new System.Drawing.Size(89, 12);
            this.labelMeridianAfter2.TabIndex = 9;
            this.labelMeridianAfter2.Text = "after meridian";
            // 
            // labelMeridianAfter1
            // 
            this.labelMeridianAfter1.AutoSize = true;
            this.labelMeridianAfter1.Location = new System.Drawing.Point(26, 69);
            this.labelMeridianAfter1.Name = "labelMeridianAfter1";
            this.labelMeridianAfter1.Size = new System.Drawing.Size(101, 12);
            this.labelMeridianAfter1.TabIndex = 8;
            this.labelMeridianAfter1.Text = "Stop tracking at";
            // 
            // labelMeridianBefore2
            // 
            this.labelMeridianBefore2.AutoSize = true;
            this.labelMeridianBefore2.Location = new System.Drawing.Point(184, 35);
            this.labelMeridianBefore2.Name = "labelMeridianBefore2";
            this.labelMeridianBefore2.Size = new System.Drawing.Size(95, 12);
            this.labelMeridianBefore2.TabIndex = 7;
            this.labelMeridianBefore2.Text = "before meridian";
            // 
            // labelMeridianBefore1
            // 
            this.labelMeridianBefore1.AutoSize = true;
            this.labelMeridianBefore1.Location = new System.Drawing.Point(26, 35);
            this.labelMeridianBefore1.Name = "labelMeridianBefore1";
            this.labelMeridianBefore1.Size = new System.Drawing.Size(101, 12);
            this.labelMeridianBefore1.TabIndex = 6;
            this.labelMeridianBefore1.Text = "Stop tracking at";
            // 
            // comboBoxAfterMeridian
            // 
            this.comboBoxAfterMeridian.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxAfterMeridian.FormattingEnabled = true;
            this.comboBoxAfterMeridian.Items.AddRange(new object[] {
            "1°",
            "2°",
            "3°",
            "4°",
            "5°",
            "6°",
            "7°",
            "8°",
            "9°",
            "10°",
            "11°",
            "12°",
            "13°",
            "14°",
            "15°"});
            this.comboBoxAfterMeridian.Location = new System.Drawing.Point(133, 66);
            this.comboBoxAfterMeridian.Name = "comboBoxAfterMeridian";
            this.comboBoxAfterMeridian.Size = new System.Drawing.Size(45, 20);
            this.comboBoxAfterMeridian.TabIndex = 5;
            this.comboBoxAfterMeridian.SelectedIndexChanged += new System.EventHandler(this.comboBoxAfterMeridian_SelectedIndexChanged);
            // 
            // comboBoxBeforeMeridian
            // 
            this.comboBoxBeforeMeridian.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxBeforeMeridian.FormattingEnabled = true;
            this.comboBoxBeforeMeridian.Items.AddRange(new object[] {
            "0°",
            "1°",
            "2°",
            "3°",
            "4°",
            "5°",
            "6°",
            "7°",
            "8°",
            "9°",
            "10°",
            "11°",
            "12°",
            "13°",
            "14°",
            "15°"});
            this.comboBoxBeforeMeridian.Location = new System.Drawing.Point(133, 32);
            this.comboBoxBeforeMeridian.Name = "comboBoxBeforeMeridian";
            this.comboBoxBeforeMeridian.Size = new System.Drawing.Size(45, 20);
            this.comboBoxBeforeMeridian.TabIndex = 4;
            this.comboBoxBeforeMeridian.SelectedIndexChanged += new System.EventHandler(this.comboBoxBeforeMeridian_SelectedIndexChanged);
            // 
            // radioButtonAfterMeridian
            // 
            this.radioButtonAfterMeridian.AutoSize = true;
            this.radioButtonAfterMeridian.Location = new System.Drawing.Point(6, 69);
            this.radioButtonAfterMeridian.Name = "radioButtonAfterMeridian";
            this.radioButtonAfterMeridian.Size = new System.Drawing.Size(14, 13);
            this.radioButtonAfterMeridian.TabIndex = 1;
            this.radioButtonAfterMeridian.TabStop = true;
            this.radioButtonAfterMeridian.UseVisualStyleBackColor = true;
            this.radioButtonAfterMeridian.CheckedChanged += new System.EventHandler(this.radioButtonAfterMeridian_CheckedChanged);
            // 
            // radioButtonBeforeMeridian
            // 
            this.radioButtonBeforeMeridian.AutoSize = true;
            this.radioButtonBeforeMeridian.Location = new System.Drawing.Point(6, 35);
            this.radioButtonBeforeMeridian.Name = "radioButtonBeforeMeridian";
            this.radioButtonBeforeMeridian.Size = new System.Drawing.Size(14, 13);
            this.radioButtonBeforeMeridian.TabIndex = 0;
            this.radioButtonBeforeMeridian.TabStop = true;
            this.radioButtonBeforeMeridian.UseVisualStyleBackColor = true;
            this.radioButtonBeforeMeridian.CheckedChanged += new System.EventHandler(this.radioButtonBeforeMeridian_CheckedChanged);
            // 
            // gbAltitudeLimit
            // 
            this.gbAltitudeLimit.Controls.Add(this.chkEnableAltitudeLimit);
            this.gbAltitudeLimit.Controls.Add(this.lbAltitudeLowerLimit);
            this.gbAltitudeLimit.Controls.Add(this.nudAltitudeLowerLimit);
            this.gbAltitudeLimit.Controls.Add(this.lbAltitudeUpperLimit);
            this.gbAltitudeLimit.Controls.Add(this.nudAltitudeUpperLimit);
            this.gbAltitudeLimit.Location = new System.Drawing.Point(12, 438);
            this.gbAltitudeLimit.Name = "gbAltitudeLimit";
            this.gbAltitudeLimit.Size = new System.Drawing.Size(246, 99);
            this.gbAltitudeLimit.TabIndex = 22;
            this.gbAltitudeLimit.TabStop = false;
            this.gbAltitudeLimit.Text = "Altitude Limit Setting";
            // 
            // gbBeep
            // 
            this.gbBeep.Controls.Add(this.lbBeepMode);
            this.gbBeep.Controls.Add(this.cbBeepMode);
            this.gbBeep.Location = new System.Drawing.Point(12, 540);
            this.gbBeep.Name = "gbBeep";
            this.gbBeep.Size = new System.Drawing.Size(246, 80);
            this.gbBeep.TabIndex = 23;
            this.gbBeep.TabStop = false;
            this.gbBeep.Text = "Beep Setting";
            // 
            // lbBeepMode
            // 
            this.lbBeepMode.AutoSize = true;
            this.lbBeepMode.Location = new System.Drawing.Point(32, 36);
            this.lbBeepMode.Name = "lbBeepMode";
            this.lbBeepMode.Size = new System.Drawing.Size(65, 12);
            this.lbBeepMode.TabIndex = 1;
            this.lbBeepMode.Text = "Beep Mode:";
            // 
            // gbPark
            // 
            this.gbPark.Controls.Add(this.btnSetPark2);
            this.gbPark.Controls.Add(this.btnResetPark);
            this.gbPark.Controls.Add(this.btnSetPark);
            this.gbPark.Controls.Add(this.tbDecPark);
            this.gbPark.Controls.Add(this.tbRAPark);
            this.gbPark.Controls.Add(this.lbAziPark);
            this.gbPark.Controls.Add(this.lbAltPark);
            this.gbPark.Location = new System.Drawing.Point(264, 540);
            this.gbPark.Name = "gbPark";
            this.gbPark.Size = new System.Drawing.Size(287, 110);
            this.gbPark.TabIndex = 24;
            this.gbPark.TabStop = false;
            this.gbPark.Text = "Custom Park";
            // 
            // btnSetPark2
            // 
            this.btnSetPark2.Location = new System.Drawing.Point(73, 75);
            this.btnSetPark2.Name = "btnSetPark2";
            this.btnSetPark2.Size = new System.Drawing.Size(126, 23);
            this.btnSetPark2.TabIndex = 0;
            this.btnSetPark2.Text = "current position";
            this.btnSetPark2.UseVisualStyleBackColor = true;
            this.btnSetPark2.Click += new System.EventHandler(this.btnSetPark2_Click);
            // 
            // btnResetPark
            // 
            this.btnResetPark.Location = new System.Drawing.Point(205, 46);
            this.btnResetPark.Name = "btnResetPark";
            this.btnResetPark.Size = new System.Drawing.Size(75, 23);
            this.btnResetPark.TabIndex = 6;
            this.btnResetPark.Text = "reset";
            this.btnResetPark.UseVisualStyleBackColor = true;
            this.btnResetPark.Click += new System.EventHandler(this.btnResetPark_Click);
            // 
            // btnSetPark
            // 
            this.btnSetPark.Location = new System.Drawing.Point(206, 16);
            this.btnSetPark.Name = "btnSetPark";
            this.btnSetPark.Size = new System.Drawing.Size(75, 23);
            this.btnSetPark.TabIndex = 5;
            this.btnSetPark.Text = "Set Park";
            this.btnSetPark.UseVisualStyleBackColor = true;
            this.btnSetPark.Click += new System.EventHandler(this.btnSetPark_Click);
            // 
            // tbDecPark
            // 
            this.tbDecPark.Location = new System.Drawing.Point(73, 45);
            this.tbDecPark.Name = "tbDecPark";
            this.tbDecPark.Size = new System.Drawing.Size(127, 21);
            this.tbDecPark.TabIndex = 4;
            // 
            // tbRAPark
            // 
            this.tbRAPark.Location = new System.Drawing.Point(73, 17);
            this.tbRAPark.Name = "tbRAPark";
            this.tbRAPark.Size = new System.Drawing.Size(127, 21);
            this.tbRAPark.TabIndex = 3;
            // 
            // lbAziPark
            // 
            this.lbAziPark.AutoSize = true;
            this.lbAziPark.Location = new System.Drawing.Point(15, 50);
            this.lbAziPark.Name = "lbAziPark";
            this.lbAziPark.Size = new System.Drawing.Size(53, 12);
            this.lbAziPark.TabIndex = 2;
            this.lbAziPark.Text = "Azimuth:";
            // 
            // lbAltPark
            // 
            this.lbAltPark.AutoSize = true;
            this.lbAltPark.Location = new System.Drawing.Point(15, 24);
            this.lbAltPark.Name = "lbAltPark";
            this.lbAltPark.Size = new System.Drawing.Size(59, 12);
            this.lbAltPark.TabIndex = 1;
            this.lbAltPark.Text = "Altitude:";
            // 
            // SetupDialogForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(560, 661);
            this.Controls.Add(this.gbPark);
            this.Controls.Add(this.gbBeep);
            this.Controls.Add(this.gbAltitudeLimit);
            this.Controls.Add(this.gbMeridianBehavior);
            this.Controls.Add(this.gbLog);
            this.Controls.Add(this.gbGuidingRate);
            this.Controls.Add(this.gbMountInfo);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "ZALDETIA Mount Setup";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.SetupDialogForm_FormClosing);
            this.gbMountInfo.ResumeLayout(false);
            this.gbMountInfo.PerformLayout();
            this.gbGuidingRate.ResumeLayout(false);
            this.gbGuidingRate.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudAltitudeLowerLimit)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.nudAltitudeUpperLimit)).EndInit();
            this.gbLog.ResumeLayout(false);
            this.gbLog.PerformLayout();
            this.gbMeridianBehavior.ResumeLayout(false);
            this.gbMeridianBehavior.PerformLayout();
            this.gbAltitudeLimit.ResumeLayout(false);
            this.gbAltitudeLimit.PerformLayout();
            this.gbBeep.ResumeLayout(false);
            this.gbBeep.PerformLayout();
            this.gbPark.ResumeLayout(false);
            this.gbPark.PerformLayout();
            this.ResumeLayout(false);

        }

        /// <summary>
        /// Signature used to re-invoke CloseUI on the UI thread.
        /// </summary>
        public delegate void CloseUICallBack();

        /// <summary>
        /// Signature matching showGetResult, which FreshUI passes to Invoke from the polling
        /// thread.
        /// </summary>
        public delegate void FreshUICallBack(DataProc.CMD_ACTION action, string strData);

        /// <summary>
        /// Owner notification carrying the max move rate just set, either 720 or 1440.
        /// </summary>
        public delegate void FreshfrmMainCallBack(int nMaxMoveRate);
    }
}
