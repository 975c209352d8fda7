using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;

using System.IO.Ports;
using System.Diagnostics;

namespace ASCOM.SelvaNo.FilterWheel
{
    /// <summary>
    /// ASCOM FilterWheel Hardware class for QuaviRia.
    /// </summary>
    [HardwareClass] // Class attribute flag this as a device hardware class that needs to be disposed by the local server when it exits.
    internal static class FilterWheelHardware
    {
        // Constants used for Profile persistence
        internal const string comPortProfileName = "COM Port";
        internal const string comPortDefault = "COM1";
        internal const string traceStateProfileName = "Trace Level";
        internal const string traceStateDefault = "false";

        // CMD IDs (little endian on the wire)
        private const uint CMD_POSITION = 0x00001001; // GET_ROUTER_POSITION
        private const uint CMD_SLOT = 0x00001002; // GET_ROUTER_SLOTS
        private const uint CMD_STATE = 0x00001003; // GET_ROUTER_STATE

        private static string DriverProgId = ""; // ASCOM DeviceID (COM ProgID) for this driver, the value is set by the driver's class initialiser.
        private static string DriverDescription = ""; // The value is set by the driver's class initialiser.
        internal static string comPort; // COM port name (if required)
        private static bool connectedState; // Local server's connected state
        private static bool runOnce = false; // Flag to enable "one-off" activities only to run once.
        internal static Util utilities; // ASCOM Utilities object for use as required
        internal static AstroUtils astroUtilities; // ASCOM AstroUtilities object for use as required
        internal static TraceLogger tl; // Local server's trace logger object for diagnostic log with information that you specify
        private static string _comPort = "COM8";
        private static System.IO.Ports.SerialPort _port;
        private static readonly object _lock = new object();
        private static int _slotCount = 7; // Will be queried from hardware
        private static volatile int _position = -1; // -1 = unknown/calibrating, 0..N-1 = positions (0-based ASCOM)
        private static volatile bool _connected = false;
        private static bool _firstTransaction = true; // Track first transaction for special timeout handling
        private static List<Guid> uniqueIds = new List<Guid>(); // List of driver instance unique ids that are currently connected to this hardware
        private static int[] _focusOffsets = new int[7];
        private static string[] _fwNames = new string[] { "Luminance", "Red", "Green", "Blue", "H-a", "O-III", "S-II" };
        private static short _fwPosition = 0;

        /// <summary>
        /// The static constructor reads the Profile, and that needs tl to exist already. Any
        /// exception is shown in a message box and then rethrown, which makes the type unusable for
        /// the rest of the process.
        /// </summary>
        static FilterWheelHardware()
        {
            try
            {
                // Set the driver ProgID from static properties of FilterWheel class:
                DriverProgId = FilterWheel.DriverProgId;

                // Initialise the trace logger in the constructor if possible:
                tl = new TraceLogger(DriverProgId + ".Hardware", "FilterWheelHardware");

                // Read device configuration from the ASCOM Profile store
                ReadProfile();

                LogMessage("FilterWheelHardware", $"Static initialiser completed.");

            }
            catch (Exception ex)
            {
                try { LogMessage("FilterWheelHardware", $"Initialisation exception: {ex}"); } catch { }
                MessageBox.Show($"FilterWheelHardware - {ex.Message}\r\n{ex}", $"Exception creating {FilterWheel.DriverProgId}", MessageBoxButtons.OK, MessageBoxIcon.Error);
                throw;
            }

        }

        //
        // PUBLIC COM INTERFACE IFilterWheelV# IMPLEMENTATION
        //

        #region Common properties and methods.

        /// <summary>
        /// Initialises the hardware 
        /// Override to customise what happens when setup is invoked.
        /// </summary>
        /// <remarks>
        /// Driver is responsible for initialising any hardware as required.
        /// You should invoke this method as part of the driver Connect() sequence when connecting to hardware.
        /// </remarks>
        internal static void InitialiseHardware() {
            LogMessage("InitialiseHardware", $"Start.");

            // low level provisioning that only needs to run once per session.
            if (!runOnce)
            {
                LogMessage("InitialiseHardware", "Starting one-off initialisation.");

                DriverDescription = FilterWheel.DriverDescription;  
                LogMessage("InitialiseHardware", $"ProgID: {DriverProgId}, Description: {DriverDescription}");

                // Initialise any hardware detail
                connectedState = false;
                utilities = new Util(); //Initialise ASCOM Utilities object
                astroUtilities = new AstroUtils(); // Initialise ASCOM Astronomy Utilities object
                LogMessage("InitialiseHardware", "Completed basic initialisation");

                LogMessage("InitialiseHardware", "One-off initialisation complete.");
                runOnce = true; // Set the flag to ensure this code is not run again
            }
        }

        public static void SetupDialog()
        {
            // Settings cannot be changed while the hardware is connected. The dialog is not shown
            // then.
            if (IsConnected)
            {
                MessageBox.Show("Already connected, just press OK");
                return;
            }

            using (SetupDialogForm F = new SetupDialogForm(tl))
            {
                var result = F.ShowDialog();
                if (result == DialogResult.OK)
                {
                    // The Profile is written only when the dialog returns OK. Cancelling leaves
                    // the stored settings as they were.
                    WriteProfile();
                }
            }
        }

        /// <summary>
        /// Invokes calibration as part of the driver Setup dialog.
        /// Connects to the provided COM port only for the duration of calibration, then disconnects.
        /// </summary>
        public static void CalibrateFromSetup(string comPortOverride)
        {
            // A blank override falls back to the Profile port, and then to _comPort.
            string portToUse = string.IsNullOrWhiteSpace(comPortOverride) ? (comPort ?? _comPort) : comPortOverride;
            LogMessage("CalibrateFromSetup", $"Starting calibration on {portToUse}");
            // If the port is already open, Connect returns without reopening it. The finally block
            // still closes the port, so any connection already open is closed too.
            Connect(portToUse, 115200);
            try
            {
                Calibrate();
                LogMessage("CalibrateFromSetup", "Calibration completed");
            }
            finally
            {
                // Always disconnect after calibration from Setup dialog
                Disconnect();
                LogMessage("CalibrateFromSetup", "Disconnected after calibration");
            }
        }
        /// <summary>Returns the list of custom action names supported by this driver.</summary>
        /// <value>An ArrayList of strings (SafeArray collection) containing the names of supported actions.</value>
        public static ArrayList SupportedActions
        {
            get
            {
                LogMessage("SupportedActions Get", "Returning empty ArrayList");
                return new ArrayList();
            }
        }

