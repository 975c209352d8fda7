/*
 * Main window of the mount server. The user picks a serial, network or Bluetooth link, connects or
 * disconnects, reads the firmware version, mount type, serial number and mode, and drives
 * movement, tracking, homing, parking and firmware updates. Every hardware call goes through the
 * static TelescopeHardware class. Background code reports changes through the public
 * RefreshUI(UI_ACTIONS, string) overload, which moves the call onto the UI thread and hands it to
 * DisplayUI; DisplayUI then dispatches to one Parse or set handler per action. Connection choices
 * are saved through TelescopeHardware before each connect attempt and read back in InitUI, so the
 * next start shows the same mode, port, address and Bluetooth device.
 */
using ASCOM.Utilities;
using Microsoft.Win32;
using System;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Drawing;
using System.Linq;
using InTheHand.Net.Bluetooth;
using InTheHand.Net.Sockets;
using InTheHand.Net.Bluetooth.AttributeIds;
using System.Diagnostics;
using System.Collections.Generic;

namespace ASCOM.TorlaRio
{
    public class frmMain : Form
    {
        /// <summary>
        /// Driver-wide user settings, taken from TelescopeHardware when the class loads;
        /// IsDaylightSavingTimeShowInAdvanced reads its DST choice.
        /// </summary>
        public static UserSettings userSettings = TelescopeHardware.userSettings_Driver;
        private const double guideRate = 1.0 / 240.0;
        /// <summary>
        /// Set by a click on the mode combo box so that cbModeSelect_SelectionChangeCommitted acts
        /// only on a user's choice; while it is set, ParseStatus leaves the displayed mode alone.
        /// </summary>
        private bool m_bModeSelectedByClick;
        /// <summary>
        /// Set by a click on the move-rate combo box so that only a user's selection writes
        /// TelescopeHardware.MoveRate; index changes made in code leave it false and are ignored by
        /// cbMoveRate_SelectedIndexChanged.
        /// </summary>
        private bool m_bMoveRateByClick;
        /// <summary>
        /// Ticks counted since the current error text appeared; ShowErrInfoToUI resets it to zero
        /// so each new error gets a full display period.
        /// </summary>
        private int m_timerErrInfoCnt;
        /// <summary>
        /// Number of 100 ms timer ticks the error label stays up: it hides on tick 51, about 5.1
        /// seconds after the last error.
        /// </summary>
        private const int m_timerErrInfoTotalCnt = 50;
        /// <summary>
        /// Mirrors the window's TopMost state; the topmost button's handlers use it to choose
        /// between the pinned and unpinned images and tooltips.
        /// </summary>
        private bool m_isTopShow = true;
        private ASCOM.Utilities.Util util = new ASCOM.Utilities.Util();
        /// <summary>
        /// Advanced settings window. It is created on first use by DoSetupDialog or
        /// chbAdvanced_Click, then shown and hidden rather than recreated, so its state lasts for
        /// the life of this form.
        /// </summary>
        private SetupDialogForm m_setupForm;
        /// <summary>
        /// Delegate signatures that let the public entry points re-run their UI-side method through
        /// Control.Invoke when called from another thread.
        /// </summary>
        private delegate void DisplayUICallback(TelescopeHardware.UI_ACTIONS eUIActions, string strDoing);
        private delegate void RefreshfrmMainUICallback(int nMaxMoveRate);
        private delegate void SetTextCallback(string text);
        private delegate void ShowErrInfoCallback(string strToDo, string strErrInfo);
        private static List<BleDeviceInfo> DeviceInfos = new List<BleDeviceInfo>();
        /// <summary>
        /// Bluetooth device the next connect uses. It is set from the saved setting in
        /// getBleAddress or from the search window in closeSearchBleandConnect, then saved and
        /// passed to connectBle by ConnectToMount.
        /// </summary>
        static private BleDeviceInfo Dev = new BleDeviceInfo();
        /// <summary>
        /// Result of the last connectBle call. ConnectToMount uses it after the connect step to
        /// decide whether to read firmware and switch to the connected layout.
        /// </summary>
        static private Boolean isbleconnected = false;
        public static bool isTimerDown = true;
        public SearchBle searchBle;
        /// <summary>
        /// Callback from the search window once a device is picked: it hides that window, makes the
        /// picked device current and starts a connect straight away using whichever link radio
        /// button is checked.
        /// </summary>
        void closeSearchBleandConnect(BleDeviceInfo dev)
        {
            searchBle.Hide();
            btnConnect.Enabled = true;
            Dev = dev;
            ConnectToMount(true);
        }
        /// <summary>
        /// Builds the controls first, because every Init step below writes to them. It then logs
        /// the environment, restores saved connection choices, applies the language text and
        /// tooltips, and wires the Bluetooth search window to this form.
        /// </summary>
        public frmMain()
        {
            InitializeComponent();

            ShowBasicInfo();
            InitUI();
            InitTranslateText();
            InitToolTip();
            ShowTitle();

            m_timerShowErrInfo.Interval = 100;
            // Turns off the WinForms check that throws when a control is touched from a non-UI
            // thread; the public entry points below still marshal with Invoke where InvokeRequired
            // is true.
            Control.CheckForIllegalCrossThreadCalls = false;
            // Devices found during a Bluetooth scan arrive through this event and are added to the
            // search window's list.
            TelescopeHardware.SBleInfo += TelescopeHardware_SBleInfo;
            searchBle = new SearchBle(this);
            searchBle.closeWandConnect += closeSearchBleandConnect;
            searchBle.CloseForm += SearchBle_CloseForm;
        }

        /// <summary>
        /// Closing the search window without a choice re-enables Connect, which search_BT disabled
        /// when the scan started.
        /// </summary>
        private void SearchBle_CloseForm()
        {
            btnConnect.Enabled = true;
        }

        private void TelescopeHardware_SBleInfo(BleDeviceInfo dev)
        {
            searchBle.addListBox(dev);
        }
        /// <summary>
        /// Starts the action on a thread-pool thread through the delegate's BeginInvoke and returns
        /// at once; nothing waits for it or observes its result or exceptions.
        /// </summary>
        public static void RunAsync(Action action)
        {
            new Action(() => { action(); }).BeginInvoke(null, null);
        }
        /// <summary>
        /// Shows the advanced settings window, creating it if needed. Unlike chbAdvanced_Click,
        /// this path does not register RefreshfrmMainUICallBackFun on a newly created form.
        /// </summary>
        public void DoSetupDialog()
        {
            if (m_setupForm == null)
                m_setupForm = new SetupDialogForm();
            m_setupForm.Show();
        }

        /// <summary>
        /// Lets the settings window keep the Advanced check box in step when it is shown or hidden
        /// from its own side.
        /// </summary>
        public void IsSetupDialogShown(bool bIsShown)
        {
            chbAdvanced.Checked = bIsShown;
        }

