using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;
using System;
using System.Collections;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Diagnostics;
using System.Windows.Forms;

namespace ASCOM.MelleLix
{
    //
    // Your driver's DeviceID is ASCOM.MelleLix.Focuser
    //
    // The Guid attribute sets the CLSID for ASCOM.MelleLix.Focuser
    // The ClassInterface/None addribute prevents an empty interface called
    // _Focuser from being created and used as the [default] interface
    //

    [Guid("50ecf386-5136-43f8-be88-e52ad0c34755")]// This is the CLSID for our driver
    [ClassInterface(ClassInterfaceType.None)]
    public class Focuser : IFocuserV2
    {
        internal static string driverID = "ASCOM.MelleLix.Focuser";
        private static string driverDescription = "ASCOM for Hercules Focuser";

        internal static string comPortProfileName = "COM Port";
        internal static string comPortDefault = "COM1";
        internal static string traceStateProfileName = "Trace Level";
        internal static string traceStateDefault = "false";
        internal static string motorreverseStateProfileName = "Motor Reverse";
        internal static string motorreverseStateDefault = "false";
        internal static string roboproStateProfileName = "Robo Pro";
        internal static string roboproStateDefault = "false";
        internal static string motorhangupStateProfileName = "Motor Hangup";
        internal static string motorhangupStateDefault = "false";

        public static double currTemp = 0;

        internal static string maxStepDefault = "65535";
        internal static string maxStepProfileName = "Max Step";
        internal static string positionDefault = "32000";
        internal static string positionProfileName = "Last Position";

        public static bool NightMode = false;
        public static bool endstring = false;
        public static bool myTempComp = false;
		public static int mymotorspeed = 4;
		public static string mymotorspeedDefault = "4";
        public static string mymotorspeedProfileName = "mymotorspped";
		public static int mymotordivi = 128;
		public static string mymotordiviDefault = "128";
        public static string mymotordiviProfileName = "mymotordivi";
		public static int mybackin = 0;
		public static string mybackinDefault = "0";
		public static string mybackinProfileName = "mybackin";
		public static int mybackout = 0;
		public static string mybackoutDefault = "0";
		public static string mybackoutProfileName = "mybackout";
        internal static string backinStateProfileName = "backin state";
        internal static string backinStateDefault = "false";
        internal static string backoutStateProfileName = "backout state";
        internal static string backoutStateDefault = "false";
        internal static string languagechnProfileName = "language CHN";
        internal static string languagechnDefault = "true";

        //support hercules sync command protection; similar to mutex, but not mutex
        internal static bool commLock = false;
        internal static string HomepositionDefault = "30000";
        internal static string HomepositionProfileName = "Home Position";

        internal static string comPort; // mirrors USB setting
        internal static bool traceState; // occurs in ReadProfile
        public static bool motorreverseState;
        public static bool motorhangupState;
        internal static bool roboproState;
        public static Serial serialPort;
        public static string firmwareVer;		// firmware version hercules
        public static int absolutePos;			// last known position of focuser
        internal static int maxStep;				// 
        public static string backlashin;				// 
        public static string backlashout;				// 
        public static string tempadjust;				// 
        internal static bool haltstop;

        public static bool backinState;
        public static bool backoutState;

        public static bool languagechn;

        private static DIR dir;

        private readonly Focuser myFoc;

        internal static Thread commThread;
        internal static Thread tempThread;
        internal static bool movingMutex;
        internal static int receivedPos;
        public static int targetPos;

        public static string Homeposition;

        public System.Globalization.CultureInfo thisCulture;
        public System.Globalization.CultureInfo thisICCulture;
        public static System.Globalization.CultureInfo newCulture;
        public static System.Globalization.CultureInfo newICCulture;

        //
        // Next call time, this is the absolute time after which we can poll the hardware
        //
        public DateTime TempCompNextCall;
        public DateTime TempCompAvailableNextCall;
        public DateTime TemperatureNextCall;
        public DateTime PositionNextCall;
        public DateTime MaxStepsNextCall;
        public DateTime MaxIncrementNextCall;
        public DateTime IsMovingNextCall;
        public DateTime StepSizeNextCall;

