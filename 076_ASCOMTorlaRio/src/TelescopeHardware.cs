/*
 * Static layer between the ASCOM telescope driver and one shared DataProc instance. Each property
 * or method checks its input, converts units or sexagesimal parts, sends a request, logs it and
 * reads the text reply. Client handles take ids from GetId and register through SetConnected. The
 * transport opens for the first handle and closes after the last one leaves, unless a firmware
 * update is running. A successful connect pushes the PC's standard-time clock and time zone to the
 * mount and starts the refresh worker, whose cached readings the Get...Double helpers prefer. UI
 * changes reach the main form through RefreshUI, and ServerClosing stops background threads in a
 * fixed order.
 */
using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Globalization;
using System.Resources;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;

namespace ASCOM.TorlaRio
{
    /// <summary>
    /// Hardware access layer for the mount
    /// </summary>
    public static class TelescopeHardware
    {
        #region Constants and variables

        /// <summary>
        /// Sidereal rate in units of degrees/sec (15.041 arcseconds/sec)
        /// </summary>
        private const double SIDEREAL_RATE_DEG_SEC = 0.0041780555555555555;

        /// <summary>
        /// Solar rate: slew speed corresponding to one
        /// revolution per solar day in units of degrees/sec
        /// </summary>
        private const double SOLAR_RATE_DEG_SEC = 0.004166666666666667;

        /// <summary>
        /// Lunar rate: slew speed corresponding to one
        /// revolution per lunar day in units of degrees/sec
        /// </summary>
        private const double LUNAR_RATE_DEG_SEC = 0.004031944444444445;

        /// <summary>
        /// King rate in units of degrees/sec
        /// </summary>
        private const double KING_RATE_DEG_SEC = 0.004176944444444445;

        /// <summary>
        /// Conversion factor: degrees to arcseconds
        /// </summary>
        private const double DEGREES_TO_ARCSEC = 3600d;

        /// <summary>
        /// Conversion factor: arcseconds to degree
        /// </summary>
        private const double ARCSEC_TO_DEGREES = 1 / DEGREES_TO_ARCSEC;

        /// <summary>
        /// Conversion factor: sidereal seconds to standard SI seconds
        /// </summary>
        private const double SIDEREAL_SECONDS_TO_SI_SECONDS = 0.9972695601852;

        /// <summary>
        /// Conversion factor: standard SI seconds to sidereal seconds
        /// </summary>
        private const double SI_SECONDS_TO_SIDEREAL_SECONDS = 1.0027379155283682;

        /// <summary>
        /// Windows Forms timer, so its Tick events run on the thread that owns the message loop;
        /// the static constructor starts it with a 3000 ms interval.
        /// </summary>
        private static System.Windows.Forms.Timer m_timer;
        /// <summary>
        /// Used to format RA and Dec as sexagesimal text in the log lines of the RightAscension and
        /// Declination getters.
        /// </summary>
        private static Util utilities;
        private static AstroUtils astroUtilities;

        // Connected state
        private static long idCount;
        /// <summary>
        /// Holds one entry for each client handle id from GetId that is currently connected. Only
        /// the keys matter; every added value is true. Connected and GetConnectionNum both read its
        /// count.
        /// </summary>
        private static ConcurrentDictionary<long, bool> connectStates;
        /// <summary>
        /// Makes the increment and the read in GetId a single step with respect to other callers of
        /// GetId.
        /// </summary>
        private static readonly object getIdLockObj = new object();
        #endregion

        private static Profile s_Profile;
        /// <summary>
        /// Trace logger shared by every log call in this class. The static constructor sets its
        /// folder and its enabled state, and EnableLogOutput changes that state later.
        /// </summary>
        private static TraceLogger TL;
        /// <summary>
        /// Serial port name; it starts as COM1 and is overwritten from the saved settings on each
        /// connect and by SaveCurrComPort.
        /// </summary>
        internal static string comPort = "COM1";

        /// <summary>
        /// Reasons the server was asked to act. DriverActions uses them to decide whether the main
        /// form is shown and whether closing the setup dialog may end the process.
        /// </summary>
        public enum DRIVER_ACTIONS
        {
            CONNECT,
            SETUPDIALOG,
            SETUPDIALOG_CLOSE,
            NONE,
        }

        /// <summary>
        /// Events handed to the main form by RefreshUI. COMPORT, TOCONNECT, MOUNTTYPE and MOUNTSN
        /// fall into its empty default branch and are dropped.
        /// </summary>
        public enum UI_ACTIONS
        {
            CONNECTED,
            FWVER,
            STATUS,
            TRACKING_STATUS,
            COMPORT,
            TOCONNECT,
            ACCIDENT_DISCONNECTED,
            MOUNTTYPE,
            MOUNTSN,
            BLEADDRESS,
            PARK,
            PARKBTN,
            PARKBTNTRUE
        }

        /// <summary>
        /// Last action recorded by DriverActions. ServerClosing compares it with CONNECT to keep
        /// alive a server that was started by a connect request which has never succeeded.
        /// </summary>
        public static DRIVER_ACTIONS s_DriverActions = DRIVER_ACTIONS.NONE;
        /// <summary>
        /// Set by PulseGuide for the length of its sleep and read by IsPulseGuiding; it is
        /// internal, so other classes in the assembly can read or write it too.
        /// </summary>
        internal static bool bIsPulseGuiding = false;
        /// <summary>
        /// Last values written through DeclinationRate and RightAscensionRate, in arcseconds per SI
        /// second; the getters return these stored values and do not ask the mount.
        /// </summary>
        private static double fDeclinationRate = 0;
        private static double fRightAscensionRate = 0;
        /// <summary>
        /// NaN marks a target that has not been written. The TargetDeclination and
        /// TargetRightAscension getters and SyncToTarget throw ValueNotSetException while a needed
        /// field is NaN.
        /// </summary>
        private static double fTargetDeclination = double.NaN;
        private static double fTargetRightAscension = double.NaN;

        // True if the driver is upgrading the Mount firmware through the USB port
        public static bool s_bIsUpdatingFirmware = false;

        // True if no connection has ever succeeded since the driver was started
        public static bool s_bIsConnectNeverSuccess = true;
        /// <summary>
        /// Version code from the most recent ParseFirmwareVer call, computed as major*100 +
        /// minor*10 + revision, or 0 when the reply did not have three parts.
        /// </summary>
        public static int s_nFirmwareVer = 0;
        /// <summary>
        /// Written by GetLocalDaylightSavingIsOn and read by GetDateTime_FromMount, so it holds the
        /// PC's daylight-saving state as of the last call to the former, and false before any call.
        /// </summary>
        public static bool s_bIsDaylightSavingTimeOnOnPC = false;

        /// <summary>
        /// Single protocol object that every mount request goes through. Static field initializers
        /// run before the static constructor body, so this object and userSettings_Driver already
        /// exist when that body uses them.
        /// </summary>
        public static DataProc dataProc_Driver = new DataProc();
        public static UserSettings userSettings_Driver = new UserSettings();
        /// <summary>
        /// Background worker that caches mount readings and runs auto-reconnect; its m_bIsConnectOn
        /// flag is set here from every connect, reconnect and disconnect outcome.
        /// </summary>
        public static TelescopeHardwareThread s_telescopeHardwareThread = new TelescopeHardwareThread();
        /// <summary>
        /// mountType and mountSN hold the latest type and serial strings. GetMountType and
        /// GetMountSN store them with '#' removed, while the connect path stores the raw replies.
        /// </summary>
        private static string mountType = "";
        private static string mountSN = "";
        /// <summary>
        /// Public copy of the type read at connect; it is compared against three known type
        /// strings, and the comparison only chooses a log line.
        /// </summary>
        public static string MountType = "";
        public static string MountGp08 = "";
        /// <summary>
        /// Set by CustomPark after an accepted goto and cleared by Unpark; AtPark also requires the
        /// mount's exact park position text.
        /// </summary>
        public static bool isPark = false;
        /// <summary>
        /// Each setParkBtn thread holds this lock for its whole polling loop, so repeated Park
        /// calls make their UI pollers run one after another.
        /// </summary>
        public static object lockObject = new object();
        public static bool isBleConnectSuccess = false;
        /// <summary>
        /// Becomes true once a connect request with strDoing "true" reaches DriverActions. From
        /// then on, closing the setup dialog no longer ends the process.
        /// </summary>
        public static bool s_DoNotOnlyStartedBySetup = false;
        /// <summary>
        /// Cross-thread stop request for CheckDateTimeThread; it is volatile so the worker sees a
        /// write from another thread at its next loop check.
        /// </summary>
        private static volatile bool m_bIsStopSyncTimeAndLocation = false;

        /// <summary>
        /// Raised once for each BLE device that DataProc reports during a search started by
        /// searchBle.
        /// </summary>
        public delegate void sendBleInfo(BleDeviceInfo dev);
        public static event sendBleInfo SBleInfo;
        /// <summary>
        /// Starts a device search in DataProc; found devices reach subscribers through SBleInfo by
        /// way of DataProc_Driver_SBleInfo1.
        /// </summary>
        public static void searchBle()
        {
            dataProc_Driver.searchBle();
        }
        public static void stopSearch()
        {
            dataProc_Driver.stopSearch();
        }

        /// <summary>
        /// Returns DataProc's result only; nothing here stores the device, and SaveCurrBle must be
        /// called separately to persist it.
        /// </summary>
        public static bool connectBle(BleDeviceInfo dev)
        {
            return dataProc_Driver.connectBle(dev);
        }

        /// <summary>
        /// Forwards DataProc's device reports to SBleInfo. The event is invoked without a null
        /// check, so a handler must be attached before a search reports devices.
        /// </summary>
        private static void DataProc_Driver_SBleInfo1(BleDeviceInfo dev)
        {
            SBleInfo(dev);
        }

        /// <summary>
        /// Runs once, before the class is first used. The steps run in order, and an exception from
        /// any step is shown in a message box without being rethrown. Every step after the failing
        /// one is skipped, so fields such as connectStates or the main form link may remain unset.
        /// </summary>
        static TelescopeHardware()
        {
            try
            {
                utilities = new Util(); //Initialise util object
                astroUtilities = new AstroUtils(); //Initialise new astro utiliites object
                s_Profile = new Profile();

                TL = new TraceLogger("", "TorlaRio");
                var filePath = System.IO.Path.GetDirectoryName(TL.LogFilePath);
                // Puts this driver's log files in a "TorlaRio" folder inside the default log
                // directory.
                TL.LogFilePath = filePath + "\\TorlaRio";
                // Logging is on at start only if the saved settings say so; EnableLogOutput later
                // changes both the logger and the setting.
                TL.Enabled = userSettings_Driver.SaveLog;
                // DataProc's own log lines come back through WriteToLog, so they land in the same
                // log file as this class's lines.
                dataProc_Driver.SetLogSavingCallBack(new DataProc.LogSavingCallBack(WriteToLog));

                dataProc_Driver.SBleInfo += new DataProc.sendBleInfo(DataProc_Driver_SBleInfo1);

                // Must exist before any client calls SetConnected, Connected or GetConnectionNum,
                // all of which use it without a null check.
                connectStates = new ConcurrentDictionary<long, bool>();
                idCount = 0;

                m_timer = new System.Windows.Forms.Timer();
                m_timer.Interval = 3000;
                m_timer.Tick += new EventHandler(TimerTick);
                m_timer.Start();

                // The main form is created here only if the server has not created it already.
                // RefreshUI, DriverActions, ShowErrInfo and the shutdown thread all call into it.
                if (Server.s_MainForm == null)
                {
                    Server.s_MainForm = new frmMain();
                }

                Server.s_MainForm.TopMost = true;

                // Lets the refresh worker report status changes through RefreshUI, which forwards
                // them to the main form.
                s_telescopeHardwareThread.SetRefreshUICallBack(new TelescopeHardwareThread.RefreshUICallBack(RefreshUI));
                // Reads m_strLang, which its field initializer set from the current culture before
                // this body ran.
                InitTranslateText();
                TL.LogMessage("ZALDETIA Mount", "Welcome to ZALDETIA Mount");
            }
            catch (Exception ex)
            {
                MessageBox.Show("AM5 HardwareInitialise: " + ex.ToString());
            }
        }

        /// <summary>
        /// Gives each client handle a distinct id. Because idCount starts at 0, the first id
        /// returned is 1, the next is 2, and so on for the life of the process; ids are never
        /// reused.
        /// </summary>
        public static long GetId()
        {
            lock (getIdLockObj)
            {
                Interlocked.Increment(ref idCount);
                TL.LogMessage("GetId", $"Generated new ID: {idCount}");
                return idCount;
            }
        }

        /// <summary>
        /// Decides whether the main form is shown and whether the process may exit, based on why
        /// the server was started. Nothing happens while the main form is null. Any action other
        /// than the two setup-dialog ones takes the last branch, which only acts when strDoing is
        /// "true".
        /// </summary>
        public static void DriverActions(DRIVER_ACTIONS driverActions, string strDoing)
        {
            if (Server.s_MainForm != null)
            {
                if (driverActions == DRIVER_ACTIONS.SETUPDIALOG)
                {
                    // The action is recorded even when the form stays hidden. A later
                    // SETUPDIALOG_CLOSE then sees that no connect has arrived.
                    s_DriverActions = driverActions;
                    if (s_DoNotOnlyStartedBySetup == false)
                    {
                        WriteToLog("Server Start", "By Setup, has not been started by Connect/DoubleClick.");
                        Server.s_MainForm.WindowState = FormWindowState.Minimized;
                        Server.s_MainForm.Visible = false;
                    }
                    else
                    {
                        WriteToLog("Server Start", "Although By Setup, but has been started by Connect/DoubleClick.");
                        Server.s_MainForm.WindowState = FormWindowState.Normal;
                        Server.s_MainForm.Show();
                        Server.s_MainForm.Visible = true;
                        Server.s_MainForm.TopMost = true;
                    }
                }
                else if (driverActions == DRIVER_ACTIONS.SETUPDIALOG_CLOSE)
                {
                    if(s_DoNotOnlyStartedBySetup == true)
                    {
                        WriteToLog("Setup Close", "Server started by Connect/DoubleClick, do not exit");
                    }
                    else
                    {
                        WriteToLog("Setup Close", "Server started by Setup, prepare to exit");
                        // Recorded before ServerClosing runs, because that method compares
                        // s_DriverActions with CONNECT.
                        s_DriverActions = driverActions;
                        ServerClosing();
                    }
                }
                else
                {
                    // Compared as text and case-sensitive: only exactly "true" counts, so "True"
                    // takes the logging-only branch.
                    if (strDoing == "true")
                    {
                        s_DriverActions = driverActions;
                        Server.s_MainForm.WindowState = FormWindowState.Normal;
                        Server.s_MainForm.Show();
                        Server.s_MainForm.Visible = true;
                        Server.s_MainForm.TopMost = true;
                        // From here on, a later setup-dialog close no longer leads to
                        // ServerClosing.
                        s_DoNotOnlyStartedBySetup = true;
                        WriteToLog("Server Start", "By Connect");
                    }
                    else
                    {
                        WriteToLog("Server Close", "By Disconnect");
                    }
                }
            }
        }

        /// <summary>
        /// True while at least one client handle is registered. It does not say whether the
        /// transport is open; GetConnectionStatus reports that.
        /// </summary>
        public static bool Connected
        {
            get
            {
                return connectStates.Count > 0;
            }
        }

        /// <summary>
        /// Counts client handles onto a single mount link. Connecting adds the id and opens the
        /// link only if it is not open yet, then removes the id again if opening fails.
        /// Disconnecting removes the id and closes the link only when no ids remain and no firmware
        /// update is running. Example: ids 1 and 2 are connected and id 1 disconnects; the count
        /// drops to 1, so the link stays open.
        /// </summary>
        public static void SetConnected(long id, bool value)
        {
            TL.LogMessage("SetConnected", value.ToString());
            if (value)
            {              
                // ConcurrentDictionary's own TryAdd instance method is used here. A duplicate id
                // returns false and is only logged, and the open check below still runs.
                string strRes = connectStates.TryAdd(id, true) ? "success" : "fail";
                TL.LogMessage("Hardware.Connected Set",  "device" + id.ToString() + " is connected, add it, result: " + strRes);

                // Checks the transport, not connectStates, so a second client reuses an already
                // open link without running the connect sequence again.
                if (!GetConnectionStatus())
                {
                    if (ConnectToAM5(true))
                    {
                        // If the Connect is succeeded for the first time since the driver was started,
                        // set the value of s_bIsConnectNeverSuccess to false.
                        s_bIsConnectNeverSuccess = false;
                        TL.LogMessage("SetConnected", "connect success");
                    }
                    else
                    {
                        TL.LogMessage("SetConnected", "connect fail");
                        // This single-argument call binds to the TryRemove extension at the end of
                        // the class, because ConcurrentDictionary's own overloads take an out
                        // value or a key/value pair.
                        connectStates.TryRemove(id);
                        TL.LogMessage("Hardware.Connected Set", "Failed to connect to ZALDETIA Mount, so device" + id.ToString() + " is disconnected");
                    }
                }
                else
                {
                    TL.LogMessage("SetConnected", "Has already connected to ZALDETIA Mount");
                }
            }
            else
            {
                string strRes = connectStates.TryRemove(id) ? "success" : "fail";
                TL.LogMessage("Hardware.Connected Set", "device" + id.ToString() + " is disconnected, remove it, result: " + strRes);

                if (Connected)
                {
                    TL.LogMessage("Other device still connected", "Do not disconnect to ZALDETIA Mount");
                }
                else
                {
                    // If the firmware is updating, automatic disconnection is not allowed
                    if (!s_bIsUpdatingFirmware)
                    {
                        TL.LogMessage("No device is connected", "Disconnect to ZALDETIA Mount");
                        // The refresh worker is told to stop before the connect method's false
                        // path closes the transport and clears m_bIsConnectOn.
                        s_telescopeHardwareThread.StopToFreshData();
                        ConnectToAM5(false);
                    }
                }
            }
        }