        /// <summary>
        /// Defers to the settings window when it exists. Otherwise the result is true only when the
        /// PC is in daylight saving time and the saved DST setting is not ML_FALSE; outside
        /// daylight saving it is false whatever the setting.
        /// </summary>
        public bool IsDaylightSavingTimeShowInAdvanced()
        {
            if (m_setupForm != null)
            {
                return m_setupForm.IsDaylightSavingTimeShowInAdvanced();
            }

            if (TelescopeHardware.GetLocalDaylightSavingIsOn() && userSettings.DST == Common.ML_BOOL.ML_FALSE)
            {
                return false;
            }
            else if (TelescopeHardware.GetLocalDaylightSavingIsOn())
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Thread-safe entry for error reports: from a worker thread the call blocks on Invoke
        /// until ShowErrInfoToUI has run on the UI thread.
        /// </summary>
        public void ShowErrInfo(string strToDo, string strErrInfo)
        {
            if (this.InvokeRequired)
            {
                ShowErrInfoCallback d = new ShowErrInfoCallback(ShowErrInfoToUI);
                this.Invoke(d, new object[] { strToDo, strErrInfo });
            }
            else
            {
                ShowErrInfoToUI(strToDo, strErrInfo);

            }
        }

        #region "Private methods"


        /// <summary>
        /// Writes a block of environment facts to the log at startup: Windows product name from the
        /// registry, assembly version, time zone, PC time, DST state and the local time the driver
        /// would use with DST off.
        /// </summary>
        private void ShowBasicInfo()
        {
            // Drops cached time-zone data so the values logged below reflect the system's current
            // time-zone settings, not ones cached earlier in the process.
            TimeZoneInfo.ClearCachedData();

            RegistryKey rk = Registry.LocalMachine;
            RegistryKey rks = rk.OpenSubKey("SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion");
            string strValue = (string)rks.GetValue("ProductName");
            WriteToLog("System", strValue);

            string strVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();
            WriteToLog("Version", strVersion);

            string timeZonName = TimeZoneInfo.Local.ToString();
            WriteToLog("Time zone", timeZonName);

            DateTime curTime = DateTime.Now;
            WriteToLog("PC time", curTime.ToString());

            bool bIsDST = TelescopeHardware.GetLocalDaylightSavingIsOn();
            WriteToLog("Is DST on", bIsDST.ToString());

            DateTime mtTime = TelescopeHardware.GetLocalTime();
            WriteToLog("local time if DST is Off", mtTime.ToString());
        }

        /// <summary>
        /// Restores the window from saved settings: link mode, IP address, COM port, last Bluetooth
        /// device, topmost state and move rate. It ends by switching to the connected or
        /// disconnected layout according to the live connection state.
        /// </summary>
        private void InitUI()
        {
            label1.Visible = false;
            InitBtnBackgroundImage();

            // Checking a radio button here raises its CheckedChanged handler, so the serial or
            // network handler runs during construction and enables Connect.
            SetConnectionMode(TelescopeHardware.GetLastConnectionMode());
            cbModeSelect.Items.AddRange(new object[] { SharedResources.EquatorialMount, SharedResources.AltAzimuthMount });
            tbIPAddr.Text = TelescopeHardware.GetLastIpAddr();

            // Clears the designer's initial entry before filling the list from the ports present
            // now; the saved port is selected only if it is still among them.
            cbComPort.Items.Clear();
            string[] ports = TelescopeHardware.GetAvailablePorts();
            cbComPort.Items.AddRange(ports);
            string strLastComPort = TelescopeHardware.GetLastComPort();
            if (cbComPort.Items.Contains(strLastComPort))
            {
                cbComPort.SelectedItem = strLastComPort;
            }
            // Loads the saved Bluetooth device before checking the Bluetooth radio button, because
            // rbbluetooth_CheckedChanged enables Connect only when the list box already holds a
            // device.
            getBleAddress();
            rbbluetooth.Checked = TelescopeHardware.GetLastBleConnect();

            TopMost = true;
            // The saved topmost state wins over the true set just above; m_isTopShow copies it so
            // the button image matches.
            TopMost = TelescopeHardware.getLastTopMast();
            m_isTopShow = TelescopeHardware.getLastTopMast();
            if (m_isTopShow)
            {
                buttonTop.BackgroundImage = global::ASCOM.TorlaRio.Properties.Resources.Topping;

            }
            else
            {
                buttonTop.BackgroundImage = global::ASCOM.TorlaRio.Properties.Resources.ToppingCancel;

            }

            lbShowInfo.Visible = false;

            // MoveRate is one-based while the combo index is zero-based, so MoveRate 3 selects
            // index 2 ("2X"). Only indexes 1 to 9 pass this check, so MoveRate 1 leaves the box
            // with no selection.
            int nMoveRate = TelescopeHardware.MoveRate - 1;
            if (nMoveRate > 0 && nMoveRate < 10)
            {
                cbMoveRate.SelectedIndex = nMoveRate;
            }

            // Another client may already hold the mount open when this window is built, so the
            // layout follows the live state, not the saved one.
            if (TelescopeHardware.GetConnectionStatus())
            {
                SetCtrlConnectedState(true);
            }
            else
            {
                SetCtrlConnectedState(false);
            }
        }

        /// <summary>
        /// Rebuilds the saved Bluetooth device from TelescopeHardware.GetLastBle and shows it as
        /// the single entry in the device list. An empty string leaves the list and Dev unchanged.
        /// </summary>
        private void getBleAddress()
        {
            string deviceInfo = TelescopeHardware.GetLastBle();
            BleDeviceInfo device = new BleDeviceInfo();
            if (deviceInfo != "")
            {
                listboxBleDevice.DisplayMember = "DeviceName";
                listboxBleDevice.ValueMember = "Mac";
                // The saved string holds the device name in its first 10 characters and the MAC
                // after them: a 27-character value gives a 10-character name and a 17-character
                // Mac.
                device.DeviceName = deviceInfo.Substring(0, 10);
                device.Mac = deviceInfo.Substring(10);
                listboxBleDevice.Items.Add(device);

                Dev = device;
            }


        }

        /// <summary>
        /// Handlers for the PARKBTN and PARKBTNTRUE actions, which let background code turn the
        /// Park button off or on.
        /// </summary>
        private void setParkBtn()
        {
            btnPark.Enabled = false;
        }
        private void setParkBtnTrue()
        {
            btnPark.Enabled = true;
        }

        /// <summary>
        /// Disables the eight direction buttons while the mount counts as parked and re-enables
        /// them otherwise; the Stop button is not touched. The Park button's caption flips between
        /// "unPark" and "Park" to show what the next click does.
        /// </summary>
        private void setParkstation()
        {
            if (TelescopeHardware.isPark == true)
            {
                btnUpLeft.Enabled = false;
                btnUp.Enabled = false;
                btnUpRight.Enabled = false;
                btnLeft.Enabled = false;
                btnRight.Enabled = false;
                btnDownLeft.Enabled = false;
                btnDown.Enabled = false;
                btnDownRight.Enabled = false;
                btnPark.Text = "unPark";
            }
            else
            {
                btnUpLeft.Enabled = true;
                btnUp.Enabled = true;
                btnUpRight.Enabled = true;
                btnLeft.Enabled = true;
                btnRight.Enabled = true;
                btnDownLeft.Enabled = true;
                btnDown.Enabled = true;
                btnDownRight.Enabled = true;
                btnPark.Text = "Park";
            }
        }
        private void InitBtnBackgroundImage()
        {
            InitBtnBackgroundImage(btnUpLeft, global::ASCOM.TorlaRio.Properties.Resources.Arrow_UpLeft_Day);
            InitBtnBackgroundImage(btnUp, global::ASCOM.TorlaRio.Properties.Resources.Arrow_Up_Day);
            InitBtnBackgroundImage(btnUpRight, global::ASCOM.TorlaRio.Properties.Resources.Arrow_UpRight_Day);
            InitBtnBackgroundImage(btnLeft, global::ASCOM.TorlaRio.Properties.Resources.Arrow_Left_Day);
            InitBtnBackgroundImage(btnRight, global::ASCOM.TorlaRio.Properties.Resources.Arrow_Right_Day);
            InitBtnBackgroundImage(btnDownLeft, global::ASCOM.TorlaRio.Properties.Resources.Arrow_DownLeft_Day);
            InitBtnBackgroundImage(btnDown, global::ASCOM.TorlaRio.Properties.Resources.Arrow_Down_Day);
            InitBtnBackgroundImage(btnDownRight, global::ASCOM.TorlaRio.Properties.Resources.Arrow_DownRight_Day);
            InitBtnBackgroundImage(btnStop, global::ASCOM.TorlaRio.Properties.Resources.Stop);
        }

        /// <summary>
        /// Stretches each arrow image to fill its 40×40 button.
        /// </summary>
        private void InitBtnBackgroundImage(Button btn, Bitmap rsc)
        {
            btn.BackgroundImage = rsc;
            btn.BackgroundImageLayout = ImageLayout.Stretch;
        }
        /// <summary>
        /// Chooses Chinese or English captions from TelescopeHardware.m_bIsChinese; the connection
        /// status and Advanced captions come from SharedResources in both cases.
        /// </summary>
        private void InitTranslateText()
        {
            if (TelescopeHardware.m_bIsChinese)
            {
                lbFirmwareVer.Text = "固件版本号: ";
                btnConnect.Text = "连接";
                gbMountInfo.Text = "赤道仪信息";
                gbMovement.Text = "运动";
                btnGoHome.Text = "归零";
                chbTracking.Text = "跟踪";
                btnFWUpdate.Text = "固件更新";
                lbMode.Text = "模式";
                rbSocket.Text = "网络";
                rbSerialPort.Text = "串口";
                btnPark.Text = "Park";
                rbbluetooth.Text = "蓝牙";
                label1.Text = "(32位程序不支持蓝牙)";
            }
            else
            {
                lbFirmwareVer.Text = "Firmware ver: ";
                btnConnect.Text = "Connect";
                gbMountInfo.Text = "Mount Info";
                gbMovement.Text = "Movement";
                btnGoHome.Text = "Go Home";
                chbTracking.Text = "Tracking";
                btnFWUpdate.Text = "Firmware Update";
                lbMode.Text = "Mode";
                rbSocket.Text = "Network";
                rbSerialPort.Text = "Serial Port";
                btnPark.Text = "Park";
                rbbluetooth.Text = "Bluetooth";
                label1.Text = "(32-bit programs do not support Bluetooth)";
            }

            lbConnectedStatus.Text = SharedResources.ConnectStatus;
            chbAdvanced.Text = SharedResources.ShowAdvanced;
        }

        /// <summary>
        /// Sets tooltips in the chosen language. The topmost button's tooltip set here describes
        /// the pinned state; buttonTop_MouseDown replaces it whenever the state is toggled.
        /// </summary>
        private void InitToolTip()
        {
            if (TelescopeHardware.m_bIsChinese)
            {
                toolTip1.SetToolTip(this.cbComPort, "请选择正确的串口");
                toolTip1.SetToolTip(this.btnConnect, "连接或断开赤道仪");
                toolTip1.SetToolTip(this.cbModeSelect, "选择赤道仪模式或经纬仪模式");
                toolTip1.SetToolTip(this.cbMoveRate, "选择赤道仪的运动速度");
                toolTip1.SetToolTip(this.chbTracking, "勾选此项后，将会开启跟踪");
                toolTip1.SetToolTip(this.btnGoHome, "归零");
                toolTip1.SetToolTip(this.btnFWUpdate, "点击此按钮以更新固件. 如果您的赤道仪工作正常，不建议您更新固件");
                toolTip1.SetToolTip(this.rbSerialPort, "如果您希望通过串口连接赤道仪，请选中此项");
                toolTip1.SetToolTip(this.rbSocket, "如果您希望通过网络连接赤道仪，请选中此项.通过网络连接赤道仪需要借助手柄来完成，请确保手柄已连接到赤道仪上");
                toolTip1.SetToolTip(this.buttonTop, "当前界面顶置。如需取消顶置请点击此处");
                toolTip1.SetToolTip(this.rbbluetooth, "如果您希望通过蓝牙连接赤道仪，请选中此项");
                toolTip1.SetToolTip(this.listboxBleDevice, "您上次连接的蓝牙");
                toolTip1.SetToolTip(this.btnseBt, "搜索蓝牙");
            }
            else
            {
                toolTip1.SetToolTip(this.cbComPort, "Select the right serial port");
                toolTip1.SetToolTip(this.btnConnect, "Connect or disconnect ZALDETIA Mount");
                toolTip1.SetToolTip(this.cbModeSelect, "Select Equatorial mode or Alt-Azimuth mode");
                toolTip1.SetToolTip(this.cbMoveRate, "Select to set the Movement speed of the mount");
                toolTip1.SetToolTip(this.chbTracking, "Checked to enable tracking");
                toolTip1.SetToolTip(this.btnGoHome, "Go Home");
                toolTip1.SetToolTip(this.btnFWUpdate, "Press the button to update the firmware.  It is not recommended to update the firmware if your mount works with no problems");
                toolTip1.SetToolTip(this.rbSerialPort, "Check the RadioButton if you want to connect your mount with serial port");
                toolTip1.SetToolTip(this.rbSocket, "Check the RadioButton if you want to connect your mount with socket");
                toolTip1.SetToolTip(this.buttonTop, "Current interface is overhead. Click here to cancel overhead");
                toolTip1.SetToolTip(this.rbbluetooth, "Check this if you want to connect to the Equator via Bluetooth");
                toolTip1.SetToolTip(this.listboxBleDevice, "The last Bluetooth you connected");
                toolTip1.SetToolTip(this.btnseBt, "Search Bluetooth");
            }
        }
        /// <summary>
        /// Window caption without a mode; GetTitle adds the mode once ParseStatus learns it from
        /// the mount.
        /// </summary>
        private void ShowTitle()
        {

            string strVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();
            string strTitle = "ZALDETIA Mount " + strVersion;
            this.Text = strTitle;
        }

        /// <summary>
        /// Builds the caption with the mode appended, for example " (Equatorial Mode)" in English
        /// or the mode followed by the Chinese word for mode. An empty mode returns the bare
        /// caption and logs the date and version instead.
        /// </summary>
        private string GetTitle(string strMountMode)
        {
            string strVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();
            string strTitle = "ZALDETIA Mount " + strVersion;

            if (strMountMode.Length > 0)
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    strTitle += " (" + strMountMode + "模式)";
                }
                else
                {
                    strTitle += " (" + strMountMode + " Mode)";
                }
            }
            else
            {
                WriteToLog("Date", DateTime.Now.ToString());
                WriteToLog("Version", strTitle);
            }

            return strTitle;
        }

        /// <summary>
        /// Shows serial or network as the active link: only the matching input (COM combo box or IP
        /// text box) is enabled, and the choice is passed to TelescopeHardware.
        /// </summary>
        private void SetConnectionMode(bool bIsSerialPort)
        {
            // Setting Checked raises the radio buttons' CheckedChanged handlers, which call this
            // method again with the same value; that second pass changes nothing, so no further
            // events follow.
            rbSocket.Checked = !bIsSerialPort;
            tbIPAddr.Enabled = !bIsSerialPort;
            rbSerialPort.Checked = bIsSerialPort;
            cbComPort.Enabled = bIsSerialPort;
            TelescopeHardware.SetConnectionMode(bIsSerialPort);
        }

        /// <summary>
        /// Bluetooth layout: it clears both other radio buttons and their inputs and enables the
        /// device list and search button. It does not call TelescopeHardware.SetConnectionMode.
        /// </summary>
        private void SetConnectionMode()
        {
            rbSocket.Checked = false;
            tbIPAddr.Enabled = false;
            rbSerialPort.Checked = false;
            cbComPort.Enabled = false;
            btnConnect.Enabled = false;
            btnseBt.Enabled = true;
            listboxBleDevice.Enabled = true;
            // Connect is usable only when a device is listed, whether it came from settings or was
            // picked during a search.
            if (listboxBleDevice.Items.Count != 0)
            {
                btnConnect.Enabled = true;
            }
            else
            {
                btnConnect.Enabled = false;
            }
        }

        /// <summary>
        /// Called when the COM drop-down is pressed. It compares the listed ports with the ports
        /// present now and rebuilds the list only when they differ, then saves whatever port the
        /// box shows.
        /// </summary>
        private void RefreshComPorts()
        {
            int ncomPorts = cbComPort.Items.Count;
            //获得当前显示列表
            string[] strDisplayPorts = new string[ncomPorts];
            for (int i = 0; i < ncomPorts; i++)
            {
                strDisplayPorts[i] = cbComPort.Items[i].ToString();
            }

            //获得当前实际使用串口
            bool bIsNeedUpdate = false;
            string[] strActualPorts = TelescopeHardware.GetAvailablePorts();
            // Same count plus each listed port being present means the lists match. Example:
            // listed COM3, COM5 against present COM3, COM7 finds COM5 missing and rebuilds.
            if (strActualPorts.Length == strDisplayPorts.Length)
            {
                for (int i = 0; i < strActualPorts.Length; i++)
                {
                    bool bIsEqual = strActualPorts.Contains(strDisplayPorts[i]);
                    if (!bIsEqual)
                    {
                        bIsNeedUpdate = true;
                        break;
                    }
                }
            }
            else
            {
                bIsNeedUpdate = true;
            }

            //实际使用串口与当前显示结果不一致，则进行刷新
            if (bIsNeedUpdate)
            {
                // The previously shown port is kept when it still exists. In the example above,
                // with COM5 selected, the rebuilt list is COM3, COM7 and index 0 (COM3) is chosen.
                string strCurrCom = cbComPort.Text;

                object[] obj = new object[strActualPorts.Length];
                for (int i = 0; i < strActualPorts.Length; i++)
                {
                    obj[i] = strActualPorts[i];
                }
                cbComPort.Items.Clear();
                cbComPort.Items.AddRange(obj);

                //如果原来选中的串口还在，则继续选中
                if (strActualPorts.Contains(strCurrCom))
                {
                    cbComPort.SelectedItem = strCurrCom;
                }
                //如果原来选中的串口不在了，但可用的串口存在，则选择第一个
                else if (strActualPorts.Length > 0)
                {
                    cbComPort.SelectedIndex = 0;
                }
            }

            // Saved even when nothing changed, so the stored port matches the box after every
            // drop-down press; an empty port list saves the empty text.
            TelescopeHardware.SaveCurrComPort(cbComPort.Text);
        }