        //
        // What is the Delay between async polls?
        // I've got it set to 100 mSecs in this instance but
        // should be set dependent on properties of the device.
        // For example, Temp may only be updated every 2 secs,
        //  so we can set the delay to a higher value
        //
        public TimeSpan Delay_Between_IsMoving_Calls = TimeSpan.FromMilliseconds(100);
        public TimeSpan Delay_Between_Temperature_Calls = TimeSpan.FromSeconds(5.0);
        public TimeSpan Delay_Between_Position_Calls = TimeSpan.FromSeconds(1.0);
        public TimeSpan Delay_Between_Calls = TimeSpan.FromSeconds(1.0);

        /// <summary>
        /// Unnamed and created per instance, so it orders only calls made through this object,
        /// while serialPort is static and shared by all instances.
        /// </summary>
        public Mutex Sermutex = new Mutex(); //to synchronize serial port calls... similar to Lock but for multiple uses

        private int ismoving = 0;
        /// <summary>
        /// Field initialisers run before the constructor body, so this copies absolutePos as it
        /// stood before this instance's ReadProfile call: 0 for the first instance, otherwise the
        /// value left by an earlier one.
        /// </summary>
        private int focuserSteps = absolutePos;
        private int destfocuserPosition;

        public bool TempCompEnabled = false;

        private bool connectedState; // Private variable to hold the connected state
        private Util utilities; // Private variable to hold an ASCOM Utilities object
        private AstroUtils astroUtilities; // Private variable to hold an ASCOM AstroUtilities object to provide the Range method
        internal static TraceLogger tl; // Private variable to hold the trace logger object (creates a diagnostic log file with information that you specify)
        private static int instances; // Instances sharing tl: the first creates it, the last disposes it
        /// <summary>
        /// Starts at 0 and changes only in the Position getter, so it reads 0 until the first poll.
        /// </summary>
        private int focuserPosition; // Private variable to hold the focuser position

        private readonly ArrayList supportedActions = new ArrayList();

        //
        // Constructor - Must be public for COM registration!
        //
        public Focuser()
        {
            // The logger must exist before ReadProfile runs, but it can only be enabled afterwards
            // because traceState comes from the profile.
            if (instances++ == 0)
                tl = new TraceLogger("", "MelleLix");
            ReadProfile(); // Read device configuration from the ASCOM Profile store
            tl.Enabled = traceState;
            tl.LogMessage("Focuser", "Starting initialisation");

            connectedState = false; // Initialise connected to false
            utilities = new Util(); // Initialise util object
            astroUtilities = new AstroUtils(); // Initialise astro utilities object
            serialPort = null;
            dir = DIR.OUT;

            // The thread's current cultures are saved in thisCulture and thisICCulture before
            // newCulture and newICCulture are replaced with en-US.
            newCulture = this.thisCulture = System.Globalization.CultureInfo.CurrentCulture;   //store the current culture of this thread
            newICCulture = this.thisICCulture = System.Globalization.CultureInfo.CurrentUICulture;
            newCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US"); //create an invariant culture info to use
            newICCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
            tl.LogMessage("Focuser", "Completed initialisation");
        }

        //
        // PUBLIC COM INTERFACE IFocuser IMPLEMENTATION
        //

        #region Common properties and methods.

        public void SetupDialog()
        {
            // This is only a warning: the dialog still opens, and settings saved on OK apply at
            // the next connect.
            if (IsConnected)
                System.Windows.Forms.MessageBox.Show("Already connected, just press OK");

            using (SetupDialogForm F = new SetupDialogForm())
            {
                var result = F.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    WriteProfile(); // Persist device configuration values to the ASCOM Profile store
                }
            }
        }

