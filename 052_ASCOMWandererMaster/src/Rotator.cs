//tabs=4
// --------------------------------------------------------------------------------
//
// ASCOM Rotator driver for WandererMaster
//
// --------------------------------------------------------------------------------
//

using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.IO.Ports;
using System.Threading;
using System.Windows.Forms;
using System.Threading.Tasks;

using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;


namespace ASCOM.WandererMaster
{
    //
    // Your driver's DeviceID is ASCOM.WandererMaster.Rotator
    //

    /// <summary>
    /// Your driver's ID is ASCOM.WandererMaster.Rotator
    /// The Guid attribute sets the CLSID for ASCOM.WandererMaster.Rotator
    /// The ClassInterface/None attribute prevents an empty interface called
    /// _WandererMaster from being created and used as the [default] interface
    /// </summary>
    [Guid("7678cad0-66f0-43cd-8939-ba6b50525421")]

    [ClassInterface(ClassInterfaceType.None)]

    public class Rotator : IRotatorV3
    {
        private Serial objSerial;
        /// <summary>
        /// These fields are static, so every instance in the process shares one connection and
        /// position state.
        /// </summary>
        internal static bool ReverseState;
        internal static string wrap; //保存缠绕角度
        internal static bool formopen;
        internal static string ReverseStateRead;
        internal static int reversecoefficient;
        internal static bool haltcommand;
        private bool Movingstate;
        private Form1 M;
        internal static bool GoZero;
        internal static double backlash; //背隙
        internal static string firmware;
        /// <summary>
        /// Signed size of the last move; its sign decides whether the next move gets backlash
        /// compensation.
        /// </summary>
        private float positionhistory;

        //
        // Driver ID and descriptive string that shows in the Chooser
        //

        internal static string driverID = "ASCOM.WandererMaster.Rotator";
        private static string driverDescription = "WandererMaster-1.1";

        internal static string comPortProfileName = "COM Port"; // Constants used for Profile persistence
        /// <summary>
        /// These strings are profile value names, not values. Their defaults are passed separately
        /// in the Read methods.
        /// </summary>
        internal static string ASCOMposition = "0";
        internal static string ASCOMreverse = "false";
        internal static string ASCOMspeed = "50";
        internal static string ASCOMbacklash = "0.5";
        internal static string comPortDefault = "COM1";
        internal static string traceStateProfileName = "Trace Level";
        internal static string traceStateDefault = "false";

        internal static string comPort; // Variables to hold the currrent device configuration

        /// <summary>
        /// Private variable to hold the connected state
        /// </summary>
        internal static bool connectedState;

        /// <summary>
        /// This port is used only to probe for the device and is closed afterwards. Device traffic
        /// goes through objSerial.
        /// </summary>
        public static SerialPort SP = new SerialPort();
        /// <summary>
        /// Position after Sync, kept in the range 0 to under 360 after each completed move.
        /// </summary>
        internal static float rotatorPosition = 0;// Current rotator position
        internal static float mechanicalPosition = 0;// Current mechanical position

        /// <summary>
        /// Private variable to hold an ASCOM Utilities object
        /// </summary>
        private Util utilities;

        /// <summary>
        /// Private variable to hold an ASCOM AstroUtilities object to provide the Range method
        /// </summary>
        private AstroUtils astroUtilities;

        /// <summary>
        /// Variable to hold the trace logger object (creates a diagnostic log file with information that you specify)
        /// </summary>
        internal TraceLogger tl;

        /// <summary>
        /// Initializes a new instance of the <see cref="Rotator"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public Rotator()
        {
            connectedState = false;

            // Create the trace logger early (before any objects are created) so that tracelogger is initialized for the startup code

            tl = new TraceLogger("", "WandererMaster");

            // Read driver profile (replaces SetupDialog during COM Registration)

            ReadProfile();
            // This reads the same stored position again and sets mechanicalPosition equal to it,
            // so both start out equal.
            ReadPosition();
            ReadCustomization();

            // Log the startup in the trace log

            tl.LogMessage("Rotator", "Starting initialisation");

            utilities = new Util(); //Initialise util object
            astroUtilities = new AstroUtils(); // Initialise astro utilities object

            // The stored reverse setting is applied only when connecting. Until then, or until
            // Reverse is set, reversecoefficient keeps the static default.
            ReverseState = false;
            GoZero = false;
            haltcommand = false;

            tl.LogMessage("Rotator", "Completed initialisation");
        }

