using ASCOM.DeviceInterface;   // We are connecting to a Device
using ASCOM.Utilities;
using ASCOM.Astrometry.AstroUtils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Collections;
using System.Globalization;



namespace ASCOM.ArcoEsatto
{
    //
    // Your driver's DeviceID is ASCOM.ArcoEsatto.Focuser
    //
    // The Guid attribute sets the CLSID for ASCOM.ArcoEsatto.Focuser
    // The ClassInterface/None attribute prevents an empty interface called
    // _Focuser from being created and used as the [default] interface
    //

    /// <summary>
    /// ASCOM Focuser Driver for JALLETIX Focuser.
    /// </summary>
    [Guid("4af4e85e-885e-486a-bbfd-b76687514051")]
    [ProgId("ASCOM.ArcoEsatto.Focuser")]
    [ServedClassName("JALLETIX ASCOM Focuser")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Focuser : ReferenceCountedObjectBase, IFocuserV3
    {

        /// <summary>
        /// ASCOM DeviceID (COM ProgID) for this driver.
        /// The DeviceID is used by ASCOM applications to load the driver at runtime.
        /// </summary>
        internal static string driverID;
        /// <summary>
        /// Driver description that displays in the ASCOM Chooser.
        /// </summary>
        private static string driverDescription = "ASCOM JALLETIX Focuser Driver";
        /// <summary>
        /// Any comma in the version text is shown as a dot. DriverInfo, DriverVersion and the setup
        /// window title do the same, so all four stay consistent.
        /// </summary>
        private static string driverShortName = "JALLETIX Focuser " + SharedResources.driverVersion.ToString().Replace(',', '.');



        private Util utilities;
        private AstroUtils astroUtilities;

        private int focuserPosition; //updated on Move and Position set, do not use GetPos

        public bool tempCompEnabled;
       

        /// <summary>
        /// Initializes a new instance of the <see cref="Focuser"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public Focuser()
        {
            SharedResources.tl.LogMessage("Focuser", "Starting initialisation");
            // The field is static and is rewritten by every new instance with the same ProgId for
            // this type.
            driverID = Marshal.GenerateProgIdForType(this.GetType());
            utilities = new Util(); //Initialise util object
            astroUtilities = new AstroUtils(); // Initialise astro-utilities object          
            SharedResources.tl.LogMessage("Focuser", "Completed initialisation");

            // From here on, int.Parse and ToString on this thread use invariant rules, so device
            // replies like "1500" and logged decimals like "0.03417" do not depend on the user's
            // locale.
            CultureInfo.CurrentCulture = CultureInfo.InvariantCulture;
            SharedResources.tl.LogMessage("Focuser", "Current localization: " + CultureInfo.CurrentCulture.ToString());

        }


        //
        // PUBLIC COM INTERFACE IFocuserV3 IMPLEMENTATION
        //

        #region Common properties and methods.

        /// <summary>
        /// Displays the Setup Dialog form.
        /// THIS IS THE ONLY PLACE WHERE SHOWING USER INTERFACE IS ALLOWED!
        /// </summary>
        public void SetupDialog()
        {
            bool isFocuConn = SharedResources.PrimarySerial.IsOpen;

            // The using block disposes the form once the modal dialog returns.
            using (MultiTab F = new MultiTab(false))
            {
                F.Text = "JALLETIX ASCOM Focuser v" + SharedResources.driverVersion.ToString().Replace(',', '.');
                F.ShowDialog();
            }
        }

        /// <summary>
        /// Returns the list of custom action names supported by this driver.
        /// </summary>
        public ArrayList SupportedActions
        {
            get
            {
                SharedResources.tl.LogMessage("Focuser/SupportedActions Get", "Returning empty arraylist");
                // A new empty list is returned on each call, so callers may modify it freely.
                return new ArrayList();
            }
        }

        /// <summary>
        /// Invokes the specified device-specific custom action.
        /// </summary>
        /// <param name="ActionName">A well known name agreed by interested parties that represents the action to be carried out.</param>
        /// <param name="ActionParameters">List of required parameters or an <see cref="String.Empty">Empty String</see> if none are required.</param>
        /// <returns>A string response. The meaning of returned strings is set by the driver author.
        /// <para>Suppose filter wheels start to appear with automatic wheel changers; new actions could be <c>QueryWheels</c> and <c> SelectWheel</c>. The former returning a formatted list
        /// of wheel names and the second taking a wheel name and making the change, returning appropriate values to indicate success or failure.</para>
        /// </returns>
        public string Action(string actionName, string actionParameters)
        {
            SharedResources.tl.LogMessage("Focuser/Actions Get", $"Action {actionName}parameters{actionParameters} not implemented");
            // This always throws, whatever the name, which matches the empty SupportedActions
            // list.
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        /// <summary>
        /// Transmits an arbitrary string to the device and does not wait for a response.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="Command">The literal command string to be transmitted.</param>
        /// <param name="Raw">
        /// if set to <c>true</c> the string is transmitted 'as-is'.
        /// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
        /// </param>
        /// <exception cref="MethodNotImplementedException"></exception>
        public void CommandBlind(string command, bool raw)
        {
            // The connection check comes first, so a disconnected caller gets
            // NotConnectedException rather than MethodNotImplementedException.
            CheckConnected("CommandBlind");
            throw new ASCOM.MethodNotImplementedException("Focuser/CommandBlind");
        }

        /// <summary>
        /// Transmits an arbitrary string to the device and waits for a boolean response.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="Command">The literal command string to be transmitted.</param>
        /// <param name="Raw">
        /// if set to <c>true</c> the string is transmitted 'as-is'.
        /// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
        /// </param>
        /// <returns>
        /// Returns the interpreted boolean response received from the device.
        /// </returns>
        public bool CommandBool(string command, bool raw)
        {
            // The connection check comes first, as in CommandBlind.
            CheckConnected("CommandBool");
            throw new ASCOM.MethodNotImplementedException("Focuser/CommandBool");
        }

        /// <summary>
        /// Transmits an arbitrary string to the device and waits for a string response.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="Command">The literal command string to be transmitted.</param>
        /// <param name="Raw">
        /// if set to <c>true</c> the string is transmitted 'as-is'.
        /// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
        /// </param>
        /// <returns>
        /// Returns the string response received from the device.
        /// </returns>
        public string CommandString(string command, bool raw)
        {
            // The connection check comes first, as in CommandBlind.
            CheckConnected("CommandString");
            throw new ASCOM.MethodNotImplementedException("Focuser/CommandString");
        }

        /// <summary>
        /// Dispose() is called automatically by COM to when this object is released.
        /// </summary>
        public void Dispose()
        {
            // Clean up the util objects
            utilities.Dispose();
            utilities = null;
            // Both fields are set to null after disposal, so any later call that uses them throws.
            astroUtilities.Dispose();
            astroUtilities = null;
        }

        #endregion

        #region IFocuserV3 Implementation

        private static bool IsFocuCalib()
        {
            bool res;
            // Unlike the other device queries, this one runs without CheckConnected, because it is
            // issued while the driver flag is still false.
            string calibrat = SharedResources.CmdSerial("get*LEDBLINKSTATUS", false, true);

            // Any reply that does not contain "calrestart_" in any letter case counts as
            // calibrated, so an empty or unexpected reply is treated as calibrated.
            if (calibrat.ToLower().Contains("calrestart_")) //Focus not Calibrated
                res = false;
            else res = true;


            SharedResources.tl.LogMessage("IsFocuCalib",
                "?--> " + res.ToString());

            return res;
        }

        private void HandleFocusConn(bool value)
        {
            if (value)
            {
                SharedResources.tl.LogMessage("Focuser/Connected-set", "connecting entire COM");

                // The shared link is opened before the calibration query, because IsFocuCalib
                // talks to the unit over that link.
                SharedResources.Com_SetConnected(true, false);

                if (IsFocuCalib() == false) //Focus not Calibrated
                {
                    SharedResources.ShowWarningPlay("Focuser need calibration! Please use PLAY or Virtual HandPad");

                    // The flag is cleared before the link is closed, so Connected and Link read
                    // false after a failed calibration check even though the link was briefly
                    // open.
                    SharedResources.isFocuserConnected = false;

                    SharedResources.Com_SetConnected(false, false);

                }
                else
                {
                    SharedResources.isFocuserConnected = true;
                }

            }
            else
            {
                // Closing the shared link also clears the focuser and rotator flags of the
                // primary device.
                SharedResources.Com_SetConnected(false, false);
                SharedResources.tl.LogMessage("Focuser/Connected-set", "disconnecting entire COM");
            }
        }

        /// <summary>
        /// Connect to or disconnect from the device
        /// </summary>
        public bool Connected
        {
            // This reports the driver's own flag, not the state of the shared link, so it stays
            // false when the link is open but calibration failed.
            get
            {
                SharedResources.tl.LogMessage("Focuser/Connected-get", "is focuser connected? --> " + SharedResources.isFocuserConnected.ToString());

                return SharedResources.isFocuserConnected;
            }

            set
            {
                HandleFocusConn(value);
            }
        }

        /// <summary>
        /// Returns the device's descriptive information
        /// </summary>
        public string Description
        {
            get
            {
                SharedResources.tl.LogMessage("Focuser/Description Get", driverDescription);
                return driverDescription;
            }
        }

        /// <summary>
        /// Returns a description of the device's driver and its version, suitable for display to the user.
        /// </summary>
        public string DriverInfo
        {
            get
            {
                string driverInfo = driverDescription + " v." + SharedResources.driverVersion.ToString().Replace(',', '.');
                SharedResources.tl.LogMessage("Focuser/DriverInfo Get", driverInfo.ToString());
                return driverInfo;
            }
        }

        /// <summary>
        /// Returns a string containing the version of the driver
        /// </summary>
        public string DriverVersion
        {
            get
            {
                string res = SharedResources.driverVersion.ToString().Replace(',', '.');
                SharedResources.tl.LogMessage("Focuser/DriverVersion Get", res);
                return res;
            }
        }

        /// <summary>
        /// Driver Interface implementation version
        /// </summary>
        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                SharedResources.tl.LogMessage("Focuser/InterfaceVersion Get", "3");
                // Convert.ToInt16("3") gives 3, the IFocuserV3 interface level.
                return Convert.ToInt16("3");
            }
        }

        /// <summary>
        /// Returns device name (short version)
        /// </summary>
        public string Name
        {
            get
            {
                string name = driverShortName;
                SharedResources.tl.LogMessage("Focuser/Name Get", name.ToString());
                return name;
            }
        }

        /// <summary>
        /// Indicates if the device supports absolute positioning (true) or only relative positioning (false)
        /// </summary>
        /// <remarks>
        /// </remarks>
        public bool Absolute
        {
            get
            {
                SharedResources.tl.LogMessage("Focuser/Absolute Get", true.ToString());
                return true; // This is an absolute focuser
            }
        }

        /// <summary>
        /// Immediately stop any focuser motion due to a previous Move method call.
        /// </summary>
        public void Halt()
        {
            CheckConnected("Halt");

            SharedResources.tl.LogMessage("Focuser/Halt", "Sent halt cmd");
            // The stop command is sent without checking a reply. IsMoving is the only way to
            // confirm that motion has ended.
            SharedResources.CmdSerial($"cmd*MOT1*MOT_STOP", false, false);
        }

        /// <summary>
        /// True if the focuser is currently moving to a new position. False if the focuser is stationary.
        /// </summary>
        public bool IsMoving
        {
            get
            {
                CheckConnected("Is Moving");
                bool ret;


                string motorStatus = SharedResources.CmdSerial("get*MOT1*STATUS*MST", false, true);
                SharedResources.tl.LogMessage("Focuser/IsMoving Get", "motorStatus-" + motorStatus);
                // Only a reply equal to "STOP", in any letter case, means stationary. An empty,
                // error or unknown reply reads as moving.
                ret = motorStatus.ToUpper() != "STOP";

                SharedResources.tl.LogMessage("Focuser/IsMoving Get", $"is focuser moving? --> {ret}");

                return ret;
            }
        }

        /// <summary>
        /// Get or set the current connection status.
        /// <para>
        /// On set, connect to (true) or disconnect from (false) the device.
        /// </para>
        /// </summary>
        /// <value>
        ///   <c>true</c> if connected; otherwise, <c>false</c>.
        /// </value>
        public bool Link
        {
            get
            {
                SharedResources.tl.LogMessage("Focuser/Link Get", "is focuser connected? --> " + SharedResources.isFocuserConnected.ToString());

                return SharedResources.isFocuserConnected;
            }

            set
            {
                HandleFocusConn(value);
            }
        }

        /// <summary>
        /// Maximum increment size allowed by the focuser,
        /// i.e. the maximum number of steps allowed in one move operation.
        /// <para>For most focusers this is the same as the 'Maximum Step' value. </para>
        /// </summary>
        public int MaxIncrement
        {
            get
            {
                CheckConnected("MaxIncrement");
                // int.Parse throws FormatException on a non-numeric reply, and the value is
                // returned without any range check.
                var ret = int.Parse(SharedResources.CmdSerial($"get*MOT1*CAL_MAXPOS", false, true));

                SharedResources.tl.LogMessage("Focuser/MaxIncrement Get", ret.ToString());

                return ret;
            }
        }

        /// <summary>
        /// Maximum step position permitted.
        /// </summary>
        public int MaxStep
        {
            get
            {
                CheckConnected("MaxStep");
                // This goes through MaxIncrement, so each read repeats the connection check and
                // the serial query.
                int maxStep = MaxIncrement;
                SharedResources.tl.LogMessage("Focuser/MaxStep Get", "Same as MaxIncrement: " + maxStep.ToString());
                return maxStep;
            }
        }

        /// <summary>
        /// Move the focuser to its new target position
        /// </summary>
        /// <param name="Position">Step distance or absolute position, depending on the value of the Absolute property.</param>
        public void Move(int Position)
        {
            SharedResources.tl.LogMessage("Focuser/Move", Position.ToString());

            // The target is stored before the command is sent, so this field holds the requested
            // position even if the unit never reaches it. The next Position read overwrites it
            // with the value read back.
            focuserPosition = Position;
            // The target is sent unchecked, with no connection check and no comparison to MaxStep.
            // For example, Move(12000) sends "cmd*MOT1*GOTO*12000".
            SharedResources.CmdSerial($"cmd*MOT1*GOTO*{Position}", false, false);
        }

        /// <summary>
        /// Current focuser position, in steps.
        /// While moving, returns init position
        /// </summary>
        public int Position
        {
            get
            {
                CheckConnected("Position");

                // The position is always read back from the unit, never taken from
                // focuserPosition.
                var ret = int.Parse(SharedResources.CmdSerial($"get*MOT1*ABS_POS_STEP", false, true));

                SharedResources.tl.LogMessage("Focuser/Position-get", ret.ToString());

                focuserPosition = ret;

                return ret;
            }
        }

        /// <summary>
        /// <para>Step size for the focuser, depending on the connected model.</para>
        /// <para>Returns 0 for an unknown model.</para>
        /// </summary>
        public double StepSize
        {
            get
            {
                CheckConnected("StepSize");

                string model = SharedResources.CmdSerial($"get*modname", false, true);

                // Upper-casing lets replies such as "Esatto3" match the cases below. Any other
                // name falls to the default and returns 0.
                model = model.ToUpper(); //in maiuscolo per case-insensitive match
                float res;

                switch (model)
                {
                    case "ESATTO2":
                        // These are float literals widened to double on return, so callers get the
                        // nearest float value rather than exactly 0.03417. As a worked number,
                        // 1000 steps × 0.03417 = 34.17 in StepSize units.
                        res = 0.03417f;
                        break;
                    case "ESATTO3":
                        res = 0.03417f;
                        break;
                    case "ESATTO35LP":
                        res = 0.010547f;
                        break;
                    case "ESATTO4":
                        res = 0.03417f;
                        break;
                    case "SESTOSENSO2":
                        res = 0.07f;
                        break;
                    default:
                        res = 0f;
                        break;
                }

                SharedResources.tl.LogMessage("Focuser/StepSize Get", res.ToString());

                return res;

            }
        }

        /// <summary>
        /// <para><c>True</c> if focuser has temperature compensation turned on. </para>
        /// <para>Set <c>True</c> to enable the focuser's temperature compensation mode,
        /// where available.</para>
        /// <para><h4> In case temp comp not available </h4></para>
        /// <para><c>Not Implmented Exception</c> must be both read/write for devices supporting
        /// temp comp (TempCompAvailable=true) or not implemented (throw Not Implmented
        /// exception in Get and Set) - this is not supported by the ASCOM diagnostics</para>
        /// </summary>
        /// <returns><c>false</c> if temp comp is not available (since never available)</returns>
        public bool TempComp
        {
            get
            {
                
                // TempCompAvailable is always false, so the getter always returns false and
                // tempCompEnabled is never read here.
                if (TempCompAvailable)
                {
                    SharedResources.tl.LogMessage("Focuser/TempComp Get", tempCompEnabled.ToString());
                    return tempCompEnabled;
                }
                else
                {
                    SharedResources.tl.LogMessage("Focuser/TempComp Get", "temperature compensation not implemented yet");
                    return false;
                }

            }
            set
            {
                // Because TempCompAvailable is always false, setting either true or false always
                // throws PropertyNotImplementedException.
                if (!TempCompAvailable)
                {
                    SharedResources.tl.LogMessage("Focuser/TempComp Set", "Not implemented");
                    throw new ASCOM.PropertyNotImplementedException("Focuser/TempComp", false);
                }

            }
        }

        /// <summary>
        /// <para><c>True</c> if focuser has temperature compensation available.</para>
        /// <para>Even if this is <c>True</c> , Temperature must have a valid value.</para>
        /// </summary>
        /// <returns><c>false</c> since not supported</returns>
        public bool TempCompAvailable
        {
            get
            {
                return false; // Temperature compensation is not available in this driver
            }
        }

        /// <summary>
        /// <para>Current ambient temperature as measured by the focuser.</para>
        /// <para>Raise <see cref="ASCOM.PropertyNotImplementedException"/> if not available. </para>
        /// </summary>
        /// <exception cref="PropertyNotImplementedException">In case the probe is not connected</exception>
        public double Temperature
        {
            get
            {
                // Temperature has no CheckConnected, so it queries the unit even when the driver
                // flag is false.
                double res;
                //Temperature fetch:
                string extT = SharedResources.CmdSerial($"get*EXT_T", false, true);

                // Only the exact reply "NC" is matched here. Any other unusable reply is caught by
                // the parse and range checks below.
                if (extT == "NC")
                {
                    SharedResources.tl.LogMessage("Focuser/Temperature Get", "probe not connected " + "("+extT.ToString()+")");
                    throw new ASCOM.PropertyNotImplementedException("Focuser/Temperature  probe not connected");
                }
                else
                {
                    // NumberStyles.Any also accepts forms like "(5)", which parses as -5. A reply
                    // that cannot be parsed is reported as a missing probe, not as a parse error.
                    if (!double.TryParse(extT, NumberStyles.Any, CultureInfo.InvariantCulture, out res))
                    {
                        SharedResources.tl.LogMessage("Focuser/Temperature Get", "probe not connected " + "(" + extT.ToString() + ")");
                        throw new ASCOM.PropertyNotImplementedException("Focuser/Temperature  probe not connected");

                    }
                    else if (res < -120)
                    {
                        SharedResources.tl.LogMessage("Focuser/Temperature Get", "probe not connected " + "(" + extT.ToString() + ")");
                        throw new ASCOM.PropertyNotImplementedException("Focuser/Temperature  probe not connected");

                    }
                }


               
                // res is always assigned when control reaches here, since every other path throws.
                SharedResources.tl.LogMessage("Focuser/Temperature Get", res.ToString());


                return res;
            }
        }

        #endregion

        #region Private properties and methods

        /// <summary>
        /// Use this function to throw an exception if we aren't connected to the hardware
        /// </summary>
        /// <param name="message"></param>
        private void CheckConnected(string message)
        {
            // Only the driver flag is checked. A link opened by another device through
            // SharedResources does not count as connected here.
            if (!SharedResources.isFocuserConnected)
            {
                throw new ASCOM.NotConnectedException(message);
            }
        }



        #endregion


    }
}
