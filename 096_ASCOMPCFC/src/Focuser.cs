/*
 * Drives a USB HID focus controller as an ASCOM IFocuserV3 focuser. The settings live in static
 * fields shared by every instance and by the setup dialog: ReadProfile fills them from the Profile
 * at construction and on a cancelled setup, and WriteProfile stores them after OK. Connecting
 * opens the first HID device that matches the chosen variant and sends it speed, PWM and LED. Move
 * turns a request into an 'O' or 'I' report and marks a move as running. IsMoving, Position and
 * Halt then poll with 'Q' through UpdatePosition, which for an absolute focuser moves the counted
 * position along with the controller.
 */
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using HidLibrary;
using System;
using System.Collections;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.PCFC
{
    /// <summary>
    /// The focuser driver whose setup dialog SetupDialogForm is: a DC motor focus controller on USB (PCFC or PCFC2,
    /// the dialog's "Interface Hardware"), each variant with its own settings under a Profile sub-key named after it.
    /// The controller takes 8-byte reports [0, command, value...]: 'F' PWM frequency code (1 = 1x, 2 = 4x, 3 = 16x),
    /// 'S' motor speed 1-255, 'L' LED 0/1, 'O' / 'I' run out / in for a 32-bit count of steps (high byte first),
    /// 'H' stop; 'Q' is answered [0, 'Q', running 0/1, steps of the last run not yet run (32-bit)]. The controller
    /// knows no position: an absolute focuser counts it here, from the Position set in the dialog, and keeps it at
    /// disconnect.
    /// </summary>
    [Guid("5a4c7d1e-3b92-4f60-9e8a-0c1d2b3e4f96")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Focuser : IFocuserV3
    {
        /// <summary>
        /// Key of every Profile entry and of the ASCOM registration.
        /// </summary>
        internal static string driverID = "ASCOM.PCFC.Focuser";
        private static string driverDescription = "PCFC Focuser";

        // USB ids of the two controller variants
        internal const int vendorId = 0x1209;
        /// <summary>
        /// Connected picks productId2 when interfaceType is "PCFC2" and productId for any other
        /// value.
        /// </summary>
        internal const int productId = 0x0001;
        internal const int productId2 = 0x0002;
        /// <summary>
        /// Every report that Report builds has this length, with byte 0 left at 0.
        /// </summary>
        private const int reportLength = 8;

        internal static string interfaceTypeProfileName = "Interface Type";
        internal static string interfaceTypeDefault = "PCFC";
        internal static string interfaceType2 = "PCFC2";
        internal static string traceStateProfileName = "Trace Level";
        internal static string traceStateDefault = "false";
        internal static string pwmFreqProfileName = "PWM Frequency";
        /// <summary>
        /// The value is sent as the byte of the 'F' report; 3 is the 16x code.
        /// </summary>
        internal static string pwmFreqDefault = "3";
        internal static string ledEnabledProfileName = "LED Enabled";
        internal static string ledEnabledDefault = "true";
        internal static string reversedProfileName = "Reversed";
        internal static string reversedDefault = "false";
        internal static string relativeProfileName = "Relative";
        /// <summary>
        /// Relative by default, so Absolute is false and Position throws until setup turns this
        /// off.
        /// </summary>
        internal static string relativeDefault = "true";
        internal static string speedProfileName = "Motor Speed";
        internal static string speedDefault = "255";
        internal static string maxStepProfileName = "Max Step";
        internal static string maxStepDefault = "100000";
        internal static string maxIncrementProfileName = "Max Increment";
        internal static string maxIncrementDefault = "100000";
        internal static string positionProfileName = "Position";
        internal static string positionDefault = "50000";
        internal static string stepSizeEnabledProfileName = "Step Size Enabled";
        internal static string stepSizeEnabledDefault = "false";
        internal static string stepSizeProfileName = "Step Size";
        internal static string stepSizeDefault = "10";

        // The settings, as the setup dialog edits them
        internal static string interfaceType = interfaceTypeDefault;
        /// <summary>
        /// Shared by all instances and the dialog; ReadProfile overwrites every one of them.
        /// </summary>
        internal static bool traceState;
        internal static int pwmFreq;
        internal static bool ledEnabled;
        internal static bool reversed;
        internal static bool relative;
        internal static int speed;
        internal static int maxStepProfile;
        internal static int maxIncrementProfile;
        /// <summary>
        /// In absolute mode this is also the live position: UpdatePosition changes it while a move
        /// runs, and disconnect stores it.
        /// </summary>
        internal static int positionProfile;
        internal static bool stepSizeEnabled;
        internal static double stepSizeProfile;

        internal TraceLogger tl;
        /// <summary>
        /// Null means not connected; IsConnected tests only this.
        /// </summary>
        private HidDevice device;
        /// <summary>
        /// Holds a 'Q' write and its read together so that no other report gets between them.
        /// </summary>
        private readonly object reportLock = new object();
        // A move sent and not yet seen finished: where it ends and its direction (+1 out, -1 in)
        private bool moving;
        private int moveTarget, moveDirection;

        public Focuser()
        {
            // Runs before the logger is made, because tl.Enabled needs the traceState it reads.
            ReadProfile();
            tl = new TraceLogger("", "PCFC");
            tl.Enabled = traceState;
            tl.LogMessage("Focuser", "Interface " + interfaceType);
        }

        #region ASCOM Registration

        private static void RegUnregASCOM(bool bRegister)
        {
            using (var P = new Profile())
            {
                P.DeviceType = "Focuser";
                if (bRegister)
                    P.Register(driverID, driverDescription);
                else
                    P.Unregister(driverID);
            }
        }

        /// <summary>
        /// Called at COM registration to add the driver to the ASCOM Profile as well.
        /// </summary>
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            RegUnregASCOM(true);
        }

        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            RegUnregASCOM(false);
        }

        #endregion

        #region Common properties and methods

        public void SetupDialog()
        {
            using (SetupDialogForm F = new SetupDialogForm())
            {
                if (F.ShowDialog() == DialogResult.OK)
                {
                    // The dialog has already changed the static fields, so this stores what it
                    // left in them.
                    WriteProfile();
                    tl.Enabled = traceState;
                    // Sends the new speed, PWM and LED at once, with no need to reconnect.
                    if (IsConnected)
                        SendSettings();
                }
                else
                {
                    // drop what the dialog changed; a connected focuser keeps the position it counted
                    int position = positionProfile;
                    // Rereads interfaceType too, so a cancelled change of variant is also undone.
                    ReadProfile();
                    if (IsConnected)
                        positionProfile = position;
                }
            }
        }

        public ArrayList SupportedActions => new ArrayList();

        public string Action(string actionName, string actionParameters)
        {
            throw new ActionNotImplementedException(actionName);
        }

        public void CommandBlind(string command, bool raw = false)
        {
            throw new MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw = false)
        {
            throw new MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw = false)
        {
            throw new MethodNotImplementedException("CommandString");
        }

        public void Dispose()
        {
            // Disconnecting first halts a running move and stores an absolute position before the
            // log closes.
            Connected = false;
            tl.Enabled = false;
            tl.Dispose();
        }

        public bool Connected
        {
            get { return IsConnected; }
            set
            {
                tl.LogMessage("Connected Set", value.ToString());
                // Setting the current state again does nothing, so a second connect does not
                // reopen the device.
                if (value == IsConnected)
                    return;
                if (value)
                {
                    // Takes the first device with the variant's vendor and product ids;
                    // FirstOrDefault gives null when none is attached.
                    HidDevice found = HidDevices.Enumerate(vendorId, interfaceType == interfaceType2 ? productId2 : productId).FirstOrDefault();
                    if (found == null)
                        throw new NotConnectedException("No " + interfaceType + " controller is attached");
                    found.Open();
                    // Set only after Open, so IsConnected turns true only once the device is open.
                    device = found;
                    // Clears any move from an earlier connection so that it is not polled.
                    moving = false;
                    SendSettings();
                }
                else
                {
                    // Runs while device is still set, because Halt and its poll need it; the
                    // stopped position is counted before it is stored.
                    if (moving)
                        Halt();
                    // Only an absolute focuser stores its count, in the variant's sub-key, so the
                    // next ReadProfile starts from it.
                    if (!relative)
                        using (Profile profile = new Profile { DeviceType = "Focuser" })
                            profile.WriteValue(driverID, positionProfileName, positionProfile.ToString(), interfaceType);
                    device = null;
                }
            }
        }

        public string Description => driverDescription;

        public string DriverInfo => "Driver for the PCFC and PCFC2 focus controllers. Version: " + DriverVersion;

        public string DriverVersion => "1.0";

        public short InterfaceVersion => 3;

        public string Name => "PCFC";

        #endregion

        #region IFocuser Implementation

        public bool Absolute => !relative;

        public void Halt()
        {
            // After 'H' one poll updates moving and the counted position to where the motor
            // stopped.
            CheckConnected("Halt");
            Send('H', 0);
            UpdatePosition();
        }

        public bool IsMoving
        {
            get
            {
                CheckConnected("IsMoving");
                // Each call asks the controller; moving stays true until the reply's running byte
                // is no longer 1.
                UpdatePosition();
                return moving;
            }
        }

        public bool Link
        {
            get { return Connected; }
            set { Connected = value; }
        }

        public int MaxIncrement => maxIncrementProfile;

        public int MaxStep => maxStepProfile;

        /// <summary>Absolute: go to the position, 0..MaxStep; relative: run this many steps out (in if negative).
        /// No move may be longer than MaxIncrement.</summary>
        public void Move(int Position)
        {
            tl.LogMessage("Move", Position.ToString());
            CheckConnected("Move");
            // Brings positionProfile up to date first, since an absolute move is counted from it.
            UpdatePosition();
            // Example, absolute at 50000, Move(50200): steps 200, target 50200, direction +1,
            // report 'O' with 200, or 'I' when reversed.
            int steps = relative ? Position : Position - positionProfile;
            // Only the absolute target is range-checked; a relative move is limited only by
            // MaxIncrement below.
            if (!relative && (Position < 0 || Position > maxStepProfile))
                throw new InvalidValueException("Move", Position.ToString(), "0 to " + maxStepProfile);
            // For a relative Move(int.MinValue), Math.Abs throws OverflowException before this
            // check can fail.
            if (Math.Abs(steps) > maxIncrementProfile)
                throw new InvalidValueException("Move", Position.ToString(), "a move of at most " + maxIncrementProfile + " steps");
            // UpdatePosition uses the target and sign to turn the steps still to run into a
            // position.
            moveDirection = Math.Sign(steps);
            moveTarget = positionProfile + steps;
            // Positive steps run out unless reversed, negative ones in unless reversed; a zero
            // move sends 'I' (or 'O' if reversed) with count 0.
            Send((steps > 0) != reversed ? 'O' : 'I', Math.Abs(steps));
            // Set after the send, so a Send that throws leaves no move marked as running.
            moving = true;
        }

        public int Position
        {
            get
            {
                // A relative focuser throws before the connection check, connected or not.
                if (relative)
                    throw new PropertyNotImplementedException("Position", false);
                CheckConnected("Position");
                UpdatePosition();
                return positionProfile;
            }
        }

        public double StepSize
        {
            get
            {
                // Given only when the setup dialog has enabled a step size.
                if (!stepSizeEnabled)
                    throw new PropertyNotImplementedException("StepSize", false);
                return stepSizeProfile;
            }
        }

        public bool TempComp
        {
            get { return false; }
            set { throw new PropertyNotImplementedException("TempComp", true); }
        }

        public bool TempCompAvailable => false;

        public double Temperature => throw new PropertyNotImplementedException("Temperature", false);

        #endregion

        #region Private properties and methods

        private bool IsConnected => device != null;

        private void CheckConnected(string message)
        {
            if (!IsConnected)
                throw new NotConnectedException(message);
        }

        // Speed, PWM frequency and LED go to the controller at connect and after setup
        private void SendSettings()
        {
            // Order of sending is frequency, speed, LED; each is a report of its own.
            Send('F', pwmFreq);
            Send('S', speed);
            Send('L', ledEnabled ? 1 : 0);
        }

        private void Send(char command, int value)
        {
            lock (reportLock)
                device.Write(Report(command, value));
        }

        private static byte[] Report(char command, int value)
        {
            byte[] report = new byte[reportLength];
            // Byte 0 stays 0, as the controller's report layout needs.
            report[1] = (byte)command;
            if (command == 'O' || command == 'I')
            {
                // High byte first; for example 300 = 0x0000012C gives bytes 2..5 as 0, 0, 1, 0x2C.
                report[2] = (byte)(value >> 24);
                report[3] = (byte)(value >> 16);
                report[4] = (byte)(value >> 8);
                report[5] = (byte)value;
            }
            else
                report[2] = (byte)value;
            return report;
        }

        // Asks the controller how far the running move has still to go; an absolute focuser's position follows it
        private void UpdatePosition()
        {
            // Nothing is asked of the controller while no move is marked as running.
            if (!moving)
                return;
            byte[] reply;
            lock (reportLock)
            {
                device.Write(Report('Q', 0));
                reply = device.Read().Data;
            }
            // Steps not yet run, read high byte first from bytes 3..6 of the reply.
            int remaining = (reply[3] << 24) | (reply[4] << 16) | (reply[5] << 8) | reply[6];
            if (!relative)
                positionProfile = moveTarget - moveDirection * remaining;
            // Any value other than 1 in byte 2 counts as stopped.
            moving = reply[2] == 1;
            tl.LogMessage("UpdatePosition", "running " + moving + ", remaining " + remaining);
        }

        /// <summary>
        /// The interface type, then that variant's settings from its sub-key (a value not yet stored gets its default).
        /// </summary>
        internal static void ReadProfile()
        {
            using (Profile profile = new Profile())
            {
                profile.DeviceType = "Focuser";
                // Read from the root key first, because it names the sub-key that every later
                // value comes from.
                interfaceType = profile.GetValue(driverID, interfaceTypeProfileName, string.Empty, interfaceTypeDefault);
                traceState = Convert.ToBoolean(profile.GetValue(driverID, traceStateProfileName, interfaceType, traceStateDefault));
                // A stored value that does not parse throws here, and so does the constructor.
                pwmFreq = int.Parse(profile.GetValue(driverID, pwmFreqProfileName, interfaceType, pwmFreqDefault));
                ledEnabled = Convert.ToBoolean(profile.GetValue(driverID, ledEnabledProfileName, interfaceType, ledEnabledDefault));
                reversed = Convert.ToBoolean(profile.GetValue(driverID, reversedProfileName, interfaceType, reversedDefault));
                relative = Convert.ToBoolean(profile.GetValue(driverID, relativeProfileName, interfaceType, relativeDefault));
                speed = int.Parse(profile.GetValue(driverID, speedProfileName, interfaceType, speedDefault));
                maxStepProfile = int.Parse(profile.GetValue(driverID, maxStepProfileName, interfaceType, maxStepDefault));
                maxIncrementProfile = int.Parse(profile.GetValue(driverID, maxIncrementProfileName, interfaceType, maxIncrementDefault));
                // At connect this is the start of the count for an absolute focuser.
                positionProfile = int.Parse(profile.GetValue(driverID, positionProfileName, interfaceType, positionDefault));
                stepSizeEnabled = Convert.ToBoolean(profile.GetValue(driverID, stepSizeEnabledProfileName, interfaceType, stepSizeEnabledDefault));
                stepSizeProfile = double.Parse(profile.GetValue(driverID, stepSizeProfileName, interfaceType, stepSizeDefault));
            }
        }

        /// <summary>
        /// The interface type, and the settings under that variant's sub-key.
        /// </summary>
        internal static void WriteProfile()
        {
            using (Profile profile = new Profile())
            {
                profile.DeviceType = "Focuser";
                // Kept in the root key so that ReadProfile can find it before it knows the
                // sub-key.
                profile.WriteValue(driverID, interfaceTypeProfileName, interfaceType);
                profile.WriteValue(driverID, traceStateProfileName, traceState.ToString(), interfaceType);
                profile.WriteValue(driverID, pwmFreqProfileName, pwmFreq.ToString(), interfaceType);
                profile.WriteValue(driverID, ledEnabledProfileName, ledEnabled.ToString(), interfaceType);
                profile.WriteValue(driverID, reversedProfileName, reversed.ToString(), interfaceType);
                profile.WriteValue(driverID, relativeProfileName, relative.ToString(), interfaceType);
                profile.WriteValue(driverID, speedProfileName, speed.ToString(), interfaceType);
                profile.WriteValue(driverID, maxStepProfileName, maxStepProfile.ToString(), interfaceType);
                profile.WriteValue(driverID, maxIncrementProfileName, maxIncrementProfile.ToString(), interfaceType);
                // Also stores the counted position, so a setup saved while connected keeps it.
                profile.WriteValue(driverID, positionProfileName, positionProfile.ToString(), interfaceType);
                profile.WriteValue(driverID, stepSizeEnabledProfileName, stepSizeEnabled.ToString(), interfaceType);
                profile.WriteValue(driverID, stepSizeProfileName, stepSizeProfile.ToString(), interfaceType);
            }
        }

        #endregion
    }
}
