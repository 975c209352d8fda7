using ASCOM;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;
using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Globalization;

namespace ASCOM.ArcoEsatto
{
    /// <summary>
    /// ASCOM Rotator Driver for ArcoEsatto.
    /// </summary>
    [ProgId("ASCOM.ArcoEsatto.Rotator"), ServedClassName("JALLETIX ASCOM Rotator"), ClassInterface(ClassInterfaceType.None), Guid("60fce68f-7e69-494b-a190-0c0de71cd9a7")]
    public class Rotator : ReferenceCountedObjectBase, IRotatorV3
    {
        internal static string driverID; // ASCOM DeviceID (COM ProgID) for this driver, the value is set by the driver's class initialiser.
        private static string driverDescription = "ASCOM Rotator Driver for ARCO"; //  Driver description that displays in the ASCOM Chooser.
        private static string driverShortName = "JALLETIX Rotator " + SharedResources.driverVersion.ToString().Replace(",", "."); //  Short name of the driver, including its version.
        private ASCOM.Utilities.Util utilities;
        private AstroUtils astroUtilities;

        private float positionToReach;
        private float rotatorPosition;
        private float mechanicalPosition;

        //Range in ArcoEsattoWeb is -180-->180
        private int MaxAbsPos = 180;
        private int MinAbsPos = -180;

        /// <summary>
        /// Initializes a new instance of the <see cref="Rotator"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public Rotator()
        {
            SharedResources.tl.LogMessage("Rotator", "Starting initialisation");

            // driverID is static, so every new instance rewrites it with the same ProgID.
            driverID = Marshal.GenerateProgIdForType(this.GetType());
            utilities = new ASCOM.Utilities.Util(); //Initialise util object
            astroUtilities = new AstroUtils(); // Initialise astro-utilities object

            SharedResources.tl.LogMessage("Rotator", "Completed initialisation");

            // This sets only the thread that creates the driver to the invariant culture, so
            // double.Parse of device replies and the angles formatted into commands use '.' as the
            // decimal separator. A call arriving on another thread uses that thread's own culture.
            System.Globalization.CultureInfo.CurrentCulture = System.Globalization.CultureInfo.InvariantCulture;
            SharedResources.tl.LogMessage("Rotator", "Current localization: " + CultureInfo.CurrentCulture.ToString());
        }


        //
        // PUBLIC COM INTERFACE ASCOM_Rotator IMPLEMENTATION
        //


        /// <summary>
        /// Launches a configuration dialog box for the driver.  The call will not return until the user clicks OK or cancel
        /// manually.
        /// </summary>
        public void SetupDialog()
        {

            bool isSerialConnected = SharedResources.PrimarySerial.IsOpen;

            using (MultiTab setup_form = new MultiTab(false))
            {
                setup_form.Text = "JALLETIX ASCOM Rotator " + SharedResources.driverVersion.ToString().Replace(",",".");
                setup_form.ShowDialog();


            }

        }

        /// <summary>
        /// Returns the list of custom action names supported by this driver.
        /// </summary>
        /// <value>An ArrayList of strings (SafeArray collection) containing the names of supported actions.</value>
        public ArrayList SupportedActions
        {
            get
            {
                SharedResources.tl.LogMessage("Rotator/SupportedActions Get", "Returning empty arraylist");
                // The list is always empty, so Action below rejects every name.
                return new ArrayList();
            }
        }