        /// <summary>
        /// Reports DataProc's transport state, independent of how many client ids are registered.
        /// </summary>
        public static bool GetConnectionStatus()
        {
            return dataProc_Driver.GetConnectionStatus();
        }

        /// <summary>
        /// Get AM5 is connecte by how many device now.
        /// </summary>
        /// <returns>0, AM5 is not connected by any device. 1, 2 ......</returns>
        public static int GetConnectionNum()
        {
            return connectStates.Count;
        }

        /// <summary>
        /// Connect ZALDETIA Mount or disConnect ZALDETIA Mount
        /// </summary>
        /// <param name="bConnect">true -> connect; false -> disconnect</param>
        /// <returns>true -> success; false -> fail</returns>
        public static bool ConnectToAM5(bool bConnect)
        {
            // Connect path. It applies the saved transport choice and opens it with the saved port
            // and IP. A firmware version reply longer than three characters is taken as proof that
            // the mount answers. Only after that are the type, serial and GP08 value read, the PC
            // time and zone pushed to the mount, and the refresh worker started. Every failure
            // returns false before those steps.
            if (bConnect == true)
            {
                // If the mode used last time is serial port, set the connection mode to USB serial port
                bool bIsSerialPort = GetLastConnectionMode();
                // The mode comes from the saved settings and is applied to DataProc on every
                // connect, so a mode saved earlier through SetConnectionMode or
                // SaveCurrConnectionMode takes effect here.
                dataProc_Driver.SetConnectionMode(bIsSerialPort);

                comPort = userSettings_Driver.ComPort;
                string strIpAddr = userSettings_Driver.IPAddr;
                RefreshUI(UI_ACTIONS.BLEADDRESS, "true");
                bool bIsConnectedSuccess = false;
                // Attempt to connect your mount
                if (dataProc_Driver.Connect(comPort, strIpAddr))
                {
                    if (bIsSerialPort == true)
                    {
                        LogMessage("Connected Set", "Connecting to port {0}", comPort.ToString());
                    }
                    else
                    {
                        LogMessage("Connected Set", "Connecting to {0}", strIpAddr);
                    }

                    // 連接後先取得韌體版本判定是否連接成功
                    if (GetFirmwareVer().Length > 3)
                    {
                        // A reply such as "1.2.3#" has more than three characters; an empty or
                        // truncated reply fails this test.
                        RefreshUI(UI_ACTIONS.CONNECTED, "true");
                        bIsConnectedSuccess = true;
                    }
                    else if (GetFirmwareVer().Length > 3)
                    {
                        RefreshUI(UI_ACTIONS.CONNECTED, "true");
                        bIsConnectedSuccess = true;
                    }
                    else
                    {
                        RefreshUI(UI_ACTIONS.CONNECTED, "false");
                        // The transport is closed again when no usable version came back, so a
                        // failed check does not leave it open.
                        dataProc_Driver.DisConnect();
                        bIsConnectedSuccess = false;
                    }
                }
                else
                {
                    RefreshUI(UI_ACTIONS.CONNECTED, "false");
                    LogMessage("Connected Set", "Failed to connect");
                    bIsConnectedSuccess = false;
                }

                // The refresh worker's connect flag follows the outcome in both the success and
                // the failure case.
                s_telescopeHardwareThread.m_bIsConnectOn = bIsConnectedSuccess;
                if (bIsConnectedSuccess)
                {
                    mountType = dataProc_Driver.GetMountType();
                    MountType = mountType;
                    mountSN = dataProc_Driver.GetMountSN();
                    MountGp08 = dataProc_Driver.GetGP08();
                    // Type strings are compared exactly as the mount returned them; the result
                    // only selects the log text.
                    if (MountType == "AM3")
                    {
                        WriteToLog("Connected MountType ", "AM3");
                    }
                    else if (MountType == "AM5")
                    {
                        WriteToLog("Connected MountType ", "AM5");
                    }
                    else if (MountType == "AM5N")
                    {
                        WriteToLog("Connected MountType ", "AM5NEW");
                    }
                }
                if (!bIsConnectedSuccess)
                {
                    return false;
                }
                // Time, time zone and site are written to the mount before the refresh worker
                // begins reading from it.
                SyncTimeAndLocationToMount();
                s_telescopeHardwareThread.StartToFreshData();
                return true;
            }
            else
            {
                // The disconnect branch always returns true. The UI is told first, then the
                // transport closes and the refresh worker's flag is cleared.
                RefreshUI(UI_ACTIONS.CONNECTED, "false");

                dataProc_Driver.DisConnect();

                // 断开连接后不再需要自动获取mount状态信息
                s_telescopeHardwareThread.m_bIsConnectOn = false;

                return true;
            }
        }

        /// <summary>
        /// Once the mount is successfully connected, when AM5 driver is disconnected
        /// and reconnected, the reconnection is preferentially used to connect
        /// the mount instead of initiating a new connection
        /// AM5驱动disconnect此前已成功连接的赤道仪再connect时，优先使用此函数尝试重连，
        /// 而不发起新的连接
        /// </summary>
        /// <returns>true -> success; false -> fail</returns>
        public static bool ReconnectToAM5()
        {
            // 如果已连接，直接返回成功
            if (GetConnectionStatus() == true)
            {
                return true;
            }

            // Reuses the saved mode, port and IP. Unlike the connect method, it does not call
            // SetConnectionMode, read the type or serial, or start the refresh worker. Connect
            // plus a version reply longer than three characters counts as success. After a short
            // reply, the transport is closed and opened once more before giving up.
            bool bIsUseSerialPort = GetLastConnectionMode();
            string strPortName = GetLastComPort();
            string strIPPortName = GetLastIpAddr();
            if (bIsUseSerialPort == true)
            {
                WriteToLog("ReconnectToAM5", "Try " + strPortName);
            }
            else
            {
                WriteToLog("ReconnectToAM5", "Try " + strIPPortName);
            }

            bool bIsConnectedSuccess = false;
            if (dataProc_Driver.Connect(strPortName, strIPPortName) == true)
            {
                // 判断是否连接成功方式是判断是否能获取到赤道仪的固件版本
                string strFWVer = GetFirmwareVer();
                if (strFWVer.Length > 3)
                {
                    WriteToLog("ReconnectToAM5", "FW Ver: " + strFWVer);
                    bIsConnectedSuccess = true;
                }
                else
                {
                    if (bIsUseSerialPort == true)
                    {
                        WriteToLog("ReconnectToAM5", "Try " + strPortName);
                    }
                    else
                    {
                        WriteToLog("ReconnectToAM5", "Try " + strIPPortName);
                    }
                    // The retry closes the transport before calling Connect again with the same
                    // port and IP.
                    dataProc_Driver.DisConnect();
                    if (dataProc_Driver.Connect(strPortName, strIPPortName) == true)
                    {
                        strFWVer = GetFirmwareVer();
                        if (strFWVer.Length > 3)
                        {
                            WriteToLog("ReconnectToAM5", "FW Ver: " + strFWVer);
                            bIsConnectedSuccess = true;
                        }
                        else
                        {
                            WriteToLog("ReconnectToAM5", "FW Ver: " + strFWVer);
                        }
                    }
                }
            }

            // On success the PC's time, zone and the mount's own site are pushed just as after a
            // first connect.
            if (bIsConnectedSuccess)
            {
                SyncTimeAndLocationToMount();
            }
            // 只有连接成功，才设置为true，启动自动连接赤道仪的功能
            s_telescopeHardwareThread.m_bIsConnectOn = bIsConnectedSuccess;

            return bIsConnectedSuccess;
        }

        /// <summary>
        /// Immediately stops a slew in progress. 
        /// </summary>
        public static void AbortSlew()
        {
            // Uses the same StopMove request that MoveAxis and Move send to halt motion; it takes
            // no axis.
            WriteToLog("AbortSlew", "Stop Move");
            dataProc_Driver.StopMove();
        }

        /// <summary>
        /// The alignment mode of the mount (Alt/Az, Polar, German Polar).
        /// </summary>
        public static AlignmentModes AlignmentMode
        {
            get
            {
                WriteToLog("AlignmentMode Get", "");
                // Defaults to German polar. A status containing "Z" wins over "G" because it is
                // checked last, and a status with neither letter keeps the default.
                AlignmentModes ret = AlignmentModes.algGermanPolar;
                string stat = dataProc_Driver.GetStatus();
                if (stat.Contains("G"))
                {
                    ret = AlignmentModes.algGermanPolar;
                }
                if (stat.Contains("Z"))
                {
                    ret = AlignmentModes.algAltAz;
                }
                WriteToLog("AlignmentMode", stat);
                return ret;
            }
        }

        /// <summary>
        /// Altitude above the mount's horizon
        /// </summary>
        public static double Altitude
        {
            get
            {
                WriteToLog("Altitude Get", "");
                // Goes through GetALDouble, so it may return the refresh worker's cached value
                // rather than a new reading.
                double dAL = GetALDouble();
                WriteToLog("Altitude", dAL.ToString());
                return dAL;
            }
        }

        /// <summary>
        /// Area of the telescope's aperture, in square meters (read only).
        /// </summary>
        public static double ApertureArea
        {
            get
            {
                WriteToLog("ApertureArea Get", "Not implemented");
                throw new PropertyNotImplementedException("ApertureArea", false);
            }
        }

        /// <summary>
        /// The telescope's effective aperture diameter (Read only).
        /// </summary>
        public static double ApertureDiameter
        {
            get
            {
                WriteToLog("ApertureDiameter Get", "Not implemented");
                throw new PropertyNotImplementedException("ApertureDiameter", false);
            }
        }

        /// <value>
        /// True if the mount status reports the home position, otherwise false.
        /// </value>
        public static bool AtHome
        {
            get
            {
                WriteToLog("AtHome Get", "");
                bool ret = false;
                // Home is read from an "H" anywhere in the status string; nothing else is checked.
                if (dataProc_Driver.GetStatus().Contains("H"))
                {
                    ret = true;
                }
                else
                {
                    ret = false;
                }
                WriteToLog("AtHome", ret.ToString());
                return ret;
            }
        }

        /// <summary>
        /// True if the mount was parked and is at the park location
        /// </summary>
        public static bool AtPark
        {
            get
            {
                // Needs both the isPark flag and an exact text match of the raw azimuth and
                // altitude replies. These are read directly, not from the cache, so any formatting
                // difference, such as a missing '#', reads as not parked.
                if (isPark == true)
                {
                    if (GetAZ_FromMountDirectly() == "270*00:00#" && GetAL_FromMountDirectly() == "-00*00:00#")
                    {
                        WriteToLog("AtPark Get", "Location in Park");
                        return true;
                    }

                    WriteToLog("AtPark Get", "Not in Park location");
                    return false;
                }
                return false;
            }
        }

        /// <summary>
        /// Azimuth above the mount's horizon
        /// </summary>
        public static double Azimuth
        {
            get
            {
                WriteToLog("Azimuth Get", "");
                // Goes through GetAZDouble, which prefers a non-zero cached azimuth over a direct
                // query.
                double dAZ = GetAZDouble();
                WriteToLog("Azimuth", dAZ.ToString());
                return dAZ;
            }
        }

        public static bool CanFindHome
        {
            get
            {
                WriteToLog("CanFindHome Get", true.ToString());
                return true;
            }
        }

        /// <summary>
        /// <exception cref="InvalidValueException">Axis不为0~2时抛出异常</exception>
        /// </summary>
        public static bool CanMoveAxis(TelescopeAxes axis)
        {
            WriteToLog("CanMoveAxis Get", axis.ToString());
            // Primary and secondary return true and tertiary returns false; any other value cast
            // to TelescopeAxes throws InvalidValueException.
            switch (axis)
            {
                case TelescopeAxes.axisPrimary:
                    WriteToLog("CanMoveAxis", true.ToString());
                    return true;
                case TelescopeAxes.axisSecondary:
                    WriteToLog("CanMoveAxis", true.ToString());
                    return true;
                case TelescopeAxes.axisTertiary:
                    WriteToLog("CanMoveAxis", false.ToString());
                    return false;
                default:
                    WriteToLog("CanMoveAxis", "error: invalid input");
                    throw new InvalidValueException("CanMoveAxis", axis.ToString(), "0 to 2");
            }
        }

        /// <value>
        /// True if this telescope is capable of programmed parking.
        /// </value>
        public static bool CanPark
        {
            get
            {
                WriteToLog("CanPark Get", true.ToString());
                return true;
            }
        }

        /// <value>
        /// True if this telescope is capable of software-pulsed guiding (via the PulseGuide(GuideDirections, Int32) method).
        /// </value>
        public static bool CanPulseGuide
        {
            get
            {
                WriteToLog("CanPulseGuide Get", true.ToString());
                return true;
            }
        }

        /// <value>
        /// True if the DeclinationRate(Double) property can be changed to provide offset tracking
        /// in the declination axis.
        /// </value>
        public static bool CanSetDeclinationRate
        {
            get
            {
                WriteToLog("CanSetDeclinationRate Get", true.ToString());
                return false;
            }
        }

        /// <value>
        /// True if the guide rate properties used for PulseGuide(GuideDirections, Int32) can ba adjusted.
        /// </value>
        public static bool CanSetGuideRates
        {
            get
            {
                WriteToLog("CanSetGuideRates Get", true.ToString());
                return true;
            }
        }

        /// <value>
        /// True if this telescope is capable of programmed setting of its park position (SetPark() method).
        /// </value>
        public static bool CanSetPark
        {
            get
            {
                WriteToLog("CanSetPark Get", false.ToString());
                return true;
            }
        }

        /// <value>
        /// True if the SideOfPier property can be set, meaning that the mount can be forced to flip.
        /// </value>
        public static bool CanSetPierSide
        {
            get
            {
                WriteToLog("CanSetPierSide Get", false.ToString());
                return false;
            }
        }

        /// <value>
        /// True If the RightAscensionRate(Double) property can be changed to provide offset tracking in
        /// the right ascension axis.
        /// </value>
        public static bool CanSetRightAscensionRate
        {
            get
            {
                WriteToLog("CanSetRightAscensionRate Get", true.ToString());
                return false;
            }
        }

        /// <value>True if the Telescope Tracking property can be changed, turning telescope sidereal tracking on and off.</value>
        public static bool CanSetTracking
        {
            get
            {
                WriteToLog("CanSetTracking Get", true.ToString());
                return true;
            }
        }

        /// <value>True if this telescope is capable of programmed slewing (synchronous or asynchronous) to equatorial coordinates.</value>
        public static bool CanSlew
        {
            get
            {
                WriteToLog("CanSlew Get", true.ToString());
                return true;
            }
        }

        /// <value>
        /// True if this telescope is capable of programmed slewing (synchronous or asynchronous) to local horizontal coordinates
        /// </value>
        public static bool CanSlewAltAz
        {
            get
            {
                WriteToLog("CanSlewAltAz Get", false.ToString());
                return false;
            }
        }

        /// <value>
        /// True if this telescope is capable of programmed asynchronous slewing to local horizontal coordinates.
        /// </value>
        public static bool CanSlewAltAzAsync
        {
            get
            {
                WriteToLog("CanSlewAltAzAsync Get", false.ToString());
                return false;
            }
        }

        /// <value>True if this telescope is capable of programmed asynchronous slewing to equatorial coordinates.</value>
        public static bool CanSlewAsync
        {
            get
            {
                WriteToLog("CanSlewAsync Get", true.ToString());
                return true;
            }
        }

        /// <value>
        /// True if this telescope is capable of programmed synching to equatorial coordinates.
        /// </value>
        public static bool CanSync
        {
            get
            {
                WriteToLog("CanSync Get", true.ToString());
                return true;
            }
        }

        /// <value>
        /// True if this telescope is capable of programmed synching to local horizontal coordinates
        /// </value>
        public static bool CanSyncAltAz
        {
            get
            {
                WriteToLog("CanSyncAltAz Get", false.ToString());
                return false;
            }
        }

        /// <value>
        /// True if this telescope is capable of programmed unparking (UnPark() method)
        /// </value>
        public static bool CanUnpark
        {
            get
            {
                WriteToLog("CanUnpark Get", false.ToString());
                return true;
            }
        }

        /// <value>The declination (degrees) of the mount's current equatorial coordinates, in the coordinate system given by the EquatorialSystem property.</value>
        public static double Declination
        {
            get
            {
                WriteToLog("Declination Get", "");
                // Cached when the refresh worker holds a non-zero value; the log shows the value
                // as degrees:minutes:seconds through Util.DegreesToDMS.
                double dDec = GetDecDouble();
                WriteToLog("Declination", utilities.DegreesToDMS(dDec, ":", ":"));
                return dDec;
            }
        }

