/*
 * Implements an ASCOM ITelescopeV3 COM driver that turns telescope interface calls into short text
 * commands for a mount, and answers status queries from shared memory published by a separate
 * server process. Connecting reads settings from the ASCOM Profile store, starts the server
 * executable if no process of that name is running, and opens the link over serial or network
 * before attaching the shared-memory reader. Most getters refresh pubvar.info through share.Read
 * and fall back to a direct query or a cached static field when that read fails. Commands go
 * through SendCommand, which tries one reconnect when a send returns zero. Settings, targets,
 * rates, site values and slew timestamps live in static fields, so every instance in the process
 * shares them.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.Globalization;
using System.Runtime.InteropServices;
using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.Astrometry.NOVAS;
using ASCOM.Astrometry.Transform;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;

using System.Windows.Forms;
using pubvar = ASCOM.TitanTCS.pubvar;
using System.Reflection;

namespace ASCOM.TitanTCS
{
    //
    // Your driver's DeviceID is ASCOM.TitanTCS.Telescope
    //
    // The Guid attribute sets the CLSID for ASCOM.TitanTCS.Telescope
    // The ClassInterface/None attribute prevents an empty interface called
    // _Telescope from being created and used as the [default] interface
    //

    /// <summary>
    /// ASCOM Telescope Driver for TitanTCS.
    /// </summary>
    [Guid("48a57e36-1a9c-41bd-81f1-89b810e08559")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Telescope : ASCOM.DeviceInterface.ITelescopeV3
    {
        // Driver ID and descriptive string that shows in the Chooser
        internal static string driverID = "ASCOM.TitanTCS.Telescope";
        /// <summary>
        /// Shown in the Chooser and used as the registered name in RegUnregASCOM.
        /// </summary>
        private static string driverDescription = "DRANEVIO TitanTCS";

        /// <summary>
        /// These connection settings are static and are overwritten by ReadProfile at construction,
        /// in SetupDialog and on each Connected assignment; isWifi chooses the network path over
        /// the serial one.
        /// </summary>
        public static bool isWifi = false;
        public static string comPort = "COM1"; // COM name (com port)
        /// <summary>
        /// Speed text handed to MyUtil.CheckConfig, which turns it into the numeric rate used to
        /// open the port; ReadProfile does not load it, so it keeps this initial value.
        /// </summary>
        public static string comPortSpeed = "Default"; // serial speed (com port)
        /// <summary>
        /// When true and the current session was opened over serial, a dropped link is reopened
        /// through CheckReconnect and Reconnect.
        /// </summary>
        public static bool comReconnect = false;
        public static string ipAddr = "192.168.4.1";
        /// <summary>
        /// Defaults given to the first FileLogger before the profile is read; ReadProfile replaces
        /// them, and LaunchServerApp passes them on to the server.
        /// </summary>
        public static LogType logType = LogType.Full; // log type ~ debug
        public static bool useConsole = false; // debug use console true or false ~ debug

        // variables saved
        private static double _DeclinationRate = 0.0;
        /// <summary>
        /// Rate offsets are only stored and returned by their properties; no code in this class
        /// sends them to the mount.
        /// </summary>
        private static double _RightAscensionRate = 0.0;
        /// <summary>
        /// Targets are cached when set or when used for a slew or sync, so the target getters can
        /// return them; they are not read back from the mount and stay 0 until first set.
        /// </summary>
        private static double _TargetRightAscension = 0.0;
        private static double _TargetDeclination = 0.0; // Range -90 to +90
        private static double _TargetAzimuth = 0.0;
        private static double _TargetAltitude = 0.0;
        /// <summary>
        /// Fallback value, returned by the Tracking getter only when the shared-memory read fails;
        /// the setter also updates it.
        /// </summary>
        private static bool _Tracking = true;
        /// <summary>
        /// Starts as sidereal, so the TrackingRate setter sends nothing when a client first asks
        /// for sidereal.
        /// </summary>
        private static DriveRates _TrackingRate = DriveRates.driveSidereal;
        /// <summary>
        /// Site values cached in degrees. _Longitude holds the mount's west-positive 0 to 360 form,
        /// e.g. 353 for a site 7 degrees east, and Altitude, Azimuth and SiderealTime convert it
        /// back.
        /// </summary>
        private static double _Latitude = 0.0;
        private static double _Longitude = 0.0;
        private static double _Elevation = 0.0;
        /// <summary>
        /// End times of the latest pulse on each axis, compared with the clock by IsPulseGuiding;
        /// starting at load time means no guiding is reported until PulseGuide runs.
        /// </summary>
        private static DateTime _PulseGuidingStopRa = DateTime.Now;
        private static DateTime _PulseGuidingStopDec = DateTime.Now;
        /// <summary>
        /// Seconds that Slewing keeps reporting true after the last slew command or the last
        /// observed motion.
        /// </summary>
        private static short _SlewSettleTime = 3;
        /// <summary>
        /// Set one settle time in the past so Slewing's window has already closed when the driver
        /// loads. _SlewSettleTime is declared above, so it already holds 3 when this static
        /// initializer runs.
        /// </summary>
        private static DateTime _LastSlewSentTime = DateTime.Now.Subtract(new TimeSpan(0, 0, _SlewSettleTime));
        /// <summary>
        /// Last moment Slewing saw the mount moving; it is updated only while a client polls
        /// Slewing.
        /// </summary>
        private static DateTime _LastSlewtTime = _LastSlewSentTime;

        /// <summary>
        /// Name handed to the logger.
        /// </summary>
        private const string appName = "TitanTCS";
        /// <summary>
        /// Profile value names. If one is renamed, values stored under the old name are no longer
        /// found and the current defaults apply.
        /// </summary>
        private const string isWifi_ProfileName = "Network Type";
        private const string comPort_ProfileName = "COM Port"; // Constants used for Profile persistence
        private const string ipAddr_ProfileName = "IP_Addr";
        private const string Reconnect_ProfileName = "Reconnect";
        private const string logType_ProfileName = "Log Type";
        private const string useConsole_ProfileName = "Console";

        private Util utilities;
        private AstroUtils astroUtilities;
        /// <summary>
        /// Command and query link to the mount. After Dispose it is null, and SendCommand then
        /// returns 0.
        /// </summary>
        private ClientConnection serial;
        internal FileLogger fl;

        /// <summary>
        /// True only while the Connected setter is opening the link. It stops CheckReconnect from
        /// starting a nested reconnect during that time.
        /// </summary>
        private Boolean bConnecting = false;
        /// <summary>
        /// Set after a successful serial open and cleared on disconnect; a network connection never
        /// sets it, so only serial sessions auto-reconnect.
        /// </summary>
        private Boolean bReconnect = false; // for COM communication

        /// <summary>
        /// Reader for the status block the server publishes. share.Read fills pubvar.info, and a
        /// false return makes getters use their fallbacks.
        /// </summary>
        private ShareMem share;

        //
        // Constructor - Must be public for COM registration!
        //
        public Telescope()
        {
            // first
            fl = new FileLogger(appName, logType, useConsole);
            // The logger must exist before this call because ReadProfile logs. ReadProfile also
            // re-inits the logger with the stored level, and the next line repeats that with the
            // same values.
            ReadProfile(); // Read device configuration from the ASCOM Profile store
            fl.Init(appName, logType, useConsole);

            fl.WriteLine(LogType.Base, "Telescope::Telescope()");

            utilities = new Util(); //Initialise util object
            astroUtilities = new AstroUtils(); // Initialise astro utilities object
            // The link and the shared-memory reader both log through the same FileLogger.
            serial = new ClientConnection(fl);
            share = new ShareMem(fl);
            // Prepares the shared pubvar.info structure that share.Read fills.
            pubvar.init();
        }
        //
        // PUBLIC COM INTERFACE ITelescopeV3 IMPLEMENTATION
        //

        #region Common properties and methods.

        /// <summary>
        /// Displays the Setup Dialog form.
        /// If the user clicks the OK button to dismiss the form, then
        /// the new settings are saved, otherwise the old values are reloaded.
        /// THIS IS THE ONLY PLACE WHERE SHOWING USER INTERFACE IS ALLOWED!
        /// </summary>
        public void SetupDialog()
        {
            // Refreshes the static settings from the Profile so they hold the stored values when
            // the form opens.
            ReadProfile();
            fl.WriteLine(LogType.Base, "Telescope::SetupDialog()");

            // consider only showing the setup dialog if not connected
            // or call a different dialog if connected
            Boolean bReadOnly = this._IsConnected; // ASCOM says if connected, is readonly
            
            // A live connection opens the form read-only, and the user is told so before it
            // appears.
            if (bReadOnly == true)
            {
                System.Windows.Forms.MessageBox.Show("Already connected, just press OK");
            }

            using (SetupDialogForm F = new SetupDialogForm(fl))
            {
                F.ReadOnly = bReadOnly; // ASCOM sets readonly to bReadOnly
                System.Windows.Forms.DialogResult result = F.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK) // set
                {
                    // Only OK persists; WriteProfile saves whatever the static settings hold at
                    // that moment.
                    WriteProfile(); // Persist device configuration values to the ASCOM Profile store
                }
            }
        }

        /// <summary>
        /// No custom actions exist, so Action below throws for every name.
        /// </summary>
        public ArrayList SupportedActions
        {
            get
            {
                fl.WriteLine(LogType.Base, "Telescope::SupportedActions Get => Returning empty arraylist");
                // A new empty list each call, so clients can't alter a shared instance.
                return new ArrayList();
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            fl.Write(LogType.Base, "Telescope::Action({0}, {1})", actionName, actionParameters);
            fl.WriteLine(LogType.Info, " => Action {0}, parameters {1} not implemented", actionName, actionParameters);
            // Logs at two levels, then rejects every action name.
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        /// <summary>
        /// Checks the connection, then delegates to CommandString, which throws
        /// MethodNotImplementedException when connected, so no raw command reaches the mount.
        /// </summary>
        public void CommandBlind(string command, bool raw)
        {
            fl.WriteLine(LogType.Base, "Telescope::CommandBlind({0}, {1})", command, raw);
            CheckConnected("CommandBlind");

            CommandString(command, raw);

            throw new ASCOM.MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            fl.WriteLine(LogType.Base, "Telescope::CommandBool({0}, {1})", command, raw);
            CheckConnected("CommandBool");

            CommandString(command, raw);

            throw new ASCOM.MethodNotImplementedException("CommandBool");
        }

        /// <summary>
        /// Raw commands aren't supported: when disconnected this throws NotConnectedException, when
        /// connected MethodNotImplementedException.
        /// </summary>
        public string CommandString(string command, bool raw)
        {
            fl.WriteLine(LogType.Base, "Telescope::CommandString({0}, {1})", command, raw);
            CheckConnected("CommandString");

            throw new ASCOM.MethodNotImplementedException("CommandString");
        }

        /// <summary>
        /// Releases the ASCOM helper objects and clears the link reference. serial.Close is called
        /// only from the Connected setter and Reconnect, not here.
        /// </summary>
        public void Dispose()
        {
            fl.WriteLine(LogType.Base, "Telescope::Dispose()");

            // Clean up the tracelogger, util and i2c objects
            utilities.Dispose();
            utilities = null;
            astroUtilities.Dispose();
            astroUtilities = null;

            serial = null;
        }

        /// <summary>
        /// Reading Connected can itself reconnect: when the link is down and CheckReconnect allows
        /// it, Reconnect runs and its result is returned instead.
        /// </summary>
        public bool Connected
        {
            get
            {
                bool bConnected = _IsConnected;
                fl.WriteLine(LogType.Base, "Telescope::Connected() GET => {0}", bConnected);

                if (bConnected == false)
                {
                    // My Special Auto-Reconnect...
                    if (CheckReconnect() == true)
                    {
                        bConnected = Reconnect();
                    }
                }

                return bConnected;
            }
            set
            {
                // Every assignment, even one that matches the current state, reloads the Profile
                // and makes sure the server process runs before anything else happens.
                ReadProfile();
                LaunchServerApp();

                // Setting the state already held does nothing beyond the two calls above, so
                // repeated true assignments don't reopen the link.
                if (value == this._IsConnected)
                {
                    return;
                }
                else if (value == true)
                {
                    fl.WriteLine(LogType.Info, "  Connecting to port {0}", comPort);

                    // Blocks CheckReconnect while opening. A failed send during the open would
                    // otherwise start Reconnect, which assigns Connected again.
                    bConnecting = true;
                    int nComPortSpeed = 0;
                    // CheckConfig validates the settings and, for serial, fills nComPortSpeed from
                    // the speed text. When it fails, nothing is opened and Connected stays false
                    // without an exception.
                    if (MyUtil.CheckConfig(isWifi, ipAddr, comPort, comPortSpeed, ref nComPortSpeed) == true)
                    {
                        if (isWifi == true)
                        {
                            // Network path: the address replaces the port name and speed 0 is
                            // passed; bReconnect stays false.
                            if (serial.Open(ipAddr, 0) == true)
                            {
                                // The shared-memory reader is attached only after the link opens,
                                // keyed by the same address or port name.
                                share.Open(ipAddr); // DLL, COM, Nexstar
                            }
                        }
                        else
                        {
                            // Serial path, using the speed CheckConfig produced.
                            if (serial.Open(comPort, nComPortSpeed) == true)
                            {
                                share.Open(comPort);  // DLL, COM, Nexstar
                                // Arms auto-reconnect for this serial session; comReconnect must
                                // also be true for it to act.
                                bReconnect = true; // for COM communication
                            }
                        }
                    }

                    // Cleared whether or not the open succeeded, so later reconnect checks are
                    // allowed again.
                    bConnecting = false;
                }
                else
                {
                    fl.WriteLine(LogType.Info, "  Disconnecting from port {0}", comPort);

                    // Clearing bReconnect here keeps the Connected getter from reopening a link
                    // the client closed on purpose.
                    serial.Close();
                    bReconnect = false; // for COM communication
                }
            }
        }

        public string Description
        {
            get
            {
                fl.WriteLine(LogType.Base, "Telescope::Description() => {0}", driverDescription);
                // Same text the Chooser shows.
                return driverDescription;
            }
        }

        public string DriverInfo
        {
            get
            {
                // Only the major and minor parts of the assembly version are reported, e.g. 1.4
                // for an assembly at 1.4.2.0. The invariant culture keeps the separator a dot.
                Version myVersion = Assembly.GetExecutingAssembly().GetName().Version;
                string driverInfo = "TitanTCS ASCOM Telescope. Version: " + String.Format(CultureInfo.InvariantCulture, "{0}.{1}", myVersion.Major, myVersion.Minor);
                fl.WriteLine(LogType.Base, "Telescope::DriverInfo() => {0}", driverInfo);

                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                Version myVersion = Assembly.GetExecutingAssembly().GetName().Version;
                string driverVersion = String.Format(CultureInfo.InvariantCulture, "{0}.{1}", myVersion.Major, myVersion.Minor);
                fl.WriteLine(LogType.Base, "Telescope::DriverVersion() => {0}", driverVersion);
                return driverVersion;
            }
        }

        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                // Version 3 matches the ITelescopeV3 interface this class implements.
                string myInterfaceVersion = "3";
                fl.WriteLine(LogType.Base, "Telescope::InterfaceVersion() => {0}", myInterfaceVersion);
                return Convert.ToInt16(myInterfaceVersion);
            }
        }

        public string Name
        {
            get
            {
                // Fixed name, the same text as driverDescription.
                string myName = "DRANEVIO TitanTCS";
                fl.WriteLine(LogType.Base, "Telescope::Name() => {0}", myName);
                return myName;
            }
        }

        #endregion Common properties and methods.

        /// <summary>
        /// All four must hold: no connect in progress, link down, last session opened over serial,
        /// and reconnect enabled in settings. After a serial drop with comReconnect true this
        /// returns true; after Connected is set to false it returns false, because bReconnect was
        /// cleared.
        /// </summary>
        public bool CheckReconnect()
        {
            // conditions
            if ((bConnecting == false)
                && (serial._IsConnected == false)
                && (bReconnect == true)
                && (comReconnect == true)
            )
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Closes the stale link first so _IsConnected reads false; otherwise the setter would see
        /// the requested state already held and return without reopening. The full connect path
        /// then runs again, including the Profile read and the server launch.
        /// </summary>
        public bool Reconnect()
        {
            serial.Close();

            Connected = true;
            return _IsConnected;
        }

        /// <summary>
        /// Every mount command goes through here. The returned count is unsigned, so the &lt;= test
        /// matches only zero. A failed send may trigger one reconnect, but the command is not
        /// resent and the caller still gets 0.
        /// </summary>
        public uint SendCommand(msgType type, string str)
        {
            fl.WriteLine(LogType.Base, "Telescope::SendCommand({0}, {1})", type, str);

            if (serial != null)
            {
                uint nLen = serial.SendCommand(type, str);

                if (nLen <= 0)
                {
                    if (this.CheckReconnect())
                    {
                        this.Reconnect();
                    }
                }

                return nLen;
            }

            // Reached after Dispose cleared serial; callers see the same 0 as a failed send.
            return 0;
        }

        // ok
        public void AbortSlew()
        {
            // A Parking value of 99 is what AtPark reports as parked, and the abort is refused
            // then. If the shared read fails, the check is skipped and the command is sent anyway.
            if ((share.Read(ref pubvar.info) == true) && (pubvar.info.mount.Parking == 99))
                throw new ASCOM.InvalidOperationException("AbortSlew");

            // Stop command; MoveAxis sends the same stop without the leading '#'.
            string sReq = "#:Q#";
            fl.WriteLine(LogType.DriverAccess, "Telescope::AbortSlew({0})", sReq);
            SendCommand(msgType.CMD_GENERAL, sReq);
        }

        // ok
        public AlignmentModes AlignmentMode
        {
            get
            {
                // If the status block can't be read, or MountType is anything other than 0 or 1,
                // the getter throws PropertyNotImplementedException rather than guessing.
                if (share.Read(ref pubvar.info) == true)
                {
                    if (pubvar.info.mount.MountType == 0) // German Polar
                    {
                        fl.WriteLine(LogType.DriverAccess, "Telescope::AlignmentMode Get => {0}", "algGermanPolar");
                        return AlignmentModes.algGermanPolar;
                    }
                    else if (pubvar.info.mount.MountType == 1)
                    {
                        fl.WriteLine(LogType.DriverAccess, "Telescope::AlignmentMode Get => {0}", "algAltAz");
                        return AlignmentModes.algAltAz;
                    }
                }

                // no implementation
                fl.WriteLine(LogType.DriverAccess, "Telescope::AlignmentMode Get => {0}", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("AlignmentMode", false);
            }
        }

        // ok
        public double Altitude
        {
            get
            {
                // A fresh Transform on every call converts the mount's apparent RA/Dec into
                // topocentric altitude for the cached site.
                Transform oST = new Transform();
                Util oUtil = new Util();

                // _Latitude and _Longitude are only as current as the last SiteLatitude or
                // SiteLongitude access or SiderealTime's longitude query; before any of those they
                // are 0.
                oST.SiteLatitude = _Latitude;
                // Worked values: a stored 353 gives 360 - 353 = 7, i.e. 7 degrees east; a stored
                // 100 gives -100, i.e. 100 degrees west.
                oST.SiteLongitude = (_Longitude > 180) ? 360.0 - _Longitude : 0 - _Longitude; // west positive 0..360 to east positive
                oST.SiteElevation = _Elevation;
                // A fixed site temperature is handed to Transform rather than a measured one.
                oST.SiteTemperature = 20;

                double dValue = 0;
                if (share.Read(ref pubvar.info) == true)
                {
                    oST.SetApparent(pubvar.info.mount.RA, pubvar.info.mount.DEC);
                    // Returns 0 when the status read fails, which a client can't tell from a real
                    // horizon reading.
                    dValue = oST.ElevationTopocentric;
                }

                return dValue;
            }
        }
        
        // ok
        public double ApertureArea
        {
            get
            {
                fl.WriteLine(LogType.DriverAccess, "Telescope::ApertureArea() Get => {0}", "Not implemented");
                // No optics data is kept, so aperture and focal length queries throw.
                throw new ASCOM.PropertyNotImplementedException("ApertureArea", false);
            }
        }

        // ok
        public double ApertureDiameter
        {
            get
            {
                fl.WriteLine(LogType.DriverAccess, "Telescope::ApertureDiameter() Get => {0}", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("ApertureDiameter", false);
            }
        }

        // ok
        public bool AtHome
        {
            get
            {
                // CanFindHome is false and no home state is read, so AtHome always returns false.
                bool bValue = false;

                fl.WriteLine(LogType.DriverAccess, "Telescope::AtHome() Get => {0}", bValue.ToString());
                return bValue;
            }
        }

        // ok
        public bool AtPark
        {
            get
            {
                bool bValue = false;
                if (share.Read(ref pubvar.info) == true)
                {
                    // 99 is the only Parking value counted as parked. The same test guards slews,
                    // syncs, pulse guiding and AbortSlew.
                    bValue = pubvar.info.mount.Parking == 99;
                }

                fl.WriteLine(LogType.DriverAccess, "Telescope::AtPark() Get => {0}", bValue.ToString());
                return bValue;
            }
        }

        // ok
        public IAxisRates AxisRates(TelescopeAxes Axis)
        {
            // The rate table comes from the AxisRates class; only its entry at index 1 is written
            // to the log.
            AxisRates ret = new AxisRates(Axis);
            fl.WriteLine(LogType.DriverAccess, "Telescope::AxisRates() Get => {0} {1} {2}", Axis.ToString(), ret[1].Minimum, ret[1].Maximum);
            return ret;
        }

        // ok
        public double Azimuth
        {
            get
            {
                // Same site setup and longitude conversion as Altitude, but this getter reads the
                // azimuth result.
                Transform oST = new Transform();
                Util oUtil = new Util();

                oST.SiteLatitude = _Latitude;
                oST.SiteLongitude = (_Longitude > 180) ? 360.0 - _Longitude : 0 - _Longitude; // west positive 0..360 to east positive
                oST.SiteElevation = _Elevation;
                oST.SiteTemperature = 20;

                double dValue = 0;
                if (share.Read(ref pubvar.info) == true)
                {
                    oST.SetApparent(pubvar.info.mount.RA, pubvar.info.mount.DEC);
                    dValue = oST.AzimuthTopocentric;
                }

                return dValue;
            }
        }

        // ok  
        public bool CanFindHome
        {
            get
            {
                bool bValue = false;

                fl.WriteLine(LogType.DriverAccess, "Telescope::CanFindHome() Get => {0}", bValue.ToString());
                return bValue;
            }
        }

        // ok
        public bool CanMoveAxis(TelescopeAxes Axis)
        {
            fl.WriteLine(LogType.DriverAccess, "Telescope::CanMoveAxis() Get => {0}", Axis.ToString());
            // Only RA and Dec can be driven. A value outside the enum's three members throws
            // InvalidValueException.
            switch (Axis)
            {
                case TelescopeAxes.axisPrimary: // RA
                    fl.WriteLine(LogType.DriverAccess, "Telescope::CanMoveAxis({0}) Get => {1}", Axis.ToString(), true.ToString());
                    return true;
                case TelescopeAxes.axisSecondary: // Declination
                    fl.WriteLine(LogType.DriverAccess, "Telescope::CanMoveAxis({0}) Get => {1}", Axis.ToString(), true.ToString());
                    return true;
                case TelescopeAxes.axisTertiary:
                    fl.WriteLine(LogType.DriverAccess, "Telescope::CanMoveAxis({0}) Get => {1}", Axis.ToString(), false.ToString());
                    return false;
                default:
                    // Message names the accepted range as 0 to 2.
                    throw new InvalidValueException("CanMoveAxis", Axis.ToString(), "0 to 2");
            }
        }

        // ok
        public bool CanPark
        {
            get
            {
                // These capability flags are fixed values; the methods they describe don't consult
                // them.
                bool bValue = true;

                fl.WriteLine(LogType.DriverAccess, "Telescope::CanPark() Get => {0}", bValue.ToString());
                return bValue;
            }
        }

        // ✚
        public bool CanPulseGuide
        {
            get
            {
                // Served by PulseGuide and IsPulseGuiding through timed ':Mg' commands.
                bool bValue = true;
                    
                fl.WriteLine(LogType.DriverAccess, "Telescope::CanPulseGuide() Get => {0}", bValue.ToString());
                return bValue;
            }
        }

        // ok
        public bool CanSetDeclinationRate
        {
            get
            {
                // Declared settable, though DeclinationRate only stores the value.
                bool bValue = true;

                fl.WriteLine(LogType.DriverAccess, "Telescope::CanSetDeclinationRate() Get => {0}", bValue.ToString());
                return bValue;
            }
        }

        // ok
        public bool CanSetGuideRates
        {
            get
            {
                // False matches the guide-rate setters, which log and discard the value.
                bool bValue = false;

                fl.WriteLine(LogType.DriverAccess, "Telescope::CanSetGuideRates() Get => {0}", bValue.ToString());
                return bValue;
            }
        }

        // ok  
        public bool CanSetPark
        {
            get
            {
                bool bValue = true;

                fl.WriteLine(LogType.DriverAccess, "Telescope::CanSetPark() Get => {0}", bValue.ToString());
                return bValue;
            }
        }

        // ok
        public bool CanSetPierSide
        {
            get
            {
                bool bValue = false;

                fl.WriteLine(LogType.DriverAccess, "Telescope::CanSetPierSide() Get => {0}", bValue.ToString());
                return bValue;
            }
        }

        // ok
        public bool CanSetRightAscensionRate
        {
            get
            {
                bool bValue = true;

                fl.WriteLine(LogType.DriverAccess, "Telescope::CanSetRightAscensionRate() Get => {0}", bValue.ToString());
                return bValue;
            }
        }

        // ok
        public bool CanSetTracking
        {
            get
            {
                bool bValue = true;

                fl.WriteLine(LogType.DriverAccess, "Telescope::CanSetTracking() Get => {0}", bValue.ToString());
                return bValue;
            }
        }

        // ok
        public bool CanSlew
        {
            get
            {
                bool bValue = true;

                fl.WriteLine(LogType.DriverAccess, "Telescope::CanSlew() Get => {0}", bValue.ToString());
                return bValue;
            }
        }

        // ok
        public bool CanSlewAltAz
        {
            get
            {
                bool bValue = false;

                fl.WriteLine(LogType.DriverAccess, "Telescope::CanSlewAltAz() Get => {0}", bValue.ToString());
                return bValue;
            }
        }

        // ok
        public bool CanSlewAltAzAsync
        {
            get
            {
                bool bValue = false;

                fl.WriteLine(LogType.DriverAccess, "Telescope::CanSlewAltAzAsync() Get => {0}", bValue.ToString());
                return bValue;
            }
        }

        // ok
        public bool CanSlewAsync
        {
            get
            {
                // The async slews call the synchronous ones, which return right after sending, so
                // both forms behave the same.
                bool bValue = true;

                fl.WriteLine(LogType.DriverAccess, "Telescope::CanSlewAsync() Get => {0}", bValue.ToString());
                return bValue;
            }
        }

        // ok
        public bool CanSync
        {
            get
            {
                bool bValue = true;

                fl.WriteLine(LogType.DriverAccess, "Telescope::CanSync() Get => {0}", bValue.ToString());
                return bValue;
            }
        }

        // ok
        public bool CanSyncAltAz
        {
            get
            {
                bool bValue = false;

                fl.WriteLine(LogType.DriverAccess, "Telescope::CanSyncAltAz() Get => {0}", bValue.ToString());
                return bValue;
            }
        }

        // ok  
        public bool CanUnpark
        {
            get
            {
                bool bValue = true;

                fl.WriteLine(LogType.DriverAccess, "Telescope::CanUnpark() Get => {0}", bValue.ToString());
                return bValue;
            }
        }

        // ok
        public double Declination
        {
            get
            {
                // Prefers the shared status block. If it can't be read, the mount is asked
                // directly over the link, and 0.0 is returned if both fail.
                if (share.Read(ref pubvar.info) == true)
                {
                    return pubvar.info.mount.DEC;
                }
                else if (serial != null)
                {
                    double d = 0.0;
                    if (serial.Query_Declination(ref d))
                    {
                        return d;
                    }
                }

                return 0.0;
            }
        }

        // ok
        public double DeclinationRate
        {
            get
            {
                fl.WriteLine(LogType.DriverAccess, "Telescope::DeclinationRate() Get => {0}", _DeclinationRate.ToString());
                return _DeclinationRate;
            }
            set
            {
                // Only stored; the mount receives no command for it.
                _DeclinationRate = value;
                fl.WriteLine(LogType.DriverAccess, "Telescope::DeclinationRate() Set <= {0}", _DeclinationRate.ToString());
            }
        }

        // fail
        public PierSide DestinationSideOfPier(double RightAscension, double Declination)
        {
            fl.WriteLine(LogType.DriverAccess, "Telescope::DestinationSideOfPier({0}, {1}) Get => {2}", RightAscension, Declination, "Not implemented");
            // Every call throws, so clients get no pier-side prediction.
            throw new ASCOM.PropertyNotImplementedException("DestinationSideOfPier", false);
        }

        // ok
        public bool DoesRefraction
        {
            get
            {
                return false; //ASCOM Guide revison 1.0: This should always return false because the mount does not perform refraction compensation.
            }
            set
            {
                fl.WriteLine(LogType.DriverAccess, "Telescope::DoesRefraction() Set <= {0}", "Not implemented");
                // Refraction is never enabled, so any assignment throws.
                throw new ASCOM.PropertyNotImplementedException("DoesRefraction", true);
            }
        }

        // ok
        public EquatorialCoordinateType EquatorialSystem
        {
            get
            {
                // Coordinates are reported and accepted as topocentric, matching the SetApparent
                // input in Altitude and Azimuth.
                EquatorialCoordinateType T = EquatorialCoordinateType.equTopocentric;

                fl.WriteLine(LogType.DriverAccess, "Telescope::DeclinationRate() Get => {0}", T.ToString());
                return T;
            }
        }

        // ok  
        public void FindHome()
        {
            fl.WriteLine(LogType.DriverAccess, "Telescope::FindHome() => {0}", "Not implemented");
            // CanFindHome is false, so a home search is never attempted.
            throw new ASCOM.MethodNotImplementedException("FindHome");
        }

        // ok
        public double FocalLength
        {
            get
            {
                fl.WriteLine(LogType.DriverAccess, "Telescope::FocalLength() Get => {0}", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("FocalLength", false);
            }
        }

        // ok
        public double GuideRateDeclination
        {
            get
            {
                // 0.5 is used when the status block can't be read.
                double dRate = 0.5;
                if (share.Read(ref pubvar.info) == true)
                {
                    // ASCOM Guide Rate ~ ASCOM console => 0.5, my value => 0.004166666666666667 x rate, default rate => 0.5
                    dRate = pubvar.info.mount.GuideRate;
                }

                fl.WriteLine(LogType.DriverAccess, "Telescope::GuideRateDeclination() Get => {0}", dRate);
                // 15/3600 = 0.0041667 degrees per second, the sidereal rate, is multiplied by the
                // mount's guide multiplier: 0.5 gives 0.0020833 deg/s.
                return (15.0 / 60.0 / 60.0) * dRate;
            }
            set
            {
                // Only logs; the value is neither stored nor sent, consistent with
                // CanSetGuideRates being false.
                fl.WriteLine(LogType.DriverAccess, "Telescope::GuideRateDeclination() Set <= {0}", value);
            }
        }

        // ok
        public double GuideRateRightAscension
        {
            get
            {
                double dRate = 0.5;
                if (share.Read(ref pubvar.info) == true)
                {
                    // ASCOM Guide Rate ~ 0.5, my value => 0.004166666666666667 x rate, default rate => 0.5
                    dRate = pubvar.info.mount.GuideRate;
                }

                fl.WriteLine(LogType.DriverAccess, "Telescope::GuideRateRightAscension() Get => {0}", dRate);
                return (15.0 / 60.0 / 60.0) * dRate;
            }
            set
            {
                fl.WriteLine(LogType.DriverAccess, "Telescope::GuideRateRightAscension() Set <= {0}", value);
            }
        }

        // ?
        public bool IsPulseGuiding
        {
            get
            {
                // Guiding counts as running while either axis's end time, set by PulseGuide, still
                // lies ahead. A 500 ms north pulse keeps this true for 500 ms after the call,
                // whatever the mount reports.
                DateTime dtNow = DateTime.Now;

                bool isRunning = false;
                if (_PulseGuidingStopRa > dtNow)
                {
                    isRunning = true;
                }
                else if (_PulseGuidingStopDec > dtNow)
                {
                    isRunning = true;
                }

                fl.WriteLine(LogType.DriverAccess, "Telescope::IsPulseGuiding() Get => {0}", isRunning.ToString());
                return isRunning;
            }
        }

        // ok
        public void MoveAxis(TelescopeAxes Axis, double Rate)
        {
            fl.WriteLine(LogType.DriverAccess, "Telescope::MoveAxis({0}, {1})", Axis.ToString(), Rate);

            // Only a nonzero rate starts Slewing's settle window; a stop leaves the window alone.
            if (Rate != 0)
            {
                _LastSlewSentTime = DateTime.Now;
            }

            // Converts degrees per second into a multiple of the sidereal rate: 0.5 / 0.0041667 =
            // 120. A primary rate of 0.5 therefore sends ':Me*120#', and -0.5 sends ':Mw*120#'.
            Rate /= (15.0 / 60.0 / 60.0);

            if (Axis == TelescopeAxes.axisPrimary) // RA
            {
                if (Rate > 0)
                {
                    SendCommand(msgType.CMD_GENERAL, string.Format(":Me*{0}#", Rate));
                }
                else if (Rate < 0)
                {
                    SendCommand(msgType.CMD_GENERAL, string.Format(":Mw*{0}#", -(Rate)));
                }
                else
                {
                    // A zero rate stops motion with ':Q#'.
                    SendCommand(msgType.CMD_GENERAL, string.Format(":Q#"));
                }
            }
            else if (Axis == TelescopeAxes.axisSecondary) // DEC
            {
                if (Rate > 0)
                {
                    // Positive secondary rates use the north command, negative ones the south
                    // command, with the magnitude sent.
                    SendCommand(msgType.CMD_GENERAL, string.Format(":Mn*{0}#", Rate));
                }
                else if (Rate < 0)
                {
                    SendCommand(msgType.CMD_GENERAL, string.Format(":Ms*{0}#", -(Rate)));
                }
                else
                {
                    SendCommand(msgType.CMD_GENERAL, string.Format(":Q#"));
                }
            }
            else
            {
                // The tertiary axis isn't supported, matching CanMoveAxis.
                throw new ASCOM.MethodNotImplementedException("MoveAxis");
            }
        }

        // ok
        public void Park()
        {
            string sReq = "#:hP1#"; // :hP1# Park Telescope command:
            fl.WriteLine(LogType.DriverAccess, "Telescope::Park() => {0}", sReq);
            // Park and Unpark aren't guarded by the Parking check, and Park leaves the slew timers
            // untouched.
            SendCommand(msgType.CMD_GENERAL, sReq);
        }

        // ok
        public void PulseGuide(GuideDirections Direction, int Duration)
        {
            fl.WriteLine(LogType.DriverAccess, "Telescope::PulseGuide({0}, {1})", Direction.ToString(), Duration);

            // Refused while parked. Otherwise the end time is recorded before the send, so
            // IsPulseGuiding reports true even if the send fails.
            if ((share.Read(ref pubvar.info) == true) && (pubvar.info.mount.Parking == 99))
                throw new ASCOM.InvalidOperationException("PulseGuide");

            string sReq;
            // Duration is in milliseconds and is also sent verbatim, e.g. north for 250 ms gives
            // '#:Mgn250#'.
            DateTime dt = DateTime.Now + TimeSpan.FromMilliseconds(Duration);

            if (Direction == GuideDirections.guideNorth)
            {
                sReq = string.Format("#:Mgn{0}#", Duration);
                // North and South set only the Dec end time, East and West only the RA one, so an
                // RA pulse never shortens a running Dec pulse.
                _PulseGuidingStopDec = dt;
            }
            else if (Direction == GuideDirections.guideSouth)
            {
                sReq = string.Format("#:Mgs{0}#", Duration);
                _PulseGuidingStopDec = dt;
            }
            else if (Direction == GuideDirections.guideEast)
            {
                sReq = string.Format("#:Mge{0}#", Duration);
                _PulseGuidingStopRa = dt;
            }
            else if (Direction == GuideDirections.guideWest)
            {
                sReq = string.Format("#:Mgw{0}#", Duration);
                _PulseGuidingStopRa = dt;
            }
            else
            {
                // Any other enum value returns without sending a command or updating a timer.
                return;
            }

            SendCommand(msgType.CMD_GENERAL, sReq);
        }

        // ok
        public double RightAscension
        {
            get
            {
                // Same order as Declination: shared block, then a direct query, then 0.0.
                if (share.Read(ref pubvar.info) == true)
                {
                    return pubvar.info.mount.RA;
                }
                else if (serial != null)
                {
                    double d = 0.0;
                    if (serial.Query_RightAscension(ref d))
                    {
                        return d;
                    }
                }

                return 0.0;
            }
        }

        // ok
        public double RightAscensionRate
        {
            get
            {
                fl.WriteLine(LogType.DriverAccess, "Telescope::RightAscensionRate() Get => {0}", _RightAscensionRate);
                return _RightAscensionRate;
            }
            set
            {
                // Only stored, like DeclinationRate.
                _RightAscensionRate = value;
                fl.WriteLine(LogType.DriverAccess, "Telescope::RightAscensionRate() Set <= {0}", _RightAscensionRate);
            }
        }

        // ?
        public void SetPark()
        {
            string sReq = "#:hS#"; // :hS# Sets the telescope's park position command
            fl.WriteLine(LogType.DriverAccess, "Telescope::SetPark", sReq);
            SendCommand(msgType.CMD_GENERAL, sReq);
            // Starts the settle window, so Slewing reports true for SlewSettleTime seconds after
            // the park position is set.
            _LastSlewSentTime = DateTime.Now;
        }

        // ok
        public PierSide SideOfPier
        {
            get
            {
                if (share.Read(ref pubvar.info) == true)
                {
                    // A flipped mount is reported on the west side, an unflipped one on the east;
                    // without a status block the side is unknown.
                    if (pubvar.info.mount.FlippedFlag == true)
                    {
                        return PierSide.pierWest;
                    }
                    else
                    {
                        return PierSide.pierEast;
                    }
                }

                return PierSide.pierUnknown;
            }
            set
            {
                fl.WriteLine(LogType.DriverAccess, "Telescope::SideOfPier() Set <= {0}", "Not implemented");
                // Pier side can't be forced, matching CanSetPierSide being false.
                throw new ASCOM.PropertyNotImplementedException("SideOfPier", true);
            }
        }

        // ok
        public double SiderealTime
        {
            get
            {
                // get longitude
                if (_Longitude == 0.0)
                {
                    // Zero is taken as unknown, so the mount is asked. A site at exactly longitude
                    // 0 causes a query on every call, and a failed query leaves 0.
                    serial.Query_Longitude(ref _Longitude);
                }

                // Converts the stored west-positive 0 to 360 value to east positive: 353 becomes
                // -7 and then 7; 100 stays 100 and then becomes -100.
                double longitude = _Longitude;
                if (longitude > 180)
                {
                    longitude -= 360.0;
                }

                longitude = 0 - longitude;

                // calc sidereal time
                double siderealTime = 0.0;
                using (NOVAS31 novas = new NOVAS31())
                {
                    // The Julian date comes from the PC's UTC clock, not the mount's. NOVAS
                    // receives it as the UT1 date with a zero fraction and its own DeltaT, and
                    // returns Greenwich apparent sidereal time in hours at reduced accuracy.
                    double julianDateUt1 = utilities.DateUTCToJulian(DateTime.UtcNow);

                    novas.SiderealTime(julianDateUt1, 0.0, novas.DeltaT(julianDateUt1),
                        GstType.GreenwichApparentSiderealTime, Method.EquinoxBased, Accuracy.Reduced, ref siderealTime);
                }

                // Longitude is converted to hours at 15 degrees per hour, so +7 degrees adds
                // 0.4667 h. A western site can take the sum below zero, so it is wrapped into 0..24.
                siderealTime += longitude / 360 * 24.0;
                // Example: Greenwich 1.0 h for a site 100 degrees west adds -6.667 h, giving
                // -5.667, and ((-5.667 % 24) + 24) % 24 = 18.333 h.
                siderealTime = (siderealTime % 24.0 + 24.0) % 24.0;

                fl.WriteLine(LogType.DriverAccess, "Telescope::SiderealTime() Get => {0}", siderealTime);
                return siderealTime;
            }
        }

        // ok
        public double SiteElevation
        {
            get
            {
                // Elevation comes only from this setter and is used by Altitude and Azimuth; it is
                // never sent to the mount.
                return _Elevation;
            }
            set
            {
                _Elevation = value;
                fl.WriteLine(LogType.DriverAccess, "Telescope::SiteElevation() Set <= {0}", value);
            }
        }

        // ok
        public double SiteLatitude
        {
            get
            {
                // Asks the mount on every read. A successful answer refreshes the cache used by
                // Altitude and Azimuth; a failed one returns 0.0 without using the cached value.
                if (serial != null)
                {
                    double d = 0.0;
                    if (serial.Query_Latitude(ref d))
                    {
                        _Latitude = d;
                        return d;
                    }
                }

                return 0.0;
            }
            set
            {
                // The range check comes first, so an out-of-range value throws even when
                // disconnected. With no link object, nothing is cached or sent.
                if (value < -90.0 || value > 90.0)
                    throw new ASCOM.InvalidValueException("SiteLatitude");

                if (serial != null)
                {
                    _Latitude = value;
                    // Degrees, then '*', minutes, ':' and seconds, the same form TargetDeclination
                    // uses.
                    string SiteLat = utilities.DegreesToDMS(value, "*", ":", "");
                    string sReq = string.Format("#:St {0}#", SiteLat);
                    fl.WriteLine(LogType.DriverAccess, "Telescope::SiteLatitude() Set <= {0}, {1}", value, sReq);
                    SendCommand(msgType.CMD_GENERAL, sReq);
                }
            }
        }

        // ok
        public double SiteLongitude
        {
            get
            {
                double d = 0.0;
                // The mount reports west-positive 0 to 360. A reading of 353 becomes -7 and 7 is
                // returned; 100 stays 100 and -100 is returned. The raw value is cached for the
                // other converters.
                if (serial.Query_Longitude(ref d))
                {
                    // ASCOM Longitude East is negative, ex 7 degrees => -7.0
                    // My longitude is (360-7) = 353, west positive

                    _Longitude = d; // 0~360
                    double longitude = d;

                    if (longitude > 180)
                    {
                        longitude -= 360.0;
                    }

                    fl.WriteLine(LogType.DriverAccess, "Telescope::SiteLongitude Get <= {0}, {1} => value {2}", d, longitude, 0 - longitude);
                    return 0 - longitude;  // west = postive
                }

                // 0.0 when the query fails; the cache keeps its last value.
                return 0.0;
            }
            set
            {
                //-180~180
                //set -7.0 is east 7.0, - is east, + is west
                
                if (value < -180.0 || value > 180.0)
                    throw new ASCOM.InvalidValueException("SiteLatitude");

                if (serial != null)
                {
                    // Reverse of the getter: 7 gives -7, wrapped to 353; -100 gives 100. The wrap
                    // keeps the value sent to the mount within 0 to 360.
                    _Longitude = 0 - value;

                    if (_Longitude < 0)
                    {
                        _Longitude += 360.0;
                    }

                    // send to mount
                    string SiteLong = utilities.DegreesToDMS(_Longitude, "*", ".", "");
                    // Longitude is formatted with '.' between minutes and seconds, where latitude
                    // uses ':'.
                    string sReq = string.Format("#:Sg {0}#", SiteLong);
                    fl.WriteLine(LogType.DriverAccess, "Telescope::SiteLongitude Set <= value = {0} / {1}, {2}", value, _Longitude, sReq);
                    SendCommand(msgType.CMD_GENERAL, sReq);
                }
            }
        }

        // ok
        public short SlewSettleTime
        {
            get
            {
                fl.WriteLine(LogType.DriverAccess, "Telescope::SlewSettleTime() Get => {0}", _SlewSettleTime);
                return _SlewSettleTime;
            }
            set
            {
                // Fixed at 3 seconds; any assignment throws.
                fl.WriteLine(LogType.DriverAccess, "Telescope::SlewSettleTime() Set <= {0} : {1}", _SlewSettleTime, "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("SlewSettleTime", true);
            }
        }

        // ok
        public void SlewToAltAz(double Azimuth, double Altitude)
        {
            fl.WriteLine(LogType.DriverAccess, "Telescope::SlewToAltAz({0}, {1}) => {2}", Azimuth, Altitude, "Not implemented");

            // The parked check precedes the range checks, so a parked mount rejects even valid
            // coordinates with InvalidOperationException.
            if ((share.Read(ref pubvar.info) == true) && (pubvar.info.mount.Parking == 99))
                throw new ASCOM.InvalidOperationException("SlewToAltAz");

            // Azimuth 0 to 360 and altitude 0 to 90, both inclusive; negative altitudes are
            // refused.
            if (Azimuth < 0 || Azimuth > 360.0)
                throw new ASCOM.InvalidValueException("SlewToAltAz");
            if (Altitude < 0 || Altitude > 90.0)
                throw new ASCOM.InvalidValueException("SlewToAltAz");

            _TargetAzimuth = Azimuth;
            _TargetAltitude = Altitude;

            string TargetAz = utilities.DegreesToDMS(Azimuth, ":", ":", "");
            string TargetAlt = utilities.DegreesToDMS(Altitude, "*", ":", "");
            // Target and move go in one send: set azimuth, set altitude, then ':MS#' to start the
            // slew.
            string sReq = string.Format("#:Sz {0}#:Sa {1}#:MS#", TargetAz, TargetAlt);

            fl.WriteLine(LogType.DriverAccess, "Telescope::SlewToAltAz({0}, {1}) => {2}", Azimuth, Altitude, sReq);
            SendCommand(msgType.CMD_GENERAL, sReq);
            // Stamped after the send, so Slewing reports true for the settle time even before the
            // mount starts moving.
            _LastSlewSentTime = DateTime.Now;
        }

        // ok
        public void SlewToAltAzAsync(double Azimuth, double Altitude)
        {
            fl.WriteLine(LogType.DriverAccess, "Telescope::SlewToAltAzAsync({0}, {1}) => SlewToAltAz(Azimuth, Altitude)", Azimuth, Altitude);
            // Returns once the command is sent, just like the synchronous form.
            SlewToAltAz(Azimuth, Altitude);
        }

        // ok
        public void SlewToCoordinates(double RightAscension, double Declination)
        {
            if ((share.Read(ref pubvar.info) == true) && (pubvar.info.mount.Parking == 99))
                throw new ASCOM.InvalidOperationException("SlewToCoordinates");

            // RA 0 to 24 hours and Dec -90 to 90 degrees, inclusive; a rejected value leaves the
            // cached target unchanged.
            if (RightAscension < 0 || RightAscension > 24.0)
                throw new ASCOM.InvalidValueException("SlewToCoordinates");
            if (Declination < -90.0 || Declination > 90.0)
                throw new ASCOM.InvalidValueException("SlewToCoordinates");

            _TargetRightAscension = RightAscension;
            _TargetDeclination = Declination;

            // RA as hours:minutes:seconds; Dec as degrees '*' minutes ':' seconds.
            string TargetRA = utilities.HoursToHMS(RightAscension, ":", ":", "");
            string TargetDec = utilities.DegreesToDMS(Declination, "*", ":", "");
            // One send sets RA, sets Dec and starts the slew with ':MS#'.
            string sReq = string.Format("#:Sr {0}#:Sd {1}#:MS#", TargetRA, TargetDec);

            fl.WriteLine(LogType.DriverAccess, "Telescope::SlewToCoordinates({0}, {1}) => {2}", RightAscension, Declination, sReq);
            SendCommand(msgType.CMD_GENERAL, sReq);
            _LastSlewSentTime = DateTime.Now;
        }

        // ok
        public void SlewToCoordinatesAsync(double RightAscension, double Declination)
        {
            fl.WriteLine(LogType.DriverAccess, "Telescope::SlewToCoordinatesAsync({0}, {1}) => SlewToCoordinates(RightAscension, Declination)", RightAscension, Declination);
            // Returns once the command is sent, just like the synchronous form.
            SlewToCoordinates(RightAscension, Declination);
        }

        // ok
        public void SlewToTarget()
        {
            if ((share.Read(ref pubvar.info) == true) && (pubvar.info.mount.Parking == 99))
                throw new ASCOM.InvalidOperationException("SlewToTarget");

            // Slews to the target last sent to the mount: by the target setters, or by an earlier
            // slew or sync, which all send their coordinates.
            string sReq = string.Format("#:MS#");
            SendCommand(msgType.CMD_GENERAL, sReq);
            fl.WriteLine(LogType.DriverAccess, "Telescope::SlewToTarget() => {0}", sReq);
            // Stamped for Slewing's settle window, as in the other slews.
            _LastSlewSentTime = DateTime.Now;
        }

        // ok
        public void SlewToTargetAsync()
        {
            fl.WriteLine(LogType.DriverAccess, "Telescope::SlewToTargetAsync() => SlewToTarget()");
            SlewToTarget();
        }

        // ✚
        public bool Slewing
        {
            get
            {
                bool isRunning = false;

                if (share.Read(ref pubvar.info) == true)
                {
                    // An RA speed near 1 is treated as tracking: SpeedRA 1.0 gives 0 and 2.5 gives
                    // 1.5, neither a slew, while 3.5 gives 2.5 and counts as one. Dec has no
                    // tracking part, so any magnitude above 2 counts.
                    if (Math.Abs(pubvar.info.mount.SpeedRA - 1.0) > 2) // Also ok +- 0.5 
                    {
                        isRunning = true;
                    }
                    else if (Math.Abs(pubvar.info.mount.SpeedDEC) > 2.0) // Also ok +- 0.5 
                    {
                        isRunning = true;
                    }
                }

                bool bValue = isRunning;

                if (bValue == true)
                {
                    // Records the last time motion was seen; this happens only while a client
                    // polls.
                    _LastSlewtTime = DateTime.Now;
                }

                if (bValue == false)
                {
                    DateTime dtNow = DateTime.Now;

                    // With no motion seen, Slewing still stays true for the settle time after a
                    // slew command or after motion was last seen. A slew sent 2 s ago that shows
                    // no speed yet still reads true.
                    if ((_LastSlewSentTime + TimeSpan.FromSeconds(_SlewSettleTime)) >= dtNow)
                    {
                        bValue = true;
                    }
                    else if ((_LastSlewtTime + TimeSpan.FromSeconds(_SlewSettleTime)) >= dtNow)
                    {
                        bValue = true;
                    }
                }

                // Logs both values when the settle window changed the answer.
                if (bValue != isRunning)
                {
                    fl.WriteLine(LogType.DriverAccess, "Telescope::Slewing() Get => {0} => {1}", isRunning.ToString(), bValue.ToString());
                }
                else
                {
                    fl.WriteLine(LogType.DriverAccess, "Telescope::Slewing() Get => {0}", bValue.ToString());
                }

                // With no readable status block, only the two timers decide the result.
                return bValue;
            }
        }

        // ok
        public void SyncToAltAz(double Azimuth, double Altitude)
        {
            // Same parked guard and ranges as SlewToAltAz.
            if ((share.Read(ref pubvar.info) == true) && (pubvar.info.mount.Parking == 99))
                throw new ASCOM.InvalidOperationException("SyncToAltAz");

            if (Azimuth < 0 || Azimuth > 360.0)
                throw new ASCOM.InvalidValueException("SyncToAltAz");
            if (Altitude < 0 || Altitude > 90.0)
                throw new ASCOM.InvalidValueException("SyncToAltAz");

            _TargetAzimuth = Azimuth;
            _TargetAltitude = Altitude;

            string TargetAz = utilities.HoursToHMS(Azimuth, ":", ":", "");
            string TargetAlt = utilities.DegreesToDMS(Altitude, "*", ":", "");
            // ':CM#' syncs to the coordinates just set instead of slewing to them.
            string sReq = string.Format("#:Sz {0}#:Sa {1}#:CM#", TargetAz, TargetAlt);

            fl.WriteLine(LogType.DriverAccess, "Telescope::SyncToAltAz({0}, {1}) => {2}", Azimuth, Altitude, sReq);
            // No slew timer stamp here, since a sync doesn't move the mount.
            SendCommand(msgType.CMD_GENERAL, sReq);
        }

        // ok
        public void SyncToCoordinates(double RightAscension, double Declination)
        {
            if ((share.Read(ref pubvar.info) == true) && (pubvar.info.mount.Parking == 99))
                throw new ASCOM.InvalidOperationException("SyncToCoordinates");

            if (RightAscension < 0 || RightAscension > 24.0)
                throw new ASCOM.InvalidValueException("SlewToCoordinates");
            if (Declination < -90.0 || Declination > 90.0)
                throw new ASCOM.InvalidValueException("SlewToCoordinates");

            _TargetRightAscension = RightAscension;
            _TargetDeclination = Declination;

            string TargetRA = utilities.HoursToHMS(RightAscension, ":", ":", "");
            string TargetDec = utilities.DegreesToDMS(Declination, "*", ":", "");
            // Same as SlewToCoordinates but ends with ':CM#' to sync, and leaves the slew timer
            // untouched.
            string sReq = string.Format("#:Sr {0}#:Sd {1}#:CM#", TargetRA, TargetDec);

            fl.WriteLine(LogType.DriverAccess, "Telescope::SyncToCoordinates({0}, {1}) => {2}", RightAscension, Declination, sReq);
            SendCommand(msgType.CMD_GENERAL, sReq);
        }

        // ok
        public void SyncToTarget()
        {
            if ((share.Read(ref pubvar.info) == true) && (pubvar.info.mount.Parking == 99))
                throw new ASCOM.InvalidOperationException("SyncToTarget");

            // Syncs to whatever target the mount last received.
            string sReq = "#:CM#";
            fl.WriteLine(LogType.DriverAccess, "Telescope::SyncToTarget() => {0}", sReq);
            SendCommand(msgType.CMD_GENERAL, sReq);

            fl.WriteLine(LogType.DriverAccess, "Telescope::SyncToTarget() => {0}", sReq);
        }

        // ok
        public double TargetDeclination
        {
            get
            {
                fl.WriteLine(LogType.DriverAccess, "Telescope::TargetDeclination() Get => {0}", _TargetDeclination);
                // Cached value; it is 0.0 until a target is set or used.
                return _TargetDeclination;
            }
            set
            {
                // Setting a target sends it to the mount at once with ':Sd', so a later
                // SlewToTarget or SyncToTarget uses it.
                if (value < -90.0 || value > 90.0)
                    throw new ASCOM.InvalidValueException("SlewToCoordinates");

                _TargetDeclination = value;
                string sTargetDec = utilities.DegreesToDMS(_TargetDeclination, "*", ":", "");
                string sReq = string.Format("#:Sd {0}#", sTargetDec);
                fl.WriteLine(LogType.DriverAccess, "Telescope::TargetDeclination() Set <= {0} {1}", _TargetDeclination, sReq);
                SendCommand(msgType.CMD_GENERAL, sReq);
            }
        }

        // ok
        public double TargetRightAscension
        {
            get
            {
                fl.WriteLine(LogType.DriverAccess, "Telescope::TargetRightAscension() Get => {0}", _TargetRightAscension);
                return _TargetRightAscension;
            }
            set
            {
                // Same pattern for RA, sent with ':Sr'.
                if (value < 0 || value > 24.0)
                    throw new ASCOM.InvalidValueException("SlewToCoordinates");

                _TargetRightAscension = value;
                string sTargetRA = utilities.HoursToHMS(_TargetRightAscension, ":", ":", "");
                string sReq = string.Format("#:Sr {0}#", sTargetRA);
                fl.WriteLine(LogType.DriverAccess, "Telescope::TargetRightAscension() Set <= {0} {1}", _TargetRightAscension, sReq);
                SendCommand(msgType.CMD_GENERAL, sReq);
            }
        }

        public bool Tracking
        {
            get
            {
                fl.WriteLine(LogType.DriverAccess, "Telescope::Tracking() Get => {0}", _Tracking.ToString());

                // Motion detection uses the same thresholds as Slewing. While the mount is
                // slewing, tracking reads false; otherwise a TrackingStop of 0 means tracking.
                if (share.Read(ref pubvar.info) == true)
                {
                    // ~ asc detect tracking
                    bool isRunning = false;
                    if (Math.Abs(pubvar.info.mount.SpeedRA - 1) > 2) // 1 ok. +- 0.5 
                    {
                        isRunning = true;
                    }
                    else if (Math.Abs(pubvar.info.mount.SpeedDEC) > 2) //ok. +- 0.5 
                    {
                        isRunning = true;
                    }

                    if (isRunning == true)
                    {
                        return false;
                    }
                    else
                    {
                        return (pubvar.info.mount.TrackingStop == 0);
                    }
                }

                // The cached last-set value is returned only when the status block can't be read.
                return _Tracking;
            }
            set
            {
                _Tracking = value;
                fl.WriteLine(LogType.DriverAccess, "Telescope::Tracking() Set <= {0}", _Tracking.ToString());


                // The @ string keeps the backslash literal, so '#:\t0#' is sent to start tracking
                // and '#:\t1#' to stop it.
                if (_Tracking == true)
                {
                    SendCommand(msgType.CMD_GENERAL, @"#:\t0#");
                }
                else
                {
                    SendCommand(msgType.CMD_GENERAL, @"#:\t1#");
                }
            }
        }

        // ok
        public DriveRates TrackingRate
        {
            get
            {
                fl.WriteLine(LogType.DriverAccess, "Telescope::TrackingRate() Get => {0}", _TrackingRate.ToString());
                return _TrackingRate;
            }
            set
            {
                string sCmd = "";
                // Only a change is sent, and the cache starts at sidereal. Rates other than
                // sidereal, solar and lunar throw and leave the cache unchanged.
                if (_TrackingRate != value)
                {
                    if (value == DriveRates.driveSidereal)
                    {
                        sCmd = @":\T0#";
                    }
                    else if (value == DriveRates.driveSolar)
                    {
                        sCmd = @":\T1#";
                    }
                    else if (value == DriveRates.driveLunar)
                    {
                        sCmd = @":\T2#";
                    }
                    else
                    {
                        throw new ASCOM.PropertyNotImplementedException("TrackingRate", true);
                    }

                    _TrackingRate = value;
                }

                fl.WriteLine(LogType.DriverAccess, "Telescope::TrackingRate() Set <= {0}, {1}", _TrackingRate.ToString(), sCmd);

                // Empty when the rate didn't change, so nothing is sent.
                if (sCmd.Length > 0)
                {
                    SendCommand(msgType.CMD_GENERAL, sCmd);
                }
            }
        }

        // ✚
        public ITrackingRates TrackingRates
        {
            get
            {
                // Each offered rate is written to the log on one line after the type name.
                ITrackingRates t = new TrackingRates();
                fl.Write(LogType.DriverAccess, "Telescope::TrackingRates() Get => {0} / ", t.ToString()); // DriveRates[]
                foreach (DriveRates d in t)
                {
                    fl.Write(LogType.Info, "{0}, ", d.ToString());
                }
                fl.WriteLine(LogType.Info, "");
                return t;
            }
        }

        // ok
        public DateTime UTCDate
        {
            get
            {
                // Returns the PC's UTC clock; the mount's own time is not read.
                DateTime ret = DateTime.UtcNow;
                fl.WriteLine(LogType.DriverAccess, "Telescope::UTCDate() Get => {0}  m/d/y h:m:s", string.Format("{0:MM/dd/yy HH:mm:ss}", ret));
                return ret;
            }
            set
            {
                fl.WriteLine(LogType.Info, "Telescope::UTCDate Set before :", value.ToString());
                // Shifts the given time by the Util time zone offset in hours: an offset of -1
                // adds 3600 seconds, an offset of 5 subtracts 18000.
                value = value.AddSeconds(0 - (utilities.TimeZoneOffset * 3600));
                fl.WriteLine(LogType.Info, "Telescope::UTCDate Set after : ", value.ToString());

                // my new format, only compatible with NexSoftware app
                string timeZone = string.Format("#:SG{0}#", utilities.TimeZoneOffset);
                // The date is sent as month/day/two-digit year, the year taken modulo 2000; the
                // time as hours:minutes:seconds.
                string dateString = string.Format("#:SC {0:00}/{1:00}/{2:00}#", value.Month, value.Day, value.Year % 2000);
                string timeString = string.Format("#:SL {0:00}:{1:00}:{2:00}#", value.Hour, value.Minute, value.Second);

                fl.WriteLine(LogType.DriverAccess, "Telescope::UTCDate() Set <= {0}", timeZone + dateString + timeString);

                // Zone, date and time go in one send, zone first.
                SendCommand(msgType.CMD_GENERAL, timeZone + dateString + timeString);
            }
        }

        // ok
        public void Unpark()
        {
            string sReq = "#:hP0#"; // :hP0# Unpark Telescope command:
            fl.WriteLine(LogType.DriverAccess, "Telescope::Unpark() => {0}", sReq);
            // Sent without the Parking guard used by slews and syncs.
            SendCommand(msgType.CMD_GENERAL, sReq);
        }

        #region ASCOM Registration

        // Register or unregister driver for ASCOM. This is harmless if already
        // registered or unregistered. 
        //
        private static void RegUnregASCOM(bool bRegister)
        {
            // The driver is registered under the Telescope device type with driverID, the same key
            // ReadProfile and WriteProfile use for their values.
            using (var P = new ASCOM.Utilities.Profile())
            {
                P.DeviceType = "Telescope";

                if (bRegister)
                {
                    // Registers the driver ID with the Chooser description.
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
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            // Runs when this class is registered for COM, adding the driver to the Chooser.
            RegUnregASCOM(true);
        }

        /// <summary>
        /// This function unregisters the driver from the ASCOM Chooser and
        /// is called automatically whenever this class is unregistered from COM Interop.
        /// </summary>
        /// <param name="t">Type of the class being registered, not used.</param>
        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            // Runs when the class is unregistered from COM, removing the Chooser entry.
            RegUnregASCOM(false);
        }
        #endregion ASCOM Registration

        #region private properties and methods

        /// <summary>
        /// Connection state belongs to the link object; nothing here tracks it separately.
        /// </summary>
        private bool _IsConnected => serial._IsConnected;

        /// <summary>
        /// Used only by the three Command methods.
        /// </summary>
        private void CheckConnected(string message)
        {
            if (!_IsConnected)
            {
                throw new ASCOM.NotConnectedException(message);
            }
        }

        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        internal void ReadProfile()
        {
            fl.WriteLine(LogType.Base, "Telescope::ReadProfile()");

            using (var p = new ASCOM.Utilities.Profile())
            {
                p.DeviceType = "Telescope";

                // Each value defaults to the current static value, so a missing entry keeps what
                // the field already holds. Convert.ToBoolean throws FormatException on text other
                // than True or False in any case.
                string logTypeText = p.GetValue(driverID, logType_ProfileName, string.Empty, logType.ToString());
                string useConsoleText = p.GetValue(driverID, useConsole_ProfileName, string.Empty, useConsole.ToString());
                string isWifiText = p.GetValue(driverID, isWifi_ProfileName, string.Empty, isWifi.ToString());
                string reconnectText = p.GetValue(driverID, Reconnect_ProfileName, string.Empty, comReconnect.ToString());

                logType = MyUtil.LogTypeFromString(logTypeText);
                useConsole = Convert.ToBoolean(useConsoleText);
                isWifi = Convert.ToBoolean(isWifiText);
                comReconnect = Convert.ToBoolean(reconnectText);

                // Port and address default the same way; comPortSpeed is not read here.
                comPort = p.GetValue(driverID, comPort_ProfileName, string.Empty, comPort);

                ipAddr = p.GetValue(driverID, ipAddr_ProfileName, string.Empty, ipAddr);

                // Re-inits the logger so a changed level or console flag takes effect before the
                // settings are logged.
                fl.Init(appName, logType, useConsole);

                fl.WriteLine(LogType.Info, "  {0}/{1}/{2} = '{3}'", p.DeviceType, driverID, isWifi_ProfileName, isWifi.ToString());
                fl.WriteLine(LogType.Info, "  {0}/{1}/{2} = '{3}'", p.DeviceType, driverID, comPort_ProfileName, comPort);
                fl.WriteLine(LogType.Info, "  {0}/{1}/{2} = '{3}'", p.DeviceType, driverID, ipAddr_ProfileName, ipAddr);
                fl.WriteLine(LogType.Info, "  {0}/{1}/{2} = '{3}'", p.DeviceType, driverID, Reconnect_ProfileName, comReconnect.ToString());
                fl.WriteLine(LogType.Info, "  {0}/{1}/{2} = '{3}'", p.DeviceType, driverID, logType_ProfileName, logType);
                fl.WriteLine(LogType.Info, "  {0}/{1}/{2} = '{3}'", p.DeviceType, driverID, useConsole_ProfileName, useConsole.ToString());
            }
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal void WriteProfile()
        {
            fl.WriteLine(LogType.Base, "Telescope::WriteProfile()");

            using (Profile p = new Profile())
            {
                p.DeviceType = "Telescope";

                // Only the active mode's fields are written: network mode saves the address,
                // serial mode the port and the reconnect flag, so the other mode's stored values
                // stay as they were.
                p.WriteValue(driverID, isWifi_ProfileName, isWifi.ToString());

                if (isWifi == true)
                {
                    p.WriteValue(driverID, ipAddr_ProfileName, ipAddr.ToString());
                }
                else
                {
                    p.WriteValue(driverID, comPort_ProfileName, comPort.ToString());
                    p.WriteValue(driverID, Reconnect_ProfileName, comReconnect.ToString());
                }

                p.WriteValue(driverID, logType_ProfileName, logType.ToString());
                p.WriteValue(driverID, useConsole_ProfileName, useConsole.ToString());

                // Applies the possibly changed log level to the running logger.
                fl.Level(logType);

                fl.WriteLine(LogType.Info, "  {0}/{1}/{2} = '{3}'", p.DeviceType, driverID, isWifi_ProfileName, isWifi.ToString());
                fl.WriteLine(LogType.Info, "  {0}/{1}/{2} = '{3}'", p.DeviceType, driverID, ipAddr_ProfileName, ipAddr);
                fl.WriteLine(LogType.Info, "  {0}/{1}/{2} = '{3}'", p.DeviceType, driverID, comPort_ProfileName, comPort);
                fl.WriteLine(LogType.Info, "  {0}/{1}/{2} = '{3}'", p.DeviceType, driverID, Reconnect_ProfileName, comReconnect.ToString());
                fl.WriteLine(LogType.Info, "  {0}/{1}/{2} = '{3}'", p.DeviceType, driverID, logType_ProfileName, logType);
                fl.WriteLine(LogType.Info, "  {0}/{1}/{2} = '{3}'", p.DeviceType, driverID, useConsole_ProfileName, useConsole.ToString());
            }
        }

        private bool LaunchServerApp()
        {
            fl.Write(LogType.Base, "Telescope::LaunchServerApp()");

            // Detection is by process name only; any process with that name counts as the running
            // server.
            Process[] p = Process.GetProcessesByName("ASCOM.TitanTCS.Server");
            if (p.Length >= 1)
            {
                fl.WriteLine(LogType.Info, " => Good! Server is already running.");
                // This is the only path that returns true.
                return true;
            }

            // On a 64-bit OS the x86 program folder is used, otherwise the regular one; the fixed
            // ASCOM telescope subfolder is appended next.
            string porgramFolder = Environment.GetEnvironmentVariable("ProgramFiles(x86)");
            if (Environment.Is64BitOperatingSystem == false)
            {
                porgramFolder = Environment.GetEnvironmentVariable("ProgramFiles");
            }

            string serverApp = porgramFolder + @"\Common Files\ASCOM\telescope" + @"\ASCOM.TitanTCS.Server.exe";
            ProcessStartInfo prs = new ProcessStartInfo();
            prs.CreateNoWindow = false;
            prs.UseShellExecute = true;
            prs.FileName = serverApp;
            prs.WindowStyle = ProcessWindowStyle.Normal;
            // Arguments are 'ascom' followed by the log type and console flag, so the server logs
            // the same way as the driver.
            prs.Arguments = @"ascom " + logType.ToString() + " " + useConsole.ToString();
            fl.Write(LogType.Info, " => Run : {0} {1}", serverApp, prs.Arguments);

            try
            {
                // Disposing the Process object releases only its handle; the started server keeps
                // running.
                using (Process process = System.Diagnostics.Process.Start(prs))
                {
                    fl.WriteLine(LogType.Info, " => Good, Started!");
                }
            }
            catch (System.Exception e)
            {
                // A launch failure is logged, not thrown, so the Connected setter carries on and
                // the link open decides the outcome.
                fl.WriteLine(LogType.Info, "Fail : Server Launching Error = {0}", e.ToString());
                return false;
            }

            return false;
        }

        # endregion private properties and methods

        internal static void LogMessage(string identifier, string message, params object[] args)
        {
            // Returns at once without writing anything; the instance logger fl does the actual
            // logging.
            return;
        } // LogMessage
    }
}