        /// <summary>
        /// Invokes the specified device-specific action.
        /// </summary>
        /// <param name="actionName">A well known or custom name for the action.</param>
        /// <param name="actionParameters">List of required parameters or an <see cref="String.Empty">Empty String</see> if none are required.</param>
        public string Action(string actionName, string actionParameters)
        {
            SharedResources.tl.LogMessage("Rotator/Actions Get", "Action " + actionName + "parameters" + actionParameters + " not implemented");
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        /// <summary>
        /// Transmits an arbitrary string to the device and does not wait for a response.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="command">The literal command string to be transmitted.</param>
        /// <param name="raw">
        /// if set to <c>true</c> the string is transmitted 'as-is'.
        /// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
        /// </param>
        public void CommandBlind(string command, bool raw)
        {
            CheckConnected("CommandBlind");
            SharedResources.tl.LogMessage("Rotator/CommandBlind", "MethodNotImplemented");
            throw new ASCOM.MethodNotImplementedException("Rotator/CommandBlind");
        }

        /// <summary>
        /// Transmits an arbitrary string to the device and waits for a boolean response.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="command">The literal command string to be transmitted.</param>
        /// <param name="raw">
        /// if set to <c>true</c> the string is transmitted 'as-is'.
        /// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
        /// </param>
        /// <returns>
        /// Returns the interpreted boolean response received from the device.
        /// </returns>
        public bool CommandBool(string command, bool raw)
        {
            CheckConnected("CommandBool");
            SharedResources.tl.LogMessage("Rotator/CommandBool", "MethodNotImplemented");
            throw new ASCOM.MethodNotImplementedException("Rotator/CommandBool");
        }

        /// <summary>
        /// Transmits an arbitrary string to the device and waits for a string response.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="command">The literal command string to be transmitted.</param>
        /// <param name="raw">
        /// if set to <c>true</c> the string is transmitted 'as-is'.
        /// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
        /// </param>
        /// <returns>
        /// Returns the response received from the device as a string.
        /// </returns>
        public string CommandString(string command, bool raw)
        {
            CheckConnected("CommandString");
            SharedResources.tl.LogMessage("Rotator/CommandString", "MethodNotImplemented");

            throw new ASCOM.MethodNotImplementedException("Rotator/CommandString");
        }

        /// <summary>
        /// Dispose the late-bound interface, if needed. Will release it via COM
        /// if it is a COM object, else if native .NET will just dereference it
        /// for GC.
        /// </summary>
        public void Dispose()
        {
            // Clean up the util objects
            utilities.Dispose();
            // After Dispose, Move, MoveAbsolute, MoveMechanical and Sync can no longer be called,
            // because they use astroUtilities.
            utilities = null;
            astroUtilities.Dispose();
            astroUtilities = null;
        }
        /// <summary>
        /// This always throws. Before throwing, it also closes the shared serial connection, not
        /// just the rotator, so every caller's work stops here.
        /// </summary>
        private void CheckFailed(string err)
        {
            SharedResources.ShowWarningPlay(err);
            SharedResources.isRotatorConnected = false;
            SharedResources.Com_SetConnected(false, false);
            throw new ASCOM.Utilities.Exceptions.HelperException(err);
        }
        private bool CheckEnArco()
        {
            // Any integer reply other than 1 triggers an enable request. A non-integer reply, or
            // an enable reply other than "done" in any case, makes this return false.
            string retIn = SharedResources.CmdSerial("get*ARCO", false, true);
            bool ret = true;
            int arcoEnFlag;
            if (int.TryParse(retIn, out arcoEnFlag))
            {

                if (arcoEnFlag != 1)
                {
                    SharedResources.tl.LogMessage("VerifyArco", "arco is disabled, enabling it");
                    string res = SharedResources.ParseJData(SharedResources.CmdSerial("set*ARCO*1", false, false), "req.set.ARCO");
                    if (res.ToLower() != "done")
                    {
                        ret = false;
                    }
                }
                else
                {
                    SharedResources.tl.LogMessage("VerifyArco", "arco is enabled, OK");
                }

            }
            else
            {
                SharedResources.tl.LogMessage("VerifyArco", "received invalid res from arco");
                ret = false;
            }
            return ret;
        }

        // check if the current rotator position is in the needed range -180 - 180 deg
        private static bool IsRotInRange()
        {
            bool retb;
            string retIn = SharedResources.CmdSerial("get*MOT2*POSITION_DEG", false, true);

            // double.Parse throws FormatException on a non-numeric reply, and that exception
            // escapes the Connected setter.
            double curr_pos = double.Parse(retIn);
            // The value is rounded to 2 decimals before comparing, so 180.004 counts as 180.00 and
            // is in range, while 180.02 is out of range.
            curr_pos = Math.Round(curr_pos, 2, MidpointRounding.AwayFromZero);
            if (curr_pos < -180 || curr_pos > 180)
            {
                retb = false;
            }
            else
            {
                retb = true;
            }
            SharedResources.tl.LogMessage("IsRotInRange", string.Format("?--> {0}, currPos:{1}", retb, curr_pos));
            return retb;
        }


        //
        // PRIVATE 
        //

        private static bool IsRotCalib()
        {
            bool retb;
            string retIn = SharedResources.CmdSerial("get*ARCO_LEDBLINKSTATUS", false, true);
            // Only a reply containing "calrestart_" in any case means uncalibrated. Any other
            // reply, including an empty one, counts as calibrated.
            if (retIn.ToLower().Contains("calrestart_"))
            {
                retb = false;
            }
            else
            {
                retb = true;
            }
            SharedResources.tl.LogMessage("IsRotCalib", "?--> " + retb.ToString());
            return retb;
        }

        // ASCOM DEFINITIONS

        #region Common properties and methods.

        /// <summary>
        /// Returns a flag showing whether this client is connected to the "device" both hardware and software
        /// </summary>
        public bool Connected
        {
            get
            {
                SharedResources.tl.LogMessage("Rotator/Connected-get", "is rotator connected? --> " + SharedResources.isRotatorConnected);
                return SharedResources.isRotatorConnected;
            }
            
            // The steps must run in this order. The shared serial link has to be open before any
            // query. Enabling comes before the calibration query, and calibration before the
            // position check. CheckFailed throws, so later checks never run after a failure, and
            // the rotator is marked connected only after all of them pass.
            set
             {
                if (value)
                {
                    SharedResources.tl.LogMessage("Rotator/Connected-set", "try connecting entire COM");
                    SharedResources.Com_SetConnected(true, false); // connect to serial
                    // check if arco is enabled
                    if (!CheckEnArco())
                    {
                        CheckFailed("Error enabling Rotator");
                    }

                    // check if it need rotator calibration
                    if (!IsRotCalib())
                    {
                        CheckFailed("Rotator need calibration! Please use PLAY or Virtual HandPad");
                    }

                    // check if it's ok to connect, if not move him to the middle
                    if (!IsRotInRange())
                    {
                        MessageBox.Show(
                            "Rotator is in a bad position, please press OK to reset to 0 position",
                            "Warning",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning);
                        MessageBox.Show(
                            "Please check your equipment, moving rotator to 0 DEG",
                            "Warning",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning);

                        // This only requests the move. Connecting continues without waiting for
                        // the move to finish.
                        SharedResources.CmdSerial("cmd*MOT2*GOTO*DEG*1", false, false);
                    }

                    SharedResources.isRotatorConnected = true;

                }
                else
                {
                    // The shared serial link stays open only while the focuser still needs it.
                    SharedResources.isRotatorConnected = false;
                    SharedResources.tl.LogMessage("Rotator/Connected-set", "disconnecting only rotator (not COM)");
                    if (!SharedResources.isFocuserConnected) SharedResources.Com_SetConnected(false, false);
                }

            }
        }

        // Check if rotator need to be calibrated and alert and throw error
        public void CheckRotCalibAndWarning()
        {
            // A failed check disconnects both the rotator and the shared serial link through
            // CheckFailed, so the client has to reconnect after calibrating.
            if (!IsRotCalib())
            {
                string errBin = "Rotator need calibration! Please use PLAY or Virtual HandPad";
                CheckFailed(errBin);
                throw new ASCOM.InvalidOperationException(errBin);
            }
        }

        /// <summary>
        /// Returns the description/name of the rotator driver
        /// </summary>
        public string Description
        {
            get
            {
                SharedResources.tl.LogMessage("Rotator/Description-get", "res: " + driverDescription.ToString());
                return driverDescription;
            }
        }

        /// <summary>
        /// Returns a string containing driver info.
        /// </summary>
        public string DriverInfo
        {
            get
            {
                string driverInfo = driverDescription + " v." + SharedResources.driverVersion.ToString().Replace(",", ".");
                SharedResources.tl.LogMessage("Rotator/DriverInfo-get", "res: " + driverInfo);
                return driverInfo;
            }
        }

        /// <summary>
        /// Returns a string containing driver version.
        /// </summary>
        public string DriverVersion
        {
            get
            {
                string driverVersion = SharedResources.driverVersion.ToString().Replace(",", ".");
                SharedResources.tl.LogMessage("Rotator/DriverVersion-get", "res: " + driverVersion);
                return driverVersion;
            }
        }

        /// <summary>
        /// Returns the device's interface version number.
        /// </summary>
        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                SharedResources.tl.LogMessage("Rotator/InterfVer-get", "3");
                // The value 3 matches the IRotatorV3 interface this class implements.
                return Convert.ToInt16("3");
            }
        }

