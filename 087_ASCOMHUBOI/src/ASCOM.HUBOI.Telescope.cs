/*
 * Answers ASCOM ITelescopeV3 calls for a COM local server, either by reading mount state kept in
 * the static SharedResources class or by passing the request to Server.s_MainForm. Position, park,
 * slew, pulse-guide and target values all live in SharedResources, so every driver instance in the
 * process sees the same mount state and the same targets. Slew, sync and pier-flip requests first
 * store coordinates through the TargetRightAscension and TargetDeclination setters, then ask the
 * main form to decide the pier side and slew; the synchronous variants spin until bIsSlewing turns
 * false. MoveAxis builds the mount's text commands itself and sends them through RainbowWrite.
 * Most calls log to SharedResources.tl, while the static tl here only carries the trace setting
 * that is read from and written to the ASCOM Profile.
 */
using System;
using System.Collections;
using System.Globalization;
using System.Runtime.InteropServices;
using ASCOM.Astrometry;
using ASCOM;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;


namespace ASCOM.HUBOI
{
    /// <summary>
    /// COM identity of the driver: clients create it through this Guid and ProgId.
    /// ClassInterfaceType.None means COM exposes only the implemented interfaces, such as
    /// ITelescopeV3, and no generated class interface.
    /// </summary>
    [Guid("edb6d78e-4698-4edb-a3c3-2e312c56cfdd")]
    [ProgId("ASCOM.HUBOI.Telescope")]
    [ServedClassName("Hubo-i")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Telescope : ReferenceCountedObjectBase, ITelescopeV3
    {
        /// <summary>
        /// Key under which ReadProfile and WriteProfile keep settings in the Telescope section of
        /// the ASCOM Profile. Changing it means settings saved under the old key are no longer
        /// read.
        /// </summary>
        internal static string driverID = "ASCOM.HUBOI.Telescope";
        private static string driverDescription = "Hubo-i";

        /// <summary>
        /// Value names used inside the driverID entry, each paired with the default that
        /// ReadProfile uses when the Profile holds no value. traceStateDefault is a string because
        /// it goes through Convert.ToBoolean.
        /// </summary>
        internal static string comPortProfileName = "COM Port"; // Constants used for Profile pers18istence
        internal static string comPortDefault = "COM1";
        internal static string traceStateProfileName = "Trace Level";
        internal static string traceStateDefault = "false";

        /// <summary>
        /// Static, so it is shared by all instances. ReadProfile fills it, and WriteProfile stores
        /// it back with ToString, so it must not be null when WriteProfile runs.
        /// </summary>
        internal static string comPort; // Variables to hold the currrent device configuration

        /// Private variable to hold the connected state
        private bool connectedState;

        /// Private variables to hold standard driver properties
        private ASCOM.Utilities.Util utilities;

        private AstroUtils astroUtilities;

        /// <summary>
        /// Static and replaced by every constructor call, so it refers to the logger of the most
        /// recently created instance. Dispose sets it to null. Its Enabled flag is what the Profile
        /// stores as the trace level; the log calls in this class go to SharedResources.tl.
        /// </summary>
        internal static TraceLogger tl;

        /// <summary>
        /// ReadProfile sets tl.Enabled, so tl has to exist before ReadProfile runs, or the
        /// constructor would throw a NullReferenceException.
        /// </summary>
        public Telescope()
        {
            tl = new TraceLogger("", "Hubo-i");
            ReadProfile(); // Read device configuration from the ASCOM Profile store

            // The log calls here use SharedResources.tl, not the tl created above, so the trace
            // flag read from the Profile does not switch these messages on or off.
            SharedResources.tl.LogMessage("Telescope", "Starting initialisation");


            connectedState = false; // Initialise connected to false
            utilities = new ASCOM.Utilities.Util(); //Initialise util object
            astroUtilities = new AstroUtils(); // Initialise astro utilities object

            SharedResources.tl.LogMessage("Telescope", "Completed initialisation");
        }

// PUBLIC COM INTERFACE ITelescopeV3 IMPLEMENTATION

        #region Common properties and methods.

        /// Displays the Setup Dialog form.
        /// If the user clicks the OK button to dismiss the form, then
        /// the new settings are saved, otherwise the old values are reloaded.
        /// THIS IS THE ONLY PLACE WHERE SHOWING USER INTERFACE IS ALLOWED!
        public void SetupDialog()
        {
            // consider only showing the setup dialog if not connected
            // or call a different dialog if connected
            if (SharedResources.Connected)
            {
                // While any client holds a shared connection, only this message box appears and
                // the settings form is not opened, so the COM port and trace settings cannot
                // change during a connection.
                System.Windows.Forms.MessageBox.Show("Already connected, just press OK");
            }
            else
            {
                // Dispose leaves the static tl null. Rebuilding it and rereading the Profile gives
                // WriteProfile a logger whose Enabled flag it can read.
                if (tl == null)
                {
                    tl = new TraceLogger("", "Hubo-i");
                    ReadProfile();
                }
                using (SetupDialogForm F = new SetupDialogForm())
                {
                    var result = F.ShowDialog();
                    F.Activate();
                    if (result == System.Windows.Forms.DialogResult.OK)
                    {
                        // Only an OK result writes the Profile; any other dialog result leaves the
                        // stored settings unchanged.
                        WriteProfile(); // Persist device configuration values to the ASCOM Profile store
                    }
                }
            }
        }

        public ArrayList SupportedActions
        {
            get
            {
                SharedResources.tl.LogMessage("SupportedActions Get", "Returning empty arraylist");
                // A new empty list on each call, so clients learn that Action supports no names.
                return new System.Collections.ArrayList();
            }
        }

        /// <summary>
        /// Fails for every action name, after logging the name and its parameters through the
        /// format helper.
        /// </summary>
        public string Action(string actionName, string actionParameters)
        {
            LogMessage("", "Action {0}, parameters {1} not implemented", actionName, actionParameters);
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        public void CommandBlind(string command, bool raw)
        {
            // When not connected, CheckConnected throws NotConnectedException first. When
            // connected, CommandString throws MethodNotImplementedException before the next line
            // runs, so the exception the caller gets names CommandString.
            CheckConnected("CommandBlind");
            this.CommandString(command, raw);
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            // Same path as CommandBlind: a disconnected call gets NotConnectedException, and a
            // connected call gets CommandString's MethodNotImplementedException.
            CheckConnected("CommandBool");
            string ret = CommandString(command, raw);
            throw new ASCOM.MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw)
        {
            CheckConnected("CommandString");

            throw new ASCOM.MethodNotImplementedException("CommandString");
        }

        /// <summary>
        /// Releases the helper objects and sets the static tl to null. Because tl is shared, this
        /// clears it for every instance; SetupDialog recreates it when it finds null.
        /// </summary>
        public void Dispose()
        {
            SharedResources.tl.LogMessage("Drive - ", "Dispose()");

            // Clean up the trace logger and util objects
            tl.Enabled = false;
            tl.Dispose();
            tl = null;
            utilities.Dispose();
            utilities = null;
            astroUtilities.Dispose();
            astroUtilities = null;
        }

        /// <summary>
        /// The getter reports this instance's own connectedState, not the shared flag. So two
        /// clients of the same server can get different answers.
        /// </summary>
        public bool Connected
        {
            get
            {
                return IsConnected;
            }
            set
            {
                SharedResources.tl.LogMessage(" Connected Set", value.ToString());
                // Setting the value the instance already has returns here. A repeated connect or
                // disconnect from one client therefore never reaches SharedResources.Connected a
                // second time.
                if (value == IsConnected)
                    return;

                if (value)
                {
                    // Sets the shared flag first, then copies its value back into connectedState.
                    // When the shared connection count then reads 1, the main form's updateStart
                    // runs and the form is brought forward.
                    SharedResources.Connected = true;
                    connectedState = SharedResources.Connected;
                    if (SharedResources.connections == 1)
                    {
                        Server.s_MainForm.updateStart();
                        Server.s_MainForm.Activate();
                    }
                }
                else
                {
                    // Clears the per-instance state before the shared flag. The main form's
                    // UpdateStop runs only when the shared connection count reads 0 after this
                    // disconnect.
                    connectedState = false;
                    SharedResources.Connected = false;
                    SharedResources.tl.LogMessage(" Switch Connected Set", "Disconnected, " + SharedResources.connections + " connections left");
                    if (SharedResources.connections == 0)
                    {
                        Server.s_MainForm.UpdateStop();
                    }
                }
            }
        }

        public string Description
        {
            get
            {
                SharedResources.tl.LogMessage("Description Get", driverDescription);
                return driverDescription;
            }
        }

        public string DriverInfo
        {
            get
            {
                // Both version strings use only Major and Minor of the executing assembly,
                // formatted with the invariant culture so the separator is always a dot.
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverInfo = "Information about the driver itself. Version: " + String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                SharedResources.tl.LogMessage("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverVersion = String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                SharedResources.tl.LogMessage("DriverVersion Get", driverVersion);
                return driverVersion;
            }
        }

        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                // Goes through the format helper with no arguments. Convert.ToInt16 turns the
                // literal into 3, the ITelescopeV3 interface version.
                LogMessage("InterfaceVersion Get", "3");
                return Convert.ToInt16("3");
            }
        }

        public string Name
        {
            get
            {
                string name = "Hubo-i";
                SharedResources.tl.LogMessage("Name Get", name);
                return name;
            }
        }

        #endregion

        #region ITelescope Implementation

        /// <summary>
        /// Checks for park before anything reaches the main form, so a parked mount receives no
        /// abort request.
        /// </summary>
        public void AbortSlew()
        {
            SharedResources.tl.LogMessage("AbortSlew", "Server.s_MainForm.AbortSlew()");

            // throw if parked            
            if (SharedResources.bIsPark)
            {
                // Aborting is refused while parked. Any exception from the controller during the
                // abort is passed on to the caller.
                throw new InvalidOperationException();
            }

            try
            {
                Server.s_MainForm.AbortSlew();
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Always reports a German equatorial mount, whatever the connected hardware is.
        /// </summary>
        public AlignmentModes AlignmentMode
        {
            get
            {
                SharedResources.tl.LogMessage("AlignmentMode Get", AlignmentModes.algGermanPolar.ToString());
                return AlignmentModes.algGermanPolar;
            }
        }

        /// <summary>
        /// Returns the altitude last stored in SharedResources without asking the mount. It falls
        /// back to 0 only if the read throws.
        /// </summary>
        public double Altitude
        {
            get
            {
                SharedResources.tl.LogMessage("Altitude", SharedResources.alt.ToString());
                try
                {
                    return SharedResources.alt; ;
                }
                catch
                {
                    return 0;
                }
            }
        }

        public double ApertureArea
        {
            get
            {
                SharedResources.tl.LogMessage("ApertureArea Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("ApertureArea", false);
            }
        }

        public double ApertureDiameter
        {
            get
            {
                SharedResources.tl.LogMessage("ApertureDiameter Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("ApertureDiameter", false);
            }
        }

        /// <summary>
        /// Reports the shared home flag as it is; nothing here queries the mount.
        /// </summary>
        public bool AtHome
        {
            get
            {
                SharedResources.tl.LogMessage("AtHome", "Get - " + SharedResources.bIsAtHome.ToString());
                return SharedResources.bIsAtHome;
            }
        }

        public bool AtPark
        {
            get
            {
                SharedResources.tl.LogMessage("AtPark", "Get - " + SharedResources.bIsPark.ToString());
                try
                {
                    return SharedResources.bIsPark;
                }
                catch
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// Builds a new AxisRates object for the requested axis on each call. MoveAxis applies its
        /// own limits, taken from the slew speed settings.
        /// </summary>
        public IAxisRates AxisRates(TelescopeAxes Axis)
        {
            SharedResources.tl.LogMessage("AxisRates", "Get - " + Axis.ToString());
            return new AxisRates(Axis);
        }

        public double Azimuth
        {
            get
            {
                SharedResources.tl.LogMessage("Azimuth Get", SharedResources.az.ToString());
                try
                {
                    return SharedResources.az;
                }
                catch
                {
                    return 0;
                }
            }
        }

        /// <summary>
        /// The Can* members are constants that clients use to decide which calls to attempt. Each
        /// must agree with its member here: for example, CanSetDeclinationRate false matches the
        /// DeclinationRate setter that throws, and CanSyncAltAz false matches SyncToAltAz.
        /// </summary>
        public bool CanFindHome
        {
            get
            {
                SharedResources.tl.LogMessage("CanFindHome", "Get - " + true.ToString());
                return true;
            }
        }

        public bool CanMoveAxis(TelescopeAxes Axis)
        {
            SharedResources.tl.LogMessage("CanMoveAxis", "Get - " + Axis.ToString());
            switch (Axis)
            {
                case TelescopeAxes.axisPrimary: return true;
                case TelescopeAxes.axisSecondary: return true;
                case TelescopeAxes.axisTertiary: return false;
                // Values beyond the three defined axes get InvalidValueException. The tertiary
                // axis is reported as not movable rather than invalid.
                default:                         throw new InvalidValueException("CanMoveAxis", Axis.ToString(), "0 to 2");
            }
        }

        public bool CanPark
        {
            get
            {
                SharedResources.tl.LogMessage("CanPark", "Get - " + true.ToString());
                return true;
            }
        }

        public bool CanPulseGuide
        {
            get
            {
                SharedResources.tl.LogMessage("CanPulseGuide", "Get - " + true.ToString());
                return true;
            }
        }

        public bool CanSetDeclinationRate
        {
            get
            {
                SharedResources.tl.LogMessage("CanSetDeclinationRate", "Get - " + false.ToString());
                return false;
            }
        }

        public bool CanSetGuideRates
        {
            get
            {
                SharedResources.tl.LogMessage("CanSetGuideRates", "Get - " + true.ToString());
                return true;
            }
        }

        public bool CanSetPark
        {
            get
            {
                SharedResources.tl.LogMessage("CanSetPark", "Get - " + true.ToString());
                return true;
            }
        }

        public bool CanSetPierSide
        {
            get
            {
                SharedResources.tl.LogMessage("CanSetPierSide", "Get - " + true.ToString());
                return true;
            }
        }

        public bool CanSetRightAscensionRate
        {
            get
            {
                SharedResources.tl.LogMessage("CanSetRightAscensionRate", "Get - " + false.ToString());
                return false;
            }
        }

        public bool CanSetTracking
        {
            get
            {
                SharedResources.tl.LogMessage("CanSetTracking", "Get - " + true.ToString());
                return true;
            }
        }

        public bool CanSlew
        {
            get
            {
                SharedResources.tl.LogMessage("CanSlew", "Get - " + true.ToString());
                return true;
            }
        }

        public bool CanSlewAltAz
        {
            get
            {
                SharedResources.tl.LogMessage("CanSlewAltAz", "Get - " + true.ToString());
                return true;
            }
        }

        public bool CanSlewAltAzAsync
        {
            get
            {
                SharedResources.tl.LogMessage("CanSlewAltAzAsync", "Get - " + true.ToString());
                return true;
            }
        }

        public bool CanSlewAsync
        {
            get
            {
                SharedResources.tl.LogMessage("CanSlewAsync", "Get - " + true.ToString());
                return true;
            }
        }

        public bool CanSync
        {
            get
            {
                SharedResources.tl.LogMessage("CanSync", "Get - " + true.ToString());
                return true;
            }
        }

        public bool CanSyncAltAz
        {
            get
            {
                SharedResources.tl.LogMessage("CanSyncAltAz", "Get - " + false.ToString());
                return false;
            }
        }

        public bool CanUnpark
        {
            get
            {
                SharedResources.tl.LogMessage("CanUnpark", "Get - " + true.ToString());
                return true;
            }
        }

        public double Declination
        {
            get
            {
                // Returns the shared declination in degrees; DegreesToDMS only formats the log
                // text, with colons as separators.
                double dec = SharedResources.dec;
                SharedResources.tl.LogMessage("Declination", "Get - " + utilities.DegreesToDMS(dec, ":", ":"));
                return dec; 
            }
        }

        public double DeclinationRate
        {
            get
            {
                // Always reports a zero rate. The setter throws, which matches
                // CanSetDeclinationRate being false.
                double dRate = 0;
                SharedResources.tl.LogMessage("DeclinationRate", "Get - " + dRate.ToString());
                return dRate;        
            }
            set
            {
                SharedResources.tl.LogMessage("DeclinationRate Set", "Not implemented");               
                throw new ASCOM.PropertyNotImplementedException("DeclinationRate", true);
            }
        }

        public PierSide DestinationSideOfPier(double RightAscension, double Declination)
        {
            // Throws for any coordinates; pier side for a slew is chosen by the main form's
            // DeterminePierFlip in the slew methods.
            SharedResources.tl.LogMessage("DestinationSideOfPier", "MethodNotImplementedException");
            throw new ASCOM.MethodNotImplementedException("DestinationSideOfPier");
        }

        public bool DoesRefraction
        {
            get
            {
                SharedResources.tl.LogMessage("DoesRefraction Get", false.ToString());
                return false;
            }
            set
            {
                SharedResources.tl.LogMessage("DoesRefraction Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("DoesRefraction", true);
            }
        }

        public EquatorialCoordinateType EquatorialSystem
        {
            get
            {
                // Coordinates are declared topocentric, so clients should convert to that system
                // before calling the slew and sync methods.
                EquatorialCoordinateType SystemEquatorialCoordinates = EquatorialCoordinateType.equTopocentric;
                SharedResources.tl.LogMessage("DeclinationRate", "Get - " + SystemEquatorialCoordinates.ToString());
                return SystemEquatorialCoordinates;
            }
        }

        /// <summary>
        /// Refuses to home while parked; otherwise the main form starts the homing.
        /// </summary>
        public void FindHome()
        {
            SharedResources.tl.LogMessage("FindHome", "");

            // throw if parked            
            if (SharedResources.bIsPark)
            {
                throw new InvalidOperationException();
            }

            // After the request, the loop busy-waits on the calling thread until bIsSlewing is
            // cleared elsewhere, so FindHome returns only after that flag drops.
            Server.s_MainForm.FindHome();

            // hold off on return if slewing
            while (SharedResources.bIsSlewing)
            {
            }
        }

        public double FocalLength
        {
            get
            {
                SharedResources.tl.LogMessage("FocalLength Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("FocalLength", false);
            }
        }

        public double GuideRateDeclination
        {
            get
            {
                // Both guide-rate properties read the same GetGuideSpeed value and write through
                // the same SetGuideRate. Setting either axis therefore changes what both getters
                // return.
                double speed=Server.s_MainForm.GetGuideSpeed();
                SharedResources.tl.LogMessage("GuideRateDeclination Get", speed.ToString());
                return speed;
            }
            set
            {
                SharedResources.tl.LogMessage("GuideRateDeclination Set", value.ToString());
                Server.s_MainForm.SetGuideRate(value);
            }
        }

        public double GuideRateRightAscension
        {
            get
            {
                double speed = Server.s_MainForm.GetGuideSpeed();
                SharedResources.tl.LogMessage("GuideRateRightAscension Get", speed.ToString());
                return speed;
            }
            set
            {
                SharedResources.tl.LogMessage("GuideRateRightAscension Set", value.ToString());
                Server.s_MainForm.SetGuideRate(value);
            }
        }

        public bool IsPulseGuiding
        {
            get
            {
                SharedResources.tl.LogMessage("IsPulseGuiding Get", SharedResources.bIsPulseGuiding.ToString());
                return SharedResources.bIsPulseGuiding;
            }
        }

        /// <summary>
        /// Moves one axis at a signed rate in degrees per second: zero stops, the sign picks
        /// direction and the size picks a mount speed range. Valid nonzero rates lie between the
        /// slow and fast slew speed settings.
        /// </summary>
        public void MoveAxis(TelescopeAxes Axis, double Rate)
        {
            SharedResources.tl.LogMessage("MoveAxis", Axis.ToString());
            SharedResources.tl.LogMessage("MoveAxis", Rate.ToString());
            // Each slew speed unit is 15 arc-seconds per second, so the setting times 15/3600
            // gives degrees per second. For example, a speed-3 setting of 2000 gives 2000 × 15 /
            // 3600 = 8.3333 °/s as the maximum.
            double dbMaxSpeed = Convert.ToDouble(SharedResources.nSlewSpeed3) * 15 / 3600;
            double dbMinSpeed = Convert.ToDouble(SharedResources.nSlewSpeed1) *15 / 3600;

            // throw if parked
            if (SharedResources.bIsPark)
            {
                // Parking is checked after the limits are computed but before any command is sent,
                // so a parked mount gets nothing written.
                throw new InvalidOperationException();
            }

            // Check valid speed
            if( Math.Abs(Rate) > dbMaxSpeed)
            {
                // A rate above the fast-speed limit in either direction is rejected here, before
                // any command goes to the mount.
                SharedResources.tl.LogMessage("MoveAxis", "Rate is too high");
                SharedResources.tl.LogMessage("MoveAxis", "Speed3=" + SharedResources.nSlewSpeed3);
                SharedResources.tl.LogMessage("MoveAxis", "Max=" + dbMaxSpeed);
                throw new InvalidValueException();
            }
            else if( Math.Abs(Rate) != 0 && Math.Abs(Rate) < dbMinSpeed)
            {
                // Zero is exempt from the lower limit because zero means stop. Any other rate
                // slower than the speed-1 setting is rejected.
                SharedResources.tl.LogMessage("MoveAxis", "Rate is too low");
                SharedResources.tl.LogMessage("MoveAxis", "Speed1=" + SharedResources.nSlewSpeed1);
                SharedResources.tl.LogMessage("MoveAxis", "Min=" + dbMinSpeed);
                throw new InvalidValueException();
            }

            if (Rate == 0)
            {
                // ":Q#" stops the motion, and the shared slewing flag is cleared at once rather
                // than waiting for the mount to report.
                Server.s_MainForm.RainbowWrite(":Q#");
                SharedResources.bIsSlewing = false;
            }
            else
            {
                // Select Rates
                if (Math.Abs(Rate) == SharedResources.dbSlewSpeed1Deg)
                    Server.s_MainForm.RainbowWrite(":RC#");
                else if (Math.Abs(Rate) == SharedResources.dbSlewSpeed2Deg)
                    Server.s_MainForm.RainbowWrite(":RM#");
                else if (Math.Abs(Rate) == SharedResources.dbSlewSpeed3Deg)
                    Server.s_MainForm.RainbowWrite(":RS#");
                else //Arbitrary rates
                {
                    // A rate that exactly equals one of the three stored preset speeds just
                    // selects that range. Any other rate is converted back to speed units (× 3600
                    // / 15), written into the matching custom slot, and then that range is
                    // selected. The bands begin at 600, 200 and 1 units.
                    if (Math.Abs(Rate) >= 8.3333)
                    {
                        // At or above 8.3333 °/s the fast slot is written with its ceiling of 2000
                        // rather than the computed value.
                        Server.s_MainForm.RainbowWrite(":Cu3=2000#"); // Max value
                        Server.s_MainForm.RainbowWrite(":RS#");
                    }
                    else if (Math.Abs(Rate) >= 2.5)
                    {
                        // Example: a rate of −3 °/s gives (int)(3 × 3600 / 15) = 720, sent as
                        // ":Cu3=0720#" and followed by ":RS#". The cast truncates, and "0000" pads
                        // to four digits.
                        int iSpd1 = (int)(Math.Abs(Rate)*3600/15);
                        Server.s_MainForm.RainbowWrite(":Cu3=" + iSpd1.ToString("0000") + "#");
                        Server.s_MainForm.RainbowWrite(":RS#");
                    }
                    else if (Math.Abs(Rate) >= 0.8333)
                    {
                        // Example: 1.0 °/s gives 1 × 3600 / 15 = 240, sent as ":Cu2=0240#" and
                        // then ":RM#".
                        int iSpd2 = (int)(Math.Abs(Rate) * 3600 / 15);
                        Server.s_MainForm.RainbowWrite(":Cu2=" + iSpd2.ToString("0000") + "#");
                        Server.s_MainForm.RainbowWrite(":RM#");
                    }
                    else if (Math.Abs(Rate) >= 0.0041667)
                    {
                        // Example: 0.01 °/s gives 0.01 × 3600 / 15 = 2.4, truncated to 2 and sent
                        // as ":Cu1=0002#" with ":RC#".
                        int iSpd3 = (int)(Math.Abs(Rate) * 3600 / 15);
                        Server.s_MainForm.RainbowWrite(":Cu1=" + iSpd3.ToString("0000") + "#");
                        Server.s_MainForm.RainbowWrite(":RC#");
                    }
                    else
                    {
                        // Below one speed unit the value keeps one decimal instead of being
                        // truncated. Example: 0.002 °/s gives 0.48, sent as ":Cu0=0.5#" and then
                        // ":RG#".
                        double dbSpd0 = Math.Abs(Rate) * 3600 / 15; 
                        Server.s_MainForm.RainbowWrite(":Cu0=" + dbSpd0.ToString("0.0") + "#");
                        Server.s_MainForm.RainbowWrite(":RG#");
                    } 
                }

                    // Execute Rates
                switch (Axis)
                {
                    // Only the sign of Rate chooses direction here: positive moves east or south,
                    // negative west or north, as marked on each command.
                    case TelescopeAxes.axisPrimary:
                        if (Rate > 0)
                            Server.s_MainForm.RainbowWrite(":Me#");//;RA+
                        else
                            Server.s_MainForm.RainbowWrite(":Mw#");//;RA-
                        break;
                    case TelescopeAxes.axisSecondary:
                        if (Rate > 0)
                            Server.s_MainForm.RainbowWrite(":Ms#");//;DEC+ 
                        else
                            Server.s_MainForm.RainbowWrite(":Mn#");//; DEC-
                        break;
                    default:
                        throw new ASCOM.InvalidValueException();
                }
                // Any nonzero move clears the shared park flag and marks the mount as slewing, so
                // the slew and pulse-guide guards see the move as under way.
                SharedResources.bIsPark = false;
                SharedResources.bIsSlewing = true;
            }
        }    

        /// <summary>
        /// No park, slew or range checks here; the main form decides how to park and when the park
        /// flag changes.
        /// </summary>
        public void Park()
        {
            SharedResources.tl.LogMessage("Park", "Server.s_MainForm.Park()");
            Server.s_MainForm.Park();
        }

        public void PulseGuide(GuideDirections Direction, int Duration)
        {
            SharedResources.tl.LogMessage("PulseGuide", "Server.s_MainForm.PulseGuide()");
            // Guiding is refused while parked or slewing, and MoveAxis sets that slewing flag, so
            // a manual move blocks pulses until it is stopped.
            if (SharedResources.bIsPark || SharedResources.bIsSlewing) throw new ASCOM.InvalidOperationException();
            // GuideDirections is passed as its integer value, 0 north to 3 west in ASCOM's enum,
            // with the duration in milliseconds unchanged.
            Server.s_MainForm.PulseGuide((int)Direction, Duration);
        }

        public double RightAscension
        {
            get
            {
                // Returns the shared right ascension in hours; HoursToHMS only formats the log
                // text.
                double ra = SharedResources.ra;
                SharedResources.tl.LogMessage("RightAscension", "Get - " + utilities.HoursToHMS(ra));
                return ra;
            }
        }

        public double RightAscensionRate
        {
            get
            {
                // Always reports zero offset from the tracking rate. The setter throws, which
                // matches CanSetRightAscensionRate being false.
                double RaRate = 0;
                SharedResources.tl.LogMessage("RightAscensionRate", "Get - " + RaRate.ToString());
                return RaRate;
            }
            set
            {
               
                SharedResources.tl.LogMessage("RightAscensionRate Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("RightAscensionRate", true);
            }
        }

        public void SetPark()
        {
            SharedResources.tl.LogMessage("SetPark", "Server.s_MainForm.SetPark()");
            // Handed to the main form unchecked; a parked mount can also have its park position
            // set.
            Server.s_MainForm.SetPark();
        }

        public PierSide SideOfPier
        {
            get
            {
                // Maps the main form's code: 0 means east, 1 means west, and any other value is
                // reported as unknown rather than treated as an error.
                int nPierSide = Server.s_MainForm.GetSideOfPier();
                SharedResources.tl.LogMessage("SideOfPier Get", nPierSide.ToString());
                if (nPierSide == 0)
                {
                    SharedResources.tl.LogMessage("SideOfPier Get", "East");
                    return PierSide.pierEast;

                }
                else if (nPierSide == 1)
                {
                    SharedResources.tl.LogMessage("SideOfPier Get", "West");
                    return PierSide.pierWest;
                }
                else
                {
                    SharedResources.tl.LogMessage("SideOfPier Get", "Unknown");
                    return PierSide.pierUnknown;
                }
            }
            set
            {
                // Only a request for pierEast does anything, and only while the shared pier side
                // is 1. A request for west, or a mount already on side 0, leaves the mount alone
                // without an error.
                SharedResources.tl.LogMessage("SideOfPier Set", value.ToString());

                if (value == PierSide.pierEast)
                {
                    // The RA axis angle chooses which forced-flip mode is passed before the slew.
                    // An angle above −90 selects mode 1, and anything else selects mode 0.
                    if (SharedResources.nPierSide == 1)
                    {
                        //nFrontside control
                        if (SharedResources.dbRaAxisAngle > -90)
                            Server.s_MainForm.SetForceFlip(1);// Backside
                        else
                            Server.s_MainForm.SetForceFlip(0);//Frontside
                        // retain target
                        // slew to current target while forcing the pier flip
                        TargetRightAscension = RightAscension;
                        TargetDeclination = Declination;
                        SharedResources.dbTargetRA = TargetRightAscension; 
                        SharedResources.dbTargetDEC = TargetDeclination;
                        // Re-slews to the present position with the flip forced, so the mount
                        // changes pier side without changing where it points. It returns at once,
                        // without waiting for the slew to finish.
                        Server.s_MainForm.SlewToTargetAsync();
                    }
                }
            }
        }

        /// <summary>
        /// Local apparent sidereal time in hours: the Greenwich value plus longitude/15 hours,
        /// folded into 0–24. Example: Greenwich 23.5 h at longitude +15 gives 24.5, and % 24 gives
        /// 0.5. At −30 with Greenwich 0.5 the sum is −1.5, which the sign correction turns into
        /// 22.5.
        /// </summary>
        public double SiderealTime
        {
            get
            {
                double sidTime = 0.0;
                using (var novas = new ASCOM.Astrometry.NOVAS.NOVAS31())
                {
                    var jd = utilities.DateUTCToJulian(DateTime.UtcNow);
                    // Uses the PC's UTC clock converted to a Julian date, NOVAS's own DeltaT for
                    // that date and reduced accuracy; the site longitude is read from the main
                    // form each time.
                    novas.SiderealTime(jd, 0, novas.DeltaT(jd), GstType.GreenwichApparentSiderealTime,
                        Method.EquinoxBased, Accuracy.Reduced, ref sidTime);
                }

                // Allow for the longitude
                sidTime += SiteLongitude / 360.0 * 24.0;

                // Reduce to the range 0 to 24
                sidTime = sidTime % 24.0;

                // Ensure in the range 0 to 24
                if (sidTime < 0.0)
                    sidTime = 24.0 + sidTime;

                SharedResources.tl.LogMessage("SiderealTime", "Get - " + sidTime.ToString());
                return sidTime;
            }
        }

        public double SiteElevation
        {
            get
            {
                // Neither reading nor setting elevation is supported, so both accessors throw.
                SharedResources.tl.LogMessage("SiteElevation Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("SiteElevation", false);
            }
            set
            {
                SharedResources.tl.LogMessage("SiteElevation Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("SiteElevation", true);
            }
        }

        public double SiteLatitude
        {
            get
            {
                // Read from the main form on every call rather than cached here.
                double latitude = Server.s_MainForm.SiteLatitudeGet();
                SharedResources.tl.LogMessage("SiteLatitude Get", latitude.ToString());
                return latitude;
            }
            set
            {
                // Check valid values
                if (value < -90 || value > 90)
                    throw new ASCOM.InvalidValueException();      
                // The inclusive ±90 check runs before logging, so rejected values are never logged
                // or passed on.
                SharedResources.tl.LogMessage("SiteLatitude Set", value.ToString());
                Server.s_MainForm.SetSiteLatitude(value);
            }
        }

        public double SiteLongitude
        {
            get
            {
                // Longitude in degrees, positive east as SiderealTime expects, fetched from the
                // main form on each read.
                double longitude = Server.s_MainForm.SiteLongitudeGet();
                SharedResources.tl.LogMessage("SiteLongitude Get", longitude.ToString());
                return longitude;
            }
            set
            {
                // Check values
                if (value < -180 || value > 180)
                    throw new ASCOM.InvalidValueException();
                // The inclusive ±180 check runs before logging or passing the value to the main
                // form.
                SharedResources.tl.LogMessage("SiteLongitude Set", value.ToString());
                Server.s_MainForm.SetSiteLongitude(value);
            }
        }

        public short SlewSettleTime
        {
            get
            {
                // Neither reading nor setting the settle time is supported, so the slew methods
                // add no settle delay.
                SharedResources.tl.LogMessage("SlewSettleTime Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("SlewSettleTime", false);
            }
            set
            {
                SharedResources.tl.LogMessage("SlewSettleTime Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("SlewSettleTime", true);
            }
        }

        public void SlewToAltAz(double Azimuth, double Altitude)
        {
            // Refused while parked or pulse guiding. Azimuth must be 0–360 and altitude 0–90
            // inclusive, so targets below the horizon are rejected. The main form's asynchronous
            // slew is then awaited by polling.
            SharedResources.tl.LogMessage("SlewToAltAz", "Server.s_MainForm.SlewToAltAzAsync()");
            // throw if parked or pulseguiding       
            if (SharedResources.bIsPark || SharedResources.bIsPulseGuiding )
            {
                throw new InvalidOperationException();
            }
         
            // Check valid values
            if (Azimuth < 0 || Azimuth > 360)
                throw new ASCOM.InvalidValueException();
            if (Altitude < 0 || Altitude > 90)
                throw new ASCOM.InvalidValueException();

            // Slew an wait to stop
            Server.s_MainForm.SlewToAltAzAsync(Azimuth, Altitude);
             // Busy-waits until the shared slewing flag is cleared elsewhere, which makes this
             // call blocking. It can return early if the flag has not yet been set when the loop
             // starts.
             while (SharedResources.bIsSlewing)
            {
             
            }
        }

        public void SlewToAltAzAsync(double Azimuth, double Altitude)
        {
            // Same guards and ranges as SlewToAltAz, but returns as soon as the main form accepts
            // the slew.
            SharedResources.tl.LogMessage("SlewToAltAzAsync", "Server.s_MainForm.SlewToAltAzAsync()");
            // throw if parked or pulseguiding       
            if (SharedResources.bIsPark || SharedResources.bIsPulseGuiding)
            {
                throw new InvalidOperationException();
            }
         
            // Check valid values
            if (Azimuth < 0 || Azimuth > 360)
                throw new ASCOM.InvalidValueException();
            if (Altitude < 0 || Altitude > 90)
                throw new ASCOM.InvalidValueException();

            // Slew and return
            Server.s_MainForm.SlewToAltAzAsync(Azimuth, Altitude);
        }

        public void SlewToCoordinates(double RightAscension, double Declination)
        {
            // Checks park and pulse guiding first, then the ranges: RA 0–24 hours and Dec ±90
            // degrees, inclusive.
            SharedResources.tl.LogMessage("SlewToCoordinates", "Server.s_MainForm.SlewToTargetAsync()");

            // throw if parked or pulseguiding       
            if (SharedResources.bIsPark || SharedResources.bIsPulseGuiding)
            {
                throw new InvalidOperationException();
            }

            // Check valid RA / DEC                    
            if (RightAscension < 0 || RightAscension > 24)
                throw new ASCOM.InvalidValueException();
            if (Declination< -90 || Declination > 90)
                throw new ASCOM.InvalidValueException();

            // Pier Flip Check needed
            TargetRightAscension = RightAscension;
            TargetDeclination = Declination;
            // The target setters store both values in SharedResources before DeterminePierFlip
            // runs, since the main form's flip check and slew take no coordinates as arguments.
            Server.s_MainForm.DeterminePierFlip();

            // Slew to sync'ed co-ordinates and wait
            Server.s_MainForm.SlewToTargetAsync();
            // Waits by polling the shared slewing flag, as SlewToAltAz does.
            while (SharedResources.bIsSlewing)
            {

            }
        }

        public void SlewToCoordinatesAsync(double RightAscension, double Declination)
        {
            // Same checks and target storing as SlewToCoordinates, without waiting. The shared
            // target values are written again after the setters have stored them.
            SharedResources.tl.LogMessage("SlewToCoordinatesAsync", "Server.s_MainForm.SlewToTargetAsync()");

            // throw if parked or pulseguiding       
            if (SharedResources.bIsPark || SharedResources.bIsPulseGuiding)
            {
                throw new InvalidOperationException();
            }

            // Check valid RA / DEC                    
            if (RightAscension < 0 || RightAscension > 24)
                throw new ASCOM.InvalidValueException();
            if (Declination < -90 || Declination > 90)
                throw new ASCOM.InvalidValueException();

            // Pier Flip Check needed
            TargetRightAscension = RightAscension;
            TargetDeclination = Declination;
            SharedResources.dbTargetRA = TargetRightAscension;
            SharedResources.dbTargetDEC = TargetDeclination;
            Server.s_MainForm.DeterminePierFlip();

            // Slew to sync'ed co-ordinates
            Server.s_MainForm.SlewToTargetAsync();
        }

        public void SlewToTarget()
        {
            // Reading TargetRightAscension or TargetDeclination throws InvalidOperationException
            // if the target was never set. So an unset target fails before the range checks.
            SharedResources.tl.LogMessage("SlewToTarget", "Server.s_MainForm.SlewToTargetAsync()");

            // throw if parked or pulseguiding       
            if (SharedResources.bIsPark || SharedResources.bIsPulseGuiding)
            {
                throw new InvalidOperationException();
            }

            // Check valid RA / DEC                                
            if (TargetRightAscension < 0 || TargetRightAscension > 24)
                throw new ASCOM.InvalidValueException();
            if (TargetDeclination < -90 || TargetDeclination > 90)
                throw new ASCOM.InvalidValueException();

            // Pier Flip Check needed
            Server.s_MainForm.DeterminePierFlip();

            // Slew to target and wait
            Server.s_MainForm.SlewToTargetAsync();
            while (SharedResources.bIsSlewing)
            {

            }
        }

        public void SlewToTargetAsync()
        {
            // Same checks as SlewToTarget; returns once the slew has been started.
            SharedResources.tl.LogMessage("SlewToTargetAsync", "Server.s_MainForm.SlewToTargetAsync()");

            // throw if parked or pulseguiding       
            if (SharedResources.bIsPark || SharedResources.bIsPulseGuiding)
            {
                throw new InvalidOperationException();
            }

            // Check valid RA / DEC                                
            if (TargetRightAscension < 0 || TargetRightAscension > 24)
                throw new ASCOM.InvalidValueException();
            if (TargetDeclination < -90 || TargetDeclination > 90)
                throw new ASCOM.InvalidValueException();

            // Pier Flip Check needed
            Server.s_MainForm.DeterminePierFlip();
            // Slew to target
            Server.s_MainForm.SlewToTargetAsync();
        }

        public bool Slewing
        {
            get
            {
                // Reports the shared flag, which MoveAxis and the main form set and clear, rather
                // than querying the mount.
                SharedResources.tl.LogMessage("Slewing Get", SharedResources.bIsSlewing.ToString());
                return SharedResources.bIsSlewing;
            }
        }

        public void SyncToAltAz(double Azimuth, double Altitude)
        {
            // Throws for any input, which matches CanSyncAltAz being false.
            SharedResources.tl.LogMessage("SyncToAltAz", "Not implemented");       
            throw new ASCOM.MethodNotImplementedException("SyncToAltAz");          
        }

        public void SyncToCoordinates(double RightAscension, double Declination)
        {
            // Only parking blocks a sync; pulse guiding or slewing do not. The coordinates become
            // the shared target because the main form's SyncToTarget takes no arguments.
            SharedResources.tl.LogMessage("SyncToCoordinates", "Server.s_MainForm.SyncToTarget()");

            // throw if parked       
            if (SharedResources.bIsPark)
            {
                throw new InvalidOperationException();
            }

            if (RightAscension < 0 || RightAscension > 24)
                throw new ASCOM.InvalidValueException();
            if (Declination < -90 || Declination > 90)
                throw new ASCOM.InvalidValueException();

            TargetRightAscension = RightAscension;
            TargetDeclination = Declination;
            // Sync to current co-ordinates
            Server.s_MainForm.SyncToTarget();
        }

        public void SyncToTarget()
        {
            // Syncs to the stored target. An unset target throws InvalidOperationException from
            // the getter before the range checks run.
            SharedResources.tl.LogMessage("SyncToTarget", "Server.s_MainForm.SyncToTarget()");

            // throw if parked       
            if (SharedResources.bIsPark)
            {
                throw new InvalidOperationException();
            }

            if (TargetRightAscension < 0 || TargetRightAscension > 24)
                throw new ASCOM.InvalidValueException();
            if (TargetDeclination < -90 || TargetDeclination > 90)
                throw new ASCOM.InvalidValueException();

            // Sync to target co-ordinates
            Server.s_MainForm.SyncToTarget();
        }

        /// <summary>
        /// Target values live in SharedResources, so a target set by one client is visible to every
        /// other instance. Once its set flag is true, later reads no longer throw.
        /// </summary>
        public double TargetDeclination
        {
            get
            {
                // throw if not set
                if (!SharedResources.bIsTargetDeclinationSet)
                    throw new ASCOM.InvalidOperationException();
                // Logging happens only after the set check, so reading an unset target leaves no
                // log entry.
                SharedResources.tl.LogMessage("TargetDeclination Get", SharedResources.dbTargetDEC.ToString());
                return SharedResources.dbTargetDEC;
            }
            set
            {
                // only values 
                if (value < -90 || value > 90)          
                    throw new ASCOM.InvalidValueException();
                SharedResources.tl.LogMessage("TargetDeclination Set", value.ToString());
                // The value is stored before the flag is raised, and only after the ±90 check
                // passes, so a rejected value leaves the old target and flag unchanged.
                SharedResources.dbTargetDEC = value;
                SharedResources.bIsTargetDeclinationSet = true;                
            }
        }

        public double TargetRightAscension
        {
            get
            {
                // throw if not set
                if (!SharedResources.bIsTargetRightAscensionSet)
                    throw new ASCOM.InvalidOperationException();
                 SharedResources.tl.LogMessage("TargetRightAscension Get", SharedResources.dbTargetRA.ToString());
                 return SharedResources.dbTargetRA;
            }
            set
            {
                // RA is in hours, and 24 itself is accepted as well as 0.
                if (value < 0 || value > 24)
                    throw new ASCOM.InvalidValueException();
                SharedResources.tl.LogMessage("TargetRightAscension Set", value.ToString());
                SharedResources.dbTargetRA = value;
                SharedResources.bIsTargetRightAscensionSet = true;
            }
        }

        public bool Tracking
        {
            get
            {
                // Tracking state is asked from the main form on each read, not kept here.
                bool bTracking = Server.s_MainForm.GetIsTracking();
                SharedResources.tl.LogMessage("Tracking", "Get - " + bTracking.ToString());
                return bTracking;
            }
            set
            {

                SharedResources.tl.LogMessage("Tracking Set", value.ToString());
                Server.s_MainForm.SetTracking(value);              
            }
        }

        public DriveRates TrackingRate
        {
            get
            {
                // Maps the shared rate code: 1 is sidereal, 2 solar and 3 lunar. Any other code,
                // including the initial value, is reported as sidereal.
                SharedResources.tl.LogMessage("TrackingRate Get", SharedResources.nTrackingRate.ToString());
                if (SharedResources.nTrackingRate == 1)
                {
                    SharedResources.tl.LogMessage("TrackingRate Get", "DriveRates.driveSidereal");
                    return DriveRates.driveSidereal;
                }
                else if (SharedResources.nTrackingRate == 2)
                {
                    SharedResources.tl.LogMessage("TrackingRate Get", "DriveRates.driveSolar");
                    return DriveRates.driveSolar;
                }
                else if (SharedResources.nTrackingRate == 3)
                {
                    SharedResources.tl.LogMessage("TrackingRate Get", "DriveRates.driveLunar");
                    return DriveRates.driveLunar;
                }
                else
                {
                    // Should never reach here 
                    SharedResources.tl.LogMessage("TrackingRate Get", "DriveRates.driveSidereal");
                    return DriveRates.driveSidereal;
                }
            }
            set
            {
                // Sidereal, lunar and solar each send one rate command to the mount. King rate is
                // valid in ASCOM but unsupported here, so it throws
                // PropertyNotImplementedException. Values outside the enum throw
                // InvalidValueException.
                SharedResources.tl.LogMessage("TrackingRate Set", value.ToString());
                switch (value)
                {
                    case DriveRates.driveSidereal:
                        // Set to sid rate
                        Server.s_MainForm.RainbowWrite(":CtR#");//; Sid
                        break;
                    case DriveRates.driveKing:
                        throw new ASCOM.PropertyNotImplementedException("TrackingRate", true);
                    case DriveRates.driveLunar:
                        // Set to lunar rate
                        Server.s_MainForm.RainbowWrite(":CtM#");//; Lunar
                        break;
                    case DriveRates.driveSolar:
                        // Set to solar rate
                        Server.s_MainForm.RainbowWrite(":CtS#");//; Solar
                        break;
                    default:
                        throw new ASCOM.InvalidValueException();
                }
            }
        }

        public ITrackingRates TrackingRates
        {
            get
            {
                // Return object
                ITrackingRates TrackingRatesTest = new TrackingRates();
                SharedResources.tl.LogMessage("TrackingRates", "Get");
                foreach (DriveRates driveRate in TrackingRatesTest)
                {
                    SharedResources.tl.LogMessage("TrackingRates", "Get - " + driveRate.ToString());
                }
                return TrackingRatesTest;
            }
        }

        public DateTime UTCDate
        {
            get
            {
                // Always the PC's system clock in UTC, not a time read from the mount. Setting the
                // date is unsupported.
                DateTime utcDate = DateTime.UtcNow;
                SharedResources.tl.LogMessage("UTCDate", "Get - " + String.Format("{0:MM/dd/yy HH:mm:ss}", utcDate));
                return utcDate;
            }
            set
            {
                SharedResources.tl.LogMessage("UTCDate Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("UTCDate", true);
            }
        }

        public void Unpark()
        {
            // Passed to the main form unchecked, like Park.
            SharedResources.tl.LogMessage("Unpark", "Server.s_MainForm.unpark()");
            Server.s_MainForm.Unpark();
        }

        #endregion

        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development

        /// Returns true if there is a valid connection to the driver hardware
        private bool IsConnected
        {
            // Per-instance state set only by the Connected setter. It is independent of
            // SharedResources.Connected, so another client's connection does not count here.
            get
            {
                return connectedState;
            }
        }

        /// Use this function to throw an exception if we aren't connected to the hardware
        /// <param name="message"></param>
        private void CheckConnected(string message)
        {
            // The message passed in becomes the NotConnectedException text, so callers pass their
            // own member name.
            if (!IsConnected)
            {
                throw new ASCOM.NotConnectedException(message);
            }
        }

        /// Read the device configuration from the ASCOM Profile store
        internal void ReadProfile()
        {
            // Both values fall back to their defaults when the Profile has no entry.
            // Convert.ToBoolean accepts only "true" or "false" in any case, so any other stored
            // text makes this throw a FormatException.
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Telescope";
                tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, string.Empty, traceStateDefault));
                comPort = driverProfile.GetValue(driverID, comPortProfileName, string.Empty, comPortDefault);
            }
        }

        /// Write the device configuration to the  ASCOM  Profile store
        internal void WriteProfile()
        {
            // Writes the trace flag and COM port from the static fields. The port is stored as
            // text under the same names ReadProfile reads.
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Telescope";
                driverProfile.WriteValue(driverID, traceStateProfileName, tl.Enabled.ToString());
                driverProfile.WriteValue(driverID, comPortProfileName, comPort.ToString());
            }

        }


        /// Log helper function that takes formatted strings and arguments
        /// <param name="identifier"></param>
        /// <param name="message"></param>
        /// <param name="args"></param>
        internal static void LogMessage(string identifier, string message, params object[] args)
        {
            // The message is a format string even when no arguments are given, so literal braces
            // in it must be doubled, or string.Format throws a FormatException.
            var msg = string.Format(message, args);

            SharedResources.tl.LogMessage(identifier, msg);
        }
        #endregion
    }
}
