/*
 * Implements an ASCOM IRotatorV3 rotator driver for a serial device. Setting Connected to true
 * probes every serial port for a device that answers "QuateBex", then opens an ASCOM Utilities
 * Serial on that port number and shows a control panel form; the move methods depend on that
 * object, so Connected must be set first. Each move sends the stored wrap string, then a signed
 * step count (degrees × 133, sign set by reversecoefficient). It then estimates progress every 140
 * ms, reads an 'A'-terminated reply with the degrees actually turned, and computes the final
 * positions from it. Positions and settings live in static fields shared by every instance and are
 * persisted in the ASCOM Profile under driverID.
 */
using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;
using System;
using System.Collections;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;
using System.Windows.Forms;



namespace ASCOM.QuateBex
{
    /// <summary>
    /// The fixed GUID is the COM class identity, and ClassInterfaceType.None exposes only the
    /// IRotatorV3 interface to COM clients.
    /// </summary>
    [Guid("d1bfc2cf-f74d-4e0b-bdc6-e55ed78cb885")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Rotator : IRotatorV3
    {
        /// <summary>
        /// driverID is both the registered driver identifier and the Profile key under which every
        /// value below is read and written.
        /// </summary>
        internal static string driverID = "ASCOM.QuateBex.Rotator";
        private static string driverDescription = "QuateBex-1.6";
        internal static string comPortProfileName = "COM Port";
        /// <summary>
        /// These strings are used as Profile value names, not as values, so the position is stored
        /// under the name "0", reverse under "false" and backlash under "0.5".
        /// </summary>
        internal static string ASCOMposition = "0";
        internal static string ASCOMreverse = "false";
        internal static string ASCOMspeed = "50";
        internal static string ASCOMbacklash = "0.5";
        internal static string comPortDefault = "COM1";
        internal static string traceStateProfileName = "Trace Level";
        internal static string traceStateDefault = "false";
        /// <summary>
        /// SP is used only to probe ports while connecting and is closed after each probe; later
        /// device traffic goes through objSerial.
        /// </summary>
        public static SerialPort SP = new SerialPort();
        /// <summary>
        /// rotatorPosition is the sky angle in degrees, folded into [0, 360) after moves.
        /// mechanicalPosition is tracked separately and is not folded by Move or MoveAbsolute, so
        /// Sync can open an offset between the two.
        /// </summary>
        internal static float rotatorPosition = 0;
        internal static float mechanicalPosition = 0;
        private Utilities.Serial objSerial;
        /// <summary>
        /// ReverseState is what Reverse reports. reversecoefficient is +1 or -1 and multiplies
        /// every step count sent and every reply read; it is assigned only in the Connected setter
        /// and the Reverse setter.
        /// </summary>
        internal static bool ReverseState;
        /// <summary>
        /// Raw "true"/"false" text read from the Profile, turned into ReverseState and
        /// reversecoefficient when connecting.
        /// </summary>
        internal static String ReverseStateRead;
        /// <summary>
        /// Sent to the device before every move. It is read from the Profile with default "1500010"
        /// and written back by WriteCustomization.
        /// </summary>
        internal static String wrap;
        internal static int reversecoefficient;
        /// <summary>
        /// Set by Halt and checked once per 140 ms tick in each move loop. While it is set, the
        /// cable-wrap warning and the clamp on oversized replies are skipped.
        /// </summary>
        internal static bool haltcommand;
        bool Movingstate;
        private Form1 controlPanel;
        /// <summary>
        /// When true, the next read of Position or MechanicalPosition drives the rotator back to
        /// zero before returning.
        /// </summary>
        internal static bool GoZero;
        internal static double backlash;
        internal static string firmware;
        /// <summary>
        /// Signed size of the last commanded move after backlash compensation. A new move with the
        /// opposite sign adds backlash. It starts at 0, so the first move never gets compensation
        /// because the product is 0, not negative.
        /// </summary>
        float positionhistory;
        internal static string comPort;
        internal static bool connectedState;
        private Util utilities;
        private AstroUtils astroUtilities;
        internal TraceLogger tl;

        /// <summary>
        /// tl must exist before ReadProfile, which sets tl.Enabled. ReadPosition then reloads
        /// rotatorPosition and copies it into mechanicalPosition. reversecoefficient is not set
        /// here, only in Connected or Reverse.
        /// </summary>
        public Rotator()
        {
            connectedState = false;
            tl = new TraceLogger("", "QuateBex");
            ReadProfile(); // Read device configuration from the ASCOM Profile store
            ReadPosition();
            ReadCustomization();
            tl.LogMessage("Rotator", "Starting initialisation");
            utilities = new ASCOM.Utilities.Util(); //Initialise util object
            astroUtilities = new ASCOM.Astrometry.AstroUtils.AstroUtils(); // Initialise Astro utilities object
            ReverseState = false;
            GoZero = false;
            haltcommand = false;
            tl.LogMessage("Rotator", "Completed initialisation");
        }


        //
        // PUBLIC COM INTERFACE IRotatorV3 IMPLEMENTATION
        //

        #region Common properties and methods.



        public void SetupDialog()
        {

          
        }
    




        /// <summary>
        /// Empty because Action rejects every action name.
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
        /// The connection check comes first, so a disconnected driver throws NotConnectedException;
        /// a connected one throws MethodNotImplementedException. The same holds for CommandBool and
        /// CommandString.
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

        /// <summary>
        /// After this call tl, utilities and astroUtilities are null, so this instance can no
        /// longer log or fold positions with Range.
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
                // Setting the current state again is a no-op, so a repeated true does not probe
                // ports twice.
                if (value == IsConnected)
                    return;

                if (value)
                {
                    // Re-reads reverse, wrap and backlash so that Profile changes made since
                    // construction apply to this connection.
                    ReadCustomization();
                    String getComPort = "";
                    String realPort = "";
                    LogMessage("Connected Set", "Connecting to port {0}", comPort);
                    // Every port is probed in turn at 19200 baud. The first whose reply up to the
                    // first 'A' is exactly "QuateBex" is chosen, and the search stops.
                    string[] ports = SerialPort.GetPortNames();

                    // Each port is opened at 19200 baud. Any exception while opening, writing or
                    // reading closes the port and moves on to the next one.
                    int old = ports.Length;
                    for (int i = 0; i < old; i++)
                    {
                      
                        try
                        {
                            SP.PortName = ports[i];
                            SP.BaudRate = 19200;
                            SP.Open();
                        }
                        catch (Exception er)
                        {
                            SP.Close();
                            continue;
                        }
                        // The pause and discard drop bytes that arrive just after opening, so
                        // ReadTo sees only the reply to the probe.
                        Thread.Sleep(500);
                        SP.DiscardInBuffer();
                        SP.WriteTimeout = 200;
                        try
                        {
                            SP.WriteLine("1500001");
                        }
                        catch (Exception E)
                        {
                            SP.Close();
                            continue;
                        }

                        String comModel = "";
                        try
                        {
                            SP.ReadTimeout = 200;
                            // ReadTo returns the text before the first 'A' and consumes the 'A'.
                            // It throws TimeoutException if no 'A' arrives within 200 ms.
                            comModel = SP.ReadTo("A");
                        }
                        catch (Exception e)
                        {
                            SP.Close();
                            continue;
                        }
                            if (comModel == "QuateBex")
                            {
                                // The next field, up to the following 'A', is kept as the firmware
                                // text shown by DriverInfo. This read lies outside the try blocks,
                                // so a timeout here propagates out of the setter.
                                firmware = SP.ReadTo("A");
                                realPort = ports[i];
                                // The port is closed because it is reopened by number through
                                // objSerial below.
                                SP.Close();
                                break;
                            }
                            else
                            {
                                SP.Close();
                                continue;
                            }
                        
                      
                    }

                    // Keeps only the digits of the found port name, e.g. "COM12" gives "12",
                    // because Utilities.Serial takes a port number.
                    for (int i = 0, j = realPort.Length; i < j; i++)
                    {
                        char c = realPort[i];
                        if (c >= '0' && c <= '9')
                            getComPort += c;
                    }

                    // No device answered, so the setter returns without throwing and
                    // connectedState stays false.
                    if(getComPort =="")
                    return;

                    objSerial = new Utilities.Serial()
                    {

                        Port = Int32.Parse(getComPort),
                        Speed = SerialSpeed.ps19200,
                        Connected = true
                    };
                    // The panel opens before connectedState is set. DoEvents pumps pending window
                    // messages on the calling thread.
                    ShowControlPanel();
                    Application.DoEvents();
                    // connectedState is set before the reverse check, so an invalid stored value
                    // shows a message but still leaves the driver connected, with
                    // reversecoefficient unchanged.
                    connectedState = true;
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
                        return;
                    }
                }
                else
                {
                    // controlPanel and objSerial were created by the connect branch, so this
                    // branch expects a prior successful connect.
                    controlPanel.Close();
                    SP.Close();
                    LogMessage("Connected Set", "Disconnecting from port {0}", comPort);
                    objSerial.Connected = false;
                    objSerial.Dispose();
                    connectedState = false;
                }
            }
        }
        /// <summary>
        /// ShowDialog runs on a thread-pool task, so the Connected setter returns without waiting
        /// for the form to close.
        /// </summary>
        private void ShowControlPanel()
        {
            controlPanel = new Form1();
            Task.Run(() => controlPanel.ShowDialog());
        }

        public string Description
        {
            get
            {
                return "QuateBex  ASCOM driver";
            }
        }

        public string DriverInfo
        {
            get
            {
                // firmware is filled only by a successful port probe. Before that it is null and
                // this returns just the label.
                return "Device Firmware : " + firmware;
            }
        }

        public string DriverVersion
        {
            get
            {
                return "V1.6";
            }
        }

        public short InterfaceVersion
        {
            get
            {
                LogMessage("InterfaceVersion Get", "3");
                // Reports interface version 3, matching IRotatorV3.
                return Convert.ToInt16("3");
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

        #endregion

        #region IRotator Implementation

        //
        // PUBLIC COM INTERFACE IRotatorV3 IMPLEMENTATION
        //

        public bool CanReverse
        {
            get { return true; }
        }

        /// <summary>
        /// Sets the flag the move loops check each tick, then sends "Stop" to the device. The final
        /// position still comes from the device reply the move method reads after its loop.
        /// </summary>
        public void Halt()
        {

            haltcommand = true;
            Application.DoEvents();
            objSerial.Transmit("Stop");
          
           
        }
        public bool IsMoving
        {
            get
            {
                // True only between a move command being sent and its reply being processed, or
                // during a GoZero return.
                return Movingstate;
            }
        }
      
        

        /// <summary>
        /// Relative move of Position degrees; moves smaller than 0.01 do nothing. Trace with
        /// backlash 0.5, positionhistory -5, Position 10: reversal gives Position 10.5 and
        /// correction -0.5. Steps are (int)(10.5 × 133) = 1396, times = 10, and each tick adds 1
        /// degree.
        /// </summary>
        public

        void Move(float Position)
        {

           objSerial.ClearBuffers();
            
                if (Math.Abs(Position) >= 0.01)
                {
                    objSerial.Transmit(wrap);
                    Thread.Sleep(200);
                haltcommand = false;
                float positionBackup = Position;
                float correctionvalue=0;
                    // Backlash applies only when the sign flips against the previous move; the
                    // correction value is later added so the extra travel is not counted.
                    if (Position * positionhistory < 0 && Position> 0)
                    {
                        Position = (float)(Position + backlash);
                        correctionvalue = -1 * (float)backlash;
                    }
                    if (Position * positionhistory < 0 && Position < 0)
                    {
                        Position = (float)(Position - backlash);
                        correctionvalue = (float)backlash;
                    }
                   // Stores the compensated value, so the next reversal test uses it.
                   positionhistory = Position;
                    
                float tempPosition = Position * 133;
                float previousrotatorPosition = rotatorPosition;
                float previousMPosition = mechanicalPosition;
                // times is the whole-degree part. For a move below 1 degree it is 0, the loop does
                // not run, and the division by times is never evaluated.
                int times = Math.Abs((int)Position);
                    objSerial.ClearBuffers();
                int position = reversecoefficient * (int)(tempPosition);
                
                     // Only logs when the move would take mechanicalPosition below zero; the move
                     // still proceeds.
                     if (mechanicalPosition + Position<0)
                     {
                    tl.LogMessage("Move", Position.ToString());
                      }

                
                objSerial.Transmit(position.ToString());
                
                Movingstate = true;
                // The loop is only an estimate of progress for readers of Position during the
                // move, about one tick per whole degree.
                for (int i = 0; i < Math.Abs((int)Position); i++)
                    {
                        if(haltcommand == true)
                    {
                        break;
                    }
                        Thread.Sleep(140);
                     rotatorPosition += (positionBackup / times);
                    mechanicalPosition += (positionBackup / times);
                   
                }

                // Utilities.Serial counts ReceiveTimeout in seconds, so the device has 10 s after
                // the loop to send its reply.
                objSerial.ReceiveTimeout = 10;
                String reply = "0";
                try
                {
                    // The reply keeps its terminator, e.g. "10.5A", which the split below turns
                    // into "10.5" in output[0].
                    reply = objSerial.ReceiveTerminated("A");
                }
                catch (Exception e)
                {
                    // On any receive failure only rotatorPosition is restored. mechanicalPosition
                    // keeps its loop estimate, and nothing is written to the Profile.
                    MessageBox.Show("Rotator not powered! 未供电！", "Warining", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    rotatorPosition = previousrotatorPosition;
                    Movingstate = false;
                    return;
                }
               
                string[] output = reply.Split('A');
                // The reply is compared with the whole-degree part of the command. For 10.5 the
                // limit is 10, so a reply below 9 warns of cable wrap but is still used below.
                if (Math.Abs((float)Convert.ToDouble(output[0])) < Math.Abs((int)Position) - 1 && haltcommand== false)
                {
                    MessageBox.Show("Cable Wrap Detected! 检测到缠线！", "Warining", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    Movingstate = false;
                }
                // A reply larger than the whole-degree command is replaced by the commanded
                // amount; it is multiplied by reversecoefficient here and again below, which
                // cancels the sign.
                if (Math.Abs((float)Convert.ToDouble(output[0])) > Math.Abs((int)Position) && haltcommand == false)
                {
                       
                        output[0] = (reversecoefficient * Position).ToString();
                }
                haltcommand = false;

               
                // Example: previous 100, reply 10.5, correction -0.5, coefficient 1 gives 110.
                rotatorPosition = previousrotatorPosition + reversecoefficient * (float)Convert.ToDouble(output[0]) + correctionvalue;
                mechanicalPosition = previousMPosition + reversecoefficient * (float)Convert.ToDouble(output[0]) + correctionvalue;
                // Range folds the result into [0, 360): 370 becomes 10, -5 becomes 355.
                rotatorPosition = (float)astroUtilities.Range(rotatorPosition, 0, true, 360, false);
                Movingstate = false;
                // Only rotatorPosition is persisted; mechanicalPosition is not saved.
                WritePosition();
                objSerial.ClearBuffers();
            }  //if

         }



        /// <summary>
        /// Absolute move to Position degrees. goPosition is taken before backlash, so it drives the
        /// loop and the reply checks, while the step count includes backlash. No correction value
        /// is added afterwards.
        /// </summary>
        public void MoveAbsolute(float Position)
        {
            
            objSerial.ClearBuffers();
            haltcommand = false;
            float goPosition = Position - (rotatorPosition);
            if (Math.Abs(goPosition) >= 0.01)
            {
                objSerial.Transmit(wrap);
                Thread.Sleep(200);

                // Trace: rotatorPosition 100, target 50, positionhistory 10, backlash 0.5. The
                // difference -50 reverses direction, so Position becomes 49.5, positionhistory
                // -50.5, times |49 - 100| = 51, and steps (int)(-50.5 × 133) = -6716.
                if ((Position - rotatorPosition) * positionhistory < 0 && Position-rotatorPosition >0)
                {
                    Position = (float)(Position + backlash);
                }
                if ((Position - rotatorPosition) * positionhistory < 0 && Position - rotatorPosition < 0)
                {
                    Position = (float)(Position - backlash);
                }
                positionhistory = Position - rotatorPosition;
                // Each of the two values is truncated separately before subtracting, so times can
                // differ by one from the truncated difference.
                int times = Math.Abs((int)(Position) - (int)rotatorPosition);
                float previousrotatorPosition = rotatorPosition;
                float previousMPosition = mechanicalPosition;
                float tempPosition = ((Position - rotatorPosition) * 133);
               
                int position = reversecoefficient * (int)(tempPosition);
              
                tl.LogMessage("MoveAbsolute",Position.ToString());
                objSerial.Transmit(position.ToString());
                
                Movingstate = true;
                for (int i = 0; i < times; i++)
                {
                    if (haltcommand == true)
                    {
                        break;
                    }
                    Thread.Sleep(140);

                      rotatorPosition += (goPosition / times);
                      mechanicalPosition += (goPosition / times);
                    
                }

                objSerial.ReceiveTimeout = 10;
                String reply = "0";
                try
                {
                    reply = objSerial.ReceiveTerminated("A");
                }
                catch (Exception e)
                {
                    MessageBox.Show("Rotator not powered! 未供电！", "Warining", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    rotatorPosition = previousrotatorPosition;
                    Movingstate = false;
                    return;
                }
                
                string[] output = reply.Split('A');
                // Limits use the uncompensated goPosition, so in the trace above a reply over 50
                // is clamped to 50 in the commanded direction and the 0.5 backlash never reaches
                // the final position.
                if (Math.Abs((float)Convert.ToDouble(output[0])) < Math.Abs((int)goPosition) -1 && haltcommand == false)
                {
                    
                    MessageBox.Show("Cable Wrap Detected! 检测到缠线！", "Warining", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    Movingstate = false;
                }
                if (Math.Abs((float)Convert.ToDouble(output[0])) > Math.Abs((int)goPosition) && haltcommand == false)
                {
                    output[0] = (reversecoefficient * goPosition).ToString();
                }
                rotatorPosition = previousrotatorPosition + reversecoefficient * (float)Convert.ToDouble(output[0]);
                // A negative result becomes 0 before folding, so -5 ends at 0 here, not at 355.
                if (rotatorPosition<0)
                {
                    rotatorPosition = 0;
                }
                // mechanicalPosition is neither clamped nor folded here.
                mechanicalPosition = previousMPosition + reversecoefficient * (float)Convert.ToDouble(output[0]);
                rotatorPosition = (float)astroUtilities.Range(rotatorPosition, 0, true, 360, false);
                Movingstate = false;
                haltcommand = false;
                WritePosition();
                objSerial.ClearBuffers();
            }  //goloop

        } //movetop


        public float Position
        {
            get
            {

                // GoZero return: with rotatorPosition 90.7 and coefficient 1 it sends -133 × 90 =
                // -11970 steps. It then blocks for 1000 ms plus |90.7 × 130| = 11791 ms, reads no
                // reply, and sets both positions to 0.
                if (GoZero == true)
                {
                    int numberFocus = (int)(rotatorPosition);
                    int goSlewZero = -133 * reversecoefficient * numberFocus;
                    objSerial.Transmit(goSlewZero.ToString());
                    Movingstate = true;
                    Thread.Sleep(1000);
                    Thread.Sleep(Math.Abs((int)(rotatorPosition * 130)));
                    GoZero = false;
                    rotatorPosition = 0;
                    mechanicalPosition = 0;
                    Movingstate = false;
                }
            
                // Every read rewrites the position and the reverse, wrap and backlash values in
                // the Profile; the reverse value comes from reversecoefficient, not ReverseState.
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
                // Changes only the in-memory direction; it reaches the Profile the next time
                // Position or MechanicalPosition is read.
                if (value)
                {
                    reversecoefficient = -1;
                    ReverseState = true;
                }
                else
                {
                    reversecoefficient = +1;
                    ReverseState = false;
                }
            }
        }


        public float StepSize
        {
            get 
            {
                // A fixed reported value; the move methods do not use it.
                return 10;
            }
        }

        public float TargetPosition
        {
            get
            {
                // During a move this is the loop's running estimate rather than a stored target.
                tl.LogMessage("TargetPosition Get", rotatorPosition.ToString());
                return rotatorPosition;
            }
        }

        #endregion

        #region IRotatorV3 implementation

        public float MechanicalPosition
        {
            get 
            {
                
                // Same return-to-zero path as the Position getter. The value returned is folded
                // only if the last move was MoveMechanical, and this getter does not log.
                if (GoZero == true)
                {
                    int numberFocus = (int)(rotatorPosition);
                    int goSlewZero = -133 * reversecoefficient * numberFocus;
                    objSerial.Transmit(goSlewZero.ToString());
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
        /// Moves by the signed difference to the mechanical target, not the shortest way: from 350
        /// to 10 the difference is -340, giving -45220 steps with coefficient 1. Backlash handling
        /// matches Move, including the correction value.
        /// </summary>
        public void MoveMechanical(float Position)
        {

            objSerial.ClearBuffers();

            float goPosition = Position - mechanicalPosition;
           
              
                haltcommand = false;
                float correctionvalue = 0;
            tl.LogMessage("MoveMechanical", Position.ToString());
            if ((Position-mechanicalPosition) * positionhistory < 0 && Position - mechanicalPosition > 0)
                    {
                        Position = (float)(Position + backlash);
                        correctionvalue = -1 * (float)backlash;
                    }
                    if ((Position-mechanicalPosition) * positionhistory < 0 && Position - mechanicalPosition < 0)
                    {
                        Position = (float)(Position - backlash);
                        correctionvalue = (float)backlash;
                    }
                    positionhistory = Position - mechanicalPosition;
                    int times = Math.Abs((int)(Position) - (int)mechanicalPosition);
                    float previousrotatorPosition = rotatorPosition;
                    float previousMPosition = mechanicalPosition;
                    float tempPosition = ((Position - mechanicalPosition) * 133);
                    int position = reversecoefficient * (int)(tempPosition);

                tl.LogMessage("MoveAbsolute", Position.ToString());
                 
            // position is an integer step count, so this skips any target less than one step
            // (1/133 degree) away. The folding after the block still runs.
            if (Math.Abs(position) >= 0.01)
            {
                objSerial.Transmit(wrap);
                Thread.Sleep(200);
                objSerial.Transmit(position.ToString());
                Movingstate = true;
                for (int i = 0; i < times; i++)
                {
                    
                    if (haltcommand == true)
                    {
                        break;
                    }
                    Thread.Sleep(140);
                    mechanicalPosition += (goPosition / times);
                    rotatorPosition += (goPosition / times);
                    // Folded every tick so the running estimate stays in [0, 360).
                    rotatorPosition = (float)astroUtilities.Range(rotatorPosition, 0, true, 360, false);
                }

                objSerial.ReceiveTimeout = 10;
                String reply = "0";
                try
                {
                    reply = objSerial.ReceiveTerminated("A");
                }
                catch (Exception e)
                {
                    MessageBox.Show("Rotator not powered! 未供电！", "Warining", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    rotatorPosition = previousrotatorPosition;
                    Movingstate = false;
                    return;
                }
               
                string[] output = reply.Split('A');
                // Unlike MoveAbsolute, the limits here use the backlash-compensated difference.
                if (Math.Abs((float)Convert.ToDouble(output[0])) < Math.Abs((int)(Position - previousMPosition)) - 1 && haltcommand == false)
                {
                   
                    MessageBox.Show("Cable Wrap Detected! 检测到缠线！", "Warining", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    Movingstate = false;
                }
                if (Math.Abs((float)Convert.ToDouble(output[0])) > Math.Abs((int)(Position - previousMPosition)) && haltcommand == false)
                {
                        
                    output[0] =(reversecoefficient * (Position - previousMPosition)).ToString();
                }
                mechanicalPosition = previousMPosition + reversecoefficient * (float)Convert.ToDouble(output[0]) + correctionvalue;
                rotatorPosition = previousrotatorPosition + reversecoefficient * (float)Convert.ToDouble(output[0]) + correctionvalue;
                if (rotatorPosition < 0)
                {
                    rotatorPosition = 0;
                }
                rotatorPosition = (float)astroUtilities.Range(rotatorPosition, 0, true, 360, false);
                Movingstate = false;
                haltcommand = false;
                WritePosition();
                objSerial.ClearBuffers();
            }   //goloop


            // Both lines run even when no steps were sent. rotatorPosition is overwritten with the
            // folded mechanical target, including any backlash adjustment, replacing the value
            // computed from the reply. The power-loss return skips them.
            mechanicalPosition = (float)astroUtilities.Range(mechanicalPosition, 0, true, 360, false);
            rotatorPosition = (float)astroUtilities.Range(Position, 0, true, 360, false);
        } //movetop
        

        /// <summary>
        /// Only rotatorPosition changes, so the offset from mechanicalPosition shifts. The new
        /// value reaches the Profile on the next WritePosition.
        /// </summary>
        public void Sync(float Position)
        {
            tl.LogMessage("Sync", Position.ToString());
            rotatorPosition = Position;
            rotatorPosition = (float)astroUtilities.Range(Position, 0, true, 360, false);
        }
        #endregion

        #region Private properties and methods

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
            // Registers driverID as a Rotator with driverDescription as the name shown in the
            // Chooser; unregistering removes it by driverID.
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
            // comPort is read here, logged while connecting and written back by WriteProfile; the
            // connect path chooses its port by probing instead.
            using (ASCOM.Utilities.Profile driverProfile = new ASCOM.Utilities.Profile())
            {
                driverProfile.DeviceType = "Rotator";
                tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, string.Empty, traceStateDefault));
                comPort = driverProfile.GetValue(driverID, comPortProfileName, string.Empty, comPortDefault);
                // The constructor calls ReadPosition next, which reads this same value again.
                rotatorPosition =(float) Convert.ToDouble(driverProfile.GetValue(driverID, ASCOMposition, string.Empty, "0"));
                
            }
        }
        internal void ReadPosition()
        {
            using (ASCOM.Utilities.Profile driverProfile = new ASCOM.Utilities.Profile())
            {
                driverProfile.DeviceType = "Rotator";
                rotatorPosition = (float)Convert.ToDouble(driverProfile.GetValue(driverID, ASCOMposition, string.Empty, "0"));
                // Only rotatorPosition is persisted, so on start the mechanical position is
                // assumed equal to it.
                mechanicalPosition = rotatorPosition;
            }
        }

        internal void ReadCustomization()
        {
            using (ASCOM.Utilities.Profile driverProfile = new ASCOM.Utilities.Profile())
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
            using (ASCOM.Utilities.Profile driverProfile = new ASCOM.Utilities.Profile())
            {
                driverProfile.DeviceType = "Rotator";
                // Stores the trace flag as "True" or "False", which Convert.ToBoolean in
                // ReadProfile reads back.
                driverProfile.WriteValue(driverID, traceStateProfileName, tl.Enabled.ToString());
                driverProfile.WriteValue(driverID, comPortProfileName, comPort.ToString());
                
            }
        }


        internal void WritePosition()
        {
            using (ASCOM.Utilities.Profile driverProfile = new ASCOM.Utilities.Profile())
            {
                driverProfile.DeviceType = "Rotator";
                // Called after each completed move and on each position read.
                driverProfile.WriteValue(driverID, ASCOMposition, rotatorPosition.ToString());

            }
        }
        internal void WriteCustomization()
        {
            using (ASCOM.Utilities.Profile driverProfile = new ASCOM.Utilities.Profile())
            {
                driverProfile.DeviceType = "Rotator";
                String reverseString;
                // Any coefficient other than 1 is stored as "true".
                if (reversecoefficient == 1)
                {
                    reverseString = "false";
                }
                else
                {
                    reverseString = "true";
                }
                driverProfile.WriteValue(driverID, ASCOMreverse, reverseString);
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
            // The message is formatted before being passed to the logger, even when tracing is
            // disabled.
            var msg = string.Format(message, args);
            tl.LogMessage(identifier, msg);
        }
        #endregion
    }
}