        /// <value>The declination tracking rate (arcseconds per SI second, defaults to 0.0)</value>
        public static double DeclinationRate
        {
            get
            {
                WriteToLog("DeclinationRate Get", fDeclinationRate.ToString());
                return fDeclinationRate;
            }
            set
            {
                WriteToLog("DeclinationRate Set", "value:" + value.ToString() + " arcseconds/sec");
                // The raw value is stored before the mount is asked, so the getter returns it even
                // when SetUserDefinedTrackRate fails.
                fDeclinationRate = value;
                // Dividing by 15.041084 arcseconds per second gives a multiple of sidereal rate:
                // 15.041084 becomes 1.0 and 7.52 becomes about 0.5.
                double trackRate = value / 15.041084;//Convert-rate
                string message = string.Format("{0} arcseconds/sec == {1}x Sidereal", value, trackRate);
                WriteToLog("DeclinationRate set", message);
                // The request carries no axis and is the same call RightAscensionRate makes, so
                // the value sent last by either setter is the one the mount received.
                if (dataProc_Driver.SetUserDefinedTrackRate(trackRate) == true)
                {
                    WriteToLog("DeclinationRate set", "Success");
                }
                else
                {
                    WriteToLog("DeclinationRate set", "Fail");
                }
            }
        }

        public static PierSide DestinationSideOfPier(double RightAscension, double Declination)
        {
            WriteToLog("DestinationSideOfPier Get", "Not implemented");
            throw new PropertyNotImplementedException("DestinationSideOfPier", false);
        }

