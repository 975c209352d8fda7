using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Text;

using ASCOM;
using ASCOM.DeviceInterface;

namespace ASCOM.NiteCrawler
{
    //
    // Your driver's ID is ASCOM.NiteCrawler.Focuser
    //
    // The Guid attribute sets the CLSID for ASCOM.NiteCrawler.Focuser
    // The ClassInterface/None attribute prevents an empty interface called
    // _Focuser from being created and used as the [default] interface
    //
    [Guid("0d56450f-4b3a-40ca-932a-96aaa7c51d0a")]
    [ProgId("ASCOM.NiteCrawler.Focuser")]
    [ServedClassName("NiteCrawler Focuser")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Focuser : ReferenceCountedObjectBase, IFocuserV3
    {
        internal static string driverID;
        private static string driverDescription;
        private readonly string hardwareId;
        private readonly NiteCrawlerHardware niteCrawler;

        /// <summary>
        /// Initializes a new instance of the <see cref="Focuser"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public Focuser()
        {
            // These static fields are rewritten by every instance, always with the same values for
            // this type.
            driverID = Marshal.GenerateProgIdForType(this.GetType());
            System.Attribute attr = System.Attribute.GetCustomAttribute(this.GetType(), typeof(ServedClassNameAttribute));
            driverDescription = ((ServedClassNameAttribute)attr).DisplayName;
            // The ProgId "ASCOM.NiteCrawler.Focuser" splits into "NiteCrawler" at index 1. That
            // key is shared with the unit's other devices.
            hardwareId = driverID.Split('.')[1];
            // Init runs on every Focuser construction, including when the hardware object is
            // already shared.
            niteCrawler = SharedResources.Create(hardwareId);
            niteCrawler.Init();
            Log.Message("Focuser", "Initialised, hardwareId {0}", hardwareId);
        }

        /// <summary>
        /// Displays the Setup Dialog form.
        /// THIS IS THE ONLY PLACE WHERE SHOWING USER INTERFACE IS ALLOWED!
        /// </summary>
        public void SetupDialog()
        {
            niteCrawler.SetupDialog();
        }

        public ArrayList SupportedActions
        {
            get
            {
                Log.Message("SupportedActions", "Get, Returning empty arraylist");
                // The list is always empty, consistent with Action always throwing.
                return new ArrayList();
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            Log.Message("Action", "Action {0}, parameters {1} not implemented", actionName, actionParameters);
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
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

        /// <summary>
        /// Releases this driver's use of the shared hardware.
        /// </summary>
        public void Dispose()
        {
            // Disposal releases the shared hardware by its key rather than clearing this device's
            // Connected state.
            SharedResources.Disconnect(hardwareId);
        }

        /// <summary>
        /// Returns true if the hardware device is connected
        /// <para>Implements: IFocuserV3.Connected</para>
        /// </summary>
        public Boolean Connected
        {
            get
            {
                Log.Message("Focuser", "Get Connected {0}", IsConnected);
                return IsConnected;
            }
            set
            {
                try
                {
                    Log.Message("Focuser", "Set Connected {0}", value);
                    // Connection state is set per device, so connecting or disconnecting the
                    // focuser is distinct from the other devices on the same hardware.
                    niteCrawler.SetConnected(NiteCrawlerHardware.Device.Focuser, value);
                }
                catch (Exception e)
                {
                    Log.Issue("Focuser", "set Connected {0}, error {1}", value, e);
                    throw;
                }
            }
        }

        /// <summary>
        /// Return a descriptive string for this hardware device
        /// <para>Implements: IFocuserV3.Description</para>
        /// </summary>
        public String Description
        {
            get
            {
                Log.Message("Description", "Get {0}", driverDescription);
                return driverDescription;
            }
        }

        /// <summary>
        /// Return version and other info
        /// <para>Implements: IFocuserV3.DriverInfo</para>
        /// </summary>
        public String DriverInfo
        {
            get
            {
                StringBuilder info = new StringBuilder("ASCOM NiteCrawler Focuser");
                info.AppendFormat("\r\nversion: {0}", NiteCrawlerHardware.driverVersion.ToString(3));
                if (niteCrawler.IsConnected)
                {
                    // Hardware details are added only while connected. Otherwise the text holds
                    // just the name and the three-part version.
                    info.AppendFormat("\r\nType {0}", niteCrawler.focuserType);
                    info.AppendFormat("\r\nFirmware version {0}", niteCrawler.firmwareVersion);
                    info.AppendFormat("\r\nSerial Number {0}", niteCrawler.serialNumber);
                    info.AppendFormat("\r\nUser ID {0}", niteCrawler.userText);
                }
                Log.Message("DriverInfo", "Get {0}", info);
                return info.ToString();
            }
        }

        /// <summary>
        /// Return version info
        /// <para>Implements: IFocuserV3.DriverVersion</para>
        /// </summary>
        public String DriverVersion
        {
            get
            {
                // DriverVersion reports two version fields, while DriverInfo reports three.
                Log.Message("DriverVersion", "Get {0}", NiteCrawlerHardware.driverVersion.ToString(2));
                return NiteCrawlerHardware.driverVersion.ToString(2);
            }
        }

        /// <summary>
        /// Returns the version number of this interface
        /// <para>Implements: IFocuserV3.InterfaceVersion</para>
        /// </summary>
        public Int16 InterfaceVersion
        {
            get
            {
                // This must stay 3 to match the IFocuserV3 interface implemented here.
                Int16 interfaceVersion = 3;
                Log.Message("InterfaceVersion", "Get {0}", interfaceVersion);
                return interfaceVersion;
            }
        }

        /// <summary>
        /// Return a text name for this hardware device
        /// <para>Implements: IFocuserV3.Name</para>
        /// </summary>
        public String Name
        {
            get
            {
                string name = "NightCrawler Focuser";
                Log.Message("Name", "Get {0}", name);
                return name;
            }
        }

        /// <summary>
        /// Determines whether the positions reported by the focuser are absolute or relative
        /// </summary>
        /// <value>
        /// <c>true</c> if absolute; otherwise, <c>false</c>.
        /// </value>
        public Boolean Absolute
        {
            get
            {
                Log.Message("Absolute Get", true.ToString());
                return true; // This is an absolute focuser
            }
        }

        /// <summary>
        /// Immediately stop any focuser motion due to a previous Move() method call.
        /// </summary>
        public void Halt()
        {
            // Halt requires a connection and raises NotConnectedException otherwise.
            CheckConnected("Halt");
            Log.Message("Halt", "start");
            niteCrawler.HaltMotor(NiteCrawlerHardware.Device.Focuser);
        }

        /// <summary>
        /// If <c>true</c>, the focuser is currently moving to a new position. If <c>false</c>, the focuser is stationary.
        /// </summary>
        public Boolean IsMoving
        {
            get
            {
                CheckConnected("IsMoving");
                // IsMoving is queried from the hardware on each call and is not cached here.
                bool movingNow = niteCrawler.IsMoving(NiteCrawlerHardware.Device.Focuser);
                Log.Message("IsMoving", "Get {0}", movingNow);
                return movingNow;
            }
        }

        /// <summary>
        /// Set True to connect to the device hardware. Set False to disconnect from the device hardware.
        /// You can also read the property to check whether it is connected. This reports the current hardware state.
        /// <para>Implements: IFocuserV3.Link</para>
        /// </summary>
        /// <value>
        ///   <c>true</c> if link; otherwise, <c>false</c>.
        /// </value>
        /// <exception cref="DriverException">Must throw an exception if connect fails.</exception>
        public Boolean Link
        {
            get
            {
                Log.Message("Link", "Get {0}", Connected);
                // Link delegates to Connected, so logging and exceptions match Connected exactly.
                return Connected; // Direct function to the connected method, the Link method is just here for backwards compatibility
            }
            set
            {
                Log.Message("Link", "Set {0}", value);
                Connected = value; // Direct function to the connected method, the Link method is just here for backwards compatibility
            }
        }

        /// <summary>
        /// Maximum increment size allowed by the focuser; i.e. the maximum number of steps allowed in one move operation.
        /// For this focuser it is the same as the <see cref="MaxStep"/> property.
        /// </summary>
        public Int32 MaxIncrement
        {
            get
            {
                Log.Message("MaxIncrement", "Get {0}", niteCrawler.focuserSteps);
                // This is the same as MaxStep, so one move may span the whole travel.
                return niteCrawler.focuserSteps;
            }
        }

        /// <summary>
        /// Maximum step position permitted.
        /// </summary>
        public Int32 MaxStep
        {
            get
            {
                Log.Message("MaxStep", "Get {0}", niteCrawler.focuserSteps);
                return niteCrawler.focuserSteps;
            }
        }

        /// <summary>
        /// Moves the focuser to a new position. <see cref="Position"/> is the new focuser position, in steps.
        /// </summary>
        /// <exception cref="DriverException">Must throw an exception if move fails.</exception>
        /// <param name="Position"></param>
        public void Move(Int32 Position)
        {
            Log.Message("Move", "Set {0}", Position);
            // The requested target is clamped to 0..focuserSteps before the connection check, so
            // the clamp is logged-free but applied even when the call then throws
            // NotConnectedException.
            Position = Math.Max(0, Math.Min(Position, niteCrawler.focuserSteps));
            CheckConnected("Move");
            // Only fullTempComp alters positions here. TempCompOn is not consulted by Move or
            // Position.
            if (niteCrawler.fullTempComp)
            {
                // With full temperature compensation the hardware target is offset by temperature
                // times coefficient, and the Position getter adds the same amount back. For
                // example, a request of 5000 at 10.0 °C with coefficient 2.0 sends 4980. The int
                // cast truncates toward zero, so -3.7 °C times 2.0 gives -7 and the target rises
                // by 7. The offset is applied after the clamp, so the value sent can lie outside
                // 0..focuserSteps.
                Position -= (int)(niteCrawler.temperature * niteCrawler.temperatureCoefficient);
            }
            // The recorded start position is the offset hardware value, not the caller's request,
            // and it is stored before the move starts.
            niteCrawler.startPosition = Position;
            // This reads through the Temperature property, which repeats the connection check
            // already passed above.
            niteCrawler.startTemperature = this.Temperature;
            niteCrawler.Move(NiteCrawlerHardware.Device.Focuser, Position);
        }

        /// <summary>
        /// Step distance or absolute position, depending on the value of the <see cref="Absolute"/> property.
        /// </summary>
        public Int32 Position
        {
            get
            {
                CheckConnected("Position");
                int position = niteCrawler.Position(NiteCrawlerHardware.Device.Focuser);
                Log.Message("Position", "Get {0}", position);
                if (niteCrawler.fullTempComp)
                {
                    // This is the inverse of the offset in Move. It uses the current temperature,
                    // so a reading taken after the temperature changes differs from the requested
                    // position.
                    position += (int)(niteCrawler.temperature * niteCrawler.temperatureCoefficient);
                }
                return position;
            }
        }

        /// <summary>
        /// Step size (microns) for the focuser.
        /// </summary>
        public Double StepSize
        {
            get
            {
                CheckConnected("StepSize");
                // 24500 is divided by the step count, so 49000 steps give 0.5 microns per step.
                // The numerator is a double, so a step count of zero yields infinity rather than
                // an exception.
                double stepSize = 24500d / niteCrawler.focuserSteps;
                Log.Message("StepSize", "Get {0}", stepSize);
                return stepSize;
            }
        }

        /// <summary>
        /// Gets or sets the temperature compensation.
        /// </summary>
        /// <value>
        ///   <c>true</c> if temperature compensation is on; otherwise, <c>false</c>.
        /// </value>
        public Boolean TempComp
        {
            get
            {
                Log.Message("TempComp Get", niteCrawler.TempCompOn.ToString());
                return niteCrawler.TempCompOn;
            }
            set
            {
                Log.Message("TempComp Set", String.Format("{0}, {1}", value, niteCrawler.temperatureCoefficient));

                // TempComp has no connection check, so it can be set while disconnected.
                niteCrawler.TempCompOn = value;
            }
        }

        /// <summary>
        /// Indicates whether the focuser has temperature compensation.
        /// </summary>
        /// <value>
        /// <c>true</c> if temperature compensation is available; otherwise, <c>false</c>.
        /// </value>
        public Boolean TempCompAvailable
        {
            get
            {
                Log.Message("TempCompAvailable Get", true.ToString());
                return true;
            }
        }

        /// <summary>
        /// Current ambient temperature (Celsius) as measured by the focuser.
        /// </summary>
        public Double Temperature
        {
            get
            {
                CheckConnected("Temperature");
                double temp = niteCrawler.temperature;
                Log.Message("Temperature", "Get {0}", temp);
                return temp;
            }
        }

        #region Private properties and methods

        /// <summary>
        /// Returns true if there is a valid connection to the driver hardware
        /// </summary>
        private bool IsConnected
        {
            get
            {
                // The null test lets the Connected getter report false without throwing.
                return niteCrawler != null && niteCrawler.IsConnected;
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
                throw new ASCOM.NotConnectedException(message);
            }
        }

        #endregion
    }
}
