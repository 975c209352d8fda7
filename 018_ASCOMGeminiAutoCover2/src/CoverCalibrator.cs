/*
 * Drives a motorized flat-panel cover and light over a serial link as an ASCOM CoverCalibrator,
 * sending short text commands framed as ">X...#" and reading replies up to a '#' terminator.
 * Setting Connected to true either probes each port from SerialPort.GetPortNames with a ">H#"
 * handshake or opens the port stored in Settings, works out the firmware family from the reply,
 * then runs a fixed series of queries and setup commands. Queries go through GetResponse and
 * setters through Send; both hold Sermutex around the write, and every command method holds
 * Interfacemutex around the whole exchange. Fields such as coverStatus, brightness, configReady
 * and firmwareType are filled by those queries and by the cover and light methods, and the ASCOM
 * properties report them from memory without asking the device.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Threading;

using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Utilities.Interfaces;
using System.IO.Ports;
using ASCOM.GeminiAutoCover2.Properties;
using System.Windows.Forms;

namespace ASCOM.GeminiAutoCover2
{
    //
    // The Guid attribute sets the CLSID for ASCOM.GeminiAutoCover2.CoverCalibrator
    // The ClassInterface/None addribute prevents an empty interface called
    // _GeminiAutoCover2 from being created and used as the [default] interface
    //
    [Guid("E23E6DD4-FDCA-4D9F-B236-9A3CF440997A")]
    [ClassInterface(ClassInterfaceType.None)]
    public class CoverCalibrator : ICoverCalibratorV1
    {
        /// <summary>
        /// Read from and written back to the ASCOM Profile; the Connected setter opens
        /// Settings.Default.MyComPort instead, so this value does not choose the port.
        /// </summary>
        internal static string comPort; // Variables to hold the currrent device configuration
        internal static string driverID = "ASCOM.GeminiAutoCover2.CoverCalibrator";
        private static string driverDescription = "ASCOM CoverCalibrator Driver for BravoTra Device.";

        private static string regisDriverName = "Gemini Motorized FlatPanel Device 2"; //  Register driver name 
        private static string driverVersion = "SP.3"; //  Register driver version 
        private static string driverInfo = "The driver is suitable for devices with firmware GeminiFlatPanel 4.0.2 or GeminiFlatPanelPro 1.0.3 or above.";

        internal static string comPortProfileName = "COM Port"; // Constants used for Profile persistence
        internal static string comPortDefault = "COM1";
        internal static string traceStateProfileName = "Trace Level";
        internal static string traceStateDefault = "false";

        /// <summary>
        /// Holds the version reply as an integer, e.g. a reply of "402" becomes 402, and is
        /// compared with Driver_Need_FirmVer or Driver_Need_FirmProVer depending on firmwareType.
        /// </summary>
        private int Firmware_version;
        private int Driver_Need_FirmVer;
        private int Driver_Need_FirmProVer;
        /// <summary>
        /// moterStatus, lightStatus and coverStatus are overwritten by ReadDeviceStatus;
        /// coverStatus is also set directly by OpenCover and CloseCover.
        /// </summary>
        private int moterStatus;
        private int lightStatus;
        /// <summary>
        /// Starting at 1 means CoverState reports Closed before any status has been read from the
        /// device.
        /// </summary>
        private int coverStatus = 1; //0:Moving 1:Closed 2:Opened
        private int brightness;
        /// <summary>
        /// 0 makes OpenCover and CloseCover refuse to move; isCoverReady sets it, and the connect
        /// sequence may force it back to 0.
        /// </summary>
        private int configReady;
        /// <summary>
        /// 0 when the handshake reply was "*HGeminiFlatPanel", 1 when it was
        /// "*HGeminiFlatPanelPro"; it selects how status, open and close replies are parsed and
        /// which minimum firmware applies.
        /// </summary>
        private int firmwareType;
        private int adcRaw;
        /// <summary>
        /// Sermutex covers only the discard-and-write on the port; Interfacemutex is held by the
        /// command methods around a full Send or GetResponse, including GetResponse's one-second
        /// wait and read.
        /// </summary>
        public Mutex Sermutex = new Mutex();
        public Mutex Interfacemutex = new Mutex();

        /// <summary>
        /// Static, so every instance in the process shares this one port object; ShutDownPort and
        /// disconnect close and dispose it for all of them.
        /// </summary>
        public static SerialPort trySerialPort = new SerialPort();

        private bool connectedState;
        private Util utilities;
        private AstroUtils astroUtilities;
        internal TraceLogger tl;

        //
        // Constructor - Must be public for COM registration!
        //
        public CoverCalibrator()
        {
            // Created before ReadProfile because ReadProfile sets tl.Enabled.
            tl = new TraceLogger("", "GeminiAutoCover2");
            ReadProfile(); // Read device configuration from the ASCOM Profile store
            tl.LogMessage("CoverCalibrator", "Starting initialisation");

            connectedState = false; // Initialise connected to false
            utilities = new Util(); //Initialise util object
            astroUtilities = new AstroUtils(); // Initialise astro-utilities object
            // Minimum firmware expressed as the integer the version reply parses to: 402 for the
            // standard family and 103 for the Pro family.
            Driver_Need_FirmVer = 402;
            Driver_Need_FirmProVer = 103;

            tl.LogMessage("CoverCalibrator", "Completed initialisation");
        }


        /// <summary>
        /// pop up the driver's interface and get configuration data
        /// </summary>
        public void SetupDialog()
        {
            // Only a notice; the dialog still opens and its result can still be saved.
            if (IsConnected)
                MessageBox.Show("Already connected, just press OK");

            using (SetupDialogForm F = new SetupDialogForm(tl))
            {
                var result = F.ShowDialog();
                if (result == DialogResult.OK)
                {
                    // Saves only the trace flag and comPort to the Profile; Settings.Default
                    // values are saved by the Connected setter on disconnect.
                    WriteProfile(); // Persist device configuration values to the ASCOM Profile store
                }
            }
        }

        #region ICoverCalibrator Implementation

        /// <summary>
        /// Empty list, matching Action, which rejects every name.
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
        /// The message box is modal, so the calling thread stops here until the user presses OK;
        /// only then is the driver marked disconnected and the shared port closed and disposed.
        /// </summary>
        private void ShutDownPort(string str)
        {
            MessageBox.Show(str + "\nError with serial port. Disconnecting port now." , "Gemini flat panel", MessageBoxButtons.OK, MessageBoxIcon.Error);
            connectedState = false;
            trySerialPort.Close();
            trySerialPort.Dispose();
        }

        /// <summary>
        /// Fire-and-forget: no reply is read. Pending input is discarded first so a later read does
        /// not pick up stale bytes. When the port is closed the command is dropped after a 100 ms
        /// pause, with no error raised.
        /// </summary>
        public void Send(string cmd)
        {
            if (trySerialPort.IsOpen)
            {
                try
                {
                    Sermutex.WaitOne();
                    trySerialPort.DiscardInBuffer();
                    trySerialPort.WriteLine(cmd);
                    Sermutex.ReleaseMutex();
                }
                catch (Exception)
                {
                    ShutDownPort("Could not send command to serial port.");
                }
            }
            else
            {
                // wait
                PauseForTime(0, 100);
            }
        }

        /// <summary>
        /// Writes the command, waits one second, then reads up to '#' with readTime as the timeout
        /// in milliseconds. "" is returned when the port is closed or the write or read fails, and
        /// every caller treats "" as no response. The first two characters of the reply are
        /// removed, e.g. text read as "*V402" is returned as "402".
        /// </summary>
        public string GetResponse(string tcmd, int readTime)
        {
            string tretstr = "";

            if (trySerialPort.IsOpen)
            {
                try
                {
                    Sermutex.WaitOne();
                    trySerialPort.DiscardInBuffer();
                    trySerialPort.WriteLine(tcmd);
                    Sermutex.ReleaseMutex();
                }
                catch (Exception)
                {
                    ShutDownPort("Could not send command to serial port.");
                    Sermutex.ReleaseMutex();

                    return tretstr;
                }

                // The one-second pause happens after Sermutex is released, so every query costs at
                // least one second while the reply collects in the input buffer.
                PauseForTime(1, 0);

                try
                {
                    // Callers pass 2000 for queries and 65000 for cover moves, giving the motor
                    // time to finish before the read gives up.
                    trySerialPort.ReadTimeout = readTime;
                    tretstr = trySerialPort.ReadTo("#");
                }
                catch (Exception)
                {
                    // A read timeout closes the port but does not clear connectedState; the caller
                    // sees "" and then calls ShutDownPort.
                    trySerialPort.Close();
                    return tretstr;
                }

                tretstr = tretstr.Substring(2, tretstr.Length - 2);
            }

            return tretstr;
        }

        /// <summary>
        /// The connection check runs first, so a disconnected caller gets NotConnectedException
        /// rather than MethodNotImplementedException; the same applies to CommandBool and
        /// CommandString.
        /// </summary>
        public void CommandBlind(string command, bool raw)
        {
            CheckConnected("CommandBlind");
            throw new MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            CheckConnected("CommandBool");
            throw new MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw)
        {
            CheckConnected("CommandString");
            throw new MethodNotImplementedException("CommandString");
        }

        /// <summary>
        /// Busy-waits instead of sleeping and calls Application.DoEvents each pass, so window
        /// messages, and any handlers they start, run inside the wait. PauseForTime(0, 25) returns
        /// once at least 25 ms have passed; the loop uses the CPU throughout.
        /// </summary>
        public void PauseForTime(int myseconds, int mymseconds)
        {
            DateTime now = DateTime.Now;
            // The arguments are days, hours, minutes, seconds and milliseconds.
            TimeSpan duration = new TimeSpan(0, 0, 0, myseconds, mymseconds);
            DateTime newtime = now.Add(duration);
            while (newtime >= now)
            {
                Application.DoEvents();
                now = DateTime.Now;
            }
        }

        /// <summary>
        /// Releases the logger and utility objects only; the serial port is closed by setting
        /// Connected to false or by ShutDownPort.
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
                // Setting the current state again does nothing, so an extra Connected = true does
                // not probe the ports again.
                if (value == IsConnected)
                    return;

                if (value)
                {
                    string funcName = "Connected";
                    tl.LogMessage(funcName, value.ToString());

                    // The Settings flag picks between scanning every port and opening the single
                    // stored port.
                    if (Settings.Default.isAutoSerch == true)
                    {
                        string[] ports = SerialPort.GetPortNames();  //获取在用串口
                        string getCom = "";

                        // i stays at ports.Length while k counts up from 0. With ports COM1 and
                        // COM3, COM1 is tried first; if it gives no panel reply it is closed and
                        // COM3 is tried, and the loop stops at the first match.
                        for (int i = ports.Length, k = 0; i > k; k++)
                        {
                            string returnMessage = "";

                            try
                            {
                                // The same static port object is reused for each candidate;
                                // SerialPort rejects a PortName change while open, which is why
                                // every failed attempt closes it before continuing.
                                trySerialPort.PortName = ports[k];
                                trySerialPort.BaudRate = 9600;
                                trySerialPort.RtsEnable = true;
                                trySerialPort.DtrEnable = true;
                                trySerialPort.Open();
                            }
                            catch (Exception)
                            {
                                trySerialPort.Close();
                                continue;
                            }

                            // Waits two seconds after opening before the handshake; Thread.Sleep
                            // does not pump messages, so a scan blocks the calling thread for at
                            // least two seconds per port that opens.
                            System.Threading.Thread.Sleep(2000);

                            try
                            {
                                trySerialPort.DiscardInBuffer();
                                trySerialPort.WriteTimeout = 500;
                                // The handshake writes directly to the port without either mutex,
                                // and its reply keeps the leading "*H" because it bypasses
                                // GetResponse's stripping.
                                trySerialPort.WriteLine(">H#");
                            }
                            catch (Exception)
                            {
                                trySerialPort.Close();
                                continue;
                            }

                            try
                            {
                                trySerialPort.ReadTimeout = 2000;
                                returnMessage = trySerialPort.ReadTo("#");
                            }
                            catch (Exception)
                            {
                                trySerialPort.Close();
                                continue;
                            }

                            // Exact string comparison: "*HGeminiFlatPanelPro" does not equal
                            // "*HGeminiFlatPanel", so each family needs its own test.
                            if (returnMessage == "*HGeminiFlatPanel")
                            {
                                getCom = ports[k];
                                connectedState = true;
                                firmwareType = 0;  //old firmware
                                break;
                            }
                            else if (returnMessage == "*HGeminiFlatPanelPro")
                            {
                                getCom = ports[k];
                                connectedState = true;
                                firmwareType = 1;  //pro firmware
                                break;
                            }
                            trySerialPort.Close(); // another device: the next port is tried
                        }

                        // getCom is set only on a matching reply, so an empty value means no port
                        // answered as a panel.
                        if (string.IsNullOrEmpty(getCom))
                        {
                            trySerialPort.Close();
                            connectedState = false;
                            throw new DriverException("Auto Select COM Port is null, Check if the device is properly connected or close console APP."); //this is important for device chooser to work properly
                        }
                    }
                    else
                    {
                        string returnMessage = "";

                        try
                        {
                            // The manual path opens the port saved in Settings.Default.MyComPort,
                            // not the Profile's comPort.
                            trySerialPort.PortName = Settings.Default.MyComPort;
                            trySerialPort.BaudRate = 9600;
                            trySerialPort.RtsEnable = true;
                            trySerialPort.DtrEnable = true;
                            trySerialPort.Open();
                        }
                        catch (Exception)
                        {
                            trySerialPort.Close();
                            throw new DriverException("Unable to open serial port. Check port number or close console APP."); //this is important for device chooser to work properly
                        }

                        System.Threading.Thread.Sleep(2000);

                        try
                        {
                            trySerialPort.DiscardInBuffer();
                            trySerialPort.WriteTimeout = 500;
                            trySerialPort.WriteLine(">H#");
                        }
                        catch (Exception)
                        {
                            // Write and read failures here only close the port; the IsOpen check
                            // after this block turns that into the DriverException.
                            trySerialPort.Close();
                        }

                        try
                        {
                            trySerialPort.ReadTimeout = 2000;
                            returnMessage = trySerialPort.ReadTo("#");
                        }
                        catch (Exception)
                        {
                            trySerialPort.Close();
                        }

                        if (returnMessage == "*HGeminiFlatPanel")
                        {
                            firmwareType = 0;  //old firmware
                            connectedState = true;
                        }

                        else if (returnMessage == "*HGeminiFlatPanelPro")
                        {
                            firmwareType = 1;  //pro firmware
                            connectedState = true;
                        }
                        else trySerialPort.Close(); // another device: no setup is sent to it
                    }

                    // One check covers both paths: after a scan the port is open only on a match,
                    // and on the manual path it was closed on any failure or unrecognised reply.
                    if (trySerialPort.IsOpen == false)
                    {
                        connectedState = false;
                        throw new DriverException("No flat panel answered on " + Settings.Default.MyComPort + ". Check port number or close console APP.");
                    }

                    // Order matters: firmwareType is already set, and isCoverReady and
                    // ReadDeviceStatus parse by it. Any of the first four queries that gets no or
                    // a bad reply calls ShutDownPort and throws, which ends the connect with an
                    // exception. The setup commands afterwards send stored options and read
                    // nothing back.
                    PauseForTime(2, 0);//Wait 2s
                    CheckFirmwareVersion();
                    PauseForTime(0, 25);
                    isCoverReady(); // Flap error
                    PauseForTime(0, 25);
                    ReadDeviceStatus();
                    PauseForTime(0, 25);
                    ReadBrightness();
                    PauseForTime(0, 25);
                    SetBeepOff();
                    PauseForTime(0, 25);
                    SetBrightnessMode();
                    PauseForTime(0, 25);
                    SetIRPresets();
                    PauseForTime(0, 25);


                    // Standard firmware reporting motor status 1 with the cover at 0 (Moving) gets
                    // configReady forced to 0, blocking OpenCover and CloseCover until the next
                    // connect sets it again.
                    if (firmwareType == 0 && (moterStatus == 1) && (coverStatus == 0))
                    {

                        configReady = 0;
                        MessageBox.Show("" , "Caution", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                }
                else
                {
                    // Disconnecting saves Settings.Default, then closes and disposes the shared
                    // port.
                    connectedState = false;
                    Settings.Default.Save();
                    trySerialPort.Close();
                    trySerialPort.Dispose();
                }
            }
        }

        /// <summary>
        /// Sends "&gt;G#" and stores the reply in adcRaw. "512" gives 512, a value outside 0 to
        /// 1024 such as "2000" is replaced with 26, and non-numeric text shuts the port down and
        /// throws.
        /// </summary>
        public bool ReadAdcRaw() // getADC
        {
            string funcName = "Read ADC RAW";
            tl.LogMessage(funcName, "Get Current Angle");
            Interfacemutex.WaitOne();
            string tretstr = GetResponse(">G#", 2000);
            Interfacemutex.ReleaseMutex();
            tl.LogMessage(funcName, "response: " + tretstr);
            if (tretstr == "")
            {
                tl.LogMessage(funcName, "ERROR 04 No response");
                ShutDownPort("ERROR 04 No response");
                throw new DriverException("ERROR 04 No response");
            }

            try
            {
                adcRaw = Convert.ToInt32(tretstr);
                if (adcRaw < 0 || adcRaw > 1024)
                {
                    adcRaw = 26;
                }

                tl.LogMessage(funcName, "Brightness: " + tretstr);
                PauseForTime(0, 20);
                return true;
            }
            catch
            {
                tl.LogMessage(funcName, "ERROR ADC Raw Invalid Response: " + tretstr);
                ShutDownPort("ERROR 04 Invalid Response");
                throw new DriverException("ERROR 04 Invalid Response");
            }
        }

        public bool SetIRPresets() //Set presets
        {
            string atmpss = "";
            // Each preset is left-padded with zeros to three characters: presets "5", "80", "120",
            // "200", "255" give ">X005080120200255#". Values longer than three characters are sent
            // unchanged.
            atmpss = ">X" + Settings.Default.PresetA.PadLeft(3, '0') + Settings.Default.PresetB.PadLeft(3, '0') + Settings.Default.PresetC.PadLeft(3, '0') + Settings.Default.PresetD.PadLeft(3, '0') + Settings.Default.PresetE.PadLeft(3, '0') + "#";
            Interfacemutex.WaitOne();
            Send(atmpss);
            Interfacemutex.ReleaseMutex();
            return true;
        }

        public bool SetBrightnessMode()
        {
            // Sends ">Y0#" when high-brightness mode is off and ">Y1#" when it is on.
            if (Settings.Default.isHighBriMode == false)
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
        }//set unit mode  16bit or 8bit

        public bool SetBeepOff() //set beep
        {
            // BeepOff set to true sends ">T0#"; otherwise ">T1#" is sent.
            if (Settings.Default.BeepOff == true)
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
        } //set beep


        /// <summary>
        /// Sends "&gt;J#". A reply of "128" gives 128, a number outside 0 to 255 such as "300"
        /// becomes 255, and non-numeric text shuts the port down and throws.
        /// </summary>
        public bool ReadBrightness() // getBrightness
        {
            string funcName = "Read Brightness";
            tl.LogMessage(funcName, "Get Brightness");
            Interfacemutex.WaitOne();
            string tretstr = GetResponse(">J#", 2000);
            Interfacemutex.ReleaseMutex();
            tl.LogMessage(funcName, "response: " + tretstr);
            if (tretstr == "")
            {
                tl.LogMessage(funcName, "ERROR 04 No response");
                ShutDownPort("ERROR 04 No response");
                throw new DriverException("ERROR 04 No response");
            }

            try
            {
                brightness = Convert.ToInt32(tretstr); //now it is from 0 to 255
                if (brightness < 0 || brightness > 255)
                {
                    brightness = 255;
                }

                tl.LogMessage(funcName, "Brightness: " + tretstr);
                PauseForTime(0, 20);
                return true;
            }
            catch
            {
                tl.LogMessage(funcName, "ERROR ReadBrightness Invalid Response: " + tretstr);
                ShutDownPort("ERROR 04 Invalid Response");
                throw new DriverException("ERROR 04 Invalid Response");
            }
        }

        public bool isCoverReady()//flap error
        {

            string funcName = "is Cover ready";
            tl.LogMessage(funcName, "START");

            // Pro firmware is not queried: configReady is set to 1, which allows cover moves.
            if (firmwareType == 1)
            {
                configReady = 1;
                return true;
            }

            Interfacemutex.WaitOne();
            string tretstr = GetResponse(">A#", 2000);
            Interfacemutex.ReleaseMutex();
            tl.LogMessage(funcName, "response: " + tretstr);
            if (tretstr == "")
            {
                tl.LogMessage(funcName, "ERROR 03 Read_Connected is null");
                ShutDownPort("ERROR 03: No response");
                throw new DriverException("ERROR 03: No response");
            }

            // The reply must contain "Ready"; its first character is read as a digit, so "1Ready"
            // gives 1 and "0Ready" gives 0, which blocks cover moves.
            if (tretstr.Contains("Ready")) //First device is reday
            {
                tl.LogMessage(funcName, "OK Connected");
                configReady = Convert.ToInt16(tretstr.Substring(0, 1));
                // A digit other than 0 or 1, e.g. "7Ready", becomes 0 and so also blocks cover
                // moves.
                if (configReady > 1 || configReady < 0)
                {
                    configReady = 0;
                }

                PauseForTime(0, 20);
                return true;
            }
            else
            {
                tl.LogMessage(funcName, "ERROR 03 Invalid Response: " + tretstr);
                ShutDownPort("ERROR 03: No response");
                throw new DriverException("ERROR 03: Invalid Response");
            }
        }//Asks if the device is ready

        public bool ReadDeviceStatus()//get flap status
        {
            string funcName = "Read Status";
            tl.LogMessage(funcName, "Get flatpanel's status");
            Interfacemutex.WaitOne();
            string tretstr = GetResponse(">S#", 2000);
            Interfacemutex.ReleaseMutex();
            tl.LogMessage(funcName, "response: " + tretstr);
            if (tretstr == "")
            {
                tl.LogMessage(funcName, "ERROR 02 No response");
                ShutDownPort("ERROR 02: No response");
                throw new DriverException("ERROR 02 No response");
            }

            try
            {
                // Standard firmware: the characters at indexes 2, 3 and 4 of the stripped reply
                // are motor, light and cover. Digits '1', '0', '2' there give motor 1, light off
                // and cover 2 (Open).
                if (firmwareType == 0)
                {
                    moterStatus = Convert.ToInt16(tretstr.Substring(2, 1));
                    lightStatus = Convert.ToInt16(tretstr.Substring(3, 1));
                    coverStatus = Convert.ToInt16(tretstr.Substring(4, 1));
                }

                if (firmwareType == 1 && !string.IsNullOrEmpty(tretstr))
                {
                    // Pro firmware: the reply is split on the letters M, L, C, D and O and the
                    // first three pieces are parsed. "1L0C2" splits into "1", "0", "2". A
                    // delimiter at the very start leaves an empty first piece, which int.Parse
                    // rejects, ending in the catch below.
                    string[] statusMsg = tretstr.Split(new char[] { 'M', 'L', 'C', 'D','O' });
                    moterStatus = int.Parse(statusMsg[0]);
                    lightStatus = int.Parse(statusMsg[1]);
                    coverStatus = int.Parse(statusMsg[2]);
                }

                tl.LogMessage(funcName, "Status: " + tretstr);
                PauseForTime(0, 20);

                return true;
            }
            catch
            {
                tl.LogMessage(funcName, "ERROR ReadDeviceStatus Invalid Response: " + tretstr);
                ShutDownPort("ERROR 02: No response");
                throw new DriverException("ERROR 02 Read Status Invalid Response");
            }
        }

        /// <summary>
        /// Sends "&gt;V#" and parses the whole reply as an integer. A family below its minimum is
        /// rejected after a dialog: standard "401" fails against 402, while Pro "103" passes
        /// against 103.
        /// </summary>
        public void CheckFirmwareVersion() // GetFirmwareVersion
        {
            string funcName = "Get version";
            tl.LogMessage(funcName, "Get firmware version");

            Interfacemutex.WaitOne();
            string tretstr = GetResponse(">V#", 2000);
            Interfacemutex.ReleaseMutex();
            tl.LogMessage(funcName, "response: " + tretstr);
            if (tretstr == "")
            {
                tl.LogMessage(funcName, "ERROR 01 No response");
                ShutDownPort("ERROR 01: No response");
                throw new DriverException("ERROR 01 No response");
            }

            try
            {
                Firmware_version = Convert.ToInt32(tretstr);//Convert to 402
                tl.LogMessage(funcName, "Version: " + Firmware_version.ToString());
                PauseForTime(0, 20);
            }
            catch
            {
                tl.LogMessage(funcName, "ERROR Read_Firmware_version Invalid Response: " + tretstr);
                ShutDownPort("ERROR 01: No response");
                throw new DriverException("ERROR 01 Invalid Response");
            }

            //New firmware 402 necessity 
            if (firmwareType == 0 && Firmware_version < Driver_Need_FirmVer)
            {
                MessageBox.Show("Please upgrade to the latest firmware .\n ����¹̼���", "Caution", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                ShutDownPort("ERROR 01: Old firmware");
                throw new DriverException("ERROR 01 Old firmware");
            }

            // Pro firmware is checked against its own minimum, 103, not against 402.
            if (firmwareType == 1 && Firmware_version < Driver_Need_FirmProVer)
            {
                MessageBox.Show("Please upgrade to the latest firmware .\n ����¹̼���", "Caution", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                ShutDownPort("ERROR 01: Old firmware");
                throw new DriverException("ERROR 01 Old firmware");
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
                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                return driverVersion;
            }
        }

        public short InterfaceVersion
        {
            get
            {
                LogMessage("InterfaceVersion Get", "1");
                // Reports interface version 1.
                return Convert.ToInt16("1");
            }
        }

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
        /// Read from the cached coverStatus only. The device is not asked; the value changes after
        /// ReadDeviceStatus, OpenCover or CloseCover. Any value other than 0, 1 or 2 gives Unknown.
        /// </summary>
        public CoverStatus CoverState
        {
            get
            {
                if (coverStatus == 1)
                {
                    return CoverStatus.Closed;
                }
                else if (coverStatus == 2)
                {
                    return CoverStatus.Open;
                }
                else if (coverStatus == 0)
                {
                    return CoverStatus.Moving;
                }
                else
                {
                    return CoverStatus.Unknown;
                }
            }
        }

        /// <summary>
        /// Needs configReady set to a nonzero value. Returns at once when the cached state is
        /// already Open; otherwise it blocks for up to 65 s of read timeout plus GetResponse's
        /// one-second pause.
        /// </summary>
        public void OpenCover()
        {
            if (configReady == 0)
            {
                MessageBox.Show("Please configure the postion of cover in GeminiConsole first! \n����GeminiConsole�����ÿ���λ�ã�");
                throw new DriverException("ERROR 05: Cover position not configured");
            }
            else
            {
                //Open the cover
                if (coverStatus == 2)
                    return;

                Interfacemutex.WaitOne();
                // Set to Moving before the long wait, so CoverState read from another thread
                // reports Moving while the call is in progress.
                coverStatus = 0;
                string str = GetResponse(">O#", 65000);
                Interfacemutex.ReleaseMutex();

                if (str == "")
                {
                    ShutDownPort("ERROR 05: No response");
                    throw new DriverException("ERROR 05: No response");
                }

                // Standard firmware succeeds on a reply containing "Opened". Pro firmware succeeds
                // on a numeric reply above zero: "1" counts as success and "0" leads to the error
                // branch.
                if ((str.Contains("Opened") == true) && (firmwareType == 0))
                {
                    coverStatus = 2;
                    PauseForTime(0, 20);
                    return;
                }
                else if ((Convert.ToInt16(str) > 0 ) && (firmwareType == 1))
                {
                    coverStatus = 2;
                    PauseForTime(0, 20);
                    return;
                }
                else
                {
                    ShutDownPort("ERROR 05: No response");
                    throw new DriverException("ERROR 05: Invalid Response");
                }
            }
        }

        /// <summary>
        /// Mirrors OpenCover: "&gt;C#" is sent, the cache is set to Moving meanwhile and to 1
        /// (Closed) on success.
        /// </summary>
        public void CloseCover()
        {
            if (configReady == 0)
            {
                MessageBox.Show("Please configure the postion of cover in GeminiConsole first! \n����GeminiConsole�����ÿ���λ�ã�");
                throw new DriverException("ERROR 06: Cover position not configured");
            }
            else
            {
                if (coverStatus == 1)
                    return;
                

                Interfacemutex.WaitOne();
                coverStatus = 0;
                string str = GetResponse(">C#", 65000);
                Interfacemutex.ReleaseMutex();

                if (str == "")
                {
                    ShutDownPort("ERROR 06: No response");
                    throw new DriverException("ERROR 06: No response");
                }

                // Standard firmware succeeds on a reply containing "Closed"; Pro firmware on a
                // number above zero.
                if ((str.Contains("Closed") == true) && (firmwareType == 0))
                {
                    coverStatus = 1;
                    PauseForTime(0, 20);
                    return;
                }
                else if ((Convert.ToInt16(str) > 0 ) && (firmwareType == 1))
                {
                    coverStatus = 1;
                    PauseForTime(0, 20);
                    return;
                }
                else
                {
                    ShutDownPort("ERROR 06: Invalid Response");
                    throw new DriverException("ERROR 06: Invalid Response");
                }
            }
        }


        public void HaltCover()
        {
            tl.LogMessage("HaltCover", "Not implemented");
            throw new ASCOM.MethodNotImplementedException("HaltCover");
        }

        /// <summary>
        /// Always reports Ready, whether or not the driver is connected.
        /// </summary>
        public CalibratorStatus CalibratorState
        {
            get
            {
                return CalibratorStatus.Ready;
            }
        }

        /// <summary>
        /// returned current brightness level of the flat
        /// the level is differ from setting level if
        /// device not reach the desired level
        /// </summary>
        public int Brightness
        {
            get
            {
                return brightness;
            }
        }

        /// <summary>
        /// Matches the 0 to 255 clamp in ReadBrightness and the 1 to 255 range accepted by
        /// CalibratorOn.
        /// </summary>
        public int MaxBrightness
        {
            get
            {
                return 255;
            }
        }

        /// <summary>
        /// Sends "&gt;D#", waits 100 ms, then sends "&gt;B0#", since brightness is zeroed before
        /// the second command is built.
        /// </summary>
        public void CalibratorOff()
        {
            //Turn Light Off
            Interfacemutex.WaitOne();
            Send(">D#");
            Interfacemutex.ReleaseMutex();
            lightStatus = 0;
            brightness = 0;

            //Wait between last command ">D#" and next command
            PauseForTime(0, 100);

            Interfacemutex.WaitOne();
            Send(">B" + brightness.ToString() + "#");
            Interfacemutex.ReleaseMutex();
        }

        /// <summary>
        /// A value from 1 to 255 sends "&gt;L#" then "&gt;B" with the value: 128 gives "&gt;L#", a
        /// 50 ms wait, then "&gt;B128#". 0 or any value outside that range, e.g. 300 or -5, sends
        /// "&gt;D#" then "&gt;B0#". The parameter hides the Brightness property inside this method.
        /// </summary>
        public void CalibratorOn(int Brightness)
        {
            //Turn light on
            if (Brightness > 0 && Brightness < 256)
            {
                Interfacemutex.WaitOne();
                Send(">L#");
                Interfacemutex.ReleaseMutex();
                brightness = Brightness; //save in variable for status access
                lightStatus = 1;
            }
            else //Turn light off
            {
                Interfacemutex.WaitOne();
                Send(">D#");
                Interfacemutex.ReleaseMutex();

                lightStatus = 0;
                brightness = 0;
            }

            //Wait between last command ">L#" or ">D#" and next command
            PauseForTime(0, 50);

            //Set Brightness
            Interfacemutex.WaitOne();
            Send(">B" + brightness.ToString() + "#");
            Interfacemutex.ReleaseMutex();
        }
        #endregion

        #region Private properties and methods


        /// <summary>
        /// Registers or removes driverID as a CoverCalibrator in the ASCOM Profile, using
        /// regisDriverName as the name shown to users.
        /// </summary>
        private static void RegUnregASCOM(bool bRegister)
        {
            using (Profile P = new Profile())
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
        /// COM registration and unregistration call these static hooks, which pass through to
        /// RegUnregASCOM.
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

        private bool IsConnected
        {
            get
            {
                return connectedState;
            }
        }

        /// <summary>
        /// pop up "NotConnectedException" when the device is not connect but the driver want to send the command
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
                // The trace flag is stored as text and parsed with Convert.ToBoolean; with no
                // stored value, the default "false" leaves tracing off.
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
        /// The message is a string.Format pattern: args fill {0}, {1} and so on, and literal braces
        /// in message must be doubled.
        /// </summary>
        internal void LogMessage(string identifier, string message, params object[] args)
        {
            var msg = string.Format(message, args);
            tl.LogMessage(identifier, msg);
        }
        #endregion
    }
}