        /// <summary>Invokes the specified device-specific custom action.</summary>
        /// <param name="actionName">A well known name agreed by interested parties that represents the action to be carried out.</param>
        /// <param name="actionParameters">List of required parameters or an <see cref="String.Empty">Empty String</see> if none are required.</param>
        /// <returns>A string response. The meaning of returned strings is set by the driver author.
        /// <para>Suppose filter wheels start to appear with automatic wheel changers; new actions could 
        /// be <c>QueryWheels</c> and <c>SelectWheel</c>. The former, returning a
        /// formatted list of wheel names and the latter returning a completion 
        /// message.</para>
        /// </returns>
        public static string Action(string actionName, string actionParameters)
        {
            LogMessage("Action", $"Action {actionName}, parameters {actionParameters} is not implemented");
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        /// <summary>Transmits an arbitrary string to the device and does not wait for a response.
        /// Optionally, protocol framing characters may be added to the string before transmission.</summary>
        /// <param name="command">The literal command string to be transmitted.</param>
        /// <param name="raw">
        /// if set to <c>true</c> the string is transmitted 'as-is'.
        /// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
        /// </param>
        public static void CommandBlind(string command, bool raw)
        {
            CheckConnected("CommandBlind");
            throw new MethodNotImplementedException($"CommandBlind - Command:{command}, Raw: {raw}.");
        }

        /// <summary>Transmits an arbitrary string to the device and waits for a boolean response.
        /// Optionally, protocol framing characters may be added to the string before transmission.</summary>
        /// <param name="command">The literal command string to be transmitted.</param>
        /// <param name="raw">
        /// if set to <c>true</c> the string is transmitted 'as-is'.
        /// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
        /// </param>
        /// <returns>Returns the interpreted boolean response received from the device.</returns>
        public static bool CommandBool(string command, bool raw)
        {
            CheckConnected("CommandBool");
            throw new MethodNotImplementedException($"CommandBool - Command:{command}, Raw: {raw}.");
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
        /// <returns>Returns the string response received from the device.</returns>
        public static string CommandString(string command, bool raw)
        {
            CheckConnected("CommandString");
            throw new MethodNotImplementedException($"CommandString - Command:{command}, Raw: {raw}.");
        }

        /// <summary>
        /// Dispose the late-bound interface, if needed. Will release it via COM if it is a COM object, else if native .NET will just dereference it
        /// for GC.
        /// </summary>
        public static void Dispose()
        {
            try { LogMessage("Dispose", $"Disposing of assets and closing down."); } catch { }

            // Each resource is released in its own try block. A null or already-disposed object
            // then does not stop the others from being released. Logging after this point fails,
            // because tl is null.
            try
            {
                // Clean up the trace logger and utility objects
                tl.Enabled = false;
                tl.Dispose();
                tl = null;
            }
            catch { }

            try
            {
                utilities.Dispose();
                utilities = null;
            }
            catch { }

            try
            {
                astroUtilities.Dispose();
                astroUtilities = null;
            }
            catch { }
        }

        /// <summary>
        /// Set True to connect to the device hardware. Set False to disconnect from the device hardware.
        /// You can also read the property to check whether it is connected. This reports the current hardware state in real-time.
        /// </summary>
        /// <value><c>true</c> if connected to the hardware; otherwise, <c>false</c>.</value>
        public static void SetConnected(Guid uniqueId, bool newState)
        {
            if (newState) {
                if (uniqueIds.Contains(uniqueId)) {
                    LogMessage("SetConnected", "Ignoring request to connect because the device is already connected.");
                }
                else {
                    if (uniqueIds.Count == 0) {
                        LogMessage("SetConnected", "Connecting to hardware.");
                        try
                        {
                            // The COM port read from the Profile is used first. _comPort is the
                            // fallback when that value is null.
                            Connect((comPort ?? _comPort), 115200);

                            // Ensure slot count is known
                            int slots = GetSlotCountInternal();
                            _slotCount = slots;
                            LogMessage("SetConnected", $"Queried slot count: {slots}");

                            // Read state and cached position
                            byte st, p0, sc;
                            if (TryGetStateInternal(out st, out p0, out sc))
                            {
                                // Update slot count from state if available
                                if (sc > 0)
                                {
                                    _slotCount = sc;
                                    LogMessage("SetConnected", $"State query updated slot count to: {sc}");
                                }

                                // A zero slot count in the state reply starts calibration here. A
                                // failed calibration is logged and the connect still succeeds.
                                if (sc == 0)
                                {
                                    // Need calibration
                                    LogMessage("SetConnected", "Filter wheel not calibrated - starting calibration");
                                    try
                                    {
                                        Calibrate();
                                    }
                                    catch (Exception ex)
                                    {
                                        LogMessage("SetConnected", "Calibration failed: " + ex.Message);
                                        // Continue anyway - some wheels work without explicit calibration
                                    }
                                }
                                else
                                {
                                    LogMessage("SetConnected", $"Filter wheel ready - {_slotCount} slots");
                                }
                            }
                            else
                            {
                                LogMessage("SetConnected", "Warning: Filter wheel not responding to state query");
                                // Even if state query fails, we got slot count from CMD_SLOT, so wheel is responsive
                                LogMessage("SetConnected", $"Using slot count from CMD_SLOT query: {_slotCount} slots");
                            }

                            connectedState = true;
                            LogMessage("SetConnected", "Serial connected on " + (comPort ?? _comPort) + " @115200.");
                        }
                        catch (Exception ex)
                        {
                            LogMessage("SetConnected", "Connection failed: " + ex.Message);
                            // A failure anywhere in the connect sequence closes the port, so no
                            // half-open port is left behind. In that case the id is not added to
                            // uniqueIds.
                            try { Disconnect(); } catch { }  // Clean up on connection failure
                            throw new NotConnectedException("Failed to connect to filter wheel: " + ex.Message);
                        }
                    }
                    else {
                        LogMessage("SetConnected", "Hardware already connected.");
                    }
                    // The id is added only after the hardware connect has succeeded. If the
                    // connect throws, the count stays at zero and the next request tries again.
                    uniqueIds.Add(uniqueId);
                    LogMessage("SetConnected", $"Unique id {uniqueId} added to the connection list.");
                }
            }
            else {
                if (!uniqueIds.Contains(uniqueId)) {
                    LogMessage("SetConnected", $"Ignoring request to disconnect because the device is already disconnected.");
                }
                else {
                    uniqueIds.Remove(uniqueId);
                    LogMessage("SetConnected", $"Unique id {uniqueId} removed from the connection list.");
                    if (uniqueIds.Count == 0) {
                        Disconnect();
                        connectedState = false; //If the last driver instance disconnects, then disconnect from the hardware.
                        LogMessage("SetConnected", "Serial disconnected.");
                    }
                    else {
                        LogMessage("SetConnected", "Hardware already connected.");
                    }       
                }
            }

            LogMessage("SetConnected", "Currently connected driver ids:");
            foreach(Guid _id in uniqueIds) {
                LogMessage("SetConnected", $" ID {_id} is connected");
            }
        }

        /// <summary>
        /// Returns a description of the device, such as manufacturer and model number. Any ASCII characters may be used.
        /// </summary>
        /// <value>The description.</value>
        public static string Description
        {
            get
            {
                LogMessage("Description Get", DriverDescription);
                return DriverDescription;
            }
        }

        /// <summary>
        /// Descriptive and version information about this ASCOM driver.
        /// </summary>
        public static string DriverInfo
        {
            get
            {
                Version version = Assembly.GetExecutingAssembly().GetName().Version;
                string driverInfo = $"Controls OpenRENVATOR filter wheels. Version: {version.Major}.{version.Minor}";
                LogMessage("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }

        /// <summary>
        /// A string containing only the major and minor version of the driver.
        /// </summary>
        public static string DriverVersion
        {
            get
            {
                Version version = Assembly.GetExecutingAssembly().GetName().Version;
                string driverVersion = $"{version.Major}.{version.Minor}";
                LogMessage("DriverVersion Get", driverVersion);
                return driverVersion;
            }
        }

        /// <summary>
        /// The interface version number that this device supports.
        /// Clients can detect the device API version by reading this property. This property will return the appropriate
        /// integer value for all ASCOM interface versions. For example, this property will return 2 when using ISwitchV2.
        /// </summary>
        public static short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                LogMessage("InterfaceVersion Get", "3");
                return Convert.ToInt16("3");
            }
        }

        /// <summary>
        /// The short name of the driver, for display purposes
        /// </summary>
        public static string Name
        {
            get
            {
                string name = "OpenRENVATOR Filter Wheel";
                LogMessage("Name Get", name);
                return name;
            }
        }

        #endregion

        #region IFilterWheel Implementation

        internal static int[] FocusOffsets // Focus offsets are not supported - return all 0 (not supported)
        {
            get
            {
                CheckConnected("FocusOffsets");

                // Offsets are always zero. The array is reallocated to match the slot count, so
                // its length always equals _slotCount when it is returned.
                if (_focusOffsets.Length != _slotCount)
                    _focusOffsets = new int[_slotCount];

                foreach (int offset in _focusOffsets)
                    LogMessage("FocusOffsets Get", offset.ToString());

                // Return offsets as subclasses Array
                return _focusOffsets;
            }
        }

        internal static string[] Names
        {
            get
            {
                CheckConnected("Names");

                // Read from hardware if not cached
                if (_slotCount <= 0)
                    _slotCount = GetSlotCountInternal();

                // Resize names array to match slot count
                if (_fwNames.Length != _slotCount)
                {
                    LogMessage("Names", $"Resizing filter names array from {_fwNames.Length} to {_slotCount}");
                    string[] newNames = new string[_slotCount];
                    for (int i = 0; i < _slotCount; i++)
                    {
                        if (i < _fwNames.Length)
                            newNames[i] = _fwNames[i];  // Preserve existing names
                        else
                            newNames[i] = $"Filter {i + 1}";  // Default name for new slots
                    }
                    _fwNames = newNames;
                }

                // Log and return names
                foreach (string name in _fwNames)
                    LogMessage("Names Get", name);

                // Return filter names as subclasses Array
                return _fwNames;
            }
        }

        internal static short Position
        {
            get
            {
                CheckConnected("Position Get");
                byte st, p0, sc;
                if (TryGetStateInternal(out st, out p0, out sc))
                {
                    // If wheel is moving or busy, return -1
                    if (st != 0)
                    {
                        LogMessage("Position Get", "Filter wheel not idle - position unknown");
                        return -1;
                    }
                    // Return the 0-based position directly (ASCOM and hardware both 0-based)
                    short pos = p0;
                    LogMessage("Position Get", pos.ToString());
                    return pos;
                }
                else
                {
                    // Hardware communication failed - the actual position cannot be read
                    LogMessage("Position Get", "Hardware not responding, position unknown");
                    // When the state read fails, the getter raises an error rather than
                    // reporting a position that was not read from the hardware.
                    throw new DriverException("Cannot read filter wheel state");
                }
            }

            set
            {
                CheckConnected("Position Set");
                LogMessage("Position Set", value.ToString());

                // Validate position against actual slot count
                if (value < 0 || value >= _slotCount)
                {
                    LogMessage("Position Set", $"Invalid position: {value}, Range: 0 to {_slotCount - 1}");
                    throw new InvalidValueException("Position", value.ToString(), $"0 to {(_slotCount - 1)}");
                }

                // Check if we can talk to the hardware
                byte st, p0, sc;
                if (TryGetStateInternal(out st, out p0, out sc))
                {
                    // Hardware responsive - send movement command
                    MoveTo(value);
                }
                else
                {
                    // Hardware not responding - the move cannot be sent
                    LogMessage("Position Set", "Hardware not responding, move not sent");
                    throw new DriverException("Cannot read filter wheel state");
                }

                // Cache the position (or update it after successful move)
                _fwPosition = (short)value;
            }
        }
        #endregion

        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development

        /// <summary>
        /// Returns true if USB-CDC connection OK
        /// </summary>
        private static bool IsConnected // Check cached USB-CDC device state 
        {
            get
            {
                // Simple check: connectedState flag must be true AND the driver's internal port flag must be true
                return connectedState && _connected;
            }
        }


        /// <summary>
        /// Use this function to throw an exception if we aren't connected to the hardware
        /// </summary>
        /// <param name="message"></param>
        private static void CheckConnected(string message) 
        {
            if (!IsConnected)
            {
                throw new NotConnectedException(message);
            }
        }

        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        internal static void ReadProfile() 
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "FilterWheel";
                // A missing trace value defaults to "false", and a missing port defaults to
                // "COM1". Convert.ToBoolean throws on a stored value that is not a boolean, and
                // that exception reaches the static constructor.
                tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(DriverProgId, traceStateProfileName, string.Empty, traceStateDefault));
                comPort = driverProfile.GetValue(DriverProgId, comPortProfileName, string.Empty, comPortDefault);
            }
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal static void WriteProfile() 
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "FilterWheel";
                driverProfile.WriteValue(DriverProgId, traceStateProfileName, tl.Enabled.ToString());
                driverProfile.WriteValue(DriverProgId, comPortProfileName, comPort.ToString());
            }
        }