        /// <summary>
        /// Returns the short name of the rotator
        /// </summary>
        public string Name
        {
            get
            {
                string name = driverShortName;
                SharedResources.tl.LogMessage("Rotator/Name-get", "res: " + name);
                return name;
            }
        }
        #endregion

        #region IRotator Implementation

        /// <summary>
        /// True if the rotator supports the Reverse method.
        /// </summary>
        public bool CanReverse
        {
            get
            {
                bool retVal = true;
                // This throws NotConnectedException while disconnected, even though the value
                // returned is constant.
                CheckConnected("Can Reverse");
                SharedResources.tl.LogMessage("Rotator/CanReverse Get", "res: " + retVal.ToString());
                return retVal;
            }
        }

        /// <summary>
        /// Immediately stop any rotator motion
        /// </summary>
        public void Halt()
        {
            CheckConnected("Halt");
            SharedResources.tl.LogMessage("Rotator/Halt", "Sent MOT-stop to rotator");
            // The reply is ignored. Halt returns as soon as the command has been sent.
            string ret = SharedResources.CmdSerial("cmd*MOT2*MOT_STOP", false, false);

        }

        /// <summary>
        /// True if the rotator is currently moving to a new position. False if the focuser is stationary.
        /// </summary>
        public bool IsMoving
        {
            get
            {
                CheckConnected("Is Moving");
                bool ret;

                // check the motor status, anything other than STOP means the rotator is moving
                string isMovingS = SharedResources.CmdSerial("get*MOT2*STATUS*MST", false, true);
                SharedResources.tl.LogMessage("Rotator/IsMoving-get", "motorStatus-" + isMovingS);
                // Any reply other than "STOP" in any case, including an empty or error reply, is
                // reported as moving.
                if (isMovingS.ToUpper() != "STOP")
                {
                    ret = true;
                }
                else
                {
                    ret = false;
                }
                SharedResources.tl.LogMessage("Rotator/IsMoving-get", string.Format("Rotator is moving? --> {0}", ret));
                return ret;
            }
        }

