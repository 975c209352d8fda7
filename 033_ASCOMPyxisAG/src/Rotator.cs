/*
 * Exposes the PyxisAG rotator to ASCOM clients through IRotatorV2, with every motion and position
 * call checked against the shared link and then passed to the static DeviceHardware. The COM port
 * and low-power flag live in static fields that each constructor loads from the ASCOM Profile and
 * that the setup dialog saves back. Connected builds a new DeviceHardware from those fields, so a
 * setting change reaches the rotator only through a disconnect and reconnect. Unsupported members
 * throw the matching ASCOM not-implemented exceptions.
 */
using System;
using System.Collections;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;

namespace ASCOM.PyxisAG
{
    // ASCOM Rotator driver for the PyxisAG, served by the local server.
    // Every instance hands its calls on to one DeviceHardware, so all clients of the server share the rotator
    // and its serial link; the hardware is made, with the settings of the moment, when the link is opened.
    [ServedClassName("PyxisAG Rotator")]
    [ProgId("ASCOM.PyxisAG.Rotator")]
    [Guid("6d906927-d566-455c-b5bd-da41222cb68f")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Rotator : ReferenceCountedObjectBase, IRotatorV2
    {
        internal static string driverID = "ASCOM.PyxisAG.Rotator";
        private static string driverDescription = "PyxisAG Rotator";

        // Profile names and defaults
        internal static string comPortProfileName = "COM Port";
        /// <summary>
        /// Returned by GetValue when the Profile holds no port value yet.
        /// </summary>
        internal static string comPortDefault = "COM1";
        internal static string lowPowerModeProfileName = "Low Power Mode";
        /// <summary>
        /// Kept as text because the Profile stores strings; ReadProfile turns it into a bool with
        /// Convert.ToBoolean.
        /// </summary>
        internal static string lowPowerModeDefault = "false";

        /// <summary>
        /// Static, so every instance and the setup dialog of any instance read and write the same
        /// settings.
        /// </summary>
        internal static string comPort;
        internal static bool lowPowerMode;

        // the rotator, while linked
        private static DeviceHardware hardware;

        public Rotator()
        {
            // Each new client instance reloads the settings, replacing whatever another instance
            // last held in the static fields with what the Profile stores.
            ReadProfile();
        }

        ////////////////////////////////////////////////////////////////////////////
        // Common properties and methods
        ////////////////////////////////////////////////////////////////////////////

        // The new settings take effect at the next connect.
        public void SetupDialog()
        {
            using (SetupDialogForm F = new SetupDialogForm())
            {
                F.ComPort = comPort;
                F.LowPowerMode = lowPowerMode;
                // Nothing is copied back or saved on Cancel, so the static settings and the
                // Profile stay as they were.
                if (F.ShowDialog() == DialogResult.OK)
                {
                    comPort = F.ComPort;
                    lowPowerMode = F.LowPowerMode;
                    WriteProfile();
                }
            }
        }

        public ArrayList SupportedActions
        {
            // A new empty list on each call, in line with Action rejecting every name.
            get { return new ArrayList(); }
        }

        public string Action(string actionName, string actionParameters)
        {
            throw new ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        public void CommandBlind(string command, bool raw)
        {
            throw new MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            throw new MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw)
        {
            throw new MethodNotImplementedException("CommandString");
        }

        // The shared rotator stays linked for the other clients.
        public void Dispose()
        {
        }

        public bool Connected
        {
            get { return IsConnected; }
            set
            {
                // The state is the shared hardware, not this instance, so a second client setting
                // true while linked returns here without opening the port again.
                if (value == IsConnected)
                    return;
                if (value)
                {
                    // Built from the static settings as they are now: if a dialog has just changed
                    // the port to COM3, the new link opens on COM3.
                    DeviceHardware device = new DeviceHardware(comPort, lowPowerMode);
                    try
                    {
                        device.Connect();
                    }
                    catch
                    {
                        // On a failed connect the half-built device is released and the exception
                        // rethrown; hardware stays null, so the driver still reports not
                        // connected.
                        device.Dispose();
                        throw;
                    }
                    // Assigned only after Connect succeeds, so IsConnected never sees an unopened
                    // device.
                    hardware = device;
                }
                else
                {
                    // Reached only while linked, since the equal-value check returned otherwise;
                    // from any instance this closes the link that every client uses.
                    hardware.Disconnect();
                    hardware.Dispose();
                    hardware = null;
                }
            }
        }

        public string Description
        {
            get { return driverDescription; }
        }

        public string DriverInfo
        {
            get { return "PyxisAG rotator driver, version " + DriverVersion; }
        }

        public string DriverVersion
        {
            get { return Assembly.GetExecutingAssembly().GetName().Version.ToString(2); }
        }

        public short InterfaceVersion
        {
            get { return 2; }
        }

        public string Name
        {
            get { return "PyxisAG Rotator"; }
        }

        ////////////////////////////////////////////////////////////////////////////
        // IRotator implementation
        ////////////////////////////////////////////////////////////////////////////

        public bool CanReverse
        {
            get { return false; }
        }

        // Moves block until the rotator is there, so this is true only while another client's move runs.
        public bool IsMoving
        {
            get
            {
                CheckConnected("IsMoving");
                // The check first turns a missing link into NotConnectedException rather than a
                // null reference on the static hardware.
                return hardware.IsMoving();
            }
        }

        public float Position
        {
            get
            {
                CheckConnected("Position");
                return hardware.GetPosition();
            }
        }

        public bool Reverse
        {
            get { throw new PropertyNotImplementedException("Reverse", false); }
            set { throw new PropertyNotImplementedException("Reverse", true); }
        }

        // The rotator is sent whole degrees only.
        public float StepSize
        {
            get { return 1.0f; }
        }

        public float TargetPosition
        {
            get
            {
                CheckConnected("TargetPosition");
                return hardware.GetTargetPosition();
            }
        }

        public void Halt()
        {
            throw new MethodNotImplementedException("Halt");
        }

        public void Move(float Position)
        {
            CheckConnected("Move");
            // Relative move, passed to the hardware unchanged; this class neither range-checks nor
            // rounds the value.
            hardware.Move(Position);
        }

        public void MoveAbsolute(float Position)
        {
            CheckConnected("MoveAbsolute");
            // Absolute target in degrees, also passed on without any check here.
            hardware.MoveAbsolute(Position);
        }

        ////////////////////////////////////////////////////////////////////////////
        // Private helpers
        ////////////////////////////////////////////////////////////////////////////

        private static bool IsConnected
        {
            // The only connection state: a non-null hardware means linked, for every instance
            // alike.
            get { return hardware != null; }
        }

        private static void CheckConnected(string message)
        {
            if (!IsConnected)
                throw new NotConnectedException(message);
        }

        internal static void ReadProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Rotator";
                comPort = driverProfile.GetValue(driverID, comPortProfileName, string.Empty, comPortDefault);
                // Convert.ToBoolean accepts only "True" or "False" in any letter case, as
                // bool.ToString in WriteProfile writes; any other stored text throws
                // FormatException here, and so in the constructor.
                lowPowerMode = Convert.ToBoolean(driverProfile.GetValue(driverID, lowPowerModeProfileName, string.Empty, lowPowerModeDefault));
            }
        }

        internal static void WriteProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Rotator";
                // Both values are written together, so the next ReadProfile sees the port and mode
                // chosen in the same dialog.
                driverProfile.WriteValue(driverID, comPortProfileName, comPort);
                driverProfile.WriteValue(driverID, lowPowerModeProfileName, lowPowerMode.ToString());
            }
        }
    }
}
