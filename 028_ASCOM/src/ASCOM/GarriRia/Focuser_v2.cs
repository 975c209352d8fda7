using System;
using System.Collections;
using System.Diagnostics;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;

using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;
using ASCOM.Exceptions;
using Zaldelio.SDK;

namespace ASCOM.GarriRia
{
    //
    // Your driver's DeviceID is ASCOM.AOFocuser.Focuser2
    //
    // The Guid attribute sets the CLSID for ASCOM.AOFocuser.Focuser2
    // The ClassInterface/None attribute prevents an empty interface called
    // _AOFocuser from being created and used as the [default] interface
    //
    
    /// <summary>
    /// ASCOM Focuser Driver for AOFocuser.
    /// </summary>
    [Guid("8A992B37-1EA5-42AF-81B8-B97B7D695A8D")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Focuser2 : IFocuserV3
    {
        internal static string driverID = "ASCOM.AOFocuser.Focuser2";
        /// <summary>
        /// Driver description that displays in the ASCOM Chooser.
        /// </summary>
        private static string driverDescription = "Oasis Focuser 2";

        internal static string traceStateProfileName = "Trace Level";
        internal static string traceStateDefault = "false";
        internal static string TURN_ON_HEATING = "Turn on heating";
        internal static string TURN_OFF_HEATING = "Turn off heating";
        /// <summary>
        /// This is static, so every driver instance shares one copy. Each constructor's ReadProfile
        /// call overwrites it for all of them.
        /// </summary>
        internal static SetupDialogForm.SetupData setupData;
        private bool connectedState;
        private Util utilities;
        private AstroUtils astroUtilities;
        internal TraceLogger tl;
        private AOFocuserWrapper focuser;
        private Int32 focuserIndex;
        private Int32 focuserID;
        private AOFocuserWrapper.AOFocuserInfo focuserInfo;
        private AOFocuserWrapper.AOFocuserInfo[] focuserInfos;
        /// <summary>
        /// Initializes a new instance of the <see cref="Focuser2"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public Focuser2()
        {
            // The logger must exist before ReadProfile, which sets tl.Enabled from the stored
            // trace setting.
            tl = new TraceLogger("", "OasisFocuser");
            ReadProfile(); // Read device configuration from the ASCOM Profile store
            tl.LogMessage("Focuser", "Starting initialisation");
            connectedState = false; // Initialise connected to false
            utilities = new Util(); //Initialise util object
            astroUtilities = new AstroUtils(); // Initialise astro-utilities object
            focuser = new AOFocuserWrapper();
            tl.LogMessage("Focuser", "Completed initialisation");
        }
        
        //
        // PUBLIC COM INTERFACE IFocuserV3 IMPLEMENTATION
        //

        #region Common properties and methods.

        public void SetupDialog()
        {
            AOFocuserWrapper.AOFocuserInfo[] focuserInfos;
            Int32 focuserIndex;

            // While connected, the list from the connect is reused instead of scanning again under
            // an open device.
            if (IsConnected) {
                focuserInfos = this.focuserInfos;
                focuserIndex = this.focuserIndex;
            }
            else {
                // With no device found, the dialog is not shown and the profile is not rewritten.
                if (!ScanAndSelect(out focuserInfos, out focuserIndex)) {
                    MessageBox.Show("Zaldelio focuser not found.", "Zaldelio Focuser");
                    return;
                }
            }
            using (SetupDialogForm F = new SetupDialogForm(this, ref this.focuser, ref focuserInfos, focuserIndex, IsConnected, tl)) {
                F.ShowDialog();
                // The profile is written however the dialog was closed, since the ShowDialog
                // result is not inspected.
                WriteProfile(); // Persist device configuration values to the ASCOM Profile store
            }
        }

        public ArrayList SupportedActions
        {
            get {
                return new ArrayList(){TURN_ON_HEATING, TURN_OFF_HEATING};
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            // Action names are compared with case-sensitive ordinal equality against the two
            // supported names.
            if (actionName.Equals(TURN_ON_HEATING) || actionName.Equals(TURN_OFF_HEATING)) {
                LogMessage("Action", "Action {0}, parameters {1}", actionName, actionParameters);

                AOFocuserWrapper.AOFocuserConfig config;

                // Every field is assigned because the struct is a local passed by ref, and C#
                // requires definite assignment first. Only heatingOn and, below,
                // heatingTemperature carry meaningful values.
                config.mask = 1024u;
                config.maxStep = 0;
                config.backlash = 0;
                config.backlashDirection = 0;
                config.reverseDirection = 0;
                config.speed = 0;
                config.beepOnMove = 0;
                config.beepOnStartup = 0;
                config.bluetoothOn = 0;
                config.stallDetection = 0;
                config.usbPowerCapacity = 0;
                config.rhcStep1 = 0;
                config.rhcStep2 = 0;
                config.rhcStep3 = 0;
                config.rhcStepFactor = 0;
                config.heatingTemperature = 0;
                config.heatingOn = actionName.Equals(TURN_ON_HEATING) ? 1 : 0;
                
                // Optional heating temperature parameter
                if (actionName.Equals(TURN_ON_HEATING) && actionParameters != null && !actionParameters.Equals("")) {
                    try {
                        float temperature = float.Parse(actionParameters, CultureInfo.InvariantCulture.NumberFormat);
                        // The temperature is sent in hundredths. For example, "22.456" becomes
                        // 2245.6, which rounds to 2246. Out-of-range input and "NaN" make
                        // Convert.ToInt32 throw, and that is reported as InvalidValueException
                        // below.
                        config.heatingTemperature = Convert.ToInt32(temperature*100);
                        // This bit is added only when a temperature was parsed. Without a
                        // parameter the mask stays at 1024u and heatingTemperature stays 0.
                        config.mask |= 512u;
                        LogMessage("Action", "Action {0}, temperature {1}", actionName, config.heatingTemperature);
                    }
                    catch (Exception e) {
                        LogMessage("Action", "Action {0}, temperature {1}", actionName, e.Message);
                        throw new InvalidValueException("Invalid heating temperature value");
                    }
                }

                // Any non-zero result from the SDK is reported as NotConnectedException. On
                // success the action returns null.
                if (focuser.SetConfig(focuserID, ref config) != 0)
                    throw new NotConnectedException("Failed to set heating");
                else
                    return null;
            }
            else {
                LogMessage("Action", "Action {0}, parameters {1} not implemented", actionName, actionParameters);
                throw new ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
            }
        }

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
                LogMessage("Connected", "Set {0}", value);
                // Setting the current state again is a no-op, so repeated sets never rescan or
                // reopen the device.
                if (value == IsConnected)
                    return;

                if (value) {
                    // Each connect rescans, so the chosen device reflects the hardware attached
                    // now. The list and index are kept in fields for SetupDialog to reuse while
                    // connected.
                    if (!ScanAndSelect(out focuserInfos, out focuserIndex)) {
                        connectedState = false;
                        LogMessage("Connected Set", "No focuser found");
                        throw new NotConnectedException("No focuser found");
                    }
                    focuserInfo = focuserInfos[focuserIndex];
                    focuserID = focuserInfo.id;

                    // connectedState becomes true only after Open succeeds, so a failed open
                    // leaves the driver disconnected.
                    if (focuser.Open(focuserID) != 0) {
                        connectedState = false;
                        LogMessage("Connected Set", "Failed to open focuser");
                        throw new NotConnectedException("Failed to open focuser");
                    }
                    connectedState = true;
                    LogMessage("Connected Set", "Connecting to focuser {0} ({1})", focuserInfo.productModel, focuserInfo.serialNumber);
                }
                else {
                    // The state is cleared before Close, and the result of Close is not checked.
                    // The driver therefore reports disconnected even if closing fails.
                    connectedState = false;
                    LogMessage("Connected Set", "Disconnecting from focuser {0} ({1})", focuserInfo.productModel, focuserInfo.serialNumber);
                    focuser.Close(focuserID);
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
                // The version is the file version of this assembly, read on every call.
                string version = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion;
                string driverInfo = "Zaldelio Oasis Focuser ASCOM driver. Version: " + version;
                tl.LogMessage("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                string version = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion;
                string driverVersion = String.Format(CultureInfo.InvariantCulture, "{0}", version);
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
                string name = "Oasis Focuser";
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
            // The result of StopMove is not checked, so Halt never reports a failure.
            focuser.StopMove(focuserID);
            tl.LogMessage("Halt", "finished");
        }

        public bool IsMoving
        {
            get
            {
                AOFocuserWrapper.AOFocuserStatus status;
                
                Boolean moving = false;
                // If reading status fails, this reports not moving instead of throwing. Position
                // and Temperature throw in the same situation.
                if (focuser.GetStatus(focuserID, out status) == 0)
                    moving = status.moving != 0;
                tl.LogMessage("IsMoving Get", moving.ToString());

                return moving; // return true when the focuser is still moving in response to the current Move command 
            }
        }

        public bool Link
        {
            get
            {
                tl.LogMessage("Link Get", Connected.ToString());
                return this.Connected; // Direct function to the connected method, the Link method is just here for backwards compatibility
            }
            set
            {
                tl.LogMessage("Link Set", value.ToString());
                Connected = value; // Direct function to the connected method, the Link method is just here for backwards compatibility
            }
        }

        public int MaxIncrement
        {
            get
            {
                // We return the same as MaxStep to indicate that the focuser travels from 0 to MaxStep exclusive.
                return MaxStep;
            }
        }

        public int MaxStep
        {
            get
            {
                AOFocuserWrapper.AOFocuserConfig config;
                if (focuser.GetConfig(focuserID, out config) != 0)
                    throw new NotConnectedException("Failed to get MaxStep");
                tl.LogMessage("MaxStep Get", config.maxStep.ToString());
                return config.maxStep;
            }
        }

        public void Move(int Position)
        {
            tl.LogMessage("Move", Position.ToString());
            CheckConnected("Move");
            // Command focuser to move to a new position
            if (Absolute) {
                // Absolute always returns true, so MoveTo is always used and Position is a target
                // position, not an offset.
                if (focuser.MoveTo(focuserID, Position) != 0)
                    throw new NotConnectedException("Failed to move focuser");
            } else {
                if (focuser.Move(focuserID, Position) != 0)
                    throw new NotConnectedException("Failed to move focuser");
            }
        }

        public int Position
        {
            get
            {
                AOFocuserWrapper.AOFocuserStatus status;
                if (focuser.GetStatus(focuserID, out status) != 0)
                    throw new NotConnectedException("Failed to get Position");
                tl.LogMessage("Position", status.position.ToString());
                return status.position; // Return the focuser's position
            }
        }

        public double StepSize
        {
            get
            {
                tl.LogMessage("StepSize Get", "Not implemented");
                throw new PropertyNotImplementedException("StepSize", false);
            }
        }

        public bool TempComp
        {
            get
            {
                tl.LogMessage("TempComp Get", false.ToString());
                return false; // Focuser temperature compensation is unavailable, always return FALSE
            }
            set
            {
                tl.LogMessage("TempComp Set", "Not implemented");
                throw new PropertyNotImplementedException("TempComp", true);
            }
        }

        public bool TempCompAvailable
        {
            get
            {
                tl.LogMessage("TempCompAvailable Get", false.ToString());
                return false; // Focuser temperature compensation is not available
            }
        }

        public double Temperature
        {
            get
            {
                AOFocuserWrapper.AOFocuserStatus status;
                if (focuser.GetStatus(focuserID, out status) != 0)
                    throw new NotConnectedException("Failed to get temperature");
                // Older SDK versions report temperatures at a scale of 10 instead of 100.
                double temperture;
                // using board temperatture sensor
                if (status.temperatureDetection==0 && setupData.boardToAmbient) {
                    // The raw reading is divided by 100 at or above this SDK version and by 10
                    // below it. For example, a raw 2345 gives 23.45, while a raw 235 from an older
                    // SDK gives 23.5.
                    if (focuser.GetSDKVersion()>=16777984u)
                        temperture = ((double)status.temperatureInt)/100;
                    else
                        temperture = ((double)status.temperatureInt)/10;
                    tl.LogMessage("Temperature Get (board)", temperture.ToString());
                }
                // using ambient temperature sensor
                else {
                    // A detection value of 0, or an external reading of int.MinValue, is treated
                    // as having no ambient value. The caller then gets ValueNotSetException rather
                    // than a number.
                    if (status.temperatureDetection==0 || status.temperatureExt == int.MinValue)
                        throw new ValueNotSetException("Failed to get ambient temperature");
                    if (focuser.GetSDKVersion()>=16777984u)
                        temperture = ((double)status.temperatureExt)/100;
                    else
                        temperture = ((double)status.temperatureExt)/10;
                    tl.LogMessage("Temperature Get (ambient)", temperture.ToString());
                }
                return temperture;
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
        /// <summary>
        /// Register or unregister the driver with the ASCOM Platform.
        /// This is harmless if the driver is already registered/unregistered.
        /// </summary>
        /// <param name="bRegister">If <c>true</c>, registers the driver, otherwise unregisters it.</param>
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
        /// Chooses a device in three passes over the scanned list: serial number, then friendly
        /// name, then product model alone. Every pass also requires the product model to match. If
        /// no pass matches, index 0 is chosen, so any attached focuser is picked. It returns false
        /// only when the scan finds no device at all.
        /// </summary>
        private bool ScanAndSelect(out AOFocuserWrapper.AOFocuserInfo[] info, out Int32 selected)
        {
            info = null;
            selected = 0;

            Int32 count;
            Int32[] idList = focuser.Scan();
            Int32 i;
            
            LogMessage("Focuser", "Focuser count: {0}", idList.Length);
            if (idList.Length == 0)
                return false;

            info = new AOFocuserWrapper.AOFocuserInfo[idList.Length];
            count = 0;
            for (i = 0; i < idList.Length; i++) {
                // The result of GetInfo is not checked, so count always ends equal to
                // idList.Length.
                focuser.GetInfo(idList[i], out info[i]);
                count++;
            }

            // Try serial number firstly
            for (i = 0; i < count; i++) {
                // A serial of "00000000" is never matched, so two units reporting that same serial
                // cannot be mistaken for the configured one.
                if (info[i].productModel.Equals(setupData.productModel) &&
                    !info[i].serialNumber.Equals("00000000") && 
                    info[i].serialNumber.Equals(setupData.serialNumber))
                    break;
            }
            // Try friendly name
            if (i==count) {
                for (i = 0; i < count; i++) {
                    // An empty friendly name is never matched, so unnamed units fall through to
                    // the model-only pass.
                    if (info[i].productModel.Equals(setupData.productModel) &&
                        !info[i].friendlyName.Equals("") && 
                        info[i].friendlyName.Equals(setupData.friendlyName))
                        break;
                }
            }
            // Finally, default
            if (i==count) {
                for (i = 0; i < count; i++) {
                    if (info[i].productModel.Equals(setupData.productModel))
                        break;
                }
            }
            // After a pass breaks, i is below count and is the index to keep. i equal to count
            // means no match, so the fallback is the first scanned device.
            selected = (i != count ? i : 0);

            LogMessage("Focuser", "Focuser ID {0} selected", info[selected].id);
            
            return true;
        }
        public static string BytesToString(byte[] src)
        {
            if (src.Length == 0)
                return "";
            else
                return System.Text.Encoding.Default.GetString(src).TrimEnd((Char)0x0);
        }

        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        internal void ReadProfile()
        {
            using (Profile driverProfile = new Profile()) {
                driverProfile.DeviceType = "Focuser";
                tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, string.Empty, traceStateDefault));
                // Each value falls back to the default given here when the profile holds no entry.
                // The numeric and boolean ones are parsed, so a malformed stored value throws from
                // the constructor.
                setupData.productModel = driverProfile.GetValue(driverID, "ProductModel", string.Empty, ""); // "" indicates that there is no configured focuser
                setupData.friendlyName = driverProfile.GetValue(driverID, "FriendlyName", string.Empty, "");
                setupData.serialNumber = driverProfile.GetValue(driverID, "SerialNumber", string.Empty, "");
                setupData.magic = driverProfile.GetValue(driverID, "Magic", string.Empty, "");
                setupData.remark = driverProfile.GetValue(driverID, "Remark", string.Empty, "");
                setupData.fineStep = Convert.ToInt32(driverProfile.GetValue(driverID, "FineStep", string.Empty, "100"));
                setupData.coarseStep = Convert.ToInt32(driverProfile.GetValue(driverID, "CoarseStep", string.Empty, "1000"));
                setupData.targetPosition = Convert.ToInt32(driverProfile.GetValue(driverID, "TargetPosition", string.Empty, "1"));
                setupData.boardToAmbient = Convert.ToBoolean(driverProfile.GetValue(driverID, "BoardToAmbient", string.Empty, "false"));
            }
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal void WriteProfile()
        {
            using (Profile driverProfile = new Profile()) {
                driverProfile.DeviceType = "Focuser";
                // Only these keys are written. Magic and Remark are read into setupData but not
                // persisted here.
                driverProfile.WriteValue(driverID, traceStateProfileName, tl.Enabled.ToString());
                driverProfile.WriteValue(driverID, "ProductModel", setupData.productModel);
                driverProfile.WriteValue(driverID, "FriendlyName", setupData.friendlyName);
                driverProfile.WriteValue(driverID, "SerialNumber", setupData.serialNumber);
                driverProfile.WriteValue(driverID, "FineStep", setupData.fineStep.ToString());
                driverProfile.WriteValue(driverID, "CoarseStep", setupData.coarseStep.ToString());
                driverProfile.WriteValue(driverID, "TargetPosition", setupData.targetPosition.ToString());
                driverProfile.WriteValue(driverID, "BoardToAmbient", setupData.boardToAmbient.ToString());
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
            // The message is always passed through string.Format. A literal brace in the message
            // must therefore be doubled, or a FormatException is thrown.
            var msg = string.Format(message, args);
            tl.LogMessage(identifier, msg);
        }
        #endregion
    }

    internal class Focuser : Focuser2 {
        public Focuser() : base() {}
    }
}
