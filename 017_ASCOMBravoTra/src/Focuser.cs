/*
 * Implements an ASCOM IFocuserV3 driver that talks to a focuser controller over a serial port. It
 * sends short text commands such as ':00#' and reads replies that end in '#'. Connecting opens the
 * port with options from the saved settings, waits, then runs a fixed sequence of reads. Those
 * reads fill cached fields that properties such as MaxStep, StepSize and TempCompAvailable later
 * return without device traffic. Every device exchange goes through Send (write only) or
 * GetResponse (write, then read one '#'-terminated reply), both serialised by Sermutex, while
 * callers also hold Interfacemutex around each exchange. Most failures to get a usable reply clear
 * both connection flags and throw DriverException, and static fields such as the logger, position
 * and max step are shared by every instance.
 */
using ASCOM;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.BravoTra.Properties;
using System;
using System.Runtime.InteropServices;
using System.Collections;
using System.Threading;
using System.Windows.Forms;
using System.Globalization;

namespace ASCOM.BravoTra
{
    /// <summary>
    /// The GUID is the COM class ID that clients use to create this driver, and
    /// ClassInterfaceType.None makes COM see only the IFocuserV3 members.
    /// </summary>
    [Guid("fb006477-ac07-4bbd-b79c-8e746f671da2")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Focuser : IFocuserV3
    {
        /// <summary>
        /// Serial port for communication
        /// </summary>
        private Serial objSerial = new Serial();
        /// <summary>
        /// Sermutex is taken inside Send and GetResponse around each transmit and receive, so two
        /// threads never interleave bytes on the port. Interfacemutex is taken by the higher-level
        /// callers around each call to those two. A Mutex is owned by the thread that acquired it,
        /// so every WaitOne must be released on that same thread, and nested waits by the owner
        /// need a matching number of releases.
        /// </summary>
        public Mutex Sermutex = new Mutex();
        public Mutex Interfacemutex = new Mutex();
        // Driver ID and descriptive string that shows in the Chooser
        public const string driverID = "ASCOM.BravoTra.Focuser";
        public const string driverDescription = "For BravoTra Focuser Pro";
        public const string driverInfo = "ASCOM driver of BravoTra";
        public const string driverVersion = "8.0.0";
        /// <summary>
        /// The driver's own view of the link: set true only after the port opens, and cleared on
        /// every communication failure and on disconnect. The public Connected getter reports the
        /// serial port's flag instead.
        /// </summary>
        private bool ConnectedState;
        private Util utilities;
        private AstroUtils astroUtilities;
        /// <summary>
        /// Static, so each new Focuser instance replaces the logger used by all instances; Dispose
        /// sets it to null.
        /// </summary>
        public static TraceLogger tl;
        public static CultureInfo thisCulture;
        /// <summary>
        /// Used to parse and format numbers on the wire, so a decimal point in replies such as step
        /// size or temperature is read the same way under any system culture.
        /// </summary>
        public static CultureInfo USCulture;
        public const int Focuser_Maxlimit = 200000;
        public const int Focuser_Minlimit = 2048;
        /// <summary>
        /// Focuser_Position and Focuser_MaxStep are static caches shared by every instance.
        /// Focuser_MaxStep stays 30000 until Read_MaxStep replaces it with the controller's value
        /// during connect.
        /// </summary>
        public static int Focuser_Position;
        public static int Focuser_MaxStep = 30000;
        public static int Focuser_DestinationPosition;
        /// <summary>
        /// Filled by the Read_* helpers; StepSize and TempCompAvailable return these cached values
        /// without talking to the device.
        /// </summary>
        private bool Focuser_IsMoving;
        private string Firmware_filename;
        private int Firmware_version;
        private decimal Focuser_StepSize;
        private decimal Focuser_Temperature;
        /// <summary>
        /// Focuser_TempCompState mirrors the controller's compensation flag as last read or
        /// written. Focuser_TempCompAvailable gates both the TempComp setter and the
        /// enable-on-connect step.
        /// </summary>
        public bool Focuser_TempCompState = false;
        public bool Focuser_TempCompAvailable = false;

        #region Constructor

        /// <summary>
        /// Creating the driver does not touch the serial port. It only sets up tracing from the
        /// saved TraceEnabled setting, the utility objects and the two cultures, so no device
        /// traffic happens until Connected is set true.
        /// </summary>
        public Focuser()
        {
            tl = new TraceLogger("", "BravoTra");
            tl.Enabled = Settings.Default.TraceEnabled;
            tl.LogMessage("Focuser", "Starting initialisation");

            ConnectedState = false;
            utilities = new Util();
            astroUtilities = new AstroUtils();
            tl.LogMessage("Focuser", "Completed initialisation");
            thisCulture = CultureInfo.CurrentCulture;
            USCulture = CultureInfo.CreateSpecificCulture("en-US");
            tl.LogMessage("Focuser", "ASCOM DRIVER VERSION 8.0.0");
        }

        #endregion Constructor

        #region ASCOM Registration
        //
        // Register or unregister driver for ASCOM. This is harmless if already
        // registered or unregistered.
        //
        private static void RegUnregASCOM(bool bRegister)
        {
            // Profile writes the driver entry under the Focuser device type with driverID as its
            // key; the using block disposes it after the single register or unregister call.
            using (var P = new ASCOM.Utilities.Profile())
            {
                P.DeviceType = "Focuser";					//!!!! NOTE THIS MUST MATCH THE STRING IN THE <DeviceID>ASCOM.BravoTra.Focuser</DeviceID> IN THE SETUP PROJECT !!!!!
                if (bRegister)
                {
                    P.Register(driverID, "BravoTra Focuser 1st");
                }
                else
                {
                    P.Unregister(driverID);
                }
            }
        }

        /// <summary>
        /// Runs during COM registration of the assembly; the type argument is ignored, so
        /// registration is the same whatever type is passed.
        /// </summary>
        [ComRegisterFunction]
        public static void RegisterASCOM(System.Type t)
        {
            RegUnregASCOM(true);
        }

        /// <summary>
        /// Runs during COM unregistration and removes the profile entry keyed by driverID.
        /// </summary>
        [ComUnregisterFunction]
        public static void UnregisterASCOM(System.Type t)
        {
            RegUnregASCOM(false);
        }
        #endregion

        #region ASCOM IFocuser Implementation

        /// <summary>
        /// No custom actions are offered, consistent with Action, which throws for every name.
        /// </summary>
        public ArrayList SupportedActions
        {
            get
            {
                tl.LogMessage("SupportedActions Get", "Returning empty arraylist");
                return new ArrayList();
            }
        }

        public bool Connected
        {
            get
            {
                if (objSerial == null)
                    return
    false;

                // Reports the serial port's own connected flag rather than ConnectedState.
                return objSerial.Connected;
            }
            set {
                string S = "Connected";
                tl.LogMessage(S, value.ToString());
                // Comparing against ConnectedState makes setting the current value a no-op, so a
                // repeated Connected = true does not reopen the port or rerun the startup reads.
                if (value == IsConnected)
                    return;

                if (value)
                {
                    tl.LogMessage(S, "Connecting to port " + Settings.Default.MyComPort);

                    // The port name is read from saved settings on each connect, so changes made
                    // in SetupDialog take effect on the next connection. An empty name throws
                    // before any port access.
                    objSerial.PortName = Settings.Default.MyComPort;
                    if (String.IsNullOrEmpty(objSerial.PortName))
                    {
                        tl.LogMessage(S, "ERROR: COM port: Null");
                        throw new DriverException("COM Port is null");
                    }
                    tl.LogMessage(S, "Get baudrate: " + Settings.Default.ComPortSpeed);
                    // Only the listed speeds are mapped; any other saved value, for example 4800,
                    // falls back to 9600 baud.
                    switch (Settings.Default.ComPortSpeed)
                    {
                        case 9600:
                            objSerial.Speed = SerialSpeed.ps9600;
                            break;
                        case 14400:
                            objSerial.Speed = SerialSpeed.ps14400;
                            break;
                        case 19200:
                            objSerial.Speed = SerialSpeed.ps19200;
                            break;
                        case 28800:
                            objSerial.Speed = SerialSpeed.ps28800;
                            break;
                        case 38400:
                            objSerial.Speed = SerialSpeed.ps38400;
                            break;
                        case 57600:
                            objSerial.Speed = SerialSpeed.ps57600;
                            break;
                        case 115200:
                            objSerial.Speed = SerialSpeed.ps115200;
                            break;
                        default:
                            objSerial.Speed = SerialSpeed.ps9600;
                            break;
                    }
                    tl.LogMessage(S, "Setting baudrate to " + Settings.Default.ComPortSpeed);
                    // The frame format is fixed at 8 data bits, no parity and one stop bit.
                    objSerial.Parity = SerialParity.None;
                    objSerial.StopBits = SerialStopBits.One;
                    objSerial.DataBits = 8;
                    tl.LogMessage(S, "Get ResetControllerOnConnect: " + Settings.Default.ResetControllerOnConnect.ToString());
                    // The ResetControllerOnConnect setting decides whether the DTR and RTS lines
                    // are asserted while the port is open.
                    if (Settings.Default.ResetControllerOnConnect)
                    {
                        tl.LogMessage("Reset Controller On Connect = ", "True");
                        objSerial.DTREnable = true;
                        objSerial.RTSEnable = true;
                    }
                    else
                    {
                        tl.LogMessage(S, "Reset Controller On Connect = False");
                        objSerial.DTREnable = false;
                        objSerial.RTSEnable = false;
                    }
                    tl.LogMessage(S, "Set Receive Timeout = " + Settings.Default.SerialPortReadTimeout);
                    // This timeout bounds how long ReceiveTerminated in GetResponse waits for a
                    // '#'. When it expires, GetResponse returns an empty string, which every
                    // caller treats as no reply.
                    objSerial.ReceiveTimeout = Convert.ToInt32(Settings.Default.SerialPortReadTimeout);

                    // Each failure to open the port is logged, both connection flags are cleared
                    // and the error is rethrown as DriverException, so the client sees an ASCOM
                    // error type.
                    try
                    {
                        tl.LogMessage(S, "Try Connect to Serial port " + objSerial.PortName);
                        objSerial.Connected = true;
                        tl.LogMessage(S, "objSerial.Connected is success");
                    }
                    catch (System.IO.IOException)
                    {
                        tl.LogMessage(S, "err: IOException");
                        objSerial.Connected = false;
                        ConnectedState = false;
                        throw new DriverException("Connect failed: IOException");
                    }
                    catch (InvalidOperationException)
                    {
                        tl.LogMessage(S, "err: InvalidOperationException");
                        objSerial.Connected = false;
                        ConnectedState = false;
                        throw new DriverException("Connect failed: InvalidOperationException");
                    }
                    catch (UnauthorizedAccessException msg)
                    {
                        tl.LogMessage(S, "ERROR UnauthorizedAccessException: " + msg.ToString());
                        objSerial.Connected = false;
                        ConnectedState = false;
                        throw new DriverException("ERROR : UnauthorizedAccessException " + msg.ToString());
                    }
                    catch (Exception msg) {
                        tl.LogMessage(S, "Error Exception" + msg.ToString());
                        objSerial.Connected = false;
                        ConnectedState = false;
                        throw new DriverException("ERROR : Exception " + msg.ToString());
                    }
                    // If opening raised no exception but the port still reports not connected, the
                    // setter returns with ConnectedState left false.
                    if (objSerial.Connected)
                    {
                        ConnectedState = true;
                        tl.LogMessage(S, "Connected to controller");
                        tl.LogMessage(S, "Execute delay on connect");
                        // The controller gets time to start after the port opens. The wait is 10
                        // seconds when the TFT display option is set, otherwise the saved
                        // DelayOnConnect seconds; for example, a setting of 3 gives
                        // PauseForTime(3, 0).
                        int delaySeconds = Convert.ToInt32(Settings.Default.DelayOnConnect);
                        if (Settings.Default.TFTDisplay)
                        {
                            PauseForTime(10, 0);
                            tl.LogMessage(S, "Pausing 10s for TFT to initialize");
                        }
                        else
                        {
                            PauseForTime(delaySeconds, 0);
                        }
                        tl.LogMessage(S, "Find BravoTraFocuser controller");
                        // The startup reads run in this order, each followed by a 25 ms pause. The
                        // ':02#' handshake must answer 'OK' first; the later reads fill the
                        // MaxStep, Position, firmware filename, StepSize and TempCompAvailable
                        // caches. Any of them throws DriverException on a missing or bad reply,
                        // which aborts the connect with the flags cleared.
                        Read_Connected(); 
                        PauseForTime(0, 25);
                        tl.LogMessage(S, "Read MaxStep");
                        Read_MaxStep();
                        PauseForTime(0, 25);
                        tl.LogMessage(S, "Read Position");
                        Read_Position();
                        PauseForTime(0, 25);
                        Read_Firmware_filename();
                        PauseForTime(0, 25);
                        tl.LogMessage(S, "Read StepSize");
                        Read_StepSize();
                        PauseForTime(0, 25);
                        tl.LogMessage(S, "Read_TempCompAvailable");
                        // Availability must be read before the optional enable below, because
                        // Write_TempComp checks the cached Focuser_TempCompAvailable flag.
                        Read_TempCompAvailable();
                        PauseForTime(0, 25);
                        // With EnableTCOnConnect set, compensation is switched on only when the
                        // controller reported support. Otherwise the attempt is just logged and
                        // connecting still succeeds.
                        if (Settings.Default.EnableTCOnConnect)
                        {
                            tl.LogMessage(S, "EnableTCOnConnect = true");
                            if (Focuser_TempCompAvailable)
                            {
                                tl.LogMessage(S, "Send Enable Temperature Compensation ON");
                                Write_TempComp(true);
                            }
                            else
                            {
                                tl.LogMessage(S, "Attempt made to Set TempComp");
                                tl.LogMessage(S, "failed. TempCompAvailable is false");
                            }
                        }
                        PauseForTime(0, 25); 
                        // Settings are saved only once the full startup sequence has succeeded.
                        Settings.Default.Save();
                        return;
                    }
                    return;
                }
                // Disconnect path: ConnectedState is cleared first, then the port is closed, its
                // DTR and RTS lines are dropped and the Serial object is disposed.
                ConnectedState = false;
                objSerial.Connected = false;
                tl.LogMessage("Connected", "Disconnecting from port " + Settings.Default.MyComPort);

                Settings.Default.Save();
                objSerial.Connected = false;
                objSerial.DTREnable = false;
                objSerial.RTSEnable = false;
                objSerial.Dispose();
            }
        }

        public string Description
        {
            get
            {
                tl.LogMessage("Description Get", "ASCOM Driver for Astro Focuser");
                return "ASCOM Driver of Astro Focuser";
            }
        }

        public string DriverInfo
        {
            get
            {
                tl.LogMessage("DriverInfo Get", "Applicable to the Gemini Automatic Focuser");
                return "Applicable to the Gemini Automatic Focuser";
            }
        }

        public string DriverVersion
        {
            get
            {
                // Returns the driverVersion constant, the same version text the constructor writes
                // to the trace log.
                tl.LogMessage("DriverVersion Get", driverVersion);
                return driverVersion;
            }
        }

        public short InterfaceVersion
        {
            get
            {
                tl.LogMessage("InterfaceVersion Get", "3");
                // Reports interface version 3 to match IFocuserV3.
                return Convert.ToInt16("3");
            }
        }

        public string Name
        {
            get
            {
                string name = "Gemini Focuser ASCOM driver";
                tl.LogMessage("Name Get", name);
                return name;
            }
        }



        public bool Absolute
        {
            get
            {
                tl.LogMessage("Absolute", true.ToString());
                // Absolute positioning means Move takes a target step number rather than an offset
                // from the current position.
                return true; // Change to false if it can move only a relative amount
            }
        }

        public bool IsMoving
        {
            get
            {
                string S = "IsMoving()";
                tl.LogMessage(S, "Start");
                string tcmd = "";
                bool ret;

                // Polls the controller with ':01#' on every read instead of using a cached value.
                Interfacemutex.WaitOne();
                tcmd = ":01#";
                string response = GetResponse(tcmd);
                Interfacemutex.ReleaseMutex();
                if (response != "")
                {
                    tl.LogMessage(S, "response = " + response);
                    Focuser_IsMoving = false;
                    try
                    {

                        // A reply of 0 means stopped, and any other integer, such as 1 or 250,
                        // means moving. A non-numeric reply raises FormatException, which drops
                        // the connection and reports DriverException.
                        if (Convert.ToInt32(response) == 0)
                        {
                            Focuser_IsMoving = false;
                        }
                        else
                        {
                            Focuser_IsMoving = true;
                        }
                        // Waits 25 ms while pumping window messages before the result is returned.
                        PauseForTime(0, 25);
                        ret = Focuser_IsMoving;
                    }
                    catch (FormatException e)
                    {
                        tl.LogMessage(S, "FormatException " + response + "," + e.ToString());
                        Focuser_IsMoving = false;
                        objSerial.Connected = false;
                        ConnectedState = false;
                        throw new DriverException("ERROR 01: Get IsMoving error");
                    }
                    return ret;
                }
                // An empty reply, including a receive timeout in GetResponse, clears the moving
                // flag and both connection flags before throwing.
                tl.LogMessage(S, "ERROR 01: Null reply");
                objSerial.Connected = false;
                ConnectedState = false;
                Focuser_IsMoving = false;
                throw new DriverException("ERROR 01: Get IsMoving error");
            }
        }

        public bool Link
        {
            get
            {
                tl.LogMessage("Link Get", this.Connected.ToString());
                // Both Link accessors only forward to Connected, so connecting through Link runs
                // the same port setup and startup reads.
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
                tl.LogMessage("MaxIncrement()", Focuser_MaxStep.ToString());
                // Returns the same value as MaxStep, so a single move may span the whole travel
                // from 0 to the cached maximum.
                return Focuser_MaxStep;
            }
        }

        public int MaxStep
        {
            get
            {
                tl.LogMessage("MaxStep()", "Get MaxStep: " + Focuser_MaxStep.ToString());
                // Cached from the ':08#' read during connect. Before that, it is the static
                // default 30000 or the last value read by any instance.
                return Focuser_MaxStep;
            }
        }

        public int Position
        {
            get
            {
                string S = "Position()";
                tl.LogMessage(S, "Start");
                // Reads the position fresh with ':00#' and stores it in the static
                // Focuser_Position, which Move later logs as its starting point.
                Interfacemutex.WaitOne();
                tl.LogMessage(S, "Get 00 Position");
                string tcmd = ":00#";
                tl.LogMessage(S, "SEND " + tcmd);
                string response = GetResponse(tcmd);
                Interfacemutex.ReleaseMutex();
                if (response == "")
                {

                    tl.LogMessage(S, "ERROR Get Position");
                    objSerial.Connected = false;
                    ConnectedState = false;
                    throw new DriverException("ERROR 01: Read Position");
                }
                // An empty reply disconnects the driver, but a reply that fails to parse only
                // throws DriverException and leaves the connection flags untouched.
                try
                {

                    Focuser_Position = Convert.ToInt32(response, USCulture);
                    tl.LogMessage(S, "Focuser_Position = " + Focuser_Position.ToString());
                    PauseForTime(0, 25);
                    return Focuser_Position;
                }
                catch (Exception e)
                {
                    tl.LogMessage(S, "ERROR 00 Read_Position: " + e.ToString());
                    throw new DriverException("ERROR 00: Read Position");
                }
            }
        }

        public double StepSize
        {
            get
            {
                // Returns the value cached by Read_StepSize during connect, with no device
                // traffic; before the first successful connect it is 0.
                return (double)Focuser_StepSize;
            }
        }

        public bool TempComp
        {
            get
            {
                string S = "TempCompGet";
                tl.LogMessage(S, "Start");
                // Interfacemutex is taken here and again inside Read_TempComp. The owning thread
                // may reacquire a Mutex, and the two releases balance the two waits. The returned
                // flag comes from the fresh ':24#' read.
                Interfacemutex.WaitOne();
                Read_TempComp();
                Interfacemutex.ReleaseMutex();
                return Focuser_TempCompState;
            }
            set
            {
                string S = "TempCompSet";
                string tcmd;
                tl.LogMessage(S, "Start");
                tl.LogMessage(S, "Connected");

                // Allowed only when the controller reported support at connect; otherwise
                // PropertyNotImplementedException is thrown without any device traffic. The
                // command ':231#' turns compensation on and ':230#' turns it off.
                if (Focuser_TempCompAvailable)
                {
                    tl.LogMessage(S, "TempCompAvailable is true");
                    if (value== false)
                    {
                        tcmd = ":230#";
                    }
                    else
                    {
                        tcmd = ":231#";
                    }
                    Interfacemutex.WaitOne();
                    tl.LogMessage(S, "TempComp Write " + tcmd);
                    bool response0 = Send(tcmd);
                    Interfacemutex.ReleaseMutex();
                    // Send only reports whether the command was transmitted; no acknowledgement is
                    // read. The cached state is updated only after a successful send, and a send
                    // failure drops the connection.
                    if (!response0)
                    {
                        tl.LogMessage(S, "ERROR 23 Set TempComp ");
                        objSerial.Connected = false;
                        ConnectedState = false;
                        throw new DriverException("ERROR 23: Read TempComp");
                    }
                    Focuser_TempCompState = value;
                    tl.LogMessage(S, "success: sent OK");
                    PauseForTime(0, 25);
                    return;
                }
                tl.LogMessage(S, "TempCompAvailable is false");
                tl.LogMessage(S, "ERROR TempComp not available");
                throw new PropertyNotImplementedException("Focuser does not support setting TempComp state. ");
            }
        }

        public bool TempCompAvailable
        {
            get
            {
                tl.LogMessage("TempCompAvailable", "State = " + Focuser_TempCompAvailable.ToString());
                // Cached from the ':25#' read during connect, so it stays false until a connect
                // succeeds.
                return Focuser_TempCompAvailable;
            }
        }

        public double Temperature
        {
            get
            {
                string S = "Temperature()";
                tl.LogMessage(S, "Start");
                string tcmd = "";

                Interfacemutex.WaitOne();
                // Reads ':06#' and parses the reply as a decimal with en-US rules.
                tcmd = ":06#";
                string response = GetResponse(tcmd);
                Interfacemutex.ReleaseMutex();
                if (response != "")
                {
                    tl.LogMessage(S, "reply = " + response);
                    try
                    {

                        Focuser_Temperature = Decimal.Parse(response, USCulture);
                        tl.LogMessage(S, Focuser_Temperature.ToString());
                        // Rounds to two places with Math.Round's default midpoint-to-even rule;
                        // for example, '21.456' parses to 21.456 and is returned as 21.46.
                        Focuser_Temperature = Math.Round(Focuser_Temperature, 2);
                        tl.LogMessage(S, "Temperature: " + Focuser_Temperature.ToString());
                        return (double)Focuser_Temperature;
                    }
                    catch (Exception msg)
                    {
                        tl.LogMessage(S, "ERROR 06: Temperature() " + msg.ToString());
                        objSerial.Connected = false;
                        ConnectedState = false;
                        throw new DriverException("ERROR 06: Read Temperature, " + msg.ToString());
                    }
                }
                // On an empty reply, the cached temperature is reset to 20.0 before the driver
                // disconnects and throws, so that value is never returned to the caller.
                Focuser_Temperature = 20.0M;
                tl.LogMessage(S, "Get Temperature Error = return value was null");
                tl.LogMessage(S, "ERROR: Null reply");
                objSerial.Connected = false;
                ConnectedState = false;
                throw new DriverException("ERROR: no response from controller");
            }
        }
        /// <summary>
        /// A logging wrapper over ConnectedState, used by the Connected setter, SetupDialog and
        /// CheckConnected.
        /// </summary>
        private bool IsConnected
        {
            get
            {
                tl.LogMessage("IsConnected Get", Convert.ToString(ConnectedState));
                return ConnectedState;
            }
        }
        #endregion

        #region Public functions

        public void SetupDialog()
        {
            // When connected, the user is told so but the form still opens. Port settings edited
            // here apply on the next connect, because the Connected setter reads them then.
            if (IsConnected)
            {
                MessageBox.Show("Already connected, just click OK");
                tl.LogMessage("Setup", "Already connected");
            }
            using (SetupDialogForm F = new SetupDialogForm(tl))
            {
                // OK saves the settings; any other result reloads the saved values, discarding
                // edits made in the form.
                if (F.ShowDialog() == DialogResult.OK)
                {
                    Settings.Default.Save();
                    return;
                }
                Settings.Default.Reload();
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            // Every action name is rejected, matching the empty SupportedActions list.
            throw new ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        /// <summary>
        /// Writes a command without reading a reply, under Sermutex, after clearing the port's
        /// pending buffered data. True means Transmit returned without throwing. Any exception is
        /// logged, the mutex is released and false is returned, leaving each caller to decide
        /// whether to disconnect.
        /// </summary>
        public bool Send(string cmd)
        {
            try
            {
                Sermutex.WaitOne();
                objSerial.ClearBuffers();
                objSerial.Transmit(cmd);
                Sermutex.ReleaseMutex();
                tl.LogMessage("Sending", cmd);
                return true;
            }
            catch (UnauthorizedAccessException msg)
            {
                tl.LogMessage("Send", "ERROR: UnauthorizedAccessException: " + msg.ToString());
                Sermutex.ReleaseMutex();
                return false;
            }
            catch (Exception msg)
            {
                tl.LogMessage("Send", "ERROR: Exception: " + msg.ToString());
                Sermutex.ReleaseMutex();
                return false;
            }
        }

        /// <summary>
        /// Performs one request and reply exchange under Sermutex: it clears the buffers, sends the
        /// command, reads up to and including the '#' terminator, then drops the first and last
        /// characters of the raw reply. For example, a six-character raw reply keeps its four
        /// middle characters.
        /// </summary>
        public string GetResponse(string tcmd)
        {
            string S = "GetResponse";
            string tresp = "";
            try
            {
                tl.LogMessage(S, tcmd);
                Sermutex.WaitOne();
                objSerial.ClearBuffers();
                objSerial.Transmit(tcmd);
                tresp = objSerial.ReceiveTerminated("#");
                tl.LogMessage(S, "success");
                tl.LogMessage(S, "raw response: "
                                + tresp);
                // A raw reply shorter than two characters makes Substring throw; that lands in the
                // general catch below and yields an empty string.
                tresp = tresp.Substring(1, tresp.Length - 2);
                Sermutex.ReleaseMutex();
                tl.LogMessage(S, "returning: " + tresp);
                return tresp;
            }
            catch (TimeoutException msg)
            {
                tl.LogMessage(S, "ERROR: TimeoutException, " + msg.ToString());
                tresp = "";
                Sermutex.ReleaseMutex();
                return tresp;
            }
            catch (UnauthorizedAccessException msg)
            {
                tl.LogMessage(S, "ERROR: UnauthorizedAccessException, " + msg.ToString());
                tresp = "";
                Sermutex.ReleaseMutex();
                return tresp;
            }
            catch (Exception msg)
            {
                tl.LogMessage(S, "ERROR: Exception, " + msg.ToString());
                tresp = "";
                Sermutex.ReleaseMutex();
                return tresp;
            }
        }

        /// <summary>
        /// These command methods send nothing to the device. CommandBlind does nothing, CommandBool
        /// returns true and CommandString returns 'OK' for any input.
        /// </summary>
        public void CommandBlind(string command, bool raw)
        {
        }

        public bool CommandBool(string command, bool raw)
        {
            return true;
        }

        public string CommandString(string command, bool raw)
        {
            return "OK";
        }

        /// <summary>
        /// Releases the trace logger and the utility objects and nulls the static logger. The
        /// serial port is released by setting Connected false, not here.
        /// </summary>
        public void Dispose()
        {
            // Clean up the tracelogger and util objects
            tl.Enabled = false;
            tl.Dispose();
            tl = null;
            utilities.Dispose();
            utilities = null;
            astroUtilities.Dispose();
            astroUtilities = null;
        }

        /// <summary>
        /// Waits by spinning on the clock while calling Application.DoEvents, so window messages
        /// keep being processed during the pause.
        /// </summary>
        public void PauseForTime(int myseconds, int mymseconds)
        {
            
            DateTime start = DateTime.Now;
            // The five TimeSpan arguments are days, hours, minutes, seconds and milliseconds. So
            // PauseForTime(0, 25) waits 25 ms and PauseForTime(10, 0) waits 10 s.
            TimeSpan duration = new TimeSpan(0, 0, 0, myseconds, mymseconds);
            DateTime stop = start.Add(duration);
            // The loop runs at least once, even for a zero duration, and ends once the current
            // time passes stop.
            while (stop >= start)
            {
                Application.DoEvents();
                start = DateTime.Now;
            }
            

        }

        /// <summary>
        /// Does the same ':00#' read as the Position getter, but returns true and keeps the value
        /// only in Focuser_Position; the connect sequence calls it. An empty reply disconnects and
        /// throws, while an unparsable reply throws without clearing the connection flags.
        /// </summary>
        public bool Read_Position()
        {
            string S = "ReadPosition";
            tl.LogMessage(S, "START");
            Interfacemutex.WaitOne();
            string response = GetResponse(":00#");
            Interfacemutex.ReleaseMutex();
            tl.LogMessage(S, "response: " + response);
            if (response == "")
            {
                tl.LogMessage(S, "ERROR 00 No response");
                ConnectedState = false;
                objSerial.Connected = false;
                throw new DriverException("ERROR 00 No response");
            }
            try
            {

                Focuser_Position = Convert.ToInt32(response, USCulture);
                tl.LogMessage(S, "Focuser_Position = " + Focuser_Position.ToString());
                PauseForTime(0, 20);
                return true;
            }
            catch
            {
                tl.LogMessage(S, "ERROR Read_Position");
                throw new DriverException("ERROR 00 Invalid Response");
            }
        }

        /// <summary>
        /// Updates the cached moving flag from ':01#'. Unlike the IsMoving getter, it parses with
        /// en-US culture, and any bad reply also clears both connection flags.
        /// </summary>
        public bool Read_IsMoving()
        {
            string S = "Read_IsMoving";
            tl.LogMessage(S, "START");
            tl.LogMessage(S, "SEND request for ismoving");
            Interfacemutex.WaitOne();
            string response = GetResponse(":01#");
            Interfacemutex.ReleaseMutex();
            tl.LogMessage(S, "response: " + response);
            if (response == "")
            {
                tl.LogMessage(S, "ERROR 01 No response");
                ConnectedState = false;
                objSerial.Connected = false;
                throw new DriverException("ERROR 01 No response");
            }
            try
            {

                if (Convert.ToInt32(response, USCulture) == 0)
                {
                    Focuser_IsMoving = false;
                }
                else
                {
                    Focuser_IsMoving = true;
                }
                tl.LogMessage(S, "Is_Moving = " + Focuser_IsMoving.ToString());
                PauseForTime(0, 20);
                return true;
            }
            catch (Exception)
            {
                ConnectedState = false;
                objSerial.Connected = false;
                tl.LogMessage(S, "ERROR 01 Invalid response");
                throw new DriverException("ERROR: 01 Invalid response");
            }
        }

        /// <summary>
        /// Handshake: ':02#' must return exactly 'OK' after GetResponse trims the framing
        /// characters. Any other text, or no reply, disconnects and throws, which aborts the
        /// connect sequence.
        /// </summary>
        public bool Read_Connected()
        {
            string S = "Read_Connected";
            tl.LogMessage(S, "START");
            Interfacemutex.WaitOne();
            string response = GetResponse(":02#");
            Interfacemutex.ReleaseMutex();
            tl.LogMessage(S, "response: " + response);
            if (response == "")
            {
                tl.LogMessage(S, "ERROR 02 Read_Connected is null");
                ConnectedState = false;
                objSerial.Connected = false;
                throw new DriverException("ERROR 02: No response");
            }
            if (response == "OK")
            {
                tl.LogMessage(S, "OK Connected");
                PauseForTime(0, 20);
                return true;
            }
            tl.LogMessage(S, "ERROR 02 Invalid Response: " + response);
            ConnectedState = false;
            objSerial.Connected = false;
            throw new DriverException("ERROR 02: Invalid Response");

        }

        /// <summary>
        /// Reads ':03#' and parses the reply as an integer with the current culture. An empty or
        /// non-integer reply disconnects and throws.
        /// </summary>
        public bool Read_Firmware_version()
        {
            string S = "Get version";
            tl.LogMessage(S, "Get firmware version");
            Interfacemutex.WaitOne();
            string response = GetResponse(":03#");
            Interfacemutex.ReleaseMutex();
            tl.LogMessage(S, "response: " + response);
            if (response == "")
            {
                tl.LogMessage(S, "ERROR 03 No response");
                ConnectedState = false;
                objSerial.Connected = false;
                throw new DriverException("ERROR 03 No response");
            }
            try {

                Firmware_version = Convert.ToInt32(response);
                tl.LogMessage(S, "Version: " + Firmware_version.ToString());
                PauseForTime(0, 20);
                return true;
            }
            catch
            {
                tl.LogMessage(S, "ERROR Read_Firmware_version Invalid Response: " + response);
                ConnectedState = false;
                objSerial.Connected = false;
                throw new DriverException("ERROR 03 Invalid Response");
            }
        }

        /// <summary>
        /// Stores the raw ':04#' reply text; only an empty reply counts as a failure.
        /// </summary>
        public bool Read_Firmware_filename()
        {
            string S = "Read_Firmware_filename";
            tl.LogMessage("Focuser", "ASCOM DRIVER VERSION 8.0.0");
            tl.LogMessage(S, "Get firmware filename");
            Interfacemutex.WaitOne();
            string response = GetResponse(":04#");
            Interfacemutex.ReleaseMutex();
            tl.LogMessage(S, "response = " + response);
            if (response == "")
            {
                tl.LogMessage(S, "ERROR 04 No response");
                ConnectedState = false;
                objSerial.Connected = false;
                throw new DriverException("ERROR 04 No response");
            }
            Firmware_filename = response;
            string S2 = "firmware filename = " + Firmware_filename;
            tl.LogMessage(S, S2);
            PauseForTime(0, 20);
            return true;
        }

        /// <summary>
        /// Sends ':05' followed by the target in en-US digits, for example 12345 gives ':0512345#'.
        /// It neither checks the range nor waits for the motion, unlike Move, which clamps the
        /// target first.
        /// </summary>
        public bool MoveTo_Position(int newposition)
        {
            string S = "MoveTo_Position";
            tl.LogMessage(S, "START");
            string tcmd = ":05" + newposition.ToString(USCulture) + "#";
            tl.LogMessage(S, "SEND " + tcmd);
            Interfacemutex.WaitOne();
            bool response = Send(tcmd);
            Interfacemutex.ReleaseMutex();
            tl.LogMessage(S, "response: " + response.ToString());
            if (!response)
            {
                tl.LogMessage(S, "ERROR 05 Send error");
                ConnectedState = false;
                objSerial.Connected = false;
                throw new DriverException("ERROR 05 Send error");
            }
            PauseForTime(0, 20);
            return true;
        }

        /// <summary>
        /// Caches the ':06#' reply as a decimal, without the two-place rounding that the
        /// Temperature getter applies.
        /// </summary>
        public bool Read_Temperature()
        {
            string S = "Read_Temperature";
            tl.LogMessage(S, "START");
            Interfacemutex.WaitOne();
            string response = GetResponse(":06#");
            Interfacemutex.ReleaseMutex();
            tl.LogMessage(S, "response: " + response);
            if (response == "")
            {

                tl.LogMessage(S, "ERROR 06 No response");
                ConnectedState = false;
                objSerial.Connected = false;
                throw new DriverException("ERROR 06 No response");
            }
            try
            {
                Focuser_Temperature = Convert.ToDecimal(response, USCulture);
                PauseForTime(0, 20);
                return true;
            }
            catch
            {
                tl.LogMessage(S, "ERROR 06 Invalid Response");
                ConnectedState = false;
                objSerial.Connected = false;
                throw new DriverException("ERROR 06 Invalid Response");
            }

        }

        /// <summary>
        /// Replaces the static default of 30000, which changes MaxStep, MaxIncrement and the clamp
        /// in Move for all instances.
        /// </summary>
        public bool Read_MaxStep()
        {
            string S = "Read_MaxStep";
            tl.LogMessage(S, "START");
            Interfacemutex.WaitOne();
            string response = GetResponse(":08#");
            Interfacemutex.ReleaseMutex();
            tl.LogMessage(S, "response: " + response);
            if (response == "")
            {
                tl.LogMessage(S, "ERROR 08 No response");
                ConnectedState = false;
                objSerial.Connected = false;
                throw new DriverException("ERROR 08 No response");
            }
            try
            {
                Focuser_MaxStep = Convert.ToInt32(response, USCulture);
                tl.LogMessage(S, "MaxSteps = " + Focuser_MaxStep.ToString());
                PauseForTime(0, 20);
                return true;
            }
            catch
            {
                tl.LogMessage(S, "ERROR 08 Invalid Response");
                ConnectedState = false;
                objSerial.Connected = false;
                throw new DriverException("ERROR 08 Invalid Response");
            }

        }

        /// <summary>
        /// Unlike the TempComp setter, missing support is reported by returning false and forcing
        /// the cached state false, not by throwing. A successful send leaves Focuser_TempCompState
        /// unchanged; the TempComp getter rereads it from the device.
        /// </summary>
        public bool Write_TempComp(bool state)
        {
            string S = "Write_TempComp";
            string tcmd;
            tl.LogMessage(S, "START");
            if (this.TempCompAvailable == false)
            {
                tl.LogMessage(S, "Error: TempCompAvailable is false");
                Focuser_TempCompState = false;
                return false;
            }
            if (state == false)
            {
                tcmd = ":230#";
            }
            else
            {
                tcmd = ":231#";
            }
            tl.LogMessage(S, "SEND " + tcmd);
            Interfacemutex.WaitOne();
            bool response0 = Send(tcmd);
            Interfacemutex.ReleaseMutex();
            if (!response0)
            {
                tl.LogMessage(S, "ERROR 23 Send error");
                ConnectedState = false;
                objSerial.Connected = false;
                throw new DriverException("ERROR 23 Send error");
            }
            PauseForTime(0, 20);
            return true;

        }

        /// <summary>
        /// A reply of exactly '0' means off, and any other non-empty reply is taken as on. Only an
        /// empty reply is treated as an error.
        /// </summary>
        public bool Read_TempComp()
        {
            string S = "Read_TempComp()";
            tl.LogMessage(S, "START");
            Interfacemutex.WaitOne();
            string response = GetResponse(":24#");
            Interfacemutex.ReleaseMutex();
            tl.LogMessage(S, "response: " + response);
            if (response == "")
            {
                tl.LogMessage(S, "ERROR 24 No response");
                ConnectedState = false;
                objSerial.Connected = false;
                throw new DriverException("ERROR 24  No response");
            }
            if (response == "0")
            {
                Focuser_TempCompState = false;
            }
            else
            {
                Focuser_TempCompState = true;
            }
            tl.LogMessage(S, "TempComp = " + Focuser_TempCompState.ToString());
            PauseForTime(0, 20);
            return true;
        }

        /// <summary>
        /// Uses the same rule for ':25#': exactly '0' means unsupported, and any other non-empty
        /// reply means supported.
        /// </summary>
        public bool Read_TempCompAvailable()
        {
            string S = "Read_TempCompAvailable()";
            tl.LogMessage(S, "START");
            Interfacemutex.WaitOne();
            string response = GetResponse(":25#");
            Interfacemutex.ReleaseMutex();
            tl.LogMessage(S, "response: " + response);
            if (response == "")
            {
                tl.LogMessage(S, "ERROR 25 No response");
                ConnectedState = false;
                objSerial.Connected = false;
                throw new DriverException("ERROR 25 No response");
            }
            if (response == "0")
            {
                Focuser_TempCompAvailable = false;
            }
            else
            {
                Focuser_TempCompAvailable = true;
            }
            tl.LogMessage(S, "TempCompAvailable = " + Focuser_TempCompAvailable.ToString());
            PauseForTime(0, 20);
            return true;
        }

        /// <summary>
        /// Sends the same ':27#' stop command as Halt, but returns true and pauses 20 ms on
        /// success.
        /// </summary>
        public bool Write_Halt()
        {
            string S = "Write_Halt()";
            tl.LogMessage(S, "Write_Halt");
            Interfacemutex.WaitOne();
            bool response = Send(":27#");
            Interfacemutex.ReleaseMutex();
            if (!response)
            {
                tl.LogMessage(S, "ERROR 27 Send error");
                ConnectedState = false;
                objSerial.Connected = false;
                throw new DriverException("ERROR 27 Send error");
            }
            PauseForTime(0, 20);
            return true;
        }

        /// <summary>
        /// Parses the ':33#' reply as a decimal with en-US rules, so '4.5' is stored as 4.5 for
        /// StepSize to return.
        /// </summary>
        public bool Read_StepSize()
        {
            string S = "Read_StepSize()";
            tl.LogMessage(S, "START");
            Interfacemutex.WaitOne();
            string response = GetResponse(":33#");
            tl.LogMessage(S, "response: " + response);
            Interfacemutex.ReleaseMutex();
            if (response == "")
            {
                tl.LogMessage(S, "ERROR 33 No response");
                ConnectedState = false;
                objSerial.Connected = false;
                throw new DriverException("ERROR 33 No response");
            }
            try
            {
                Focuser_StepSize = Convert.ToDecimal(response, USCulture);
                tl.LogMessage(S, "Step_Size = " + Focuser_StepSize.ToString());
                PauseForTime(0, 20);
                return true;
            }
            catch
            {
                tl.LogMessage(S, "ERROR 33 Invalid Response");
                ConnectedState = false;
                objSerial.Connected = false;
                throw new DriverException("ERROR 33 Invalid Response");
            }

        }

        /// <summary>
        /// Sends ':27#' with no reply expected. If the command cannot be transmitted, the driver
        /// disconnects and throws DriverException.
        /// </summary>
        public void Halt()
        {
            string S = "Halt()";
            tl.LogMessage(S, "Start");
            Interfacemutex.WaitOne();
            string tcmd = ":27#";
            bool response = Send(tcmd);
            Interfacemutex.ReleaseMutex();
            if (response)
            {
                tl.LogMessage(S, "success: sent OK");
                return;
            }
            tl.LogMessage(S, "fail: Send failed");
            objSerial.Connected = false;
            ConnectedState = false;
            throw new DriverException("ERROR 27: HALT send fail");
        }

        public void Move(int DestPosition)
        {
            string S = "Move() ";
            tl.LogMessage(S, "Start");
            tl.LogMessage(S, "Move To Position: " + DestPosition.ToString(USCulture));
            // Clamps the target before sending: negative values become 0, and values above
            // Focuser_MaxStep become Focuser_MaxStep - 1. With MaxStep 30000, a request of 35000
            // is sent as ':0529999#', while 30000 itself passes unchanged.
            if (DestPosition < 0)
            {
                tl.LogMessage(S, "Move is negative: (" + DestPosition.ToString(USCulture) + ")");
                DestPosition = 0;
            }
            else
            {
                if (DestPosition > Focuser_MaxStep)
                {
                    tl.LogMessage(S, "cannot go to position > MaxStep");
                    DestPosition = Focuser_MaxStep - 1;
                }
            }
            Interfacemutex.WaitOne();
            tl.LogMessage(S, "From " + Focuser_Position.ToString(USCulture) + " to " + DestPosition.ToString(USCulture));
            string tcmd = ":05" + DestPosition.ToString(USCulture) + "#";
            tl.LogMessage(S, "SEND " + tcmd);
            bool response = Send(tcmd);
            Interfacemutex.ReleaseMutex();
            // Returns after the command is transmitted and a 25 ms pause, without waiting for the
            // motion to end; clients learn when it has finished by polling IsMoving.
            if (response)
            {
                tl.LogMessage(S, "success: sent OK");
                PauseForTime(0, 25);
                return;
            }
            tl.LogMessage(S, "fail: Send failed");
            objSerial.Connected = false;
            ConnectedState = false;
            throw new DriverException("ERROR 05: MOVE send fail");
        }

        #endregion

        #region Private properties and methods

        private void CheckConnected(string message)
        {
            // Throws NotConnectedException with the caller's message whenever ConnectedState is
            // false, regardless of the serial port's own flag.
            if (!IsConnected)
            {
                throw new NotConnectedException(message);
            }
        }

        #endregion
    }
}