        /// <summary>
        /// Log helper function that takes identifier and message strings
        /// </summary>
        /// <param name="identifier"></param>
        /// <param name="message"></param>
        internal static void LogMessage(string identifier, string message)
        {
            tl.LogMessageCrLf(identifier, message);
        }
        /// <summary>
        /// Log helper function that takes formatted strings and arguments
        /// </summary>
        /// <param name="identifier"></param>
        /// <param name="message"></param>
        /// <param name="args"></param>
        internal static void LogMessage(string identifier, string message, params object[] args)
        {
            var msg = string.Format(message, args);
            LogMessage(identifier, msg);
        }
        #endregion

        // Protocol-specific helper methods
        private static byte ComputeCrcXor(byte[] buf, int count)
        {
            // XOR of the first count bytes. For example, A5 ^ 08 = AD. Frames are checked over
            // every byte except the trailing checksum byte.
            byte c = 0;
            for (int i = 0; i < count; i++) c ^= buf[i];
            return c;
        }

        private static byte[] ReadExactly(int count, int readTimeout = 1000)
        {
            byte[] tmp = new byte[count];
            int off = 0;
            DateTime startTime = DateTime.Now;

            while (off < count)
            {
                try
                {
                    int bytesRead = _port.Read(tmp, off, count - off);
                    if (bytesRead == 0)
                    {
                        LogMessage("ReadExactly", $"No bytes read - total so far: {off}/{count}");
                        throw new System.TimeoutException($"Timeout reading {count} bytes");
                    }
                    LogMessage("ReadExactly", $"Read {bytesRead} bytes: {BitConverter.ToString(tmp, off, bytesRead)}");
                    off += bytesRead;
                }
                catch (System.TimeoutException)
                {
                    TimeSpan elapsed = DateTime.Now - startTime;
                    LogMessage("ReadExactly", $"Timeout after {elapsed.TotalMilliseconds}ms - got {off}/{count} bytes");
                    LogMessage("ReadExactly", $"Partial data: {BitConverter.ToString(tmp, 0, off)}");
                    throw;
                }
            }

            LogMessage("ReadExactly", $"Full response: {BitConverter.ToString(tmp)}");
            return tmp;
        }