        /// <summary>
        /// Causes the rotator to move Position degrees relative to the current Position value.
        /// </summary>
        /// <param name="Position">Relative position to move in degrees.</param>
        public void Move(float Position)
        {
            CheckConnected("Move");
            CheckRotCalibAndWarning();
            float e = Position;
            SharedResources.tl.LogMessage("Rotator/Move-set", string.Format("(ASCOM)req to move by {0}deg", e));


            // JALLETIX ASCOM CODE

            // Retrieve current rotator position
            string retIn = SharedResources.CmdSerial("get*MOT2*POSITION_DEG", false, true);

            double curr_ang = double.Parse(retIn);
            curr_ang = Math.Round(curr_ang, 2, MidpointRounding.AwayFromZero);
            SharedResources.tl.LogMessage("Rotator/Move-set", string.Format("pos from rotator: {0}deg", curr_ang));

            // Compute target angle
            positionToReach = (float)curr_ang + e;
            // Use ASCOM astroUtilities to bring the angle into the -180..180 range
            positionToReach = (float)astroUtilities.Range(positionToReach, -180, true, 180, true);

            SharedResources.tl.LogMessage("Rotator/Move-set", string.Format("###(JALLETIX) GoTo {0}deg", positionToReach));

            string ret1 = SharedResources.CmdSerial(string.Format("cmd*MOT2*GOTO*DEG*{0}", positionToReach), false, false);
            positionToReach = ConformReadAbsPos(positionToReach);
        }