        public static bool DoesRefraction
        {
            get
            {
                WriteToLog("DoesRefraction Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("DoesRefraction", false);
            }
            set
            {
                WriteToLog("DoesRefraction Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("DoesRefraction", true);
            }
        }

        /// <value>
        /// The equatorial coordinate system used by the mount
        /// </value>
        public static EquatorialCoordinateType EquatorialSystem
        {
            get
            {
                // Always reports local topocentric; no mount query is made.
                EquatorialCoordinateType equatorialSystem = EquatorialCoordinateType.equLocalTopocentric;
                WriteToLog("EquatorialSystem Get", equatorialSystem.ToString());
                return equatorialSystem;
            }
        }

        public static void FindHome()
        {
            WriteToLog("FindHome", "Goto Zero");
            // Returns as soon as the request is sent; it does not wait for the status to show "H".
            dataProc_Driver.GoHome();
        }

        /// <value>Focal length in meters</value>
        public static double FocalLength
        {
            get
            {
                WriteToLog("FocalLength Get", "Not implemented");
                throw new PropertyNotImplementedException("FocalLength", false);
            }
        }

        /// <value>
        /// The current Declination movement rate offset for telescope guiding (degrees/sec)
        /// </value>
        public static double GuideRateDeclination
        {
            get
            {
                WriteToLog("GuideRateDeclination Get", "");
                // GetGuideRate gives a multiple of sidereal rate, which is converted to degrees
                // per second as rate*15.041084/3600, so 0.5x becomes about 0.00209 deg/sec.
                double guidRate = dataProc_Driver.GetGuideRate();
                double answ = (guidRate * 15.041084) / DEGREES_TO_ARCSEC;
                WriteToLog("GuideRateDeclination", guidRate.ToString() + " xSidereal = " + answ.ToString() + " deg/sec");
                WriteToLog("GuideRateDeclination", answ.ToString());
                return answ;
            }

            set
            {
                WriteToLog("GuideRateDeclination Set", value.ToString());
                // Reverse of the getter: 0.00209 deg/sec * 3600 / 15.041084 gives about 0.5x
                // sidereal. RA and Dec share the same SetGuideRate call, so setting either one
                // changes both.
                double rate = value * DEGREES_TO_ARCSEC / 15.041084;
                WriteToLog("GuideRateDeclination Set", value.ToString() + " deg/sec = " + rate.ToString() + " xSidereal");

                dataProc_Driver.SetGuideRate(rate);
            }
        }

        /// <value>
        /// The current Right Ascension movement rate offset for telescope guiding (degrees/sec)
        /// </value>
        public static double GuideRateRightAscension
        {
            get
            {
                WriteToLog("GuideRateRightAscension Get", "");
                // Same conversion as GuideRateDeclination; both properties read the same single
                // guide rate.
                double guidRate = dataProc_Driver.GetGuideRate();
                double answ = (guidRate * 15.041084) / DEGREES_TO_ARCSEC;
                WriteToLog("GuideRateRightAscension", guidRate.ToString() + " xSidereal = " + answ.ToString() + " deg/sec");
                WriteToLog("GuideRateRightAscension", answ.ToString());
                return answ;
            }
            set
            {
                WriteToLog("GuideRateRightAscension Set", value.ToString());
                double rate = value * DEGREES_TO_ARCSEC / 15.041084;
                WriteToLog("GuideRateRightAscension Set", value.ToString() + " deg/sec = " + rate.ToString() + " xSidereal");

                dataProc_Driver.SetGuideRate(rate);
            }
        }

        /// <value>True if a PulseGuide operation is in progress, false otherwise</value>
        public static bool IsPulseGuiding
        {
            get
            {
                // PulseGuide blocks its own caller, so this reads true only when it is queried
                // from another thread during a pulse.
                WriteToLog("IsPulseGuiding Get", bIsPulseGuiding.ToString());
                return bIsPulseGuiding;
            }
        }

        public static void MoveAxis(TelescopeAxes Axis, double Rate)
        {
            WriteToLog("MoveAxis Set", "Rate:" + Rate.ToString() + " deg/sec");
            // Rates outside [-6, 6] deg/sec are rejected before any request is sent; both bounds
            // are allowed.
            if ((Rate < -6.0) || (Rate > 6.0))
            {
                WriteToLog("MoveAxis", Rate.ToString() + " is out of range [-6, 6]");
                throw new ASCOM.InvalidValueException("MoveAxis, Rate must be between -6 and 6 degrees");
            }
            double Rate_pos = Math.Abs(Rate);
            // Only the magnitude becomes the move rate, in multiples of sidereal: 0.5 deg/sec *
            // 3600 / 15.041084 is about 119.67x. The sign chooses the direction below.
            double rateExpect = Rate_pos * DEGREES_TO_ARCSEC / 15.041084;
            string message = string.Format("{0} deg/sec == {1}x Sidereal", Rate_pos, rateExpect);
            WriteToLog("MoveAxis", message);

            // The rate is sent before the axis is checked, so a tertiary-axis call still changes
            // the move rate before it throws.
            dataProc_Driver.SetMoveRate(rateExpect);
            // Magnitudes at or below this threshold stop motion instead of moving. For example,
            // Rate 0.001 on either axis calls StopMove.
            double minRate = 0.0010416666666666667;
            if (Axis == TelescopeAxes.axisPrimary)
            {
                WriteToLog("MoveAxis", "axisPrimary");
                // On the primary axis, positive rates move west and negative rates east. On the
                // secondary axis, positive rates move north and negative rates south.
                if (Rate > minRate)
                {
                    WriteToLog("MoveAxis", "MoveToWest");
                    dataProc_Driver.MoveToWest(true);
                }
                else if (Rate < -minRate)
                {
                    WriteToLog("MoveAxis", "MoveToEast");
                    dataProc_Driver.MoveToEast(true);
                }
                else
                {
                    WriteToLog("MoveAxis", "StopMove");
                    // StopMove takes no axis argument, so stopping one axis here sends the same
                    // request as AbortSlew.
                    dataProc_Driver.StopMove();
                }
            }
            else if (Axis == TelescopeAxes.axisSecondary)
            {
                WriteToLog("MoveAxis", "axisSecondary");
                if (Rate > minRate)
                {
                    WriteToLog("MoveAxis", "MoveToNorth");
                    dataProc_Driver.MoveToNorth(true);
                }
                else if (Rate < -minRate)
                {
                    WriteToLog("MoveAxis", "MoveToSouth");
                    dataProc_Driver.MoveToSouth(true);
                }
                else
                {
                    WriteToLog("MoveAxis", "StopMove");
                    dataProc_Driver.StopMove();
                }
            }
            else
            {
                WriteToLog("MoveAxis", "axisTertiary is not supported");
                throw new MethodNotImplementedException("MoveAxis:Tertiary");
            }
        }

        public static void Park()
        {
            WriteToLog("Park", "Park");

            bool blsDefParkLocat = userSettings_Driver.isDefPark;

            // Sends the mount's own park request. isPark is not set on this path, only in
            // CustomPark, so AtPark stays false after a Park call.
            dataProc_Driver.Park();

            RefreshUI(UI_ACTIONS.PARKBTN, "setParkUI");
            Thread.Sleep(100);
            // The UI poller runs on a new thread, so Park returns while the mount may still be
            // moving.
            Thread setParkBtnt = new Thread(new ThreadStart(setParkBtn));
            setParkBtnt.Start();
        }
        /// <summary>
        /// Polls the status with no delay between requests and sends PARKBTN each time, until the
        /// status contains "N"; then it sends PARKBTNTRUE once. There is no timeout, so it keeps
        /// polling for as long as "N" does not appear, holding lockObject the whole time.
        /// </summary>
        public static void setParkBtn()
        {
            lock (lockObject)
            {
                while (true)
                {
                    if (dataProc_Driver.GetStatus().Contains("N"))
                    {
                        RefreshUI(UI_ACTIONS.PARKBTNTRUE, "setParkUI");
                        break;
                    }
                    else
                    {
                        RefreshUI(UI_ACTIONS.PARKBTN, "setParkUI");
                    }
                }
            }
        }

        /// <summary>
        /// Slews to the RA and Dec saved in the settings, records that position as parked, then
        /// switches tracking off. RA must be three colon-separated integers such as 12:30:00. Dec
        /// must be an optional sign, then degrees, '°', minutes, an apostrophe and seconds followed
        /// by a double quote, such as +45°10'05". A bad format shows a message in the UI language
        /// and returns without moving.
        /// </summary>
        public static void CustomPark()
        {
            string strUserGetRa = userSettings_Driver.getOrSet_RA;
            string strUserGetDec = userSettings_Driver.getOrSet_Dec;

            string[] ra_usercmd_parts = strUserGetRa.Split(':');
            int ra_h = 0, ra_m = 0, ra_s = 0;
            // int.Parse throws FormatException for a non-numeric part such as "12:3a:00"; it is
            // not caught here.
            if (ra_usercmd_parts.Length == 3)
            {
                ra_h = int.Parse(ra_usercmd_parts[0]);
                ra_m = int.Parse(ra_usercmd_parts[1]);
                ra_s = int.Parse(ra_usercmd_parts[2]);
            }
            else
            {
                if (m_bIsChinese)
                {
                    MessageBox.Show("输入RA格式错误！");
                    return;
                }
                else
                {
                    MessageBox.Show("input RA error!");
                    return;
                }
            }


            Match match = Regex.Match(strUserGetDec, @"([+\-]?)(\d+)°(\d+)'(\d+)""");
            bool dec_isPositive = false;
            int dec_deg = 0, dec_min = 0, dec_sec = 0;
            if (match.Success)
            {
                string declinationSign = match.Groups[1].Value; // + or -, may be empty

                // Determine the sign
                dec_isPositive = (declinationSign == "-");

                // Output the parsed components and boolean value
                Console.WriteLine($"Sign Part: {declinationSign}, Is Positive: {dec_isPositive}");

                // Parse the numeric parts
                dec_deg = int.Parse(match.Groups[2].Value);
                dec_min = int.Parse(match.Groups[3].Value);
                dec_sec = int.Parse(match.Groups[4].ToString());
            }
            else
            {
                if (m_bIsChinese)
                {
                    MessageBox.Show("输入Dec格式错误！");
                    return;
                }
                else
                {
                    MessageBox.Show("input Dec error!");
                    return;
                }
            }

            // Waits up to 3 s for "N" in the status before the goto; the result is not checked, so
            // the goto is sent even after a timeout.
            WaitForStatus("SlewToCoordinatesAsync", "N", 3000);

            DataProc.FirmwareErrCode ret = dataProc_Driver.GoToTarget(ra_h, ra_m, ra_s, dec_deg, dec_min, dec_sec, dec_isPositive);
            if (ret == DataProc.FirmwareErrCode.SUCCESS)
            {
                string strMountDecSign;
                if (dec_isPositive == true)
                    strMountDecSign = "+";
                else
                    strMountDecSign = "-";
                WriteToLog("Custom Park", "Ra:" + ra_h.ToString() + ":" + ra_m.ToString() + ":" + ra_s.ToString()
                                            + " Dec:" + strMountDecSign + dec_deg.ToString() + "°" + dec_min.ToString() + "'" + dec_sec.ToString() + "\"");

                // isPark and isDefPark change only when the goto was accepted; a rejected goto
                // shows the firmware error text instead.
                isPark = true;
                userSettings_Driver.isDefPark = false;
                RefreshUI(UI_ACTIONS.PARK, "setParkUI");

                RefreshUI(UI_ACTIONS.PARKBTN, "setParkUI");

                // Second wait of up to 3 s; tracking is switched off whether or not the status
                // showed "N" within that time.
                WaitForStatus("SlewToCoordinatesAsync", "N", 3000);

                dataProc_Driver.SetTrackEnable(false);
            }
            else
            {
                string strFirmwareErr = dataProc_Driver.GetFirmwareErrString(ret);
                WriteToLog("Custom Park set", "Fail, error Code: " + strFirmwareErr);
                MessageBox.Show(strFirmwareErr);
            }
        }

        public static void PulseGuide(GuideDirections Direction, int Duration)
        {
            WriteToLog("PulseGuide Set", "Direction: " + Direction.ToString() + ", Duration: " + Duration.ToString());
            // Blocks the caller for Duration milliseconds and keeps bIsPulseGuiding true for that
            // time. A direction outside the four cases leaves strDirection empty, is logged, and
            // SetGuide is still called with the empty string.
            bIsPulseGuiding = true;
            string strDirection = "";

            if (Direction == GuideDirections.guideEast)
            {
                strDirection = "e";
            }
            else if (Direction == GuideDirections.guideWest)
            {
                strDirection = "w";
            }
            else if (Direction == GuideDirections.guideNorth)
            {
                strDirection = "n";
            }
            else if (Direction == GuideDirections.guideSouth)
            {
                strDirection = "s";
            }
            else
            {
                WriteToLog("PulseGuide", "Wrong direction");
            }

            dataProc_Driver.SetGuide(strDirection, Duration);

            // Duration goes straight to Thread.Sleep: 0 returns at once, -1 blocks with no end,
            // and smaller negatives make Thread.Sleep throw ArgumentOutOfRangeException after the
            // guide request has been sent.
            Thread.Sleep(Duration);
            bIsPulseGuiding = false;

            WriteToLog("PulseGuide", "Over");
        }

        /// <value>The right ascension (hours) of the mount's current equatorial coordinates, in the coordinate system given by the EquatorialSystem property</value>
        public static double RightAscension
        {
            get
            {
                WriteToLog("RightAscension Get", "");
                // Prefers the refresh worker's non-zero cached RA; the log shows
                // hours:minutes:seconds through Util.HoursToHMS.
                double dRA = GetRADouble();
                WriteToLog("RightAscension", utilities.HoursToHMS(dRA));
                return dRA;
            }
        }

        /// <value>The right ascension tracking rate (arcseconds per SI second, defaults to 0.0)</value>
        public static double RightAscensionRate
        {
            get
            {
                WriteToLog("RightAscensionRate Get", fRightAscensionRate.ToString());
                return fRightAscensionRate;
            }
            set
            {
                WriteToLog("RightAscensionRate Set", "value:" + value.ToString() + " arcseconds/sec");
                // Stored unscaled for the getter. The mount gets value * 0.9972695677 / 15.041084,
                // so 15.0 becomes about 14.959 and then about 0.9945x sidereal.
                fRightAscensionRate = value;
                double tmpValue = value;
                value = value * 0.9972695677;//Convert-rate
                WriteToLog("RightAscensionRate set", tmpValue.ToString("F2") + " * 0.9972695677 = " + value.ToString() + " arcseconds/sec");
                double trackRate = value / 15.041084;//Convert-rate
                string message = string.Format("{0} arcseconds/sec == {1}x Sidereal", value, trackRate);
                WriteToLog("RightAscensionRate set", message);
                // Unlike DeclinationRate, the result of this request is neither checked nor
                // logged.
                dataProc_Driver.SetUserDefinedTrackRate(trackRate);
            }
        }

        public static void SetPark()
        {
            WriteToLog("SetPark", "Not implemented");
            throw new MethodNotImplementedException("SetPark");
        }

        /// <value>Indication of the pointing state of the mount</value>
        /// <returns>pierEast (0), when pointing state is East; pierWest (1), when pointing state is West; pierUnknown (-1), when pointing state is unknown</returns>  
        public static PierSide SideOfPier
        {
            get
            {
                WriteToLog("SideOfPier Get", "");
                PierSide result = PierSide.pierUnknown;
                string strPierSide = dataProc_Driver.GetPierSide();
                // The '#' terminator is removed before comparing. Only exactly "E" or "W" maps to
                // a side; any other reply gives pierUnknown.
                strPierSide = strPierSide.Replace("#", "");
                if (strPierSide == "E")
                {
                    result = PierSide.pierEast;
                }
                else if (strPierSide == "W")
                {
                    result = PierSide.pierWest;
                }
                else
                {
                    result = PierSide.pierUnknown;
                }
                WriteToLog("SideOfPier", strPierSide);
                return result;
            }
            set
            {
                WriteToLog("SideOfPier Set", "Not implemented");
                throw new PropertyNotImplementedException("SideOfPier", true);
            }
        }

        /// <value>
        /// Local apparent sidereal time as reported by the mount
        /// </value>
        public static double SiderealTime
        {
            get
            {
                double dLST = 0;
                WriteToLog("SiderealTime Get", "");
                // GetLSTDouble prefers the refresh worker's cached non-zero LST and otherwise
                // parses the mount's text.
                dLST = GetLSTDouble();
                WriteToLog("SiderealTime", dLST.ToString());
                return dLST;
            }
        }

        public static double SiteElevation
        {
            get
            {
                WriteToLog("SiteElevation Get", userSettings_Driver.Site_Elevation.ToString());
                // Kept only in the saved settings; no request is sent to the mount in either
                // direction.
                return userSettings_Driver.Site_Elevation;
            }
            set
            {
                userSettings_Driver.Site_Elevation = value;
                WriteToLog("SiteElevation Set", value.ToString());
            }
        }

        public static double SiteLatitude
        {
            get
            {
                WriteToLog("SiteLatitude Get", "");
                string strLati = dataProc_Driver.GetLati();
                bool bParseResult;
                // The parse success flag is not checked, so an unreadable reply returns whatever
                // ParseLati produces for it.
                double dLati = dataProc_Driver.ParseLati(strLati, out bParseResult);
                WriteToLog("SiteLatitude", strLati);
                return dLati;
            }
            set
            {
                WriteToLog("SiteLatitude Set", value.ToString());
                // Bounds are inclusive: -90 and 90 are accepted.
                if (value < -90.0 || value > 90.0)
                {
                    WriteToLog("SiteLatitude", value.ToString() + " is out of range");
                    throw new ASCOM.InvalidValueException("SiteLatitude, Latitude must be between -90 and 90 degrees");
                }

                int nDegree;
                int nMinute;
                int nSecond;
                bool bNegative;
                // Splits the decimal degrees into degree, minute and second integers plus a sign
                // flag, the form that SetLati sends.
                ZALDETIACommon.ConvertDMSFromDoubleToInt(value, out nDegree, out nMinute, out nSecond, out bNegative);

                // A failed write is only logged; the setter does not throw, so callers cannot see
                // the failure.
                if (SetLati(nDegree, nMinute, nSecond, bNegative))
                {
                    WriteToLog("SiteLatitude Set", "Success");
                }
                else
                {
                    WriteToLog("SiteLatitude Set", "Fail");
                }
            }
        }

        public static double SiteLongitude
        {
            get
            {
                WriteToLog("SiteLongitude Get", "");
                string strLongi = dataProc_Driver.GetLongi();
                bool bParseResult;
                double dLongi = dataProc_Driver.ParseLongi(strLongi, out bParseResult);
                WriteToLog("SiteLongitude", strLongi);
                return dLongi;
            }
            set
            {
                WriteToLog("SiteLongitude Set", value.ToString());
                // Bounds are inclusive; -180 and 180 both pass and are converted the same way as
                // latitude.
                if (value < -180.0 || value > 180.0)
                {
                    WriteToLog("SiteLongitude", value.ToString() + " is out of range");
                    throw new ASCOM.InvalidValueException("SiteLongitude, Longitude must be between -180 and 180 degrees");
                }

                int nDegree;
                int nMinute;
                int nSecond;
                bool bNegative;
                ZALDETIACommon.ConvertDMSFromDoubleToInt(value, out nDegree, out nMinute, out nSecond, out bNegative);

                // As with latitude, a failed write is logged and the setter returns normally.
                if (SetLongi(nDegree, nMinute, nSecond, bNegative))
                {
                    WriteToLog("SiteLongitude Set", "Success");
                }
                else
                {
                    WriteToLog("SiteLongitude Set", "Fail");
                }
            }
        }

        /// <value>Settling time (sec.) after slewing before subsequent commands are allowed</value>
        public static short SlewSettleTime
        {
            get
            {
                WriteToLog("SlewSettleTime Get", "Not implemented");
                throw new PropertyNotImplementedException("SlewSettleTime", false);
            }
            set
            {
                WriteToLog("SlewSettleTime Set", "Not implemented");
                throw new PropertyNotImplementedException("SlewSettleTime", true);
            }
        }

        public static void SlewToAltAz(double Azimuth, double Altitude)
        {
            WriteToLog("SlewToAltAz", "Not implemented");
            throw new MethodNotImplementedException("SlewToAltAz");
        }

        public static void SlewToAltAzAsync(double Azimuth, double Altitude)
        {
            WriteToLog("SlewToAltAzAsync", "Not implemented");
            throw new MethodNotImplementedException("SlewToAltAzAsync");
        }

        public static void SlewToCoordinates(double RightAscension, double Declination)
        {
            WriteToLog("SlewToCoordinates Set", "RA:" + RightAscension.ToString("F6") + ",Dec:" + Declination.ToString("F6"));
            WriteToLog("SlewToCoordinates", "Turn to SlewToCoordinatesAsync");
            // Synchronous form: it starts the asynchronous goto, then polls for up to 60 s for "N"
            // in the status. A timeout is only logged, and the method returns normally.
            SlewToCoordinatesAsync(RightAscension, Declination);

            WaitForStatus("SlewToCoordinates", "N", 60000);//异步转为同步
        }

        /// <summary>
        /// Polls GetStatus every 10 ms until the status contains strStatus or waitTimeInMs of sleep
        /// has built up. Only "N", "n" and "H" are accepted; anything else returns false at once
        /// without polling. The counter counts only sleep time, so 3000 ms allows up to 300 polls,
        /// and the real wait also includes every GetStatus round trip.
        /// </summary>
        public static bool WaitForStatus(string strMethod, string strStatus, int waitTimeInMs)
        {
            WriteToLog("WaitForStatus", strStatus + ":" + waitTimeInMs +"ms");

            if (strStatus != "N" && strStatus != "n" && strStatus != "H")
            {
                return false;
            }

            const int SLEEP_GAP = 10;
            int nRepeatTimes = 0;
            do
            {
                if (dataProc_Driver.GetStatus().Contains(strStatus))
                {
                    WriteToLog("WaitForStatus", "Get " + strStatus);
                    WriteToLog(strMethod, "Success");
                    return true;
                }
                nRepeatTimes += SLEEP_GAP;
                Thread.Sleep(SLEEP_GAP);
            } while (nRepeatTimes < waitTimeInMs);
            WriteToLog("WaitForStatus", "Did not get " + strStatus);
            WriteToLog(strMethod, "Fail to get " + strStatus + " status within " + waitTimeInMs.ToString() + "ms. Time out");
            return false;
        }

        public static void SlewToCoordinatesAsync(double RightAscension, double Declination)
        {
            // 如果日期为2000年，此时无法进行slew操作
            string strYear = dataProc_Driver.GetDate().Split('/')[2].Substring(0, 2);
            // The date reply is split on '/' and the first two characters of the third part are
            // read as the year. "00" shows error E7 and returns without moving or throwing. A
            // reply without two '/' characters makes the indexing throw.
            if ("00" == strYear)
            {
                ShowErrInfo(SharedResources.SlewToCoordinatesText + 
                    "(RA:" + RightAscension.ToString("F2") + ",Dec:" + Declination.ToString("F2") + ")", DataProc.FirmwareErrCode.E7);
                return;
            }
            WriteToLog("SlewToCoordinatesAsync Set", "RA:" + RightAscension.ToString("F6") + ",Dec:" + Declination.ToString("F6"));
            // Range checks come after the date check, so while the year reads "00" an out-of-range
            // target gets the E7 message rather than InvalidValueException.
            if (RightAscension < 0.0 || RightAscension > 24.0)
            {
                WriteToLog("SlewToCoordinatesAsync", "RA is out of range");
                throw new ASCOM.InvalidValueException("SlewToCoordinatesAsync, RightAscension must be between 0 and 24 hours");
            }

            if (Declination < -90.0 || Declination > 90.0)
            {
                WriteToLog("SlewToCoordinatesAsync", "Dec is out of range");
                throw new ASCOM.InvalidValueException("SlewToCoordinatesAsync, Declination must be between -90 and 90 degrees");
            }


            int RAIntegerH, RAIntegerM, RAIntegerS;
            int DecIntegerA, DecIntegerM, DecIntegerS;
            bool bRASign, bDecSign;

            // RA hours go through the same splitter as degrees, giving hour, minute and second
            // integers. The RA sign flag is used only to rebuild the logged value.
            ZALDETIACommon.ConvertDMSFromDoubleToInt(RightAscension, out RAIntegerH, out RAIntegerM, out RAIntegerS, out bRASign);
            ZALDETIACommon.ConvertDMSFromDoubleToInt(Declination, out DecIntegerA, out DecIntegerM, out DecIntegerS, out bDecSign);

            // Waits up to 3 s for "N" before sending the goto; the outcome is not checked.
            WaitForStatus("SlewToCoordinatesAsync", "N", 3000);

            DataProc.FirmwareErrCode errCode = dataProc_Driver.GoToTarget(RAIntegerH, RAIntegerM, RAIntegerS, 
                                                                DecIntegerA, DecIntegerM, DecIntegerS, bDecSign);
            if (errCode == DataProc.FirmwareErrCode.SUCCESS)
            {
                // Rebuilds the decimal values from the integers actually sent, so the log shows
                // the rounded target.
                double Ra = ZALDETIACommon.ConvertDMSFromIntToDouble(RAIntegerH, RAIntegerM, RAIntegerS, bRASign);
                double Dec = ZALDETIACommon.ConvertDMSFromIntToDouble(DecIntegerA, DecIntegerM, DecIntegerS, bDecSign);
                WriteToLog("SlewToCoordinatesAsync set", Ra.ToString("F6") + "," + Dec.ToString("F6") + " Success");        
            }
            else
            {
                string strFirmwareErr = dataProc_Driver.GetFirmwareErrString(errCode);
                WriteToLog("SlewToCoordinatesAsync set", "Fail, error Code: " + strFirmwareErr);

                ShowErrInfo(SharedResources.SlewToCoordinatesText + 
                    "(RA:" + RightAscension.ToString("F2") + ",Dec:" + Declination.ToString("F2") + ")", errCode);
            }
            // The target properties are written even after a failed goto. Their setters check the
            // ranges again and also send SetTargetRA and SetTargetDec to the mount.
            TargetRightAscension = RightAscension;
            TargetDeclination = Declination;
        }

        public static void SlewToTarget()
        {
            WriteToLog("SlewToTarget", "Turn to SlewToCoordinates");
            // Uses the stored target fields, which are set by the target setters, a successful
            // sync or a previous slew.
            SlewToCoordinates(fTargetRightAscension, fTargetDeclination);
        }

        /// <summary>Slews asynchronously to the current target</summary>
        public static void SlewToTargetAsync()
        {
            WriteToLog("SlewToTargetAsync", "Turn to SlewToCoordinatesAsync");
            SlewToCoordinatesAsync(fTargetRightAscension, fTargetDeclination);
        }

        /// <value>True if the telescope is in the act of slewing, False if not</value>
        public static bool Slewing
        {
            get
            {
                WriteToLog("Slewing Get", "");
                // Any status without "N", including an empty or error reply, reads as slewing.
                if (dataProc_Driver.GetStatus().Contains("N"))
                {
                    WriteToLog("Slewing Get", false.ToString());
                    return false;
                }
                else
                {
                    WriteToLog("Slewing Get", true.ToString());
                    return true;
                }
            }
        }

        public static void SyncToAltAz(double Azimuth, double Altitude)
        {
            WriteToLog("SyncToAltAz", "Not implemented");
            throw new MethodNotImplementedException("SyncToAltAz");
        }

        public static void SyncToCoordinates(double RightAscension, double Declination)
        {
            WriteToLog("SyncToCoordinates Set", "RA:" + RightAscension.ToString("F6") + ",Dec:" + Declination.ToString("F6"));
            if (RightAscension < 0.0 || RightAscension > 24.0)
            {
                WriteToLog("SyncToCoordinates", "RA is out of range");
                throw new ASCOM.InvalidValueException("SyncToCoordinates, RightAscension must be between 0 and 24 hours");
            }

            if (Declination < -90.0 || Declination > 90.0)
            {
                WriteToLog("SyncToCoordinates", "Dec is out of range");
                throw new ASCOM.InvalidValueException("SyncToCoordinates, Declination must be between -90 and 90 degrees");
            }

            int RAIntegerH;
            int RAIntegerM;
            int RAIntegerS;
            int DecIntegerA;
            int DecIntegerM;
            int DecIntegerS;
            bool RASign;
            bool DecSign;

            // Same range checks and conversion as the goto path, but SyncRADecToMount is used and
            // there is no wait for "N" first.
            ZALDETIACommon.ConvertDMSFromDoubleToInt(RightAscension, out RAIntegerH, out RAIntegerM, out RAIntegerS, out RASign);
            ZALDETIACommon.ConvertDMSFromDoubleToInt(Declination, out DecIntegerA, out DecIntegerM, out DecIntegerS, out DecSign);

            DataProc.FirmwareErrCode errCode = dataProc_Driver.SyncRADecToMount(RAIntegerH, RAIntegerM, RAIntegerS, DecIntegerA, DecIntegerM, DecIntegerS, DecSign);
            if (errCode == DataProc.FirmwareErrCode.SUCCESS)
            {
                WriteToLog("SyncToCoordinates set", "Success");
            }
            else
            {
                string strFirmwareErr = dataProc_Driver.GetFirmwareErrString(errCode);
                WriteToLog("SyncToCoordinates set", "Fail, error code: " + strFirmwareErr);

                ShowErrInfo(SharedResources.SlewToCoordinatesText + 
                    "(RA:" + RightAscension.ToString("F2") + ",Dec:" + Declination.ToString("F2") + ")", errCode);
                // After the UI message, failure also throws, so callers see the error; the target
                // fields are left unchanged.
                throw new System.Exception("Failed to SyncToCoordinates, error code: " + strFirmwareErr);
            }
            // Only a successful sync updates the target. The fields are written directly, so no
            // target request is sent to the mount.
            fTargetRightAscension = RightAscension;
            fTargetDeclination = Declination;
        }

        public static void SyncToTarget()
        {
            WriteToLog("SyncToTarget", "");
            if (double.IsNaN(fTargetDeclination) || double.IsNaN(fTargetRightAscension))
            {
                WriteToLog("SyncToTarget", "Must write fTargetRightAscension and TargetDeclination first");
                throw new ASCOM.ValueNotSetException("SyncToTarget");
            }
            // SyncToMount takes no coordinates. Only the exact reply "N/A#" counts as success;
            // anything else is reported as GET_DATA_FAILED. Unlike SyncToCoordinates, a failure
            // here shows the error without throwing.
            DataProc.FirmwareErrCode errCode = dataProc_Driver.SyncToMount() == "N/A#" ? DataProc.FirmwareErrCode.SUCCESS : DataProc.FirmwareErrCode.GET_DATA_FAILED;
            if (errCode == DataProc.FirmwareErrCode.SUCCESS)
            {
                WriteToLog("SyncToTarget", "Success");
            }
            else
            {
                string strFirmwareErr = dataProc_Driver.GetFirmwareErrString(errCode);
                WriteToLog("SyncToTarget", "Fail, error code: " + strFirmwareErr);
                ShowErrInfo(SharedResources.SyncToTargetText + 
                    "(RA:" + fTargetRightAscension.ToString("F2") + ", Dec:" + fTargetDeclination.ToString("F2") + ")", errCode);
            }
        }

        /// <value>
        /// Returns the declination (degrees) of the current target
        /// </value>
        public static double TargetDeclination
        {
            get
            {
                WriteToLog("TargetDeclination Get", "");
                if (double.IsNaN(fTargetDeclination))
                {
                    WriteToLog("TargetDeclination", "Must write TargetDeclination before read it");
                    throw new ASCOM.ValueNotSetException("TargetDeclination");
                }
                WriteToLog("TargetDeclination Get", fTargetDeclination.ToString());
                return fTargetDeclination;
            }
            set
            {
                WriteToLog("TargetDeclination Set", value.ToString());
                if (value < -90.0 || value > 90.0)
                {
                    WriteToLog("TargetDeclination", "Dec is out of range");
                    throw new ASCOM.InvalidValueException("TargetDeclination, Declination must be between -90 and 90 degrees");
                }

                int nDecHour, nDecMinute, nDecSecond;
                bool bDecP;
                // Converted to degree, minute and second integers plus a sign flag for
                // SetTargetDec. A reply other than "1" is logged, but the value is still stored
                // below.
                ZALDETIACommon.ConvertDMSFromDoubleToInt(value, out nDecHour, out nDecMinute, out nDecSecond, out bDecP);
                string strRet = dataProc_Driver.SetTargetDec(nDecHour, nDecMinute, nDecSecond, bDecP);
                if (strRet == "1")
                {
                    WriteToLog("TargetDeclination Set", "Success");
                }
                else
                {
                    WriteToLog("TargetDeclination Set", "Fail, error code: " + strRet);
                }

                fTargetDeclination = value;
            }
        }

        /// <value>
        /// Returns the right ascension (hours) of the current target
        /// </value>
        public static double TargetRightAscension
        {
            get
            {
                WriteToLog("TargetRightAscension Get", "");
                if (double.IsNaN(fTargetRightAscension))
                {
                    WriteToLog("TargetRightAscension", "Must write TargetRightAscension before read it");
                    throw new ASCOM.ValueNotSetException("TargetRightAscension");
                }
                WriteToLog("TargetRightAscension Get", fTargetRightAscension.ToString());
                return fTargetRightAscension;
            }
            set
            {
                WriteToLog("TargetRightAscension Set", value.ToString());
                // Bounds are inclusive, so 0 and 24 both pass; the out-of-range branch reuses the
                // Dec log label.
                if (value < 0.0 || value > 24.0)
                {
                    WriteToLog("TargetRightAscension", "Dec is out of range");
                    throw new ASCOM.InvalidValueException("TargetRightAscension, RightAscension must be between 0 and 24 degrees");
                }

                int nRAHour, nRAMinute, nRASecond;
                bool bRAP;
                // The sign flag is computed but not sent; SetTargetRA takes only hour, minute and
                // second.
                ZALDETIACommon.ConvertDMSFromDoubleToInt(value, out nRAHour, out nRAMinute, out nRASecond, out bRAP);

                string strRet = dataProc_Driver.SetTargetRA(nRAHour, nRAMinute, nRASecond);
                if (strRet == "1")
                {
                    WriteToLog("TargetRightAscension Set", "Success");
                }
                else
                {
                    WriteToLog("TargetRightAscension Set", "Fail, error code: " + strRet);
                }

                fTargetRightAscension = value;
            }
        }

        public static bool Tracking
        {
            get
            {
                WriteToLog("Tracking Get", "");
                bool bIsTracking = false;
                // A failed status request is logged, and the getter still returns bIsTracking as
                // GetTrackingStatus left it.
                DataProc.FirmwareErrCode retCode = GetTrackingStatus(out bIsTracking);
                if (retCode != DataProc.FirmwareErrCode.SUCCESS)
                {
                    WriteToLog("Tracking", GetFirmwareErrString(retCode));
                }
                WriteToLog("Tracking", bIsTracking.ToString());
                return bIsTracking;
            }
            set
            {
                WriteToLog("Tracking Set", value.ToString());
                string status = dataProc_Driver.GetStatus();
                // Reads the second-to-last character of the status as a digit; a status ending in
                // "1#" gives 1. Only 0 or 1 allows a tracking change; other digits are logged and
                // ignored. A non-digit makes int.Parse throw FormatException.
                int halt = int.Parse(status.Substring(status.Length - 2, 1));
                if (halt == 0 || halt == 1)
                {

                    bool ok = dataProc_Driver.SetTrackEnable(value);
                    if (ok)
                    {
                        WriteToLog("Tracking Set", "Success");                        
                    }
                    else
                    {
                        WriteToLog("Tracking Set", "Fail");
                    }
                        
                }
                else
                {
                    WriteToLog("Tracking Set", "The current state cannot change the Tracking state : " + status);
                }
            }
        }

        /// <value>
        /// The current tracking rate of the telescope's sidereal drive.
        /// </value>
        /// <remarks>
        /// Sets the current tracking rate which can be driveSidereal, driveLunar, or driveSolar.
        /// </remarks>
        public static DriveRates TrackingRate
        {
            get
            {
                WriteToLog("TrackingRate Get", "");
                // Casts DataProc's enum to DriveRates by numeric value, so the two enums must
                // share the same numbering.
                DriveRates trackingRate = (DriveRates)dataProc_Driver.GetTrackRate();
                WriteToLog("TrackingRate", trackingRate.ToString());
                return trackingRate;
            }
            set
            {
                WriteToLog("TrackingRate Set", value.ToString());
                DataProc.TRACK_RATE driverTrackRate;
                // Only sidereal, lunar and solar are accepted; driveKing or any other value throws
                // InvalidValueException before anything is sent.
                if (value == DriveRates.driveSidereal)
                {
                    driverTrackRate = DataProc.TRACK_RATE.driveSidereal;
                }
                else if (value == DriveRates.driveLunar)
                {
                    driverTrackRate = DataProc.TRACK_RATE.driveLunar;
                }
                else if (value == DriveRates.driveSolar)
                {
                    driverTrackRate = DataProc.TRACK_RATE.driveSolar;
                }
                else
                {
                    throw new ASCOM.InvalidValueException("TrackingRate", value.ToString(), "[0,3]");
                }

                dataProc_Driver.SetTrackRate(driverTrackRate);
            }
        }

        /// <value>Gets and sets the time of the mount in UTC format.</value>
        public static DateTime UTCDate
        {
            get
            {
                WriteToLog("UTCDate Get", "");
                char[] remove = new char[] { '#' };
                // The '#' terminator is trimmed, and month, day and year are read from fixed
                // positions of an MM/dd/yy reply.
                string Te = dataProc_Driver.GetDate().TrimEnd(remove);
                WriteToLog("UTCDate Get", "Local date: " + Te);
                int Month = 0;
                int DayOfMonth = 0;
                int Year = 0;
                try
                {
                    Month = Convert.ToInt32(Te.Substring(0, 2));
                    DayOfMonth = Convert.ToInt32(Te.Substring(3, 2));
                    Year = Convert.ToInt32(Te.Substring(6, 2));
                }
                catch (FormatException)
                {
                    throw new InvalidOperationException("UTCDate, unexpected value getting Date: " + Te);
                }
                // Two-digit years above 12 map to 20xx and years of 12 or below to 21xx: "24"
                // gives 2024 and "05" gives 2105.
                if (Year > 12)
                    Year = Year + 2000;
                else
                    Year = Year + 2100;

                string T1 = dataProc_Driver.GetTime().TrimEnd(remove);
                WriteToLog("UTCDate Get", "Local time: " + T1);
                int Second = 0;
                int Minute = 0;
                int Hour = 0;
                try
                {
                    Hour = Convert.ToInt32(T1.Substring(0, 2));
                    Minute = Convert.ToInt32(T1.Substring(3, 2));
                    Second = Convert.ToInt32(T1.Substring(6, 2));
                }
                catch (FormatException)
                {
                    throw new InvalidOperationException("UTCDate, unexpected value getting Local Time: " + T1);
                }

                // This local string named TL hides the static logger of the same name inside this
                // getter. Logging still works because WriteToLog reaches the static field through
                // LogMessage.
                string TL = dataProc_Driver.GetTimeZone().TrimEnd(remove);
                double d = 0.0;
                WriteToLog("UTCDate Get", "TimeZone: " + TL);
                try
                {
                    // Reads a reply such as "+08:00": the first three characters are signed hours
                    // and characters 4-5 are minutes, so "-05:30" gives -5.5 hours. Only
                    // FormatException is caught, so a reply shorter than six characters makes
                    // Substring throw ArgumentOutOfRangeException.
                    int offsetHours = int.Parse(TL.Substring(0, 3));
                    int offsetMinutes = int.Parse(TL.Substring(4, 2));
                    if (offsetHours > 0)
                        d = offsetHours + offsetMinutes / 60.0;
                    else
                        d = offsetHours - offsetMinutes / 60.0;
                }
                catch (FormatException)
                {
                    throw new InvalidOperationException("UTCDate, unexpected value getting UTC offset: " + TL);
                }
                // An impossible date, such as month 13, makes this constructor throw
                // ArgumentOutOfRangeException, which is not caught.
                DateTime local = new DateTime(Year, Month, DayOfMonth, Hour, Minute, Second);
                WriteToLog("UTCDate Get", "Local: " + local.ToString("MM/dd/yy HH:mm:ss"));

                // UTC is local time minus the offset: 20:00 at +08:00 gives 12:00.
                DateTime ConversionTime = local.AddHours(d * -1);

                // One more hour is taken off when the mount reports daylight saving as ML_FALSE;
                // any other ML_BOOL value leaves the result as it is.
                if (GetDaylightSavingTime() == Common.ML_BOOL.ML_FALSE)
                    ConversionTime = ConversionTime.AddHours(-1);
                WriteToLog("UTCDate Get", "UTC:   " + ConversionTime.ToString("MM/dd/yy HH:mm:ss"));
                return ConversionTime;
            }
            set
            {
                WriteToLog("UTCDate Set", "UTC Time: " + value.ToString("MM/dd/yy HH:mm:ss"));
                double d = 0.0;
                char[] remove = new char[] { '#' };
                string TL = dataProc_Driver.GetTimeZone().TrimEnd(remove);
                WriteToLog("UTCDate Set", "TimeZone is: " + TL);

                try
                {
                    int nHour = int.Parse(TL.Substring(0, 3));
                    int nMinute = int.Parse(TL.Substring(4, 2));
                    if (nHour > 0)
                        d = nHour + nMinute / 60.0;
                    else
                        d = nHour - nMinute / 60.0;
                }
                catch (FormatException)
                {
                    throw new InvalidOperationException("UTCDate, unexpected value getting UTC offset: " + TL);
                }
                // Mount local time is UTC plus the mount's offset, so 12:00 UTC at +08:00 is
                // written as 20:00. No daylight-saving hour is applied on this path.
                DateTime newTime = value.AddHours(d);

                // The date is written before the time, and a date failure throws before the time
                // is touched.
                if (dataProc_Driver.SetDate(newTime.Month, newTime.Day, newTime.Year) == false)
                {
                    WriteToLog("UTCDate Set", "Fail to set date");
                    throw new InvalidOperationException("UTCDate, setting Date failed: " + newTime.ToString("MM/dd/yy", System.Globalization.CultureInfo.GetCultureInfo("en-us")));
                }

                if (dataProc_Driver.SetTime(newTime.Hour, newTime.Minute, newTime.Second) == false)
                {
                    WriteToLog("UTCDate Set", "Fail to set time");
                    throw new InvalidOperationException("UTCDate, setting Date failed: " + newTime.ToString("HH:mm:ss", System.Globalization.CultureInfo.GetCultureInfo("en-us")));
                }
                WriteToLog("UTCDate Set", "Success");
            }
        }

        public static DateTime LocalDateTime
        {
            get
            {
                WriteToLog("LocalDateTime Get", "");
                // Unlike UTCDate, the '#' is not trimmed; the fixed-position reads ignore it. No
                // time zone or daylight-saving adjustment is made.
                string strDate = dataProc_Driver.GetDate();
                WriteToLog("LocalDateTime Get", "Local date: " + strDate);
                int nMonth = 0;
                int nDayOfMonth = 0;
                int nYear = 0;
                try
                {
                    nMonth = Convert.ToInt32(strDate.Substring(0, 2));
                    nDayOfMonth = Convert.ToInt32(strDate.Substring(3, 2));
                    nYear = Convert.ToInt32(strDate.Substring(6, 2));
                }
                catch (FormatException)
                {
                    throw new InvalidOperationException("LocalDateTime, unexpected value getting Date: " + strDate);
                }

                if (nYear > 12)
                    nYear = nYear + 2000;
                else
                    nYear = nYear + 2100;

                string strTime = dataProc_Driver.GetTime();
                WriteToLog("LocalDateTime Get", "Local time: " + strTime);
                int nSecond = 0;
                int nMinute = 0;
                int nHour = 0;
                try
                {
                    nHour = Convert.ToInt32(strTime.Substring(0, 2));
                    nMinute = Convert.ToInt32(strTime.Substring(3, 2));
                    nSecond = Convert.ToInt32(strTime.Substring(6, 2));
                }
                catch (FormatException)
                {
                    throw new InvalidOperationException("LocalDateTime, unexpected value getting Local Time: " + strTime);
                }

                DateTime local = new DateTime(nYear, nMonth, nDayOfMonth, nHour, nMinute, nSecond);
                WriteToLog("LocalDateTime Get", "Local: " + local.ToString("MM/dd/yy HH:mm:ss"));

                return local;
            }
            set
            {
                WriteToLog("LocalDateTime Set", "UTC Time: " + value.ToString("MM/dd/yy HH:mm:ss"));

                // Sent to the mount as given, with no offset applied.
                DateTime newTime = value;

                if (dataProc_Driver.SetDate(newTime.Month, newTime.Day, newTime.Year) == false)
                {
                    WriteToLog("LocalDateTime Set", "Fail to set date");
                    throw new InvalidOperationException("UTCDate, setting Date failed: " + newTime.ToString("MM/dd/yy", System.Globalization.CultureInfo.GetCultureInfo("en-us")));
                }

                if (dataProc_Driver.SetTime(newTime.Hour, newTime.Minute, newTime.Second) == false)
                {
                    WriteToLog("LocalDateTime Set", "Fail to set time");
                    throw new InvalidOperationException("UTCDate, setting Date failed: " + newTime.ToString("HH:mm:ss", System.Globalization.CultureInfo.GetCultureInfo("en-us")));
                }
                WriteToLog("LocalDateTime Set", "Success");
            }
        }

        public static void Unpark()
        {
            // Only clears the local flag; no request is sent to the mount.
            isPark = false;
        }
        #region   property  method
        public static int MoveRate
        {
            get
            {
                // The getter returns the saved setting, not a mount reading. The setter sends to
                // the mount first, then saves the value without checking the request's outcome.
                return userSettings_Driver.MoveRate;
            }
            set
            {
                dataProc_Driver.SetMoveRate(value);
                userSettings_Driver.MoveRate = value;
            }
        }

        public static string GetMountType()
        {
            // Stores the reply with '#' removed in mountType, replacing the raw value the connect
            // path stored there.
            mountType = dataProc_Driver.GetMountType();
            mountType = mountType.Replace("#", "");
            return mountType;
        }

        public static string GetMountSN()
        {
            mountSN = dataProc_Driver.GetMountSN();
            mountSN = mountSN.Replace("#", "");
            return mountSN;
        }

        public static void SetConnectionMode(bool bIsSerialPort)
        {
            // Applied to DataProc and saved, so later connects and reconnects read it from the
            // settings.
            dataProc_Driver.SetConnectionMode(bIsSerialPort);
            userSettings_Driver.IsUseSerialPort = bIsSerialPort;
        }

        public static bool SyncMountByPC(string strDate, string strTime, int nTimeZoneHour, int nTimeZoneMinute, bool bIsDaylightSavingTime)
        {
            // PC时间转赤道式时间
            return dataProc_Driver.SyncMountByPC(strDate, strTime, nTimeZoneHour, nTimeZoneMinute, bIsDaylightSavingTime);
        }

        public static void SetMountMode(bool bIsEqu)
        {
            dataProc_Driver.SetMountMode(bIsEqu);
        }
        /// <summary>
        /// 设置Beep模式
        /// </summary>
        /// <param name="nBeepMode">0 - 禁音; 1 - 开启 Beep; 2 - Beep Click</param>
        public static bool SetBeepMode(int nBeepMode)
        {
            string strHandleRet = dataProc_Driver.SetBeepMode(nBeepMode);
            // A reply of exactly "1" counts as success; any other reply is logged and returned as
            // false.
            if (strHandleRet == "1")
            {
                WriteToLog("Beep Mode Set", "Success");
                return true;
            }
            else
            {
                WriteToLog("Beep Mode Set", "Fail, error code: " + strHandleRet);
                return false;
            }
        }


        /// <summary>
        /// 以ASI Mount模式获取Beep模式
        /// </summary>
        /// <returns>zaldetia mount模式下的beep值(整型)： 0 - 禁音; 1 - 开启 Beep; 2 - Beep Click</returns>
        public static int GetBeepMode()
        {
            string strBeepMode = dataProc_Driver.GetBeepMode();
            // Only "0#" and "1#" map to 0 and 1. Every other reply, including an empty or failed
            // one, is returned as 2.
            if (strBeepMode == "0#")
            {
                WriteToLog("Beep Mode Get", strBeepMode);
                return 0;
            }
            else if (strBeepMode == "1#")
            {
                WriteToLog("Beep Mode Get", strBeepMode);
                return 1;
            }
            WriteToLog("Beep Mode Get", strBeepMode);
            return 2;
        }
        /// <summary>
        /// 设置meridianflip设置
        /// </summary>
        /// <param name="bEnableMeridianFlip">true - 开启meridian翻转; false - 关闭翻转</param>
        public static bool SetMeridianFlipBehavior(bool bEnableMeridianFlip, bool bContinueTrack, int nLimitAngle)
        {
            // All three meridian settings go in one request; nLimitAngle is not range-checked
            // here.
            string strHandleRet = dataProc_Driver.SetMeridianFlipBehavior(bEnableMeridianFlip, bContinueTrack, nLimitAngle);
            if (strHandleRet == "1")
            {
                WriteToLog("Meridian Flip Behavior Set", "Success");
                return true;
            }
            else
            {
                WriteToLog("Meridian Flip Behavior Set", "Fail, error code: " + strHandleRet);
                return false;
            }
        }

        public static string GetMeridianFlipBehavior()
        {
            return dataProc_Driver.GetMeridianFlipBehavior();
        }
        #endregion
        public static bool SetEnableAltitudeLimit()
        {
            // Same exact-"1" success rule as the other setters in this group.
            string strHandleRet = dataProc_Driver.SetEnableAltitudeLimit();
            if (strHandleRet == "1")
            {
                WriteToLog("Enable Altitude Limit Set", "Success");
                return true;
            }
            else
            {
                WriteToLog("Enable Altitude Limit Set", "Fail, error code: " + strHandleRet);
                return false;
            }
        }

        public static bool SetDisableAltitudeLimit()
        {
            string strHandleRet = dataProc_Driver.SetDisableAltitudeLimit();
            if (strHandleRet == "1")
            {
                WriteToLog("Disable Altitude Limit Set", "Success");
                return true;
            }
            else
            {
                WriteToLog("Disable Altitude Limit Set", "Fail, error code: " + strHandleRet);
                return false;
            }
        }

        public static bool GetAltitudeLimitEnable()
        {
            // Only the exact reply "1#" means enabled; any other reply, including an error, reads
            // as disabled.
            if (dataProc_Driver.GetAltitudeLimitEnable() == "1#")
            {
                WriteToLog("Altitude Limit Enabled", "");
                return true;
            }
            else
            {
                WriteToLog("Altitude Limit Disabled", "");
                return false;
            }

        }

        public static bool SetClearAlignData()
        {
            string strHandleRet = dataProc_Driver.SetClearAlignData();
            if (strHandleRet == "1")
            {
                WriteToLog("Clear Align Data Set", "Success");
                return true;
            }
            else
            {
                WriteToLog("Clear Align Data Set", "Fail, error code: " + strHandleRet);
                return false;

            }
        }

        public static bool SetMaxMoveRate(int nMaxMoveRate)
        {
            // Passed through without a range check; success again means a reply of exactly "1".
            string strHandleRet = dataProc_Driver.SetMaxMoveRate(nMaxMoveRate);
            if (strHandleRet == "1")
            {
                WriteToLog("Max MoveRate Set", "Success");
                return true;
            }
            else
            {
                WriteToLog("Max MoveRate Set", "Fail, error code: " + strHandleRet);
                return false;
            }
        }
        public static int GetMaxMoveRate()
        {
            string myr = dataProc_Driver.GetMaxMoveRate();
            // Drops the last character, the '#' terminator, and converts the rest, so "8#" gives
            // 8. There is no try here: a non-numeric reply throws FormatException, and an empty
            // one throws from Remove.
            return Convert.ToInt32(myr.Remove(myr.Length - 1, 1));
        }

        public static bool SetAltitudeUpperLimit(int nAngle)
        {
            // Accepts 60 to 90 inclusive; an out-of-range angle returns false without contacting
            // the mount.
            if (nAngle < 60 || nAngle > 90)
            {
                WriteToLog("Altitude Upper Limit Angle Set", "Fail, error code: Angle Invalid");
                return false;
            }
            string strHandleRet = dataProc_Driver.SetAltitudeUpperLimit(nAngle);
            if (strHandleRet == "1")
            {
                WriteToLog("Altitude Upper Limit Angle Set", "Success");
                return true;
            }
            else
            {
                WriteToLog("Altitude Upper Limit Angle Set", "Fail, error code: " + strHandleRet);
                return false;
            }
        }
        public static int GetAltitudeUpperLimit()
        {
            string mys = dataProc_Driver.GetAltitudeUpperLimit();
            // Remove runs before the try, so an empty reply throws ArgumentOutOfRangeException.
            // Only a failed conversion maps to -1: "85#" gives 85 and "x#" gives -1.
            mys = mys.Remove(mys.Length - 1, 1);
            int val = 0;
            try
            {
                val = Convert.ToInt32(mys);
            }
            catch
            {
                val = -1;
            }
            return val;
        }

        public static bool SetAltitudeLowerLimit(int nAngle)
        {
            // Accepts 0 to 30 inclusive; an out-of-range angle returns false without contacting
            // the mount.
            if (nAngle < 0 || nAngle > 30)
            {
                WriteToLog("Altitude Lower Limit Angle Set", "Fail, error code: Angle Invalid");
                return false;
            }
            string strHandleRet = dataProc_Driver.SetAltitudeLowerLimit(nAngle);
            if (strHandleRet == "1")
            {
                WriteToLog("Altitude Lower Limit Angle Set", "Success");
                return true;
            }
            else
            {
                WriteToLog("Altitude Lower Limit Angle Set", "Fail, error code: " + strHandleRet);
                return false;
            }
        }
        public static int GetAltitudeLowerLimit()
        {
            string mys = dataProc_Driver.GetAltitudeLowerLimit();
            // Same parsing as the upper limit: the terminator is dropped and a failed conversion
            // gives -1.
            mys = mys.Remove(mys.Length - 1, 1);
            int val = 0;
            try
            {
                val = Convert.ToInt32(mys);
            }
            catch
            {
                val = -1;
            }
            return val;
        }

        public static string GetDate_FromMountDirectly()
        {
            // Raw reply, including any '#', read from the mount without using the refresh cache.
            return dataProc_Driver.GetDate();
        }

        public static string GetTime_FromMountDirectly()
        {
            return dataProc_Driver.GetTime();
        }

        public static string GetDateTimeStr_FromMount()
        {
            // Formats the daylight-adjusted mount time from GetDateTime_FromMount as yyyy-MM-dd
            // HH:mm:ss.
            return GetDateTime_FromMount().ToString("yyyy-MM-dd HH:mm:ss");
            
        }

        /// <summary>
        /// 获取AM5中的时间
        /// 代码逻辑：date和time合并成一个DataTime类型的变量后,
        /// 根据AM5中的夏令时标志和PC上的夏令时标志对DataTime变量进行减1或者加1处理
        /// </summary>
        /// <returns></returns>
        public static DateTime GetDateTime_FromMount()
        {
            string strDate = GetDate_FromMountDirectly();
            string strTime = GetTime_FromMountDirectly();
            // The parse result flag is ignored, so an unreadable reply gives ParseDateTimeString's
            // default of 2022-01-01 00:00:00, which is then adjusted below.
            Common.ML_BOOL bIsDaylightSavingTime = GetDaylightSavingTime();
            
            bool bParseResult;
            DateTime cmTime = ParseDateTimeString(strDate, strTime, out bParseResult);
            // With the mount's daylight-saving flag off, one hour is taken off when the PC is also
            // not in daylight saving, and one hour is added when it is. With the mount flag on,
            // nothing changes. The PC state is the stored s_bIsDaylightSavingTimeOnOnPC, which is
            // current only after GetLocalDaylightSavingIsOn has run.
            if (bIsDaylightSavingTime == Common.ML_BOOL.ML_FALSE && s_bIsDaylightSavingTimeOnOnPC == false)
            {
                cmTime = cmTime.AddHours(-1);
            }
            else if (bIsDaylightSavingTime == Common.ML_BOOL.ML_FALSE && s_bIsDaylightSavingTimeOnOnPC == true)
            {
                cmTime = cmTime.AddHours(1);
            }
            return cmTime;
        }

        public static DateTime ParseDateTimeString(string strDate, string strTime, out bool bParseResult)
        {
            // Returns 2022-01-01 00:00:00 with bParseResult false unless both strings, after '#'
            // is removed, are exactly eight characters in MM/dd/yy and HH:mm:ss form with every
            // field in range. Example: "12/31/24#" and "23:59:07#" give 2024-12-31 23:59:07 and
            // true.
            bParseResult = false;
            int nMonth = 1;
            int nDayOfMonth = 1;
            int nYear = 2022;
            int nHour = 0;
            int nMinute = 0;
            int nSecond = 0;
            // 默认返回值
            DateTime cmTime = new DateTime(nYear, nMonth, nDayOfMonth, nHour, nMinute, nSecond);

            // 先去掉#
            strDate = strDate.Replace("#", "");
            strTime = strTime.Replace("#", "");
            if (strDate.Length == 08)
            {
                // Year "00" fails the nYear > 00 test, and any other two-digit year becomes 20xx,
                // unlike the 20xx/21xx split in UTCDate and GetMountTime.
                string[] strDateAry = strDate.Split('/');
                // 月份范围[1, 12]
                // 日期范围[1, 31]
                // 年份有实际意义
                if (strDateAry.Length == 3 && int.TryParse(strDateAry[0], out nMonth) && nMonth >= 1 && nMonth <= 12
                    && int.TryParse(strDateAry[1], out nDayOfMonth) && nDayOfMonth >= 1 && nDayOfMonth <= 31
                    && int.TryParse(strDateAry[2], out nYear) && nYear > 00)
                {
                    // 年份范围[2000, 2099]
                    nYear += 2000;
                    if (strTime.Length == 08)
                    {
                        string[] strTimeAry = strTime.Split(':');
                        // 小时字段取值范围[00, 23]
                        // 分钟字段取值范围[00, 59]
                        // 秒字段取值范围[00, 59]
                        if (strTimeAry.Length == 3 && int.TryParse(strTimeAry[0], out nHour) && nHour >= 0 && nHour <= 23
                            && int.TryParse(strTimeAry[1], out nMinute) && nMinute >= 0 && nMinute <= 59)
                        {
                            // The seconds parse result is not checked. A failed parse sets 0,
                            // which passes the range test, so "23:59:xx" reads as 23:59:00.
                            int.TryParse(strTimeAry[2], out nSecond);
                            if (nSecond >= 0 && nSecond <= 59)
                            {
                                // The day is checked only against 1-31, so "02/30/24" passes the
                                // checks above and this constructor throws
                                // ArgumentOutOfRangeException.
                                cmTime = new DateTime(nYear, nMonth, nDayOfMonth, nHour, nMinute, nSecond);
                                bParseResult = true;
                                return cmTime;
                            }
                        }
                    }
                }
            }

            // Every failure path falls through to this log line and returns the default value.
            WriteToLog("Parse Date and Time", "Incorrect format: " + strDate + " " + strTime);
            return cmTime;
        }

        /// <summary>
        /// 设置timezone
        /// </summary>
        public static bool SetTimeZone(int nHour, int nMinute)
        {
            return dataProc_Driver.SetTimeZone(nHour, nMinute);
        }

        /// <summary>
        /// 获取timezone
        /// </summary>
        public static string GetTimeZone()
        {
            return dataProc_Driver.GetTimeZone();
        }

        /// <summary>
        /// 设置赤道仪LST
        /// </summary>
        /// <param name="strLST"></param>
        public static string SetLST(string strLST)
        {
            return dataProc_Driver.SetLST(strLST);
        }

        public static string GetLSTString()
        {
            // Cached text is used only while caching is on and the cache is non-empty; otherwise
            // the mount is asked directly.
            if(s_telescopeHardwareThread.m_bIsCacheOn && s_telescopeHardwareThread.m_strLST != "")
            {
                return s_telescopeHardwareThread.m_strLST;
            }
            return  GetLST_FromMountDirectly();
        }

        public static double GetLSTDouble()
        {
            // A cached value of exactly 0 counts as missing, so LST 0 falls through to parsing
            // GetLSTString, which may itself come from the cached text. The RA, Dec, AZ and AL
            // helpers below follow the same rule.
            if (s_telescopeHardwareThread.m_bIsCacheOn && s_telescopeHardwareThread.m_fLST != 0)
            {
                return s_telescopeHardwareThread.m_fLST;
            }
            bool bParseResult = false;
            return ParseTime(GetLSTString(), out bParseResult);
        }

        /// <summary>
        /// 实时获取赤道仪的LST时间
        /// </summary>
        /// <returns></returns>
        public static string GetLST_FromMountDirectly()
        {
            return dataProc_Driver.GetLST();
        }

        public static double ParseTime(string strTime, out bool bParseResult)
        {
            return dataProc_Driver.ParseTime(strTime, out bParseResult);
        }

        /// <summary>
        /// 设置夏令时是否开启
        /// </summary>
        /// <returns></returns>
        public static bool SetDaylightSavingTime(bool bIsDaylightSavingTime)
        {
            return dataProc_Driver.SetDaylightSavingTime(bIsDaylightSavingTime);
        }

        /// <summary>
        /// 获取夏令时是否开启
        /// </summary>
        /// <returns></returns>
        public static Common.ML_BOOL GetDaylightSavingTime()
        {
            return dataProc_Driver.GetDaylightSavingTime();
        }

        /// <summary>
        /// 设置Latitude
        /// </summary>
        public static bool SetLati(int nLatiDegree, int nLatiMinute, int nLatiSecond, bool bNegative)
        {
            return dataProc_Driver.SetLati(nLatiDegree, nLatiMinute, nLatiSecond, bNegative);
        }
        public static bool SetLati(string strLati)
        {
            return dataProc_Driver.SetLati(strLati);
        }

        /// <summary>
        /// 获取Latitude
        /// </summary>
        /// <returns></returns>
        public static string GetLati()
        {
            return dataProc_Driver.GetLati();
        }

        public static bool SetLongi(int nLongiDegree, int nLongiMinute, int nLongiSecond, bool bNegative)
        {
            return dataProc_Driver.SetLongi(nLongiDegree, nLongiMinute, nLongiSecond,bNegative);
        }
        public static bool SetLongi(string strLongi)
        {
            return dataProc_Driver.SetLongi(strLongi);
        }
        public static string GetLongi()
        {
            return dataProc_Driver.GetLongi();
        }


        /// <summary>
        /// 获取赤道仪的电压
        /// </summary>
        /// <returns></returns>
        public static string GetVoltage()
        {
            return dataProc_Driver.GetVoltage();
        }

        public static string GetGP08()
        {
            return dataProc_Driver.GetGP08();
        }

        public static string GetRAString()
        {
            if (s_telescopeHardwareThread.m_bIsCacheOn && s_telescopeHardwareThread.m_strRA != "")
            {
                return s_telescopeHardwareThread.m_strRA;
            }
            return GetRA_FromMountDirectly();
        }

        public static double GetRADouble()
        {
            // Same cache rule as GetLSTDouble, so a true RA of 0 hours is re-parsed from the
            // string path.
            if (s_telescopeHardwareThread.m_bIsCacheOn && s_telescopeHardwareThread.m_fRA != 0)
            {
                return s_telescopeHardwareThread.m_fRA;
            }
            bool bParseResult = false;
            return ParseRA(GetRAString(), out bParseResult);
        }

        /// <summary>
        /// 获取当前RA
        /// </summary>
        /// <returns></returns>
        public static string GetRA_FromMountDirectly()
        {
            return dataProc_Driver.GetRA();
        }

        public static double ParseRA(string strRA, out bool bParseResult)
        {
            return dataProc_Driver.ParseRA(strRA, out bParseResult);
        }

        public static string GetDecString()
        {
            if (s_telescopeHardwareThread.m_bIsCacheOn && s_telescopeHardwareThread.m_strDec != "")
            {
                return s_telescopeHardwareThread.m_strDec;
            }
            return GetDec_FromMountDirectly();
        }

        public static double GetDecDouble()
        {
            if (s_telescopeHardwareThread.m_bIsCacheOn && s_telescopeHardwareThread.m_fDec != 0)
            {
                return s_telescopeHardwareThread.m_fDec;
            }
            bool bParseResult = false;
            return ParseDec(GetDecString(), out bParseResult);
        }
        /// <summary>
        /// 获取当前Dec
        /// </summary>
        /// <returns></returns>
        public static string GetDec_FromMountDirectly()
        {
            return dataProc_Driver.GetDec();
        }

        public static double ParseDec(string strDec, out bool bParseResult)
        {
            return dataProc_Driver.ParseDec(strDec, out bParseResult);
        }

        public static string GetAZString()
        {
            if (s_telescopeHardwareThread.m_bIsCacheOn && s_telescopeHardwareThread.m_strAZ != "")
            {
                return s_telescopeHardwareThread.m_strAZ;
            }
            // AtPark calls this direct read rather than GetAZString, so its text comparison always
            // sees a new reply.
            return GetAZ_FromMountDirectly();
        }

        public static double GetAZDouble()
        {
            if (s_telescopeHardwareThread.m_bIsCacheOn && s_telescopeHardwareThread.m_fAZ != 0)
            {
                return s_telescopeHardwareThread.m_fAZ;
            }
            bool bParseResult = false;
            return ParseAZ(GetAZString(), out bParseResult);
        }
        /// <summary>
        /// 获取当前AZ
        /// </summary>
        /// <returns></returns>
        public static string GetAZ_FromMountDirectly()
        {
            return dataProc_Driver.GetAZ();
        }

        public static double ParseAZ(string strAZ, out bool bParseResult)
        {
            return dataProc_Driver.ParseAZ(strAZ, out bParseResult);
        }
        public static string GetALString()
        {
            if (s_telescopeHardwareThread.m_bIsCacheOn && s_telescopeHardwareThread.m_strAL != "")
            {
                return s_telescopeHardwareThread.m_strAL;
            }
            return GetAL_FromMountDirectly();
        }

        public static double GetALDouble()
        {
            if (s_telescopeHardwareThread.m_bIsCacheOn && s_telescopeHardwareThread.m_fAL != 0)
            {
                return s_telescopeHardwareThread.m_fAL;
            }
            bool bParseResult = false;
            return ParseAL(GetALString(), out bParseResult);
        }
        /// <summary>
        /// 获取当前AL
        /// </summary>
        /// <returns></returns>
        public static string GetAL_FromMountDirectly()
        {
            return dataProc_Driver.GetAL();
        }

        public static double ParseAL(string strAL, out bool bParseResult)
        {
            return dataProc_Driver.ParseAL(strAL, out bParseResult);
        }

        public static bool ParseLatiResult(string strLati)
        {
            // Returns only the parse success flag; the parsed latitude is thrown away.
            bool bParseResult = false;
            // 返回值dLati暂时不使用
            double dLati = dataProc_Driver.ParseLati(strLati, out bParseResult);
            return bParseResult;
        }

        public static bool ParseLongiResult(string strLongi)
        {
            bool bParseResult = false;
            //返回值dLong暂时不使用
            double dLong = dataProc_Driver.ParseLongi(strLongi, out bParseResult);
            return bParseResult;
        }

        public static string GetPierSide()
        {
            return dataProc_Driver.GetPierSide();
        }

        public static double GetGuideRate()
        {
            return dataProc_Driver.GetGuideRate();
        }

        public static void SetTrackRate(DataProc.TRACK_RATE trackRate)
        {
            dataProc_Driver.SetTrackRate(trackRate);
        }

        public static DataProc.TRACK_RATE GetTrackRate()
        {
            return dataProc_Driver.GetTrackRate();
        }

        public static void Move(string strDirection, bool bMove)
        {
            // Applies the saved MoveRate before every move or stop. Diagonals send two axis
            // commands, north or south first. An unknown direction is ignored, and only an empty
            // direction with bMove false sends StopMove.
            dataProc_Driver.SetMoveRate(MoveRate);
            switch (strDirection)
            {
                case "E": dataProc_Driver.MoveToEast(bMove); break;
                case "S": dataProc_Driver.MoveToSouth(bMove); break;
                case "W": dataProc_Driver.MoveToWest(bMove); break;
                case "N": dataProc_Driver.MoveToNorth(bMove); break;
                case "NW": dataProc_Driver.MoveToNorth(bMove);
                    dataProc_Driver.MoveToWest(bMove);
                    break;
                case "NE": dataProc_Driver.MoveToNorth(bMove);
                    dataProc_Driver.MoveToEast(bMove);
                    break;
                case "SW": dataProc_Driver.MoveToSouth(bMove);
                    dataProc_Driver.MoveToWest(bMove);
                    break;
                case "SE": dataProc_Driver.MoveToSouth(bMove);
                    dataProc_Driver.MoveToEast(bMove);
                    break;
                default:
                    if (strDirection == "" && bMove == false)
                    {
                        dataProc_Driver.StopMove();
                    }
                    break;
            }
        }

        public static bool SetTrackEnable(bool bEnable)
        {
            // Same status-digit gate as the Tracking setter, but it returns false instead of only
            // logging when the state does not allow a change.
            string status = dataProc_Driver.GetStatus();
            int halt = int.Parse(status.Substring(status.Length - 2, 1));
            if (halt == 0 || halt == 1)
            {
                return dataProc_Driver.SetTrackEnable(bEnable);
            }
            else
            {
                WriteToLog("Tracking Set", "The current state cannot change the Tracking state : " + status);
                return false;
            }
        }

        /// <summary>
        /// Takes a multiple of sidereal rate directly, unlike the GuideRate properties, which take
        /// degrees per second.
        /// </summary>
        public static void SetGuideRate(double fRate)
        {
            WriteToLog("SetGuideRate fRate: ", fRate.ToString());
            dataProc_Driver.SetGuideRate(fRate);
        }

        public static string GetStatus()
        {
            return dataProc_Driver.GetStatus();
        }

        public static DataProc.FirmwareErrCode GetTrackingStatus(out bool bIsTracking)
        {
            return dataProc_Driver.GetTrackingStatus(out bIsTracking);
        }

        public static string GetFirmwareErrString(DataProc.FirmwareErrCode errCode)
        {
            return dataProc_Driver.GetFirmwareErrString(errCode);
        }

        public static string GetFirmwareVer()
        {
            // Returns the raw reply but also updates s_nFirmwareVer as a side effect; the connect
            // checks use the raw string's length.
            string strFirmwareVer = dataProc_Driver.GetFirmwareVer();
            ParseFirmwareVer(strFirmwareVer);
            return strFirmwareVer;
        }
        public static int GetFirmwareVerInt()
        {
            return ParseFirmwareVer(dataProc_Driver.GetFirmwareVer());
        }

        public static int ParseFirmwareVer(string strFirmware)
        {
            // Strips '#', splits on '.', and needs exactly three parts: "1.2.3#" gives 1*100 +
            // 2*10 + 3 = 123. A part that fails to parse counts as 0, and the failure is logged
            // only when the major part fails or both other parts fail. Any other part count stores
            // and returns 0.
            string[] strFirmwareVerAry = strFirmware.Replace("#", "").Split('.');

            if (strFirmwareVerAry.Length == 3)
            {
                int nMajor = 0;
                int nMinor = 0;
                int nRevision = 0;

                bool bMajor = int.TryParse(strFirmwareVerAry[0], out nMajor);
                bool bMinor = int.TryParse(strFirmwareVerAry[1], out nMinor);
                bool bRevision = int.TryParse(strFirmwareVerAry[2], out nRevision);
                if (bMajor == false || (bMinor == false && bRevision == false))
                {
                    WriteToLog("ParseFirmwareVer", "Failed to parse: " + strFirmware);
                }
                // The assignment stores the code in s_nFirmwareVer and returns it in one
                // expression.
                return s_nFirmwareVer = nMajor * 100 + nMinor * 10 + nRevision;
            }

            WriteToLog("ParseFirmwareVer", "Bad firmware ver: " + strFirmware);
            s_nFirmwareVer = 0;
            return 0;
        }

        public static string GetHandleFirmwareVer()
        {
            return dataProc_Driver.GetHandleFirmwareVer();
        }

        public static bool UpdateFirmware(string strFilePath, DataProc.FIRMWARE_TYPE type)
        {
            return dataProc_Driver.UpdateFirmware(strFilePath, type);
        }

        public static void CancelUpdateFirmware()
        {
            dataProc_Driver.CancelUpdateFirmware();
        }

        public static double GetUpdateFirmwareProgress()
        {
            return dataProc_Driver.GetUpdateFirmwareProgress();
        }

        /// <summary>
        /// IDictionary extension that adds only when the key is absent. A null dictionary throws
        /// ArgumentNullException, and a key already present is left unchanged with false returned.
        /// For connectStates, ConcurrentDictionary's own TryAdd instance method takes precedence
        /// over this one.
        /// </summary>
        public static bool TryAdd<TKey, TValue>(this IDictionary<TKey, TValue> dictionary,
                                               TKey key,
                                               TValue value)
        {
            if (dictionary == null)
            {
                throw new ArgumentNullException(nameof(dictionary));
            }

            if (!dictionary.ContainsKey(key))
            {
                dictionary.Add(key, value);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Removes through the IDictionary interface when the key is present. The single-argument
        /// TryRemove calls on connectStates reach this method. A missing key returns false without
        /// throwing.
        /// </summary>
        public static bool TryRemove<TKey, TValue>(this IDictionary<TKey, TValue> dictionary, TKey key)
        {
            if (dictionary == null)
            {
                throw new ArgumentNullException(nameof(dictionary));
            }

            if (dictionary.ContainsKey(key))
            {
                dictionary.Remove(key);
                return true;
            }

            return false;
        }

        private static void TimerTick(object sender, EventArgs e)
        {
        }

        private static DateTime GetMountTime()
        {
            // Reads the mount's own MM/dd/yy and HH:mm:ss replies with no daylight-saving
            // adjustment, for comparison with GetLocalTime. Fields that fail to parse, or a reply
            // shorter than eight characters, leave zeros that are only logged.
            string strMountDate = dataProc_Driver.GetDate();
            WriteToLog("GetMountDate", "Mount date: " + strMountDate);
            int nMonth = 0;
            int nDay = 0;
            int nYear = 0;
            try
            {
                if (strMountDate.Length >= 8)
                {
                    bool monthParsed = int.TryParse(strMountDate.Substring(0, 2), out nMonth);
                    bool dayParsed = int.TryParse(strMountDate.Substring(3, 2), out nDay);
                    bool yearParsed = int.TryParse(strMountDate.Substring(6, 2), out nYear);
                    if (monthParsed == false || dayParsed == false || yearParsed == false)
                    {
                        WriteToLog("GetMountDate", "Failed to parse date: " + strMountDate);
                    }
                }
                else
                {
                    WriteToLog("GetMountDate", "Failed to parse date: " + strMountDate);
                }
            }
            catch (FormatException)
            {
                throw new InvalidOperationException("GetMountTime, unexpected value getting Date: " + strMountDate);
            }

            // Same 20xx/21xx split as UTCDate: "24" gives 2024, and an unparsed 0 gives 2100.
            if (nYear > 12)
                nYear = nYear + 2000;
            else
                nYear = nYear + 2100;

            string strMountTime = dataProc_Driver.GetTime();
            WriteToLog("GetMountTime", "Mount time: " + strMountTime);
            int nSecond = 0;
            int nMinute = 0;
            int nHour = 0;
            try
            {
                if (strMountTime.Length >= 8)
                {
                    bool hourParsed = int.TryParse(strMountTime.Substring(0, 2), out nHour);
                    bool minuteParsed = int.TryParse(strMountTime.Substring(3, 2), out nMinute);
                    bool secondParsed = int.TryParse(strMountTime.Substring(6, 2), out nSecond);
                    if (hourParsed == false || minuteParsed == false || secondParsed == false)
                    {
                        WriteToLog("GetMountTime", "Failed to parse time: " + strMountTime);
                    }
                }
                else
                {
                    WriteToLog("GetMountTime", "Failed to parse time: " + strMountTime);
                }
                
            }
            catch (FormatException)
            {
                throw new InvalidOperationException("GetMountTime, unexpected value getting Local Time: " + strMountTime);
            }

            // A zero month or day, for example from an unreadable date, replaces the whole date
            // with 2022-01-01 so the DateTime constructor accepts it. The parsed or zero time is
            // kept.
            if (nYear == 0 || nMonth == 0 || nDay == 0)
            {
                nYear = 2022;
                nMonth = 1;
                nDay = 1;
            }

            DateTime T1 = new DateTime(nYear, nMonth, nDay, nHour, nMinute, nSecond);
            WriteToLog("GetMountTime", String.Format("Mount DateTime: {0:D4}-{1:D2}-{2:D2} {3:D2}:{4:D2}:{5:D2}", nYear, nMonth, nDay, nHour, nMinute, nSecond));
            return T1;
        }

        public static bool GetLocalDaylightSavingIsOn()
        {
            // Clears TimeZoneInfo's cache so that a time zone or daylight-saving change made while
            // the driver runs is picked up. The result is also stored for GetDateTime_FromMount.
            System.TimeZoneInfo.ClearCachedData();
            return s_bIsDaylightSavingTimeOnOnPC = System.TimeZoneInfo.Local.IsDaylightSavingTime(System.DateTime.Now);
        }

        public static DateTime GetLocalTime()
        {
            // Takes one hour off while the PC is in daylight saving, which gives standard time.
            // This matches SyncTimeAndLocationToMount, which turns the mount's daylight-saving
            // flag off and sends the base UTC offset.
            if (GetLocalDaylightSavingIsOn() == true)
                return DateTime.Now.AddHours(-1);
            return DateTime.Now;
        }

        public static bool ParseTimeZoneResult(string strTimeZone)
        {
            // Needs at least seven characters, as in "+08:00#". Characters 0-2 must parse as
            // signed hours and 4-5 as minutes; the parsed values are then discarded.
            if(strTimeZone.Length < 7)
            {
                WriteToLog("ParseTimeZoneResult", "Invalid TimeZone: " + strTimeZone);
                return false;
            }
            int hours, minutes;
            if (int.TryParse(strTimeZone.Substring(0,3), out hours) && int.TryParse(strTimeZone.Substring(4,2), out minutes))
            {
                return true;
            }
            else
            {
                WriteToLog("ParseTimeZoneResult", "Failed to parse " + strTimeZone);
                return false;
            }
        }

        private static bool GetMountTimeZone(out int nHour, out int nMinute)
        {
            // Same seven-character rule as ParseTimeZoneResult. The outputs stay 0 when the reply
            // is too short or does not parse.
            nHour = 0; nMinute = 0;

            string strTimeZone = dataProc_Driver.GetTimeZone();
            WriteToLog("GetMountTimeZone", "Mount TimeZone: " + strTimeZone);
            if(strTimeZone.Length < 7)
            {
                WriteToLog("GetMountTimeZone", "Invalid TimeZone: " + strTimeZone);
                return false;
            }
            if (int.TryParse(strTimeZone.Substring(0,3), out nHour) && int.TryParse(strTimeZone.Substring(4,2), out nMinute))
            {
                return true;
            }
            else
            {
                WriteToLog("GetMountTimeZone", "Failed to parse " + strTimeZone);
                return false;
            }
        }
        private static bool GetLocalTimeZone(out int nHour, out int nMinute)
        {
            System.TimeZoneInfo.ClearCachedData();

            // The parse below reads Windows' display form of the zone, "(UTC+08:00) ..."; Mono names the zone by its
            // abbreviation ("CST"), so that form is made from the zone's offset.
            TimeSpan offset = System.TimeZoneInfo.Local.BaseUtcOffset;
            // The custom TimeSpan format prints no sign, so the sign is added by hand. For a
            // -03:30 zone the text is "(UTC-03:30)", and the substrings below give "-03" and "30".
            string zoneName = "(UTC" + (offset < TimeSpan.Zero ? "-" : "+") + offset.ToString(@"hh\:mm") + ")";
            WriteToLog("GetLocalTimeZone", zoneName);

            // Minutes stay positive for negative offsets, so -03:30 comes out as hours -3 and
            // minutes 30.
            bool hourParsed = int.TryParse(zoneName.Substring(4, 3), out nHour);
            bool minuteParsed = int.TryParse(zoneName.Substring(8, 2), out nMinute);
            return hourParsed && minuteParsed;
        }
        public static void CheckDateTime()
        {
            // The stop flag is cleared before the worker starts, so a stop left from an earlier
            // run does not end the new one at once.
            m_bIsStopSyncTimeAndLocation = false;
            Thread syncTime = new Thread(new ThreadStart(CheckDateTimeThread));
            syncTime.Start();
        }
        public static void StopToSyncTimeAndLocationThread()
        {
            m_bIsStopSyncTimeAndLocation = true;
        }
        public static void CheckDateTimeThread()
        {
            // Returns at once when the saved mode is serial port, so this background sync runs
            // only in the other mode.
            if (true == GetLastConnectionMode())
            {
                return;
            }

            // Up to 600 passes. An empty firmware reply costs a 100 ms sleep, so waiting for the
            // mount to answer is limited to about 60 s of sleeps plus request time.
            const int TOTAL_SECONDS = 60 * 10;
            const int SLEEP_GAP_UNIT = 100;
            int nRepeatTimes = 0;
            while (nRepeatTimes < TOTAL_SECONDS)
            {
                // Checked once per pass, so a stop request takes effect before the next mount
                // request.
                if (m_bIsStopSyncTimeAndLocation == true)
                {
                    return;
                }

                nRepeatTimes++;
                string strFirmwareVer = GetFirmwareVer();
                if (strFirmwareVer != "")
                {
                    RefreshUI(UI_ACTIONS.FWVER, strFirmwareVer);
                    //获取mount的reply指令成功，自动校准时间、经纬度
                    SyncTimeAndLocationToMount();

                    DateTime dtMount = GetMountTime();
                    WriteToLog("CheckDateTimeThread", "Mount Time: " + dtMount.ToString());
                    DateTime dtLocal = GetLocalTime();
                    WriteToLog("CheckDateTimeThread", "Local Time: " + dtLocal.ToString());

                    // Stops once the mount clock is within 60 s of standard local time; otherwise
                    // the loop runs the sync again right away, without sleeping.
                    if (System.Math.Abs((dtMount - dtLocal).TotalSeconds) < 60)
                    {
                        WriteToLog("CheckDateTimeThread", "Snyc " + dtLocal.ToString() + " to the mount successfully");
                        break;
                    }
                    
                }
                else
                {
                    Thread.Sleep(SLEEP_GAP_UNIT);
                }
            }
        }

        private static void SyncTimeAndLocationToMount()
        {
            // Pushes the PC's standard UTC offset, daylight saving off, and standard local date
            // and time to the mount, then reads back the zone and the clock and logs any mismatch
            // without retrying. Site coordinates are read from the mount and written back to it in
            // one SetLatiLongi request; the PC's location is not used.
            int timeZone_H = 0, timeZone_M = 0;
            bool bRes = GetLocalTimeZone(out timeZone_H, out timeZone_M);
            if (!bRes)
            {
                WriteToLog("SyncTimeAndLocationToMount", "Failed to get local timezone");
            }

            WriteToLog("SyncTimeAndLocationToMount", "Snyc " + timeZone_H.ToString("D2") + ":" + timeZone_M.ToString("D2") + " to the mount");
            dataProc_Driver.SetTimeZone(timeZone_H, timeZone_M);

            // 校验timezone是否设置成功
            int nTimeZoneHour, nTimeZoneMinute;
            bRes = GetMountTimeZone(out nTimeZoneHour, out nTimeZoneMinute);
            if (!bRes)
            {
                WriteToLog("SyncTimeAndLocationToMount", "Failed to get mount timezone");
            }
            // Only the hours are compared, so a difference in minutes alone is not reported.
            if (nTimeZoneHour != timeZone_H)
            {
                string strLog = string.Format("The TimeZone set({0:D2}:{1:D2}) is different from the TimeZone get({2:D2}:{3:D2})", timeZone_H, timeZone_M, nTimeZoneHour, nTimeZoneMinute);
                WriteToLog("SyncTimeAndLocationToMount", strLog);
            }

            DateTime localTime = GetLocalTime();
            WriteToLog("SyncTimeAndLocationToMount", "Local Time: " + localTime.ToString());

            WriteToLog("SyncTimeAndLocationToMount", "Daylight Saving Time is off by default");
            SetDaylightSavingTime(false);

            WriteToLog("SyncTimeAndLocationToMount", "Snyc " + localTime.ToString() + " to the mount");
            // Date before time, as in the UTCDate setter.
            dataProc_Driver.SetDate(localTime.Month, localTime.Day, localTime.Year);
            dataProc_Driver.SetTime(localTime.Hour, localTime.Minute, localTime.Second);

            DateTime dtMountTime = GetMountTime();
            WriteToLog("SyncTimeAndLocationToMount", "Mount Time: " + dtMountTime.ToString());
            TimeSpan dt = dtMountTime - localTime;
            double sec = System.Math.Abs(dt.TotalSeconds);
            // A difference above 60 s is only logged.
            if (sec > 60)
            {
                WriteToLog("SyncTimeAndLocationToMount", "The difference of  time set to mount and time get from mount is: " + sec.ToString());
            }
            // Both replies have '#' removed before they are sent back with SetLatiLongi.
            string strLongi = dataProc_Driver.GetLongi();
            string strLati = dataProc_Driver.GetLati();
            strLongi = strLongi.Replace("#", "");
            strLati = strLati.Replace("#", "");
            WriteToLog("SyncTimeAndLocationToMount", "Sync " + strLongi + ", " + strLati + " to the mount");
            if (dataProc_Driver.SetLatiLongi(strLati, strLongi) == false)
            {
                WriteToLog("SyncTimeAndLocationToMount", "Failed to set " + strLongi + ", " + strLati);
            }
        }

        public static void EnableLogOutput(bool bEnable)
        {
            // Changes the logger at once and saves the choice, which the static constructor reads
            // on the next start.
            TL.Enabled = bEnable;
            userSettings_Driver.SaveLog = bEnable;
        }

        public static string GetLogFilePath()
        {
            return TL.LogFilePath;
        }

        public static void WriteToLog(string strToDo, string strLog)
        {
            // strLog is passed on as a composite format string with no arguments, so any brace in
            // it must be doubled as {{ or }}; a lone '{' makes string.Format throw
            // FormatException.
            LogMessage(strToDo, strLog);
        }

        /// <summary>
        /// Log helper function that takes formatted strings and arguments
        /// </summary>
        /// <param name="identifier"></param>
        /// <param name="format"></param>
        /// <param name="args"></param>
        private static void LogMessage(string identifier, string format, params object[] args)
        {
            // Formats with the invariant culture, so numeric arguments use '.' as the decimal
            // separator whatever the PC's locale.
            TL.LogMessage(identifier, string.Format(CultureInfo.InvariantCulture, format, args));
        }

        public static void IsSetupDialogShown(bool bIsShown)
        {
            Server.s_MainForm.IsSetupDialogShown(bIsShown);
        }

        /// <summary>
        /// Read once when the class is initialized; changing the culture later does not change the
        /// chosen language.
        /// </summary>
        static string m_strLang = CultureInfo.CurrentCulture.Name;
        public static bool m_bIsChinese = false;
        private static void InitTranslateText()
        {
            WriteToLog("InitTranslateText", "m_strLang: " + m_strLang);
            // Only the exact culture name zh-CN selects the Chinese texts; every other culture,
            // including zh-TW, gets English.
            if (m_strLang == "zh-CN")
            {
                // This flag also chooses the language of CustomPark's format-error messages.
                m_bIsChinese = true;
                // 将各个模块的可翻译变量设置为中文
                SharedResources.EquatorialMount = SharedResources.EquatorialMountCn;
                SharedResources.AltAzimuthMount = SharedResources.AltAzimuthMountCn;
                SharedResources.BtnConnectText = SharedResources.BtnConnectTextCn;
                SharedResources.BtnConnectingText = SharedResources.BtnConnectingTextCn;
                SharedResources.BtnDisconnectText = SharedResources.BtnDisconnectTextCn;
                SharedResources.lbCurrentFwVerText = SharedResources.lbCurrentFwVerCn;
                SharedResources.lbLastestFwVerText = SharedResources.lbLastestFwVerCn;
                SharedResources.BtnOpenFileText = SharedResources.BtnOpenFileCn;
                SharedResources.BtnOnlineUpdateText = SharedResources.BtnOnlineUpdateCn;
                SharedResources.FWUpdateDialogText = SharedResources.FWUpdateDialogTextCn;
                SharedResources.MountFwUpdateText = SharedResources.MountFwUpdateCn;
                SharedResources.HandleFwUpdateText = SharedResources.HandleFwUpdateCn;
                SharedResources.HandleWebFwUpdateText = SharedResources.HandleWebFwUpdateCn;
                SharedResources.FirmwareTypeText = SharedResources.FirmwareTypeCn;
                SharedResources.ConnectStatus = SharedResources.ConnectStatusCn;
                SharedResources.ShowAdvanced = SharedResources.ShowAdvancedCn;
                SharedResources.TrackRateText = SharedResources.TrackRateCn;
                SharedResources.SiderealRateText = SharedResources.SiderealRateCn;
                SharedResources.LunarRateText = SharedResources.LunarRateCn;
                SharedResources.SolarRateText = SharedResources.SolarRateCn;
                SharedResources.AccidentDisconnectDetectedText = SharedResources.AccidentDisconnectDetectedCn;
                SharedResources.FirmwareUpdateSuccessText = SharedResources.FirmwareUpdateSuccessCn;
                SharedResources.FirmwareUpdateFailText = SharedResources.FirmwareUpdateFailCn;
                SharedResources.FirmwareUpdateCancelText = SharedResources.FirmwareUpdateCancelCn;
                SharedResources.CloseFirmwareUpdateDialogText = SharedResources.CloseFirmwareUpdateDialogCn;
                SharedResources.SyncLocalTimeToMountText = SharedResources.SyncLocalTimeToMountCn;
                SharedResources.GetTrackingStatusText = SharedResources.GetTrackingStatusCn;
                SharedResources.PleaseSyncTimeAndLocationFirstText = SharedResources.PleaseSyncTimeAndLocationFirstCn;
                SharedResources.SyncToTargetText = SharedResources.SnycToTargetCn;
                SharedResources.SlewToCoordinatesText = SharedResources.SlewToCoordinatesCn;
                SharedResources.ErrorText = SharedResources.ErrorCn;

                SharedResources.ErrCodeSuccessText = SharedResources.ErrCodeSuccessCn;
                SharedResources.ErrCodeE1Text = SharedResources.ErrCodeE1Cn;
                SharedResources.ErrCodeE2Text = SharedResources.ErrCodeE2Cn;
                SharedResources.ErrCodeE3Text = SharedResources.ErrCodeE3Cn;
                SharedResources.ErrCodeE4Text = SharedResources.ErrCodeE4Cn;
                SharedResources.ErrCodeE5Text = SharedResources.ErrCodeE5Cn;
                SharedResources.ErrCodeE6Text = SharedResources.ErrCodeE6Cn;
                SharedResources.ErrCodeE7Text = SharedResources.ErrCodeE7Cn;
                SharedResources.ErrCodeE8Text = SharedResources.ErrCodeE8Cn;
                SharedResources.ErrCodeE9Text = SharedResources.ErrCodeE9Cn;
            }
            else
            {
                m_bIsChinese = false;
                // 将各个模块的可翻译变量设置为英文
                SharedResources.EquatorialMount = SharedResources.EquatorialMountEn;
                SharedResources.AltAzimuthMount = SharedResources.AltAzimuthMountEn;
                SharedResources.BtnConnectText = SharedResources.BtnConnectTextEn;
                SharedResources.BtnConnectingText = SharedResources.BtnConnectingTextEn;
                SharedResources.BtnDisconnectText = SharedResources.BtnDisconnectTextEn;
                SharedResources.BtnOpenFileText = SharedResources.BtnOpenFileEn;
                SharedResources.FWUpdateDialogText = SharedResources.FWUpdateDialogTextEn;
                SharedResources.MountFwUpdateText = SharedResources.MountFwUpdateEn;
                SharedResources.HandleFwUpdateText = SharedResources.HandleFwUpdateEn;
                SharedResources.HandleWebFwUpdateText = SharedResources.HandleWebFwUpdateEn;
                SharedResources.FirmwareTypeText = SharedResources.FirmwareTypeEn;
                SharedResources.ConnectStatus = SharedResources.ConnectStatusEn;
                SharedResources.ShowAdvanced = SharedResources.ShowAdvancedEn;
                SharedResources.TrackRateText = SharedResources.TrackRateEn;
                SharedResources.SiderealRateText = SharedResources.SiderealRateEn;
                SharedResources.LunarRateText = SharedResources.LunarRateEn;
                SharedResources.SolarRateText = SharedResources.SolarRateEn;
                SharedResources.AccidentDisconnectDetectedText = SharedResources.AccidentDisconnectDetectedEn;
                SharedResources.FirmwareUpdateSuccessText = SharedResources.FirmwareUpdateSuccessEn;
                SharedResources.FirmwareUpdateFailText = SharedResources.FirmwareUpdateFailEn;
                SharedResources.FirmwareUpdateCancelText = SharedResources.FirmwareUpdateCancelEn;
                SharedResources.CloseFirmwareUpdateDialogText = SharedResources.CloseFirmwareUpdateDialogEn;
                SharedResources.SyncLocalTimeToMountText = SharedResources.SyncLocalTimeToMountEn;
                SharedResources.GetTrackingStatusText = SharedResources.GetTrackingStatusEn;
                SharedResources.PleaseSyncTimeAndLocationFirstText = SharedResources.PleaseSyncTimeAndLocationFirstEn;
                SharedResources.SyncToTargetText = SharedResources.SnycToTargetEn;
                SharedResources.SlewToCoordinatesText = SharedResources.SlewToCoordinatesEn;
                SharedResources.ErrorText = SharedResources.ErrorEn;

                SharedResources.ErrCodeSuccessText = SharedResources.ErrCodeSuccessEn;
                SharedResources.ErrCodeE1Text = SharedResources.ErrCodeE1En;
                SharedResources.ErrCodeE2Text = SharedResources.ErrCodeE2En;
                SharedResources.ErrCodeE3Text = SharedResources.ErrCodeE3En;
                SharedResources.ErrCodeE4Text = SharedResources.ErrCodeE4En;
                SharedResources.ErrCodeE5Text = SharedResources.ErrCodeE5En;
                SharedResources.ErrCodeE6Text = SharedResources.ErrCodeE6En;
                SharedResources.ErrCodeE7Text = SharedResources.ErrCodeE7En;
                SharedResources.ErrCodeE8Text = SharedResources.ErrCodeE8En;
                SharedResources.ErrCodeE9Text = SharedResources.ErrCodeE9En;
            }
        }

        /// <summary>
        /// GetLastConnectionMode()返回true表示选中的是serial port  返回false表示选中的是Ethernet模式
        /// </summary>
        /// <returns></returns>
        public static bool GetLastConnectionMode()
        {
            return userSettings_Driver.IsUseSerialPort;
        }
        /// <summary>
        /// 存储连接方式
        /// </summary>
        /// <param name="IsUseSerialPort"></param>
        public static void SaveCurrConnectionMode(bool IsUseSerialPort)
        {
            userSettings_Driver.IsUseSerialPort = IsUseSerialPort;
        }

        public static string[] GetAvailablePorts()
        {
            return dataProc_Driver.GetAvailablePorts();
        }

        /// <summary>
        /// 获取上次保存的蓝牙设备信息
        /// </summary>
        /// <returns></returns>
        public static string GetLastBle()
        {
            return userSettings_Driver.BleMessage;
        }
        /// <summary>
        /// 存储当前蓝牙设备信息
        /// </summary>
        /// <param name="dev"></param>
        public static void SaveCurrBle(BleDeviceInfo dev)
        {
            string strDeviceName = dev.DeviceName;
            string strMac = dev.Mac;
            // The name and MAC are joined with no separator.
            userSettings_Driver.BleMessage = strDeviceName + strMac;

        }
        /// <summary>
        /// 获取上次是否链接成功
        /// </summary>
        /// <returns></returns>
        public static bool GetLastBleConnect()
        {
            return userSettings_Driver.getLastBleConnect;
        }
        public static void SaveCurrBleConnect(bool isBleConnect)
        {
            userSettings_Driver.getLastBleConnect = isBleConnect;
        }
        public static string GetLastComPort()
        {
            return userSettings_Driver.ComPort;
        }
        /// <summary>
        /// 存储端口号
        /// </summary>
        /// <param name="strComPort"></param>
        public static void SaveCurrComPort(string strComPort)
        {
            // Updates both the static field and the saved setting; the connect path reloads
            // comPort from the setting anyway.
            comPort = strComPort;
            userSettings_Driver.ComPort = strComPort;
        }
        public static string GetLastIpAddr()
        {
            return userSettings_Driver.IPAddr;
        }
        /// <summary>
        /// 存储IP地址
        /// </summary>
        /// <param name="strIpAddr"></param>
        public static void SaveCurrIpAddr(string strIpAddr)
        {
            userSettings_Driver.IPAddr = strIpAddr;
        }
        /// <summary>
        /// 保存置顶情况
        /// </summary>
        /// <param name="isTop"></param>
        public static void SaveTopMastState(bool isTop)
        {
            userSettings_Driver.getLastTopState = isTop;
        }
        /// <summary>
        /// 获取置顶情况
        /// </summary>
        /// <returns>true后台窗口置顶;false不置顶，返回setting设置的数据</returns>
        public static bool getLastTopMast()
        {
            return userSettings_Driver.getLastTopState;
        }

        public static void RefreshUI(UI_ACTIONS eUIActions, string strDoing)
        {
            // Every forwarded case calls the main form directly on the caller's thread, which may
            // be a background thread such as setParkBtn or CheckDateTimeThread.
            switch (eUIActions)
            {
                case UI_ACTIONS.CONNECTED:
                    Server.s_MainForm.RefreshUI(eUIActions, strDoing);
                    break;
                case UI_ACTIONS.FWVER:
                    Server.s_MainForm.RefreshUI(eUIActions, strDoing);
                    break;
                case UI_ACTIONS.STATUS:
                    Server.s_MainForm.RefreshUI(eUIActions, strDoing);
                    break;
                case UI_ACTIONS.TRACKING_STATUS:
                    Server.s_MainForm.RefreshUI(eUIActions, strDoing);
                    break;
                case UI_ACTIONS.ACCIDENT_DISCONNECTED:
                    // Stop reading mount status
                    s_telescopeHardwareThread.m_bIsConnectOn = false;
                    Server.s_MainForm.RefreshUI(eUIActions, strDoing);
                    // Start trying to reconnect
                    s_telescopeHardwareThread.StartToAutoReconnect();
                    break;
                case UI_ACTIONS.BLEADDRESS:
                    Server.s_MainForm.RefreshUI(eUIActions, strDoing);
                    break;

                case UI_ACTIONS.PARK:
                    Server.s_MainForm.RefreshUI(eUIActions, strDoing);
                    break;
                case UI_ACTIONS.PARKBTN:
                    Server.s_MainForm.RefreshUI(eUIActions, strDoing);
                    break;
                case UI_ACTIONS.PARKBTNTRUE:
                    Server.s_MainForm.RefreshUI(eUIActions, strDoing);
                    break;
                // These actions are accepted but not forwarded to the form.
                case UI_ACTIONS.COMPORT:
                case UI_ACTIONS.TOCONNECT:
                case UI_ACTIONS.MOUNTTYPE:
                case UI_ACTIONS.MOUNTSN:
                default:
                    break;
            }
        }

        public static void ShowErrInfo(string strToDo, DataProc.FirmwareErrCode errCode)
        {
            // Turns the code into text from the current language table before handing both strings
            // to the main form.
            string strErrTips = dataProc_Driver.GetFirmwareErrString(errCode);
            Server.s_MainForm.ShowErrInfo(strToDo, strErrTips);
        }

        public static void NoThirdPartyConnected()
        {
            // Forgets every client id, so Connected becomes false; the transport is not closed
            // here.
            connectStates.Clear();
        }

        public static void ServerClosing()
        {
            // If neve connected before, ASCOM platform will send SetupDialog close and exit right away.
            // If this close an exit should kill any subthreads.
            if (true == s_bIsConnectNeverSuccess && DRIVER_ACTIONS.CONNECT == s_DriverActions)
            {
                WriteToLog("ServerClosing", "Server started by Connect and never success, do not exit");
                return;
            }

            // A running firmware update keeps the process alive; the close request is only logged.
            if (true == s_bIsUpdatingFirmware)
            {
                WriteToLog("ServerClosing", "Upgrading firmware, do not exit");
                return;
            }

            // The shutdown runs on a separate thread, so this call returns at once.
            WaitForThreadFinish();
        }

        /// <summary>
        /// 尝试等待子线程完成工作后退出driver
        /// </summary>
        public static void WaitForThreadFinish()
        {
            WriteToLog("WaitForThreadFinish", "Start the wait thread");
            Thread timeThread = new Thread(new ThreadStart(WaitForThreadFinishThread));
            timeThread.Start();
        }
        private static void WaitForThreadFinishThread()
        {
            // Runs apart from the caller because each wait below blocks until a worker finishes.
            // Server.ExitIf is reached only after every wait has returned.
            WriteToLog("WaitForThreadFinishThread", "begin");

            // Stop to check and sync the time from local PC
            StopToSyncTimeAndLocationThread();

            // Stop the UI refresh process
            Server.s_MainForm.StopToFreshUI();

            // Notify the telescope info thread to prepare to exit
            s_telescopeHardwareThread.WillClose();
            // Stop reading status from firmware, closing the port
            s_telescopeHardwareThread.StopToFreshData();

            // Firmware info thread and auto-reconnect thread wait to be stopped if they have port open.
            Server.s_MainForm.WaitForThreadToFinish();

            // Wait for data fresh thread finish
            s_telescopeHardwareThread.WaitForFreshDataThreadFinish();

            // Stop to try auto-reconnection
            s_telescopeHardwareThread.StopToAutoReconnect();
            s_telescopeHardwareThread.WaitForAutoReconnectThreadFinish();

            WriteToLog("WaitForThreadFinishThread", "over");

            Server.ExitIf();
        }
    }
}