        /// <summary>
        /// Scans the port for a frame of exactly expectedLength bytes: 0xA5, a length byte, that
        /// many data bytes, then the XOR checksum. It skips junk bytes, frames of the wrong size
        /// and frames with a bad checksum, and keeps trying until _port.ReadTimeout milliseconds
        /// have passed in total. It then throws TimeoutException.
        /// </summary>
        private static byte[] ReadFramedResponse(int expectedLength)
        {
            DateTime startTime = DateTime.Now;
            // The port's read timeout does two jobs here. It is the overall budget for the whole
            // frame and also the wait for each single Read. One blocking Read can therefore use up
            // nearly the whole budget on its own.
            int maxWaitTime = _port.ReadTimeout; // Use current timeout setting
            
            LogMessage("ReadFramedResponse", $"Looking for framed response of {expectedLength} bytes, timeout: {maxWaitTime}ms");
            
            // Look for magic byte 0xA5 within the timeout period
            while ((DateTime.Now - startTime).TotalMilliseconds < maxWaitTime)
            {
                try
                {
                    byte magic = 0;
                    
                    // Skip any non-frame bytes (ASCII text, etc.) until we find 0xA5
                    while ((DateTime.Now - startTime).TotalMilliseconds < maxWaitTime)
                    {
                        byte[] single = new byte[1];
                        if (_port.Read(single, 0, 1) > 0)
                        {
                            magic = single[0];
                            
                            // Check if this is ASCII text (common reason for garbage)
                            if (magic >= 0x20 && magic <= 0x7E)  // Printable ASCII
                            {
                                LogMessage("ReadFramedResponse", $"Skipping ASCII byte: 0x{magic:X2} ('{(char)magic}')");
                                continue;
                            }
                            else if (magic == 0x0A || magic == 0x0D)  // Newlines
                            {
                                LogMessage("ReadFramedResponse", $"Skipping newline byte: 0x{magic:X2}");
                                continue;
                            }
                            else if (magic == 0xA5)  // Found frame start
                            {
                                LogMessage("ReadFramedResponse", "Found frame start magic 0xA5");
                                break;
                            }
                            else
                            {
                                LogMessage("ReadFramedResponse", $"Skipping non-frame byte: 0x{magic:X2}");
                                continue;
                            }
                        }
                    }
                    
                    if (magic != 0xA5)
                    {
                        LogMessage("ReadFramedResponse", "Timeout waiting for frame start magic");
                        throw new System.TimeoutException("Timeout waiting for frame start");
                    }

                    // We found magic! Now read the length
                    byte[] lenBuf = new byte[1];
                    int lenBytesRead = _port.Read(lenBuf, 0, 1);
                    if (lenBytesRead == 0)
                    {
                        LogMessage("ReadFramedResponse", "Timeout reading length byte");
                        continue; // Try again
                    }
                    
                    byte len = lenBuf[0];
                    LogMessage("ReadFramedResponse", $"Frame length: {len}");
                    
                    // Calculate expected total frame size: 1 (magic) + 1 (len) + len + 1 (CRC)
                    int totalFrameSize = 1 + 1 + len + 1;  // magic + length + data + CRC
                    
                    if (totalFrameSize != expectedLength)
                    {
                        LogMessage("ReadFramedResponse", $"Frame size mismatch: got {totalFrameSize}, expected {expectedLength}");
                        // A frame of the wrong size is dropped after only its header has been
                        // read. The scan then goes on looking for the next 0xA5 byte.
                        continue; // Frame doesn't match what we expected
                    }
                    
                    // Read remaining frame data (len bytes + CRC)
                    byte[] frameData = new byte[totalFrameSize];
                    frameData[0] = magic;
                    frameData[1] = len;
                    
                    int remainingBytes = totalFrameSize - 2;  // Skip magic and length
                    int totalRead = 0;
                    
                    // This loop shares the same overall deadline as the magic scan. If the
                    // deadline passes here, the check below rejects the incomplete frame.
                    while (totalRead < remainingBytes && (DateTime.Now - startTime).TotalMilliseconds < maxWaitTime)
                    {
                        int bytesRead = _port.Read(frameData, 2 + totalRead, remainingBytes - totalRead);
                        if (bytesRead > 0)
                        {
                            LogMessage("ReadFramedResponse", $"Read {bytesRead} frame bytes: {BitConverter.ToString(frameData, 2 + totalRead, bytesRead)}");
                            totalRead += bytesRead;
                        }
                    }
                    
                    if (totalRead < remainingBytes)
                    {
                        LogMessage("ReadFramedResponse", $"Incomplete frame: got {totalRead + 2}/{totalFrameSize} bytes");
                        continue;
                    }
                    
                    // Verify CRC
                    byte expectedCrc = ComputeCrcXor(frameData, totalFrameSize - 1);  // CRC of magic + len + data
                    byte receivedCrc = frameData[totalFrameSize - 1];
                    
                    if (receivedCrc != expectedCrc)
                    {
                        LogMessage("ReadFramedResponse", $"CRC mismatch: got 0x{receivedCrc:X2}, expected 0x{expectedCrc:X2}");
                        LogMessage("ReadFramedResponse", $"Bad frame: {BitConverter.ToString(frameData)}");
                        continue; // Invalid CRC, try again
                    }
                    
                    LogMessage("ReadFramedResponse", $"Valid frame received: {BitConverter.ToString(frameData)}");
                    return frameData;  // Success!
                }
                catch (System.TimeoutException)
                {
                    // Continue the outer loop to try again
                }
            }
            
            // Overall timeout
            TimeSpan elapsed = DateTime.Now - startTime;
            LogMessage("ReadFramedResponse", $"Overall timeout after {elapsed.TotalMilliseconds}ms");
            throw new System.TimeoutException($"Timeout reading framed response after {elapsed.TotalMilliseconds}ms");
        }

