using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System.Globalization;
using System.Diagnostics;
using System.Reflection;

using Loco;

namespace ASCOM.Beaver
{
    /// <summary>
    /// This GUID is the COM class identity clients bind to. Changing it requires re-registering the
    /// driver.
    /// </summary>
    [Guid("f4fcaf86-8b92-4d28-8c46-eff0079a3fdf")]
    [ProgId("ASCOM.Beaver.Dome")]
    [ServedClassName("Beaver Nexdome ASCOM driver")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Dome : ReferenceCountedObjectBase, IDomeV2
    {
        #region Private vars
        protected string driverID;

        // Constants used for Profile persistence
        private static int clientsConnected = 0;

        private static readonly string driverDescription = "Beaver Nexdome";

        internal static readonly string traceStateProfileName = "Trace Level";
        internal static readonly string traceStateDefault = "false";

        internal static readonly string connTypeProfileName = "Conn type";

        internal static readonly string comPortProfileName = "COM Port";
        internal static readonly string comPortDefault = "COM1";
        /// <summary>
        /// Link type shared by all instances: 1 for a COM port, 2 for IP and UDP. It defaults to 1
        /// when the profile has no entry.
        /// </summary>
        internal static int connType;
        internal static string comPort;

        internal static readonly string ipProfileName= "IP address";
        internal static string ip;
        internal static readonly string puertoProfileName= "UDP port";
        internal static string puerto;
        internal static string bStatusWinProfileName="Use status window";
        internal static bool bStatusWin = true;
        internal static string bStatusAlwaysVisibleProfileName = "Status window always visible";
        internal static bool bStatusAlwaysVisible = false;

        internal static string bShutterEnableProfileName = "Enable shutter control";
        /// <summary>
        /// Refreshed from the device on connect. The profile does not store it, even though a
        /// profile name is defined.
        /// </summary>
        internal static bool bShutterEnable = true;

        /// <summary>
        /// Read from the device on every connect and never saved to the profile.
        /// </summary>
        internal static bool bShutterBattery = false;

        /// <summary>
        /// Stays -1 until the board version has been read on connect.
        /// </summary>
        internal static int fwVersion = -1;
        internal static double azimuth = 0.0;
        /// <summary>
        /// Set only through CommandBool. While true, the status window is not launched.
        /// </summary>
        internal static bool fwInProgress = false;

        // The TraceLogger used to log methods calls. It can be enabled or
        // disabled via the check in the setup dialog box.
        internal TraceLogger tl;
        private static readonly TVersion version = new TVersion();
        #endregion
        #region TraceLogger
        /// <summary>
        /// 
        /// </summary>
        public Dome()
        {
            // This counter is static, so it counts live Dome objects across the whole process, not
            // connections. Each constructor adds one and only the finalizer takes one away.
            // Disconnect and the finalizer both decide from it whether to drop the hardware link.
            clientsConnected++;
            Console.WriteLine("Dome creation pelao: " + clientsConnected);
            // The ProgId comes from the ProgId attribute on this class. It is the key under which
            // every profile value below is stored, so changing that attribute loses saved
            // settings.
            driverID = Marshal.GenerateProgIdForType(this.GetType());
            try
            {
                // Create the TraceLogger.
                tl = new TraceLogger("", "Beaver");
                ReadProfile(); // Read device configuration from the ASCOM Profile store

                this.LogMessage("Dome", string.Format("Initialisation: Connected clients #{0}", clientsConnected));
            }
            catch (Exception ex)
            {
                LogMessage("[ASCOM.Beaver.Dome] Dome(). Error: ", ex.Message);
            }
        }
        public Dome(bool readProfile)
        {
            clientsConnected++;
            Console.WriteLine("Dome creation " + readProfile + ": " + clientsConnected);
            try
            {
                // Create the TraceLogger.
                tl = new TraceLogger("", "Beaver");
                // When false, the static settings keep whatever was last loaded or set by another
                // instance.
                if (readProfile)
                    ReadProfile(); // Read device configuration from the ASCOM Profile store

                this.LogMessage("Dome", string.Format("Initialisation: Connected clients #{0}", clientsConnected));
            }
            catch (Exception ex)
            {
                LogMessage("[ASCOM.Beaver.Dome] Dome(). Error: ", ex.Message);
            }
        }
        public Dome(bool com, string port_or_ip, string udpport)
        {
            clientsConnected++;
            Console.WriteLine("Dome creation " + port_or_ip + " :" + clientsConnected);
            try
            {
                // Create the TraceLogger.
                tl = new TraceLogger("", "Beaver");
                // These settings are static, so choosing a link here changes it for every instance
                // in the process. Type 1 means a serial port and type 2 means the IP and UDP port
                // pair.
                if (com)
                {
                    connType = 1;
                    comPort = port_or_ip;
                }
                else
                {
                    connType = 2;
                    ip= port_or_ip;
                    puerto = udpport;
                }
                    

                this.LogMessage("Dome", string.Format("Initialisation: Connected clients #{0}", clientsConnected));
            }
            catch (Exception ex)
            {
                LogMessage("[ASCOM.Beaver.Dome] Dome(). Error: ", ex.Message);
            }
        }
        #endregion
        #region Destructor
        /// <summary>
        /// 
        /// </summary>
        ~Dome()
        {
            // The counter only goes down when the garbage collector finalizes an instance, not on
            // Dispose. Once it reaches zero the link is dropped through the Connected setter.
            clientsConnected--;
            Console.WriteLine("Dome destructor :" + clientsConnected);
            this.LogMessage("Dome", string.Format("Destructor: Connected clients #{0}", clientsConnected));
            if (clientsConnected == 0)
                Connected = false;
        }
        #endregion
        #region SetupDialog
        /// <summary>
        /// Displays the Setup Dialog form.
        /// If the user clicks the OK button to dismiss the form, then
        /// the new settings are saved, otherwise the old values are reloaded.
        /// THIS IS THE ONLY PLACE WHERE SHOWING USER INTERFACE IS ALLOWED!
        /// </summary>
        [STAThread]
        public void SetupDialog()
        {
            try
            {
                using (SetupDialogForm F = new SetupDialogForm(tl))
                {
                var result = F.ShowDialog();
                // Settings are saved only on OK. Any other result leaves the profile as it was.
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    WriteProfile(); // Persist device configuration values to the ASCOM Profile store
                    }
                }
            }
            catch (Exception ex)
            {
                // Dialog failures are logged and not passed to the caller.
                LogMessage("[ASCOM.Beaver.Dome] SetupDialog(). Error: ", ex.Message);
            }
        }
        #endregion
        #region launchStatusForm
        public void launchStatusForm()
        {
            if (!bStatusWin)
                return;
            if (fwInProgress)
                return;

            // The status program is looked for next to the entry executable of the hosting
            // process, not next to this assembly.
            string dir = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location);
            var myPath = Path.Combine(dir, "BeaverDomeStatus.exe");
            try
            {
                // The "top" argument is passed when the window should stay above other windows.
                if (bStatusAlwaysVisible)
                    Process.Start(myPath, "top");
                else
                    Process.Start(myPath);
            }
            catch (Exception)
            {

            }
        }
        #endregion
        #region closeStatusForm
        public void closeStatusForm()
        {
        }
        #endregion
        #region SupportedActions
        /// <summary>
        /// Returns the list of custom action names supported by this driver.
        /// </summary>
        public ArrayList SupportedActions
        {
            get
            {
                LogMessage("SupportedActions Get", "Returning empty arraylist");
                // A new empty list is returned on each call, so Action has nothing valid to
                // accept.
                return new ArrayList();
            }
        }
        #endregion
        #region Action
        /// <summary>
        /// Invokes the specified device-specific custom action.
        /// </summary>
        /// <remarks>
        /// <para>This driver has no custom actions; every call ends in an ActionNotImplementedException.</para>
        /// </remarks>
        /// <param name="actionName">A well known name agreed by interested parties that represents the action to be carried out.</param>
        /// <param name="actionParameters">List of required parameters or an <see cref="String.Empty">Empty String</see> if none are required.</param>
        /// <returns>A string response. The meaning of returned strings is set by the driver author.</returns>
        public string Action(string actionName, string actionParameters)
        {
            // Call CommandString if a "CommandX" is needed that doesn't exist in the 
            // Dome specification.
            try { 
                this.LogMessage("", "Action {0}, parameters {1} not implemented", actionName, actionParameters);
                // No custom actions exist, so this throw always runs. The catch below rethrows it
                // with the message appended.
                throw new ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
            }
            catch (Exception ex)
            {
                LogMessage("[ASCOM.Beaver.Dome] Action(" + actionName + ", " + actionParameters + "). Error: ", ex.Message);
                throw new ASCOM.ActionNotImplementedException("Action " + actionName + " error:" + ex.Message);
            }
        }
        #endregion
        #region CommandBlind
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
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
        }
        #endregion
        #region CommandBool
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
            // These names are answered from cached driver state or from the parsed board version,
            // and no command is sent to the device.
            if (command == "ShutterEnabled")
                return ShutterEnabled;

            if (command == "ShutterBattery")
                return ShutterBattery;

            if (command == "isConnected")
                return Connected;

            if (command == "getFwInProgress")
                return fwInProgress;
            // The raw flag carries the value to store here, not a framing choice.
            // CommandBool("setFwInProgress", true) sets the flag and returns it. While it is true,
            // the status window is not started on connect.
            if (command == "setFwInProgress")
            {   fwInProgress = raw;
                return raw;
            }

            if (command== "isRotatorRole")
                return version.RoleIsRotator;
            if (command == "isShutterRole")
                return version.RoleIsShutter;
            if (command == "isBeaver2.2m")
                return version.IsBeaver2_2M;
            if (command == "isBeaver3mp")
                return version.IsBeaver3MP;

            // Any name not listed above is rejected.
            throw new ASCOM.MethodNotImplementedException("CommandBool");
        }
        #endregion
        #region CommandString
        /// <summary>
        /// Transmits an arbitrary string to the device, wait for a response and return it.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="command">The literal command string to be transmitted.</param>
        /// <param name="raw">
        /// if set to <c>true</c> the string is transmitted 'as-is'.
        /// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
        /// </param>
        /// <returns>
        /// Returns the string response received from the device. 
        /// </returns>
        public string CommandString(string command, bool raw)
        {
            // The cached firmware number is answered without touching the device or checking the
            // connection. It stays -1 until a successful connect has run UpdateBoardMode.
            if (command == "fwVersion")
            {
                return fwVersion.ToString();
            }
            // This alias is rewritten into the generic "dome status" command with framing enabled,
            // and then goes through the same connection check as any other string.
            if (command == "completeStatus")
                {
                command = "dome status";
                raw = false;
                }
            // Call CommandString if a "CommandX" is needed that doesn't exist in the 
            // Dome specification
            try
            {
                CheckConnected("CommandString");
                return BeaverHelper.SendGenericCommand(command, raw);
            }
            catch (Exception ex)
            {
                LogMessage("[ASCOM.Beaver.Dome] CommandString(" + command + ", " + raw + "). Error: ", ex.Message);
                // Every failure, including not being connected, returns an empty string instead of
                // throwing, so callers must treat "" as no answer.
                return "";
            }
        }
        #endregion
        #region Dispose
        /// <summary>
        /// Releases the trace logger used by this driver instance.
        /// </summary>
        public void Dispose()
        {
            try {
                closeStatusForm();

                // Clean up the tracelogger and util objects
                tl.Enabled = false;
                tl.Dispose();
                // Clearing the reference makes every later LogMessage call on this instance a
                // silent no-op.
                tl = null;
            }
            catch (Exception ex)
            {
                LogMessage("[ASCOM.Beaver.Dome] Dispose(). Error: ", ex.Message);
            }
        }
        #endregion
        #region UpdateShutterEnable
        private void UpdateShutterEnable()
        {
            if (version.CanEnableShutter)
            {
                string state;
                try
                {
                    state = BeaverHelper.SendDomeCommand(DomeConfiguration.getshutterenable);
                }
                catch (Exception)
                {

                    state = "";
                }
                // Only an exact reply of "1" enables the shutter. An empty reply, any other text
                // or a failed query all count as disabled.
                bShutterEnable = (state == "1");
            }
            else
                bShutterEnable = false;
        }
        #endregion
        #region UpdateShutterBattery
        private void UpdateShutterBattery()
        {
            if (version.CanEnableShutter)
            {
                string state;
                try
                {
                    state = BeaverHelper.SendDomeCommand(DomeConfiguration.getshutterbattery);
                }
                catch (Exception)
                {

                    state = "";
                }
                // As with the enable flag, only an exact "1" sets the battery flag. Failures read
                // as false.
                bShutterBattery = (state == "1");
            }
            else
                bShutterBattery = false;
        }
        #endregion
        #region UpdateBoardMode
        private void UpdateBoardMode()
        {
            try
            {
                string reply = BeaverHelper.SendGenericCommand("seletek tversion", false);
                version.Parse(reply);
            }
            catch (Exception)
            {

            }

            // This copies whatever the version object holds even when the query or parse above
            // failed. A failed read therefore leaves the previous value, or -1 if none was ever
            // read.
            fwVersion = version.FwVersion;
        }
        #endregion
        #region Properties
        #region ShutterEnabled
        public bool ShutterEnabled
        {
            get
            {
                return bShutterEnable;
            }
        }
        #endregion
        #region ShutterBattery
        public bool ShutterBattery
        {
            get
            {
                return bShutterBattery;
            }
        }
        #endregion
        #region Connected
        public bool Connected
        {
            get
            {
                // A dropped link is detected on each read, and the status window is asked to close
                // before false is returned.
                if (!BeaverHelper.ConnStatus)
                    closeStatusForm();
                return BeaverHelper.ConnStatus;
            }
            set
            {
                LogMessage("Connected", "Set {0}", value);
                // Setting the state the link already has does nothing, so repeated connect or
                // disconnect calls are harmless.
                if (value == BeaverHelper.ConnStatus)
                {
                    return; // Already done
                }
                if (value)
                {
                    LogMessage("Connected Set", "Connecting");
                    BeaverHelper.Connect();

                    // Update fw status
                    UpdateBoardMode();
                    UpdateShutterEnable();
                    UpdateShutterBattery();

                    // The status window is started last, only after the link is up and the board
                    // details have been read.
                    launchStatusForm();
                }
                else
                {
                    // Only the last remaining instance really drops the link. The counter is
                    // static and shared by every Dome object, so with other instances still alive
                    // a disconnect request just logs and returns, and the connection stays up for
                    // them.
                    if (clientsConnected <= 1)
                    {
                        LogMessage("Connected Set", "Disconnecting");
                        closeStatusForm();
                        BeaverHelper.Disconnect();
                    }
                    else
                        LogMessage("Connected Set", "More clientsConnected remaining: " + clientsConnected);
                }
            }
        }
        #endregion
        public bool internalConnected
        {
            get
            {
                if (!BeaverHelper.ConnStatus)
                    closeStatusForm();
                return BeaverHelper.ConnStatus;
            }
            set
            {
                LogMessage("Connected", "Set {0}", value);
                if (value == BeaverHelper.ConnStatus)
                {
                    return; // Already done
                }
                // This path performs the same connect steps as Connected but never starts the
                // status window.
                if (value)
    {
                    LogMessage("Connected Set", "Connecting");
                    BeaverHelper.Connect();

                    // Update fw status
                    UpdateBoardMode();
                    UpdateShutterEnable();
                    UpdateShutterBattery();
                }
                else
                {
                    if (clientsConnected <= 1)
                    {
                        LogMessage("Connected Set", "Disconnecting");
                        BeaverHelper.Disconnect();
                    }
                    else
                        LogMessage("internalConnected Set", "More clientsConnected remaining: " + clientsConnected);
                }
            }
        }
        #region Description
        /// <summary>
        /// Returns a description of the device, such as manufacturer and modelnumber. Any ASCII characters may be used.
        /// </summary>
        /// <value>The description.</value>
        public string Description
        {
            get
            {
                LogMessage("Description Get", driverDescription);
                return driverDescription;
            }
        }
        #endregion
        #region DriverInfo
        /// <summary>
        /// Descriptive and version information about this ASCOM driver.
        /// </summary>
        public string DriverInfo
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverInfo = "Cyderia's Beaver ASCOM Dome driver. Version: " + String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                LogMessage("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }
        #endregion
        #region DriverVersion
        /// <summary>
        /// A string containing only the major and minor version of the driver.
        /// </summary>
        public string DriverVersion
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverVersion = String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                LogMessage("DriverVersion Get", driverVersion);
                return driverVersion;
            }
        }
        #endregion
        #region InterfaceVersion
        /// <summary>
        /// The interface version number that this device supports. Should return 2 for this interface version.
        /// </summary>
        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                LogMessage("InterfaceVersion Get", "2");
                // Interface version 2 matches the IDomeV2 interface this class implements.
                return Convert.ToInt16("2");
            }
        }
        #endregion
        #region Name
        /// <summary>
        /// The short name of the driver, for display purposes
        /// </summary>
        public string Name
        {
            get
            {
                string name = DomeConfiguration.driverName;
                LogMessage("Name Get", name);
                return name;
            }
        }
        #endregion
        #endregion
        #region IDome Implementation
        #region AbortSlew
        /// <summary>
        /// 
        /// </summary>
        public void AbortSlew()
        {
            try {
                // The abort command is sent with a fixed three-field argument. A send failure, or no
                // reply, reaches the caller as not connected, since the dome may still be moving.
                if (BeaverHelper.SendDomeCommand(DomeConfiguration.abort, "0 0 0") == null)
                    throw new ASCOM.NotConnectedException("AbortSlew");
                LogMessage("AbortSlew", "Completed");
            }
            catch (Exception ex)
            {
                LogMessage("[ASCOM.Beaver.Dome] AbortSlew(). Error: ", ex.Message);
                throw new ASCOM.NotConnectedException("AbortSlew");
            }
        }
        #endregion
        #region Altitude
        /// <summary>
        /// 
        /// </summary>
        public double Altitude
        {
            get
            {
                LogMessage("Altitude Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("Altitude", false);
            }
        }
        #endregion
        #region AtHome
        /// <summary>
        /// 
        /// </summary>
        public bool AtHome
        {
            get
            {
                bool ret = false;
                try { 
                string reply = BeaverHelper.SendDomeCommand(DomeConfiguration.athome);
                LogMessage("AtHome Get", reply);
                // The reply is read as an integer, and any non-zero value means at home. Sending
                // or parsing failures report false rather than throwing.
                ret = Convert.ToBoolean(Convert.ToInt16(reply));
                return ret;
                }
                catch (Exception)
                {
                    return ret;
                }
            }
        }
        #endregion
        #region AtPark
        /// <summary>
        /// 
        /// </summary>
        public bool AtPark
        {
            get
            {
                bool ret = false;
                try
                {
                    string reply = BeaverHelper.SendDomeCommand(DomeConfiguration.atpark);
                    LogMessage("AtPark Get", reply);
                    // Same rule as AtHome: a non-zero integer reply means parked, and any failure
                    // reports false.
                    ret = Convert.ToBoolean(Convert.ToInt16(reply));
                    return ret;
                }
                catch (Exception)
                {
                    return ret;
                }
            }
        }
        #endregion
        #region Azimuth
        /// <summary>
        /// 
        /// </summary>
        public double Azimuth
        {
            get
            {   try {
                string reply = BeaverHelper.SendDomeCommand(DomeConfiguration.getaz);
                LogMessage("Azimuth Get",reply);
                    // The reply is parsed with the invariant culture, so the device's decimal
                    // point is read the same on any Windows locale.
                    azimuth = Convert.ToDouble(reply, CultureInfo.InvariantCulture);
                    return azimuth;
                }
                catch (Exception)
                {
                    // When the read fails, the last successfully read azimuth is returned. That
                    // value is static and starts at 0.0, so before any good reply the dome reports
                    // 0.
                    return azimuth;
                }
            }
        }
        #endregion
        #region CanFindHome
        /// <summary>
        /// 
        /// </summary>
        public bool CanFindHome
        {
            get
            {
                LogMessage("CanFindHome Get", true.ToString());
                return true;
            }
        }
        #endregion
        #region CanPark
        /// <summary>
        /// 
        /// </summary>
        public bool CanPark
        {
            get
            {
                LogMessage("CanPark Get", true.ToString());
                return true;
            }
        }
        #endregion
        #region CanSetAltitude
        /// <summary>
        /// 
        /// </summary>
        public bool CanSetAltitude
        {
            get
            {
                LogMessage("CanSetAltitude Get", false.ToString());
                // False here matches Altitude and SlewToAltitude, which both throw.
                return false;
            }
        }
        #endregion
        #region CanSetAzimuth
        /// <summary>
        /// 
        /// </summary>
        public bool CanSetAzimuth
        {
            get
            {
                LogMessage("CanSetAzimuth Get", true.ToString());
                return true;
            }
        }
        #endregion
        #region CanSetPark
        /// <summary>
        /// 
        /// </summary>
        public bool CanSetPark
        {
            get
            {
                LogMessage("CanSetPark Get", true.ToString());
                return true;
            }
        }
        #endregion
        #region CanSetShutter
        /// <summary>
        /// 
        /// </summary>
        public bool CanSetShutter
        {
            get
            {
                LogMessage("CanSetShutter Get", true.ToString());
                return true;
            }
        }
        #endregion
        #region CanSlave
        /// <summary>
        /// 
        /// </summary>
        public bool CanSlave
        {
            get
            {
                LogMessage("CanSlave Get", false.ToString());
                // False here matches the Slaved setter, which throws.
                return false;
            }
        }
        #endregion
        #region CanSyncAzimuth
        /// <summary>
        /// 
        /// </summary>
        public bool CanSyncAzimuth
        {
            get
            {
                LogMessage("CanSyncAzimuth Get", true.ToString());
                return true;
            }
        }
        #endregion
        #region CloseShutter
        /// <summary>
        /// 
        /// </summary>
        public void CloseShutter()
        {
            try
            {
                // A send failure, or no reply, reaches the caller as not connected.
                if (BeaverHelper.SendDomeCommand(DomeConfiguration.closeshutter) == null)
                    throw new ASCOM.NotConnectedException("CloseShutter");
                LogMessage("CloseShutter", "Shutter is closing");
            }
            catch (Exception ex)
            {
                LogMessage("[ASCOM.Beaver.Dome] CloseShutter(). Error: ", ex.Message);
                throw new ASCOM.NotConnectedException("CloseShutter");
            }
        }
        #endregion
        #region FindHome
        /// <summary>
        /// 
        /// </summary>
        public void FindHome()
        {
            LogMessage("FindHome", "");
            try
            {
                // The 2.2M board has its own home command. Every other board is homed through a
                // rotation calibration sent as a generic command.
                string reply;
                if (version.IsBeaver2_2M)
                    reply = BeaverHelper.SendDomeCommand(DomeConfiguration.gohome);
                else
                    reply = BeaverHelper.SendGenericCommand("domerot calibrate", false);
                if (reply == null)
                    throw new ASCOM.NotConnectedException("FindHome");
            }
            catch (Exception ex)
            {
                LogMessage("[ASCOM.Beaver.Dome] FindHome(). Error: ", ex.Message);
                // Any failure while homing reaches the client as not implemented.
                throw new ASCOM.MethodNotImplementedException("FindHome");
            }
        }
        #endregion
        #region OpenShutter
        /// <summary>
        /// 
        /// </summary>
        public void OpenShutter()
        {
            try
            {
                // As with closing, a failed open reaches the caller as not connected.
                if (BeaverHelper.SendDomeCommand(DomeConfiguration.openshutter) == null)
                    throw new ASCOM.NotConnectedException("OpenShutter");
                LogMessage("OpenShutter", "Shutter is opening");
            }
            catch (Exception ex)
            {
                LogMessage("[ASCOM.Beaver.Dome] OpenShutter(). Error: ", ex.Message);
                throw new ASCOM.NotConnectedException("OpenShutter");
            }
        }
        #endregion
        #region Park
        /// <summary>
        /// 
        /// </summary>
        public void Park()
        {
            LogMessage("Park", "");
            try
            {
                if (BeaverHelper.SendDomeCommand(DomeConfiguration.gopark) == null)
                    throw new ASCOM.NotConnectedException("Park");

            }
            catch (Exception ex)
            {
                LogMessage("[ASCOM.Beaver.Dome] Park(). Error: ", ex.Message);
                // A failed park is reported as an invalid value so the client sees that the dome
                // did not park.
                throw new ASCOM.InvalidValueException("Park");
            }
        }
        #endregion
        #region SetPark
        /// <summary>
        /// 
        /// </summary>
        public void SetPark()
        {
            LogMessage("SetPark", "");
            try
            {
                if (BeaverHelper.SendDomeCommand(DomeConfiguration.setpark) == null)
                    throw new ASCOM.NotConnectedException("SetPark");

            }
            catch (Exception ex)
            {
                LogMessage("[ASCOM.Beaver.Dome] SetPark(). Error: ", ex.Message);
                throw new ASCOM.InvalidValueException("SetPark");
            }
        }
        #endregion
        #region ShutterStatus
        /// <summary>
        /// 
        /// </summary>
        public ShutterState ShutterStatus
        {
            get
            {
                // Unlike the other getters, a send failure here is not caught and goes to the
                // caller. Only a non-numeric reply is mapped to the error state.
                var state = BeaverHelper.SendDomeCommand(DomeConfiguration.shutterstatus);
                int shutState;
                int parse_result = 0;
                if( int.TryParse(state, out parse_result))
                {
                    shutState = Convert.ToInt32(state);
                }
                else
                {
                    shutState = 4; // Escpecificación: 4: ShutterError
                }


                // Codes 0 to 3 map to open, closed, opening and closing. Every other integer, as
                // well as the forced 4, becomes shutterError.
                switch (shutState)
                {
                    
                    case 0:
                        {
                            LogMessage("ShutterStatus", ShutterState.shutterOpen.ToString());
                            return ShutterState.shutterOpen;
                        }
                    case 1:
                        {
                            LogMessage("ShutterStatus", ShutterState.shutterClosed.ToString());
                            return ShutterState.shutterClosed;
                        }
                    case 2:
                        {
                            LogMessage("ShutterStatus", ShutterState.shutterOpening.ToString());
                            return ShutterState.shutterOpening;
                        }
                    case 3:
                        {
                            LogMessage("ShutterStatus", ShutterState.shutterClosing.ToString());
                            return ShutterState.shutterClosing;
                        }
                    default:
                        {
                            LogMessage("ShutterStatus", ShutterState.shutterError.ToString());
                            return ShutterState.shutterError;
                        }
                }
            }
        }
        #endregion
        #region Slaved
        /// <summary>
        /// 
        /// </summary>
        public bool Slaved
        {
            get
            {
                LogMessage("Slaved Get", false.ToString());
                return false;
            }
            set
            {
                LogMessage("Slaved Set", "not implemented");
                throw new ASCOM.PropertyNotImplementedException("Slaved", true);
            }
        }
        #endregion
        #region SlewToAltitude
        /// <summary>
        /// 
        /// </summary>
        /// <param name="Altitude"></param>
        public void SlewToAltitude(double Altitude)
        {
            LogMessage("SlewToAltitude", "Not implemented");
            throw new ASCOM.MethodNotImplementedException("SlewToAltitude");
        }
        #endregion
        #region SlewToAzimuth
        /// <summary>
        /// 
        /// </summary>
        /// <param name="Azimuth"></param>
        public void SlewToAzimuth(double Azimuth)
        {
            LogMessage("SlewToAzimuth", Azimuth.ToString());
            // Both ends are accepted, so 0 and 360 pass and only values outside them are rejected
            // before anything is sent.
            if (Azimuth < 0 || Azimuth > 360)
            {

                throw new ASCOM.InvalidValueException(String.Format("Azimuth value out of [0-360] range: {0}", Azimuth));
            }
            else
            {
                try
                {
                    if (BeaverHelper.SendDomeCommand(DomeConfiguration.gotoaz, Azimuth.ToString(CultureInfo.InvariantCulture)) == null)
                        throw new ASCOM.NotConnectedException("SlewToAzimuth");
                }
                catch (Exception ex)
                {
                    // A send failure on a slew, or no reply, is reported to the caller as not
                    // connected, so it knows that the slew did not start.
                    LogMessage("[ASCOM.Beaver.Dome] SlewToAzimuth(" + Azimuth + "). Error: ", ex.Message);
                    throw new ASCOM.NotConnectedException("SlewToAzimuth");
                }
            }
        }
        #endregion
        #region Slewing
        /// <summary>
        /// 
        /// </summary>
        public bool Slewing
        {
            get
            {
                // The interface spec doesn't mention unconnected exceptions, but it seems quite reasonable
                // since in this case we can't really say for sure if we are slewing or not.
                try
                {
                    int st;
                    Convert.ToInt32(st = int.Parse(BeaverHelper.SendDomeCommand(DomeConfiguration.status)));
                    // Only the two lowest bits of the status word mark motion. For example, a
                    // reply of 2 (binary 10) or 3 counts as slewing, while 4 (binary 100) or 0
                    // does not.
                    return (st & 3) != 0;
                }
                catch(Exception)
                {
                    // Any failure, whether from sending or from a non-numeric reply, is reported
                    // as not connected, because the motion state cannot be known.
                    throw new ASCOM.NotConnectedException();
                }
            }
        }
        #endregion
        #region SyncToAzimuth
        /// <summary>
        /// 
        /// </summary>
        /// <param name="Azimuth"></param>
        public void SyncToAzimuth(double Azimuth)
        {
            LogMessage("SyncToAzimuth", Azimuth.ToString());
            // The range rule matches SlewToAzimuth, with 0 and 360 both accepted.
            if (Azimuth < 0 || Azimuth > 360)
            { 
                throw new ASCOM.InvalidValueException(String.Format("Azimuth value out of [0-360] range: {0}", Azimuth));
            }

            else
            {
                try {
                    if (BeaverHelper.SendDomeCommand(DomeConfiguration.setaz, Azimuth.ToString(CultureInfo.InvariantCulture)) == null)
                        throw new ASCOM.NotConnectedException("SyncToAzimuth");
                }
                catch (Exception ex)
                {
                    LogMessage("[ASCOM.Beaver.Dome] Park(). Error: ", ex.Message);
                    // Unlike a slew, a failed sync is reported to the caller as an invalid value.
                    throw new ASCOM.InvalidValueException("SyncToAzimuth");
                }
            }
        }
        #endregion
        #endregion
        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development
        #region IsConnected
        /// <summary>
        /// Returns true if there is a valid connection to the driver hardware
        /// </summary>
        private bool IsConnected
        {
            get
            {
                return BeaverHelper.ConnStatus;
            }
        }
        #endregion
        #region CheckConnected
        /// <summary>
        /// Use this function to throw an exception if we aren't connected to the hardware
        /// </summary>
        /// <param name="message"></param>
        private void CheckConnected(string message)
        {
            // Checks only the shared link state, not whether this particular instance asked to
            // connect.
            if (!IsConnected)
            {
                throw new ASCOM.NotConnectedException(message);
            }
        }
        #endregion
        #region ReadProfile
        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        internal void ReadProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Dome";
                // The defaults used when the profile has no entry are: tracing off, COM1, link
                // type 1, status window on and not always on top.
                tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, string.Empty, traceStateDefault));
                comPort = driverProfile.GetValue(driverID, comPortProfileName, string.Empty, comPortDefault);
                connType = Convert.ToInt32(driverProfile.GetValue(driverID, connTypeProfileName, string.Empty, "1"));
                ip = driverProfile.GetValue(driverID, ipProfileName, string.Empty);
                puerto = driverProfile.GetValue(driverID, puertoProfileName);
                bStatusWin = Convert.ToBoolean(driverProfile.GetValue(driverID, bStatusWinProfileName, string.Empty, "true"));
                bStatusAlwaysVisible = Convert.ToBoolean(driverProfile.GetValue(driverID, bStatusAlwaysVisibleProfileName, string.Empty, "false"));
            }
        }
        #endregion
        #region WriteProfile
        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal void WriteProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                // Only link settings and window options are saved. Shutter flags come from the
                // device each time.
                driverProfile.DeviceType = "Dome";
                driverProfile.WriteValue(driverID, traceStateProfileName, tl.Enabled.ToString());
                driverProfile.WriteValue(driverID, comPortProfileName, Utils.NeverNull(comPort));
                driverProfile.WriteValue(driverID, connTypeProfileName, connType.ToString());
                driverProfile.WriteValue(driverID, ipProfileName, ip.ToString());
                driverProfile.WriteValue(driverID, puertoProfileName, puerto.ToString());
                driverProfile.WriteValue(driverID, bStatusWinProfileName, bStatusWin.ToString());
                driverProfile.WriteValue(driverID, bStatusAlwaysVisibleProfileName, bStatusAlwaysVisible.ToString());
            }
        }
        #endregion
        #region LogMessage
        /// <summary>
        /// Log helper function that takes formatted strings and arguments
        /// </summary>
        /// <param name="identifier"></param>
        /// <param name="message"></param>
        /// <param name="args"></param>
        internal void LogMessage(string identifier, string message, params object[] args)
        {
            // Both overloads do nothing once the logger has been released or disabled. This keeps
            // logging after Dispose, or after a failed construction, from throwing.
            if (null != tl && tl.Enabled)
            {
                var msg = string.Format(message, args);
                tl.LogMessage(identifier, msg);
                BeaverHelper.LogWrite(identifier + " " + msg);
            }
        }
        /// <summary>
        /// This two-argument overload is the one chosen when no arguments follow. It skips
        /// string.Format, so text with braces, such as exception messages, is logged verbatim
        /// instead of being read as a format string.
        /// </summary>
        internal void LogMessage(string identifier, string message)
        {
            if (null != tl && tl.Enabled)
            {
                tl.LogMessage(identifier, message);
                BeaverHelper.LogWrite(identifier + " " + message);
            }
        }
        #endregion
        #endregion
    }
}
