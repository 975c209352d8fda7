using System;
using System.Runtime.InteropServices;
using System.Collections;
using System.Text;

using ASCOM;
using ASCOM.DeviceInterface;

namespace ASCOM.NiteCrawler
{
    /// <summary>
    /// ASCOM Rotator driver for NiteCrawlerDotNet
    /// </summary>
    /// <remarks>
    /// Notes for maintainer
    /// 
    /// The NiteCrawler is a rotator and focuser combination, the ASCOM API is implemented as two separate objects.
    /// The objects are called Rotator and Focuser.  The parts of this object that relate to Rotation are in
    /// Rotator.cs.
    /// 
    /// Both objects share a single hardware device, obtained through SharedResources.
    /// All 'real' communication is done in NiteCrawlerHardware.
    /// 
    /// The hardware device is initialised at Rotator construction time, mostly because the availability of Connected
    /// is required in DriverInfo, and that can be executed before Connected is set to true.
    /// </remarks>
    [ServedClassName("NiteCrawler Rotator")]
    [ProgId("ASCOM.NiteCrawler.Rotator")]
    [Guid("7bb1bb00-247a-4017-a570-7bc8182ba584")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Rotator :  ReferenceCountedObjectBase, IRotatorV3
    {
        /// <summary>
        /// Static, so every Rotator instance shares it; each constructor overwrites it with the
        /// same ProgId, because the type is fixed.
        /// </summary>
        internal static string driverID;
        private static string driverDescription;

        /// <summary>
        /// The hardware Id shared with the Focuser, which is represented by a separate object
        /// Never changes for the life of the driver
        /// </summary>
        private readonly string hardwareId;

        /// <summary>
        /// This is a hardware device that has both Rotator and Focuser radios selectable,
        /// and names each independently.
        /// </summary>
        private readonly NiteCrawlerHardware niteCrawler;

        /// <summary>
        /// For comparing doubles
        /// </summary>
        private const double epsilon = 0.0001;

        /// <summary>
        /// Initializes a new instance of the <see cref="ASCOM.NiteCrawler.Rotator"/> class.
        /// Must be public for COM registration.
        /// Set everything up
        /// </summary>
        public Rotator()
        {
            // Set per construction. DriverInfo and Description can be read before Connected, so
            // these values must exist once the object is built.
            driverID = Marshal.GenerateProgIdForType(this.GetType());
            Attribute attr = Attribute.GetCustomAttribute(this.GetType(), typeof(ServedClassNameAttribute));
            // The description comes from the ServedClassName attribute on this class. If that
            // attribute were removed, attr would be null and this line would throw.
            driverDescription = ((ServedClassNameAttribute)attr).DisplayName;

            // The driverID is in the form ASCOM.NiteCrawler.Rotator, the middle part is the Device ID
            // which is shared with the Focuser object also
            hardwareId = driverID.Split(new char[] { '.' })[1];

            // SharedResources uses a Singleton pattern to access the NiteCrawler, this is necessary because the
            // Rotator and Focuser both access the same device.
            // The initial call to SharedResources will create the single NiteCrawler object that will be used by
            // both the Rotator and Focuser objects
            niteCrawler = SharedResources.Create(hardwareId);
            // Init runs at construction rather than in Connected, so DriverInfo can query
            // IsConnected before any connect call.
            niteCrawler.Init();

            Log.Message("Rotator", "Initialised, hardwareId {0}", hardwareId);
        }

        //
        // PUBLIC COM INTERFACE IRotatorV3 IMPLEMENTATION
        //

        /// <summary>
        /// Displays the Setup Dialog form.
        /// If the user clicks the OK button to dismiss the form, then
        /// the new settings are saved, otherwise the old values are reloaded.
        /// THIS IS THE ONLY PLACE WHERE SHOWING USER INTERFACE IS ALLOWED!
        /// </summary>
        public void SetupDialog()
        {
            niteCrawler.SetupDialog();
        }

        /// <summary>Returns the list of custom action names supported by this driver.</summary>
        /// <value>An ArrayList of strings (SafeArray collection) containing the names of supported actions.</value>
        public ArrayList SupportedActions
        {
            get {
                Log.Message("SupportedActions Get", "Returning empty arraylist");
                // A new empty list on every call, so no custom actions are advertised.
                return new ArrayList();
            }
        }

        /// <summary>Invokes the specified device-specific custom action.</summary>
        /// <param name="ActionName">A well known name agreed by interested parties that represents the action to be carried out.</param>
        /// <param name="ActionParameters">List of required parameters or an <see cref="String.Empty">Empty String</see> if none are required.</param>
        /// <returns>A string response. The meaning of returned strings is set by the driver author.
        /// <para>Suppose filter wheels start to appear with automatic wheel changers; new actions could 
        /// be <c>QueryWheels</c> and <c>SelectWheel</c>. The former returning a formatted list of wheel names and the
        /// second taking a wheel name and making the change, returning appropriate values 
        /// to indicate success or failure.</para>
        /// </returns>
        public string Action(string actionName, string actionParameters)
        {
            Log.Message("", "Action {0}, parameters {1} not implemented", actionName, actionParameters);
            // Every action name is rejected, consistent with SupportedActions being empty.
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        /// <summary>Transmits an arbitrary string to the device and does not wait for a response.
        /// Optionally, protocol framing characters may be added to the string before transmission.</summary>
        /// <param name="Command">The literal command string to be transmitted.</param>
        /// <param name="Raw">
        /// if set to <c>true</c> the string is transmitted 'as-is'.
        /// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
        /// </param>
        /// <exception cref="MethodNotImplementedException">If this method is not implemented</exception>
        public void CommandBlind(string command, bool raw)
        {
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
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
        /// Returns the response from the device.
        /// </returns>
        /// <exception cref="MethodNotImplementedException">If this method is not implemented</exception>
        public bool CommandBool(string command, bool raw)
        {
            throw new ASCOM.MethodNotImplementedException("CommandBool");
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
        /// Returns the response from the device.
        /// </returns>
        /// <exception cref="MethodNotImplementedException">If this method is not implemented</exception>
        public string CommandString(string command, bool raw)
        {
            throw new ASCOM.MethodNotImplementedException("CommandString");
        }

        /// <summary>Releases this object's use of the shared hardware device.</summary>
        public void Dispose()
        {
            // Release goes through SharedResources by hardwareId, because the Focuser object holds
            // the same hardware device.
            SharedResources.Disconnect(hardwareId);
        }

        /// <summary>Returns <c>true</c> or <c>false</c> depending on whether this object is currently connected to the hardware or not.</summary>
        /// <value><c>true</c> if connected; otherwise, <c>false</c>.</value>
        public bool Connected
        {
            // Reports the shared hardware connection state. No Rotator-specific flag is consulted.
            get {
                Log.Message("Rotator", "Get Connected {0}", IsConnected);
                return IsConnected;
            }
            set {
                try {
                    Log.Message("Rotator", "Set Connected {0}", value);
                    // The Rotator identifies itself to the shared hardware, which is also
                    // connected from the Focuser side.
                    niteCrawler.SetConnected(NiteCrawlerHardware.Device.Rotator, value);

                    if (value) {
                        // Limits are logged only on connect, when the hardware values are
                        // available. Turns times 360 gives degrees, e.g. maxTurns 0.5 logs 180.
                        Log.Message("Rotator", "Max rotate {0}, {1}",
                            niteCrawler.maxTurns * 360, niteCrawler.maxTurns);
                        Log.Message("Rotator", "Min rotate {0}, {1}",
                            niteCrawler.minTurns * 360, niteCrawler.minTurns);
                        Log.Message("Rotator", "Steps per Turn {0}", (int)niteCrawler.rotatorStepsPerTurn);
                        Log.Message("Rotator", "Reversed {0}", niteCrawler.Reverse);
                    }
                }
                catch (System.Exception ex) {
                    // Log and rethrow with a bare throw, so the client still sees the original
                    // exception and stack trace.
                    Log.Issue("Rotator", "set Connected {0}, error {1}", value, ex);
                    throw;
                }
            }
        }

        /// <summary>Returns a description of the device, such as manufacturer and modelnumber. Any ASCII characters may be used.</summary>
        /// <value>The description.</value>
        public string Description
        { 
            get {
                Log.Message("Description", "Get {0}", driverDescription);
                return driverDescription;
            }
        }

        /// <summary>Descriptive and version information about this ASCOM driver.</summary>
        public string DriverInfo
        {
            get {
                System.Text.StringBuilder driverInfo = new System.Text.StringBuilder("ASCOM NiteCrawler Rotator");

                // ToString(3) gives major.minor.build here, while DriverVersion reports only
                // major.minor.
                driverInfo.AppendFormat("\r\nversion: {0}", NiteCrawlerHardware.driverVersion.ToString(3));
                // Hardware details are appended only while connected. Before that, only the name
                // and version are returned.
                if (niteCrawler.IsConnected) {
                    driverInfo.AppendFormat("\r\nType {0}", niteCrawler.focuserType);
                    driverInfo.AppendFormat("\r\nFirmware version {0}", niteCrawler.firmwareVersion);
                    driverInfo.AppendFormat("\r\nSerial Number {0}", niteCrawler.serialNumber);
                    driverInfo.AppendFormat("\r\nUser ID {0}", niteCrawler.userText);
                }

                Log.Message("DriverInfo", "Get {0}", driverInfo);
                return driverInfo.ToString();
            }
        }

        /// <summary>A string containing only the major and minor version of the driver.</summary>
        public string DriverVersion
        {
            get {
                string version = NiteCrawlerHardware.driverVersion.ToString(2);
                Log.Message("DriverVersion", "Get {0}", version);
                return version;
            }
        }

        /// <summary>The interface version number that this device supports.</summary>
        public short InterfaceVersion
        {
            get {
                Log.Message("InterfaceVersion", "Get 3");
                // Always 3, matching the IRotatorV3 interface this class implements.
                return Convert.ToInt16("3");
            }
        }

        /// <summary>The short name of the driver, for display purposes</summary>
        public string Name
        {
            get {
                string shortName = "NiteCrawler Rotator";
                Log.Message("Name", "Get {0}", shortName);
                return shortName;
            }
        }

        #region IRotator Implementation

        /// <summary>
        /// True if the Rotator supports the Reverse method and the <see cref="Reverse" /> property.
        /// </summary>
        /// <returns>bool</returns>
        public bool CanReverse
        {
            get {
                Log.Message("CanReverse", "Get true");
                return true;
            }
        }

        /// <summary>
        /// Immediately stops a device's motion when the ASCOM device supports asynchronous motion(<see cref="ASCOM.DeviceInterface.IRotatorV3.IsMoving" />returns True), otherwise it throws an exception. In the case of rotators that support asynchronous movement, the maximum time from receiving the command to the rotator halting is a few milliseconds, however some rotators may not accept <see cref="ASCOM.DeviceInterface.IRotatorV3.Halt" />
        ///  while a device is moving (they will throw an exception).  Therefore, it may be necessary to loop in the client for a short period of time repeatedly calling Halt until the Rotator actually stops.
        /// </summary>
        /// <exception cref="NotConnectedException">not connected</exception>
        public void Halt()
        {
            // Throws NotConnectedException before any command reaches the hardware.
            CheckConnected("Halt");

            Log.Message("Halt", "start");
            niteCrawler.HaltMotor(NiteCrawlerHardware.Device.Rotator);
        }

        /// <summary>
        /// The Rotator supports the Move(Single), MoveAbsolute(Single) and MoveMechanical(Single)
        /// methods asynchronously and this property indicates the status of the rotator (True = moving, False = not moving).
        /// See further notes under method Move(Single).
        /// </summary>
        public bool IsMoving
        {
            get {
                CheckConnected("IsMoving");
                bool moving = niteCrawler.IsMoving(NiteCrawlerHardware.Device.Rotator);
                Log.Message("IsMoving", "Get {0}", moving);
                return moving;
            }
        }
        /// <summary>
        /// Move the rotator relative to its current sky position.
        /// Add the amount specified by the Position parameter to the current sky position.
        /// This method returns as soon as the rotation has been started. The duration of the
        /// move and whether or not it was successful can be monitored by the Rotator's IsMoving
        /// property. Position can be any value from -360 up to, but not including, +360.
        /// Positive values result in clockwise rotation in the device's default orientation
        /// (rotation direction can be changed with the Reverse property).
        /// </summary>
        /// <param name="offset">Relative position to move in degrees.</param>
        public void Move(System.Single offset)
        {
            // Accepts -360 inclusive up to 360 exclusive. The check comes before the connection
            // check in HardwarePosition, so a bad offset fails even when disconnected.
            if (offset < -360 || offset >= 360) {
                throw new ASCOM.InvalidValueException("Move", offset.ToString(), "-360 to 360.0");
            }

            // Holds degrees despite the name. It is a relative move from the mechanical angle, so
            // the sync offset cancels out and is not applied. Example: 350 + 20 = 370, wrapped to
            // 10.
            float step = HardwarePosition("Move");
            step += offset;
            step = RangeAngle(step, 0, 360);
            Log.Message("Move", "Change {0}, new position {1}", offset, step);
            MoveHardware(step, "Move");
        }

        /// <summary>
        /// Move the rotator to an Absolute sky position.
        /// By calculating and then automatically adding the required offset, rotate the rotator to 
        /// the physical position that results in the PA property matching the Position
        /// parameter. This method returns as soon as the rotation has been started. The
        /// duration of the move and whether or not it was successful can be monitored by the
        /// Rotator’s IsMoving property. Position can be any value from 0.0 up to, but not including, 360.0,
        /// although the rotator might not be able to rotate all the way around in both
        /// directions. An InvalidValueException is thrown if
        /// asked to move to a sky position it is unable to reach.
        /// </summary>
        /// <param name="target">Absolute postion in degrees (0 - 360).</param>
        public void MoveAbsolute(System.Single target)
        {
            CheckAngle(target, "MoveAbsolute");

            // Converts sky angle to mechanical by removing the sync offset. Example: target 10,
            // SyncOffset 30 gives -20, wrapped to 340.
            float angle = RangeAngle(target - niteCrawler.SyncOffset, 0, 360);
            Log.Message("MoveAbsolute", "Set {0}, targetTurns {1}", target, angle);
            MoveHardware(angle, "MoveAbsolute");
        }

        /// <summary>
        /// Current instantaneous Position angle (PA) of the rotator, in degrees. The Position
        /// angle is the angle between a reference point on the device, the center of
        /// rotation and the zenith measured in the direction of Mechanical rotation.
        /// This value is corrected by the SyncOffset
        /// given in the <see cref="ASCOM.NiteCrawler.Rotator.Sync" /> method. Value will always be in the range 0.0 to 360.0.
        /// Hardware may rotate in both directions beyond this range (see
        /// <see cref="ASCOM.NiteCrawler.Rotator.MechanicalPosition" /> property)
        /// </summary>
        public System.Single Position
        {
            get {
                // The sum can be negative or at least 360, since SyncOffset is not range-limited.
                // The logged value is before wrapping; the returned value is wrapped.
                float step = HardwarePosition("Position") + niteCrawler.SyncOffset;
                Log.Message("Position", "Get {0}", step);
                return RangeAngle(step, 0, 360);
            }
        }

        /// <summary>
        /// If True, the Rotator is rotating in the opposite direction to that specified in the manufacturer’s
        /// documentation (not necessarily opposite to the Rotator’s default rotation direction).
        /// Such a Rotator will respond to positive values for rotation angle by rotating in a direction which results in
        /// an apparent counter clockwise rotation
        /// </summary>
        public bool Reverse
        {
            get
            {
                Log.Message("Reverse", "Get {0}", niteCrawler.Reverse);
                return niteCrawler.Reverse;
            }
            set
            {
                // Flipping Reverse mirrors the angles read back without moving the rotator.
                // Example: 250 steps of 1000 per turn reads 90, and after reversing reads 270.
                Log.Message("Reverse", "Set {0}, current {1}", value, niteCrawler.Reverse);

                // Note that niteCrawler.Reverse affects reading Target and Position (which would next change)
                niteCrawler.Reverse = value;
            }
        }

        /// <summary>
        /// The minimum significant movement of the Rotator in degrees. This value represents the smallest value
        /// that can be passed to the <see cref="ASCOM.NiteCrawler.Rotator.Move" /> method. This can never
        /// be zero because this would result in no movement at all.
        /// </summary>
        public System.Single StepSize
        {
            get
            {
                CheckConnected("StepSize");

                // Degrees per step. Example: 1000 steps per turn gives 0.36.
                double stepSize = 360.0 / (int)niteCrawler.rotatorStepsPerTurn;
                Log.Message("StepSize", "Get {0}", stepSize);
                return (Single)stepSize;
            }
        }

        /// <summary>
        /// Destination sky position(°). The value returned is the target position of the last
        /// synchronous or asynchronous move of the Rotator( i.e.following the
        /// invocation of an Move method, either synchronous or asynchronous), or
        /// the last synchronous or asynchronous MoveAbsolute. 
        /// </summary>
        /// <exception cref="NotConnectedException">not connected</exception>
        public System.Single TargetPosition
        {
            get
            {
                CheckConnected("TargetPosition");

                // The target is converted exactly like the current position, including the Reverse
                // sign, then the sync offset is added and the result wrapped.
                int steps = niteCrawler.Target(NiteCrawlerHardware.Device.Rotator);
                double degrees = StepsToDegrees(steps);
                Log.Message("TargetPosition", "Get {0}, steps {1}", degrees, steps);

                return RangeAngle((float)(degrees + niteCrawler.SyncOffset), 0, 360);
            }
        }

        /// <summary>
        /// Current instantaneous Mechanical position angle (MP) of the rotator, in degrees.
        /// This is the Rotator’s mechanical angle measured according to its own internal scale.
        /// This value is not affected by the Sync method. Value will always be in the range 0.0 to 360.0.
        /// Hardware may rotate in both directions beyond this range.
        /// </summary>
        public System.Single MechanicalPosition { get { return HardwarePosition("MechanicalPosition"); } }

        /// <summary>
        /// Synchronises the Rotator to the Position angle sky position (i.e. the
        /// sky position angle of the sensor. This does not cause the Rotator to move.
        /// <para>This method sets the sync offset so that the current sky position angle
        /// is the value passed to this method.</para>
        /// </summary>
        /// <param name="position">Sky position(°).</param>
        public void Sync(System.Single position)
        {
            // Sky position is made up of actual position (steps) and sync offset.  We change the
            // offset here, which will affect current position, and target position also.
            niteCrawler.SyncOffset = position - HardwarePosition("Sync");
        }

        /// <summary>
        /// Causes the rotator to move to the mechanical position angle given
        /// by the Position parameter. This method returns as soon as the
        /// rotation has been started. The duration of the move and whether
        /// or not it was successful can be monitored by the Rotator’s IsMoving
        /// property. Position can be any value from 0.0 up to, but not including, 360.0.
        /// This differs from MoveAbsolute in that the sync offset is
        /// not applied
        /// </summary>
        /// <param name="position">Absolute position in degrees.</param>
        public void MoveMechanical(System.Single position)
        {
            // Mechanical angle passed straight through, without the sync offset. MoveHardware
            // checks connection, range and travel limits.
            MoveHardware(position, "MoveMechanical");
        }

        /// <summary>
        /// Actual Position is always current, as retrieved from hardware
        /// </summary>
        /// <param name="identifier"></param>
        /// <returns></returns>
        private float HardwarePosition(String identifier)
        {
            // Every caller (Position, MechanicalPosition, Sync, Move) therefore requires a
            // connection. The value is always 0 to below 360, whatever the turn count.
            CheckConnected(identifier);
            int steps = niteCrawler.Position(NiteCrawlerHardware.Device.Rotator);
            float step = (float)StepsToDegrees(steps);
            Log.Message(identifier, "Get {0}, steps {1}", step, steps);
            return step;
        }

         /// <summary>
        /// Move to angle
        /// </summary>
        /// <param name="target"></param>
        /// <param name="identifier"></param>
        private void MoveHardware(float target, String identifier) 
        {
            // Connection is checked before the angle, so a disconnected call reports NotConnected
            // first.
            CheckConnected(identifier);
 
            CheckAngle(target, identifier);
            // Travel limits in degrees. A negative minimum is shifted onto the 0–360 scale.
            // Example: maxTurns 0.25 and minTurns -0.25 give 90 and 270, so targets strictly
            // between 90 and 270 are rejected, with epsilon as tolerance at each edge.
            double maxValue = niteCrawler.maxTurns * 360, minValue = niteCrawler.minTurns * 360;
            if (minValue < 0) minValue += 360;

            if (target > maxValue + epsilon && target < minValue - epsilon)
            {
                string range = String.Format("{0} to 0/360 to {1}", maxValue, minValue);
                Log.Message(identifier, "Target {0} is out of range {1}", target, range);
                throw new InvalidValueException(identifier, target.ToString(), range);
            }

            // This is currentposition in turns
            double currentTurns = (double)niteCrawler.Position(NiteCrawlerHardware.Device.Rotator) / (int)niteCrawler.rotatorStepsPerTurn;

            // NiteCrawler.Reverse affects Position, so position needs to be un-reversed to be calculate target
            if (niteCrawler.Reverse) {
                // Puts currentTurns in the same sign convention as the angles produced by
                // StepsToDegrees, so target and current can be compared.
                currentTurns = -currentTurns;
            }

            // The angle is turned into a fraction of a turn. Example: 270 becomes 0.75.
            double targetTurns = TargetTurns(target / 360.0, currentTurns);
            // The cast truncates toward zero. Example: 0.12345 turns at 1000 steps per turn gives
            // 123 steps, and -0.4 turns gives -400.
            int targetSteps = (int)(targetTurns * (int)niteCrawler.rotatorStepsPerTurn);

            // Inversion for reverse orientation
            if (niteCrawler.Reverse) {
                // Restores the hardware sign convention, undoing the negation applied to
                // currentTurns.
                targetSteps = -targetSteps;
            }

            Log.Message(identifier, "Set {0}, targetTurns {1}, steps {2}", target, targetTurns, targetSteps);
            // targetSteps is an absolute step count, built from the whole turns of the current
            // position, not a relative delta.
            niteCrawler.Move(NiteCrawlerHardware.Device.Rotator, targetSteps);
        }

        /// <summary>
        /// Convenience method to test connectedness
        /// </summary>
        private bool IsConnected
        {
            get
            {
                // False rather than throwing if the hardware object was never assigned.
                return niteCrawler != null && niteCrawler.IsConnected;
            }
        }

        /// <summary>
        /// Convenience method to test and throw if not connected
        /// </summary>
        private void CheckConnected(string message)
        {
            if (!IsConnected) {
                throw new ASCOM.NotConnectedException(message);
            }
        }

        /// <summary>
        /// Convert a value in steps to a value in degrees within the full circle,
        /// 0 to 360
        /// </summary>
        /// <param name="steps"></param>
        /// <returns></returns>
        private double StepsToDegrees(int steps)
        {
            // The same sign flip is used for Position and Target, so both read in the reversed
            // convention together.
            if (niteCrawler.Reverse) {
                steps = -steps;
            }    

            // Lose the sign
            double degrees = (double)steps / (int)niteCrawler.rotatorStepsPerTurn;
            // Keeps only the fraction of a turn, so negative steps wrap forward. Example: -250 of
            // 1000 steps gives -0.25, floor -1, fraction 0.75, which is 270 degrees.
            degrees -= System.Math.Floor(degrees);
            return degrees * 360;
        }

        /// <summary>
        /// Calculate the actual number of turns required to reach the target
        /// relative to the current position.
        /// None of the parameters are associated with NiteCrawler Reverse convention,
        /// since that only affects read and write to the focuser
        /// </summary>
        /// <param name="targetTurns"></param>
        /// <param name="currentTurns"></param>
        /// <returns></returns>
        private double TargetTurns(double targetTurns, double currentTurns)
        {
            // Minimum turn value to reach target
            double turns = targetTurns + System.Math.Floor(currentTurns);

            // Delta moving clockwise will be -ve, but we prefer +ve
            double delta = turns - currentTurns;
            // At this point turns is the target within the current whole turn. Example: current
            // 0.1, target 0.9 gives turns 0.9 and delta 0.8. Since delta is above 0.5, turns
            // becomes -0.1, a move of 0.2 turn instead of 0.8.
            Log.Message("TargetTurns", "target {0}, current {1}, newTarget {2}, delta {3}",
                targetTurns, currentTurns, turns, delta);

            // Correct minimum to the most cost efficient direction
            if (delta > 0.5) turns--;

            // excess of epsilon is a precaution against rounding to steps
            if (turns > niteCrawler.maxTurns + epsilon) turns--;
            // Travel limits win over the short way: one full turn is removed or added to stay
            // inside minTurns..maxTurns. Example: maxTurns 0.5, current 0.3, target 0.6. Turns 0.6
            // is over the limit, so the result is -0.4.
            if (turns < niteCrawler.minTurns - epsilon) turns++;

            // The result is in turns, possibly negative or above one, and is relative to the same
            // zero as currentTurns.
            return turns;
        }

        /// <summary>
        /// Throw if out of range
        /// </summary>
        /// <param name="angle"></param>
        private static void CheckAngle(float angle, string identifier)
        {
            // 0 is allowed, 360 is not. The log entry is labelled MoveAbsolute whatever the
            // caller.
            if (angle < 0 || angle >= 360) {
                Log.Message("MoveAbsolute", "angle {0} is out of range 0 to 360.0", angle);
                throw new InvalidValueException(identifier, angle.ToString(), "0 <= angle < 360");
            }
        }

        /// <summary>
        /// Bring angle into the range min to max
        /// </summary>
        /// <param name="angle"></param>
        /// <returns></returns>
        private static float RangeAngle(float angle, float min, float max)
        {
            while (angle >= max) angle -= 360;
            while (angle < min) angle += 360;

            // Each loop step shifts by exactly 360, so this assumes max - min is 360. Examples:
            // 370 becomes 10, -20 becomes 340. Large values loop once per turn.
            return angle;
        }

        #endregion
    }
}