        /// <summary>
        /// Sends one command with a 32-bit value and returns the 32-bit result from bytes 6..9 of
        /// the 11-byte reply. Taking _lock keeps requests and replies from different threads from
        /// interleaving on the shared port. Throws NotConnectedException if the port is not open,
        /// and TimeoutException or DriverException if the reply is missing or malformed.
        /// </summary>
        private static int SendInt(uint cmd, int value)
        {
            lock (_lock) // protege várias threads (principal enviando comandos; monitor fazendo polling).
            {
                if (!_connected || _port == null) throw new NotConnectedException("Filter wheel not connected");

                // Save original timeout if this is the first transaction
                int originalTimeout = _port.ReadTimeout;
                bool wasFirstTransaction = _firstTransaction;
                if (_firstTransaction)
                {
                    // Use much longer timeout for first transaction to handle device initialization
                    _port.ReadTimeout = 1000;
                    LogMessage("SendInt", "First transaction - using extended timeout (1000ms)");
                }

                try
                {
                    // Build 11-byte request frame
                    byte[] req = new byte[11];
                    // Request frame layout, 11 bytes in all: magic, a length byte of 8, the 4-byte
                    // command, the 4-byte value, then an XOR checksum over bytes 0..9.
                    // BitConverter uses host byte order, so the wire order is little endian only
                    // on little-endian hosts such as x86 Windows.
                    req[0] = 0xA5;                    // magic
                    req[1] = 8;                       // length (8 bytes: CMD + VALUE)
                    Array.Copy(BitConverter.GetBytes(cmd), 0, req, 2, 4);    // CMD (little endian)
                    Array.Copy(BitConverter.GetBytes(value), 0, req, 6, 4);  // VALUE (little endian)
                    req[10] = ComputeCrcXor(req, 10);         // CRC

                    LogMessage("SendInt", $"=== SENDING BINARY COMMAND ===");
                    LogMessage("SendInt", $"Command: 0x{cmd:X8} ({cmd})");
                    LogMessage("SendInt", $"Value: {value}");
                    LogMessage("SendInt", $"Raw request bytes: {BitConverter.ToString(req)}");
                    LogMessage("SendInt", $"Request breakdown:");
                    LogMessage("SendInt", $"  [0] Magic: 0x{req[0]:X2}");
                    LogMessage("SendInt", $"  [1] Length: 0x{req[1]:X2} ({req[1]})");
                    LogMessage("SendInt", $"  [2-5] Command: {BitConverter.ToString(req, 2, 4)}");
                    LogMessage("SendInt", $"  [6-9] Value: {BitConverter.ToString(req, 6, 4)}");
                    LogMessage("SendInt", $"  [10] CRC: 0x{req[10]:X2}");

                    // Clear input buffer before sending to avoid stale data (DataReceivedEvent pattern)
                    if (_port.BytesToRead > 0)
                    {
                        LogMessage("SendInt", $"Flushing {_port.BytesToRead} bytes from input buffer before sending");
                        _port.DiscardInBuffer();
                    }

                    DateTime sendTime = DateTime.Now;
                    _port.Write(req, 0, 11);
                    LogMessage("SendInt", $"Data sent at {sendTime:HH:mm:ss.fff}");

                    // DataReceivedEvent pattern: let device process without delays
                    Thread.Sleep(10);  // Minimal delay for device processing

                    // Read response frame (always 11 bytes: [0xA5][0x08][CMD][RESULT][CRC])
                    try
                    {
                        LogMessage("SendInt", $"=== WAITING FOR RESPONSE ===");
                        LogMessage("SendInt", $"Read timeout: {_port.ReadTimeout}ms");
                        byte[] resp = ReadFramedResponse(11);  // Fixed 11-byte response
                        TimeSpan responseTime = DateTime.Now - sendTime;
                        LogMessage("SendInt", $"=== RECEIVED RESPONSE ===");
                        LogMessage("SendInt", $"Response time: {responseTime.TotalMilliseconds:F1}ms");
                        LogMessage("SendInt", $"Raw response bytes: {BitConverter.ToString(resp)}");
                        LogMessage("SendInt", $"Response breakdown:");
                        LogMessage("SendInt", $"  [0] Magic: 0x{resp[0]:X2} (expected 0xA5)");
                        LogMessage("SendInt", $"  [1] Length: 0x{resp[1]:X2} (expected 0x08)");
                        LogMessage("SendInt", $"  [2-5] Echo/Command: {BitConverter.ToString(resp, 2, 4)}");
                        LogMessage("SendInt", $"  [6-9] Result: {BitConverter.ToString(resp, 6, 4)}");
                        LogMessage("SendInt", $"  [10] CRC: 0x{resp[10]:X2}");

                        // ReadFramedResponse has already checked the magic, the frame size and the
                        // checksum. These checks repeat them on the returned frame.
                        if (resp[0] != 0xA5)
                        {
                            LogMessage("SendInt", $"ERROR: Invalid response magic: 0x{resp[0]:X2}, expected 0xA5");
                            throw new DriverException("Invalid response magic");
                        }
                        if (resp[1] != 8)
                        {
                            LogMessage("SendInt", $"ERROR: Invalid response length: 0x{resp[1]:X2}, expected 0x08");
                            throw new DriverException("Invalid response length");
                        }

                        byte expectedCrc = ComputeCrcXor(resp, 10);
                        if (resp[10] != expectedCrc)
                        {
                            LogMessage("SendInt", $"ERROR: CRC mismatch: got 0x{resp[10]:X2}, expected 0x{expectedCrc:X2}");
                            throw new DriverException("CRC mismatch");
                        }

                        // Extract result from response
                        int result = BitConverter.ToInt32(resp, 6);
                        LogMessage("SendInt", $"=== RESULT ===");
                        LogMessage("SendInt", $"Command 0x{cmd:X8} returned: {result}");
                        LogMessage("SendInt", $"Result as hex: 0x{result:X8}");
                        
                        // Mark first transaction as completed
                        if (_firstTransaction)
                        {
                            _firstTransaction = false;
                            LogMessage("SendInt", "First transaction completed successfully");
                        }
                        
                        return result;
                    }
                    catch (System.TimeoutException)
                    {
                            LogMessage("SendInt", $"=== TIMEOUT ===");
                            LogMessage("SendInt", $"No response received for command 0x{cmd:X8}");
                            LogMessage("SendInt", $"Read timeout was: {_port.ReadTimeout}ms");
                            LogMessage("SendInt", $"Bytes available after timeout: {_port.BytesToRead}");

                            // Check if there any data in the buffer
                            if (_port.BytesToRead > 0)
                            {
                                byte[] partialData = new byte[_port.BytesToRead];
                                _port.Read(partialData, 0, partialData.Length);
                                LogMessage("SendInt", $"Partial data received: {BitConverter.ToString(partialData)}");
                            }

                            throw;
                        }
                }
                finally
                {
                    // Restore original timeout after first transaction
                    if (wasFirstTransaction)
                    {
                        _port.ReadTimeout = originalTimeout;
                        LogMessage("SendInt", $"Restored read timeout to {originalTimeout}ms");
                    }
                }
            }
        }