        /// <summary>
        /// Displays the Setup Dialog form.
        /// If the user clicks the OK button to dismiss the form, then
        /// the new settings are saved.
        /// </summary>
        public void SetupDialog()
        {
            using (SetupDialogForm F = new SetupDialogForm(tl))
            {
                if (F.ShowDialog() == DialogResult.OK)
                {
                    WriteProfile(); // Persist device configuration values to the ASCOM Profile store
                }
            }
        }

        //
        // PUBLIC COM INTERFACE IRotatorV3 IMPLEMENTATION
        //

        #region Common properties and methods.

        /// <summary>
        /// Returns an empty arraylist to signify that the driver does not support any Actions.
        /// </summary>
        public ArrayList SupportedActions
        {
            get
            {
                tl.LogMessage("SupportedActions Get", "Returning empty arraylist");
                return new ArrayList();
            }
        }

        /// <summary>
        /// Invokes the specified device-specific action. No actions are supported by this driver.
        /// </summary>
        /// <param name="actionName">A well known name that identifies the action to be executed</param>
        /// <param name="actionParameters">List of required parameters or an <see cref="String.Empty">Empty String</see> if none are required</param>
        /// <returns>Never returns; always throws.</returns>
        public string Action(string actionName, string actionParameters)
        {
            LogMessage("", "Action {0}, parameters {1} not implemented", actionName, actionParameters);
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        /// <summary>
        /// Not supported by this driver.
        /// </summary>
        /// <param name="command">The literal command string to be transmitted.</param>
        /// <param name="raw">
        /// if set to <c>true</c> the string is transmitted 'as-is'.
        /// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
        /// </param>
        public void CommandBlind(string command, bool raw)
        {
            CheckConnected("CommandBlind");
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
        }

        /// <summary>
        /// Not supported by this driver.
        /// </summary>
        /// <param name="command">The literal command string to be transmitted.</param>
        /// <param name="raw">
        /// if set to <c>true</c> the string is transmitted 'as-is'.
        /// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
        /// </param>
        public bool CommandBool(string command, bool raw)
        {
            CheckConnected("CommandBool");
            throw new ASCOM.MethodNotImplementedException("CommandBool");
        }

        /// <summary>
        /// Not supported by this driver.
        /// </summary>
        /// <param name="command">The literal command string to be transmitted.</param>
        /// <param name="raw">
        /// if set to <c>true</c> the string is transmitted 'as-is'.
        /// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
        /// </param>
        public string CommandString(string command, bool raw)
        {
            CheckConnected("CommandString");
            throw new ASCOM.MethodNotImplementedException("CommandString");
        }

        /// <summary>
        /// Releases the trace logger and utility objects.
        /// </summary>
        public void Dispose()
        {
            // Clean up the trace logger and util objects
            tl.Enabled = false;
            tl.Dispose();
            tl = null;
            utilities.Dispose();
            utilities = null;
            astroUtilities.Dispose();
            astroUtilities = null;
        }

        #endregion

        #region Common properties and methods.

        /// <summary>
        /// Returns the connection status of the driver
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
                if (value == IsConnected)
                    return;

                if (value)
                {
                    ReadCustomization();
                    string num = "";
                    string port = "";//automatically detect port WandererMaster started on
                    LogMessage("Connected Set", "Connecting to port {0}", comPort);

                    // Every port is probed in turn at 19200 baud. A port counts only if its reply
                    // up to the first "A" is exactly "WandererMasterRotator", and the text up to
                    // the next "A" is kept as the firmware string.
                    string[] ComNames = SerialPort.GetPortNames();
                    int i = ComNames.Length;

                    for (int list = 0; i > list; list++)
                    {
                        try
                        {
                            SP.PortName = ComNames[list];
                            SP.BaudRate = 19200;
                            SP.Open();
                        }
                        catch (Exception)
                        {
                            SP.Close();
                            continue;
                        }

                        // The query is sent only after this 1.5 s pause. The reply is then awaited
                        // for just 200 ms.
                        Thread.Sleep(1500);

                        SP.DiscardInBuffer();
                        SP.WriteTimeout = 500;

                        try
                        {
                            SP.WriteLine("1500001");//ask the comport if WandererMaster started on it
                        }
                        catch (Exception)
                        {
                            continue;
                        }
                        string answer = "";
                        try
                        {
                            SP.ReadTimeout = 200;
                            answer = SP.ReadTo("A");
                        }
                        catch (Exception)
                        {
                            SP.Close();
                            continue;
                        }

                        if (answer == "WandererMasterRotator")
                        {
                            firmware = SP.ReadTo("A");//Read firmware
                            port = ComNames[list];
                            // The probe port is closed on a match so objSerial can open the same
                            // port below.
                            SP.Close();
                            break;
                        }
                        else
                        {
                            SP.Close();
                            continue;
                        }
                    }//end automatically detecting port WandererMaster started on

                    // The digits of the detected name give the port number, for example "COM12"
                    // gives 12. If no port answered, num stays empty and the setter returns with
                    // connectedState still false and no exception.
                    for (int charIndex = 0; charIndex < port.Length; charIndex++)
                    {
                        char x = port[charIndex];
                        if (x >= '0' & x <= '9')
                        {
                            num += x.ToString();
                        }
                    }

                    if (num == "")
                    {
                        return;
                    }

                    objSerial = new Serial
                    {
                        Port = int.Parse(num),
                        Speed = (SerialSpeed)19200,
                        Connected = true
                    };

                    connectedState = true;

                    // comPort is built from the setup form's port value, not from the detected
                    // port.
                    comPort = "COM" + Convert.ToString(SetupDialogForm.port);

                    // Only the exact strings "true" and "false" set the direction. Any other
                    // stored value shows a message and leaves ReverseState and reversecoefficient
                    // unchanged.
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
                        MessageBox.Show("Invalid ReverseState 无效反转设置");
                    }

                    M = new Form1();
                    // The form is shown modally on a pool thread so this setter returns without
                    // waiting for it to close.
                    Task.Run(() => M.ShowDialog());

                }
                else//disconnect

