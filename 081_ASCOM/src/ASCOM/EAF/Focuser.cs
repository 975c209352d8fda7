/*
 * Implements an ASCOM IFocuserV2 driver that passes each focuser call to the EAFdll SDK,
 * addressing the device by the ID held in EAFInfo. Connecting opens the ID saved in settings,
 * reads the device properties and may show a one-time firmware prompt. Every read of Connected,
 * and so every Link, IsConnected or CheckConnected call, probes the device position. If the device
 * is reported removed, the driver either disconnects at once or, with the Reconnect setting on,
 * closes the handle and starts a one-second timer that tries to reopen it. m_lock keeps the
 * Connected getter, the setter and the timer callback from running at the same time.
 */
using System;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Globalization;
using System.Collections;
using System.Windows.Forms;
using ASCOM;
using ASCOM.Utilities;
using ASCOM.DeviceInterface;
using AlvaRa.EAFSDK;
using System.Timers;

using ASCOM.EAF_MSGBOX;

namespace ASCOM.EAF
{
    //
    // Your driver's DeviceID is ASCOM.EAF.Focuser
    //
    // The Guid attribute sets the CLSID for ASCOM.EAF.Focuser
    // The ClassInterface/None attribute prevents an empty interface called
    // _EAF from being created and used as the [default] interface
    //
    [Guid("D9D6FCC2-ECE3-41e6-B15C-DC43627E94B9")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Focuser : IFocuserV2
    {
        /// <summary>
        /// ASCOM DeviceID (COM ProgID) for this driver.
        /// The DeviceID is used by ASCOM applications to load the driver at runtime.
        /// </summary>
        private static string driverID = "ASCOM.EAF.Focuser";
        /// <summary>
        /// Driver description that displays in the ASCOM Chooser.
        /// </summary>
        private static string driverDescription = "GARRINIX Focuser (1)";

        /// <summary>
        /// Connection state reported to clients; it stays true while a reconnect is pending, so a
        /// removal is only reported once the retries give up or Link is set false.
        /// </summary>
        private bool bConnected;
        //
        // Constructor - Must be public for COM registration!
        //

        string Lang = CultureInfo.CurrentCulture.Name.ToLower();

        /// <summary>
        /// Static, so every Focuser instance in the process logs through the one logger built by
        /// the first constructor.
        /// </summary>
        private static TraceLogger m_logger = null;    //全局日志记录对象

        /// <summary>
        /// Attempts made in the current retry cycle; reset to 0 when a cycle starts, succeeds or
        /// gives up.
        /// </summary>
        private int m_iReconnectCount;

        /// <summary>
        /// Its ID field addresses every SDK call; the ID comes from the EAFID setting on connect,
        /// after which GetProperty replaces the whole struct.
        /// </summary>
        EAFdll.EAF_INFO EAFInfo = new EAFdll.EAF_INFO();
        string dllVer = "";

        /// <summary>
        /// Fires once per second while a reconnect is pending. System.Timers.Timer raises Elapsed
        /// on a thread-pool thread, so timeout takes m_lock to run apart from calls from the client.
        /// </summary>
        private System.Timers.Timer m_timer;
        /// <summary>
        /// True when a detected removal may begin a new retry cycle; cleared once the timer starts,
        /// so repeated Connected reads during one outage do not restart the count, and set again
        /// after a successful open.
        /// </summary>
        private bool m_bCanStartReconnectTimer;
        /// <summary>
        /// False from the moment a removal closes the handle until a reopen succeeds; timeout reads
        /// it to tell success from a pending retry.
        /// </summary>
        private bool m_bMyConnection;
        private readonly object m_lock = new object();
        public Focuser()
        {
            // Ticks every 1000 ms until timeout or a disconnect stops it; only the Connected
            // getter starts it.
            m_timer = new System.Timers.Timer(1000);
            m_timer.Elapsed += new System.Timers.ElapsedEventHandler(timeout);
            m_timer.AutoReset = true;

            // Start in the "device present, retry allowed" state so the first detected removal
            // begins a cycle.
            m_bCanStartReconnectTimer = true;
            m_bMyConnection = true;

            //信息日志记录初始化
            if (m_logger == null)
            {
                //实例化记录对象,如果不指定存储目录，则存储于"文档"文件夹的Log子文件夹下
                m_logger = new TraceLogger("", "ASIEAF");
                m_logger.Enabled = true;  //启用记录信息
            }
        }

        /// <summary>
        /// Makes one reconnect attempt per tick, up to 5. Recovery resets the counter and stops the
        /// timer. If all 5 attempts fail, the sixth tick stops the timer, resets the counter and sets
        /// Link false, which clears bConnected and closes the device.
        /// </summary>
        private void timeout(object source, ElapsedEventArgs e)
        {
            // Timing example: a removal seen at t=0 gives retries with counts 1 to 5 on ticks at
            // about 1 to 5 s, and the disconnect on the tick at about 6 s.
            lock (m_lock)
            if (m_iReconnectCount < 5 && !m_bMyConnection)
            {
                m_iReconnectCount++;
                reconnect();
            }
            else
            {
                if (m_bMyConnection)
                {
                    m_iReconnectCount = 0;
                    m_timer.Stop();
                }
                else if (m_iReconnectCount >= 5)
                {
                    m_timer.Stop();
                    m_iReconnectCount = 0;
                    // Goes through the Connected setter, which takes m_lock again; C# lock is
                    // reentrant on the same thread, so this does not block.
                    Link = false;
                }

            }
        }

        #region ASCOM Registration

        /// <summary>
        /// Adds or removes the driver's entry, keyed by driverID, in the ASCOM Profile under the
        /// Focuser device type so the Chooser can list it.
        /// </summary>
        private static void RegUnregASCOM(bool bRegister)
        {
            using (Profile profile = new Profile())
            {
                profile.DeviceType = "Focuser";
                if (bRegister)
                {
                    profile.Register(driverID, driverDescription);
                }
                else
                {
                    profile.Unregister(driverID);
                }
            }
        }

        /// <summary>
        /// Run by COM registration of the assembly; the Type argument is not used.
        /// </summary>
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            RegUnregASCOM(true);
        }

        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            RegUnregASCOM(false);
        }

