/*
 * Drives a serial-attached flat-panel light as an ASCOM CoverCalibrator device that has no cover.
 * Setting Connected to true opens the port at 9600 baud and checks the device's identity reply. It
 * then reads the firmware version, light status and brightness, and pushes the beep,
 * brightness-mode and IR preset values from the application settings. Device traffic goes through
 * Send, which writes without reading, or GetResponse, which writes and then reads up to a "#"
 * terminator. Callers hold Interfacemutex around each of these calls, and Sermutex guards the
 * write itself. Registration with the ASCOM Profile store runs from the COM register and
 * unregister hooks.
 */
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Astrometry.AstroUtils;
using System;
using System.Collections;
using System.Diagnostics;
using System.IO.Ports;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

namespace ASCOM.ZaldeDex
{
    //
    // Your driver's DeviceID is ASCOM.ZaldeDex.CoverCalibrator
    //
    // The Guid attribute sets the CLSID for ASCOM.ZaldeDex.CoverCalibrator
    // The ClassInterface/None attribute prevents an empty interface called
    // _CoverCalibrator from being created and used as the [default] interface
    //

    [Guid("13d062ec-6d95-4a1f-ba52-cdd64fc01788")]
    [ClassInterface(ClassInterfaceType.None)]
    public class CoverCalibrator : ICoverCalibratorV1
    {
        // Driver ID and descriptive string that shows in the Chooser

        internal static string driverID = "ASCOM.ZaldeDex.CoverCalibrator";
        private static string driverDescription = "ASCOM CoverCalibrator Driver for Stellar Works Device.";
        private static string regisDriverName = "Stellar Works FlatPanel Lite SP1";
        private static string driverVersion = "2.6"; // driver version for FPLSP1
        private static string driverInfo = "The current driver is suitable for devices with firmware Stellar Works FlatPanelLite 2.0.3 or above.";

        
        internal static string comPortProfileName = "COM Port";
        internal static string comPortDefault = "COM1"; 
        internal static string traceStateProfileName = "Trace Level";
        internal static string traceStateDefault = "false";

        /// <summary>
        /// Static, so every driver instance in the process shares this one port and its open state,
        /// while connection state, brightness and light status are per instance.
        /// </summary>
        public static SerialPort mySerialPort = new SerialPort();


        /// <summary>
        /// Filled by ReadProfile and saved by WriteProfile. The port that Connected actually opens
        /// is named in the application settings, not in this field.
        /// </summary>
        internal static string comPort; // Variables to hold the current device configuration

        /// <summary>
        /// Becomes true only after the identity reply matches; IsConnected reports it, and
        /// ShutDownPort and disconnect clear it.
        /// </summary>
        private bool connectedState;
        /// <summary>
        /// Integer parsed from the reply to "&gt;V#" and compared with Driver_Need_FirmVer, so a
        /// reply of 203 passes and 202 is refused.
        /// </summary>
        int Firmware_version;
        int Driver_Need_FirmVer;
        /// <summary>
        /// Holds the first digit of the "&gt;S#" reply, or the 1 or 0 set by CalibratorOn and
        /// CalibratorOff.
        /// </summary>
        int lightStatus;
        /// <summary>
        /// Cached value that the Brightness getter returns without querying the device.
        /// </summary>
        int brightness;
        /// <summary>
        /// Sermutex covers only the discard-and-write step inside Send and GetResponse.
        /// Interfacemutex is taken by the command methods around a whole Send or GetResponse call.
        /// </summary>
        public System.Threading.Mutex Sermutex = new System.Threading.Mutex();
        public System.Threading.Mutex Interfacemutex = new System.Threading.Mutex();

        private ASCOM.Utilities.Util utilities;
        private ASCOM.Astrometry.AstroUtils.AstroUtils astroUtilities;
        internal TraceLogger tl; // Private variable to hold the trace logger object (creates a diagnostic log file with information that you specify)