                {


                    // Disconnect runs only when currently connected, because of the early return
                    // above, so objSerial and M exist here. connectedState is cleared last.
                    Application.Exit();
                    SP.Close();

                    LogMessage("Connected Set", "Disconnecting from port {0}", comPort);

                    objSerial.Connected = false;
                    objSerial.Dispose();
                    this.M.Close();
                    connectedState = false;
                }
            }
        }

        /// <summary>
        /// Returns a description of the device, such as manufacturer and model number. Any ASCII characters may be used.
        /// </summary>
        /// <value>The description.</value>
        public string Description
        {
            get
            {
                return "WandererMaster  ASCOM driver";
            }
        }

        /// <summary>
        /// Returns a description of the driver, including the device firmware.
        /// </summary>
        /// <value>The description.</value>
        public string DriverInfo
        {
            get
            {
                return "Device Firmware : " + firmware;
            }
        }

        /// <summary>
        /// A string containing only the major and minor version of the driver.
        /// </summary>
        public string DriverVersion
        {
            get
            {
                return "V1.1"; // Available version
            }
        }

        /// <summary>
        /// The interface version number that this device supports.
        /// </summary>
        public short InterfaceVersion
        {
            get
            {
                LogMessage("InterfaceVersion Get", "3");
                return Convert.ToInt16("3");
            }
        }

        /// <summary>
        /// The short name of the driver, for display purposes
        /// </summary>
        public string Name
        {
            get
            {
                return "WandererMaster V1.1";
            }
        }

        /// <summary>
        /// Indicates whether the rotator supports the Reverse method.
        /// </summary>
        /// <value>always <c>true</c>.</value>
        public bool CanReverse
        {
            get
            {
                return true;
            }
        }

        public void Halt()
        {
            // This flag is what the polling loops in the move methods check. They reset it
            // themselves before and after each move.
            haltcommand = true;
            objSerial.Transmit("Stop");
        }

        /// <summary>
        /// Returns a flag showing whether this device is currently moving
        /// </summary>
        public bool IsMoving
        {
            get
            {
                // This is true only while a move or return-to-zero call is running, and those
                // calls block until done.
                return Movingstate;
            }
        }

        /// <summary>
        /// Causes the rotator to move Position degrees relative to the current Position value.
        /// </summary>
        /// <value>position in degrees</value>
        public void Move(float position)
        {
            if (position != 0)
            {
                objSerial.ClearBuffers();
                objSerial.Transmit("1500010");
                System.Threading.Thread.Sleep(500);//潜在bug，或者用来解决问题的方法
                haltcommand = false;

                float plus = 0;
                float order = position;
                // The backlash rule depends on the sign of the previous move kept in
                // positionhistory. A move that reverses direction is lengthened by backlash in the
                // new direction, and plus holds the opposite amount so the reported position
                // leaves out the extra travel. Example: previous move -5, request +10, backlash
                // 0.5 gives position 10.5 and plus -0.5. positionhistory starts at 0, so the first
                // move after construction gets no compensation, and moves in the same direction
                // get none either.
                if (position * positionhistory < 0 && position > 0)
                {
                    position = (float)(position + backlash);
                    plus = -1 * (float)backlash;
                }
                if (position * positionhistory < 0 && position < 0)
                {
                    position = (float)(position - backlash);
                    plus = (float)backlash;
                }
                positionhistory = position; //注意初始情况没有赋值！！！！

                // The factor 106 turns degrees into the step count sent to the device, and the int
                // cast truncates toward zero. Example: 10.5 degrees gives 1113 steps, and 0.3
                // degrees gives 31.8, sent as 31.
                float degree = position * 106;
                float currentposition = rotatorPosition;
                float currentmechanical = mechanicalPosition;

                // abs is the whole-degree part of the move, so a move under 1 degree leaves it at
                // 0. The loop then never runs and never divides order by abs.
                int abs = Math.Abs((int)position);
                objSerial.ClearBuffers();
                int steps = reversecoefficient * (int)degree;
              
                if (mechanicalPosition + position < 0)
                {
                    tl.LogMessage("Move", position.ToString());
                }

                objSerial.Transmit(steps.ToString());
                Movingstate = true;
                for (int i = 0; i < Math.Abs((int)position); i++)
                {
                    if (haltcommand)
                    {
                        break;
                    }
                    Thread.Sleep(160);
                    rotatorPosition = rotatorPosition + order / abs;
                    mechanicalPosition = mechanicalPosition+ order/abs; ;
                }

                // ReceiveTimeout on the ASCOM Serial object is in seconds, so the reply is awaited
                // for up to 10 s after the loop ends.
                objSerial.ReceiveTimeout = 10;
                string answer = "0";
                try
                {
                   // The reply is a distance in degrees ending in "A", and only the text before
                   // the first "A" is parsed. A timeout or read failure is reported as missing
                   // power. In that case rotatorPosition is put back to its value before the move
                   // and nothing is written to the profile.
                   answer = objSerial.ReceiveTerminated("A");
                }

                catch (Exception)
                {
                    MessageBox.Show("Rotator not powered! 未供电！", "Warining", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    rotatorPosition = currentposition; //避免错误结果的过度记录
                    Movingstate = false;
                    return;
                }

                string[] distance = answer.Split('A');

                // A reported distance below the whole-degree request, with no halt pending, is
                // shown as cable wrap. The position is still updated from the shorter distance.
                if (Math.Abs((float)Convert.ToDouble(distance[0])) < Math.Abs((int)position) & haltcommand==false)
                {
                    MessageBox.Show("Cable Wrap Detected! 检测到缠线！", "Warining", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    Movingstate = false;
                }

                if (Math.Abs((float)Convert.ToDouble(distance[0])) > Math.Abs((int)position) & haltcommand == false)
                {
                    distance[0] = (reversecoefficient * position).ToString();
                }
                haltcommand = false;

                // The new position is the snapshot from before the move, plus the reported
                // distance in driver direction, plus the backlash correction. Example: 350 + 10.5
                // - 0.5 = 360, which Range wraps to 0, since the range is 0 inclusive to 360
                // exclusive. mechanicalPosition is not wrapped here.
                rotatorPosition = currentposition + reversecoefficient * (float)Convert.ToDouble(distance[0])+plus;
                mechanicalPosition = currentmechanical + reversecoefficient * (float)Convert.ToDouble(distance[0])+plus;
                rotatorPosition = (float)astroUtilities.Range(rotatorPosition, 0, true, 360, false); // Wrap the rotator position into 0..360 degrees
                Movingstate = false;

                // Only rotatorPosition is persisted. On the next start ReadPosition copies it into
                // mechanicalPosition as well.
                WritePosition();
                
                objSerial.ClearBuffers();
            }
        }

        /// <summary>
        /// Causes the rotator to move the absolute range [Position] degrees.
        /// </summary>
        /// <value>position in degrees</value>
        public void MoveAbsolute(float position)
        {


            objSerial.Transmit("1500010");
            System.Threading.Thread.Sleep(200);//潜在bug，或者用来解决问题的方法
            objSerial.ClearBuffers();
            haltcommand = false;

            // order is taken before backlash is added, so the interim loop steps cover the
            // requested travel only. If the target equals the current position, only the leading
            // command and buffer clear take place.
            float order = position - rotatorPosition;

            if (order != 0)
            {
                float plus = 0;
                if ((position - rotatorPosition) * positionhistory < 0 && (position - rotatorPosition) > 0)
                {
                    position = (float)(position + backlash);
                    plus = -1 * (float)backlash;
                }
                if ((position - rotatorPosition) * positionhistory < 0 && (position - rotatorPosition) < 0)
                {
                    position = (float)(position - backlash);
                    plus = (float)backlash;
                }
                // A signed difference is stored, matching what Move stores, so the next move of
                // any kind can compare directions.
                positionhistory = position - rotatorPosition;

                int abs = Math.Abs((int)position - (int)rotatorPosition);
                float currentposition = rotatorPosition;
                float currentmechanical = mechanicalPosition;

                float degree = (position - rotatorPosition) * 106;
                int steps = reversecoefficient * (int)degree;
                tl.LogMessage("MoveAbsolute", position.ToString());
                objSerial.Transmit(steps.ToString());
                Movingstate = true;

                for (int i = 0; i < abs; i++)
                {
                    if (haltcommand)
                    {
                        haltcommand = false;
                        break;
                    }
                    Thread.Sleep(160);
                    rotatorPosition = rotatorPosition + order / abs;
                    mechanicalPosition = mechanicalPosition + order / abs;
                }

                objSerial.ReceiveTimeout = 10;


                string answer = "0";
                try
                {
                    answer = objSerial.ReceiveTerminated("A");
                }

                catch (Exception)
                {
                    MessageBox.Show("Rotator not powered! 未供电！", "Warining", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    rotatorPosition = currentposition; //避免错误结果的过度记录
                    Movingstate = false;
                    return;
                }
                string[] distance = answer.Split('A');

                if (Math.Abs((float)Convert.ToDouble(distance[0])) < Math.Abs((int)(position - currentposition)) & haltcommand == false)
                {
                    MessageBox.Show("Cable Wrap Detected! 检测到缠线！", "Warining", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    Movingstate = false;
                }

                if (Math.Abs((float)Convert.ToDouble(distance[0])) > Math.Abs((int)(position - currentposition)) & haltcommand == false)
                {
                    distance[0] = (reversecoefficient * (position - currentposition)).ToString();
                }

                rotatorPosition = currentposition + reversecoefficient * (float)Convert.ToDouble(distance[0]) + plus;
                mechanicalPosition = currentmechanical + reversecoefficient * (float)Convert.ToDouble(distance[0]) + plus;
                rotatorPosition = (float)astroUtilities.Range(rotatorPosition, 0, true, 360, false); // Wrap the rotator position into 0..360 degrees

                Movingstate = false;

               

                WritePosition();
                objSerial.ClearBuffers();
            }

        }

        /// <summary>
        /// Return the rotator's current position in degrees.
        /// If a return to zero has been requested, the rotator is first driven back to 0 degrees.
        /// </summary>
        /// <value>rotator's current position in degrees</value>
        public float Position
        {
            get
            {
                // A pending GoZero makes this getter block while the rotator drives back to 0. The
                // step count is -106 * reversecoefficient * whole degrees. Example: 45.6 degrees
                // with coefficient 1 gives -4770 steps. The wait is 1000 ms plus |position * 130|
                // ms, for example 1000 + 5928 ms. No reply is read: both positions are simply set
                // to 0 afterwards.
                if(GoZero)
                {
                    objSerial.Transmit("1500010");
                    System.Threading.Thread.Sleep(200);//潜在bug，或者用来解决问题的方法

                    int zerono = (int)rotatorPosition;

                    int zerosteps = -106 * reversecoefficient * zerono;

                    objSerial.Transmit(zerosteps.ToString());
                    Movingstate = true;
                    Thread.Sleep(1000);
                    Thread.Sleep(Math.Abs((int)(rotatorPosition * 130)));

                    GoZero = false;
                    rotatorPosition = 0;
                    mechanicalPosition = 0;
                    Movingstate = false;
                }

                // Every read persists both the position and the customization, which includes the
                // reverse state set through Reverse.
                WritePosition();
                WriteCustomization();
                tl.LogMessage("Position Get", rotatorPosition.ToString());
                return rotatorPosition;
            }
        }

        /// <summary>
        /// Indicates whether the rotator direction has been reversed
        /// </summary>
        public bool Reverse
        {
            get
            {
                return ReverseState;
            }
            set
            {
                // Only the coefficient changes here. The new direction reaches the profile on the
                // next Position or MechanicalPosition read.
                if (value)
                {
                    reversecoefficient = -1;
                    ReverseState = true;
                    return;
                }
                reversecoefficient = 1;
                ReverseState = false;
            }
        }

        /// <summary>
        /// returns the step size
        /// </summary>
        /// <value>10°</value>
        public float StepSize
        {
            get
            {
                return 10;
            }
        }

        /// <summary>
        /// returns the current rotator position, as moves complete before returning.
        /// </summary>
        /// <value>same as the current position in degrees</value>
        public float TargetPosition
        {
            get
            {
                tl.LogMessage("TargetPosition Get", rotatorPosition.ToString());
                return rotatorPosition;
            }
        }
        #endregion

        #region Rotator-specific properties and methods
        /// <summary>
        /// Returns the rotator's mechanical position in degrees. It is not changed by Sync.
        /// </summary>
        /// <value>rotator's current mechanical position in degrees</value>
        public float MechanicalPosition
        {
            get
            {
                // This return to zero is the same as in Position; either getter clears GoZero, so
                // only the first read after it is set performs the move.
                if (GoZero)
                {
                    objSerial.Transmit("1500010");
                    System.Threading.Thread.Sleep(200);//潜在bug，或者用来解决问题的方法

                    int zerono = (int)rotatorPosition;

                    int zerosteps = -106 * reversecoefficient * zerono;

                    objSerial.Transmit(zerosteps.ToString());
                    Movingstate = true;
                    Thread.Sleep(1000);
                    Thread.Sleep(Math.Abs((int)(rotatorPosition * 130)));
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
        /// <summary>
        /// Causes the rotator to move to the mechanical position [Position] degrees.
        /// </summary>
        /// <value>position in degrees</value>
        public void MoveMechanical(float position)
        {
            objSerial.ClearBuffers();
            objSerial.Transmit("1500010");
            System.Threading.Thread.Sleep(200);//潜在bug，或者用来解决问题的方法

            float order = position - mechanicalPosition;


            haltcommand = false;
            
            float plus = 0;
            tl.LogMessage("MoveMechanical", position.ToString());
            
            // The backlash rule is the same as in Move, but it acts on the distance from the
            // current mechanical position rather than on a relative request.
            if ((position - mechanicalPosition) * positionhistory < 0 && (position - mechanicalPosition) > 0)
            {
                position = (float)(position + backlash);
                plus = -1 * (float)backlash;
            }
            if ((position - mechanicalPosition) * positionhistory < 0 && (position - mechanicalPosition) < 0)
            {
                position = (float)(position - backlash);
                plus = (float)backlash;
            }
            positionhistory = position - mechanicalPosition;

            // Each position is truncated before subtracting. Example: from 10.7 to 20.2 gives 20 -
            // 10 = 10 loop steps.
            int abs = Math.Abs((int)position - (int)mechanicalPosition);
            float currentposition = rotatorPosition;
            float currentmechanical = mechanicalPosition;

            float degree = (position - mechanicalPosition) * 106;
            int steps = reversecoefficient * (int)degree;
            tl.LogMessage("MoveAbsolute", position.ToString());
            objSerial.Transmit(steps.ToString());
            Movingstate = true;

            for (int i = 0; i < abs; i++)
            {
                if (haltcommand)
                {
                    haltcommand = false;
                    break;
                }
                Thread.Sleep(160);
                mechanicalPosition = mechanicalPosition + order / abs;
                rotatorPosition = rotatorPosition + order / abs;
                rotatorPosition = (float)astroUtilities.Range(rotatorPosition, 0, true, 360, false);    
            }
            objSerial.ReceiveTimeout = 10;


            string answer = "0";
            try
            {
                answer = objSerial.ReceiveTerminated("A");
            }

            catch (Exception)
            {
                MessageBox.Show("Rotator not powered! 未供电！", "Warining", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                rotatorPosition = currentposition; //避免错误结果的过度记录
                Movingstate = false;
                return;
            }

            string[] distance = answer.Split('A');

            if (Math.Abs((float)Convert.ToDouble(distance[0])) < Math.Abs((int)(position - currentmechanical)) & haltcommand == false)
            {
                MessageBox.Show("Cable Wrap Detected! 检测到缠线！", "Warining", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Movingstate = false;
            }

            if (Math.Abs((float)Convert.ToDouble(distance[0])) > Math.Abs((int)(position - currentmechanical)) & haltcommand == false)
            {
                distance[0] = (reversecoefficient * (position - currentmechanical)).ToString();
            }

            mechanicalPosition = currentmechanical + reversecoefficient * (float)Convert.ToDouble(distance[0]) +plus;

            rotatorPosition = currentposition + reversecoefficient * (float)Convert.ToDouble(distance[0]) + plus;
            rotatorPosition = (float)astroUtilities.Range(rotatorPosition, 0, true, 360, false);

            Movingstate = false;



            WritePosition();
            objSerial.ClearBuffers();


            mechanicalPosition = (float)astroUtilities.Range(mechanicalPosition, 0, true, 360, false);
            rotatorPosition = (float)astroUtilities.Range(position, 0, true, 360, false);
        }


        /// <summary>
        /// Immediately changes the rotator's Position value to the specified value (Synch feature)
        /// </summary>
        /// <value>position in degrees</value>
        public void Sync(float position)
        {
            tl.LogMessage("Sync", position.ToString());
            // Sync changes only rotatorPosition: nothing is sent to the device and
            // mechanicalPosition keeps its value. Example: 370 is stored as 10 and -10 as 350.
            rotatorPosition = position;
            rotatorPosition = (float)astroUtilities.Range(position, 0, true, 360, false);//设置成一样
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
            using (var P = new ASCOM.Utilities.Profile())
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
                driverProfile.DeviceType = "Rotator";
                tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, string.Empty, traceStateDefault));
                comPort = driverProfile.GetValue(driverID, comPortProfileName, string.Empty, comPortDefault);
                rotatorPosition = (float)Convert.ToDouble(driverProfile.GetValue(driverID, ASCOMposition, string.Empty, "0"));
            }
        }

        internal void ReadPosition()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Rotator";
                rotatorPosition = (float)Convert.ToDouble(driverProfile.GetValue(driverID, ASCOMposition, string.Empty, "0"));
                mechanicalPosition = rotatorPosition;
            }
        }

        internal void ReadCustomization()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Rotator";
                ReverseStateRead = driverProfile.GetValue(driverID, ASCOMreverse, string.Empty, "false");
                wrap = driverProfile.GetValue(driverID, "wrap", string.Empty, "1500010");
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
                // Only the trace state and port are written here; position and customization have
                // their own writers.
                driverProfile.WriteValue(driverID, comPortProfileName, comPort.ToString());
            }
        }

        internal void WritePosition()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Rotator";
                driverProfile.WriteValue(driverID, ASCOMposition, rotatorPosition.ToString());
            }
        }

        internal void WriteCustomization()

        {
            using (Profile driverProfile = new Profile())
            {
                string reverseState;

                // A coefficient of 1 is stored as "false" and any other value as "true".
                if (reversecoefficient == 1)
                {
                    reverseState = "false";
                }
                else
                {
                    reverseState = "true";
                }

                driverProfile.DeviceType = "Rotator";
                driverProfile.WriteValue(driverID, ASCOMreverse, reverseState);
                driverProfile.WriteValue(driverID, "wrap", wrap);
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
