/*
 * Implements an ASCOM focuser driver that exchanges JSON objects with a focuser controller over a
 * serial port. The constructor loads settings from the ASCOM Profile store. Setting Connected
 * opens the port, runs an init handshake, and attaches the DataReceived handler only if the reply
 * mentions "version"; it then pushes the speed, holding-force and direction settings and requests
 * the position. Commands are written without waiting for an answer. Replies arrive later in
 * SerialPort_DataReceived, which updates the cached position, temperature and moving flag that the
 * property getters return. While connected, a 5-second timer requests the temperature.
 */
using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Utilities.Interfaces;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Collections;
using System.Globalization;
using System.Runtime.ConstrainedExecution;
using System.Threading;
using System.IO.Ports;
using System.Collections.Generic;
using System.Timers;
using System.Reflection;

namespace ASCOM.qfoc
{
    //
    // Your driver's DeviceID is ASCOM.qfoc.Focuser
    //
    // The Guid attribute sets the CLSID for ASCOM.qfoc.Focuser
    // The ClassInterface/None addribute prevents an empty interface called
    // _Focuser from being created and used as the [default] interface
    //
    [Guid("b58bf8ca-3db5-4b36-91cb-b44c91349dda")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Focuser : IFocuserV3
    {


        /// <summary>
        /// ASCOM Device Id for Focuser "ASCOM.qfoc.Focuser"
        /// </summary>
        internal static string driverID = "ASCOM.qfoc.Focuser";

        /// <summary>
        /// Returned by Description and used as the registration description in RegUnregASCOM.
        /// </summary>
        private static string driverDescription = "QFocuser-Ascom";

        /// <summary>
        /// Profile name for COMPort of focuser 
        /// </summary>
        internal static string comPortProfileName = "COM Port";

        /// <summary>
        /// Default comPort is "COM1" 
        /// </summary>
        internal static string comPortDefault = "COM1";

        /// <summary>
        /// General trace/logging state profile data name
        /// </summary>
        internal static string traceStateProfileName = "Trace Level";

        /// <summary>
        /// general trace/logging state default value
        /// </summary>
        internal static string traceStateDefault = "false";


        /// <summary>
        /// Profile key for the holding-force setting. Like the other boolean keys, its value is
        /// stored as text and parsed with Convert.ToBoolean in ReadProfile.
        /// </summary>
        internal static string keep_force_profile_name = "keep_force";

        /// <summary>
        /// Keep Force  Default value
        /// </summary>
        internal static string keep_force_profile_default = "false";


        /// <summary>
        /// Profile key for a one-shot position reset. When it is true at connect, reset_fmc is
        /// sent, and the flag is then cleared and saved, so later connects skip the reset.
        /// </summary>
        internal static string init_position_profile_name = "init_position";

        /// <summary>
        /// Init_position  Default value
        /// </summary>
        internal static string init_position_profile_default = "false";

        /// <summary>
        /// Profile key for motor direction reversal, sent as command 7 during connect.
        /// </summary>
        internal static string revert_dir_profile_name = "revert_dir";

        /// <summary>
        /// Revert_dir  Default value
        /// </summary>
        internal static string revert_dir_profile_default = "false";

        /// <summary>
        /// Profile key for high motor speed, which maps to speed value -2 in set_speed commands.
        /// </summary>
        internal static string speed_profile_name = "speed_high";
        internal static string speed_profile_default = "false";



        /// <summary>
        /// Profile key choosing which temperature field of a reply is used: o_t when true, c_t when
        /// false.
        /// </summary>
        internal static string out_ntc_profile_name = "out_ntc";

        /// <summary>
        /// out_ntc  Default value
        /// </summary>
        internal static string out_ntc_profile_default = "false";

        /// <summary>
        /// Profile key for the dialog language value. It is stored as a plain string and is only
        /// passed to and from the setup dialog.
        /// </summary>
        internal static string lang_name_profile_name = "lang_name";
        internal static string lang_name_profile_default = "false";


        /// <summary>
        /// Profile key for the step limit. Its default is 100000, and a stored value that is not an
        /// integer makes Convert.ToInt32 throw in ReadProfile, and so in the constructor.
        /// </summary>
        internal static string step_limit_profile_name = "step_limit";
        internal static string step_limit_profile_default = "100000";



        /// <summary>
        /// Focus  comPort
        /// </summary>
        internal static string comPort; // COM port name (if connected to a real focuser)

        /// <summary>
        /// Set true only after the whole connect sequence succeeds, and set false on disconnect.
        /// IsConnected and every connection check read this value, not the port's open state.
        /// </summary>
        private bool connectedState; // Local server's connected state
        private ASCOM.Utilities.Util utilities; // Private variable to hold an ASCOM Utilities object
        private ASCOM.Astrometry.AstroUtils.AstroUtils astroUtilities; // Private variable to hold an ASCOM AstroUtilities object to provide the Range method
        internal TraceLogger tl; // Local server's trace logger object for diagnostic log with information that you specify

        //Port status
        private SerialPort serialPort;
        /// <summary>
        /// Cached position, updated only by replies with idx 1 or 5 and by ResetCurrentPosToZero.
        /// It stays 0 until the first position reply arrives.
        /// </summary>
        private int focuserPosition = 0; // Class level variable to hold the current focuser position
        /// <summary>
        /// Overwritten with step_limit in ReadProfile, so MaxStep and MaxIncrement report the
        /// profile's limit rather than this initial value.
        /// </summary>
        private int focuserSteps = 1000000; // Maximum step size of the focuser
        /// <summary>
        /// Static, so every instance shares it, and each constructor assigns a new timer. Start and
        /// Stop in Connected therefore act on the timer created by the most recent constructor.
        /// </summary>
        private static System.Timers.Timer commonTimer;
        /// <summary>
        /// Degrees, derived from the controller's thousandths and rounded to one decimal. It reads
        /// 0 until the first temperature reply.
        /// </summary>
        private double lastTemperature;
        /// <summary>
        /// Set by Move; cleared by position replies, Halt, or Move when not connected.
        /// </summary>
        private bool is_focuser_moving;
        internal bool keep_force;
        internal bool init_position;
        internal bool revert_dir;
        internal bool speed_high;
        internal bool out_ntc;
        internal string lang_name;
        internal int step_limit;
        //
        // Constructor - Must be public for COM registration!
        //
        public Focuser()
        {
            // The logger must exist before ReadProfile, because ReadProfile sets tl.Enabled from
            // the profile.
            tl = new TraceLogger("", "qfoc");
            ReadProfile(); // Read device configuration from the ASCOM Profile store

            tl.LogMessage("Focuser", "Starting initialisation");

            connectedState = false; // Initialise connected to false
            utilities = new ASCOM.Utilities.Util(); //Initialise util object
            astroUtilities = new ASCOM.Astrometry.AstroUtils.AstroUtils(); // Initialise astro-utilities object

            //Port status
            serialPort = new SerialPort();
            // The pin-change handler only writes a log line.
            serialPort.PinChanged += new System.IO.Ports.SerialPinChangedEventHandler(SerialPort_PinChanged);
            System.Diagnostics.Trace.WriteLine("QFocuser [" + comPort + "] ["+ System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString() + "]["+System.Reflection.Assembly.GetExecutingAssembly().GetName().Version?.ToString()+"]");// test debug log
            Console.WriteLine("Data Received:" + "???");
            System.Diagnostics.Trace.WriteLine(System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString());
            // The timer is enabled from construction and fires every 5000 ms. OnTimedEvent writes
            // to the port only when connected, so it is harmless before Connected is set.
            commonTimer = new System.Timers.Timer(5000);
            commonTimer.Elapsed += OnTimedEvent;
            commonTimer.AutoReset = true;
            commonTimer.Enabled = true;

            is_focuser_moving = false;
            tl.LogMessage("Focuser", "Completed initialisation");
        }

        /// <summary>
        /// Runs on a timer thread and sends {"cmd_id":4,"cmd_name":"temp"}. The answer is not read
        /// here; it arrives as an idx 4 reply in SerialPort_DataReceived.
        /// </summary>
        private void OnTimedEvent(Object sender, ElapsedEventArgs e)
        {
            if (this.IsConnected == true)
            {
                Dictionary<string, object> ff = new Dictionary<string, object>() { { "cmd_id", 4 }, { "cmd_name", "temp"} };
                string jsonString = JsonConvert.SerializeObject(ff);
                Console.WriteLine(jsonString);
                // No terminator is written. The receiving side splits replies at the closing
                // brace.
                serialPort.Write(jsonString);
                System.Diagnostics.Trace.WriteLine(string.Format("QFocuser temperature :get"));
            }

        }

        private void SerialPort_PinChanged(object sender, System.IO.Ports.SerialPinChangedEventArgs e)
        {
            Console.WriteLine("pin changed" + e.EventType.ToString());
            System.Diagnostics.Trace.WriteLine("QFocuser pin changed" + e.EventType.ToString());
        }

        /// <summary>
        /// Reads one reply per event: ReadTo consumes bytes up to the first "}" and drops that
        /// delimiter, so it is appended back before parsing. Because ReadTimeout is never set,
        /// ReadTo waits with SerialPort's default infinite timeout. Parse errors, missing fields
        /// and failed casts all land in the catch, which only prints, so the cached state stays as
        /// it was.
        /// </summary>
        private void SerialPort_DataReceived(object sender, System.IO.Ports.SerialDataReceivedEventArgs e)
        {
            try
            {
                string jsonOutput = serialPort.ReadTo("}");
                jsonOutput += "}";
                Console.WriteLine("-  " + jsonOutput);
                JObject repJson = JObject.Parse(jsonOutput);
                System.Diagnostics.Trace.WriteLine(string.Format("QFocuser  {0}", jsonOutput));
                // Replies without an idx field are logged and discarded.
                if (repJson.ContainsKey("idx"))
                {
                    int resp_id = (int)repJson.GetValue("idx");
                    switch (resp_id)
                    {
                        // idx 1 and idx 5 are handled the same way. For example,
                        // {"idx":5,"pos":1200} makes Position return 1200 and IsMoving return
                        // false.
                        case 1:
                            {
                                focuserPosition = (int)repJson["pos"];
                                System.Diagnostics.Trace.WriteLine(string.Format("QFocuser focuserPosition :get  {0}", focuserPosition));
                                is_focuser_moving = false;
                            }
                            break;
                        // idx 2 and 3 are accepted and ignored.
                        case 2://run get
                            break;
                        case 3:
                            break;
                        case 4://get temp
                            {
                                // The field is chosen by out_ntc. For example,
                                // {"idx":4,"c_t":21537} with out_ntc false gives 21537 / 1000 =
                                // 21.537, which is then rounded below.
                                if (out_ntc)
                                {
                                    lastTemperature = (Double)(Double)repJson["o_t"] / 1000.0f;
                                }
                                else {
                                    lastTemperature = (Double)(Double)repJson["c_t"] / 1000.0f;
                                }
                                System.Diagnostics.Trace.WriteLine(string.Format("QFocuser lastTemperature :get  {0}", lastTemperature));
                                // Math.Round with a digit count rounds midpoints to even, so
                                // 21.537 becomes 21.5.
                                lastTemperature = (double)System.Math.Round(lastTemperature, 1);
                                System.Diagnostics.Trace.WriteLine(string.Format("QFocuser lastTemperature :get  {0}", lastTemperature));
                            }
                            break;
                        case 5:
                            {
                                focuserPosition = (int)repJson["pos"];
                                System.Diagnostics.Trace.WriteLine(string.Format("QFocuser focuserPosition :get  {0}", focuserPosition));
                                is_focuser_moving = false;
                            }
                            break;
                        default:
                            break;
                    }
                }
                else
                {
                    System.Diagnostics.Trace.WriteLine(string.Format("QFocuser ignore response {0}", jsonOutput));
                }

            }
            catch (Exception ex)
            {
                Console.WriteLine("-  " + ex.Message);
            }
        }

        //
        // PUBLIC COM INTERFACE IFocuserV3 IMPLEMENTATION
        //



        #region Common properties and methods.


        public void SetupDialog()
        {
            // The dialog gets copies of the settings and changes the driver only if OK is pressed.
            using (SetupDialogForm F = new SetupDialogForm(tl))
            {

                F.driver_keep_force = this.keep_force;
                F.driver_init_position = this.init_position;
                // This overrides the value copied on the line before, so the reset option always
                // opens unchecked. On OK, whatever the dialog holds replaces the field.
                F.driver_init_position = false;
                F.driver_revert_dir = this.revert_dir;
                F.driver_speed_high = this.speed_high;
                F.driver_out_ntc = this.out_ntc;
                F.driver_lang_name = this.lang_name;
                F.driver_step_limit = this.step_limit;
                // The dialog gets the connection state and a reference to this driver instance.
                F.driver_connected = this.IsConnected;
                F.driver_entity = this;
                F.setUI();

                System.Windows.Forms.DialogResult result = F.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK)
                {

                    // Changes made here take effect on the next connect, because the settings are
                    // only sent to the controller in the Connected setter. step_limit is copied
                    // back, but focuserSteps is not updated until ReadProfile runs again.
                    this.keep_force = F.driver_keep_force;
                    this.init_position = F.driver_init_position;
                    this.revert_dir = F.driver_revert_dir;
                    this.speed_high = F.driver_speed_high;
                    this.out_ntc = F.driver_out_ntc;
                    this.lang_name = F.driver_lang_name;
                    this.step_limit = F.driver_step_limit;

                    // Runs only on OK, so Cancel leaves both the fields and the profile as they
                    // were.
                    WriteProfile(); // Persist device configuration values to the ASCOM Profile store
                    System.Diagnostics.Trace.WriteLine("qfoc" + comPort);
                }
            }

           

        }

        /// <summary>
        /// An empty list means no action names are supported, and Action throws for every name.
        /// </summary>
        public ArrayList SupportedActions
        {
            get
            {
                tl.LogMessage("SupportedActions Get", "Returning empty arraylist");
                return new ArrayList();
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            LogMessage("", "Action {0}, parameters {1} not implemented", actionName, actionParameters);
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        /// <summary>
        /// The connection check comes first, so a disconnected caller gets NotConnectedException
        /// instead of MethodNotImplementedException.
        /// </summary>
        public void CommandBlind(string command, bool raw)
        {
            CheckConnected("CommandBlind");
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            CheckConnected("CommandBool");
            throw new ASCOM.MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw)
        {
            CheckConnected("CommandString");
            // it's a good idea to put all the low level communication with the device here,
            // then all communication calls this function
            // you need something to ensure that only one command is in progress at a time

            throw new ASCOM.MethodNotImplementedException("CommandString");
        }

        /// <summary>
        /// Sets tl and the utility objects to null, so members that log through tl cannot be used
        /// after this call.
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
            serialPort.Close();
        }

        /// <summary>
        /// The getter reports connectedState through IsConnected.
        /// </summary>
        public bool Connected
        {
            get
            {
                LogMessage("Connected", "Get {0}", IsConnected);
                return IsConnected;
            }
            set
            {
                tl.LogMessage("Connected", "Set {0}", value);
                // Setting the current state again does nothing, so a repeated true neither reopens
                // the port nor repeats the handshake.
                if (value == IsConnected)
                    return;

                if (value)
                {
                    LogMessage("Connected Set", "Connecting to port {0}", comPort);

                    // The port name comes from the profile and the baud rate is fixed at 9600.
                    // Other port settings are SerialPort's defaults of 8 data bits, no parity and
                    // one stop bit.
                    serialPort.PortName = comPort;
                    serialPort.BaudRate = 9600;

                    try
                    {
                        serialPort.Open();
                        // The input buffer is drained twice, 300 ms apart, to discard bytes
                        // received on open before the handshake reply is read.
                        string respString = serialPort.ReadExisting();
                        System.Console.WriteLine(string.Format("QFocuser connect : skip error String {0}", respString));
                        System.Diagnostics.Trace.WriteLine(string.Format("QFocuser connect : skip error String {0}", respString));
                        Thread.Sleep(300);
                        respString = serialPort.ReadExisting();
                        System.Console.WriteLine(string.Format("QFocuser connect : skip error String {0}", respString));
                        System.Diagnostics.Trace.WriteLine(string.Format("QFocuser connect : skip error String {0}", respString));

                        // version check 
                        Dictionary<string, object> jsonDict = new Dictionary<string, object>() { { "cmd_id", 1 }, { "cmd_name", "init" } };
                        string jsonString_ver = JsonConvert.SerializeObject(jsonDict);
                        Console.WriteLine(jsonString_ver);
                        serialPort.Write(jsonString_ver);
                        Thread.Sleep(300);
                        System.Console.WriteLine("timeout = " + serialPort.ReadTimeout.ToString());
                        string jsonOutput = serialPort.ReadExisting();
                        System.Diagnostics.Trace.WriteLine(string.Format("QFocuser connect : version check {0}", jsonOutput));
                        if (jsonOutput.Contains("version"))
                        {
                            // The handler is attached only after the handshake, so the handshake
                            // reply is read synchronously here and is not consumed by the handler.
                            serialPort.DataReceived += new System.IO.Ports.SerialDataReceivedEventHandler(SerialPort_DataReceived);
                        }
                        else
                        {
                            // On failure the port closes, connectedState stays false, and the
                            // setter returns after showing a message box.
                            System.Diagnostics.Trace.WriteLine(string.Format("QFocuser connect : version check error {0}", jsonOutput));
                            serialPort.Close();
                            MessageBox.Show("QFocuser version  check failed [" + jsonOutput + "] \r\n port:" + comPort);
                            return;
                        }

                        // This reset_fmc carries no init_val. The flag is cleared and saved right
                        // away, so the reset happens on only one connect.
                        if (init_position)
                        {
                            //reset focus
                            Dictionary<string, object> fd = new Dictionary<string, object>() { { "cmd_id", 11 }, { "cmd_name", "reset_fmc" } };
                            string jsonString_fd = JsonConvert.SerializeObject(fd);
                            Console.WriteLine(jsonString_fd);
                            System.Diagnostics.Trace.WriteLine(string.Format("QFocuser connect : reset_fmc"));
                            serialPort.Write(jsonString_fd);
                            this.init_position = false;
                            WriteProfile(); // Persist device configuration values to the ASCOM Profile store
                            Thread.Sleep(200);
                        }

                        //motor speed set
                        Dictionary<string, object> fs = new Dictionary<string, object>() { { "cmd_id", 13 }, { "cmd_name", "set_speed" }, {"speed", speed_high?-2:0} };
                        string jsonString_fs = JsonConvert.SerializeObject(fs);
                        Console.WriteLine(jsonString_fs);
                        System.Diagnostics.Trace.WriteLine(string.Format("QFocuser connect : set_speed"));
                        serialPort.Write(jsonString_fs);
                        // This clears init_position in memory on every successful connect. It is
                        // written to the profile only inside the reset branch above.
                        this.init_position = false;
                        Thread.Sleep(200);

                        //keep_force
                        Dictionary<string, object> fk = new Dictionary<string, object>() { { "cmd_id", 12 }, { "cmd_name", "keep_force" }, { "force", keep_force?1:0 } };
                        string jsonString_fk = JsonConvert.SerializeObject(fk);
                        Console.WriteLine(jsonString_fk);
                        serialPort.Write(jsonString_fk);
                        System.Diagnostics.Trace.WriteLine(string.Format("QFocuser connect : keep_force"));
                        Thread.Sleep(100);

                        //revert_dir
                        Dictionary<string, object> fr = new Dictionary<string, object>() { { "cmd_id", 7 },  { "rev", revert_dir?1:0 } };
                        string jsonString_fr = JsonConvert.SerializeObject(fr);
                        Console.WriteLine(jsonString_fr);
                        serialPort.Write(jsonString_fr);
                        System.Diagnostics.Trace.WriteLine(string.Format("QFocuser connect : revert dir"));
                        Thread.Sleep(100);
                    }
                    catch (Exception ex)
                    {
                        // Any exception during open, handshake or setup ends here. Removing a
                        // handler that was never added does nothing, and removal works with a new
                        // delegate because delegates compare by target and method. The port closes
                        // and connectedState stays false.
                        System.Diagnostics.Trace.WriteLine(string.Format("QFocuser connect :  error {0} port{1}", ex.Message, comPort));
                        serialPort.DataReceived -= new System.IO.Ports.SerialDataReceivedEventHandler(SerialPort_DataReceived);
                        serialPort.Close();
                        MessageBox.Show("QFocuser Connect failed " + ex.Message + " \r\n port:" + comPort);
                        return;
                    }

                    System.Diagnostics.Trace.WriteLine(string.Format("QFocuser connect : success  port{0}",  comPort));
                    // Set only after the whole sequence succeeds, so Move and CheckConnected
                    // refuse commands until this point.
                    connectedState = true;
                    LogMessage("Connected Set", "Connecting to port {0}", comPort);


                    //get position
                    Dictionary<string, object> d = new Dictionary<string, object>() { { "cmd_id", 5 }, { "cmd_name", "pos" } };
                    string jsonString = JsonConvert.SerializeObject(d);
                    Console.WriteLine(jsonString);
                    serialPort.Write(jsonString);

                    // The timer is already enabled by the constructor; Start makes sure it runs
                    // while connected.
                    commonTimer.Start();
                }
                else
                {
                    // Order on disconnect: stop the temperature requests, wait 200 ms, detach the
                    // handler, close the port, then clear the state.
                    commonTimer.Stop();
                    Thread.Sleep(200);
                    serialPort.DataReceived -= new System.IO.Ports.SerialDataReceivedEventHandler(SerialPort_DataReceived);
                    serialPort.Close();
                    connectedState = false;
                    LogMessage("Connected Set", "Disconnecting from port {0}", comPort);
                }
            }
        }

        public string Description
        {
            get
            {
                tl.LogMessage("Description Get", driverDescription);
                return driverDescription;
            }
        }

        public string DriverInfo
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverInfo = "Information about the driver itself. Version: " + String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                tl.LogMessage("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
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
                LogMessage("InterfaceVersion Get", "3");
                // Reports interface version 3, matching IFocuserV3.
                return Convert.ToInt16("3");
            }
        }

        public string Name
        {
            get
            {
                // For example, port COM3 gives "QFocuser: COM3".
                string name = "QFocuser: " + comPort;
                tl.LogMessage("Name Get", name);
                return name;
            }
        }

        #endregion

        #region IFocuser Implementation

        public bool Absolute
        {
            get
            {
                tl.LogMessage("Absolute Get", true.ToString());
                // Because this is always true, Move always sends the absolute runto command.
                return true; // This is an absolute focuser
            }
        }

        /// <summary>
        /// The flag is cleared before the stop command is written, so IsMoving reads false at once.
        /// A later position reply clears it again.
        /// </summary>
        public void Halt()
        {
            System.Diagnostics.Trace.WriteLine(string.Format("QFocuser  Halt"));
            is_focuser_moving = false;
            Dictionary<string, object> d = new Dictionary<string, object>() { { "cmd_id", 3 }, { "cmd_name", "stop" } };
            string jsonString = JsonConvert.SerializeObject(d);
            Console.WriteLine(jsonString);
            serialPort.Write(jsonString);
        }
        

        public bool IsMoving
        {
            get
            {
                tl.LogMessage("IsMoving Get", is_focuser_moving.ToString());
                return is_focuser_moving; // Cleared when the controller reports the position
            }
        }

        /// <summary>
        /// Forwards to Connected, so it uses the same connect and disconnect sequence.
        /// </summary>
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

        /// <summary>
        /// Equals step_limit from the profile, 100000 by default, the same value as MaxStep.
        /// </summary>
        public int MaxIncrement
        {
            get
            {
                tl.LogMessage("MaxIncrement Get", this.focuserSteps.ToString());
                return this.focuserSteps; // Maximum change in one move
            }
        }

        public int MaxStep
        {
            get
            {
                tl.LogMessage("MaxStep Get", this.focuserSteps.ToString());
                return this.focuserSteps; // Maximum extent of the focuser, taken from the step limit
            }
        }

        /// <summary>
        /// The limit check uses the absolute value. With step_limit 100000, Move(150000) and
        /// Move(-150000) are only logged: no exception is thrown and IsMoving is unchanged. When
        /// connected, the command is {"cmd_id":6,"cmd_name":"runto","tar":Position}, and IsMoving
        /// stays true until a position reply arrives.
        /// </summary>
        public void Move(int Position)
        {
            if (System.Math.Abs(Position) > step_limit) {
                tl.LogMessage(string.Format("MaxStep limit :{0} < ",step_limit), Position.ToString());
                System.Diagnostics.Trace.WriteLine(string.Format("move [{0}]   skip: step_limit is {1}", Position,step_limit));
            }
            else
            {
                System.Diagnostics.Trace.WriteLine(string.Format("move [{0}] ", Position));
                tl.LogMessage("Move", Position.ToString());
                if (connectedState)
                {
                    this.is_focuser_moving = true;
                    int dirol = Position >= 0 ? 1 : -1;
                    Dictionary<string, object> d = new Dictionary<string, object>() {};
                    if (this.Absolute)
                    {
                        d.Add("cmd_id", 6); d.Add("cmd_name", "runto");d.Add("tar", Position);
                    }
                    else
                    {
                        d.Add("cmd_id", 2); d.Add("cmd_name", "run"); d.Add("tar", Position); d.Add("dir", dirol);
                    }
                    string jsonString = JsonConvert.SerializeObject(d);
                    Console.WriteLine(jsonString);
                    serialPort.Write(jsonString);
                }
                else
                {
                    // When not connected, the moving flag is cleared before NotConnectedException
                    // is thrown.
                    this.is_focuser_moving = false;
                    throw new ASCOM.NotConnectedException();
                }
            }
        }
        /// <summary>
        /// Sets the current focuser position to the given value
        /// </summary>
        /// <param name="init_val"></param>
        public void ResetCurrentPosToZero(int init_val)
        {
            // Unlike the reset sent at connect, this one carries init_val.
            Dictionary<string, object> fd = new Dictionary<string, object>() { { "cmd_id", 11 }, { "cmd_name", "reset_fmc" },{ "init_val", init_val } };
            string jsonString = JsonConvert.SerializeObject(fd);
            Console.WriteLine(jsonString);
            System.Diagnostics.Trace.WriteLine(string.Format("QFocuser connect : reset_fmc"));
            serialPort.Write(jsonString);
            Thread.Sleep(200);
            // The cached position is set after a 200 ms pause without waiting for a reply. For
            // example, init_val 5000 makes Position return 5000 immediately.
            this.focuserPosition = init_val;
        }
        /// <summary>
        /// Sends the same set_speed command as connect. It does not change speed_high or the
        /// profile, but it does clear init_position in memory.
        /// </summary>
        public void SetMotorSpeed(bool high_speed_param)
        {
            Dictionary<string, object> fs = new Dictionary<string, object>() { { "cmd_id", 13 }, { "cmd_name", "set_speed" }, { "speed", high_speed_param ? -2 : 0 } };
            string jsonString_fs = JsonConvert.SerializeObject(fs);
            Console.WriteLine(jsonString_fs);
            System.Diagnostics.Trace.WriteLine(string.Format("QFocuser connect : set_speed"));
            serialPort.Write(jsonString_fs);
            this.init_position = false;
            Thread.Sleep(200);

        }

        /// <summary>
        /// Returns the cached value without any serial traffic. It changes only when a reply or
        /// ResetCurrentPosToZero updates it.
        /// </summary>
        public int Position
        {
            get
            {
                return this.focuserPosition; // Return the focuser position
            }
        }

        /// <summary>
        /// Throws for every call, so clients cannot read a step size.
        /// </summary>
        public double StepSize
        {
            get
            {
                tl.LogMessage("StepSize Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("StepSize", false);
            }
        }

        /// <summary>
        /// The getter always reports false and the setter always throws.
        /// </summary>
        public bool TempComp
        {
            get
            {
                tl.LogMessage("TempComp Get", false.ToString());
                return false; // This focuser does not have temperature compensation
            }
            set
            {
                tl.LogMessage("TempComp Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("TempComp", false);
            }
        }

        /// <summary>
        /// Returns out_ntc, which is the same flag that chooses the o_t field for Temperature.
        /// </summary>
        public bool TempCompAvailable
        {
            get
            {
                tl.LogMessage("TempCompAvailable Get", true.ToString());
                return this.out_ntc;
            }
        }

        /// <summary>
        /// Returns the value cached from the latest idx 4 reply. While connected it is refreshed
        /// about every 5 seconds.
        /// </summary>
        public double Temperature
        {
            get
            {
                return lastTemperature;
            }
        }

        #endregion

        #region ASCOM Registration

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
            // The device type must be set before Register or Unregister, because it selects the
            // focuser section of the ASCOM profile.
            using (var P = new ASCOM.Utilities.Profile())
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
        /// Called when the assembly is registered for COM. The Type argument is not used.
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

        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development

        /// <summary>
        /// Returns true if there is a valid connection to the driver hardware
        /// </summary>
        private bool IsConnected
        {
            // Reflects the driver's own flag only, not whether the port is currently open.
            get
            {
                return connectedState;
            }
        }

        /// <summary>
        /// Use this function to throw an exception if we aren't connected to the hardware
        /// </summary>
        /// <param name="message"></param>
        private void CheckConnected(string message)
        {
            // Throws with the caller's name as the message whenever connectedState is false.
            if (!IsConnected)
            {
                throw new NotConnectedException(message);
            }
        }

        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        internal void ReadProfile()
        {

            // Each value is read as text with its default string. Convert.ToBoolean accepts "True"
            // or "false" in any case and throws on any other text.
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Focuser";
                tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, string.Empty, traceStateDefault));
                comPort = driverProfile.GetValue(driverID, comPortProfileName, string.Empty, comPortDefault);
                this.keep_force = Convert.ToBoolean(driverProfile.GetValue(driverID, keep_force_profile_name, string.Empty, keep_force_profile_default));
                this.init_position = Convert.ToBoolean(driverProfile.GetValue(driverID, init_position_profile_name, string.Empty, init_position_profile_default));
                this.revert_dir = Convert.ToBoolean(driverProfile.GetValue(driverID, revert_dir_profile_name, string.Empty, revert_dir_profile_default));
                this.speed_high= Convert.ToBoolean(driverProfile.GetValue(driverID, speed_profile_name, string.Empty, speed_profile_default));
                this.out_ntc = Convert.ToBoolean(driverProfile.GetValue(driverID, out_ntc_profile_name, string.Empty, out_ntc_profile_default));
                this.lang_name = driverProfile.GetValue(driverID, lang_name_profile_name, string.Empty, lang_name_profile_default);
                this.step_limit = Convert.ToInt32(driverProfile.GetValue(driverID, step_limit_profile_name, string.Empty, step_limit_profile_default));
                // Copies the step limit so that MaxStep and MaxIncrement follow the profile
                // setting.
                this.focuserSteps = this.step_limit;
            }
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal void WriteProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Focuser";
                // Booleans are written with ToString as "True" or "False", which ReadProfile reads
                // back with Convert.ToBoolean.
                driverProfile.WriteValue(driverID, traceStateProfileName, tl.Enabled.ToString());
                driverProfile.WriteValue(driverID, comPortProfileName, comPort.ToString());
                driverProfile.WriteValue(driverID, keep_force_profile_name, keep_force.ToString());
                driverProfile.WriteValue(driverID, init_position_profile_name, init_position.ToString());
                driverProfile.WriteValue(driverID, revert_dir_profile_name, revert_dir.ToString());
                driverProfile.WriteValue(driverID, speed_profile_name, speed_high.ToString());
                driverProfile.WriteValue(driverID, out_ntc_profile_name, out_ntc.ToString());
                driverProfile.WriteValue(driverID, lang_name_profile_name, lang_name);
                driverProfile.WriteValue(driverID, step_limit_profile_name, step_limit.ToString());
            }
        }

        /// <summary>
        /// Log helper function that takes formatted strings and arguments
        /// </summary>
        /// <param name="identifier"></param>
        /// <param name="message"></param>
        /// <param name="args"></param>
        internal void LogMessage(string identifier, string message, params object[] args)
        {
            // The message is a composite format string, so literal braces in it must be doubled,
            // and each {n} needs a matching argument.
            var msg = string.Format(message, args);
            tl.LogMessage(identifier, msg);
        }
        #endregion
    }
}