        /// <summary>
        /// Causes the rotator to move the absolute position of Position degrees.
        /// </summary>
        /// <param name="Position">Absolute position in degrees.</param>
        public void MoveAbsolute(float Position)
        {
            CheckConnected("Move Absolute");
            CheckRotCalibAndWarning();
            // TargetPosition reports the requested ASCOM angle, not the converted device angle.
            positionToReach = Position;

            SharedResources.tl.LogMessage("Rotator/MoveAbsolute-set", "(ASCOM) GoTo " + Position.ToString() + " deg");

            // Transform to ArcoEsattoWeb range
            float curr_ang = ConformWriteAbsPos(Position);
            // Make sure the angle is in the -180..180 range
            curr_ang = (float)astroUtilities.Range(curr_ang, -180, true, 180, true);

            SharedResources.tl.LogMessage("Rotator/MoveAbsolute-set", "(JALLETIX) GoTo " + curr_ang.ToString() + " deg");
            string retIn = SharedResources.CmdSerial(string.Format("cmd*MOT2*GOTO*DEG*{0}", curr_ang), false, false);
        }

        /// <summary>
        /// Current position of the rotator in degrees.
        /// </summary>
        public float Position
        {
            get
            {
                CheckConnected("Position");

                string retIn = SharedResources.CmdSerial("get*MOT2*POSITION_DEG", false, true);

                double curr_ang = double.Parse(retIn);
                curr_ang = Math.Round(curr_ang, 2, MidpointRounding.AwayFromZero);
                SharedResources.tl.LogMessage("Rotator/Position-get", "(JALLETIX) ABS_POS " + curr_ang.ToString() + " deg");

                // For example, a device reading of -90 is returned as 270.
                float tmpConf = ConformReadAbsPos((float)curr_ang);
                SharedResources.tl.LogMessage("Rotator/Position-get", "(ASCOM) ABS_POS " + tmpConf.ToString() + " deg");
                // This value is cached but not read back anywhere else in this class.
                rotatorPosition = tmpConf;
                return tmpConf;
            }

        }
        /// <summary>
        /// There is no connection check, so Reverse can be read and set while the rotator is
        /// disconnected, as long as the port is open. The value lives in the device (MOT2 REVERSE),
        /// so it is shared across driver instances; with the port closed a read gives false.
        /// </summary>
        public bool Reverse
        {
            get
            {
                // ASCOM get
                SharedResources.tl.LogMessage("Rotator/Reverse-get", "ASCOM get");
                return SharedResources.Rotator_GetReverse(false);

            }

            set
            {
                // ASCOM set
                SharedResources.tl.LogMessage("Rotator/Reverse-set", string.Format("ASCOM set val-->{0}", value));
                SharedResources.Rotator_SetReverse(value, false);
            }
        }

        /// <summary>
        /// The minimum StepSize, in degrees.
        /// </summary>
        public float StepSize
        {
            get
            {
                CheckConnected("StepSize");

                string retIn = SharedResources.CmdSerial("get*MOT2*CAL_MODEL", false, true);
                float retf;

                // The parsed reply comes upper-cased, so it is matched in lower case. Any other model
                // reply, including an empty one, yields a step size of 0.
                switch (retIn.ToLower())
                {   
                    case ("arco2"):
                        retf = 0.79369044f;
                        break;

                    case ("arco3"):
                        retf = 0.5659938f;
                        break;

                    default:
                        retf = 0;
                        break;

                }
                SharedResources.tl.LogMessage("Rotator/StepSize-get", string.Format("StepSize of {0} : {1}", retIn, retf));
                return (float)retf;
            }
        }


        /// <summary>
        /// The destination position angle for Move() and MoveAbsolute().
        /// </summary>
        public float TargetPosition
        {
            get
            {
                // This returns the last requested target held by this instance, not a device
                // reading. It is 0 until a move is requested and needs no connection.
                SharedResources.tl.LogMessage("Rotator/TargetPosition-get", string.Format("Returning rotatorPosition: {0}", positionToReach));
                return positionToReach;

            }
        }
        #endregion