        private static void Calibrate()
        {
            LogMessage("Calibrate", "Starting calibration");
            
            // Send CALIBRATE command
            int result = SendInt(CMD_POSITION, unchecked((int)0xFFFFFFFF));  // -1 as 32-bit value
            if (result < 0)
                HandleErrorCode(result);

            // Poll for completion
            DateTime start = DateTime.Now.AddSeconds(30);
            while (DateTime.Now < start)
            {
                Thread.Sleep(200);
                byte state, pos0, slots;
                if (TryGetState(out state, out pos0, out slots))
                {
                    // A slot count of zero means the wheel is uncalibrated. Calibration counts as
                    // done only when the wheel is idle and reports at least one slot. The new
                    // count replaces the cached _slotCount.
                    if (state == 0 && slots > 0)  // IDLE and calibrated
                    {
                        _slotCount = slots;  // Update cached slot count
                        LogMessage("Calibrate", $"Calibration complete - {slots} slots");
                        return;
                    }
                }
            }
            throw new System.TimeoutException("Calibration timeout");
        }

        /// <summary>
        /// Calibrates first if the wheel reports zero slots. It then sends the move and polls every
        /// 200 ms for up to 30 seconds, until the wheel is idle at target0. Failed state reads
        /// during the poll are ignored until time runs out.
        /// </summary>
        private static void MoveTo(int target0 /* 0-based */)
        {
            LogMessage("MoveTo", $"Moving to position {target0} (0-based ASCOM)");

            // Check if wheel is calibrated first
            byte state, pos0, slots;
            if (!TryGetState(out state, out pos0, out slots))
            {
                throw new DriverException("Cannot read filter wheel state");
            }

            // If not calibrated, calibrate first
            if (slots == 0)
            {
                Calibrate();

                // Re-read state after calibration
                if (!TryGetState(out state, out pos0, out slots))
                {
                    throw new DriverException("Cannot read state after calibration");
                }
            }

            // Validate position is within calibrated range
            if (target0 < 0 || target0 >= slots)
            {
                throw new InvalidValueException("Position", target0.ToString(), $"0 to {(slots - 1)}");
            }

            // Send move command
            int result = SendInt(CMD_POSITION, target0);
            if (result < 0)
                HandleErrorCode(result);

            // Poll for completion
            DateTime start = DateTime.Now.AddSeconds(30);
            while (DateTime.Now < start)
            {
                Thread.Sleep(200);
                if (TryGetState(out state, out pos0, out slots))
                {
                    if (state == 0 && pos0 == target0)  // IDLE and at target
                    {
                        LogMessage("MoveTo", $"Move complete to position {target0}");
                        return;
                    }
                }
            }
            throw new System.TimeoutException("Move timeout");
        }

        /// <summary>
        /// -4 and -3 map to specific ASCOM exceptions. Any other code, including -1 and -2, becomes
        /// a generic DriverException that carries the number.
        /// </summary>
        private static void HandleErrorCode(int errorCode)
        {
            switch (errorCode)
            {
                case -4:
                    throw new ASCOM.InvalidValueException("Invalid position");
                case -3:
                    throw new ASCOM.NotConnectedException("Not calibrated");
                default:
                    throw new ASCOM.DriverException($"Filter wheel error: {errorCode}");
            }
        }