        /// <summary>
        /// Switches between the two layouts. Disconnected shows the link choices and Connect;
        /// connected shows status, mode, firmware, type and serial number, and enables movement,
        /// tracking, homing, parking, firmware update and Advanced.
        /// </summary>
        private void SetCtrlConnectedState(bool bIsConnected)
        {
            rbSerialPort.Visible = !bIsConnected;
            rbSocket.Visible = !bIsConnected;
            cbComPort.Visible = !bIsConnected;
            tbIPAddr.Visible = !bIsConnected;
            btnConnect.Visible = !bIsConnected;
            rbbluetooth.Visible = !bIsConnected;
            listboxBleDevice.Visible = !bIsConnected;
            btnseBt.Visible = !bIsConnected;

            lbConnectedStatus.Visible = bIsConnected;
            lbMode.Visible = bIsConnected;
            cbModeSelect.Visible = bIsConnected;
            lbFirmwareVer.Visible = bIsConnected;
            lbFirmvareVerValue.Visible = bIsConnected;
            lbMountType.Visible = bIsConnected;
            lbSN.Visible = bIsConnected;

            // Only the input for the checked link can be edited, and only while disconnected; with
            // Bluetooth checked this takes the else branch, which leaves the COM box off and the
            // IP box enabled.
            if (rbSerialPort.Checked)
            {
                tbIPAddr.Enabled = false;
                cbComPort.Enabled = !bIsConnected;
            }
            else
            {
                cbComPort.Enabled = false;
                tbIPAddr.Enabled = !bIsConnected;
            }

            if (bIsConnected)
            {
                btnConnect.Text = SharedResources.BtnDisconnectText;
                lbShowInfo.Visible = false;
            }
            else
            {
                btnConnect.Text = SharedResources.BtnConnectText;
            }

            cbModeSelect.Enabled = bIsConnected;
            btnFWUpdate.Enabled = bIsConnected;
            chbAdvanced.Enabled = bIsConnected;

            btnUpLeft.Enabled = bIsConnected;
            btnUp.Enabled = bIsConnected;
            btnUpRight.Enabled = bIsConnected;
            btnLeft.Enabled = bIsConnected;
            btnRight.Enabled = bIsConnected;
            btnDownLeft.Enabled = bIsConnected;
            btnDown.Enabled = bIsConnected;
            btnDownRight.Enabled = bIsConnected;
            btnStop.Enabled = bIsConnected;
            cbMoveRate.Enabled = bIsConnected;
            chbTracking.Enabled = bIsConnected;
            btnGoHome.Enabled = bIsConnected;
            btnPark.Enabled = bIsConnected;

            // The tracking lamp is greyed on disconnect because no status updates arrive to reset
            // it.
            if (!bIsConnected)
            {
                showTrackingStatusPic(false);
            }
            // RefreshUI reads the firmware, status and serial number only when connected, so on
            // disconnect this call does nothing.
            RefreshUI();
        }

        /// <summary>
        /// Green lamp for tracking, grey otherwise; ParseStatus, ParseTrackingStatus and the
        /// tracking check box all drive it.
        /// </summary>
        private void showTrackingStatusPic(bool bIsTracking)
        {
            if (bIsTracking)
            {
                Image picGreen;
                picGreen = global::ASCOM.TorlaRio.Properties.Resources.CircleGreen;
                pictureBoxTrackingStatus.BackgroundImage = picGreen;
            }
            else
            {
                Image picGray;
                picGray= global::ASCOM.TorlaRio.Properties.Resources.CircleGray;
                pictureBoxTrackingStatus.BackgroundImage = picGray;
            }
        }
        /// <summary>
        /// Pulls firmware version, status and type with serial number from the mount and routes
        /// each through the same dispatcher used for pushed updates, so polled and pushed values
        /// are handled by one set of parsers.
        /// </summary>
        private void RefreshUI()
        {
            if (TelescopeHardware.GetConnectionStatus())
            {
                string strFwVer = TelescopeHardware.GetFirmwareVer();
                RefreshUI(TelescopeHardware.UI_ACTIONS.FWVER, strFwVer);

                string strStatus = TelescopeHardware.GetStatus();
                RefreshUI(TelescopeHardware.UI_ACTIONS.STATUS, strStatus);
                string strMountType = TelescopeHardware.GetMountType();
                string strSN = TelescopeHardware.GetMountSN();
                // Packs type and serial number as "TYPE(SERIAL)"; ParseMountSN splits this string
                // back apart by position.
                string strMountSN = strMountType + "(" + strSN + ")";
                RefreshUI(TelescopeHardware.UI_ACTIONS.MOUNTSN, strMountSN);
            }

        }

        /// <summary>
        /// Callback the settings window uses to report the mount's top move rate; it marshals to
        /// the UI thread when needed.
        /// </summary>
        public void RefreshfrmMainUICallBackFun(int nMaxMoveRate)
        {

            if (this.InvokeRequired)
            {

                RefreshfrmMainUICallback d = new RefreshfrmMainUICallback(RefreshfrmMainUIFun);
                this.Invoke(d, new object[] { nMaxMoveRate });
            }
            else
            {
                RefreshfrmMainUIFun(nMaxMoveRate);
            }
        }

        /// <summary>
        /// Makes the move-rate list match the reported top rate, keeping MoveRate equal to the
        /// selected index plus one. Example: top rate 720 with "1440X" present removes it and
        /// selects "720X" at index 7, so MoveRate becomes 8.
        /// </summary>
        private void RefreshfrmMainUIFun(int nMaxMoveRate)
        {


            if ((nMaxMoveRate == 720) && cbMoveRate.Items.Contains("1440X"))
            {
                cbMoveRate.Items.Remove("1440X");
                cbMoveRate.SelectedItem = "720X";
                int nCurrMoveRate = cbMoveRate.SelectedIndex;
                nCurrMoveRate++;
                WriteToLog("Set MoveRate", nMaxMoveRate.ToString());
                TelescopeHardware.MoveRate = nCurrMoveRate;
            }
            else if ((nMaxMoveRate == 1440) && !cbMoveRate.Items.Contains("1440X"))
            {

                // The re-added "1440X" goes to the end of the list, index 8, so MoveRate becomes
                // 9. Other top-rate values, or a list that already matches, change nothing.
                cbMoveRate.Items.Add("1440X");
                cbMoveRate.SelectedItem = "1440X";
                int nCurrMoveRate = cbMoveRate.SelectedIndex;
                nCurrMoveRate++;
                WriteToLog("Set MoveRate", nMaxMoveRate.ToString());
                TelescopeHardware.MoveRate = nCurrMoveRate;
            }
        }

        /// <summary>
        /// Public entry for all pushed UI updates. It runs DisplayUI on the UI thread, waiting for
        /// it when called from another thread, and discards any exception that DisplayUI or the
        /// marshalling throws.
        /// </summary>
        public void RefreshUI(TelescopeHardware.UI_ACTIONS eUIActions, string strDoing)
        {
            try
            {
                if (this.InvokeRequired)
                {
                    DisplayUICallback d = new DisplayUICallback(DisplayUI);
                    this.Invoke(d, new object[] { eUIActions, strDoing });
                }
                else
                {
                    DisplayUI(eUIActions, strDoing);

                }
            }
            catch { }
        }