        public ArrayList SupportedActions
        {
            get
            {
                tl.LogMessage("SupportedActions Get", "Returning empty arraylist");
                // Always empty, consistent with Action throwing for every name.
                return new ArrayList();
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            LogMessage("", "Action {0}, parameters {1} not implemented", actionName, actionParameters);
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        public void CommandBlind(string command, bool raw)
        {
            CheckConnected("CommandBlind");
            // Call CommandString and return as soon as it finishes
            this.CommandString(command, raw);
        }

        public bool CommandBool(string command, bool raw)
        {
            CheckConnected("CommandBool");
            string ret = CommandString(command, raw);
            return (ret == "OK");
        }

        public string CommandString(string command, bool raw)
        {
            string strgot = "888888888";
            CheckConnected("CommandString");
            serialPort.ClearBuffers();
            // it's a good idea to put all the low level communication with the device here,
            // then all communication calls this function

            string testchr = command.Substring(0, 2);
            serialPort.Transmit(command);
            // Fixed 400 ms wait before reading, so every command costs at least this long, and
            // callers hold Sermutex for all of it.
            System.Threading.Thread.Sleep(400);
            // Move commands start with ":G" and have no reply read here; every other command waits
            // for one.
            if (testchr != ":G")
            {
                strgot = serialPort.Receive();
            }
            // Replies are cut from index 2 for six characters, so ":P001234#" gives "001234". For
            // ":G" commands nothing is read and the default yields "888888". A reply shorter than
            // eight characters makes Substring throw ArgumentOutOfRangeException.
            return strgot.Substring(2, 6);
        }

        public void Dispose()
        {
            // Clean up the tracelogger and util objects; tl is static, so only the last instance ends it
            if (--instances == 0)
            {
                tl.Enabled = false;
                tl.Dispose();
                tl = null;
            }
            utilities.Dispose();
            utilities = null;
            astroUtilities.Dispose();
            astroUtilities = null;
        }

        public bool Connected
        {
            get
            {
                LogMessage("Connected", "Get {0}", IsConnected);
                return IsConnected;
            }
            set
            {
                // Setting the current state again is a no-op, so a repeated connect neither
                // reopens the port nor reruns InitParameter.
                if (value == IsConnected)
                    return;

                if (value)
                {
                    if (string.IsNullOrEmpty(comPort))
                        throw new NotConnectedException("no COM port selected");

                    tl.LogMessage("Connected Set", "Connecting to port " + comPort);

                    try
                    {
                        serialPort = new Serial();
                        serialPort.PortName = comPort;
                        serialPort.Speed = SerialSpeed.ps9600;//for hercules 1.3 ==> 9600, for hercules pro ==> 19200
                        serialPort.Parity = SerialParity.None;
                        serialPort.DataBits = 8;
                        serialPort.StopBits = SerialStopBits.One;
                        // Port name, speed, framing and timeout are applied only here, so changed
                        // settings take effect on the next connect.
                        serialPort.ReceiveTimeoutMs = 800;

                        serialPort.Connected = true;
                        serialPort.ClearBuffers();

                        InitParameter();
                    }
                    catch (Exception ex)
                    {
                        // Failures while opening the port and failures inside InitParameter both
                        // surface as NotConnectedException, with the original as the inner
                        // exception.
                        throw new NotConnectedException("serial port connection error", ex);
                    }
                }
                else
                {
                    tl.LogMessage("Connected Set", "Disconnecting from port " + comPort);
                    if (IsConnected)
                    {
                        // The serialPort object is kept; IsConnected becomes false because it
                        // checks serialPort.Connected.
                        serialPort.Connected = false;
                    }
                }
            }
        }

        public string Description
        {
            get
            {
                // this pattern seems to be needed to allow a public property to return a private field
                tl.LogMessage("Description Get", driverDescription);
                return "MelleLix Focuser";
            }
        }

        public string DriverInfo
        {
            get
            {
                System.Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverInfo = "Information about the driver itself. Version: " + String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                tl.LogMessage("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                System.Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverVersion = String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                tl.LogMessage("DriverVersion Get", driverVersion);
                return driverVersion;
            }
        }

        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                LogMessage("InterfaceVersion Get", "2");
                // 2 is the interface version of IFocuserV2, which this class implements.
                return Convert.ToInt16("2");
            }
        }

        public string Name
        {
            get
            {
                string name = "Short driver name - please customise";
                tl.LogMessage("Name Get", name);
                return name;
            }
        }

        public void PauseForTime(int myseconds, int mymseconds)
        {
            DateTime Now = System.DateTime.Now;
            TimeSpan ts = new System.TimeSpan(0, 0, 0, myseconds, mymseconds);
            DateTime exit = Now.Add(ts);
            // Busy-waits while pumping the Windows message queue; the loop body runs at least once
            // and follows the wall clock, so a clock change alters the wait.
            while (exit >= Now)
            {
                Application.DoEvents();
                Now = System.DateTime.Now;
            };
        }
        private void WaitForFocuser()
        {
            // 2 s plus 500 ms, a 2.5 s pause.
            PauseForTime(2, 500);
        }

        #endregion Common properties and methods.

        #region IFocuser Implementation

        public bool Absolute
        {
            get
            {
                tl.LogMessage("Absolute Get", true.ToString());
                return true; // This is an absolute focuser
            }
        }

        public void Halt()
        {
            tl.LogMessage("Halt", "Not implemented");

            Sermutex.WaitOne();
            // Sent under Sermutex so it cannot interleave with a poll already running on this
            // instance.
            try
            {
                CommandString(":Q000000#", true);
            }
            finally
            {
                Sermutex.ReleaseMutex();
            }
        }

        public bool IsMoving
        {
            get
            {

                DateTime Now = System.DateTime.Now;
                tl.LogMessage("IsMoving Get", "Check for time of last call");
                // The device is polled at most once per Delay_Between_IsMoving_Calls (100 ms);
                // between polls the cached ismoving is returned, so the answer can lag the motor
                // by that much.
                if (Now >= IsMovingNextCall)
                {
                    //
                    // Time to poll the device again for it's real IsMoving state
                    //
                    tl.LogMessage("IsMoving Get", "Times up - query controller for status");
                    tl.LogMessage("IsMoving Get", "Waiting on Mutex");
                    Sermutex.WaitOne();
                    IsMovingNextCall = Now + Delay_Between_IsMoving_Calls;
                    string rtmp;
                    try
                    {
                        rtmp = CommandString(":W000000#", true);
                    }
                    finally
                    {
                        Sermutex.ReleaseMutex();
                    }
                    tl.LogMessage("IsMoving Get", "Mutex released");

                    //
                    // Fill a local variable with the return so we can decode it
                    //
                    ismoving = 0;
                    try
                    {
                        // Any nonzero reply means moving; an unparsable reply is treated as
                        // stopped.
                        ismoving = Convert.ToInt32(rtmp);
						tl.LogMessage("Connect", "Ismoving = " + ismoving.ToString());
					}
					catch (Exception)
                    {
                        tl.LogMessage("Connect", "Ismoving unknown exception error. Set to 0");
                        ismoving = 0;
                    }
                    finally
                    {
                        tl.LogMessage("Connect", "Ismoving: Finally: ");
                    }
                }
                else
                {
                    //
                    // Nothing to do, it's not yet time to poll again.
                    // So return previous values we got back from before
                    //
                    tl.LogMessage("IsMoving Get", "Returning isMoving current cached copy : " + ismoving);
                }

                return (ismoving != 0);
            }
        }

        public bool Link
        {
            get
            {
                tl.LogMessage("Link Get", this.Connected.ToString());
                return this.Connected; // Direct function to the connected method, the Link method is just here for backwards compatibility
            }
            set
            {
                tl.LogMessage("Link Set", value.ToString());
                this.Connected = value; // Direct function to the connected method, the Link method is just here for backwards compatibility
            }
        }

        public int MaxIncrement
        {
            get
            {
                tl.LogMessage("MaxIncrement Get", focuserSteps.ToString());	//Should be same as MaxStep
                return maxStep; // Maximum change in one move
            }
        }

        public int MaxStep
        {
            get
            {
                tl.LogMessage("MaxStep Get", focuserSteps.ToString());
                return maxStep; // Maximum extent of the focuser
            }
        }

        public void Move(int Position)
        {
            DateTime Now = System.DateTime.Now;

            // TempCompEnabled is a public field; the TempComp setter throws and never changes it.
            if (TempCompEnabled)
            {
                tl.LogMessage("Move", "Disabled because temperature tracking is enabled");
                throw new ASCOM.InvalidOperationException("Focuser is in temperature tracking mode. Moves not permitted.");
            }

            // Out-of-range requests are clamped rather than rejected: -5 moves to 0, and maxStep +
            // 10 moves to maxStep.
            tl.LogMessage("Move", "Destination Position=" + Position.ToString());

            // Check for going past end/start and stop if so
            if (Position < 0)
                Position = 0; //set to 0 if it has been negative
            else if (Position > maxStep)
                Position = maxStep; // stop at max

            string strTemp;
            strTemp = "Destination Position (Checked)= " + Position.ToString();
            tl.LogMessage("Move", strTemp);

            strTemp = "Current focuserPosition = " + focuserPosition;
            tl.LogMessage("Move", strTemp);

            strTemp = "Maxsteps = " + maxStep.ToString();
            tl.LogMessage("Move", strTemp);

            destfocuserPosition = Position;
            strTemp = "destfocuserPosition = " + destfocuserPosition.ToString();
            tl.LogMessage("Move", strTemp);

            string newPosFormatted;
            // Zero-padded to six digits: 1234 becomes ":G001234#". The clamp above keeps this
            // within six digits as long as maxStep stays below 1000000.
            newPosFormatted = String.Format("{0:000000}", destfocuserPosition);
            //   Create string to hold the destination position
            string strcmd = ":G" + newPosFormatted + "#";

            tl.LogMessage("Move", destfocuserPosition.ToString());

            // HERE WE MOVE THE FOCUSER!!

            Sermutex.WaitOne();
            try
            {
                CommandString(strcmd, true);
            }
            finally
            {
                Sermutex.ReleaseMutex();
            }

            //
            // Reset the IsMoving cache time stamp so IsMoving polling will start
            //
            tl.LogMessage("Move", "Force an isMoving call by resetting time stamp");
            // Puts the next poll time in the past so the first IsMoving after a move queries the
            // device instead of returning a cached "not moving".
            IsMovingNextCall = Now - Delay_Between_IsMoving_Calls;
        }

        public int Position
        {
            get
            {
                DateTime Now = System.DateTime.Now;
                tl.LogMessage("Position Get", "calling");

                tl.LogMessage("Position Get", "Check for time of last call");
                // Throttled to one query per Delay_Between_Position_Calls (1 s); meanwhile the
                // cached focuserPosition is returned.
                if (Now >= PositionNextCall)
                {
                    //
                    // Time to poll the device again for it's real Position
                    //
                    // NB we work with the returned value from the device below to avoid setting
                    // our current position to an invalid value if the returned response is bad
                    //
                    int rpos = focuserPosition; //if problems in converting, use the same position
                    tl.LogMessage("Position Get", "Times up - query controller for status");
                    tl.LogMessage("Position Get", "Waiting on Mutex");
                    Sermutex.WaitOne();
                    PositionNextCall = Now + Delay_Between_Position_Calls;
                    string respos;
                    try
                    {
                        respos = CommandString(":S000000#", true); //update the hercules and read actual position
                    }
                    finally
                    {
                        Sermutex.ReleaseMutex();
                    }
                    tl.LogMessage("Position Get", "Mutex released");

                    try
                    {
                        tl.LogMessage("Position Get", "Raw returned value = " + respos);
                        // A reply of "001234" parses to 1234. On FormatException the previous
                        // position is kept.
                        rpos = Convert.ToInt32(respos, 10);
						tl.LogMessage("Position Get", "Parsed value = " + rpos);
					}
					catch (System.FormatException)
                    {
                        tl.LogMessage("Position Get", "ERROR-Unable to convert " + respos + "from controller and assign to position");
                        tl.LogMessage("Position Get", "Setting position to cached value: " + rpos.ToString());
                        rpos = focuserPosition;     // Maintain same position
                    }
                    finally
                    {
                        tl.LogMessage("Position Get", "Value is " + rpos);
                    }
                    focuserPosition = rpos; 	// Everything is good, assign new position
                }
                else
                {
                    //
                    // Nothing to do, it's not yet time to poll again.
                    // So return previous values we got back from before
                    //
                    tl.LogMessage("Position Get", "Returning position cached copy: " + focuserPosition);
                }

                return focuserPosition;
            }
        }

        public double StepSize
        {
            get
            {
				tl.LogMessage("StepSize Get", "Not implemented");
				return 2;
			}
        }

        public bool TempComp
        {
            get
            {
                tl.LogMessage("TempComp Get", false.ToString());
                return false;
            }
            set
            {
                tl.LogMessage("TempComp Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("TempComp", false);
            }
        }

        public bool TempCompAvailable
        {
            get
            {
                tl.LogMessage("TempCompAvailable Get", false.ToString());
                return false; // Temperature compensation is not available in this driver
            }
        }

        public double Temperature
        {
            get
            {
                tl.LogMessage("Temperature Get", "Not implemented");
                // Returns the cached reading from the last GetTemp call; this getter sends nothing
                // to the device.
                return currTemp; // read temperature and return it
            }
        }
        #endregion Focuser Implementation

        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development

        #region ASCOM Registration
        //
        // Register or unregister driver for ASCOM. This is harmless if already
        // registered or unregistered.
        //
        /// <summary>
        /// Register or unregister the driver with the ASCOM Platform.
        /// This is harmless if the driver is already registered/unregistered.
        /// </summary>
        /// <param name="bRegister">If <c>true</c>, registers the driver, otherwise unregisters it.</param>
        private static void RegUnregASCOM(bool bRegister)
        {
            using (var P = new Profile())
            {
                P.DeviceType = "Focuser";
                if (bRegister)
                {
                    P.Register(driverID, driverDescription);
                }
                else
                {
                    P.Unregister(driverID);
                }
            }
        }

        /// <summary>
        /// Runs during COM registration, so the driver is also entered in the ASCOM Profile under
        /// driverID.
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

        /// <summary>
        /// Returns true if there is a valid connection to the driver hardware
        /// </summary>
        private bool IsConnected
        {
            get
            {
                // serialPort is static, so this reflects the port shared by every instance.
                return (serialPort != null) && (serialPort.Connected);
            }
        }

        /// <summary>
        /// Use this function to throw an exception if we aren't connected to the hardware
        /// </summary>
        /// <param name="message"></param>
        private void CheckConnected(string message)
        {
            if (!IsConnected)
            {
                throw new ASCOM.NotConnectedException(message);
            }
        }

        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        public static void ReadProfile()
        {
            using (Profile Profile = new Profile { DeviceType = "Focuser" })
            {
                // Convert.ToBoolean accepts the "True" and "False" written by WriteProfile,
                // ignoring case; a malformed stored value throws from the constructor.
                traceState = Convert.ToBoolean(Profile.GetValue(driverID, traceStateProfileName, string.Empty, traceStateDefault));
                roboproState = Convert.ToBoolean(Profile.GetValue(driverID, roboproStateProfileName, string.Empty, roboproStateDefault));
                comPort = Profile.GetValue(driverID, comPortProfileName, string.Empty, comPortDefault);
                motorhangupState = Convert.ToBoolean(Profile.GetValue(driverID, motorhangupStateProfileName, string.Empty, motorhangupStateDefault));
                maxStep = Convert.ToInt32(Profile.GetValue(driverID, maxStepProfileName, string.Empty, maxStepDefault));
                absolutePos = Convert.ToInt32(Profile.GetValue(driverID, positionProfileName, string.Empty, positionDefault));
                mymotorspeed = Convert.ToInt32(Profile.GetValue(driverID, mymotorspeedProfileName, string.Empty, mymotorspeedDefault));
                mybackin = Convert.ToInt32(Profile.GetValue(driverID, mybackinProfileName, string.Empty, mybackinDefault));
                mybackout = Convert.ToInt32(Profile.GetValue(driverID, mybackoutProfileName, string.Empty, mybackoutDefault));
                backinState = Convert.ToBoolean(Profile.GetValue(driverID, backinStateProfileName, string.Empty, backinStateDefault));
                backoutState = Convert.ToBoolean(Profile.GetValue(driverID, backoutStateProfileName, string.Empty, backoutStateDefault));
                mymotordivi = Convert.ToInt32(Profile.GetValue(driverID, mymotordiviProfileName, string.Empty, mymotordiviDefault));
                languagechn = Convert.ToBoolean(Profile.GetValue(driverID, languagechnProfileName, string.Empty, languagechnDefault));
            }
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        public static void WriteProfile()
        {
            using (Profile Profile = new Profile())
            {
                Profile.DeviceType = "Focuser";
                // Each key written here is read back by ReadProfile under the same name, so names
                // must change in both places together. The position is stored from absolutePos,
                // not from the polled focuserPosition.
                Profile.WriteValue(driverID, traceStateProfileName, traceState.ToString());
                Profile.WriteValue(driverID, roboproStateProfileName, roboproState.ToString());
                Profile.WriteValue(driverID, comPortProfileName, comPort.ToString());
                Profile.WriteValue(driverID, maxStepProfileName, maxStep.ToString());
                Profile.WriteValue(driverID, positionProfileName, absolutePos.ToString());
                Profile.WriteValue(driverID, motorhangupStateProfileName, motorhangupState.ToString());
                Profile.WriteValue(driverID, mymotorspeedProfileName, mymotorspeed.ToString());
                Profile.WriteValue(driverID, mybackinProfileName, mybackin.ToString());
                Profile.WriteValue(driverID, mybackoutProfileName, mybackout.ToString());
                Profile.WriteValue(driverID, backinStateProfileName, backinState.ToString());
                Profile.WriteValue(driverID, backoutStateProfileName, backoutState.ToString());
                Profile.WriteValue(driverID, mymotordiviProfileName, mymotordivi.ToString());
                Profile.WriteValue(driverID, languagechnProfileName, languagechn.ToString());
            }
        }

        /// <summary>
        /// Log helper function that takes formatted strings and arguments
        /// </summary>
        /// <param name="identifier"></param>
        /// <param name="message"></param>
        /// <param name="args"></param>
        internal static void LogMessage(string identifier, string message, params object[] args)
        {
            // Braces in message are format placeholders; a literal "{" or "}" without matching
            // args throws FormatException.
            var msg = string.Format(message, args);
            tl.LogMessage(identifier, msg);
        }

        #region TEMPERATURE_UPDATE
        public double GetTemp()
        {
            // Any failure, including a null serialPort or an unparsable reply, returns the
            // previous currTemp unchanged.
            try
            {
                if (serialPort.Connected)
                {
                    serialPort.ClearBuffers();
                    string cmd = ":T000000#";
                    serialPort.Transmit(cmd);
                    System.Threading.Thread.Sleep(300);
                    string ret = serialPort.Receive();
                    int n = ret.Length;
                    if (n == 9)	//array = ":P001234#" first char is ":" n=0 charAt(0)=":" n=1 charAt(0)="P"
                    {
                        string respo = ret.Substring(2, (n - 3));
                        //(n-3)=9-3=6
                        if (respo.Length == 6)
                        {
                            // The reading is in hundredths of a degree: "002150" becomes 21.5.
                            currTemp = Convert.ToInt32(respo) / 100.0;
                        }
                    }
                }
            }
            catch (System.Exception)
            {
                return currTemp;
            }
            return currTemp;
        }
        #endregion

        public void InitParameter()
        {
            serialPort.ClearBuffers();
            string ret;


            String cmd2 = ":S000000#";
            serialPort.Transmit(cmd2);
            System.Threading.Thread.Sleep(400);
            ret = serialPort.Receive();
            // Only a nine-character reply is used, and five characters are taken from index 3:
            // ":P001234#" gives "01234". Any other length leaves absolutePos at the value from the
            // profile.
            if (ret.Length == 9)
                absolutePos = System.Convert.ToInt32(ret.Substring(3, 5));

            serialPort.ClearBuffers();

            cmd2 = ":V000000#";
            serialPort.Transmit(cmd2);
            System.Threading.Thread.Sleep(400);
            ret = serialPort.Receive();
            int n = ret.Length;
            // For a nine-character reply, (n - 3) = 6 characters are taken after the two-character
            // prefix, dropping the trailing "#".
            if (n == 9)
                firmwareVer = ret.Substring(2, (n - 3));

            GetTemp();
            movingMutex = false;
            serialPort.ClearBuffers();
            receivedPos = 0;
        }

        private enum DIR
        {
            IN = 0,
            OUT = 1,
        };

        #endregion Private properties and methods
    }
}
