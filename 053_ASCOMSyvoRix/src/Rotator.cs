using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System;
using System.Collections;
using System.Globalization;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace ASCOM.SyvoRix
{
    //
    // Your driver's DeviceID is ASCOM.SyvoRix.Rotator
    //
    // The Guid attribute sets the CLSID for ASCOM.SyvoRix.Rotator
    // The ClassInterface/None addribute prevents an empty interface called
    // _Rotator from being created and used as the [default] interface
    //

    [Guid("447f81da-2029-4892-9202-7b0cfb60228e")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Rotator : IRotatorV3
    {
        private Serial objSerial;// declare serial object

        internal static bool ReverseState;
        internal static string ReverseStateRead;

        internal static int reversecoefficient;

        internal static bool haltcommand;

        private bool Movingstate;

        private Form1 controlPanel;

        internal static bool GoZero;

        internal static double backlash;

        internal static string firmware;
        private float positionhistory;

        internal static string comPort; // COM port name (if needed)
        /// <summary>
        /// Private variable to hold the connected state
        /// </summary>
        internal static bool connectedState; // Local server's connected state
        private Util utilities; // ASCOM Utilities object for use as needed
        private AstroUtils astroUtilities; // ASCOM AstroUtilities object for use as needed

        internal TraceLogger tl; // Local server's trace logger object for diagnostic log with information that you specify

        //
        // Constructor - Must be public for COM registration!
        //
        public Rotator()
        {
            // Most state is static, so every instance in the same process shares one connection
            // and one position.
            connectedState = false;
            tl = new TraceLogger("", "SyvoRix");
            // ReadProfile switches tracing on or off through tl, so tl must be created first.
            ReadProfile(); // Read device configuration from the ASCOM Profile store
            // Only the sky position is stored, so at startup the mechanical position starts equal
            // to it.
            ReadPosition();
            ReadCustomization();
            tl.LogMessage("Rotator", "Starting initialisation");

            utilities = new Util(); //Initialise ASCOM Utilities object
            astroUtilities = new AstroUtils(); // Initialise ASCOM Astronomy Utilities object

            // The real reverse setting is applied on connect from ReverseStateRead, not here.
            ReverseState = false;
            GoZero = false;
            haltcommand = false;
            tl.LogMessage("Rotator", "Completed initialisation");
        }

        //
        // PUBLIC COM INTERFACE IRotatorV3 IMPLEMENTATION
        //

        #region Common properties and methods.

        /// <summary>
        /// ASCOM DeviceID (COM ProgID) for this driver.
        /// The DeviceID is used by ASCOM applications to load the driver at runtime.
        /// </summary>
        internal static string driverID = "ASCOM.SyvoRix.Rotator";
        /// <summary>
        /// Driver description that displays in the ASCOM Chooser.
        /// </summary>
        private static string driverDescription = "SyvoRix-1.3";
        /// <summary>
        /// These strings are profile value names, except the *Default fields, which are fallback
        /// values.
        /// </summary>
        internal static string comPortProfileName = "COM Port"; // Constants used for Profile persistence
        internal static string ASCOMposition = "0";
        internal static string ASCOMreverse = "false";
        internal static string ASCOM = "50";
        internal static string ASCOMbacklash = "0.5";
        internal static string comPortDefault = "COM1";
        internal static string traceStateProfileName = "Trace Level";
        internal static string traceStateDefault = "false";

        /// <summary>
        /// Used only to find the device during connect; all moves then go through objSerial.
        /// </summary>
        public static System.IO.Ports.SerialPort SP = new System.IO.Ports.SerialPort();
        internal static float rotatorPosition = 0;
        internal static float mechanicalPosition = 0;

        /// <summary>
        /// Invokes the Chooser dialog (if necessary)
        /// </summary>
        public void SetupDialog()
        {
        }

        public ArrayList SupportedActions
        {
            get
            {
                tl.LogMessage("SupportedActions Get", "Returning empty arraylist");
                return new ArrayList(); // Return an empty ArrayList because this driver does not have CommandString or CommandBool methods
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            LogMessage("", "Action {0}, parameters {1} not implemented", actionName, actionParameters);
            throw new ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        public void CommandBlind(string command, bool raw)
        {
            // The connection is checked first, so a disconnected caller gets NotConnectedException
            // rather than MethodNotImplementedException.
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
                if (value == IsConnected)
                    return;

                if (value)
                {
                    // 点击连接
                    ReadCustomization();

                    string portnum = "";
                    string firmwareportName = "";
                    LogMessage("Connected Set", "Connecting to port {0}", comPort);
                    // Probe every serial port at 19200 baud and keep only the first one whose
                    // reply, read up to the first 'A', is exactly "SyvoRix". Ports that fail to
                    // open, write or answer within 200 ms are closed and skipped.
                    string[] portNames = System.IO.Ports.SerialPort.GetPortNames();
                    for (int i = 0; i < portNames.Length; i++)
                    {
                        try
                        {
                            SP.PortName = portNames[i];
                            SP.BaudRate = 19200;
                            SP.RtsEnable = false;
                            SP.DtrEnable = false;
                            SP.Open();
                        }
                        catch (Exception) { SP.Close(); continue; }
                        // Pause between opening the port and the first discard and write, so the
                        // probe is not sent straight after Open.
                        System.Threading.Thread.Sleep(500);
                        try
                        {
                            SP.DiscardInBuffer();
                            SP.WriteTimeout = 200;
                            SP.WriteLine("1500001");
                        }
                        catch (Exception) { SP.Close(); continue; }
                        string firmwareReading = "";
                        try
                        {
                            SP.ReadTimeout = 200;
                            firmwareReading = SP.ReadTo("A");


                        }
                        catch (Exception) { SP.Close(); continue; }
                        if (firmwareReading.Equals("SyvoRix") == true)
                        {
                            // The firmware text follows the device name and also ends at the next
                            // 'A'. It is only shown through DriverInfo.
                            firmware = SP.ReadTo("A");
                            firmwareportName = portNames[i];
                            // The probe port must be closed before objSerial opens the same port,
                            // because a Windows COM port can only be held by one handle at a time.
                            SP.Close();
                            break;
                        }
                        SP.Close();
                    }

                    // Keep only the digits of the port name for the numeric Serial.Port, e.g.
                    // "COM12" gives 12. If no port answered, the name is empty, so portnum stays
                    // empty and the method returns without setting connectedState.
                    for (int i = 0; i < firmwareportName.Length; i++)
                    {
                        char currentCharacter = firmwareportName[i];

                        if (currentCharacter >= '0' && currentCharacter <= '9')
                        {
                            portnum = portnum + (currentCharacter.ToString());
                        }

                    }
                    if (portnum == "")
                        return;
                    objSerial = new Serial();       //declare a new object
                    objSerial.Port = Int16.Parse(portnum); //set the Port to open

                    objSerial.Speed = SerialSpeed.ps19200;
                    objSerial.RTSEnable = false;
                    objSerial.DTREnable = false;
                    // Setting Connected to true opens the numbered port at 19200 baud with RTS and
                    // DTR off, matching the probe settings.
                    objSerial.Connected = true; //open the port
                    ShowControlPanel();
                    System.Windows.Forms.Application.DoEvents();
                    connectedState = true;
                    // The reversal coefficient is set only here from the profile string, which
                    // must be exactly "true" (-1) or "false" (1). Any other text shows the message
                    // and returns.
                    if (ReverseStateRead == "true")
                    {
                        ReverseState = true;
                        reversecoefficient = -1;
                    }
                    if (ReverseStateRead == "false")
                    {
                        ReverseState = false;
                        reversecoefficient = 1;
                    }
                    if (ReverseStateRead != "false" && ReverseStateRead != "true")
                    {
                        System.Windows.Forms.MessageBox.Show("Invalid ReverseState 无效反转设置");
                        return;
                    }
                }
                else
                {
                    // controlPanel is the form created by ShowControlPanel on connect.
                    controlPanel.Close();
                    SP.Close();
                    LogMessage("Connected Set", "Disconnecting from port {0}", comPort);
                    objSerial.Connected = false;
                    objSerial.Dispose();
                    connectedState = false;

                }
            }
        }
        private void ShowControlPanel()
        {
            // ShowDialog runs on a thread-pool thread, so connect does not wait for the form to
            // close.
            controlPanel = new Form1();

            // Shows the Form asynchronously. Returns immediately.
            Task.Run(() => { controlPanel.ShowDialog(); });
        }
        public string Description
        {
            get
            {
                return "SyvoRix ASCOM driver";
            }
        }

        public string DriverInfo
        {
            get
            {
                return "Device Firmware : " + firmware;
            }
        }

        public string DriverVersion
        {
            get
            {
                return "V1.3";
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
                return "SyvoRix";
            }
        }

        #endregion
        #region IRotator Implementation

        public bool CanReverse
        {
            get
            {
                return true;
            }
        }

        public void Halt()
        {
            // The move loops see the flag only between their 220 ms sleeps, so the position
            // estimate can advance by one more step after Halt.
            objSerial.Transmit("Stop");
            haltcommand = true;

        }

        public bool IsMoving
        {
            get
            {
                return Movingstate;
            }
        }

        public void Move(float Position)
        {
            if (Math.Abs(Position) >= 0.01)
            {
                haltcommand = false;
                float backlashdirection = 0;

                float requestedTravel;
                // Keep the requested travel before backlash is added; the progress loop spreads
                // this value, not the padded one.
                requestedTravel = Position;
                // Backlash compensation applies only when this move's sign is opposite to the
                // previous one's. With no previous move, positionhistory is 0, the product is 0
                // and no compensation is added. Example with backlash 0.5: previous +5, request
                // -10 gives Position -10.5 and backlashdirection +0.5.
                if (Position * positionhistory < 0 && Position > 0)
                {
                    Position = (float)(Position + backlash);
                    backlashdirection = -1 * (float)backlash;
                }
                if (Position * positionhistory < 0 && Position < 0)
                {
                    Position = (float)(Position - backlash);
                    backlashdirection = (float)backlash;
                }
                positionhistory = Position;

                float almostfinalpos;
                almostfinalpos = Position * 1142;

                float oldpos = rotatorPosition;

                float oldmechpos = mechanicalPosition;
                int steps = Math.Abs((int)Position);
                objSerial.ClearBuffers();

                // Device target: the travel scaled by 1142, truncated toward zero, sign-flipped
                // when reversed, then offset by 1000000. Example: Position 10 gives 1011420, or
                // 988580 when reversed.
                int finalpos = reversecoefficient * (int)almostfinalpos + 1000000;
                if (mechanicalPosition + Position < 0)
                {
                    tl.LogMessage("Move", Position.ToString());

                }
                objSerial.Transmit(finalpos.ToString());

                Movingstate = true;


                // One estimated increment every 220 ms, one per whole unit of travel, so IsMoving
                // and Position change while the device runs. A travel under 1 runs no iteration,
                // so the division by a zero step count is never reached. Halt, called on another
                // thread, ends the loop early.
                for (int i = 0; i < Math.Abs((int)Position); i++)
                {
                    if (haltcommand == true)
                    {
                        haltcommand = false;
                        break;
                    }
                    System.Threading.Thread.Sleep(220);
                    rotatorPosition = rotatorPosition + requestedTravel / steps;


                    mechanicalPosition = mechanicalPosition + requestedTravel / steps;
                }

                // ASCOM Serial timeouts are in seconds; the device's report of the travel made,
                // ending in 'A', has 5 s to arrive.
                objSerial.ReceiveTimeout = 5;
                string[] responses = new string[] { objSerial.ReceiveTerminated("A") };
                string[] reportParts = responses[0].Split('A');
                // The reported travel is truncated to two decimals, e.g. "12.345" gives 1234 and
                // then 12.34. The reverse sign is applied again, and backlashdirection removes the
                // padding. In the example above, a report of -10.5 moves the position by -10.5 +
                // 0.5 = -10.
                double output = Convert.ToDouble(reportParts[0], CultureInfo.InvariantCulture) * 100;
                reportParts[0] = ((int)output).ToString();

                rotatorPosition = oldpos + reversecoefficient * (float)Convert.ToDouble(reportParts[0]) / 100 + backlashdirection;

                mechanicalPosition = oldmechpos + reversecoefficient * (float)Convert.ToDouble(reportParts[0]) / 100 + backlashdirection;
                // Only the rotator position wraps into [0, 360), e.g. -10 gives 350. The
                // mechanical position is left unwrapped here.
                rotatorPosition = (float)astroUtilities.Range(rotatorPosition, 0, true, 360, false);

                Movingstate = false;

                WritePosition();
                objSerial.ClearBuffers();
            }
        }

        public void MoveAbsolute(float Position)
        {
            objSerial.ClearBuffers();
            haltcommand = false;
            // The travel is measured from the current sky position. Targets within 0.01 of it send
            // nothing.
            float totaltravel = Position - rotatorPosition;
            if (Math.Abs(totaltravel) >= 0.01)
            {
                float backlashdirection = 0;
                if ((Position - rotatorPosition) * positionhistory < 0 && Position - rotatorPosition > 0)
                {
                    Position = (float)(Position + backlash);
                    backlashdirection = -1 * (float)backlash;
                }
                if ((Position - rotatorPosition) * positionhistory < 0 && Position - rotatorPosition < 0)
                {
                    Position = (float)(Position - backlash);
                    backlashdirection = (float)backlash;
                }
                // Record the signed travel, including padding, so the next move can detect a
                // reversal.
                positionhistory = Position - rotatorPosition;


                // The step count is the gap between the whole-number parts after backlash padding,
                // e.g. 10.9 to 11.1 gives 1 step.
                int steps = Math.Abs((int)Position - (int)rotatorPosition);

                float oldpos = rotatorPosition;
                float oldmechpos = mechanicalPosition;

                float almostfinalpos;
                almostfinalpos = (Position - rotatorPosition) * 1142;

                int finalpos = reversecoefficient * (int)almostfinalpos + 1000000;


                tl.LogMessage("MoveAbsolute", Position.ToString());

                objSerial.Transmit(finalpos.ToString());

                Movingstate = true;

                for (int i = 0; i < steps; i++)
                {
                    if (haltcommand == true)
                    {
                        haltcommand = false;
                        break;
                    }
                    System.Threading.Thread.Sleep(220);
                    rotatorPosition = rotatorPosition + totaltravel / steps;
                    mechanicalPosition = mechanicalPosition + totaltravel / steps;
                }
                objSerial.ReceiveTimeout = 5;
                string[] responses = new string[] { objSerial.ReceiveTerminated("A") };
                string[] reportParts = responses[0].Split('A');

                double output = Convert.ToDouble(reportParts[0], CultureInfo.InvariantCulture) * 100;
                reportParts[0] = ((int)output).ToString();

                rotatorPosition = oldpos + reversecoefficient * (float)Convert.ToDouble(reportParts[0]) / 100 + backlashdirection;
                mechanicalPosition = oldmechpos + reversecoefficient * (float)Convert.ToDouble(reportParts[0]) / 100 + backlashdirection;

                rotatorPosition = (float)astroUtilities.Range(rotatorPosition, 0, true, 360, false);
                Movingstate = false;

                WritePosition();
                objSerial.ClearBuffers();
            }
        }

        public float Position
        {
            get
            {
                // A pending GoZero is carried out on the next read. It sends a move back by the
                // whole-degree part of the position, blocks for 1 s plus 220 ms per degree, and
                // then forces both positions to 0 without waiting for a device report.
                if (GoZero == true)
                {
                    int steps = (int)rotatorPosition;
                    // Example: rotatorPosition 30.7 with no reversal sends -34260 + 1000000 =
                    // 965740.
                    int finalpos = -1142 * reversecoefficient * steps + 1000000;
                    objSerial.Transmit(finalpos.ToString());
                    Movingstate = true;
                    System.Threading.Thread.Sleep(1000);

                    System.Threading.Thread.Sleep(Math.Abs((int)(rotatorPosition * 220)));
                    GoZero = false;
                    rotatorPosition = 0;
                    mechanicalPosition = 0;
                    Movingstate = false;
                }

                // Every read saves the position and the reverse and backlash settings to the
                // profile.
                WritePosition();
                WriteCustomization();
                tl.LogMessage("Position Get", rotatorPosition.ToString());
                return rotatorPosition;
            }

        }

        public bool Reverse
        {
            get
            {
                return ReverseState;
            }
            set
            {
                // Only the in-memory coefficient changes here. It reaches the profile on the next
                // Position or MechanicalPosition read.
                if (value == true)
                {
                    reversecoefficient = -1;
                    ReverseState = true;
                }
                else
                {
                    reversecoefficient = 1;
                    ReverseState = false;
                }
            }

        }

        public float StepSize
        {
            get
            {
                return 10;
            }

        }

        public float TargetPosition
        {
            get
            {
                tl.LogMessage("TargetPosition Get", rotatorPosition.ToString());
                return rotatorPosition;
            }

        }
        #endregion
        #region IRotatorV3 implimentation 实现

        public float MechanicalPosition
        {
            get
            {
                if (GoZero == true)
                {
                    int steps = (int)rotatorPosition;
                    int finalpos = -1142 * reversecoefficient * steps + 1000000;
                    objSerial.Transmit(finalpos.ToString());
                    Movingstate = true;
                    System.Threading.Thread.Sleep(1000);

                    System.Threading.Thread.Sleep(Math.Abs((int)(rotatorPosition * 220)));
                    GoZero = false;
                    rotatorPosition = 0;
                    mechanicalPosition = 0;
                    Movingstate = false;
                }

                WritePosition();
                WriteCustomization();
                return mechanicalPosition;
            }
        }

        public void MoveMechanical(float Position)
        {
            objSerial.ClearBuffers();
            float totaltravel = Position - mechanicalPosition;

            haltcommand = false;
            float backlashdirection = 0;

            tl.LogMessage("MoveMechanical", Position.ToString());


            // Same reversal rule as Move, but measured against the mechanical position instead of
            // the sky position.
            if ((Position - mechanicalPosition) * positionhistory < 0 && Position - mechanicalPosition > 0)
            {
                Position = (float)(Position + backlash);
                backlashdirection = -1 * (float)backlash;
            }
            if ((Position - mechanicalPosition) * positionhistory < 0 && Position - mechanicalPosition < 0)
            {
                Position = (float)(Position - backlash);
                backlashdirection = (float)backlash;
            }
            positionhistory = Position - mechanicalPosition;

            // Computed after the backlash padding, from whole-number parts, as in MoveAbsolute.
            int steps = Math.Abs((int)Position - (int)mechanicalPosition);

            float oldpos = rotatorPosition;
            float oldmechpos = mechanicalPosition;

            float almostfinalpos;
            almostfinalpos = (Position - mechanicalPosition) * 1142;

            int finalpos = reversecoefficient * (int)almostfinalpos + 1000000;

            tl.LogMessage("MoveAbsolute", Position.ToString());

            if (Math.Abs((double)finalpos) >= 0.01)
            {

                objSerial.Transmit(finalpos.ToString());

                Movingstate = true;
                for (int i = 0; i < steps; i++)
                {
                    if (haltcommand == true)
                    {
                        haltcommand = false;
                        break;
                    }
                    System.Threading.Thread.Sleep(220);
                    mechanicalPosition = mechanicalPosition + totaltravel / steps;
                    rotatorPosition = rotatorPosition + totaltravel / steps;
                    rotatorPosition = (float)astroUtilities.Range(rotatorPosition, 0, true, 360, false);

                }
                objSerial.ReceiveTimeout = 5;
                string[] responses = new string[] { objSerial.ReceiveTerminated("A") };
                string[] reportParts = responses[0].Split('A');

                double output = Convert.ToDouble(reportParts[0], CultureInfo.InvariantCulture) * 100;
                reportParts[0] = ((int)output).ToString();

                // The mechanical report is applied first; both positions move by the same reported
                // amount.
                mechanicalPosition = oldmechpos + reversecoefficient * (float)Convert.ToDouble(reportParts[0]) / 100 + backlashdirection;
                rotatorPosition = oldpos + reversecoefficient * (float)Convert.ToDouble(reportParts[0]) / 100 + backlashdirection;

                rotatorPosition = (float)astroUtilities.Range(rotatorPosition, 0, true, 360, false);

                Movingstate = false;

                WritePosition();
                objSerial.ClearBuffers();

                // After the position is saved, both values are normalised again. The sky position
                // keeps the value derived from the device report.
                mechanicalPosition = (float)astroUtilities.Range(mechanicalPosition, 0, true, 360, false);
                rotatorPosition = (float)astroUtilities.Range(rotatorPosition, 0, true, 360, false);

            }

        }

        public void Sync(float Position)
        {
            tl.LogMessage("Sync", Position.ToString());
            // Sync redefines only the sky position; the mechanical position is unchanged. The new
            // value is persisted on the next WritePosition.
            rotatorPosition = Position;
            rotatorPosition = (float)astroUtilities.Range(Position, 0, true, 360, false);
        }


        #endregion
        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development

        #region ASCOM Registration

        // Register or unregister driver for ASCOM. This is harmless if already
        // registered or unregistered.
        //
        private static void RegUnregASCOM(bool bRegister)
        {

            using (var P = new Profile())
            {
                P.DeviceType = "Rotator";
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
        /// This function registers the driver with the ASCOM Chooser and
        /// is called automatically whenever this class is registered for COM Interop.
        /// </summary>
        /// <param name="t">Type of the class being registered, not used.</param>
        /// <remarks>
        /// This method typically runs in two distinct situations:
        /// <list type="numbered">
        /// <item>
        /// In Visual Studio, when the project is successfully built.
        /// For this to work correctly, the option <c>Register for COM Interop</c>
        /// must be enabled in the project settings.
        /// </item>
        /// <item>During setup, when the installer registers the assembly for COM Interop.</item>
        /// </list>
        /// This technique should mean that it is never necessary to manually register a driver with ASCOM.
        /// </remarks>
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            RegUnregASCOM(true);
        }

        /// <summary>
        /// This function unregisters the driver from the ASCOM Chooser and
        /// is called automatically whenever this class is unregistered from COM Interop.
        /// </summary>
        /// <param name="t">Type of the class being registered, not used.</param>
        /// <remarks>
        /// This method typically runs in two distinct situations:
        /// <list type="numbered">
        /// <item>
        /// In Visual Studio, when the project is cleaned or prior to rebuilding.
        /// For this to work correctly, the option <c>Register for COM Interop</c>
        /// must be enabled in the project settings.
        /// </item>
        /// <item>During uninstall, when the installer unregisters the assembly from COM Interop.</item>
        /// </list>
        /// This technique should mean that it is never necessary to manually unregister a driver from ASCOM.
        /// </remarks>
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
                driverProfile.DeviceType = "Rotator";
                tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, string.Empty, traceStateDefault));
                comPort = driverProfile.GetValue(driverID, comPortProfileName, string.Empty, comPortDefault);
                rotatorPosition = (float)(Convert.ToDouble(driverProfile.GetValue(driverID, ASCOMposition, string.Empty, "0")));

            }

        }

        internal void ReadPosition()
        {


            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Rotator";
                rotatorPosition = (float)(Convert.ToDouble(driverProfile.GetValue(driverID, ASCOMposition, string.Empty, "0")));
                mechanicalPosition = rotatorPosition;

            }
        }

        // read customised profile information 读取自定义设置
        internal void ReadCustomization()
        {

            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Rotator";
                ReverseStateRead = driverProfile.GetValue(driverID, ASCOMreverse, string.Empty, "false");
                backlash = Convert.ToDouble(driverProfile.GetValue(driverID, ASCOMbacklash, string.Empty, "0.5"));

            }
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal void WriteProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Rotator";
                driverProfile.WriteValue(driverID, traceStateProfileName, tl.Enabled.ToString());
                driverProfile.WriteValue(driverID, comPortProfileName, comPort.ToString());

            }
        }

        internal void WritePosition()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Rotator";
                // Only the sky position is saved; the mechanical position is rebuilt from it at
                // the next start.
                driverProfile.WriteValue(driverID, ASCOMposition, rotatorPosition.ToString());

            }
        }


        internal void WriteCustomization()
        {
            using (Profile driverProfile = new Profile())
            {
                string currentreverse;
                // Any coefficient other than 1 is saved as "true".
                if (reversecoefficient == 1)
                {
                    currentreverse = "false";
                }
                else
                {
                    currentreverse = "true";
                }
                driverProfile.DeviceType = "Rotator";
                driverProfile.WriteValue(driverID, ASCOMreverse, currentreverse);
                driverProfile.WriteValue(driverID, ASCOMbacklash, backlash.ToString());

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
            var msg = string.Format(message, args);
            tl.LogMessage(identifier, msg);
        }
        #endregion
    }
}