        /// <summary>
        /// Dispatches one update by action kind. The text is cleaned first and passed to the
        /// handler; BLEADDRESS and the three park actions ignore it.
        /// </summary>
        private void DisplayUI(TelescopeHardware.UI_ACTIONS eUIActions, string strDoing)
        {
            // An empty text drops the update whatever its action, so callers must pass some text
            // even for actions that do not use it.
            if (strDoing.Length < 1)
            {
                return;
            }

            // Removes every "#", not only the trailing one, once the text ends with "#"; "1.2.3#"
            // becomes "1.2.3".
            if (strDoing.EndsWith("#"))
            {
                strDoing = strDoing.Replace("#", "");
            }

            switch (eUIActions)
            {
                case TelescopeHardware.UI_ACTIONS.CONNECTED:
                    ParseConnected(strDoing);
                    break;
                case TelescopeHardware.UI_ACTIONS.FWVER:
                    ParseFwVer(strDoing);
                    break;
                case TelescopeHardware.UI_ACTIONS.STATUS:
                    ParseStatus(strDoing);
                    break;
                case TelescopeHardware.UI_ACTIONS.TRACKING_STATUS:
                    ParseTrackingStatus(strDoing);
                    break;
                case TelescopeHardware.UI_ACTIONS.COMPORT:
                    ParseComPort(strDoing);
                    break;
                case TelescopeHardware.UI_ACTIONS.TOCONNECT:
                    ParseToConnect(strDoing);
                    break;
                case TelescopeHardware.UI_ACTIONS.ACCIDENT_DISCONNECTED:
                    ParseAccidentDisconnect(strDoing);
                    break;
                case TelescopeHardware.UI_ACTIONS.MOUNTTYPE:
                    ParseMountType(strDoing);
                    break;
                case TelescopeHardware.UI_ACTIONS.MOUNTSN:
                    ParseMountSN(strDoing);
                    break;
                case TelescopeHardware.UI_ACTIONS.BLEADDRESS:
                    getBleAddress();
                    break;
                case TelescopeHardware.UI_ACTIONS.PARK:
                    setParkstation();
                    break;
                case TelescopeHardware.UI_ACTIONS.PARKBTN:
                    setParkBtn();
                    break;
                case TelescopeHardware.UI_ACTIONS.PARKBTNTRUE:
                    setParkBtnTrue();
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Connects (true) or disconnects (false) using the link chosen in the UI. Connecting saves
        /// the choices first, validates the port or address, opens the link, and treats a firmware
        /// reply longer than 3 characters as proof that a supported device answered.
        /// </summary>
        private void ConnectToMount(bool bConnect)
        {
            if (bConnect)
            {

                bool bIsSerialPort = rbSerialPort.Checked;
                bool bIsnetwork = rbSocket.Checked;
                bool bbluetooth = rbbluetooth.Checked;
                string strComPort = cbComPort.Text;
                string strIPAddr = tbIPAddr.Text;
                // The choices are saved before validation, so even a rejected port or address is
                // stored as the last one used.
                TelescopeHardware.SaveCurrConnectionMode(bIsSerialPort);
                TelescopeHardware.SaveCurrComPort(strComPort);
                TelescopeHardware.SaveCurrIpAddr(strIPAddr);
                TelescopeHardware.SaveCurrBle(Dev);
                TelescopeHardware.SaveCurrBleConnect(rbbluetooth.Checked);

                if (bIsSerialPort)
                {
                    // A serial link needs a port name starting with "COM"; an empty selection
                    // fails here before any port is opened.
                    if (!strComPort.StartsWith("COM"))
                    {
                        if (TelescopeHardware.m_bIsChinese)
                        {
                            showMessage("无效的COM端口", "无效的COM端口");
                        }
                        else
                        {
                            showMessage("Invalid COM Port", "Invalid COM Port");
                        }
                        return;
                    }
                    WriteToLog("Connect Serial Port", strComPort);
                }
                else if (bIsnetwork)
                {
                    // A network link needs an address that passes ParseIPAddr; otherwise the user
                    // is told and nothing is opened.
                    if (!ParseIPAddr(strIPAddr))
                    {
                        if (TelescopeHardware.m_bIsChinese)
                        {
                            showMessage("无效的IP地址", "无效的IP地址");
                        }
                        else
                        {
                            showMessage("Invalid IP Address", "Invalid IP Address");
                        }

                        return;
                    }
                    WriteToLog("Connect IP Address", strIPAddr);
                }
                if (rbbluetooth.Checked)
                {
                    // A null primary radio means the Bluetooth library found no active adapter, so
                    // the user is asked to turn Bluetooth on and the connect stops.
                    if (BluetoothRadio.PrimaryRadio == null)
                    {
                        if (TelescopeHardware.m_bIsChinese)
                        {
                            MessageBox.Show("蓝牙未打开，请先打开蓝牙", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        }
                        else
                        {
                            MessageBox.Show("Bluetooth is not turned on, please turn on Bluetooth first", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        }

                        return;
                    }
                    // A failed connect opens the error dialog modally; its Search event is tied to
                    // SearchBle so the user can scan again from there.
                    isbleconnected = TelescopeHardware.connectBle(Dev);
                    if (!isbleconnected)
                    {
                        // The first 10 characters of the device name select the error dialog's
                        // type. Shorter names are used whole.
                        string devName = Dev.DeviceName ?? "";
                        string type = devName.Length >= 10 ? devName.Substring(0, 10) : devName;
                        Error ll = new Error();
                        ll.Search += SearchBle;
                        ll.changeType(type);
                        ll.ShowDialog();
                    }
                    else
                    {
                        // After a Bluetooth connect the type and serial number are read once.
                        // isBleConnectSuccess then makes btnFWUpdate_Click refuse firmware
                        // updates.
                        string t = TelescopeHardware.GetMountType();
                        string m = TelescopeHardware.GetMountSN();
                        TelescopeHardware.isBleConnectSuccess = true;
                    }
                }
                else
                {
                    // Serial and network links both open through ConnectToAM5, which reads the
                    // saved mode, port and address; a failure shows a message naming the port or
                    // address and returns.
                    bool bIsConnectSuccess = TelescopeHardware.ConnectToAM5(true);

                    if (!bIsConnectSuccess)
                    {
                        if (bIsSerialPort)
                        {
                            WriteToLog("Open Serial Port result", "false");
                            if (TelescopeHardware.m_bIsChinese)
                            {
                                showMessage("打开" + strComPort + "失败", "打开COM失败");
                            }
                            else
                            {
                                showMessage("Failed to Open " + strComPort, "Open COM Fail");
                            }
                            return;
                        }
                        else
                        {
                            WriteToLog("Connect Socket result", "false");
                            if (TelescopeHardware.m_bIsChinese)
                            {
                                showMessage("连接到" + strIPAddr + "失败", "连接IP失败");
                            }
                            else
                            {
                                showMessage("Failed to connect " + strIPAddr, "Connect IP Fail");
                            }

                            return;
                        }
                    }
                }

                // Also reached after a failed Bluetooth connect, because that branch does not
                // return; the isbleconnected check below then leaves the layout disconnected.
                WriteToLog("Connect result", "true");

                if (rbbluetooth.Checked)
                {
                    if (isbleconnected)
                    {
                        string strFwVer = TelescopeHardware.GetFirmwareVer();

                        // Fewer than 4 characters of firmware text counts as no supported device;
                        // over Bluetooth the link is left open in that case.
                        if (strFwVer.Length > 3)
                        {
                            SetCtrlConnectedState(true);
                            TelescopeHardware.s_bIsConnectNeverSuccess = false;
                            WriteToLog("Ble connect ", "sucess");
                        }
                        else
                        {
                            WriteToLog("No TorlaRio device is found, GetFirmwareVer: " + strFwVer, "");
                            if (TelescopeHardware.m_bIsChinese)
                            {
                                showMessage("未找到TorlaRio设备，请检查您的串口或IP地址和蓝牙", "未找到Mount");
                            }
                            else
                            {
                                showMessage("No TorlaRio device is found, please check your Serial Port or IP address", "No Mount found");
                            }
                        }
                    }
                }
                else
                {
                    string strFwVer = TelescopeHardware.GetFirmwareVer();

                    if (strFwVer.Length > 3)
                    {
                        SetCtrlConnectedState(true);
                        TelescopeHardware.s_bIsConnectNeverSuccess = false;
                    }
                    else
                    {
                        WriteToLog("No TorlaRio device is found, GetFirmwareVer: " + strFwVer, "");
                        // Over serial or network the link is closed again when no firmware version
                        // comes back, so the port or socket is not left held.
                        TelescopeHardware.ConnectToAM5(false);
                        if (TelescopeHardware.m_bIsChinese)
                        {
                            showMessage("未找到TorlaRio设备，请检查您的串口或IP地址和蓝牙", "未找到Mount");
                        }
                        else
                        {
                            showMessage("No TorlaRio device is found, please check your Serial Port or IP address", "No Mount found");
                        }
                    }
                    // Park needs an equatorial mount ("G" in the status) with firmware version 119
                    // or later; this runs whether or not the firmware check above succeeded.
                    if(TelescopeHardware.GetStatus().Contains("G"))
                    {
                        if(TelescopeHardware.GetFirmwareVerInt() < 119)
                        {
                            btnPark.Enabled = false;
                        } else
                        {
                            btnPark.Enabled = true;
                        }
                    } else
                    {
                        btnPark.Enabled = false;
                    }
                }
            }
            else
            {
                int nConnectionNum = TelescopeHardware.GetConnectionNum();

                // Disconnecting closes through ConnectToAM5(false) and restores the disconnected
                // layout; the log line names serial or socket from the radio button only.
                TelescopeHardware.ConnectToAM5(false);
                SetCtrlConnectedState(false);

                if (rbSerialPort.Checked)
                {
                    WriteToLog("Close Serial Port", "true");
                }
                else
                {
                    WriteToLog("Disconnect the socket", "true");
                }
            }

            RefreshUI();
        }

        /// <summary>
        /// Restores the last serial or network connection without user input. For serial it tries
        /// the saved port first, then each port present, and stops at the first one whose firmware
        /// reply is longer than 3 characters. It reports success only through a CONNECTED "true"
        /// update; failure leaves things as they were.
        /// </summary>
        private void AutoConnectToMount()
        {
            if (TelescopeHardware.GetConnectionStatus())
            {
                //Already connected
                return;
            }

            bool bIsSerialPort = TelescopeHardware.GetLastConnectionMode();
            string strComPort = TelescopeHardware.GetLastComPort();
            string strIPAddr = TelescopeHardware.GetLastIpAddr();

            if (bIsSerialPort)
            {
                // A saved port that does not start with "COM" skips the direct attempt and goes
                // straight to the scan below.
                if (strComPort.StartsWith("COM"))
                {
                    bool bIsConnectSuccess = TelescopeHardware.ConnectToAM5(true);
                    if (bIsConnectSuccess)
                    {
                        string strFwRet = TelescopeHardware.GetFirmwareVer();
                        if (strFwRet.Length > 3)
                        {
                            RefreshUI(TelescopeHardware.UI_ACTIONS.CONNECTED, "true");
                            return;
                        }
                    }
                }

                // Scans every present port, including the saved one already tried, with a 100 ms
                // pause before each attempt.
                string[] ports = TelescopeHardware.GetAvailablePorts();
                for (int i = 0; i < ports.Length; i++)
                {
                    Thread.Sleep(100);
                    // The candidate port is handed over by saving it as the current port, since
                    // ConnectToAM5 takes no port argument.
                    TelescopeHardware.SaveCurrComPort(ports[i]);

                    bool bIsConnectSuccess = TelescopeHardware.ConnectToAM5(true);
                    if (bIsConnectSuccess)
                    {
                        string strFwRet = TelescopeHardware.GetFirmwareVer();
                        if (strFwRet.Length > 3)
                        {
                            RefreshUI(TelescopeHardware.UI_ACTIONS.CONNECTED, "true");
                            return;
                        }
                    }
                }
            }
            else
            {
                // Network mode makes a single attempt, and only when the saved address passes
                // ParseIPAddr.
                bool bIsIpAddrValid = ParseIPAddr(strIPAddr);
                if (bIsIpAddrValid)
                {
                    bool bIsConnectSuccess = TelescopeHardware.ConnectToAM5(true);

                    if (bIsConnectSuccess)
                    {
                        string strFwRet = TelescopeHardware.GetFirmwareVer();
                        if (strFwRet.Length > 3)
                        {
                            RefreshUI(TelescopeHardware.UI_ACTIONS.CONNECTED, "true");
                            return;
                        }
                    }
                }
            }

            return;
        }

        /// <summary>
        /// Applies a connected or disconnected report. The Connect button's caption serves as the
        /// current-state marker, so a repeated report with the same value does not rebuild the
        /// layout. Boolean.Parse accepts "true" or "True" in any case and throws on anything else.
        /// </summary>
        private void ParseConnected(string strConnected)
        {
            bool bIsConnected = Boolean.Parse(strConnected);

            if (bIsConnected)
            {
                if (btnConnect.Text == SharedResources.BtnConnectText)
                {
                    SetCtrlConnectedState(true);
                }
            }
            else
            {
                if (btnConnect.Text == SharedResources.BtnDisconnectText)
                {
                    SetCtrlConnectedState(false);
                }
            }
        }

        /// <summary>
        /// Shows the firmware version prefixed with "v". When the settings window exists, it also
        /// enables features by version number: 123 or later for altitude limit and meridian
        /// behaviour, 120 or later for clearing alignment data.
        /// </summary>
        private void ParseFwVer(string strFwVer)
        {
            lbFirmvareVerValue.Text = "v" + strFwVer;

            if (m_setupForm != null)
            {
                int nFwVer = TelescopeHardware.ParseFirmwareVer(strFwVer);
                // Only the 123-and-later branch asks the settings window to reload its values,
                // because the other branch just disables the groups that would show them.
                if (nFwVer >= 123)
                {
                    m_setupForm.gbAltitudeLimit.Enabled = true;
                    m_setupForm.gbMeridianBehavior.Enabled = true;
                    m_setupForm.GetInitValue();
                }
                else
                {
                    m_setupForm.gbAltitudeLimit.Enabled = false;
                    m_setupForm.gbMeridianBehavior.Enabled = false;
                }

                if (nFwVer >= 120)
                {
                    m_setupForm.btnClearAlignData.Enabled = true;
                }
                else
                {
                    m_setupForm.btnClearAlignData.Enabled = false;
                }

                // Same Park rule as in ConnectToMount, but applied only while the settings window
                // exists; without it the Park button keeps its previous state.
                if (TelescopeHardware.GetStatus().Contains("G"))
                {
                    if (TelescopeHardware.ParseFirmwareVer(strFwVer) >= 119)
                    {
                        btnPark.Enabled = true;
                    } else
                    {
                        btnPark.Enabled = false;
                    }
                } else
                {
                    btnPark.Enabled = false;
                }
            }
        }

        /// <summary>
        /// Reads the mount's status letters. "n" means not tracking on firmware before 110; "G"
        /// means equatorial and "Z" means alt-azimuth. The matching mode is reflected in the combo
        /// box, the window caption and the Park button.
        /// </summary>
        private void ParseStatus(string strStatus)
        {
            // On firmware 110 and later tracking is not taken from this string; TRACKING_STATUS
            // updates handled by ParseTrackingStatus drive the check box and lamp instead.
            if (TelescopeHardware.s_nFirmwareVer < 110)
            {
                if (strStatus.Contains("n"))
                {
                    chbTracking.Checked = false;
                    showTrackingStatusPic(false);

                }
                else
                {
                    chbTracking.Checked = true;
                    showTrackingStatusPic(true);
                }
            }

            // While the user is choosing a mode, the status must not overwrite the combo box, so
            // the mode part is skipped.
            if (m_bModeSelectedByClick)
            {
                return;
            }

            if (strStatus.Contains("G")) //Equatorial
            {
                if (cbModeSelect.Text != SharedResources.EquatorialMount)
                {
                    cbModeSelect.Text = SharedResources.EquatorialMount;
                }

                if (!(this.Text.Contains(SharedResources.EquatorialMount)))
                {
                    this.Text = GetTitle(SharedResources.EquatorialMount);
                }
                // Park in equatorial mode also requires firmware 119 or later.
                if (TelescopeHardware.GetFirmwareVerInt() >= 119)
                {
                    btnPark.Enabled = true;
                } else
                {
                    btnPark.Enabled = false;
                }
            }

            if (strStatus.Contains("Z")) //Alt-Azimuth
            {
                if (cbModeSelect.Text != SharedResources.AltAzimuthMount)
                {
                    cbModeSelect.Text = SharedResources.AltAzimuthMount;
                }

                if (!(this.Text.Contains(SharedResources.AltAzimuthMount)))
                {
                    this.Text = GetTitle(SharedResources.AltAzimuthMount);
                }
                // Alt-azimuth mode disables Park whatever the firmware version.
                btnPark.Enabled = false;
            }
        }

        /// <summary>
        /// Only the exact text "True" turns tracking on; any other text, including "true", turns it
        /// off.
        /// </summary>
        private void ParseTrackingStatus(string strTrackingStatus)
        {
            if (strTrackingStatus == "True")
            {
                chbTracking.Checked = true;
                showTrackingStatusPic(true);
            }
            else
            {
                chbTracking.Checked = false;
                showTrackingStatusPic(false);
            }
        }

        /// <summary>
        /// Shows the port that automatic connection chose; with the drop-down list style the text
        /// takes effect only if that port is already in the list.
        /// </summary>
        private void ParseComPort(string strComPort)
        {
            cbComPort.Text = strComPort;
            WriteToLog("AutoConnection", "Set Com Port: " + strComPort);
        }

        /// <summary>
        /// Remote request to connect ("true") or disconnect (any other text). It acts only when the
        /// Connect button's caption shows the opposite state, so a request matching the current
        /// state is just logged.
        /// </summary>
        private void ParseToConnect(string strConnect)
        {
            if (strConnect == "true")
            {
                if (btnConnect.Text == SharedResources.BtnConnectText)
                {
                    WriteToLog("AutoConnection", "Press the Connect button");
                    // Runs the same path as a user click; the handler ignores its sender and event
                    // arguments, so nulls are accepted.
                    btnConnect_Click(null, null);
                }
                else
                {
                    WriteToLog("AutoConnection", "the Connect button is not " + SharedResources.BtnConnectText);
                }
            }
            else
            {
                if (btnConnect.Text == SharedResources.BtnDisconnectText)
                {
                    WriteToLog("AutoConnection", "Press the DisConnect button");
                    btnConnect_Click(null, null);
                }
                else
                {
                    WriteToLog("AutoConnection", "the Connect button is not " + SharedResources.BtnConnectText);
                }
            }
        }

        /// <summary>
        /// Handles a reported lost link: only the text "Disconnected" runs the normal disconnect
        /// path and leaves a red notice that stays until a later connect hides it.
        /// </summary>
        private void ParseAccidentDisconnect(string strConnection)
        {
            if (strConnection == "Disconnected")
            {
                TelescopeHardware.WriteToLog("AccidentDisconnected", "Show disconnected infomation and close connection from the mount");
                ConnectToMount(false);
                lbShowInfo.Text = SharedResources.AccidentDisconnectDetectedText;
                lbShowInfo.Visible = true;
            }
        }

        private void ParseMountType(string strMountType)
        {
            lbMountType.Text = strMountType;
        }

        /// <summary>
        /// Splits the "TYPE(SERIAL)" string built by RefreshUI by fixed positions, skipping the "("
        /// and taking 12 serial characters. A string containing "AM5N" is read as a 4-character
        /// type, serial from index 5; any other as a 3-character type, serial from index 4.
        /// </summary>
        private void ParseMountSN(string strMountSN)
        {
            if (strMountSN.Contains("AM5N"))
            {
                string strMountType = strMountSN.Substring(0, 4);
                string strSN = strMountSN.Substring(5, 12);
                lbMountType.Text = strMountType + ":";
                lbSN.Text = "SN: " + strSN;
            }
            else
            {
                // Example: "ABC(123456789012)" gives type "ABC" and serial "123456789012"; the
                // closing ")" falls after the 12 characters and is dropped.
                string strMountType = strMountSN.Substring(0, 3);
                string strSN = strMountSN.Substring(4, 12);
                lbMountType.Text = strMountType + ":";
                lbSN.Text = "SN: " + strSN;
            }
        }

        private bool ParseIPAddr(string strIPAddr)
        {
            string[] strArray = strIPAddr.Split('.');
            if (strArray.Length != 4)
            {
                return false;
            }

            for (int i = 0; i < strArray.Length; i++)
            {
                int nRet;
                if (!int.TryParse(strArray[i], out nRet))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Logs the message under its caption, then shows it; an empty caption uses the
        /// caption-less MessageBox overload.
        /// </summary>
        private void showMessage(string strMsg, string strCaption)
        {
            WriteToLog(strCaption, strMsg);

            if (strCaption.Length == 0)
            {
                MessageBox.Show(strMsg);
            }
            else
            {
                MessageBox.Show(strMsg, strCaption);
            }
        }

        private void WriteToLog(string strToDo, string strLog)
        {
            TelescopeHardware.WriteToLog(strToDo, strLog);
        }

        #endregion

        #region "event process functions"

        private void FrmMain_Load(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Switching to serial turns off the Bluetooth search and device list and enables Connect;
        /// SetConnectionMode handles the port and address inputs.
        /// </summary>
        private void rbSerialPort_CheckedChanged(object sender, EventArgs e)
        {
            if (rbSerialPort.Checked)
            {
                SetConnectionMode(true);
                btnConnect.Enabled = true;
                btnseBt.Enabled = false;
                listboxBleDevice.Enabled = false;
            }
        }

        private void rbSocket_CheckedChanged(object sender, EventArgs e)
        {
            if (rbSocket.Checked)
            {
                SetConnectionMode(false);
                btnConnect.Enabled = true;
                btnseBt.Enabled = false;
                listboxBleDevice.Enabled = false;
            }
        }

        /// <summary>
        /// Switching to Bluetooth leaves Connect enabled only if a device is already listed.
        /// </summary>
        private void rbbluetooth_CheckedChanged(object sender, EventArgs e)
        {
            if (rbbluetooth.Checked)
            {
                SetConnectionMode();
            }
        }

        /// <summary>
        /// Re-reads the ports each time the drop-down is pressed, so ports added or removed since
        /// startup appear before the list opens.
        /// </summary>
        private void cbComPort_MouseDown(object sender, MouseEventArgs e)
        {
            RefreshComPorts();
        }

        /// <summary>
        /// Although declared async, it contains no await and runs to completion on the UI thread.
        /// The caption decides the direction, which is why ParseToConnect can call it directly.
        /// </summary>
        private async void btnConnect_Click(object sender, EventArgs e)
        {
            if (btnConnect.Text == SharedResources.BtnConnectText)
            {
                ConnectToMount(true);
            }
            else
            {
                ConnectToMount(false);
            }
        }

        /// <summary>
        /// The Click event fires before the user commits a selection, so the flag is already set
        /// when SelectionChangeCommitted arrives.
        /// </summary>
        private void cbModeSelect_Click(object sender, EventArgs e)
        {
            m_bModeSelectedByClick = true;
        }

        /// <summary>
        /// Asks the user to confirm a mode change. It sends the new mode to the mount and explains
        /// that it takes effect after the mount restarts; only selections that started with a click
        /// are considered.
        /// </summary>
        private void cbModeSelect_SelectionChangeCommitted(object sender, EventArgs e)
        {
            if (!m_bModeSelectedByClick)
            {
                return;
            }

            string strCurModeSettings = cbModeSelect.Text;

            string strToDo = "";
            string strTitle = "";
            if (TelescopeHardware.m_bIsChinese)
            {
                strToDo = "确认将模式设置为" + strCurModeSettings + "吗？";
                strTitle = "提示";
            }
            else
            {
                strToDo = "Are you sure you want to set to " + strCurModeSettings + "?";
                strTitle = "Tips";
            }

            DialogResult dResult = MessageBox.Show(strToDo, strTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question);
            // On No the flag is cleared before RefreshUI, so ParseStatus can put the combo box
            // back to the mode the mount reports.
            if (dResult == DialogResult.No)
            {
                m_bModeSelectedByClick = false;
                RefreshUI();
                return;
            }

            if (strCurModeSettings == SharedResources.EquatorialMount)
            {
                WriteToLog("Select Mount Mode", SharedResources.EquatorialMount);
                TelescopeHardware.SetMountMode(true);
            }
            else
            {
                WriteToLog("Select Mount Mode", SharedResources.AltAzimuthMount);
                TelescopeHardware.SetMountMode(false);
            }

            strToDo = "";
            if (TelescopeHardware.m_bIsChinese)
            {
                strToDo = "您已将模式设置为" + strCurModeSettings + "，新模式将在重启设备后生效";
            }
            else
            {
                strToDo = "You set the mount to " + strCurModeSettings + ". Please restart the mount to take effect";
            }
            MessageBox.Show(strToDo);

            // On Yes the flag is still set during this refresh, so ParseStatus keeps the user's
            // choice shown instead of the old mode the mount still reports until restart.
            RefreshUI();

            m_bModeSelectedByClick = false;
        }

        /// <summary>
        /// Shows or hides the settings window to match the check box; the box is disabled while
        /// that happens and focused again afterwards.
        /// </summary>
        private void chbAdvanced_Click(object sender, EventArgs e)
        {
            chbAdvanced.Enabled = false;
            if (m_setupForm == null)
            {
                m_setupForm = new SetupDialogForm();
                // Registers the move-rate callback only when the window is first created here;
                // RefreshfrmMainUIFun keeps the move-rate list in step with what the window
                // reports.
                m_setupForm.SetFreshfrmMainCallBack(RefreshfrmMainUICallBackFun);
            }

            if (chbAdvanced.Checked)
            {
                m_setupForm.TopMost = true;
                m_setupForm.Show();
            }
            else
            {
                m_setupForm.Hide();
            }
            chbAdvanced.Enabled = true;
            chbAdvanced.Focus();
        }
        /// <summary>
        /// Runs the firmware update window modally. Updates are refused over Bluetooth, the
        /// settings window is hidden during the update and restored afterwards, and
        /// TelescopeHardware.s_bIsUpdatingFirmware stays true for the whole operation.
        /// </summary>
        private void btnFWUpdate_Click(object sender, EventArgs e)
        {
            if(TelescopeHardware.isBleConnectSuccess)
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    MessageBox.Show("蓝牙连接时不支持固件更新", "提示");
                }
                else
                {
                    MessageBox.Show("Firmware updates are not supoorted  when connected via Bluetooth", "Warning");
                }
                return;
            }
            TelescopeHardware.s_bIsUpdatingFirmware = true;
            bool bAdvancedChecked = false;
            if (m_setupForm != null && chbAdvanced.Checked)
            {
                bAdvancedChecked = true;
                chbAdvanced.Checked = false;
                m_setupForm.Hide();
            }
            
            bool bIsShow = false;
            // Confirmation is asked only when other clients hold connections; with none the update
            // window opens directly.
            if (TelescopeHardware.GetConnectionNum() > 0)
            {
                DialogResult dResult = MessageBox.Show(SharedResources.FWUpdateDialogText, "warning", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                if (dResult == DialogResult.Yes)
                {
                    bIsShow = true;
                }
            }
            else
            {
                bIsShow = true;
            }
            
            if (bIsShow)
            {
                // Any slew is aborted before the update window opens.
                TelescopeHardware.AbortSlew();

                WriteToLog("FWUpdate", "Open update panel");
                using (FWUpdate fwUpdate = new FWUpdate())
                {
                    fwUpdate.TopMost = true;
                    fwUpdate.ShowDialog();
                }
                WriteToLog("FWUpdate", "Close update panel");

                // After the update window closes, the date and time are checked again through
                // TelescopeHardware.
                TelescopeHardware.CheckDateTime();
            }

            // The settings window comes back only if it was open when the update started.
            if (bAdvancedChecked)
            {
                chbAdvanced.Checked = true;
                m_setupForm.Show();
            }
            TelescopeHardware.s_bIsUpdatingFirmware = false;
        }

        /// <summary>
        /// Each arrow button starts motion on mouse down and stops it on mouse up; N, S, W and E
        /// name the axis directions sent to TelescopeHardware.Move.
        /// </summary>
        private void btnUp_MouseDown(object sender, MouseEventArgs e)
        {
            WriteToLog("Move to North", "Start");
            TelescopeHardware.Move("N", true);
        }

        private void btnUp_MouseUp(object sender, MouseEventArgs e)
        {
            WriteToLog("Move to North", "Stop");
            TelescopeHardware.Move("N", false);
        }

        private void btnDown_MouseDown(object sender, MouseEventArgs e)
        {
            WriteToLog("Move to South", "Start");
            TelescopeHardware.Move("S", true);
        }

        private void btnDown_MouseUp(object sender, MouseEventArgs e)
        {
            WriteToLog("Move to South", "Stop");
            TelescopeHardware.Move("S", false);
        }

        private void btnLeft_MouseDown(object sender, MouseEventArgs e)
        {
            WriteToLog("Move to West", "Start");
            TelescopeHardware.Move("W", true);
        }

        private void btnLeft_MouseUp(object sender, MouseEventArgs e)
        {
            WriteToLog("Move to West", "Stop");
            TelescopeHardware.Move("W", false);
        }

        private void btnRight_MouseDown(object sender, MouseEventArgs e)
        {
            WriteToLog("Move to East", "Start");
            TelescopeHardware.Move("E", true);
        }

        private void btnRight_MouseUp(object sender, MouseEventArgs e)
        {
            WriteToLog("Move to East", "Stop");
            TelescopeHardware.Move("E", false);
        }


        /// <summary>
        /// Diagonal buttons send two single-axis commands in a row on press, and stop both axes on
        /// release.
        /// </summary>
        private void btnUpLeft_MouseDown(object sender, MouseEventArgs e)
        {
            WriteToLog("Move to NorthWest", "Start");
            TelescopeHardware.Move("N", true);
            TelescopeHardware.Move("W", true);
        }

        private void btnUpLeft_MouseUp(object sender, MouseEventArgs e)
        {
            WriteToLog("Move to NorthWest", "Stop");
            TelescopeHardware.Move("N", false);
            TelescopeHardware.Move("W", false);
        }

        private void btnUpRight_MouseDown(object sender, MouseEventArgs e)
        {
            WriteToLog("Move to NorthEast", "Start");
            TelescopeHardware.Move("N", true);
            TelescopeHardware.Move("E", true);
        }

        private void btnUpRight_MouseUp(object sender, MouseEventArgs e)
        {
            WriteToLog("Move to NorthEast", "Stop");
            TelescopeHardware.Move("N", false);
            TelescopeHardware.Move("E", false);
        }

        private void btnDownLeft_MouseDown(object sender, MouseEventArgs e)
        {
            WriteToLog("Move to SouthWest", "Start");
            TelescopeHardware.Move("S", true);
            TelescopeHardware.Move("W", true);
        }

        private void btnDownLeft_MouseUp(object sender, MouseEventArgs e)
        {
            WriteToLog("Move to SouthWest", "Stop");
            TelescopeHardware.Move("S", false);
            TelescopeHardware.Move("W", false);
        }

        private void btnDownRight_MouseDown(object sender, MouseEventArgs e)
        {
            WriteToLog("Move to SouthEast", "Start");
            TelescopeHardware.Move("S", true);
            TelescopeHardware.Move("E", true);
        }

        private void btnDownRight_MouseUp(object sender, MouseEventArgs e)
        {
            WriteToLog("Move to SouthEast", "Stop");
            TelescopeHardware.Move("S", false);
            TelescopeHardware.Move("E", false);
        }

        /// <summary>
        /// Stop sends an empty direction with false on mouse down; it has no mouse-up handler.
        /// </summary>
        private void btnStop_MouseDown(object sender, MouseEventArgs e)
        {
            WriteToLog("Stop Move", "Stop Move");
            TelescopeHardware.Move("", false);
        }

        /// <summary>
        /// Marks the next index change as user-made; see cbMoveRate_SelectedIndexChanged.
        /// </summary>
        private void cbMoveRate_Click(object sender, EventArgs e)
        {
            m_bMoveRateByClick = true;
        }

        /// <summary>
        /// Writes the user's rate choice to the mount once per click, clearing the flag first so a
        /// later change made in code is ignored.
        /// </summary>
        private void cbMoveRate_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (!m_bMoveRateByClick)
            {
                return;
            }

            m_bMoveRateByClick = false;
            // Index to rate: "0.5X" at index 0 sends 1, "720X" at index 7 sends 8.
            int nCurrMoveRate = cbMoveRate.SelectedIndex;
            nCurrMoveRate++;
            WriteToLog("Set MoveRate", nCurrMoveRate.ToString());
            TelescopeHardware.MoveRate = nCurrMoveRate;
        }

        /// <summary>
        /// A CheckBox toggles Checked before raising Click, so this reads the new state, sends it
        /// to the mount and updates the lamp without waiting for a status report.
        /// </summary>
        private void chbTracking_Click(object sender, EventArgs e)
        {
            bool bIsEnabled = chbTracking.Checked;
            WriteToLog("Set Tracking Enable", bIsEnabled.ToString());
            TelescopeHardware.SetTrackEnable(bIsEnabled);

            showTrackingStatusPic(bIsEnabled);
        }

        /// <summary>
        /// Starts the mount's find-home routine; no result is waited for here.
        /// </summary>
        private void btnGoHome_Click(object sender, EventArgs e)
        {
            WriteToLog("Go Home", "Go Home");
            TelescopeHardware.FindHome();
        }

        /// <summary>
        /// Opens a web page in the default browser, chosen by the UI language.
        /// </summary>
        private void picAM5_Click(object sender, EventArgs e)
        {
            try
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    System.Diagnostics.Process.Start("https://www.mountmaker-cn.example/");
                }
                else
                {
                    System.Diagnostics.Process.Start("https://www.mountmaker.example/");
                }
            }
            catch (System.ComponentModel.Win32Exception noBrowser)
            {
                // Among browser-launch Win32 errors only this one error code shows a message;
                // other Win32 errors are dropped, and any other exception shows its message.
                if (noBrowser.ErrorCode == -2147467259)
                    MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other)
            {
                MessageBox.Show(other.Message);
            }
        }

        /// <summary>
        /// Opens the ASCOM standards web page in the default browser, with the same error handling
        /// as picAM5_Click.
        /// </summary>
        private void picASCOM_Click(object sender, EventArgs e)
        {
            try
            {
                System.Diagnostics.Process.Start("https://ascom-standards.org/");
            }
            catch (System.ComponentModel.Win32Exception noBrowser)
            {
                if (noBrowser.ErrorCode == -2147467259)
                    MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other)
            {
                MessageBox.Show(other.Message);
            }
        }

        /// <summary>
        /// If other clients still hold connections, the user is asked first, with No as the default
        /// button. No cancels the close; Yes, or no open connections, lets
        /// TelescopeHardware.ServerClosing run.
        /// </summary>
        private void frmMain_FormClosing(object sender, FormClosingEventArgs e)
        {
            int nConnectionNum = TelescopeHardware.GetConnectionNum();
            if (nConnectionNum > 0)
            {
                string strToDo;
                string strTitle;
                if (TelescopeHardware.m_bIsChinese)
                {
                    strToDo = "仍有软件正在连接，是否要关闭？";
                    strTitle = "温馨提示";
                }
                else
                {
                    strToDo = "There is still software connecting, do you want to close it?";
                    strTitle = "Tips";
                }

                if (MessageBox.Show(strToDo, strTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button2) == DialogResult.Yes)
                {
                    TelescopeHardware.ServerClosing();
                }
                else
                {
                    e.Cancel = true;
                    return;
                }
            }

            TelescopeHardware.ServerClosing();
        }
        #endregion

        /// <summary>
        /// Asks the settings window, if one was created, to close itself.
        /// </summary>
        public void StopToFreshUI()
        {
            if (m_setupForm != null)
            {
                m_setupForm.CloseSetupDialogForm();
            }
        }

        /// <summary>
        /// Blocks until the settings window's transfer finishes; does nothing when no settings
        /// window exists.
        /// </summary>
        public void WaitForThreadToFinish()
        {
            if (m_setupForm != null)
            {
                m_setupForm.WaitForTransFinish();
            }
        }

        /// <summary>
        /// Shows "&lt;action&gt; &lt;error word&gt; : &lt;detail&gt;" in red and restarts the hide
        /// countdown. The timer is started only when it is not already running, so a burst of
        /// errors keeps a single timer.
        /// </summary>
        private void ShowErrInfoToUI(string strToDo, string strErrInfo)
        {
            lbShowError.Text = strToDo + " " + SharedResources.ErrorText + " : " + strErrInfo;
            lbShowError.Visible = true;
            m_timerErrInfoCnt = 0;
            if (!m_timerShowErrInfo.Enabled)
            {
                m_timerShowErrInfo.Start();
            }
        }

        /// <summary>
        /// Runs every 100 ms; after 50 ticks with no new error it hides the label and stops itself.
        /// </summary>
        private void TimerShowErrInfo_Tick(object sender, EventArgs e)
        {
            m_timerErrInfoCnt++;
            if (m_timerErrInfoCnt > m_timerErrInfoTotalCnt)
            {
                lbShowError.Visible = false;
                m_timerShowErrInfo.Stop();
            }
        }

        /// <summary>
        /// Toggles park. Parking sends the Park command and sets the flag. Unparking sends no
        /// command here: it clears the flag and re-enables the direction buttons.
        /// </summary>
        private void btnPark_Click(object sender, EventArgs e)
        {
            if (TelescopeHardware.isPark)
            {
                TelescopeHardware.isPark = false;
                setParkstation();
            }
            else
            {
                WriteToLog("Park", "Park");
                TelescopeHardware.Park();
                TelescopeHardware.isPark = true;
                setParkstation();
            }


        }

        /// <summary>
        /// The topmost button shows one image when the pointer is away and a hover image when it is
        /// over the button, each in a pinned and an unpinned variant chosen from m_isTopShow.
        /// </summary>
        private void buttonTop_MouseLeave(object sender, EventArgs e)
        {
            if (m_isTopShow)
            {
                buttonTop.BackgroundImage = global::ASCOM.TorlaRio.Properties.Resources.Topping;
            }
            else
            {
                buttonTop.BackgroundImage = global::ASCOM.TorlaRio.Properties.Resources.ToppingCancel;
            }
        }

        private void buttonTop_MouseEnter(object sender, EventArgs e)
        {
            if (m_isTopShow)
            {
                buttonTop.BackgroundImage = global::ASCOM.TorlaRio.Properties.Resources.topHover;
            }
            else
            {
                buttonTop.BackgroundImage = global::ASCOM.TorlaRio.Properties.Resources.nTopHover;
            }
        }

        /// <summary>
        /// After a press the pointer is still over the button, so the hover image for the new state
        /// is shown.
        /// </summary>
        private void buttonTop_MouseUp(object sender, MouseEventArgs e)
        {
            if (m_isTopShow)
            {
                buttonTop.BackgroundImage = global::ASCOM.TorlaRio.Properties.Resources.topHover;
            }
            else
            {
                buttonTop.BackgroundImage = global::ASCOM.TorlaRio.Properties.Resources.nTopHover;
            }
        }

        /// <summary>
        /// Each press flips the topmost state and updates the image and tooltip together; the state
        /// is saved when the form closes.
        /// </summary>
        private void buttonTop_MouseDown(object sender, MouseEventArgs e)
        {
            m_isTopShow = !m_isTopShow;

            this.TopMost = m_isTopShow;
            if (m_isTopShow)
            {
                buttonTop.BackgroundImage = global::ASCOM.TorlaRio.Properties.Resources.Topping;
                if (TelescopeHardware.m_bIsChinese)
                {
                    toolTip1.SetToolTip(this.buttonTop, "当前界面顶置。如需取消顶置请点击此处");
                }
                else
                {
                    toolTip1.SetToolTip(this.buttonTop, "Current interface is overhead. Click here to cancel overhead");
                }
            }
            else
            {
                buttonTop.BackgroundImage = global::ASCOM.TorlaRio.Properties.Resources.ToppingCancel;
                if (TelescopeHardware.m_bIsChinese)
                {
                    toolTip1.SetToolTip(this.buttonTop, "当前界面非顶置。如需顶置请点击此处");
                }
                else
                {
                    toolTip1.SetToolTip(this.buttonTop, "Current interface is not overhead. Click here for overhead");
                }
            }
        }

        /// <summary>
        /// Starts a Bluetooth scan if an adapter is active; Connect stays disabled until the search
        /// window returns a device or is closed.
        /// </summary>
        private void search_BT(System.Object sender, System.EventArgs e)
        {
            if (BluetoothRadio.PrimaryRadio == null)
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    MessageBox.Show("蓝牙未打开，请先打开蓝牙", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning);

                }
                else
                {
                    MessageBox.Show("Bluetooth is not turned on, please turn on Bluetooth first", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }

            }
            else
            {
                this.SearchBle();
                btnConnect.Enabled = false;
            }

        }
        /// <summary>
        /// Starts the scan, then shows the search window centred on this form and owned by it;
        /// found devices arrive through the SBleInfo event wired in the constructor.
        /// </summary>
        private void SearchBle()
        {
            searchBle.search();

            if (searchBle == null)
            {
                searchBle = new SearchBle(this);
            }
            searchBle.StartPosition = FormStartPosition.CenterParent;
            searchBle.Show(this);

        }

        /// <summary>
        /// Picking a listed device is enough to allow Connect; closeSearchBleandConnect sets Dev
        /// itself.
        /// </summary>
        private void listboxBleDevice_SelectedIndexChanged(object sender, EventArgs e)
        {
            btnConnect.Enabled = true;
        }

        /// <summary>
        /// Saves the final topmost state so InitUI can restore it on the next start.
        /// </summary>
        private void frmMain_FormClosed(object sender, FormClosedEventArgs e)
        {
            TelescopeHardware.SaveTopMastState(this.TopMost);
        }

        /// <summary>
        /// Disposes the designer's components container, which owns the tooltip and the error
        /// timer, then the form itself.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Creates and lays out every control and wires its events. The COM list's initial entry is
        /// cleared by InitUI, and the nine move-rate entries fix the index-plus-one rate numbering
        /// used by the move-rate handlers.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmMain));
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.btnPark = new System.Windows.Forms.Button();
            this.gbMountInfo = new System.Windows.Forms.GroupBox();
            this.label1 = new System.Windows.Forms.Label();
            this.lbSN = new System.Windows.Forms.Label();
            this.lbMountType = new System.Windows.Forms.Label();
            this.listboxBleDevice = new System.Windows.Forms.ListBox();
            this.btnseBt = new System.Windows.Forms.Button();
            this.rbbluetooth = new System.Windows.Forms.RadioButton();
            this.cbModeSelect = new System.Windows.Forms.ComboBox();
            this.lbMode = new System.Windows.Forms.Label();
            this.lbConnectedStatus = new System.Windows.Forms.Label();
            this.lbFirmvareVerValue = new System.Windows.Forms.Label();
            this.btnFWUpdate = new System.Windows.Forms.Button();
            this.lbFirmwareVer = new System.Windows.Forms.Label();
            this.tbIPAddr = new System.Windows.Forms.TextBox();
            this.rbSocket = new System.Windows.Forms.RadioButton();
            this.cbComPort = new System.Windows.Forms.ComboBox();
            this.btnConnect = new System.Windows.Forms.Button();
            this.rbSerialPort = new System.Windows.Forms.RadioButton();
            this.chbAdvanced = new System.Windows.Forms.CheckBox();
            this.lbTitle1 = new System.Windows.Forms.Label();
            this.gbMovement = new System.Windows.Forms.GroupBox();
            this.pictureBoxTrackingStatus = new System.Windows.Forms.PictureBox();
            this.btnGoHome = new System.Windows.Forms.Button();
            this.cbMoveRate = new System.Windows.Forms.ComboBox();
            this.chbTracking = new System.Windows.Forms.CheckBox();
            this.btnDownRight = new System.Windows.Forms.Button();
            this.btnDown = new System.Windows.Forms.Button();
            this.btnDownLeft = new System.Windows.Forms.Button();
            this.btnRight = new System.Windows.Forms.Button();
            this.btnStop = new System.Windows.Forms.Button();
            this.btnLeft = new System.Windows.Forms.Button();
            this.btnUpRight = new System.Windows.Forms.Button();
            this.btnUp = new System.Windows.Forms.Button();
            this.btnUpLeft = new System.Windows.Forms.Button();
            this.lbTitle2 = new System.Windows.Forms.Label();
            this.lbShowInfo = new System.Windows.Forms.Label();
            this.lbShowError = new System.Windows.Forms.Label();
            this.m_timerShowErrInfo = new System.Windows.Forms.Timer(this.components);
            this.buttonTop = new System.Windows.Forms.Button();
            this.picASCOM = new System.Windows.Forms.PictureBox();
            this.picAM5 = new System.Windows.Forms.PictureBox();
            this.gbMountInfo.SuspendLayout();
            this.gbMovement.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxTrackingStatus)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picAM5)).BeginInit();
            this.SuspendLayout();
            // 
            // toolTip1
            // 
            this.toolTip1.AutoPopDelay = 1000;
            this.toolTip1.InitialDelay = 500;
            this.toolTip1.ReshowDelay = 100;
            // 
            // btnPark
            // 
            this.btnPark.Location = new System.Drawing.Point(218, 64);
            this.btnPark.Name = "btnPark";
            this.btnPark.Size = new System.Drawing.Size(125, 23);
            this.btnPark.TabIndex = 31;
            this.btnPark.Text = "Park";
            this.toolTip1.SetToolTip(this.btnPark, "Device goto to the default Park location, only effective in equatorial mode");
            this.btnPark.UseVisualStyleBackColor = true;
            this.btnPark.Click += new System.EventHandler(this.btnPark_Click);
            // 
            // gbMountInfo
            // 
            this.gbMountInfo.Controls.Add(this.label1);
            this.gbMountInfo.Controls.Add(this.lbSN);
            this.gbMountInfo.Controls.Add(this.lbMountType);
            this.gbMountInfo.Controls.Add(this.listboxBleDevice);
            this.gbMountInfo.Controls.Add(this.btnseBt);
            this.gbMountInfo.Controls.Add(this.rbbluetooth);
            this.gbMountInfo.Controls.Add(this.cbModeSelect);
            this.gbMountInfo.Controls.Add(this.lbMode);
            this.gbMountInfo.Controls.Add(this.lbConnectedStatus);
            this.gbMountInfo.Controls.Add(this.lbFirmvareVerValue);
            this.gbMountInfo.Controls.Add(this.btnFWUpdate);
            this.gbMountInfo.Controls.Add(this.lbFirmwareVer);
            this.gbMountInfo.Controls.Add(this.tbIPAddr);
            this.gbMountInfo.Controls.Add(this.rbSocket);
            this.gbMountInfo.Controls.Add(this.cbComPort);
            this.gbMountInfo.Controls.Add(this.btnConnect);
            this.gbMountInfo.Controls.Add(this.rbSerialPort);
            this.gbMountInfo.Location = new System.Drawing.Point(17, 152);
            this.gbMountInfo.Name = "gbMountInfo";
            this.gbMountInfo.Size = new System.Drawing.Size(366, 156);
            this.gbMountInfo.TabIndex = 18;
            this.gbMountInfo.TabStop = false;
            this.gbMountInfo.Text = "Mount Info";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.ForeColor = System.Drawing.SystemColors.AppWorkspace;
            this.label1.Location = new System.Drawing.Point(14, 104);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(245, 12);
            this.label1.TabIndex = 44;
            this.label1.Text = "32-bit programs do not support Bluetooth";
            // 
            // lbSN
            // 
            this.lbSN.AutoSize = true;
            this.lbSN.Location = new System.Drawing.Point(29, 76);
            this.lbSN.Name = "lbSN";
            this.lbSN.Size = new System.Drawing.Size(0, 12);
            this.lbSN.TabIndex = 42;
            // 
            // lbMountType
            // 
            this.lbMountType.AutoSize = true;
            this.lbMountType.Location = new System.Drawing.Point(28, 36);
            this.lbMountType.Name = "lbMountType";
            this.lbMountType.Size = new System.Drawing.Size(0, 12);
            this.lbMountType.TabIndex = 41;
            // 
            // listboxBleDevice
            // 
            this.listboxBleDevice.FormattingEnabled = true;
            this.listboxBleDevice.ItemHeight = 12;
            this.listboxBleDevice.Location = new System.Drawing.Point(97, 83);
            this.listboxBleDevice.Name = "listboxBleDevice";
            this.listboxBleDevice.Size = new System.Drawing.Size(100, 16);
            this.listboxBleDevice.TabIndex = 40;
            this.listboxBleDevice.SelectedIndexChanged += new System.EventHandler(this.listboxBleDevice_SelectedIndexChanged);
            // 
            // btnseBt
            // 
            this.btnseBt.BackColor = System.Drawing.Color.Transparent;
            this.btnseBt.BackgroundImage = global::ASCOM.TorlaRio.Properties.Resources.search;
            this.btnseBt.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnseBt.Location = new System.Drawing.Point(208, 76);
            this.btnseBt.Name = "btnseBt";
            this.btnseBt.Size = new System.Drawing.Size(29, 29);
            this.btnseBt.TabIndex = 39;
            this.btnseBt.UseCompatibleTextRendering = true;
            this.btnseBt.UseVisualStyleBackColor = false;
            this.btnseBt.Click += new System.EventHandler(this.search_BT);
            // 
            // rbbluetooth
            // 
            this.rbbluetooth.AutoSize = true;
            this.rbbluetooth.Location = new System.Drawing.Point(11, 83);
            this.rbbluetooth.Name = "rbbluetooth";
            this.rbbluetooth.Size = new System.Drawing.Size(77, 16);
            this.rbbluetooth.TabIndex = 37;
            this.rbbluetooth.TabStop = true;
            this.rbbluetooth.Text = "Bluetooth";
            this.rbbluetooth.UseVisualStyleBackColor = true;
            this.rbbluetooth.CheckedChanged += new System.EventHandler(this.rbbluetooth_CheckedChanged);
            // 
            // cbModeSelect
            // 
            this.cbModeSelect.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbModeSelect.FormattingEnabled = true;
            this.cbModeSelect.Location = new System.Drawing.Point(210, 36);
            this.cbModeSelect.Name = "cbModeSelect";
            this.cbModeSelect.Size = new System.Drawing.Size(142, 20);
            this.cbModeSelect.TabIndex = 32;
            this.cbModeSelect.Visible = false;
            this.cbModeSelect.SelectionChangeCommitted += new System.EventHandler(this.cbModeSelect_SelectionChangeCommitted);
            this.cbModeSelect.Click += new System.EventHandler(this.cbModeSelect_Click);
            // 
            // lbMode
            // 
            this.lbMode.AutoSize = true;
            this.lbMode.Location = new System.Drawing.Point(163, 39);
            this.lbMode.Name = "lbMode";
            this.lbMode.Size = new System.Drawing.Size(29, 12);
            this.lbMode.TabIndex = 33;
            this.lbMode.Text = "Mode";
            this.lbMode.Visible = false;
            // 
            // lbConnectedStatus
            // 
            this.lbConnectedStatus.AutoSize = true;
            this.lbConnectedStatus.Location = new System.Drawing.Point(57, 36);
            this.lbConnectedStatus.Name = "lbConnectedStatus";
            this.lbConnectedStatus.Size = new System.Drawing.Size(59, 12);
            this.lbConnectedStatus.TabIndex = 36;
            this.lbConnectedStatus.Text = "Connected";
            this.lbConnectedStatus.Visible = false;
            // 
            // lbFirmvareVerValue
            // 
            this.lbFirmvareVerValue.AutoSize = true;
            this.lbFirmvareVerValue.Location = new System.Drawing.Point(114, 114);
            this.lbFirmvareVerValue.Name = "lbFirmvareVerValue";
            this.lbFirmvareVerValue.Size = new System.Drawing.Size(41, 12);
            this.lbFirmvareVerValue.TabIndex = 35;
            this.lbFirmvareVerValue.Text = "v1.0.0";
            // 
            // btnFWUpdate
            // 
            this.btnFWUpdate.Location = new System.Drawing.Point(232, 118);
            this.btnFWUpdate.Name = "btnFWUpdate";
            this.btnFWUpdate.Size = new System.Drawing.Size(122, 25);
            this.btnFWUpdate.TabIndex = 34;
            this.btnFWUpdate.Text = "Firmware Update";
            this.btnFWUpdate.UseVisualStyleBackColor = true;
            this.btnFWUpdate.Click += new System.EventHandler(this.btnFWUpdate_Click);
            // 
            // lbFirmwareVer
            // 
            this.lbFirmwareVer.AutoSize = true;
            this.lbFirmwareVer.Location = new System.Drawing.Point(28, 114);
            this.lbFirmwareVer.Name = "lbFirmwareVer";
            this.lbFirmwareVer.Size = new System.Drawing.Size(89, 12);
            this.lbFirmwareVer.TabIndex = 31;
            this.lbFirmwareVer.Text = "Firmware ver: ";
            // 
            // tbIPAddr
            // 
            this.tbIPAddr.Location = new System.Drawing.Point(97, 45);
            this.tbIPAddr.Name = "tbIPAddr";
            this.tbIPAddr.Size = new System.Drawing.Size(148, 21);
            this.tbIPAddr.TabIndex = 29;
            // 
            // rbSocket
            // 
            this.rbSocket.AutoSize = true;
            this.rbSocket.Location = new System.Drawing.Point(11, 49);
            this.rbSocket.Name = "rbSocket";
            this.rbSocket.Size = new System.Drawing.Size(65, 16);
            this.rbSocket.TabIndex = 27;
            this.rbSocket.TabStop = true;
            this.rbSocket.Text = "Network";
            this.rbSocket.UseVisualStyleBackColor = true;
            this.rbSocket.CheckedChanged += new System.EventHandler(this.rbSocket_CheckedChanged);
            // 
            // cbComPort
            // 
            this.cbComPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbComPort.FormattingEnabled = true;
            this.cbComPort.Items.AddRange(new object[] {
            "COM5"});
            this.cbComPort.Location = new System.Drawing.Point(97, 19);
            this.cbComPort.Name = "cbComPort";
            this.cbComPort.Size = new System.Drawing.Size(147, 20);
            this.cbComPort.TabIndex = 25;
            this.cbComPort.MouseDown += new System.Windows.Forms.MouseEventHandler(this.cbComPort_MouseDown);
            // 
            // btnConnect
            // 
            this.btnConnect.Location = new System.Drawing.Point(263, 17);
            this.btnConnect.Name = "btnConnect";
            this.btnConnect.Size = new System.Drawing.Size(91, 90);
            this.btnConnect.TabIndex = 28;
            this.btnConnect.Text = "Connect";
            this.btnConnect.UseVisualStyleBackColor = true;
            this.btnConnect.Click += new System.EventHandler(this.btnConnect_Click);
            // 
            // rbSerialPort
            // 
            this.rbSerialPort.AutoSize = true;
            this.rbSerialPort.Location = new System.Drawing.Point(11, 20);
            this.rbSerialPort.Name = "rbSerialPort";
            this.rbSerialPort.Size = new System.Drawing.Size(89, 16);
            this.rbSerialPort.TabIndex = 26;
            this.rbSerialPort.TabStop = true;
            this.rbSerialPort.Text = "Serial Port";
            this.rbSerialPort.UseVisualStyleBackColor = true;
            this.rbSerialPort.CheckedChanged += new System.EventHandler(this.rbSerialPort_CheckedChanged);
            // 
            // chbAdvanced
            // 
            this.chbAdvanced.AutoSize = true;
            this.chbAdvanced.Location = new System.Drawing.Point(218, 168);
            this.chbAdvanced.Name = "chbAdvanced";
            this.chbAdvanced.Size = new System.Drawing.Size(72, 16);
            this.chbAdvanced.TabIndex = 30;
            this.chbAdvanced.Text = "Advanced";
            this.chbAdvanced.UseVisualStyleBackColor = true;
            this.chbAdvanced.Click += new System.EventHandler(this.chbAdvanced_Click);
            // 
            // lbTitle1
            // 
            this.lbTitle1.AutoSize = true;
            this.lbTitle1.Font = new System.Drawing.Font("等线", 15F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lbTitle1.Location = new System.Drawing.Point(230, 37);
            this.lbTitle1.Name = "lbTitle1";
            this.lbTitle1.Size = new System.Drawing.Size(99, 21);
            this.lbTitle1.TabIndex = 20;
            this.lbTitle1.Text = "ZALDETIA Mount";
            // 
            // gbMovement
            // 
            this.gbMovement.Controls.Add(this.btnPark);
            this.gbMovement.Controls.Add(this.pictureBoxTrackingStatus);
            this.gbMovement.Controls.Add(this.btnGoHome);
            this.gbMovement.Controls.Add(this.cbMoveRate);
            this.gbMovement.Controls.Add(this.chbTracking);
            this.gbMovement.Controls.Add(this.btnDownRight);
            this.gbMovement.Controls.Add(this.btnDown);
            this.gbMovement.Controls.Add(this.chbAdvanced);
            this.gbMovement.Controls.Add(this.btnDownLeft);
            this.gbMovement.Controls.Add(this.btnRight);
            this.gbMovement.Controls.Add(this.btnStop);
            this.gbMovement.Controls.Add(this.btnLeft);
            this.gbMovement.Controls.Add(this.btnUpRight);
            this.gbMovement.Controls.Add(this.btnUp);
            this.gbMovement.Controls.Add(this.btnUpLeft);
            this.gbMovement.Location = new System.Drawing.Point(17, 325);
            this.gbMovement.Name = "gbMovement";
            this.gbMovement.Size = new System.Drawing.Size(366, 207);
            this.gbMovement.TabIndex = 21;
            this.gbMovement.TabStop = false;
            this.gbMovement.Text = "Movement";
            // 
            // pictureBoxTrackingStatus
            // 
            this.pictureBoxTrackingStatus.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.pictureBoxTrackingStatus.Location = new System.Drawing.Point(323, 140);
            this.pictureBoxTrackingStatus.Name = "pictureBoxTrackingStatus";
            this.pictureBoxTrackingStatus.Size = new System.Drawing.Size(20, 20);
            this.pictureBoxTrackingStatus.TabIndex = 20;
            this.pictureBoxTrackingStatus.TabStop = false;
            // 
            // btnGoHome
            // 
            this.btnGoHome.Location = new System.Drawing.Point(218, 35);
            this.btnGoHome.Name = "btnGoHome";
            this.btnGoHome.Size = new System.Drawing.Size(125, 23);
            this.btnGoHome.TabIndex = 19;
            this.btnGoHome.Text = "Go Home";
            this.btnGoHome.UseVisualStyleBackColor = true;
            this.btnGoHome.Click += new System.EventHandler(this.btnGoHome_Click);
            // 
            // cbMoveRate
            // 
            this.cbMoveRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbMoveRate.FormattingEnabled = true;
            this.cbMoveRate.Items.AddRange(new object[] {
            "0.5X",
            "1X",
            "2X",
            "4X",
            "8X",
            "20X",
            "60X",
            "720X",
            "1440X"});
            this.cbMoveRate.Location = new System.Drawing.Point(218, 100);
            this.cbMoveRate.Name = "cbMoveRate";
            this.cbMoveRate.Size = new System.Drawing.Size(125, 20);
            this.cbMoveRate.TabIndex = 9;
            this.cbMoveRate.SelectedIndexChanged += new System.EventHandler(this.cbMoveRate_SelectedIndexChanged);
            this.cbMoveRate.Click += new System.EventHandler(this.cbMoveRate_Click);
            // 
            // chbTracking
            // 
            this.chbTracking.AutoSize = true;
            this.chbTracking.Location = new System.Drawing.Point(218, 144);
            this.chbTracking.Name = "chbTracking";
            this.chbTracking.Size = new System.Drawing.Size(72, 16);
            this.chbTracking.TabIndex = 12;
            this.chbTracking.Text = "Tracking";
            this.chbTracking.UseVisualStyleBackColor = true;
            this.chbTracking.Click += new System.EventHandler(this.chbTracking_Click);
            // 
            // btnDownRight
            // 
            this.btnDownRight.Location = new System.Drawing.Point(143, 144);
            this.btnDownRight.Name = "btnDownRight";
            this.btnDownRight.Size = new System.Drawing.Size(40, 40);
            this.btnDownRight.TabIndex = 8;
            this.btnDownRight.UseVisualStyleBackColor = true;
            this.btnDownRight.MouseDown += new System.Windows.Forms.MouseEventHandler(this.btnDownRight_MouseDown);
            this.btnDownRight.MouseUp += new System.Windows.Forms.MouseEventHandler(this.btnDownRight_MouseUp);
            // 
            // btnDown
            // 
            this.btnDown.Location = new System.Drawing.Point(79, 144);
            this.btnDown.Name = "btnDown";
            this.btnDown.Size = new System.Drawing.Size(40, 40);
            this.btnDown.TabIndex = 7;
            this.btnDown.UseVisualStyleBackColor = true;
            this.btnDown.MouseDown += new System.Windows.Forms.MouseEventHandler(this.btnDown_MouseDown);
            this.btnDown.MouseUp += new System.Windows.Forms.MouseEventHandler(this.btnDown_MouseUp);
            // 
            // btnDownLeft
            // 
            this.btnDownLeft.Location = new System.Drawing.Point(16, 144);
            this.btnDownLeft.Name = "btnDownLeft";
            this.btnDownLeft.Size = new System.Drawing.Size(40, 40);
            this.btnDownLeft.TabIndex = 6;
            this.btnDownLeft.UseVisualStyleBackColor = true;
            this.btnDownLeft.MouseDown += new System.Windows.Forms.MouseEventHandler(this.btnDownLeft_MouseDown);
            this.btnDownLeft.MouseUp += new System.Windows.Forms.MouseEventHandler(this.btnDownLeft_MouseUp);
            // 
            // btnRight
            // 
            this.btnRight.Location = new System.Drawing.Point(143, 89);
            this.btnRight.Name = "btnRight";
            this.btnRight.Size = new System.Drawing.Size(40, 40);
            this.btnRight.TabIndex = 5;
            this.btnRight.UseVisualStyleBackColor = true;
            this.btnRight.MouseDown += new System.Windows.Forms.MouseEventHandler(this.btnRight_MouseDown);
            this.btnRight.MouseUp += new System.Windows.Forms.MouseEventHandler(this.btnRight_MouseUp);
            // 
            // btnStop
            // 
            this.btnStop.Location = new System.Drawing.Point(79, 89);
            this.btnStop.Name = "btnStop";
            this.btnStop.Size = new System.Drawing.Size(40, 40);
            this.btnStop.TabIndex = 4;
            this.btnStop.UseVisualStyleBackColor = true;
            this.btnStop.MouseDown += new System.Windows.Forms.MouseEventHandler(this.btnStop_MouseDown);
            // 
            // btnLeft
            // 
            this.btnLeft.Location = new System.Drawing.Point(16, 89);
            this.btnLeft.Name = "btnLeft";
            this.btnLeft.Size = new System.Drawing.Size(40, 40);
            this.btnLeft.TabIndex = 3;
            this.btnLeft.UseVisualStyleBackColor = true;
            this.btnLeft.MouseDown += new System.Windows.Forms.MouseEventHandler(this.btnLeft_MouseDown);
            this.btnLeft.MouseUp += new System.Windows.Forms.MouseEventHandler(this.btnLeft_MouseUp);
            // 
            // btnUpRight
            // 
            this.btnUpRight.Location = new System.Drawing.Point(143, 35);
            this.btnUpRight.Name = "btnUpRight";
            this.btnUpRight.Size = new System.Drawing.Size(40, 40);
            this.btnUpRight.TabIndex = 2;
            this.btnUpRight.UseVisualStyleBackColor = true;
            this.btnUpRight.MouseDown += new System.Windows.Forms.MouseEventHandler(this.btnUpRight_MouseDown);
            this.btnUpRight.MouseUp += new System.Windows.Forms.MouseEventHandler(this.btnUpRight_MouseUp);
            // 
            // btnUp
            // 
            this.btnUp.Location = new System.Drawing.Point(79, 35);
            this.btnUp.Name = "btnUp";
            this.btnUp.Size = new System.Drawing.Size(40, 40);
            this.btnUp.TabIndex = 1;
            this.btnUp.UseVisualStyleBackColor = true;
            this.btnUp.MouseDown += new System.Windows.Forms.MouseEventHandler(this.btnUp_MouseDown);
            this.btnUp.MouseUp += new System.Windows.Forms.MouseEventHandler(this.btnUp_MouseUp);
            // 
            // btnUpLeft
            // 
            this.btnUpLeft.Location = new System.Drawing.Point(16, 35);
            this.btnUpLeft.Name = "btnUpLeft";
            this.btnUpLeft.Size = new System.Drawing.Size(40, 40);
            this.btnUpLeft.TabIndex = 0;
            this.btnUpLeft.UseVisualStyleBackColor = true;
            this.btnUpLeft.MouseDown += new System.Windows.Forms.MouseEventHandler(this.btnUpLeft_MouseDown);
            this.btnUpLeft.MouseUp += new System.Windows.Forms.MouseEventHandler(this.btnUpLeft_MouseUp);
            // 
            // lbTitle2
            // 
            this.lbTitle2.AutoSize = true;
            this.lbTitle2.Font = new System.Drawing.Font("等线", 15F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lbTitle2.Location = new System.Drawing.Point(211, 87);
            this.lbTitle2.Name = "lbTitle2";
            this.lbTitle2.Size = new System.Drawing.Size(135, 21);
            this.lbTitle2.TabIndex = 22;
            this.lbTitle2.Text = "ASCOM Server";
            // 
            // lbShowInfo
            // 
            this.lbShowInfo.AutoSize = true;
            this.lbShowInfo.Font = new System.Drawing.Font("等线", 10F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lbShowInfo.ForeColor = System.Drawing.Color.Red;
            this.lbShowInfo.Location = new System.Drawing.Point(17, 548);
            this.lbShowInfo.Name = "lbShowInfo";
            this.lbShowInfo.Size = new System.Drawing.Size(30, 14);
            this.lbShowInfo.TabIndex = 23;
            this.lbShowInfo.Text = "info";
            // 
            // lbShowError
            // 
            this.lbShowError.Font = new System.Drawing.Font("等线", 10F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lbShowError.ForeColor = System.Drawing.Color.Red;
            this.lbShowError.Location = new System.Drawing.Point(15, 561);
            this.lbShowError.MaximumSize = new System.Drawing.Size(300, 50);
            this.lbShowError.MinimumSize = new System.Drawing.Size(300, 50);
            this.lbShowError.Name = "lbShowError";
            this.lbShowError.Size = new System.Drawing.Size(300, 50);
            this.lbShowError.TabIndex = 24;
            this.lbShowError.Text = "error code";
            this.lbShowError.Visible = false;
            // 
            // m_timerShowErrInfo
            // 
            this.m_timerShowErrInfo.Tick += new System.EventHandler(this.TimerShowErrInfo_Tick);
            // 
            // buttonTop
            // 
            this.buttonTop.BackColor = System.Drawing.SystemColors.Control;
            this.buttonTop.BackgroundImage = global::ASCOM.TorlaRio.Properties.Resources.Topping;
            this.buttonTop.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.buttonTop.FlatAppearance.BorderSize = 0;
            this.buttonTop.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.buttonTop.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.buttonTop.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.buttonTop.Location = new System.Drawing.Point(366, -2);
            this.buttonTop.Margin = new System.Windows.Forms.Padding(2);
            this.buttonTop.Name = "buttonTop";
            this.buttonTop.Size = new System.Drawing.Size(34, 32);
            this.buttonTop.TabIndex = 26;
            this.buttonTop.UseVisualStyleBackColor = false;
            this.buttonTop.MouseDown += new System.Windows.Forms.MouseEventHandler(this.buttonTop_MouseDown);
            this.buttonTop.MouseEnter += new System.EventHandler(this.buttonTop_MouseEnter);
            this.buttonTop.MouseLeave += new System.EventHandler(this.buttonTop_MouseLeave);
            this.buttonTop.MouseUp += new System.Windows.Forms.MouseEventHandler(this.buttonTop_MouseUp);
            // 
            // picASCOM
            // 
            this.picASCOM.Cursor = System.Windows.Forms.Cursors.Hand;
            this.picASCOM.Image = global::ASCOM.TorlaRio.Properties.Resources.ASCOM;
            this.picASCOM.Location = new System.Drawing.Point(335, 548);
            this.picASCOM.Name = "picASCOM";
            this.picASCOM.Size = new System.Drawing.Size(48, 56);
            this.picASCOM.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.picASCOM.TabIndex = 21;
            this.picASCOM.TabStop = false;
            this.picASCOM.Click += new System.EventHandler(this.picASCOM_Click);
            // 
            // picAM5
            // 
            this.picAM5.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.picAM5.Cursor = System.Windows.Forms.Cursors.Hand;
            this.picAM5.ErrorImage = null;
            this.picAM5.Image = global::ASCOM.TorlaRio.Properties.Resources.AM5_logo_128x128;
            this.picAM5.InitialImage = null;
            this.picAM5.Location = new System.Drawing.Point(17, 5);
            this.picAM5.Name = "picAM5";
            this.picAM5.Size = new System.Drawing.Size(128, 128);
            this.picAM5.TabIndex = 19;
            this.picAM5.TabStop = false;
            this.picAM5.Click += new System.EventHandler(this.picAM5_Click);
            // 
            // frmMain
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Control;
            this.ClientSize = new System.Drawing.Size(400, 610);
            this.Controls.Add(this.buttonTop);
            this.Controls.Add(this.lbShowError);
            this.Controls.Add(this.lbShowInfo);
            this.Controls.Add(this.lbTitle2);
            this.Controls.Add(this.picASCOM);
            this.Controls.Add(this.gbMovement);
            this.Controls.Add(this.lbTitle1);
            this.Controls.Add(this.picAM5);
            this.Controls.Add(this.gbMountInfo);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(416, 698);
            this.MinimumSize = new System.Drawing.Size(416, 607);
            this.Name = "frmMain";
            this.Text = "ZALDETIA Mount";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmMain_FormClosing);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmMain_FormClosed);
            this.Load += new System.EventHandler(this.FrmMain_Load);
            this.gbMountInfo.ResumeLayout(false);
            this.gbMountInfo.PerformLayout();
            this.gbMovement.ResumeLayout(false);
            this.gbMovement.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxTrackingStatus)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picAM5)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        /// <summary>
        /// Container for the non-visual components created in InitializeComponent; Dispose releases
        /// them.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.ToolTip toolTip1;
        private System.Windows.Forms.GroupBox gbMountInfo;
        private System.Windows.Forms.CheckBox chbAdvanced;
        private System.Windows.Forms.TextBox tbIPAddr;
        private System.Windows.Forms.RadioButton rbSocket;
        private System.Windows.Forms.ComboBox cbComPort;
        private System.Windows.Forms.Button btnConnect;
        private System.Windows.Forms.RadioButton rbSerialPort;
        private System.Windows.Forms.Label lbFirmwareVer;
        private System.Windows.Forms.Label lbMode;
        private System.Windows.Forms.ComboBox cbModeSelect;
        private System.Windows.Forms.Button btnFWUpdate;
        private System.Windows.Forms.Label lbFirmvareVerValue;
        private System.Windows.Forms.PictureBox picAM5;
        private System.Windows.Forms.Label lbTitle1;
        private System.Windows.Forms.PictureBox picASCOM;
        private System.Windows.Forms.GroupBox gbMovement;
        private System.Windows.Forms.PictureBox pictureBoxTrackingStatus;
        private System.Windows.Forms.Button btnGoHome;
        private System.Windows.Forms.ComboBox cbMoveRate;
        private System.Windows.Forms.CheckBox chbTracking;
        private System.Windows.Forms.Button btnDownRight;
        private System.Windows.Forms.Button btnDown;
        private System.Windows.Forms.Button btnDownLeft;
        private System.Windows.Forms.Button btnRight;
        private System.Windows.Forms.Button btnStop;
        private System.Windows.Forms.Button btnLeft;
        private System.Windows.Forms.Button btnUpRight;
        private System.Windows.Forms.Button btnUp;
        private System.Windows.Forms.Button btnUpLeft;
        private System.Windows.Forms.Label lbTitle2;
        private System.Windows.Forms.Label lbConnectedStatus;
        private System.Windows.Forms.Label lbShowInfo;
        private System.Windows.Forms.Label lbShowError;
        /// <summary>
        /// Timer that hides the error label; its 100 ms interval is set in the constructor, and
        /// ShowErrInfoToUI starts it.
        /// </summary>
        private System.Windows.Forms.Timer m_timerShowErrInfo;
        private System.Windows.Forms.Button btnPark;
        private System.Windows.Forms.Button buttonTop;
        private System.Windows.Forms.RadioButton rbbluetooth;
        private System.Windows.Forms.Button btnseBt;
        private System.Windows.Forms.ListBox listboxBleDevice;
        private System.Windows.Forms.Label lbSN;
        private System.Windows.Forms.Label lbMountType;
        /// <summary>
        /// Notice about Bluetooth and 32-bit programs; InitUI hides it and InitTranslateText sets
        /// its text.
        /// </summary>
        private System.Windows.Forms.Label label1;
    }
}