        /// <summary>
        /// Returns the raw mechanical position of the rotator in degrees.
        /// This is the actual rotator value
        /// </summary>
        public float MechanicalPosition
        {
                get
                {
                CheckConnected("MechanicalPosition");

                // This reads ABS_POS_DEG rather than POSITION_DEG and applies the same 0..360
                // conversion as Position.
                string retIn = SharedResources.CmdSerial("get*MOT2*ABS_POS_DEG", false, true);
                double curr_ang = double.Parse(retIn);
                curr_ang = Math.Round(curr_ang, 2, MidpointRounding.AwayFromZero);

                float tmpConf = ConformReadAbsPos((float)curr_ang);
                SharedResources.tl.LogMessage("Rotator/MechPos-Get:", tmpConf.ToString());

                return tmpConf;
                }
        }

        /// <summary>
        /// Causes the rotator to move the mechanical position Position degrees.
        /// </summary>
        /// <param name="Position">Absolute position in degrees.</param>
        public void MoveMechanical(float Position)
        {
            CheckConnected("MoveMechanical");
            CheckRotCalibAndWarning();
            // As in MoveAbsolute, the target is stored in ASCOM range before conversion.
            positionToReach = Position;

            // Transform to ArcoEsattoWeb range
            float curr_ang = ConformWriteAbsPos(Position);

            // Use ASCOM astroUtilities to bring the angle into the -180..180 range
            curr_ang = (float)astroUtilities.Range(curr_ang, -180, true, 180, true);

            SharedResources.tl.LogMessage("Rotator/MoveMechanical", "(JALLETIX) MoveMec " + curr_ang.ToString());
            // MOVE_MEC is used here rather than the GOTO used by MoveAbsolute.
            string ret = SharedResources.CmdSerial(string.Format("cmd*MOT2*MOVE_MEC*DEG*{0}", curr_ang), false, false);
        }

        /// <summary>
        /// Causes the rotator to sync to the Position angle.
        /// </summary>
        /// <param name="Position">Absolute syncing position in degrees.</param>
        public void Sync(float Position)
        {
            // Sync leaves TargetPosition unchanged.
            SharedResources.tl.LogMessage("Rotator/Sync", "req to sync to this pos: (ASCOM)" + Position.ToString());

            // transform from ASCOM_range to ArcoEsatto_range
            float curr_ang = ConformWriteAbsPos(Position);

            // Use ASCOM astroUtilities to bring the angle into the -180..180 range
            curr_ang = (float)astroUtilities.Range(curr_ang, -180, true, 180, true);


            SharedResources.tl.LogMessage("Rotator/Sync", "req to sync to this pos: (JALLETIX)" + curr_ang.ToString());

            // send sync command
            string ret1 = SharedResources.CmdSerial(string.Format("cmd*MOT2*SYNC_POS*DEG*{0}", curr_ang), false, false);



        }
        #region Private helper functions
        private void CheckConnected(string message)
        {
            // This checks only the rotator flag, not whether the serial link itself is open.
            if (!SharedResources.isRotatorConnected)
            {
                SharedResources.tl.LogMessage("res: Rotator/CheckConnected", "requested disconnected");
                throw new ASCOM.NotConnectedException(message);
            }
        }
        #endregion

        /// <summary>
        /// Converts a device angle in -180..180 to the ASCOM range 0..360. Negative values gain
        /// 360: -90 becomes 270 and -180 becomes 180, while 45 stays 45. Both 180 and -180 read
        /// back as 180.
        /// </summary>
        private float ConformReadAbsPos(float Position)
        {
            float correctedPosition = 0.0f;
            if (Position < 0) correctedPosition = 360 + Position;
            else correctedPosition = Position;

            return correctedPosition;
        }

        /// <summary>
        /// This is the inverse of ConformReadAbsPos for ASCOM angles. 270 becomes -180 + 90 = -90
        /// and 360 becomes 0, while values up to 180, including negatives, pass unchanged. Values
        /// above 540 are still outside -180..180, so callers wrap the result with Range afterwards.
        /// </summary>
        private float ConformWriteAbsPos(float Position)
        {

            
            float correctedPosition;

            // wrap angles above the maximum into the negative range
            if (Position > MaxAbsPos) correctedPosition = MinAbsPos + (Position - MaxAbsPos);
            else correctedPosition = Position;

            return correctedPosition;
            
        }

    }
}
