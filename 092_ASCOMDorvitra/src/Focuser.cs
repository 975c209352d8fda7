/*
 * Exposes one motor, of type DorvitraMotor, as an ASCOM IFocuserV2 COM driver. Each focuser call
 * first checks that a connected motor exists, then forwards to it, logging through the shared
 * trace logger. The motor is only built when Connected is set true, from the key stored in the
 * ASCOM Profile, and it is released on disconnect. The ASCOM Profile keeps the trace flag and the
 * selected key between sessions: the constructor reads them, and the setup dialog writes them
 * back. When the motor's full compensation is on, Move and Position turn the motor's raw count
 * into a temperature-corrected position and back.
 */
using System;
using System.Collections;
using System.Globalization;
using System.Text;
using System.Runtime.InteropServices;
using System.Reflection;

using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;

using System.Windows.Forms;

namespace ASCOM.Dorvitra
{
    //
    // Your driver's DeviceID is ASCOM.BeltaRa.Focuser
    //
    // The Guid attribute sets the CLSID for ASCOM.BeltaRa.Focuser
    // The ClassInterface/None attribute prevents an empty interface called
    // _Focuser from being created and used as the [default] interface
    //
    [ProgId("ASCOM.BeltaRa.Focuser")]
    [Guid("1c8d1abd-76ee-45f4-9c78-cd238cfb196e")]
    [ClassInterface(ClassInterfaceType.None)]
    [ServedClassName("BeltaRa Focuser Driver")]
    public class Focuser : ReferenceCountedObjectBase, IFocuserV2
    {
        /// <summary>
        /// ASCOM DeviceID (COM ProgID) for this driver.
        /// The DeviceID is used by ASCOM applications to load the driver at runtime.
        /// </summary>
        internal static string driverID;
        /// <summary>
        /// Driver description that displays in the ASCOM Chooser.
        /// </summary>
        private static string driverDescription;

        /// <summary>
        /// Static, so a value read or set by any instance is seen by every instance in the process.
        /// </summary>
        internal static bool traceState;
        /// <summary>
        /// Key handed to DorvitraMotor when a motor is built; a null or empty key blocks
        /// connecting.
        /// </summary>
        private string selectedKey;
        /// <summary>
        /// Null until a connect with a selected key, and set back to null on disconnect, so every
        /// member reaches it through IsConnected or CheckConnected.
        /// </summary>
        private DorvitraMotor motor;

        /// <summary>
        /// Initializes a new instance of the <see cref="Focuser"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public Focuser()
        {
            // Must run before ReadProfile, which uses driverID as the profile key; it yields the
            // ProgId attribute value, the same for every instance.
            driverID = Marshal.GenerateProgIdForType(this.GetType());
            // The class carries ServedClassNameAttribute, so the cast finds it and DisplayName can
            // be read.
            ServedClassNameAttribute attr = (ServedClassNameAttribute)Attribute.GetCustomAttribute(this.GetType(), typeof(ServedClassNameAttribute));
            driverDescription = attr.DisplayName;

            ReadProfile(); // Read device configuration from the ASCOM Profile store
            // Logging is only switched on here, never off, because the logger is shared with other
            // served objects.
            if (traceState)
            {
                // enable logging to file at start up if required
                SharedResources.tl.Enabled = traceState;
            }
            SharedResources.tl.LogMessage("Focuser", "Initialisation, version " + Assembly.GetExecutingAssembly().GetName().Version.ToString());
        }

        //
        // PUBLIC COM INTERFACE IFocuserV2 IMPLEMENTATION
        //

        #region IFocuserV2 Implementation

        public void SetupDialog()
        {
            // The dialog still opens when connected. A changed key only takes effect on a later
            // connect: a motor left from a failed connect is released on OK, a connected one on
            // disconnect.
            if (motor != null && motor.Connected)
                System.Windows.Forms.MessageBox.Show("Already connected, just press OK");
            using (SetupDialogForm F = new SetupDialogForm(driverID))
            {
                // The dialog opens showing the current settings, so a Cancel leaves both fields
                // unchanged.
                F.SelectedKey = selectedKey;
                F.TraceState = traceState;

                DialogResult result = F.ShowDialog();
                if (result == DialogResult.OK)
                {
                    traceState = F.TraceState;
                    selectedKey = F.SelectedKey;
                    // Saving to the Profile lets a later instance's ReadProfile pick up the same
                    // key and trace flag.
                    WriteProfile();
                    if (motor != null && !motor.Connected)
                    {
                        motor.Dispose();
                        motor = null;
                    }
                }
            }
        }