        #endregion

        //
        // PUBLIC COM INTERFACE IFocuserV2 IMPLEMENTATION
        //

        #region Common properties and methods.


        /// <summary>
        /// Displays the Setup Dialog form.
        /// If the user clicks the OK button to dismiss the form, then
        /// the new settings are saved, otherwise the old values are reloaded.
        /// THIS IS THE ONLY PLACE WHERE SHOWING USER INTERFACE IS ALLOWED!
        /// </summary>
        public void SetupDialog()
        {
            int iCount;
            // Works without a connection: attached devices are counted first, and the form is not
            // opened when there are none.
            iCount = EAFdll.GetNum();
            if (iCount <= 0)
            {
                if (Lang == "zh-cn")
                {
                    MessageBox.Show("没有检测到EAF", "错误",
                        MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
                else
                {
                    MessageBox.Show("No EAF detected", "error",
                       MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
            }

            // When connected, an IsMoving call serves as a probe; any error code is taken to mean
            // the selected device was unplugged.
            if (this.Connected)
            {
                bool isMoving, isHandControl;
                EAFdll.EAF_ERROR_CODE ret = EAFdll.IsMoving(EAFInfo.ID, out isMoving, out isHandControl);
                
                if (ret != EAFdll.EAF_ERROR_CODE.EAF_ERROR_SUCCESS)
                {
                    //EAF拔掉云台
                    if (Lang == "zh-cn")
                    {
                        MessageBox.Show("此EAF不存在", "错误",
                           MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        return;
                    }
                    else
                    {
                        MessageBox.Show("This EAF is removed", "error",
                          MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        return;
                    }
                }
            }

            
            if (dllVer == "")
            {
                System.Reflection.Assembly assembly = System.Reflection.Assembly.GetExecutingAssembly();
                FileVersionInfo fileVersionInfo = FileVersionInfo.GetVersionInfo(assembly.Location);
                dllVer = string.Format("V{0}",fileVersionInfo.FileVersion);
            }

            using (SetupDialogForm F = new SetupDialogForm(EAFInfo, iCount, !Connected, dllVer))
            {
                var result = F.ShowDialog();
                // Settings edited in the form are saved only on OK; any other result reloads the
                // stored values.
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    Properties.Settings.Default.Save();
                }
                else
                {
                    Properties.Settings.Default.Reload();
                }
            }
        }

        /// <summary>
        /// No custom actions are offered.
        /// </summary>
        public ArrayList SupportedActions
        {
            get
            {
                return new ArrayList();
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            throw new ASCOM.MethodNotImplementedException("Action");
        }

        /// <summary>
        /// Throws NotConnectedException when disconnected, otherwise MethodNotImplementedException
        /// from CommandString.
        /// </summary>
        public void CommandBlind(string command, bool raw)
        {
            this.CheckConnected("CommandBlind");
            CommandString(command, raw);
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            this.CheckConnected("CommandBool");
            string ret = CommandString(command, raw);
            throw new ASCOM.MethodNotImplementedException("CommandBool");

        }

        public string CommandString(string command, bool raw)
        {
            this.CheckConnected("CommandString");
            throw new MethodNotImplementedException("CommandString");
        }

        public void Dispose()
        {
        }

        /// <summary>
        /// A position read serves as the liveness probe; only EAF_ERROR_REMOVED counts as lost, so
        /// any other code reports the device present.
        /// </summary>
        private bool checkConncetion()
        {
            int CurPos;
            EAFdll.EAF_ERROR_CODE ret = EAFdll.GetPostion(EAFInfo.ID, out CurPos);
            if (ret == EAFdll.EAF_ERROR_CODE.EAF_ERROR_REMOVED){
                return false;
            }
            return true;
        }

        /// <summary>
        /// Called from timeout under m_lock. Returns at once once the client has disconnected; a
        /// failed open leaves the flags as they are so the next tick retries, and a successful one
        /// repeats the setter's post-open steps and re-arms retry cycles.
        /// </summary>
        private void reconnect()
        {
            if (!bConnected)
                return;
            EAFdll.EAF_ERROR_CODE err = EAFdll.Open(EAFInfo.ID);
            if (err != 0)
            {
                return;
            }
            else
            {
                m_bMyConnection = true;
                bConnected = true;
                EAFdll.GetProperty(EAFInfo.ID, out EAFInfo);
                CheckFirmwareVer();
                m_bCanStartReconnectTimer = true;

            }
        }
        public bool Connected
        {
            get
            {
                // With Reconnect on, a removal closes the handle and starts the timer once per
                // outage, while the getter still returns true; with it off, a removal disconnects
                // at once through Link.
                lock (m_lock)
                if (Properties.Settings.Default.Reconnect)
                {
                    if (!checkConncetion())
                    {
                        if (m_bCanStartReconnectTimer)
                        {
                            m_bMyConnection = false;
                            // The handle is closed so that each retry in reconnect calls Open on a
                            // closed device.
                            EAFdll.Close(EAFInfo.ID);
                            m_iReconnectCount = 0;
                            m_timer.Start();
                            m_bCanStartReconnectTimer = false;
                        }
                    }
                }
                else
                {
                    if (!checkConncetion())
                    {
                        this.Link = false;
                    }
                }
                return bConnected;
            }
            set
            {
                lock (m_lock)
                if (value)
                {
                    // At least one device must be attached; the device opened is the one named by
                    // the saved EAFID setting (default 0).
                    int eafCount = EAFdll.GetNum();
                    if (eafCount > 0)
                    {
                        EAFInfo.ID = Properties.Settings.Default.EAFID;
                        // Any non-zero error code counts as failure.
                        EAFdll.EAF_ERROR_CODE err = EAFdll.Open(EAFInfo.ID);
                        if (err != 0)
                        {
                            bConnected = false;

                            throw new ASCOM.DriverException("Communication Failure", 0);
                        }
                        else
                        {
                            bConnected = true;

                            // GetProperty overwrites all of EAFInfo, and CheckFirmwareVer may show
                            // a modal prompt before the connect call returns.
                            EAFdll.GetProperty(EAFInfo.ID, out EAFInfo);
                            CheckFirmwareVer();
                            // Both flags are reset so a later removal starts a fresh retry cycle.
                            m_bMyConnection = true;
                            m_bCanStartReconnectTimer = true;
                        }
                    }
                    else
                    {
                        bConnected = false;
                        throw new ASCOM.DriverException("No EAF Connection", 0);
                    }
                }
                else
                {
                    bConnected = false;
                    // Stopping the timer here ends any pending retries; reconnect would also
                    // return early now that bConnected is false.
                    m_timer.Stop();
                    EAFdll.Close(EAFInfo.ID);
                }
            }
        }

        public string Description
        {
            get
            {
                return driverDescription;
            }
        }

        public string DriverInfo
        {
            get
            {
                return "GARRINIX Focuser ASCOM Driver";
            }
        }

        public string DriverVersion
        {
            get
            {
                
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverInfo = String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                return driverInfo;
            }
        }

        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                // 2 matches the IFocuserV2 interface this class implements.
                return 2;
            }
        }


        /// <summary>
        /// Link and IsConnected both go through Connected, so they share its probe and reconnect
        /// side effects.
        /// </summary>
        public bool Link
        {
            set
            {
                this.Connected = value;
            }
            get
            {
                return this.Connected; // Direct function to the connected method, the Link method is just here for backwards compatibility
            }
        }

        private bool IsConnected
        {
            get
            {
                return this.Connected;
            }
        }
       
        /// <summary>
        /// Since this reads Connected, each guarded member also probes the device and may start a
        /// retry cycle.
        /// </summary>
        private void CheckConnected(string message)
        {
            if (!this.IsConnected)
            {
                throw new ASCOM.NotConnectedException(message);
            }
        }

        /// <summary>
        /// Prompts on each connect unless the user opted out; DonotAskAgain is a string setting
        /// compared with "true".
        /// </summary>
        void CheckFirmwareVer()
        {
            string donotAskAgain = Properties.Settings.Default.DonotAskAgain;
            if (donotAskAgain == "true")
                return;

            byte major, minor, build;
            EAFdll.GetFWVer(EAFInfo.ID, out major, out minor, out build); ;
            writeLog("firmwareVersion : " + major + " "+ minor + " "+build);
            // The comparison is component-wise: 3.1.7 prompts, while 3.1.8 and 3.2.0 do not.
            if (new Version(major, minor, build) < new Version(3, 1, 8))
            {
                TipsMsgBox msgtips = new TipsMsgBox();
                msgtips.ShowDialog();
                // The form gives "false" unless its don't-remind button was pressed; the value is
                // saved either way.
                Properties.Settings.Default.DonotAskAgain = msgtips.DonotAskAgain;
                Properties.Settings.Default.Save();
            }
        }


        private void writeLog(string strLog)
        {
            // Each entry is tagged with the driver description as its identifier.
            m_logger.LogMessage(driverDescription + ":", strLog);
        }
        #endregion


        #region IFocuser Implementation


        public string Name
        {
            get
            {
                return "GARRINIX Focuser";
            }
        }
        public void Halt()
        {
            this.CheckConnected("");
            EAFdll.Stop(EAFInfo.ID);
        }


        /// <summary>
        /// Negative targets return without moving or throwing; other targets go straight to the
        /// SDK, and any code other than success throws DriverException.
        /// </summary>
        public void Move(int Position)
        {
            if (Position < 0)
                return;
            CheckConnected("");
            EAFdll.EAF_ERROR_CODE ret;
            ret = EAFdll.Move(EAFInfo.ID, Position);
            if (ret != EAFdll.EAF_ERROR_CODE.EAF_ERROR_SUCCESS)
            {
                throw new ASCOM.DriverException("Move Failure", 0);
            }
        }

        public bool Absolute
        {
            get
            {
                return true; // This is an absolute focuser
            }
        }

        public bool IsMoving
        {
            get
            {
                this.CheckConnected("");
                bool bMoving;
                bool bHandControl;
                // The hand-control flag is read but not used; only the moving flag is returned.
                EAFdll.EAF_ERROR_CODE ret = EAFdll.IsMoving(EAFInfo.ID, out bMoving, out bHandControl);
                if (ret != EAFdll.EAF_ERROR_CODE.EAF_ERROR_SUCCESS)
                {
                    throw new ASCOM.DriverException("IsMoving Failure", 0);
                }
                return bMoving;
            }
        }

        /// <summary>
        /// Equal to MaxStep, so one Move may cover the full travel.
        /// </summary>
        public int MaxIncrement
        {
            get
            {
                return this.MaxStep;
            }
        }

        public int MaxStep
        {
            get
            {
                // The limit is queried from the device on every read.
                this.CheckConnected("");
                int maxStep;
                EAFdll.GetMaxStep(EAFInfo.ID, out maxStep);
                return maxStep;
            }
        }

        public int Position
        {
            get
            {
                this.CheckConnected("");
                int curPos;
                EAFdll.GetPostion(EAFInfo.ID, out curPos);
                // The absolute value is reported: an SDK position of -120 reads as 120.
                return Math.Abs(curPos);
            }
        }

        public double StepSize
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("StepSize", false);
            }
        }

        public bool TempComp
        {
            get
            {
                return false;
            }
            set
            {
                throw new ASCOM.PropertyNotImplementedException("TempComp", false);
            }
        }

        public bool TempCompAvailable
        {
            get
            {
                return false; // Temperature compensation is not available in this driver
            }
        }

        /// <summary>
        /// Read without a connection check; the SDK's float reading is returned as a double.
        /// </summary>
        public double Temperature
        {
            get
            {
                float fTemp = -273;
                EAFdll.EAFGetTemp(EAFInfo.ID, out fTemp);
                return fTemp;
            }
        }
        #endregion

    }

}
