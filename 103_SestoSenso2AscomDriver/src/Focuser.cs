using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using System.Globalization;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;

using ASCOM.Utilities.Interfaces;
using Microsoft.Win32;

namespace SestoSenso2AscomDriver
{
    //
    // The ClassInterface/None attribute prevents an empty interface
    // from being created and used as the [default] interface
    //

    [Guid("9E764E59-36E1-4B86-96DA-EA8EEB62AA86")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Focuser : IFocuserV3
    {
        /// <summary>
        /// ASCOM DeviceID (COM ProgID) for this driver.
        /// The DeviceID is used by ASCOM applications to load the driver at runtime.
        /// </summary>
        internal static string driverID = "SestoSenso2AscomDriver.Focuser";

        private int VERSION_MAJOR = 1;
        private int VERSION_MINOR = 3;
        private string VERSION_STR = "1.3";
        bool versionWarningShown = false;

        /// <summary>
        /// Driver description that displays in the ASCOM Chooser.
        /// </summary>
        private static string driverDescription = "SESTO SENSO 2 ASCOM driver V1.3";

        internal static string comPortProfileName = "COM Port"; // Constants used for Profile persistence
        internal static string comPortDefault = "COM1";
        internal static string traceEnabledProfileName = "Log Enabled";
        internal static string comPort; // Variables to hold the current device configuration
        internal static bool traceEnabled;

        /// <summary>
        /// One port object per driver instance, made by InitSerial in the constructor.
        /// </summary>
        public Serial serial = null;
        private SetupDialogForm setupDialog = null;

        /// <summary>
        /// Private variable to hold the connected state
        /// </summary>
        private bool connectedState;
        private Util utilities;
        private AstroUtils astroUtilities;
        internal TraceLogger tl;
        private System.Globalization.CultureInfo culture;
        private string[] commandQueue;
        private int commandQueueLen = 0; // FIFO command queue, need to be send serially to the COM port
        private System.Threading.Thread serialReadThread = null;
        private bool stopSerial = false;
        private bool motorMoving = true;
        private bool gotFirstAnswer = false;
        private int focuserPosition = 0;
        private int focuserMinPos = 0;
        private int focuserMaxPos = 1000000;
        private bool waitingAnswer = false;
        private double lastTemperature = 99.99;
        // commands are sent serially to avoid splitting each commands (as the device doesn't return 1 anwser per command)

        /// <summary>
        /// Initializes a new instance of the <see cref="Focuser"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public Focuser()
        {
            // The profile must be read first because traceEnabled and comPort are used just below.
            ReadProfile(); // Read device configuration from the ASCOM Profile store

            tl = new TraceLogger(null, "SestoSenso2");
            tl.Enabled = traceEnabled;
            tl.LogMessage("Focuser", "Starting initialisation");

            InitSerial();
            // "COM5" becomes 5. A name that is not "COM" followed by digits makes int.Parse throw,
            // and construction fails.
            serial.Port = int.Parse(comPort.Replace("COM", ""));
            serial.PortName = comPort;
            // Built with useUserOverride false so user locale settings cannot change the number
            // format.
            culture = new CultureInfo("en-US", false);
            culture.NumberFormat.NumberDecimalSeparator = ".";

            connectedState = false; // Initialise connected to false
            gotFirstAnswer = false;
            utilities = new Util(); //Initialise util object
            astroUtilities = new AstroUtils(); // Initialise astro utilities object

            tl.LogMessage("Focuser", "Completed initialisation");
        }

        //
        // PUBLIC COM INTERFACE IFocuserV3 IMPLEMENTATION
        //

        #region Common properties and methods.


        public void SetupDialog()
        {
            using (setupDialog = new SetupDialogForm())
            {
                var result = setupDialog.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    WriteProfile(); // Persist device configuration values to the ASCOM Profile store
                    // A changed port drops the connected state. The new port is only opened on the
                    // next Connected = true.
                    if(!comPort.Equals(serial.PortName))
                    {
                        connectedState = false;
                        gotFirstAnswer = false;
                        // Only the name is updated here; serial.Port still holds the number parsed
                        // at construction.
                        serial.PortName = comPort;
                    }
                }
            }
            setupDialog = null;
        }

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

        public void CommandBlind(string command, bool raw)
        {
            CheckConnected("CommandBlind");
            this.CommandString(command, raw);
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            CheckConnected("CommandBool");
            string ret = CommandString(command, raw);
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

        public void Dispose()
        {
            // The serial link is closed first: the reader thread logs until it has stopped.
            CloseSerial();

            // Clean up the tracelogger and util objects
            tl.Enabled = false;
            tl.Dispose();
            tl = null;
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
                tl.LogMessage("Connected", "Set {0}", value);
                if (value == IsConnected)
                    return;

                if (value)
                {
                    // Up to three connection attempts, with a one second pause after each failure.
                    // The reader thread is stopped before every attempt and started once the port is open.
                    for(int i=0;i<3;i++)
                    {
                        bool error = false;
                        gotFirstAnswer = false;
                        // The port is closed and the reader joined before reopening, so no reader
                        // is still running on the previous connection.
                        serial.Connected = false;
                        StopSerialTask();
                        LogMessage("Connected Set", "Connecting to port {0}", comPort);
                        try
                        {
                            // Must be set before the commands below are queued, because
                            // EnqueueCommand drops anything sent while connectedState is false.
                            connectedState = true;
                            serial.Connected = true;
                            // if focuser is busy, a direct position request may take a while
                            // and driver connection would be failing, so use EnqueueCommandQueryPosition()
                            EnqueueCommandQueryPosition();
                            // include a request on temperature as well, it could be useful
                            EnqueueCommand("{\"req\":{\"get\":{\"EXT_T\":\"\"}}}");
                        }
                        catch (Exception err)
                        {
                            tl.LogMessage("Focuser", "Failed to connect serial (" + err.ToString() + ")");
                            Thread.Sleep(1000);
                            connectedState = false;
                            error = true;
                        }
                        // The reader is started after the initial requests are queued, so their
                        // replies are picked up by the new thread.
                        if(!error)
                        {
                            StartSerialTask();
                            LogMessage("Connected Set", "Connected");
                            break;
                        }
                    }
                }
                else
                {
                    serial.Connected = false;
                    connectedState = false;
                    gotFirstAnswer = false;
                    // Port and state are cleared before the thread is joined, so the reader's next
                    // pass skips reading.
                    StopSerialTask();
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
                string driverInfo = "Information about the driver itself. Version: " + String.Format(CultureInfo.InvariantCulture, "{0}.{1}", VERSION_MAJOR, VERSION_MINOR);
                tl.LogMessage("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                string driverVersion = String.Format(CultureInfo.InvariantCulture, "{0}.{1}", VERSION_MAJOR, VERSION_MINOR);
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
                return Convert.ToInt16("3");
            }
        }

        public string Name
        {
            get
            {
                string name = "SestoSenso2 ASCOM driver";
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
                return true; // This is an absolute focuser
            }
        }

        public void Halt()
        {
            tl.LogMessage("Halt", "Execute");
            // The abort goes through the same queue as every other command, so it is not sent
            // ahead of earlier queued requests.
            EnqueueCommand("{\"req\":{\"cmd\":{\"MOT1\":{\"MOT_ABORT\":\"\"}}}}");
        }

        public bool IsMoving
        {
            get
            {
                tl.LogMessage("IsMoving Get", motorMoving.ToString());
                return motorMoving;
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
                this.Connected = value;
            }
        }

        public int MaxIncrement
        {
            get
            {
                // Waits at most 200 × 10 ms = 2 s for the first reply. If none arrives, the
                // defaults 0 and 1000000 give 1000000.
                for(int i=0;i<200;i++)
                {
                    if(gotFirstAnswer)
                        break;
                    Thread.Sleep(10);
                }
                tl.LogMessage("MaxIncrement Get", (focuserMaxPos - focuserMinPos).ToString());
                return focuserMaxPos - focuserMinPos; // Maximum change in one move
            }
        }

        public int MaxStep
        {
            get
            {
                // Same 2 s wait as MaxIncrement, so both report the same range.
                for(int i=0;i<200;i++)
                {
                    if(gotFirstAnswer)
                        break;
                    Thread.Sleep(10);
                }
                tl.LogMessage("MaxStep Get", (focuserMaxPos - focuserMinPos).ToString());
                return focuserMaxPos - focuserMinPos; // Maximum extent of the focuser
            }
        }

        public void Move(int Position)
        {
            tl.LogMessage("Move", Position.ToString());
            // Set at once so IsMoving reads true before the next poll reports BUSY from the
            // device.
            motorMoving = true;
            // The target is sent as a plain integer with no range check against focuserMinPos or
            // focuserMaxPos.
            EnqueueCommand("{\"req\":{\"cmd\":{\"MOT1\":{\"GOTO\":" + Position.ToString() + "}}}}");
        }

        public int Position
        {
            get
            {
                // Returns the last polled value, so it can lag the device by up to about one
                // second.
                return focuserPosition; // Return the focuser position
            }
        }

        public double StepSize
        {
            get
            {
                tl.LogMessage("StepSize Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("StepSize", false);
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
                // Temperature compensation is not available in this driver
                tl.LogMessage("TempCompAvailable Get", false.ToString());
                return false;
            }
        }

        public double Temperature
        {
            get
            {
                // Returns 99.99 until the first temperature reply has been parsed.
                tl.LogMessage("Temperature Get", lastTemperature.ToString());
                return lastTemperature;
            }
        }
        #endregion

        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development

        #region ASCOM Registration

        // Register or unregister driver for ASCOM. This is harmless if already
        // registered or unregistered. 
        //
        // ASCOM Device Drivers need additional entries in the Windows registry
        // to show in the ASCOM Chooser.
        private static void RegUnregASCOM(bool bRegister)
        {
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
                return connectedState;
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
        internal void ReadProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Focuser";
                comPort = driverProfile.GetValue(driverID, comPortProfileName, string.Empty, comPortDefault);
                try
                {
                    // A stored value that is not a valid boolean falls back to logging off instead
                    // of failing construction.
                    traceEnabled = Convert.ToBoolean(driverProfile.GetValue(driverID, traceEnabledProfileName, string.Empty, "False"));
                }
                catch(Exception)
                {
                    traceEnabled = false;
                }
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
                driverProfile.WriteValue(driverID, comPortProfileName, comPort.ToString());
                driverProfile.WriteValue(driverID, traceEnabledProfileName, traceEnabled.ToString());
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
            // Formatting uses the current culture, and a message with braces but no matching args
            // throws FormatException.
            var msg = string.Format(message, args);
            tl.LogMessage(identifier, msg);
        }
        #endregion

        #region Serial Support
        /// <summary>
        /// Set Serial object
        /// </summary>
        private void InitSerial()
        {
            tl.LogMessage("Focuser", "InitSerial start");
            // Fixed capacity of 32 pending commands, each slot starting as an empty string.
            commandQueue = new string[32];
            for(int i=0;i<32;i++)
                commandQueue[i] = "";
            waitingAnswer = false;
            commandQueueLen = 0;
            connectedState = false;
            gotFirstAnswer = false;
            serial = new Serial();
            serial.Speed = SerialSpeed.ps115200;
            serial.Parity = SerialParity.None;
            serial.DataBits = 8;
            serial.StopBits = SerialStopBits.One;
            serial.Handshake = SerialHandshake.None;
            // The 500 ms receive timeout keeps the reader loop responsive to stopSerial.
            serial.ReceiveTimeoutMs = 500;
            // The reader stays stopped until StartSerialTask clears this flag.
            stopSerial = true;
        }

        /// <summary>
        /// Start serial reader thread
        /// </summary>
        private void StartSerialTask()
        {
            stopSerial = false;
            serialReadThread = new Thread(SerialReader);
            serialReadThread.Start();
        }

        /// <summary>
        /// Stop serial reader thread
        /// </summary>
        private void StopSerialTask()
        {
            stopSerial = true;
            if(serialReadThread!=null)
            {
                // Join blocks until the reader sees stopSerial, which can take up to one receive
                // timeout.
                serialReadThread.Join();
                serialReadThread = null;
            }
        }

        /// <summary>
        /// Destroy serial object
        /// </summary>
        private void CloseSerial()
        {
            StopSerialTask();
            serial.Connected = false;
            serial.Dispose();
            serial = null;
        }

        // the SestoSenso2 device returns multiple messages each touch,
        // and we cannot split the answer at sender side

        /// <summary>
        /// Enqueue a command
        /// </summary>
        /// <param name="cmd">Command to be sent to SestoSenso2 device</param>
        private void EnqueueCommand(string cmd)
        {
            // Dispose sets serial to null, and later calls from the reader must not touch it.
            if (serial == null) // this is to avoid Transmit() being called somewhere
                return;
            if (connectedState == false)
                return;
            tl.LogMessage("Focuser", "Enqueue command(2) <" + cmd + ">");
            // When no answer is pending the command goes straight to the port; otherwise it waits
            // in the queue.
            if (waitingAnswer == false)
            {
                tl.LogMessage("Focuser", "Send command to SestoSenso2: " + cmd);
                try
                {
                    serial.Transmit(cmd);
                }
                catch (ASCOM.NotConnectedException)
                {
                    tl.LogMessage("Focuser", "Transmit failed, not connected");
                    waitingAnswer = false;
                }
                catch (Exception e)
                {
                    tl.LogMessage("Focuser", "Error3: " + e.ToString());
                    waitingAnswer = false;
                }
            }
            else
            {
                if (commandQueueLen >= 32)
                    commandQueueLen = 0;
                commandQueue[commandQueueLen] = cmd;
                commandQueueLen++;
            }
        }

        /// <summary>
        /// Read JSon answer from SestoSenso2 device
        /// </summary>
        private void ParseString(string s)
        {
            // {"res":{"get":{"MOT1":{"ABS_POS":-2147483648}}}}
            // {"res":{"get":{"EXT_T":12.47}}}
            tl.LogMessage("Focuser", "Received answer from SestoSenso2: " + s);
            dynamic o;
            try
            {
                o = JObject.Parse(s);
            }
            catch (Exception)
            {
                tl.LogMessage("Focuser", "Json parse error");
                return;
            }

            // temperature is there?
            string t = (string)o?.res?.get?.EXT_T;
            if (t != null)
            {
                // Uses the en-US culture with '.' so "12.47" parses the same under any system
                // locale. If parsing fails, TryParse leaves lastTemperature at 0.
                double.TryParse(t, NumberStyles.Number, culture, out lastTemperature);
                // Only a temperature reply sets gotFirstAnswer, which MaxStep and MaxIncrement
                // wait on.
                gotFirstAnswer = true;
            }
            else
            {
                // focuser position is there?
                int? pos = (int?)o?.res?.get?.MOT1?.ABS_POS;
                if (pos != null)
                {
                    // Position, limits and busy state come together in the reply to the MOT1
                    // query.
                    focuserPosition = (int)pos;

                    int? min = (int?)o?.res?.get?.MOT1?.CAL_MINPOS;
                    if (min != null)
                        focuserMinPos = (int)min;

                    int? max = (int?)o?.res?.get?.MOT1?.CAL_MAXPOS;
                    if (max != null)
                    {
                        focuserMaxPos = (int)max;
                    }
                    // Equal minimum and maximum are treated as an uncalibrated range and reported
                    // as 0..0, so MaxStep returns 0.
                    if(focuserMinPos == focuserMaxPos)
                    {
                        focuserMinPos = 0;
                        focuserMaxPos = 0;
                    }

                    int? status = (int?)o?.res?.get?.MOT1?.STATUS?.BUSY;
                    // A missing BUSY field counts as stopped, and any nonzero value counts as
                    // moving.
                    motorMoving = (status == null) ? false : (status != 0);

                    // request temperature too
                    EnqueueCommand("{\"req\":{\"get\":{\"EXT_T\":\"\"}}}");
                }
                string v = (string)o?.res?.get?.SWVERS?.SWAPP;
                // The warning appears at most once per driver instance and needs an exact string
                // match with VERSION_STR.
                if (v != null && versionWarningShown == false)
                {
                    if (v.Equals(VERSION_STR) == false)
                    {
                        versionWarningShown = true;
                        // This modal box is shown from the reader thread, so reading pauses until
                        // the user closes it.
                        System.Windows.Forms.MessageBox.Show("Caution, your firmware version doesn't match the ASCOM driver one. Please check SESTOSENSO firmware and ASCOM driver have the same version");
                    }
                }
            }
        }

        /// <summary>
        /// This is the background task to read serial
        /// the expected answer from SestoSenso2 device
        /// It uses the stopSerial flag to see if it needs to end
        /// returns code from command is in format:
        /// {"res":{"get":{"EXT_T":12.47}}}
        /// </summary>
        private void SerialReader()
        {
            // Ticks are 100 ns units, so dividing by 10000 gives milliseconds and the 1000 below
            // means one second between position polls.
            long lastPositionQuery = DateTime.Now.Ticks/10000;
            long t;

            string s = "";
            string received;
            // Counts brace depth so a reply is complete only when depth returns to zero. For
            // example, {"res":{"get":{"EXT_T":12.47}}} reaches depth 3 and closes back to 0 on the
            // last brace.
            int curlyStackCount = 0;

            while (stopSerial == false)
            {
                // perform a query on position as regularly as possible (1sec)
                t = DateTime.Now.Ticks/10000;
                // The poll is queued even while the port is closed; EnqueueCommand discards it
                // when connectedState is false, so nothing is sent then.
                if(t-lastPositionQuery>1000)
                {
                    EnqueueCommandQueryPosition();
                    lastPositionQuery = t;
                }

                // but if not connected, just wait for connection;
                if(serial.Connected == false)
                {
                    Thread.Sleep(200);
                    continue;
                }
                // then try to read everything we receive on serial port
                received = "";
                try
                {
                    // Reads a single character per call so every brace can be counted.
                    // ReceiveTimeoutMs of 500 bounds each wait, so stopSerial is checked at least
                    // about twice a second.
                    received = serial.ReceiveCounted(1);
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    continue;
                }
                catch (System.IO.IOException)
                {
                    continue;
                }
                catch (Exception err)
                {
                    tl.LogMessage("Focuser", "Error1: " + err.ToString());
                }
                // A timeout or a logged receive error leaves received empty, and the loop just
                // tries again.
                if(received.Length == 0) // nothing received? try again
                {
                    continue;
                }
                if(received.Equals("{"))
                {
                    s += "{";
                    curlyStackCount++;
                }
                else if(received.Equals("}"))
                {
                    curlyStackCount--;
                    s += "}";
                    if(curlyStackCount == 0)
                    // if the message is complete, go parse it
                    {
                        try
                        {
                            ParseString(s);
                        }
                        catch (Exception err)
                        {
                            tl.LogMessage("Focuser", "Error2: " + err.ToString());
                        }
                        // The buffer is cleared after every complete message, whether or not
                        // ParseString succeeded.
                        s = "";

                        // finish up sending the queue...
                        if (commandQueueLen <= 0)
                        {
                            waitingAnswer = false;
                        }
                        else
                        {
                            tl.LogMessage("Focuser", "Send command to SestoSenso2: " + commandQueue[0]);
                            // One complete reply frees the link for the oldest queued command. The
                            // rest then shift down one slot, so index 0 always holds the next
                            // command to send.
                            serial.Transmit(commandQueue[0]);
                            commandQueueLen--;
                            for (int i = 0; i < commandQueueLen; i++)
                            {
                                commandQueue[i] = commandQueue[i + 1];
                            }
                        }
                    }
                }
                else
                {
                    // Characters that arrive before any opening brace, such as line endings
                    // between replies, are dropped because nothing is appended until s starts with
                    // '{'.
                    if (s.StartsWith("{")) // ignore control stand-alone characters like CR/LF
                        s += received;
                    // Caps a runaway message at 10000 characters. The depth is reset too, so the
                    // next '{' starts a new message from depth 1.
                    if (s.Length > 10000) // security here, avoid buffer over-flowing
                    {
                        s = "";
                        curlyStackCount = 0;
                    }
                }
            }
        }

        /// <summary>
        /// This function is called from time to time to request focuser position
        /// it may receive multiples answer, first of them being usually a"busy":true
        /// </summary>
        private void EnqueueCommandQueryPosition()
        {
            // An empty value asks for every MOT1 field, which is how ABS_POS, CAL_MINPOS,
            // CAL_MAXPOS and STATUS arrive in one reply.
            EnqueueCommand("{\"req\":{\"get\":{\"MOT1\":\"\"}}}");
        }


        #endregion
    }
}