        public CoverCalibrator()
        {

            // The logger must exist before ReadProfile, because ReadProfile sets tl.Enabled from
            // the stored trace flag.
            tl = new TraceLogger("", "ZaldeDex");
            ReadProfile(); // Read device configuration from the ASCOM Profile store

            tl.LogMessage("CoverCalibrator", "Starting initialisation");

            connectedState = false; // Initialise connected to false
            Driver_Need_FirmVer = 203;


            utilities = new ASCOM.Utilities.Util(); //Initialise util object
            astroUtilities = new AstroUtils(); // Initialise astro utilities object

            tl.LogMessage("CoverCalibrator", "Completed initialisation");
        }

        //
        // PUBLIC COM INTERFACE ICoverCalibratorV1 IMPLEMENTATION
        //

        #region Common properties and methods.

        public void SetupDialog()
        {

            // The dialog still opens while connected; the message is only a warning.
            if (IsConnected)
            {
                MessageBox.Show("Already connected, just press OK");
            }

           
            using (SetupDialogForm F = new SetupDialogForm(tl))
            {
                var result = F.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    // Saves only the trace flag and the comPort field; a cancelled dialog stores
                    // nothing.
                    WriteProfile(); // Persist device configuration values to the ASCOM Profile store

                }
            }
        }

        /// <summary>
        /// Empty, in keeping with Action, which throws for every name.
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
        /// Marks the driver disconnected and closes and disposes the shared port. Later Send calls
        /// then find the port closed and throw NotConnectedException.
        /// </summary>
        private void ShutDownPort(string str)
        {
            connectedState = false;

            mySerialPort.Close();
            mySerialPort.Dispose();
        }
        /// <summary>
        /// Write only: no reply is read. A failed write shuts the port down without throwing. A
        /// closed port throws NotConnectedException after a 100 ms pause.
        /// </summary>
        public void Send(string cmd)
        {
            if (mySerialPort.IsOpen)
            {


                try
                {
                    Sermutex.WaitOne();
                    // Clears any bytes left from earlier replies so that they cannot be read as
                    // the answer to a later command.
                    mySerialPort.DiscardInBuffer();
                    mySerialPort.WriteLine(cmd);
                    Sermutex.ReleaseMutex();
                }
                catch (Exception)
                {
                    ShutDownPort("Could not send command to serial port.");
                }

            }
            else
            {
                // With the port closed, the command cannot be sent, so an error is raised after a
                // short pause.
                PauseForTime(0, 100);
                throw new NotConnectedException("Could not send command: serial port is not open.");
            }
        }