        // Public wrapper methods for Setup dialog access
        public static void Connect(string portName, int baudRate)
        {
            lock (_lock)
            {
                if (_connected) return;
                
                // Open serial port
                LogMessage("Connect", $"Opening serial port {portName} at {baudRate} baud");
                try
                {
                    _port = new SerialPort
                    {
                        PortName = portName,
                        BaudRate = baudRate,
                        Parity = Parity.None,
                        DataBits = 8,
                        StopBits = StopBits.One,
                        Handshake = Handshake.None,  // Critical: No flow control (DataReceivedEvent pattern)
                        DtrEnable = true,    // Critical: Assert DTR for proper CDC communication
                        RtsEnable = true,    // Critical: Assert RTS for proper CDC communication
                        NewLine = "\r\n",    // Set NewLine to match DataReceivedEvent project
                        ReadTimeout = 500,   // Standard timeout
                        WriteTimeout = 500
                    };

                    _port.Open();
                    LogMessage("Connect", "Serial port opened successfully");
                    
                    // Assert DTR and RTS immediately after opening port
                    LogMessage("Connect", "DTR and RTS asserted");
                    
                    // Wait for CDC to initialize (critical for ACM device)
                    Thread.Sleep(500);  // CDC initialization time
                    
                    // Clear any initialization data
                    _port.DiscardInBuffer();
                    LogMessage("Connect", "Input buffer cleared after CDC initialization");

                    LogMessage("Connect", "Serial connection established successfully");

                    // _connected becomes true only after the port has opened and been cleared.
                    // _firstTransaction is reset so the first command uses the longer timeout.
                    _connected = true;
                    _firstTransaction = true; // Reset first transaction flag for new connection
                }
                catch (Exception ex)
                {
                    LogMessage("Connect", $"Failed to open serial port {portName}: {ex.Message}");
                    // Clean up port on failure
                    try { _port?.Close(); } catch { }
                    try { _port?.Dispose(); } catch { }
                    _port = null;
                    _connected = false;
                    throw new DriverException($"Cannot open COM port {portName}: {ex.Message}");
                }
            }
        }

        public static void Disconnect()
        {
            lock (_lock)
            {
                try
                {
                    LogMessage("Disconnect", "Disconnecting from serial port");
                    // _connected is cleared before the port is closed. A caller that takes the
                    // lock afterwards sees the wheel as disconnected even if Close or Dispose
                    // throws.
                    _connected = false;  // Set disconnected state first
                    _firstTransaction = true; // Reset first transaction flag
                    
                    // Close and dispose serial port
                    if (_port != null)
                    {
                        try
                        {
                            if (_port.IsOpen)
                            {
                                _port.Close();
                                LogMessage("Disconnect", "Serial port closed");
                            }
                        }
                        catch (Exception closeEx)
                        {
                            LogMessage("Disconnect", $"Warning: Exception closing serial port: {closeEx.Message}");
                        }

                        try
                        {
                            _port.Dispose();
                        }
                        catch (Exception disposeEx)
                        {
                            LogMessage("Disconnect", $"Warning: Exception disposing serial port: {disposeEx.Message}");
                        }

                        _port = null;
                    }
                    LogMessage("Disconnect", "Serial port disconnected successfully");
                }
                catch (Exception ex)
                {
                    LogMessage("Disconnect", $"Exception during disconnect: {ex.Message}");
                    // Force cleanup even if disconnect fails
                    _connected = false;
                    _firstTransaction = true;
                    _port = null;
                }
            }
        }

        /// <summary>
        /// Returns the slot count. A busy wheel gives the cached count, or 7 if nothing is cached.
        /// An idle, calibrated wheel gives the slots from its state. Otherwise the value from
        /// CMD_SLOT is used, but only if it is between 1 and 32; any other value falls back to the
        /// cache or to 7. Only the CMD_SLOT path updates _slotCount.
        /// </summary>
        public static int GetSlotCount()
        {
            // First check the wheel state - if busy, use cached _slotCount
            byte state, pos0, slotsFromState;
            if (TryGetState(out state, out pos0, out slotsFromState))
            {
                // A busy wheel can report slots as it was before calibration, so its reported
                // value is not trusted here.
                if (state != 0)  // Not IDLE (could be CALIBRATING, MOVING, or other busy state)
                {
                    LogMessage("GetSlotCount", $"Wheel is busy (state {state}) - using cached slot count or fallback");
                    return (_slotCount > 0) ? _slotCount : 7;  // Return cached or fallback to 7
                }
                if (slotsFromState > 0)
                {
                    return slotsFromState;  // Return slots from state query
                }
                // IDLE but uncalibrated - continue to CMD_SLOT query
            }

            // Query hardware using CMD_SLOT
            LogMessage("GetSlotCount", "Querying hardware for slot count using CMD_SLOT");
            
            int result = SendInt(CMD_SLOT, 0);  // Value is ignored for this command
            // A negative reply throws through HandleErrorCode. A reply of 0 or more than 32 is not
            // an error and takes the fallback path below.
            if (result < 0)
                HandleErrorCode(result);
            
            // Validate result
            if (result <= 0 || result > 32)
            {
                LogMessage("GetSlotCount", $"Invalid slot count {result} - using cached or fallback");
                return (_slotCount > 0) ? _slotCount : 7;  // Return cached or fallback to 7
            }
            
            LogMessage("GetSlotCount", $"Hardware reports {result} slots");
            _slotCount = result;  // Cache the value
            return result;
        }