        public ArrayList SupportedActions
        {
            get
            {
                SharedResources.tl.LogMessage("SupportedActions Get", "Sync");
                // A new list on each read, holding only "Sync", the sole name that Action accepts.
                ArrayList actions = new ArrayList();
                actions.Add("Sync");
                return actions;
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            // Matching is case-insensitive, so "SYNC" and "Sync" take the same branch.
            switch (actionName.ToLowerInvariant())
            {
                case "sync":
                    CheckConnected("Sync");
                    int position;
                    if (!int.TryParse(actionParameters, out position))
                        throw new InvalidValueException("Sync, invalid actioParameter " + actionParameters);
                    // For example, with MaxValue 3000 the parameter "1500" assigns 1500 to
                    // motor.Position. "3500" throws with the range "0 to 3000", and "abc" fails
                    // the parse above.
                    if (position >= 0 && position <= motor.MaxValue)
                    {
                        motor.Position = position;
                        return string.Empty;
                    }
                    else
                        throw new InvalidValueException("Sync", actionParameters, "0 to " + motor.MaxValue);
            }
            // Reached by any name other than "sync".
            throw new ActionNotImplementedException(string.Format("Action {0} is not implemented by this driver", actionName));
        }

        public void CommandBlind(string command, bool raw)
        {
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            throw new ASCOM.MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw)
        {
            throw new ASCOM.MethodNotImplementedException("CommandString");
        }
        public void Dispose()
        {
            // Only a connected motor is told to disconnect; the motor field itself is left in
            // place.
            if (IsConnected)
                motor.Connected = false;
            SharedResources.tl.LogMessage("Dispose", "Dispose");
        }

        public bool Connected
        {
            get
            {
                bool isConnected = IsConnected;
                SharedResources.tl.LogMessage("Connected Get", isConnected.ToString());
                return isConnected;
            }
            set
            {
                SharedResources.tl.LogMessage("Connected Set", value.ToString());
                // Only a request to connect while already connected returns early. A disconnect
                // request, or a connect on a motor that exists but is not connected, goes on.
                if (IsConnected && value == motor.Connected)
                    return;
                if (value) // want to connect
                {
                    // A new motor is only built when none exists. A motor that is still held, not
                    // connected, is reused with the key it was built with.
                    if (motor == null && !string.IsNullOrEmpty(selectedKey))
                        motor = new DorvitraMotor(driverID, selectedKey);
                    if (motor == null)
                        throw new NotConnectedException("No focuser key has been selected, open the setup dialog to choose one");
                    motor.Connected = true;
                }
                else // want to disconnect
                {
                    if (motor != null)
                    {
                        // Disconnecting before Dispose and clearing the field means the next
                        // connect builds a fresh motor from the current selectedKey.
                        motor.Connected = false;
                        motor.Dispose();
                        motor = null;
                    }
                }
            }
        }

        public string Description
        {
            get
            {
                string description = string.Format("{0}: {1}", driverDescription, Name);
                SharedResources.tl.LogMessage("Description", description);
                return description;
            }
        }

        public string DriverInfo
        {
            get
            {
                StringBuilder driverInfo = new StringBuilder();
                driverInfo.AppendFormat("ASCOM {0}, version {1}", Name, Assembly.GetExecutingAssembly().GetName().Version.ToString());
                // The second line reuses Description, which logs its own entry as well.
                if (IsConnected)
                {
                    driverInfo.AppendLine();
                    driverInfo.AppendFormat("Description {0}", Description);
                }
                SharedResources.tl.LogMessage("DriverInfo Get", driverInfo.ToString());
                return driverInfo.ToString();
            }
        }

        public string DriverVersion
        {
            get
            {
                Version version = Assembly.GetExecutingAssembly().GetName().Version;
                string driverVersion = version.ToString(2);
                SharedResources.tl.LogMessage("DriverVersion Get", driverVersion);
                return driverVersion;
            }
        }

        public short InterfaceVersion
        {
            get
            {
                SharedResources.tl.LogMessage("InterfaceVersion Get", "2");
                return 2;
            }
        }

        public string Name
        {
            get
            {
                // The trailing space separates the motor's name, which is only appended when
                // connected.
                string name = "DorviTra Focuser ";
                if (IsConnected)
                    name += motor.Name;
                SharedResources.tl.LogMessage("Name Get", name);
                return name;
            }
        }

        #endregion

        #region IFocuser Implementation
        /// <summary>
        /// Always true, so clients use Move with target positions rather than relative steps.
        /// </summary>
        public bool Absolute
        {
            get
            {
                SharedResources.tl.LogMessage("Absolute Get", true.ToString());
                return true;
            }
        }

        public void Halt()
        {
            SharedResources.tl.LogMessage("Halt", "");
            CheckConnected("Halt");
            motor.Halt();
        }

        public bool IsMoving
        {
            get
            {
                CheckConnected("IsMoving");
                bool isMoving = motor.IsMoving;
                SharedResources.tl.LogMessage("IsMoving Get", isMoving.ToString());
                return isMoving;
            }
        }

        public bool Link
        {
            get
            {
                SharedResources.tl.LogMessage("Link Get", Connected.ToString());
                // Reading Connected here also logs a "Connected Get" entry.
                return Connected; // Direct function to the connected method, the Link method is just here for backwards compatibility
            }
            set
            {
                SharedResources.tl.LogMessage("Link Set", value.ToString());
                Connected = value; // Direct function to the connected method, the Link method is just here for backwards compatibility
            }
        }

        public int MaxIncrement
        {
            get
            {
                CheckConnected("MaxIncrement");
                SharedResources.tl.LogMessage("MaxIncrement Get", motor.MaxValue.ToString());
                // Equal to MaxStep, so a single move may cover the whole range.
                return motor.MaxValue; // Maximum change in one move
            }
        }

        public int MaxStep
        {
            get
            {
                CheckConnected("MaxStep");
                SharedResources.tl.LogMessage("MaxStep Get", motor.MaxValue.ToString());
                return motor.MaxValue; // Maximum extent of the focuser
            }
        }

        public void Move(int Position)
        {
            CheckConnected("Move");
            // The range check applies to the requested position, before any temperature offset is
            // taken off.
            if (Position < 0 || Position > motor.MaxValue)
                throw new InvalidValueException("Move", Position.ToString(CultureInfo.CurrentCulture), string.Format(CultureInfo.CurrentCulture, "0 to {0}", motor.MaxValue));
            // Manual moves are refused while the motor's TempComp is on.
            if (motor.TempComp)
                throw new InvalidOperationException("Move is not allowed when temperature compensation is enabled");
            SharedResources.tl.LogMessage("Move", Position.ToString());
            if (motor.FullTempComp)
                Position -= (int)(motor.Temperature * motor.TemperatureCoefficient);
            motor.Move(Position);
        }

        public int Position
        {
            get
            {
                CheckConnected("Position");
                int position = motor.Position;
                SharedResources.tl.LogMessage("Position Get", position.ToString());
                if (motor.FullTempComp)
                    position += (int)(motor.Temperature * motor.TemperatureCoefficient);
                return position;
            }
        }

        public double StepSize
        {
            get
            {
                CheckConnected("StepSize");
                double stepsize = motor.StepSize;
                SharedResources.tl.LogMessage("StepSize Get", stepsize.ToString());
                return stepsize;
            }
        }

        public bool TempComp
        {
            get
            {
                CheckConnected("TempComp get");
                bool tempComp = motor.TempComp;
                SharedResources.tl.LogMessage("TempComp Get", tempComp.ToString());
                return tempComp;
            }
            set
            {
                CheckConnected("TempComp set");
                SharedResources.tl.LogMessage("TempComp Set", value.ToString());
                motor.TempComp = value;
            }
        }

        public bool TempCompAvailable
        {
            get
            {
                SharedResources.tl.LogMessage("TempCompAvailable Get", "True");
                // Always true, even before connecting; actually setting TempComp still needs a
                // connected motor.
                return true; // Temperature compensation is available in this driver
            }
        }

        public double Temperature
        {
            get
            {
                CheckConnected("Temperature");
                double temperature = motor.Temperature;
                SharedResources.tl.LogMessage("Temperature Get", temperature.ToString());
                return temperature;
            }
        }
        #endregion

        #region Private properties and methods
        private bool IsConnected
        {
            get
            {
                // Checks for null first, so no member dereferences a motor that was never built or
                // was already released.
                return (motor != null && motor.Connected);
            }
        }

        private void CheckConnected(string message)
        {
            if (!IsConnected)
            {
                // The message is the caller's member name, which shows which call was made while
                // disconnected.
                throw new NotConnectedException(message);
            }
        }

        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        internal void ReadProfile()
        {
            using (Profile driverProfile = new Profile() { DeviceType = "Focuser" })
            {
                // A missing "Trace Level" falls back to "False", and the invariant culture parses
                // the "True"/"False" text that WriteProfile stores.
                traceState = Convert.ToBoolean(driverProfile.GetValue(driverID, "Trace Level", string.Empty, bool.FalseString), CultureInfo.InvariantCulture);
                // No default is passed; the Connected setter treats a null or empty key as no key
                // selected.
                selectedKey = driverProfile.GetValue(driverID, "SelectedKey");
            }
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal void WriteProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Focuser";
                // The invariant culture writes "True" or "False", the form that ReadProfile
                // parses.
                driverProfile.WriteValue(driverID, "Trace Level", traceState.ToString(CultureInfo.InvariantCulture));
                driverProfile.WriteValue(driverID, "SelectedKey", selectedKey);
            }
        }

        #endregion
    }
}