        /// <summary>
        /// Writes tcmd, waits 500 ms, then reads up to "#" within readTime ms and drops the first
        /// two characters. For example, read text "XY203" gives "203". It returns an empty string
        /// when the port is closed, the write fails or the read times out, and every caller treats
        /// "" as no response.
        /// </summary>
        public string GetResponse(string tcmd, int readTime)
        {
            string tmp = "";
            if (mySerialPort.IsOpen)
            {

                try
                {
                    Sermutex.WaitOne();
                    mySerialPort.DiscardInBuffer();
                    mySerialPort.WriteLine(tcmd);
                    Sermutex.ReleaseMutex();
                }
                catch (Exception)
                {
                    ShutDownPort("Could not send command to serial port.");
                    Sermutex.ReleaseMutex();
                    return tmp;
                }
                // Gives the device time to answer. PauseForTime keeps pumping window messages
                // during the wait.
                PauseForTime(0, 500);

                try
                {
                    mySerialPort.ReadTimeout = readTime;
                    tmp = mySerialPort.ReadTo("#");
                }
                catch (Exception)
                {
                    // Only the port is closed here; connectedState is left alone, and the callers
                    // run ShutDownPort when they see the empty result.
                    mySerialPort.Close();

                    return tmp;
                }
                // A reply shorter than two characters makes Substring throw
                // ArgumentOutOfRangeException back to the caller.
                tmp = tmp.Substring(2, tmp.Length - 2);

            }

            return tmp;
        }
        /// <summary>
        /// Checks the connection first, so a disconnected caller gets NotConnectedException rather
        /// than MethodNotImplementedException.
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
            throw new ASCOM.MethodNotImplementedException("CommandString");
        }

        #endregion

        #region ICoverCalibrator Interface Members


        /// <summary>
        /// Releases the logger and utility objects only; the serial port is closed by the Connected
        /// setter.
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
        /// Busy-waits with Application.DoEvents until the clock passes the end time, so the wait
        /// lasts at least the requested duration. Seconds and milliseconds add up: (1, 0) is 1000
        /// ms and (0, 25) is 25 ms.
        /// </summary>
        public void PauseForTime(int myseconds, int mymseconds)
        {
            DateTime endTime = System.DateTime.Now;

            TimeSpan duration = new TimeSpan(0, 0, 0, myseconds, mymseconds);

            endTime = endTime.Add(duration);
            while (endTime >= System.DateTime.Now)
            {
                Application.DoEvents();
            }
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
                tl.LogMessage("Connected", value.ToString());
                // Setting the current state again does nothing, so a repeated connect does not
                // reopen the port.
                if (value == IsConnected)
                    return;

                if (value)
                {
                    string firmware_str = "";
                    try
                    {
                        // The port name comes from the MyComPort application setting.
                        mySerialPort.PortName = ASCOM.ZaldeDex.Properties.Settings.Default.MyComPort;
                        mySerialPort.BaudRate = 9600;
                        mySerialPort.RtsEnable = true;
                        mySerialPort.DtrEnable = true;
                        mySerialPort.Open();
                    }
                    catch (Exception)
                    {
                        // A failed open only closes the port. The later steps then fail on the
                        // closed port, and the IsOpen check below returns.
                        mySerialPort.Close();
                    }

                    // Waits two seconds after opening before the identity query is sent.
                    System.Threading.Thread.Sleep(2000);
                    try
                    {
                        mySerialPort.DiscardInBuffer();
                        mySerialPort.WriteTimeout = 500;
                        // Identity query; the 500 ms write timeout keeps a stalled port from
                        // blocking the connect.
                        mySerialPort.WriteLine(">H#");
                    }
                    catch (Exception)
                    {
                        mySerialPort.Close();
                    }

                    try
                    {
                        mySerialPort.ReadTimeout = 2000;
                        // ReadTo returns the text before the "#" terminator, without it, which is
                        // the form compared below.
                        firmware_str = mySerialPort.ReadTo("#");
                    }
                    catch (Exception)
                    {
                        mySerialPort.Close();
                    }



                    // The identity string is compared exactly, minus the "#" terminator. Any other
                    // reply closes the port, so no setup is sent to another device.
                    if (firmware_str == "*HGeminiFlatPanelLite")
                    {
                        connectedState = true;
                    }
                    else mySerialPort.Close();


                    // Any failure in the open, write, read or identity steps closed the port, so
                    // this is the single exit for a failed connection.
                    if (!mySerialPort.IsOpen)
                    {
                        connectedState = false;
                        return;
                    }



                    // The firmware check comes first, so a device with old firmware is refused
                    // before anything else is read or set. Each reader shuts the port down and
                    // throws DriverException on failure, and that exception leaves this setter.
                    PauseForTime(1, 0);
                    CheckFirmwareVersion();

                    PauseForTime(0, 25);
                    ReadLightStatus();

                    PauseForTime(0, 25);
                    ReadBrightness();

                    PauseForTime(0, 25);
                    SetBeepOff();

                    PauseForTime(0, 25);
                    SetBrightnessMode();

                    PauseForTime(0, 25);
                    SetIRPresets();
                    PauseForTime(0, 25);
                }
                else
                {
                    // Disconnecting also saves the application settings before the port is closed
                    // and disposed.
                    connectedState = false;
                    ASCOM.ZaldeDex.Properties.Settings.Default.Save();
                    mySerialPort.Close();
                    mySerialPort.Dispose();
                }
            }
        }
        /// <summary>
        /// Builds "&gt;X" followed by the five presets, each left-padded with zeros to three
        /// characters. For example, 7, 45, 120, 0 and 255 give "&gt;X007045120000255#". Longer
        /// values are not cut, so the command grows. It returns true whatever Send does.
        /// </summary>
        public bool SetIRPresets()
        {
            string cmd0;

            cmd0 = ">X" + ASCOM.ZaldeDex.Properties.Settings.Default.PresetA.PadLeft(3, '0')
                        + ASCOM.ZaldeDex.Properties.Settings.Default.PresetB.PadLeft(3, '0')
                        + ASCOM.ZaldeDex.Properties.Settings.Default.PresetC.PadLeft(3, '0')
                        + ASCOM.ZaldeDex.Properties.Settings.Default.PresetD.PadLeft(3, '0')
                        + ASCOM.ZaldeDex.Properties.Settings.Default.PresetE.PadLeft(3, '0') + '#';
            Interfacemutex.WaitOne();
            Send(cmd0);
            Interfacemutex.ReleaseMutex();
            return true;
        }


        /// <summary>
        /// Sends "&gt;Y1#" when isHighBriMode is set and "&gt;Y0#" otherwise.
        /// </summary>
        public bool SetBrightnessMode()
        {

            if (!ASCOM.ZaldeDex.Properties.Settings.Default.isHighBriMode)
            {
                Interfacemutex.WaitOne();
                Send(">Y0#");
                Interfacemutex.ReleaseMutex();
            }
            else
            {
                Interfacemutex.WaitOne();
                Send(">Y1#");
                Interfacemutex.ReleaseMutex();
            }
            return true;

        }

        /// <summary>
        /// The mapping is inverted: BeepOff true sends "&gt;T0#" and false sends "&gt;T1#".
        /// </summary>
        public bool SetBeepOff()
        {

            if (ASCOM.ZaldeDex.Properties.Settings.Default.BeepOff)
            {
                Interfacemutex.WaitOne();
                Send(">T0#");
                Interfacemutex.ReleaseMutex();
            }
            else
            {
                Interfacemutex.WaitOne();
                Send(">T1#");
                Interfacemutex.ReleaseMutex();
            }
            return true;

        }


        /// <summary>
        /// Queries "&gt;J#". An empty reply or a non-numeric reply shuts the port down and throws
        /// DriverException. Values outside 0 to MaxBrightness become MaxBrightness, so "300" and
        /// "-4" both give 255.
        /// </summary>
        public bool ReadBrightness()
        {
            string identifier = "Read Brightness";
            tl.LogMessage(identifier, "Get Brightness");

            Interfacemutex.WaitOne();
            string response = GetResponse(">J#", 2000);
            Interfacemutex.ReleaseMutex();

            tl.LogMessage(identifier, "response: " + response);

            if (response == "")
            {
                ShutDownPort("ERROR 05 No response");
                throw new ASCOM.DriverException("ERROR 05 No response");

            }

            try
            {
                brightness = Convert.ToInt32(response);

                if (brightness < 0 || brightness > MaxBrightness)
                {
                    brightness = MaxBrightness;
                }

                PauseForTime(0, 20);
                return true;
            }
            catch
            {
                ShutDownPort("ERROR 05 Invalid Response");
                throw new ASCOM.DriverException("ERROR 05 Invalid Response");
            }

        }

        /// <summary>
        /// Queries "&gt;S#" and parses only the first character, so "1abc" gives 1. An empty reply
        /// or a non-digit shuts the port down and throws DriverException.
        /// </summary>
        public bool ReadLightStatus()
        {



            string identifier = "Read Status";
            tl.LogMessage(identifier, "Get Lite's status");

            Interfacemutex.WaitOne();
            string response = GetResponse(">S#", 2000);
            Interfacemutex.ReleaseMutex();
            tl.LogMessage(identifier, "response: " + response);

            if (response == "")
            {
                ShutDownPort("ERROR 04 Invalid Response");
                throw new ASCOM.DriverException("ERROR 04 No response");
            }

            try
            {
                lightStatus = Convert.ToInt16(response.Substring(0, 1));

                PauseForTime(0, 20);
                return true;
            }
            catch
            {
                ShutDownPort("ERROR 04 Invalid Response");
                throw new ASCOM.DriverException("ERROR 04 Invalid Response");
            }

        }

        /// <summary>
        /// Queries "&gt;V#" and parses the whole reply as an integer. An empty reply, a non-numeric
        /// reply, or a value below Driver_Need_FirmVer shuts the port down and throws
        /// DriverException.
        /// </summary>
        public void CheckFirmwareVersion()
        {
            Interfacemutex.WaitOne();
            string firmware_version = GetResponse(">V#", 2000);
            Interfacemutex.ReleaseMutex();
            if (firmware_version == "")
            {
                ShutDownPort("ERROR 03 No response");
                throw new ASCOM.DriverException("ERROR 03 No response");


            }
            else
            {
                try
                {
                    Firmware_version = Convert.ToInt32(firmware_version);

                    PauseForTime(0, 20);
                }
                catch
                {
                    ShutDownPort("ERROR 03 Invalid Response");
                    throw new ASCOM.DriverException("ERROR 03 Invalid Response");
                }


                // For example, 202 is below 203. The modal message box holds up the connect until
                // the user dismisses it, and then the port is shut down.
                if (Firmware_version < Driver_Need_FirmVer)
                {
                    MessageBox.Show("Please upgrade to the latest firmware .\n 请更新固件。", "Caution", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);

                    ShutDownPort("ERROR 03 Old firmware");
                    throw new ASCOM.DriverException("ERROR 03 Old firmware");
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
                tl.LogMessage("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                tl.LogMessage("DriverVersion Get", driverVersion);
                return driverVersion;
            }
        }


        /// <summary>
        /// 1 is the interface version of ICoverCalibratorV1.
        /// </summary>
        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                LogMessage("InterfaceVersion Get", "1");
                return Convert.ToInt16("1");
            }
        }

        /// <summary>
        /// Returns the same name that RegUnregASCOM passes to Profile.Register for the Chooser.
        /// </summary>
        public string Name
        {
            get
            {
                string name = regisDriverName; 
                tl.LogMessage("Name Get", name);
                return name;
            }
        }

        #endregion

        #region ICoverCalibrator Implementation

        /// <summary>
        /// Returns the state of the device cover, if present, otherwise returns "NotPresent"
        /// </summary>
        public CoverStatus CoverState
        {
            // NotPresent tells clients there is no cover, in keeping with the cover methods that
            // throw.
            get
            {
                return CoverStatus.NotPresent;
            }
        }

        /// <summary>
        /// Initiates cover opening if a cover is present
        /// </summary>
        public void OpenCover()
        {
            tl.LogMessage("OpenCover", "Not implemented");
            throw new MethodNotImplementedException("OpenCover");
        }

        /// <summary>
        /// Initiates cover closing if a cover is present
        /// </summary>
        public void CloseCover()
        {
            tl.LogMessage("CloseCover", "Not implemented");
            throw new MethodNotImplementedException("CloseCover");
        }

        /// <summary>
        /// Stops any cover movement that may be in progress if a cover is present and cover movement can be interrupted.
        /// </summary>
        public void HaltCover()
        {
            tl.LogMessage("HaltCover", "Not implemented");
            throw new MethodNotImplementedException("HaltCover");
        }

        /// <summary>
        /// Returns the state of the calibration device.
        /// </summary>
        public CalibratorStatus CalibratorState
        {
            // Reported as Ready in every state, without asking the device or reading lightStatus.
            get
            {

                return CalibratorStatus.Ready;

            }
        }

        /// <summary>
        /// Returns the current calibrator brightness in the range 0 (completely off) to <see cref="MaxBrightness"/> (fully on)
        /// </summary>
        public int Brightness
        {
            get
            {

                // Returns the value from ReadBrightness or the last CalibratorOn or CalibratorOff
                // call; the device is not queried.
                return brightness;

            }
        }

        /// <summary>The Maximum <see cref="Brightness"/> value that this device supports.</summary>
        /// <value>The maximum brightness.</value>
        public int MaxBrightness
        {
            get
            {
                return 255;
            }
        }



        /// <summary>
        /// A value from 1 to 255 sends "&gt;L#" and keeps that value. Any other value, including 0,
        /// sends "&gt;D#" and sets brightness to 0. After 50 ms the value is sent as "&gt;B" plus
        /// its decimal digits, for example "&gt;B128#" or "&gt;B0#". The finally blocks release
        /// Interfacemutex even when Send throws on a closed port.
        /// </summary>
        public void CalibratorOn(int Brightness)
        {
            if ((Brightness > 0) && (Brightness < 256))
            {

                Interfacemutex.WaitOne();
                try { Send(">L#"); }
                finally { Interfacemutex.ReleaseMutex(); }
                brightness = Brightness;


                lightStatus = 1;




            }
            else
            {

                Interfacemutex.WaitOne();
                try { Send(">D#"); }
                finally { Interfacemutex.ReleaseMutex(); }
                lightStatus = 0;
                brightness = 0;
            }

            PauseForTime(0, 50);

            Interfacemutex.WaitOne();
            try { Send(">B" + brightness.ToString() + "#"); }
            finally { Interfacemutex.ReleaseMutex(); }

            return;
        }




        /// <summary>
        /// Turns the light off with "&gt;D#" and, after 100 ms, sends "&gt;B0#" so the device
        /// brightness matches the cached 0.
        /// </summary>
        public void CalibratorOff()
        {

            Interfacemutex.WaitOne();
            try { Send(">D#"); }
            finally { Interfacemutex.ReleaseMutex(); }

            lightStatus = 0;
            brightness = 0;

            PauseForTime(0, 100);
            Interfacemutex.WaitOne();
            try { Send(">B" + brightness.ToString() + "#"); }
            finally { Interfacemutex.ReleaseMutex(); }

            return;
        }


        #endregion



        /// <summary>
        /// Register or unregister the driver with the ASCOM Platform.
        /// This is harmless if the driver is already in the function requested
        /// and will throw an exception if an error occurs.
        /// </summary>
        /// <param name="bRegister">Set TRUE to register, FALSE to unregister</param>
        private static void RegUnregASCOM(bool bRegister)
        {
            // Registers under the CoverCalibrator device type, with driverID as the key and
            // regisDriverName as the name shown in the Chooser.
            using (var P = new ASCOM.Utilities.Profile())
            {
                P.DeviceType = "CoverCalibrator";
                if (bRegister)
                {
                    P.Register(driverID, regisDriverName);
                }
                else
                {
                    P.Unregister(driverID);
                }
            }
        }

        /// <summary>
        /// Runs when the assembly is registered for COM, so the ASCOM Profile entry is created at
        /// the same time.
        /// </summary>
        [ComRegisterFunction()] // COM registration method - automatically executed on COM Registration
        public static void RegisterASCOM(Type t)
        {
            RegUnregASCOM(true);
        }

        [ComUnregisterFunction()] // COM unregistration method - automatically executed on COM unregistration
        public static void UnregisterASCOM(Type t)
        {
            RegUnregASCOM(false);
        }



        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development


        private bool IsConnected
        {
            // Logs on each read; the Connected getter reads it twice, so every Connected query
            // writes two log entries.
            get
            {
                tl.LogMessage("IsConnected Get", Convert.ToString(connectedState));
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
                throw new NotConnectedException(message);
            }
        }


        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        internal void ReadProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "CoverCalibrator";
                // The trace flag is stored as text with "false" as the default; Convert.ToBoolean
                // throws FormatException for any stored text other than true or false.
                tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, string.Empty, traceStateDefault));
                comPort = driverProfile.GetValue(driverID, comPortProfileName, string.Empty, comPortDefault);
            }
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal void WriteProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "CoverCalibrator";
                driverProfile.WriteValue(driverID, traceStateProfileName, tl.Enabled.ToString());
                driverProfile.WriteValue(driverID, comPortProfileName, comPort.ToString());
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
            // The message is a composite format string, so its braces must match args. Values
            // passed in args, such as the Action strings, may contain braces without harm.
            var msg = string.Format(message, args);
            tl.LogMessage(identifier, msg);
        }
        #endregion
    }
}
