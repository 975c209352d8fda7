using System;
using System.Collections;
using System.Runtime.InteropServices;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Dorrovan;
using System.Threading;
using System.Reflection;
using System.Collections.Concurrent;
using System.Globalization;

namespace ASCOM.Dorrovan
{
    /// <summary>
    /// ASCOM Focuser Driver for Dorrovan.
    /// 
    /// The ASCOM Developer Guide is available on the ASCOM web site... http://ascom-standards.org/Developer/Developer.htm
    /// 
    /// Implements:	Dorrovan focuser driver.
    /// </summary>
    [ServedClassName("Dorrovan Focuser Driver")]
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("9f62dccc-8e70-42fd-9799-d749f2934e48")]
    [ProgId("ASCOM.Dorrovan.Focuser")]
    public class Focuser : ReferenceCountedObjectBase, IFocuserV2
    {
        /// <summary>
        /// The DeviceID (Device number) for the native focuser device
        /// </summary>
        private const DeviceId focusMotor = DeviceId.focuser;
        internal static string driverID = "ASCOM.Dorrovan.Focuser";
        private static string driverDescription = "ASCOM Focuser Driver for Dorrovan Telescope.";
        private static TimeSpan updateInterval = TimeSpan.FromMilliseconds(500);

        private readonly Guid connectionId = Guid.NewGuid();

        private bool isCalibrated;

        /// <summary>
        /// Overwritten by ReadProfile in the constructor, whose default is 50000. This initializer
        /// is never the effective value.
        /// </summary>
        private int maxStep = 59000;
        private int minStep = 0;
        private int backlash = 0;

        /// <summary>
        /// Initializes a new instance of the <see cref="Focuser"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public Focuser()
        {
            // Runs before driverID is regenerated, so the profile key is the static initializer's
            // value. It sits outside the try, so a profile read failure escapes the constructor
            // instead of showing the message box.
            ReadProfile();
            try
            {
                // Most drivers will have this statement first in the constructor in order to determine the driver ID
                driverID = Marshal.GenerateProgIdForType(this.GetType());

                DorrovanMount.Init();
                Log.LogMessageFormat("Focuser", "Constructor completed");
            }
            catch (Exception ex)
            {
                // Tracing is switched on so the error is logged even when tracing is off. The
                // inner catch keeps a logging failure from stopping the message box.
                try { Log.trace.Enabled = true; Log.LogMessageFormat("Focuser", "Constructor Error: {0}", ex); } catch { }
                // The exception is not rethrown, so the object is still created after a failed
                // mount Init.
                System.Windows.Forms.MessageBox.Show("Exception in Focuser Constructor: " + ex.ToString());
            }
        }

        //
        // PUBLIC COM INTERFACE IFocuserV2 IMPLEMENTATION
        //

        #region Common properties and methods.

        /// <summary>
        /// Displays the Driver Setup Dialog. 
        /// If the user clicks the OK button to dismiss the dialog, 
        /// any changes made are persisted, 
        /// If the user cancels the dialog, check to see if any of the values have changed
        /// and reread them if necessary.
        /// </summary>
        public void SetupDialog()
        {
            // The dialog returns the backlash value. The profile is written only when it changed,
            // and WriteProfile stores the current limits along with it.
            int tmp = DorrovanMount.SetupFocuserDialog(backlash);
            if (tmp != backlash)
            {
                backlash = tmp;
                WriteProfile();
            }

        }

        public ArrayList SupportedActions
        {
            get
            {
                Log.LogMessageFormat("Focuser", "No Supported Actions");
                return new ArrayList();
            }
        }

        /// <summary>
        /// Invokes the specified device-specific action.
        /// </summary>
        /// <param name="actionName">A well known name agreed by interested parties that represents the action to be carried out.</param>
        /// <param name="actionParameters">List of required parameters or an <see cref="String.Empty">Empty String</see> if none are required</param>
        /// <returns>A string response. The meaning of returned strings is set by the driver author.
        /// <para>Suppose filters in a filter wheel device were known by name rather than number. To open the Red filter of a a filter wheel one could define a <see cref="Action">Action</see> method called <b>SelectFilter</b> which takes as its <i>actionName</i> parameter the string <b>Red</b>. The <i>actionParameters</i> parameter could be an <see cref="String.Empty">Empty String</see> if only the standard filters are used, but if custom filters (Peculiar, MadeUpFilter) were available the <i>actionParameters</i> might be one of these strings. The name of the filter might be a  <see cref="Action">Action</see> option for a filter wheels <see cref="SupportedActions">SupportedActions</see> property.</para></returns>
        /// <exception cref="ASCOM.MethodNotImplementedException"></exception>
        /// <exception cref="ASCOM.ActionNotImplementedException"></exception>
        /// <exception cref="ASCOM.InvalidOperationException">This is raised when read-only access is available and a client application attempts to set a value.</exception>
        /// <exception cref="ASCOM.InvalidValueException"> This exception should be raised if the client supplied an invalid actionName or actionParameter </exception>
        /// <exception cref="ASCOM.ValueNotSetException"></exception>
        /// <exception cref="ASCOM.NotConnectedException"></exception>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        public string Action(string actionName, string actionParameters)
        {
            Log.LogMessageFormat("Focuser", "Action {0}, parameters {1} not implemented", actionName, actionParameters);
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by the Focuser driver");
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
        /// <exception cref="ASCOM.MethodNotImplementedException"></exception>
        /// <exception cref="ASCOM.InvalidOperationException">This is raised when read-only access is available and a client application attempts to set a value.</exception>
        /// <exception cref="ASCOM.InvalidValueException"> this exception is thrown in response to a value that is out of the range of the method or that is otherwise invalid. For example, specifying an invalid guide direction parameter to the <see cref="IFilterWheelV2.PulseGuide">PulseGuide()</see> method.</exception>
        /// <exception cref="ASCOM.ValueNotSetException">Only returned when read access is available and a client attempts to read a value before it has been established by an action of the device.</exception>
        /// <exception cref="ASCOM.NotInConnectedState"> Will be returned when the device requires a connection to function and is not Connected at the time of the call.</exception>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        public void CommandBlind(string command, bool raw)
        {
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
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
        /// <exception cref="ASCOM.MethodNotImplementedException"></exception>
        /// <exception cref="ASCOM.InvalidOperationException">This is raised when read-only access is available and a client application attempts to set a value.</exception>
        /// <exception cref="ASCOM.InvalidValueException"> this exception is thrown in response to a value that is out of the range of the method or that is otherwise invalid. For example, specifying an invalid guide direction parameter to the <see cref="IFilterWheelV2.PulseGuide">PulseGuide()</see> method.</exception>
        /// <exception cref="ASCOM.ValueNotSetException">Only returned when read access is available and a client attempts to read a value before it has been established by an action of the device.</exception>
        /// <exception cref="ASCOM.NotInConnectedState"> Will be returned when the device requires a connection to function and is not Connected at the time of the call.</exception>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        /// <returns>
        /// Returns the interpreted boolean response received from the device.
        /// </returns>
        public bool CommandBool(string command, bool raw)
        {
            throw new ASCOM.MethodNotImplementedException("CommandBool");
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
        /// <exception cref="ASCOM.MethodNotImplementedException"></exception>
        /// <exception cref="ASCOM.InvalidOperationException">This is raised when read-only access is available and a client application attempts to set a value.</exception>
        /// <exception cref="ASCOM.InvalidValueException"> this exception is thrown in response to a value that is out of the range of the method or that is otherwise invalid. For example, specifying an invalid guide direction parameter to the <see cref="IFilterWheelV2.PulseGuide">PulseGuide()</see> method.</exception>
        /// <exception cref="ASCOM.ValueNotSetException">Only returned when read access is available and a client attempts to read a value before it has been established by an action of the device.</exception>
        /// <exception cref="ASCOM.NotInConnectedState"> Will be returned when the device requires a connection to function and is not Connected at the time of the call.</exception>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        /// <returns>
        /// Returns the response received from the device as a string.
        /// </returns>
        public string CommandString(string command, bool raw)
        {
            throw new ASCOM.MethodNotImplementedException("CommandString");
        }

        /// <summary>
        /// Dispose unmanaged resources
        /// </summary>
        public void Dispose()
        {
            DorrovanMount.Dispose();
        }

        /// <summary>
        /// Set True to connect to the device hardware. Set False to disconnect from the device hardware.
        /// You can also read the property to check whether it is connected. This reports the current hardware state.
        /// </summary>
        /// <value><c>true</c> if connected; otherwise, <c>false</c>.</value>
        /// <exception cref="ASCOM.InvalidValueException"><c>true</c>to connect, <c>false</c> to disconnect.</exception>
        /// <exception cref="ASCOM.ValueNotSetException">You attempted to retrieve the connected state but it hasn't been set.</exception>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        /// <returns><c>true</c> if connected to the hardware; otherwise, <c>false</c>.</returns>
        public bool Connected
        {
            get
            {

                // Reports the shared mount connection, not this instance's entry in connections.
                // It can read true for an instance that never set Connected.
                return DorrovanMount.Connected;
            }

            set
            {
                try
                {
                    bool isConnected;
                    // Each driver instance has one entry in the shared connections map, keyed by
                    // its own connectionId. While the entry reads connected, or when disconnecting,
                    // a set only forwards an actual change to the shared mount connection, and
                    // returns before the device check and limit read below.
                    if (DorrovanMount.connections.TryGetValue(this.connectionId, out isConnected) && isConnected || !value)
                    {
                        if (isConnected != value)
                        {
                            DorrovanMount.connections[this.connectionId] = value;
                            // The map entry and the shared mount state are changed together, so
                            // the next set compares against the value just applied.
                            DorrovanMount.Connected = value;
                        }
                        return;
                    }

                    // From here on runs each time this instance connects, so the device check and
                    // limit read happen on every connect.
                    DorrovanMount.connections[connectionId] = value;
                    Log.LogMessageFormat("Focuser", "Connect connection {0} added", connectionId);

                    DorrovanMount.Connected = value;

                    // Checked after connecting because the device query needs a live mount link.
                    if (!DorrovanMount.DeviceExists(focusMotor))
                    {
                        Log.LogMessageFormat("Focuser", "Focuser not found");
                        // Drops the mount connection before throwing, so a failed device check
                        // does not leave the mount connected.
                        DorrovanMount.connections[connectionId] = false;
                        DorrovanMount.Connected = false;
                        throw new DriverException("Focuser not found");
                    }

                    // We must send a get focus data every time we have a connection
                    byte[] fd = DorrovanMount.AuxCommand(focusMotor, MessageId.FOC_GET_HS_POSITIONS, 8);
                    // The device sends each 32-bit limit most significant byte first. The bytes
                    // are reversed because BitConverter reads little-endian on Windows. Bytes 0-3
                    // are the low limit and bytes 4-7 the high limit. For example, 00 00 E6 78
                    // becomes 59000.
                    byte[] convert = new byte[] { fd[3], fd[2], fd[1], fd[0] };
                    int low = BitConverter.ToInt32(convert, 0);
                    convert = new byte[] { fd[7], fd[6], fd[5], fd[4] };
                    int high = BitConverter.ToInt32(convert, 0);

                    // Counts as calibrated only if both limits are positive and more than 1000
                    // steps apart. For example, low 500 and high 1400 is a span of 900, so it is
                    // not calibrated and Move will refuse.
                    isCalibrated = high > 0 && low > 0 && high - low > 1000;
                    // Limits are always taken from the device on connect. The profile is
                    // rewritten only when they differ from the stored values.
                    if (high != maxStep || low != minStep)
                    {
                        maxStep = high;
                        minStep = low;
                        WriteProfile();
                    }
                    Log.LogMessageFormat("Focuser", "low limit {0}, High limit {1}, isCalibrated {2}", low, high, isCalibrated);

                }
                catch (Exception ex)
                {
                    Log.LogMessageFormat("Focuser", "Connected Error {0}", ex);
                    throw;
                }
            }
        }

        /// <summary>
        /// Returns a description of the device, such as manufacturer and model number. Any ASCII characters may be used.
        /// </summary>
        /// <value>The description.</value>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        public string Description
        {
            get
            {
                Log.LogMessageFormat("Focuser", "Description {0}", driverDescription);
                return driverDescription;
            }
        }

        /// <summary>
        /// Descriptive and version information about this ASCOM driver.
        /// </summary>
        /// <value>The driver info.</value>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        public string DriverInfo
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverInfo = "ASCOM driver for Dorrovan focuser. Connected through the Mount and HC. Version: " + String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);

                Log.LogMessageFormat("Focuser", "DriverInfo {0}", driverInfo);
                return driverInfo;
            }
        }

        /// <summary>
        /// A string containing only the major and minor version of the driver.
        /// </summary>
        /// <value>The driver version.</value>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        public string DriverVersion
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverVersion = String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                Log.LogMessageFormat("Focuser", "DriverVersion {0}", driverVersion);
                return driverVersion;
            }
        }

        /// <summary>
        /// The interface version number that this device supports.
        /// </summary>
        /// <value>The interface version.</value>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        public short InterfaceVersion
        {
            get
            {
                Log.LogMessageFormat("Focuser", "InterfaceVersion 3");
                return Convert.ToInt16("3");
            }
        }

        /// <summary>
        /// The short name of the driver, for display purposes.
        /// </summary>
        /// <value>The client name.</value>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        public string Name
        {
            get
            {
                string name = "Dorrovan Focuser";
                Log.LogMessageFormat("Focuser", "Name {0}", name);
                return name;
            }
        }

        #endregion
        #region IFocuser Implementation

        /// <summary>
        /// True if the focuser is capable of absolute position; that is, being commanded to a specific step location.
        /// True
        /// </summary>
        /// <value><c>true</c> if absolute; otherwise, <c>false</c>.</value>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        public bool Absolute
        {
            get { return true; }
        }

        /// <summary>
        /// Immediately stop any focuser motion due to a previous Move method call.
        /// </summary>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        public void Halt()
        {
            Log.LogMessageFormat("Focuser", "Halt");
            // Stops the focuser by sending a single zero byte with the move-focus command. The count
            // tells a move thread waiting on its overshoot leg not to start the final leg.
            Interlocked.Increment(ref haltCount);
            DorrovanMount.AuxCommand(focusMotor, MessageId.MC_MOVE_POS, 1, new byte[] { 0 });
            // Expects no return
        }

        /// <value><c>true</c> if this instance is moving; otherwise, <c>false</c>.</value>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        public bool IsMoving
        {
            get
            {
                // Reads the shared throttled flag, which Move and MoveTask also set directly.
                return isMovingT.Value;
            }
        }

        /// <summary>
        /// True if link to focuser is established. If set False, the driver will close communication with the focuser.
        /// </summary>
        /// <value><c>true</c> if link; otherwise, <c>false</c>.</value>
        /// <exception cref="ASCOM.InvalidValueException"><c>true</c>Set True to establish the link. Set False to terminate the link.</exception>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        public bool Link
        {
            get
            {
                Log.LogMessageFormat("Focuser", "Link {0}", Connected);
                return Connected;
            }
            set
            {
                Log.LogMessageFormat("Focuser", "Link Set {0}", value);
                Connected = value;
            }
        }

        /// <summary>
        /// Maximum increment size allowed by the focuser; i.e. the maximum number of steps allowed in one move operation.
        /// </summary>
        /// <value>The maximum increment.</value>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        public int MaxIncrement
        {
            get
            {
                Log.LogMessageFormat("Focuser", "MaxIncrement {0}", maxStep);
                // Same as maxStep, so one move may cross the whole travel range.
                return maxStep;
            }
        }

        /// <summary>
        /// Maximum step position permitted.
        /// </summary>
        /// <value>The max step.</value>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        public int MaxStep
        {
            get
            {
                Log.LogMessageFormat("Focuser", "MaxStep {0}", maxStep);
                return maxStep;
            }
        }

        /// <summary>
        /// Move Focuser to the given absolute position.
        /// </summary>
        /// <param name="position">The position.</param>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        public void Move(int position)
        {
            Log.LogMessageFormat("Focuser", "Move {0}", position);
            // Refused until Connected has seen a calibrated limit pair on this instance.
            if (!isCalibrated)
            {
                const string message = "Move is not allowed because the focuser is not calibrated";
                Log.LogIssueFormat("Focuser", message);
                throw new ASCOM.InvalidOperationException(message);
            }
            // The target is clamped to 0..maxStep. With maxStep 59000, a request for 70000 goes to
            // 59000 and -5 goes to 0. The overshoot position target - backlash is computed later
            // from this clamped value and kept within the same range.
            int target = Math.Max(Math.Min(position, maxStep), 0);
            // Set before the thread starts, so IsMoving reads true as soon as Move returns, even
            // before the mount reports motion.
            isMovingT.Value = true;
            // The move runs on its own thread so Move returns at once, as asynchronous moves
            // require. IsBackground stops a pending move loop from keeping the process alive at
            // exit.
            int halts = haltCount;
            Thread t = new Thread(() => MoveTask(target, halts)) { IsBackground = true };
            t.Start();
        }

        /// <summary>
        /// Runs on the move thread started by Move. target is already clamped; halts is the Halt
        /// count when Move was called.
        /// </summary>
        private void MoveTask(int target, int halts)
        {
            bool waitBacklash = false;
            // Backlash compensation ends every move travelling in the direction of backlash's
            // sign. If this move heads the other way, the focuser first goes past the target to
            // target - backlash. For example, with backlash 200, moving from 10000 to 9000 gives
            // sign(-1000) ≠ sign(200), so it goes to 8800 first and then up to 9000. Moving to
            // 11000 instead goes straight there. A zero-length move (target equal to Position) has
            // sign 0, so it also takes the overshoot leg. Position is the shared throttled
            // reading, not a fresh query.
            if (backlash != 0 && Math.Sign(target - Position) != Math.Sign(backlash))
            {
                waitBacklash = true;
                // True marks this as the overshoot leg; StartMove uses the flag only for logging.
                StartMove(Math.Max(Math.Min(target - backlash, maxStep), 0), true);
            }
            // Polls once a second until the overshoot leg reports stopped. Only then can the final
            // leg be issued, because the mount takes one goto at a time through this path.
            while (waitBacklash)
            {
                Thread.Sleep(1000);
                // The lock is static, so this check-and-reset is serialised with the same step in
                // any other instance's move thread.
                lock (lockObj)
                {
                    if (!IsMoving)
                    {
                        waitBacklash = false;
                        // A Halt since Move stopped the overshoot leg, so the move ends there.
                        if (halts != haltCount) return;
                        // Sets moving back to true before the final leg, so clients don't see
                        // IsMoving go false in the gap between the two legs and think the move is
                        // finished.
                        isMovingT.Value = true;
                    }
                }
            }
            StartMove(target, false);
        }


        private void StartMove(int position, bool backlashMove)
        {
            // Position goes out as 24 bits, most significant byte first, taken from the
            // little-endian bytes in reverse. For example, 59000 = 0x00E678 is sent as 00 E6 78.
            // Any bits above the low 24 are not sent.
            byte[] b = BitConverter.GetBytes(position);
            byte[] msg = new byte[] { b[2], b[1], b[0] };
            Log.LogMessageFormat("Focuser", "StartMove {0}, {1}, backlashMove {2}", position, BitConverter.ToString(msg), backlashMove);
            byte[] r = DorrovanMount.AuxCommand(focusMotor, MessageId.MC_GOTO_FAST, 1, msg);
            // Expects no return
        }

        /// <summary>
        /// Current focuser position, in steps.
        /// </summary>
        /// <value>The position.</value>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        public int Position
        {

            get
            {
                return positionT.Value;
            }
        }

        /// <summary>
        /// Step size (microns) for the focuser.
        /// </summary>
        /// <value>The size of the step.</value>
        /// <exception cref="ASCOM.PropertyNotImplementedException">The driver does not implement the step size</exception>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        public double StepSize
        {
            get
            {
                Log.LogMessageFormat("Focuser", "StepSize Not implemented");
                throw new ASCOM.PropertyNotImplementedException("StepSize", false);
            }
        }

        /// <value><c>true</c> if [temperature compensation]; otherwise, <c>false</c>.</value>
        /// <exception cref="ASCOM.PropertyNotImplementedException">The driver does not support temperature compensation</exception>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        public bool TempComp
        {
            get
            {
                Log.LogMessageFormat("Focuser", "TempComp {0}", false.ToString());
                return false;
            }
            set
            {
                Log.LogMessageFormat("Focuser", "TempComp Set Not implemented");
                throw new ASCOM.PropertyNotImplementedException("TempComp", false);
            }
        }

        /// <value><c>true</c> if [temperature comp available]; otherwise, <c>false</c>.</value>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        public bool TempCompAvailable
        {
            get
            {
                Log.LogMessageFormat("Focuser", "TempCompAvailable {0}", false);
                return false;
            }
        }

        /// <summary>
        /// Current ambient temperature as measured by the focuser.
        /// Dorrovan focuser does not measure temperature
        /// </summary>
        /// <value>The temperature.</value>
        /// <exception cref="ASCOM.PropertyNotImplementedException">If the focuser does not have a thermometer.</exception>
        /// <exception cref="ASCOM.DriverException">Must throw an exception if the call was not succesful. It should contain a descriptive error message in the ErrorMessage property of the exception that indicates what went wrong.</exception>
        /// <exception cref="ASCOM.DriverGeneralException"></exception>
        public double Temperature
        {
            get
            {
                Log.LogMessageFormat("Focuser", "Temperature Not implemented");
                throw new ASCOM.PropertyNotImplementedException("Temperature", false);

            }
        }

        internal void ReadProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Focuser";
                // Convert.ToInt32 throws FormatException if a stored value is not an integer, and
                // this propagates out of the constructor.
                maxStep = Convert.ToInt32(driverProfile.GetValue(driverID, "MaxStep", string.Empty, "50000"));
                minStep = Convert.ToInt32(driverProfile.GetValue(driverID, "MinStep", string.Empty, "0"));
                backlash = Convert.ToInt32(driverProfile.GetValue(driverID, "Backlash", string.Empty, "0"));
            }
        }

        internal void WriteProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Focuser";
                // Values are written with plain ToString and read back with Convert.ToInt32.
                // Integers round-trip the same way in any culture.
                driverProfile.WriteValue(driverID, "MaxStep", maxStep.ToString());
                driverProfile.WriteValue(driverID, "Backlash", backlash.ToString());
                driverProfile.WriteValue(driverID, "MinStep", minStep.ToString());
            }
        }

        #endregion

        /// <summary>
        /// Static, shared by all instances, matching the static throttled values it guards.
        /// </summary>
        private static readonly object lockObj = new object();

        /// <summary>
        /// Counts Halt calls in every instance, as one focuser serves them all.
        /// </summary>
        private static int haltCount;

        /// <summary>
        /// Static, so every Focuser instance shares one moving flag and one query. updateInterval
        /// is passed as the throttle interval.
        /// </summary>
        private static ThrottledValue<bool> isMovingT =
            new ThrottledValue<bool>("IsMoving", updateInterval, () =>
            {
            // MC_GET_FOCUS_MOVING: Returns 0xFF once the move has finished
            byte[] r = DorrovanMount.AuxCommand(focusMotor, MessageId.MC_SLEW_DONE, 1);
                // Any reply other than 0xFF is reported as moving.
                bool value = (r[0] != 0xFF);
                Log.LogMessageFormat("Focuser", "IsMoving Get {0}", value);
                return value;
            });

        /// <summary>
        /// Static and shared like isMovingT, so Position reads the same value in every instance.
        /// </summary>
        private static ThrottledValue<int> positionT =
            new ThrottledValue<int>("FocusPosition", updateInterval, () =>
            {
            //GET_FOCUSER_POSITION
            byte[] r = DorrovanMount.AuxCommand(focusMotor, MessageId.MC_GET_POSITION, 3);
                // Reverses the 3 position bytes and pads the top byte with zero. The result
                // therefore lies in 0..16777215 and is never negative. For example, 00 E6 78 reads
                // as 59000.
                byte[] convert = new byte[] { r[2], r[1], r[0], 0 };
                int value = BitConverter.ToInt32(convert, 0);
                Log.LogMessageFormat("Focuser", "Position {0}, {1}", value, BitConverter.ToString(convert));

                return value;
            });
    }
}