        /// <summary>
        /// Sends CMD_STATE and parses the 15-byte reply: state at byte 6 (0 idle, 1 calibrating, 2
        /// moving, 3 error), the 0-based position at byte 7, and the slot count at byte 8. Returns
        /// false instead of throwing on any failure, and then all three outputs are 0. Because of
        /// that, a false return must never be read as state or position data.
        /// </summary>
        public static bool TryGetState(out byte state, out byte pos0, out byte slots)
        {
            state = 0;
            pos0 = 0;
            slots = 0;
            
            try
            {
                lock(_lock)
                {
                    if (!_connected || _port == null) 
                    {
                        return false;
                    }
                
                // Build state request (value field left as zero)
                byte[] req = new byte[11];
                req[0] = 0xA5;                    // magic
                req[1] = 8;                       // length (8 bytes: CMD + VALUE)
                Array.Copy(BitConverter.GetBytes(CMD_STATE), 0, req, 2, 4);    // CMD (little endian)
                req[10] = ComputeCrcXor(req, 10);         // CRC
                
                LogMessage("TryGetState", $"=== SENDING STATE REQUEST ===");
                LogMessage("TryGetState", $"Raw request bytes: {BitConverter.ToString(req)}");
                LogMessage("TryGetState", $"Command: 0x{CMD_STATE:X8} (CMD_STATE)");
                
                // Clear input buffer before sending to avoid stale data (DataReceivedEvent pattern)
                if (_port.BytesToRead > 0)
                {
                    LogMessage("TryGetState", $"Flushing {_port.BytesToRead} bytes from input buffer before sending");
                    _port.DiscardInBuffer();
                }

                DateTime sendTime = DateTime.Now;
                _port.Write(req, 0, 11);
                LogMessage("TryGetState", $"State request sent at {sendTime:HH:mm:ss.fff}");
                
                // DataReceivedEvent pattern: let device process without delays
                Thread.Sleep(50);  // Minimal delay for device processing

                try
                {
                    // Read state response frame (always 15 bytes: [0xA5][0x0C][CMD][STATE][POSITION][SLOTS][RESERVED5][CRC])
                    LogMessage("TryGetState", $"=== WAITING FOR STATE RESPONSE (15 bytes) ===");
                    byte[] resp = ReadFramedResponse(15);  // Fixed 15-byte response
                    TimeSpan responseTime = DateTime.Now - sendTime;
                    LogMessage("TryGetState", $"=== RECEIVED STATE RESPONSE ===");
                    LogMessage("TryGetState", $"Response time: {responseTime.TotalMilliseconds:F1}ms");
                    LogMessage("TryGetState", $"Raw state response: {BitConverter.ToString(resp)}");
                    LogMessage("TryGetState", $"State response breakdown:");
                    LogMessage("TryGetState", $"  [0] Magic: 0x{resp[0]:X2} (expected 0xA5)");
                    LogMessage("TryGetState", $"  [1] Length: 0x{resp[1]:X2} (expected 0x0C)");
                    LogMessage("TryGetState", $"  [2-5] Echo/Command: {BitConverter.ToString(resp, 2, 4)}");
                    LogMessage("TryGetState", $"  [6] State: {resp[6]} (0=IDLE,1=CAL,2=MOVE,3=ERR)");
                    LogMessage("TryGetState", $"  [7] Position: {resp[7]} (0-based from hardware)");
                    LogMessage("TryGetState", $"  [8] Slots: {resp[8]}");
                    LogMessage("TryGetState", $"  [9-13] Reserved: {BitConverter.ToString(resp, 9, 5)}");
                    LogMessage("TryGetState", $"  [14] CRC: 0x{resp[14]:X2}");
                    
                    state = resp[6];    // STATE
                    pos0 = resp[7];     // POSITION  
                    slots = resp[8];    // SLOTS
                    
                    LogMessage("TryGetState", $"=== STATE PARSED ===");
                    LogMessage("TryGetState", $"State: {state} ({GetStateName(state)})");
                    LogMessage("TryGetState", $"Position: {pos0} (0-based from hardware)");
                    // When slots is 0 this logs a range of "0 to -1".
                    LogMessage("TryGetState", $"Slots: {slots} (positions 0 to {slots - 1})");
                    
                    return true;
                }
                catch (System.TimeoutException)
                {
                    LogMessage("TryGetState", $"=== STATE TIMEOUT ===");
                    LogMessage("TryGetState", "No state response received");
                    LogMessage("TryGetState", $"Bytes available after timeout: {_port.BytesToRead}");

                    // Check for partial data
                    if (_port.BytesToRead > 0)
                    {
                        byte[] partialData = new byte[_port.BytesToRead];
                        _port.Read(partialData, 0, partialData.Length);
                        LogMessage("TryGetState", $"Partial state data: {BitConverter.ToString(partialData)}");
                    }

                    return false;
                }
            }
            }
            catch (System.TimeoutException)
            {
                LogMessage("TryGetState", $"Hardware timeout - no response from filter wheel");
                return false;
            }
            catch (Exception ex)
            {
                LogMessage("TryGetState", $"Communication error: {ex.Message}");
                return false;
            }
        }

        /// <summary>
        /// Works like MoveTo, except that an uncalibrated wheel is not calibrated. The slot count
        /// comes from GetSlotCount, and that can return the fallback of 7.
        /// </summary>
        public static void MoveToFromSetup(int target0)
        {
            LogMessage("MoveToFromSetup", $"Moving to position {target0} (0-based input)");

            // Check if wheel is calibrated first
            byte state, pos0, slots;
            if (!TryGetState(out state, out pos0, out slots))
            {
                throw new DriverException("Cannot read filter wheel state");
            }

            // If not calibrated, query the slot count instead
            if (slots == 0)
            {
                // Read slot count from hardware since we're not calibrated
                slots = (byte)GetSlotCount();
                if (slots == 0)
                {
                    throw new DriverException("Cannot determine slot count - wheel may need calibration");
                }
            }

            // Validate position is within calibrated range
            if (target0 < 0 || target0 >= slots)
            {
                LogMessage("MoveToFromSetup", $"Invalid position: {target0}, valid range: 0 to {slots - 1}, hardware has {slots} slots");
                throw new InvalidValueException("Position", target0.ToString(), $"0 to {slots - 1}");
            }

            // Position is valid - use as-is
            LogMessage("MoveToFromSetup", $"Validated target: {target0} (0-based), hardware has {slots} slots");
            
            LogMessage("MoveToFromSetup", $"Sending hardware command: position {target0} (0-based)");
            // Send move command
            int result = SendInt(CMD_POSITION, target0);
            if (result < 0)
            {
                LogMessage("MoveToFromSetup", $"Hardware returned error code: {result}");
                HandleErrorCode(result);
            }

            LogMessage("MoveToFromSetup", "Move command sent successfully, waiting for completion...");

            // Poll for completion
            DateTime start = DateTime.Now.AddSeconds(30);
            while (DateTime.Now < start)
            {
                Thread.Sleep(200);
                if (TryGetState(out state, out pos0, out slots))
                {
                    LogMessage("MoveToFromSetup", $"Current state: {state}, position: {pos0} (0-based), target: {target0} (0-based)");
                    if (state == 0 && pos0 == target0)  // IDLE and at target (both 0-based)
                    {
                        LogMessage("MoveToFromSetup", $"Move completed successfully to position {target0}");
                        return;
                    }
                    else if (state == 0)  // IDLE but wrong position
                    {
                        LogMessage("MoveToFromSetup", $"WARNING: Wheel is IDLE but at wrong position. Expected {target0}, got {pos0}");
                    }
                }
                else
                {
                    LogMessage("MoveToFromSetup", "Cannot read wheel state during move");
                }
            }
            throw new System.TimeoutException("Move timeout");
        }

        private static string GetStateName(byte state)
        {
            switch (state)
            {
                case 0: return "IDLE";
                case 1: return "CALIBRATING";
                case 2: return "MOVING";
                case 3: return "ERROR";
                default: return $"UNKNOWN({state})";
            }
        }

        // Wrapper methods to maintain compatibility with existing internal code
        private static int GetSlotCountInternal()
        {
            return GetSlotCount();
        }

        private static bool TryGetStateInternal(out byte state, out byte pos0, out byte slots)
        {
            return TryGetState(out state, out pos0, out slots);
        }
    }
}
