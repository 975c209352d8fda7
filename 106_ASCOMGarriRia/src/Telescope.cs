/*
 * Implements the ASCOM ITelescopeV3 driver by passing almost every call to a TcpCom object
 * obtained at field initialisation. Connection and park state are read from that object rather
 * than kept here. This object keeps slew targets with validity flags, a home-search state machine,
 * guide rates, a tracking rate and a flag for MoveAxis motion. The synchronous slews poll device
 * status every 50 ms for up to three minutes, and every position read also advances home
 * detection. Time and sidereal calculations convert the device's local clock using the device's
 * time zone, and the COM register and unregister hooks add or remove the Chooser entry.
 */
using System;
using System.Collections;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;

using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System.Windows.Forms;
using System.Reflection;
using System.Threading;
using System.Diagnostics;

namespace ASCOM.GarriRia
{
    //
    // Your driver's DeviceID is ASCOM.GarriRia.Telescope
    //
    // The Guid attribute sets the CLSID for ASCOM.GarriRia.Telescope
    // The ClassInterface/None attribute prevents an empty interface called
    // _GarriRia from being created and used as the [default] interface
    //
    /// <summary>
    /// ASCOM Telescope Driver for GarriRia.
    /// </summary>
    [Guid("5ff59c26-4deb-4e56-9cdf-60eafe326508")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Telescope : ITelescopeV3
    {
        /// <summary>
        /// ASCOM DeviceID (COM ProgID) for this driver.
        /// The DeviceID is used by ASCOM applications to load the driver at runtime.
        /// </summary>
        internal static string driverID = "ASCOM.GarriRia.Telescope";
        /// <summary>
        /// Driver description that displays in the ASCOM Chooser.
        /// </summary>
        private static string driverDescription = "ASCOM Driver for Northwind WirelessUnit.";

        //for Profile class
        internal static string ipAddresDefault = "192.168.0.x";
        /// <summary>
        /// Profile value name under which WriteProfile stores tcpcom.strUrl and ReadProfile looks
        /// it up, scoped by driverID and the Telescope device type.
        /// </summary>
        internal static string ipAddressProfileName = "IP Address";

        /// <summary>
        /// One AxisRates per TelescopeAxes value, at index 0 for primary, 1 for secondary and 2 for
        /// tertiary; filled in the constructor and returned by AxisRates().
        /// </summary>
        private readonly AxisRates[] _axisRates;

        /// <summary>
        /// Slew and sync target coordinates, RA in hours from 0 to 24 and Dec in degrees from -90
        /// to 90; they count only when the matching flag below is true.
        /// </summary>
        private double dRaTarget;
        private double dDecTarget;
        /// <summary>
        /// Target validity flags: the Target setters clear them before validating and set them on
        /// in-range input; SlewToTarget, SlewToTargetAsync and SyncToTarget require both to be set.
        /// </summary>
        private bool bRaTarget;
        private bool bDecTarget;

        //
        // Constructor - Must be public for COM registration!
        //
        /// <summary>
        /// Initializes a new instance of the <see cref="GarriRia"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public Telescope()
        {
            // The logger is a static field shared by every instance, so constructing a second
            // driver replaces the logger that LogMessage and Tracking use for all of them.
            tl = new TraceLogger("", "GarriRia");
            ReadProfile();
            tl.LogMessage("Telescope", "Starting initialisation");

            connectedState = false; // Initialise connected to false
            utilities = new Util(); //Initialise util object
            astroUtilities = new AstroUtils(); // Initialise astro utilities object

            tl.LogMessage("Telescope", "Completed initialisation");

            // Three entries so that AxisRates() can index by axis; the order here must match the
            // switch in that method.
            _axisRates = new AxisRates[3];
            _axisRates[0] = new AxisRates(TelescopeAxes.axisPrimary);
            _axisRates[1] = new AxisRates(TelescopeAxes.axisSecondary);
            _axisRates[2] = new AxisRates(TelescopeAxes.axisTertiary);
            // Sidereal is the starting rate; the TrackingRate setter only ever changes this local
            // field.
            mTrackingRates = new TrackingRates();
            nTrackingRate = DriveRates.driveSidereal;

            // DriverInfo reports the file product version captured here, and the same string is
            // copied into tcpcom; it can differ from the assembly Major.Minor that DriverVersion
            // returns.
            FileVersionInfo fileVersionInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location);
            strVersion = fileVersionInfo.ProductVersion;
            tcpcom.strVersion = strVersion;

            // Home state starts cleared, so AtHome stays false until FindHome sets bGoHome and a
            // later status read sees that the goto has finished.
            bTracking = false;
            bGoHome = false;
            bAtHome = false;
            bRaTarget = false;
            bDecTarget = false;
            // Whether log output is saved depends on tcpcom.bSaveLog as it stands when this
            // instance is built.
            SysLog.StartLog(tcpcom.bSaveLog);
        }



        #region ASCOM Registration

        // Register or unregister driver for ASCOM. This is harmless if already
        // registered or unregistered. 
        //
        /// <summary>
        /// Register or unregister the driver with the ASCOM Platform.
        /// This is harmless if the driver is already registered/unregistered.
        /// </summary>
        /// <param name="bRegister">If <c>true</c>, registers the driver, otherwise unregisters it.</param>
        private static void RegUnregASCOM(bool bRegister)
        {
            // Profile entries are keyed by device type plus driverID, so the type must be set
            // before Register or Unregister.
            using (var P = new ASCOM.Utilities.Profile())
            {
                P.DeviceType = "Telescope";					//  Requires Helper 5.0.3 or later
                if (bRegister)
                {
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
        /// <remarks>
        /// This method typically runs in two distinct situations:
        /// <list type="numbered">
        /// <item>
        /// In Visual Studio, when the project is successfully built.
        /// For this to work correctly, the option <c>Register for COM Interop</c>
        /// must be enabled in the project settings.
        /// </item>
        /// <item>During setup, when the installer registers the assembly for COM Interop.</item>
        /// </list>
        /// This technique should mean that it is never necessary to manually register a driver with ASCOM.
        /// </remarks>
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            // The Type argument is ignored; both COM hooks go through RegUnregASCOM.
            RegUnregASCOM(true);
        }

        /// <summary>
        /// This function unregisters the driver from the ASCOM Chooser and
        /// is called automatically whenever this class is unregistered from COM Interop.
        /// </summary>
        /// <param name="t">Type of the class being registered, not used.</param>
        /// <remarks>
        /// This method typically runs in two distinct situations:
        /// <list type="numbered">
        /// <item>
        /// In Visual Studio, when the project is cleaned or prior to rebuilding.
        /// For this to work correctly, the option <c>Register for COM Interop</c>
        /// must be enabled in the project settings.
        /// </item>
        /// <item>During uninstall, when the installer unregisters the assembly from COM Interop.</item>
        /// </list>
        /// This technique should mean that it is never necessary to manually unregister a driver from ASCOM.
        /// </remarks>
        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            RegUnregASCOM(false);
        }

        #endregion
        #region ITelescope Implementation

        public void SetupDialog()
        {
            // The form is given this instance. Only an OK result writes the profile, so Cancel
            // leaves the stored settings unchanged; WriteProfile saves tcpcom.strUrl as it stands
            // once the dialog has closed.
            using (SetupDialogForm F = new SetupDialogForm(this))
            {
                var result = F.ShowDialog();
                if (result == DialogResult.OK)
                {
                    WriteProfile(); // Persist device configuration values to the ASCOM Profile store
                }
            }

        }

        public ArrayList SupportedActions
        {
            get
            {
                // Returns a new empty list on each call, so clients see no custom actions, in line
                // with Action always throwing.
                return new ArrayList();
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            // Logged before throwing so that the driver log records which unsupported call a
            // client made.
            SysLog.WriteLog(0, "Action", "NotImplementedException");
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        public void CommandBlind(string command, bool raw)
        {
            SysLog.WriteLog(0, "CommandBlind", "NotImplementedException");
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            SysLog.WriteLog(0, "CommandBool", "NotImplementedException");
            throw new ASCOM.MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw)
        {
            SysLog.WriteLog(0, "CommandString", "NotImplementedException");
            throw new ASCOM.MethodNotImplementedException("CommandString");
        }

        public void Dispose()
        {
            // Clean up the trace logger and util objects
            try
            {
                // tl is static, so clearing it here stops logging through LogMessage and Tracking
                // for every instance until a constructor creates a new logger.
                if (tl != null)
                {
                    tl.Enabled = false;
                    tl.Dispose();
                    tl = null;
                }
                // Exceptions are swallowed by the empty catch. A second Dispose, which finds
                // utilities already null, therefore returns quietly instead of throwing.
                utilities.Dispose();
                utilities = null;
                astroUtilities.Dispose();
                astroUtilities = null;
            }
            catch { }
        }

        public bool Connected
        {
            get
            {
                // Connection state is read from and written to tcpcom.bConnect; no copy is kept
                // here, so every driver sharing that tcpcom object sees the same value.
                return tcpcom.bConnect;
            }
            set
            {
                string str = (value) ? "true" : "false";
                SysLog.WriteLog(0, "Set Connected", str);
                tcpcom.bConnect = value;
            }
        }

        public string Description
        {
            get
            {
                return driverDescription;
            }
        }

        public string DriverInfo
        {
            get
            {
                return "ASCOM Northwind StarBookTEN Telescope driver " + strVersion;
            }
        }

        public string DriverVersion
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                return String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
            }
        }

        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                return Convert.ToInt16("3");
            }
        }

        public string Name
        {
            get
            {
                return "StarBookTEN";
            }
        }

        public void AbortSlew()
        {
            // A parked mount rejects the abort with ParkedException before any command is sent.
            if (tcpcom.bPark)
            {
                throw new ASCOM.ParkedException("AbortSlew");
            }
            // Stop halts motion, then ReStartTracking calls tcpcom.Start and sets bTracking, so an
            // abort leaves the mount tracking.
            tcpcom.Stop();
            ReStartTracking();
        }

        /// <summary>
        /// Shared by AbortSlew and the site latitude and longitude setters; each one calls this
        /// after changing motion or place.
        /// </summary>
        private void ReStartTracking()
        {
            tcpcom.Start();
            bTracking = true;
        }

        public AlignmentModes AlignmentMode
        {
            get
            {
                return AlignmentModes.algGermanPolar;
            }
        }

        public double Altitude
        {
            get
            {
                double alt, az;
                // Altitude and Azimuth each make a full GetAltAz request and discard the other
                // value, so reading both costs two device queries.
                tcpcom.GetAltAz(out alt, out az);
                SysLog.WriteLog(0, "Altitude", "alt:" + alt);
                return alt;
            }
        }

        public double ApertureArea
        {
            get
            {
                return 1;
            }
        }

        public double ApertureDiameter
        {
            get
            {
                return 1;
            }
        }

        public bool AtHome
        {
            get
            {
                // Only the goto flag from status matters here; if GetStatus fails, CheckAtHome is
                // skipped and the previous bAtHome is returned.
                double ra = 0, dec;
                string strRet;
                bool bgoto = false;
                if (tcpcom.GetStatus(out ra, out dec, out bgoto, out strRet, true))
                {
                    CheckAtHome(bgoto);
                }
                return bAtHome;
            }
        }

        /// <summary>
        /// Completes a home search. While bGoHome is set, a status with no goto in progress marks
        /// the mount at home and ends the search. For example, after FindHome a read during motion
        /// gives bgoto true and bAtHome false; a later read with bgoto false sets bAtHome true and
        /// clears bGoHome. From then on bAtHome stays true until a slew or FindHome clears it.
        /// </summary>
        private void CheckAtHome(bool bgoto)
        {
            if (bGoHome)
            {
                bAtHome = !bgoto;
                if (bAtHome)
                {
                    bGoHome = false;
                }
            }
        }


        public bool AtPark
        {
            get
            {
                return tcpcom.bPark;
            }
        }

        /// <summary>
        /// Any axis other than primary or secondary, including values outside the enum, returns the
        /// tertiary entry instead of throwing.
        /// </summary>
        public IAxisRates AxisRates(TelescopeAxes Axis)
        {
            switch (Axis)
            {
                case TelescopeAxes.axisPrimary:
                    return _axisRates[0];
                case TelescopeAxes.axisSecondary:
                    return _axisRates[1];
                default:
                    return _axisRates[2];
            }
        }

        public double Azimuth
        {
            get
            {
                double alt, az;
                tcpcom.GetAltAz(out alt, out az);
                SysLog.WriteLog(0, "Azimuth", "az:" + az);
                return az;
            }
        }

        public bool CanFindHome
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Only the primary and secondary axes can move; values outside the three enum members
        /// throw and report 0 to 2 as the valid range.
        /// </summary>
        public bool CanMoveAxis(TelescopeAxes Axis)
        {
            switch (Axis)
            {
                case TelescopeAxes.axisPrimary:
                    return true;
                case TelescopeAxes.axisSecondary:
                    return true;
                case TelescopeAxes.axisTertiary:
                    return false;
                default:
                    throw new InvalidValueException("CanMoveAxis", Axis.ToString(), "0 to 2");
            }
        }

        public bool CanPark
        {
            get
            {
                return true;
            }
        }

        public bool CanPulseGuide
        {
            get
            {
                return true;
            }
        }

        public bool CanSetDeclinationRate
        {
            get
            {
                return false;
            }
        }

        public bool CanSetGuideRates
        {
            get
            {
                return true;
            }
        }

        public bool CanSetPark
        {
            get
            {
                return true;
            }
        }

        public bool CanSetPierSide
        {
            get
            {
                return false;
            }
        }

        public bool CanSetRightAscensionRate
        {
            get
            {
                return false;
            }
        }

        public bool CanSetTracking
        {
            get
            {
                return false;
            }
        }

        public bool CanSlew
        {
            get
            {
                return true;
            }
        }

        public bool CanSlewAltAz
        {
            get
            {
                return false;
            }
        }

        public bool CanSlewAltAzAsync
        {
            get
            {
                return false;
            }
        }

        public bool CanSlewAsync
        {
            get
            {
                return true;
            }
        }

        public bool CanSync
        {
            get
            {
                return true;
            }
        }

        public bool CanSyncAltAz
        {
            get
            {
                return false;
            }
        }

        public bool CanUnpark
        {
            get
            {
                return true;
            }
        }

        public double Declination
        {
            get
            {
                double ra;
                double dec = 0;
                string strRet;
                bool bgoto = false;
                // Every RA or Dec read also feeds CheckAtHome, so a client that only polls
                // position still completes home detection without reading AtHome. If GetStatus
                // fails, dec is returned as the call left it.
                if (tcpcom.GetStatus(out ra, out dec, out bgoto, out strRet, true))
                {
                    CheckAtHome(bgoto);
                }
                return dec;
            }
        }

        public double DeclinationRate
        {
            get
            {
                return 0;
            }
            set
            {
                SysLog.WriteLog(0, "DeclinationRate", "PropertyNotImplementedException");
                throw new ASCOM.PropertyNotImplementedException("DeclinationRate", true);
            }
        }

        /// <summary>
        /// Pier side is computed by tcpcom from the given coordinates; no range check is made here.
        /// </summary>
        public PierSide DestinationSideOfPier(double RightAscension, double Declination)
        {
            return tcpcom.CalcSideOfPier(RightAscension, Declination);
        }

        public bool DoesRefraction
        {
            get
            {
                return false;
            }
            set
            {
                SysLog.WriteLog(0, "DoesRefraction_s", "PropertyNotImplementedException");
                throw new ASCOM.PropertyNotImplementedException("DoesRefraction", true);
            }

        }

        public EquatorialCoordinateType EquatorialSystem
        {
            get
            {
                // GetRadecType fills bTopo: false maps to local topocentric and true maps to
                // J2000.
                bool bTopo=false;
                tcpcom.GetRadecType(ref bTopo);
                if (bTopo == false)
                {
                    return EquatorialCoordinateType.equLocalTopocentric;
                }
                return EquatorialCoordinateType.equJ2000;
            }
        }

        public void FindHome()
        {
            // A parked mount throws before any home state changes.
            if (tcpcom.bPark)
            {
                throw new ASCOM.ParkedException("FindHome");
            }
            // bAtHome is cleared and bGoHome set before Home is sent, so CheckAtHome treats the
            // next goto-free status as arrival at home.
            bAtHome = false;
            bGoHome = true;
            tcpcom.Home();
            bTracking = false;
        }

        public double FocalLength
        {
            get
            {
                return 1;
            }
        }

        public double GuideRateDeclination
        {
            get
            {
                return dDeclinationRate;
            }
            set
            {
                // The device takes both guide rates in one SetPulseSpeed call, so setting the Dec
                // rate resends the stored RA rate too; both are 0 until set. A failure is only
                // logged, never thrown, and the local value is kept either way.
                dDeclinationRate = value;
                string strRet="SetPulseSpeed: ";
                if (tcpcom.SetPulseSpeed(dRightAscensionRate, dDeclinationRate))
                {
                    strRet += "<!--OK-->";
                }
                else
                {
                    strRet += "Error";
                }
                SysLog.WriteLog(0, "GuideRateDeclination", strRet);
            }
        }

        public double GuideRateRightAscension
        {
            get
            {
                return dRightAscensionRate;
            }
            set
            {
                // Mirror of the Dec setter: the new RA rate is sent together with the currently
                // stored Dec rate.
                dRightAscensionRate = value;          
                string strRet = "SetPulseSpeed: ";
                if (tcpcom.SetPulseSpeed(dRightAscensionRate, dDeclinationRate))
                {
                    strRet += "<!--OK-->";
                }
                else
                {
                    strRet += "Error";
                }
                SysLog.WriteLog(0, "GuideRateRightAscension" , strRet);
            }
        }

        public bool IsPulseGuiding
        {
            get
            {
                bool bPulse=false;
                // GetGuideStatus fills bPulse by reference; if the call leaves it untouched, the
                // property reports false.
                tcpcom.GetGuideStatus(ref bPulse);
                return bPulse;
            }
        }

        public void MoveAxis(TelescopeAxes Axis, double Rate)
        {
            string str = "axis:" + Axis.ToString() + ", rate:" + Rate.ToString();
            SysLog.WriteLog(0, "MoveAxis", str);
            // The tertiary axis is rejected before the park check, so it throws
            // MethodNotImplemented even when the mount is parked.
            if (Axis == TelescopeAxes.axisTertiary)
            {
                SysLog.WriteLog(0, "MoveAxis", "NotImplementedException" );
                throw new ASCOM.MethodNotImplementedException("MoveAxis Tertiary");
            }
            if (tcpcom.bPark)
            {
                str = str + ", tcpcom.bPark:" + tcpcom.bPark.ToString();
                SysLog.WriteLog(0, "MoveAxis OK.", str );
                throw new ASCOM.ParkedException("MoveAxis");
            }
            // Nonzero rates, in ASCOM degrees per second, must have a magnitude between
            // 0.002083333 and 2.083333333, widened on both sides by maxdiff so that values rounded
            // near the limits still pass. For example, -1.0 passes while 0.001 and 3.0 throw; zero
            // always passes and means stop.
            double maxdiff = 0.000000000100;
            if (Rate != 0.0)
            {
                if (Math.Abs(Rate) < 0.002083333 - maxdiff || Math.Abs(Rate) > 2.083333333 + maxdiff)
                {
                    throw new ASCOM.InvalidValueException("MoveAxis");
                }
            }
            // bMoveAxis feeds Slewing and is updated only when tcpcom accepts the command, so a
            // rejected call keeps the previous motion state and throws InvalidValueException.
            if (tcpcom.MoveAxis(Axis, Rate))
            {
                bMoveAxis = (Rate != 0.0);
                str = str + ", bMoveAxis:" + bMoveAxis.ToString();
                SysLog.WriteLog(0, "MoveAxis OK.", str);
                return;
            }
            SysLog.WriteLog(0, "MoveAxis_tcpcom", "InvalidValueException:" + Rate.ToString());
            throw new ASCOM.InvalidValueException("MoveAxis");
        }

        public void Park()
        {
            // Park, Unpark and SetPark go straight to tcpcom without checks; AtPark and the
            // ParkedException guards elsewhere read tcpcom.bPark.
            tcpcom.Park();
        }

        public void PulseGuide(GuideDirections Direction, int Duration)
        {
            if (tcpcom.bPark)
            {
                throw new ASCOM.ParkedException("PulseGuide");
            }
            // Direction is sent as its integer value, guideNorth 0 through guideWest 3, with
            // Duration in milliseconds. A MovePulse failure is logged but not reported to the
            // caller.
            string str = "Dir:" + ((int)Direction).ToString() + ", ms:" + Duration.ToString();
            SysLog.WriteLog(0, "PulseGuide", str);
            string strRet = "MovePluse: ";
            if (tcpcom.MovePulse((int)Direction, Duration))
            {
                strRet += "<!--OK-->";
            }
            else
            {
                strRet += "Error";
            }
            SysLog.WriteLog(0, "PulseGuide", strRet);
        }

        public double RightAscension
        {
            get
            {
                double ra=0;
                double dec=0;
                string strRet;
                bool bgoto=false;
                if (tcpcom.GetStatus(out ra, out dec, out bgoto, out strRet, true))
                {
                    CheckAtHome(bgoto);
                }
                return ra;
            }
        }

        public double RightAscensionRate
        {
            get
            {
                return 0;
            }
            set
            {
                SysLog.WriteLog(0, "RightAscensionRate", "PropertyNotImplementedException");
                throw new ASCOM.PropertyNotImplementedException("RightAscensionRate", true);
            }
        }

        public void SetPark()
        {
            tcpcom.SetPark();
        }

        public PierSide SideOfPier
        {
            get
            {
                return tcpcom.GetPierSide();
            }
            set
            {
                throw new ASCOM.PropertyNotImplementedException("SideOfPier", true);
            }
        }

        public double SiderealTime
        {
            get
            {
                double sidereal_time = 0;
                double longitude;
                double timez;
                double latitude;
                // Needs both the place and the device time; if either fetch fails, the property
                // returns 0. The device clock is local time, so the time zone is passed along for
                // the conversion to GMT.
                if (tcpcom.GetPlace(out longitude, out latitude, out timez))
                {
                    DateTime date;
                    date = new DateTime();
                    if (tcpcom.GetTime(ref date))
                    {
                        sidereal_time = getSiderealTime(date, longitude, timez);
                        string str = sidereal_time.ToString() + " " + date.ToString("yyyy/MM/dd HH:mm:ss") + " tmz=" + timez.ToString();
                        SysLog.WriteLog(0, "get SiderealTime", str);
                    }
                }
                return sidereal_time;
            }
        }

        // 恆星時を求める 時差timez込の時間を引数に渡す
        private double getSiderealTime(DateTime tm, double longitude, double timezone)
        {
            // GMTに変換
            DateTime gmt = tm.AddHours(-timezone);

            //年月日時分わける
            int year = gmt.Year;
            int month = gmt.Month;
            int day = gmt.Day;
            int hour = gmt.Hour;
            int min = gmt.Minute;
            int sec = gmt.Second;

            // 計算しやすいように調整　
            if (month <= 2)
            {
                // January and February are counted as months 13 and 14 of the previous year, so
                // the 30.59*(month-2) term gives a continuous day count with the leap day at the
                // end of the counted year.
                month = month + 12;
                year = year - 1;
            }

            // 通日を求める
            double day_no = ((int)(365.25 * year)) + year / 400 - year / 100 + ((int)(30.59 * (month - 2))) + day;

            // Ｔを求める
            day_no += 1721088.5 + hour / 24.0 + min / 1440.0 + sec / 86400.0;
            // day_no is now the Julian date, and T counts days from JD 2440000.5. Worked example:
            // GMT 2000-01-01 00:00 becomes year 1999, month 13, giving 730134 + 4 - 19 + 336 + 1 +
            // 1721088.5 = 2451544.5, so T = 11544.
            double T = day_no - 2440000.5;

            // グリニッジ時を求める
            double Tu = 0.671262 + 1.0027379094 * T;

            // 今度は０～２４の範囲に抑える
            int n = (int)Tu;
            // Tu counts sidereal days, and keeping only its fraction times 24 gives Greenwich
            // sidereal hours. Continuing the example: Tu = 0.671262 + 1.0027379094 * 11544 ≈
            // 11576.2777, and 0.2777 * 24 ≈ 6.66 h.
            Tu = Tu - n;          // 24以下の端数時間の部分
            Tu = Tu * 24;

            //恐らく、一度２４以上とか、負の値になるので、0～24の範囲になるように調整。
            Tu = Tu + (longitude / 15.0);
            // Adding longitude/15, east positive, gives local hours. Tu starts between 0 and 24
            // and longitude lies within ±180, so one correction brings it back into range. For
            // example, 6.66 + 135/15 = 15.66 stays as it is, while 6.66 - 120/15 = -1.34 becomes
            // 22.66.
            if (Tu < 0) Tu = Tu + 24.0;
            if (Tu > 24) Tu = Tu - 24.0;

            return Tu;
        }
        public double SiteElevation
        {
            get
            {
                return dElevation;
            }
            set
            {
                // Elevation is checked against -300 to 10000 metres and kept only in this object;
                // nothing is sent to the device, and the getter returns 0 until a value is set.
                if (value < -300.0 || value > 10000.0)
                {
                    throw new ASCOM.InvalidValueException(
                      "SiteElevation",
                       value.ToString(),
                      "-300.0",
                      "10000");
                }
                bElevation = true;
                dElevation = value;
            }
        }

        public double SiteLatitude
        {
            get
            {
                double longitude = 0;
                double latitude = 0;
                double timez = 0;
                // Only latitude is used; the other two values fetched with it feed the log line.
                tcpcom.GetPlace(out longitude, out latitude, out timez);
                string str = "getSiteLati:" + latitude.ToString() + " tmz=" + timez.ToString();
                SysLog.WriteLog(0, "SiteLatitude", str);
                return latitude;
            }
            set
            {
                string str = "setSiteLati:" + value.ToString("f3");
                SysLog.WriteLog(0, "SiteLatitude", str);

                // 座標を設定する 緯度経度共に有効な場合に設定する点注意 
                if (value >= -90.0 && value <= 90.0)
                {
                    double longitude, latitude, timez;
                    tcpcom.GetPlace(out longitude, out latitude, out timez);
                    latitude = value;
                    tcpcom.SetPlace(longitude, latitude, timez);
                    ReStartTracking();
                }
                else
                {
                    SysLog.WriteLog(0, "SiteLatitude", "InvalidValueException");
                    throw new ASCOM.InvalidValueException(
                        "SiteLatitude",
                         value.ToString(),
                        "-90.0",
                        "90");
                }
            }
        }

        public double SiteLongitude
        {
            get
            {
                double longitude = 0;
                double latitude = 0;
                double timez = 0;
                tcpcom.GetPlace(out longitude, out latitude, out timez);
                string str = "getSiteLongi:" + longitude.ToString() + " tmz=" + timez.ToString();
                SysLog.WriteLog(0, "SiteLongitude", str);
                return longitude;
            }
            set
            {
                string str = "setSiteLongi:" + value.ToString("f3");
                SysLog.WriteLog(0, "SiteLongitude", str);

                // 座標を設定する 緯度経度共に有効な場合に設定する点注意 
                if (value >= -180.0 && value <= 180.0)
                {
                    double longitude, latitude, timez;
                    tcpcom.GetPlace(out longitude, out latitude, out timez);
                    longitude = value;
                    tcpcom.SetPlace(longitude, latitude, timez);
                    ReStartTracking();
                }
                else
                {
                    SysLog.WriteLog(0, "SiteLongitude", "InvalidValueException");
                    throw new ASCOM.InvalidValueException(
                        "SiteLongitude",
                         value.ToString(),
                        "-180.0",
                        "180");
                }
            }
        }

        public short SlewSettleTime
        {
            get
            {
                return nSlewSettle;
            }
            set
            {
                // Zero is accepted and only negative values throw; the value starts at 1.
                if (value >= 0)
                {
                    nSlewSettle = value;
                }
                else
                {
                    SysLog.WriteLog(0, "SlewSettleTime", "InvalidValueException");
                    throw new ASCOM.InvalidValueException("SlewSettleTime");
                }
            }
        }

        public void SlewToAltAz(double Azimuth, double Altitude)
        {
            SysLog.WriteLog(0, "SlewToAltAz", "NotImplementedException");
            throw new ASCOM.MethodNotImplementedException("SlewToAltAz");
        }

        public void SlewToAltAzAsync(double Azimuth, double Altitude)
        {
            throw new ASCOM.MethodNotImplementedException("SlewToAltAzAsync");
        }

        public void SlewToCoordinates(double RightAscension, double Declination)
        {
            string str = "Ra:" + RightAscension.ToString("f3") + ", Dec:" + Declination.ToString("f3");
            SysLog.WriteLog(0, "SlewToCoordinates", str);
            bDecTarget = bRaTarget = false;
            // Each coordinate is stored through its Target property only when it is in range, so
            // after a failure the valid half stays set. For example, RA 5 with Dec 95 leaves RA 5
            // flagged as valid and Dec unset, then throws.
            if (RightAscension >= 0.0 && RightAscension <= 24.0)
            {
                TargetRightAscension = RightAscension;
                bRaTarget = true;
            }
            if (Declination >= -90.0 && Declination <= 90.0)
            {
                TargetDeclination = Declination;
                bDecTarget = true;
            }
            if (!bDecTarget || !bRaTarget)
            {
                throw new ASCOM.InvalidValueException("SlewToCoordinates");
            }
            // The park check comes after validation, so bad coordinates are reported as invalid
            // even when parked, and the targets are already updated when ParkedException is
            // thrown.
            if (tcpcom.bPark)
            {
                throw new ASCOM.ParkedException("SlewToCoordinates");
            }
            // Any slew cancels a pending home search and clears the at-home state.
            bGoHome = false;
            bAtHome = false;
            // Blocks until status shows no goto or three minutes pass, pumping Windows messages
            // each round and sleeping 50 ms; a failed GetStatus just leads to another round. On
            // timeout, or when GotoRaDec returns false, the method returns without an exception.
            if (tcpcom.GotoRaDec(RightAscension, Declination))
            {
                DateTime endtime=System.DateTime.Now.AddMinutes(3);
                while (true)
                {
                    System.Windows.Forms.Application.DoEvents();
                    double ra, dec;
                    string strRet;
                    bool bgoto;
                    if (tcpcom.GetStatus(out ra, out dec, out bgoto, out strRet, true))
                    {
                        SysLog.WriteLog(0, "SlewToCoordinates", "bgoto:" + bgoto.ToString());
                        if (!bgoto)
                        {
                            break;
                        }
                    }
                    if (System.DateTime.Now > endtime)
                    {
                        break;
                    }
                    System.Threading.Thread.Sleep(50);
                }
            }
        }

        public void SlewToCoordinatesAsync(double RightAscension, double Declination)
        {
            bDecTarget = bRaTarget = false;
            if (RightAscension >= 0.0 && RightAscension <= 24.0)
            {
                TargetRightAscension = RightAscension;
                bRaTarget = true;
            }
            if (Declination >= -90.0 && Declination <= 90.0)
            {
                TargetDeclination = Declination;
                bDecTarget = true;
            }
            if (!bDecTarget || !bRaTarget)
            {
                throw new ASCOM.InvalidValueException("SlewToCoordinates");
            }
            if (tcpcom.bPark)
            {
                throw new ASCOM.ParkedException("SlewToCoordinates");
            }
            bGoHome = false;
            bAtHome = false;
            // The async form returns straight after GotoRaDec; the result appears only in the log
            // as ok or ng, and clients see completion through Slewing.
            bool ret = tcpcom.GotoRaDec(RightAscension, Declination);
            string str1 = (ret) ? ", ok" : ", ng";
            string str = "Ra:" + RightAscension.ToString("f3") + ", Dec:" + Declination.ToString("f3") + str1;
            SysLog.WriteLog(0, "SlewToCoordinatesAsync", str);
        }

        public void SlewToTarget()
        {
            if (tcpcom.bPark)
            {
                throw new ASCOM.ParkedException("SlewToTarget");
            }
            string str = "Ra:" + dRaTarget.ToString("f3") + ", Dec:" + dDecTarget.ToString("f3");
            SysLog.WriteLog(0, "SlewToTarget", str);
            // Uses the stored targets. Unlike the async form, the home flags are cleared only when
            // both targets are set, and missing targets throw ValueNotSetException instead of
            // InvalidValueException.
            if (bDecTarget && bRaTarget)
            {
                bGoHome = false;
                bAtHome = false;
                if (tcpcom.GotoRaDec(dRaTarget, dDecTarget))
                {
                    DateTime endtime = System.DateTime.Now.AddMinutes(3);
                    while (true)
                    {
                        System.Windows.Forms.Application.DoEvents();
                        double ra, dec;
                        string strRet;
                        bool bgoto;
                        if (tcpcom.GetStatus(out ra, out dec, out bgoto, out strRet, true))
                        {
                            SysLog.WriteLog(0, "SlewToTarget", "bgoto:" + bgoto.ToString());
                            if (!bgoto)
                            {
                                break;
                            }
                        }
                        if (System.DateTime.Now > endtime)
                        {
                            break;
                        }
                        System.Threading.Thread.Sleep(50);
                    }
                }
            }
            else
            {
                throw new ASCOM.ValueNotSetException("SlewToTarget");
            }
        }

        public void SlewToTargetAsync()
        {
            if (tcpcom.bPark)
            {
                throw new ASCOM.ParkedException("SlewToTargetAsync");
            }
            // Home flags are cleared before the targets are checked, so even a call rejected for
            // missing targets ends any home search.
            bGoHome = false;
            bAtHome = false;
            if (bDecTarget && bRaTarget)
            {
                // The GotoRaDec result is not checked here; only the coordinates are logged.
                tcpcom.GotoRaDec(dRaTarget, dDecTarget);
                string str = "Ra:" + dRaTarget.ToString("f3") + ", Dec:" + dDecTarget.ToString("f3");
                SysLog.WriteLog(0, "SlewToTargetAsync", str);
            }
            else
            {
                SysLog.WriteLog(0, "SlewToTargetAsync", "InvalidValueException");
                throw new ASCOM.InvalidValueException("SlewToTargetAsync");
            }
        }

        public bool Slewing
        {
            get
            {
                double ra, dec;
                bool bGotoSlewing = false;
                string strRet;
                // Slewing is true while a goto runs, or after a nonzero MoveAxis until a
                // successful zero-rate MoveAxis clears bMoveAxis.
                tcpcom.GetStatus(out ra, out dec, out bGotoSlewing, out strRet, true);
                bool Slewing = bGotoSlewing;
                if (!Slewing)
                {
                    Slewing = bMoveAxis;
                }
                return Slewing;
            }
        }

        public void SyncToAltAz(double Azimuth, double Altitude)
        {
            SysLog.WriteLog(0, "SyncToAltAz", "NotImplementedException");
            throw new ASCOM.MethodNotImplementedException("SyncToAltAz");
        }

        public void SyncToCoordinates(double RightAscension, double Declination)
        {
            if (tcpcom.bPark)
            {
                throw new ASCOM.ParkedException("SyncToCoordinates");
            }
            string str = "Ra:" + RightAscension.ToString("f3");
            str = str + ", Dec:" + Declination.ToString("f3");
            SysLog.WriteLog(0, "SyncToCoordinates", str);
            // Both coordinates must be in range before Align is sent. The synced values are copied
            // into the target fields, but the target flags keep their previous state.
            if (RightAscension >= 0.0 && RightAscension <= 24.0 && Declination >= -90.0 && Declination <= 90.0)
            {
                tcpcom.Align(RightAscension, Declination);
                dRaTarget = RightAscension;
                dDecTarget = Declination;
            }
            else
            {
                SysLog.WriteLog(0, "SyncToCoordinates", "InvalidValueException");
                throw new ASCOM.InvalidValueException("SyncToCoordinates");
            }
        }

        public void SyncToTarget()
        {
            if (tcpcom.bPark)
            {
                throw new ASCOM.ParkedException("SyncToTarget");
            }
            string str = "Ra:" + dRaTarget.ToString("f3");
            str += (bRaTarget) ? " true" : " false";
            str = str + ", Dec:" + dDecTarget.ToString("f3");
            str += (bDecTarget) ? " true" : " false";
            SysLog.WriteLog(0, "SyncToTarget", str);
            // Both target flags must be set, either by the Target setters or by a slew call with
            // valid coordinates; otherwise it throws ValueNotSetException.
            if (bDecTarget && bRaTarget)
            {
                tcpcom.Align(dRaTarget, dDecTarget);               
            }
            else
            {
                throw new ASCOM.ValueNotSetException("SyncToTarget");
            }
        }

        public double TargetDeclination
        {
            get
            {
                // When the mount model value is 16, the current position from status is returned
                // in place of the stored target, whatever the flag holds.
                if (tcpcom.nMountModel == 16)
                {
                    double ra;
                    double dec = 0;
                    string strRet;
                    bool bgoto = false;
                    tcpcom.GetStatus(out ra, out dec, out bgoto, out strRet, true);
                    return dec;
                }
                else if (bDecTarget)
                {
                    string str = "getDec:" + dDecTarget.ToString("f3");
                    SysLog.WriteLog(0, "TargetDeclination", str);
                    return dDecTarget;
                }
                else
                {
                    SysLog.WriteLog(0, "TargetDeclination", "InvalidValueException");
                    throw new ASCOM.ValueNotSetException("TargetDeclination");
                }
            }
            set
            {
                // The flag is cleared first, so an out-of-range value both throws and leaves no
                // valid Dec target. For example, setting 95 after a valid 30 keeps 30 in the field
                // but makes a later SlewToTarget throw ValueNotSetException.
                bDecTarget = false;
                string str = "setDec:" + value.ToString("f3");
                SysLog.WriteLog(0, "TargetDeclination", str);
                if (value >= -90.0 && value <= 90.0)
                {
                    dDecTarget = value;
                    bDecTarget = true;
                }
                if (!bDecTarget)
                {
                    bDecTarget = false;
                    SysLog.WriteLog(0, "TargetDeclination", "InvalidValueException");
                    throw new ASCOM.InvalidValueException("TargetDeclination");
                }
            }
        }

        public double TargetRightAscension
        {
            get
            {
                // Same model-16 branch as TargetDeclination, returning the current RA from status.
                if (tcpcom.nMountModel == 16)
                {
                    double ra = 0;
                    double dec;
                    string strRet;
                    bool bgoto = false;
                    tcpcom.GetStatus(out ra, out dec, out bgoto, out strRet, true);
                    return ra;
                }
                else if (bRaTarget)
                {
                    string str = "getRa:" + dRaTarget.ToString("f3");
                    SysLog.WriteLog(0, "TargetRightAscension", str);
                    return dRaTarget;
                }
                else
                {
                    SysLog.WriteLog(0, "TargetRightAscension", "InvalidValueException");
                    throw new ASCOM.ValueNotSetException("TargetRightAscension");
                }
            }
            set
            {
                // Same pattern as the Dec setter, with 0 to 24 inclusive as the range, so 24.0 is
                // accepted.
                bRaTarget = false;
                string str = "SetRa:" + value.ToString("f3");
                SysLog.WriteLog(0, "TargetRightAscension", str);
                if (value >= 0.0 && value <= 24.0)
                {
                    dRaTarget = value;
                    bRaTarget = true;
                }
                if (!bRaTarget)
                {
                    bRaTarget = false;
                    SysLog.WriteLog(0, "TargetRightAscension", "InvalidValueException");
                    throw new ASCOM.InvalidValueException("TargetRightAscension");
                }
            }
        }

        public bool Tracking
        {
            get
            {
                // tracking state
                bool tracking = true;
                // Always reports true; the setter throws, in line with CanSetTracking being false.
                if (tl != null) tl.LogMessage("Tracking", "Get - " + tracking.ToString());
                return tracking;
            }
            set
            {
                if (tl != null) tl.LogMessage("Tracking Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("Tracking", true);
            }
        }

        public DriveRates TrackingRate
        {
            get
            {
                return nTrackingRate;
            }
            set
            {
                // Accepts enum integer values from driveSidereal (0) through 4. The value is only
                // stored locally and returned by the getter.
                if (value < DriveRates.driveSidereal || (int)value >= 5)
                {
                    SysLog.WriteLog(0, "TrackingRate", "InvalidValueException");
                    throw new ASCOM.InvalidValueException("TargetTrackingRate");
                }
                nTrackingRate = value;
            }
        }

        public ITrackingRates TrackingRates
        {
            get
            {
                // The same TrackingRates instance, created in the constructor, is returned on
                // every read.
                return mTrackingRates;
            }
        }

        public DateTime UTCDate
        {
            get
            {
                double lon=0;
                double lat;
                double timez = 0;
                DateTime sys_date;
                sys_date = new DateTime();
                int retry;
                // Up to three attempts 50 ms apart, each needing both the place, for the time
                // zone, and the device's local time. Device local 21:00 with timez 9 returns
                // 12:00. If every attempt fails, no time-zone shift is applied.
                for (retry = 0; retry < 3; retry++)
                {
                    if (tcpcom.GetPlace(out lat, out lon, out timez) && tcpcom.GetTime(ref sys_date))
                    {
                        // ローカル時間をＵＴＣに変換
                        sys_date = sys_date.AddHours(-1 * timez);
                        break;
                    }
                    System.Threading.Thread.Sleep(50);
                }

                string str = sys_date.ToString("yyyy/MM/dd HH:mm:ss") + " tmz=" + timez.ToString();
                SysLog.WriteLog(0, "get UTCDate", str);

                return sys_date;
            }
            set
            {
                double lon = 0;
                double lat;
                double timez = 0;

                int retry;
                // Retries GetPlace up to three times without delay, then sends the time in any
                // case. UTC is shifted by +timez to device local time, so 12:00 UTC with timez 9
                // is sent as 21:00.
                for (retry = 0; retry < 3; retry++)
                {
                    if (tcpcom.GetPlace(out lat, out lon, out timez))
                    {
                        break;
                    }
                }

                // ＵＴＣを親と現地時間に変換
                DateTime t = value;
                t = t.AddHours(timez);
                tcpcom.SetTime(t);
                string str = t.ToString("yyyy/MM/dd HH:mm:ss") + " tmz=" + timez.ToString();
                SysLog.WriteLog(0, "set UTCDate", str);
            }
        }

        public void Unpark()
        {
            tcpcom.UnPark();
        }

        #endregion

        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development
        private ASCOM.Utilities.Util utilities;
        private ASCOM.Astrometry.AstroUtils.AstroUtils astroUtilities;

        #region ASCOM Registration

        private bool IsConnected
        {
            get
            {
                return tcpcom.bConnect;
            }
        }

        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        internal void ReadProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Telescope";
                // Looks up the entry with an empty sub-key and falls back to ipAddresDefault when
                // the profile has none.
                string strurl = driverProfile.GetValue(driverID, ipAddressProfileName, string.Empty, ipAddresDefault);
            }
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal void WriteProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Telescope";
                // Persists tcpcom.strUrl under the same name that ReadProfile queries.
                driverProfile.WriteValue(driverID, ipAddressProfileName, tcpcom.strUrl);
            }
        }
        #endregion
       
        /// <summary>
        /// Log helper function that takes formatted strings and arguments
        /// </summary>
        /// <param name="identifier"></param>
        /// <param name="message"></param>
        /// <param name="args"></param>
        internal static void LogMessage(string identifier, string message, params object[] args)
        {
            // message is a composite format string, so a placeholder index beyond args throws
            // FormatException before anything is logged.
            var msg = string.Format(message, args);
            if (tl != null) tl.LogMessage(identifier, msg);
        }
        #endregion

        /// <summary>
        /// Obtained from the static TcpCom.GetInstance at field initialisation, before the
        /// constructor body runs. Every device query and command in this class goes through it.
        /// </summary>
        private TcpCom tcpcom = TcpCom.GetInstance();
        private string strVersion = "";

        /// <summary>
        /// Guide rates kept locally because SetPulseSpeed always needs both; each starts at 0.
        /// </summary>
        private double dRightAscensionRate;
        private double dDeclinationRate;
        private TrackingRates mTrackingRates;

        private bool connectedState;

        private DriveRates nTrackingRate;
        private bool bTracking;

        /// <summary>
        /// Home flags are volatile so that a write made by FindHome, a slew or CheckAtHome on one
        /// thread is seen by property reads on another.
        /// </summary>
        private volatile bool bAtHome;
        private volatile bool bGoHome;

        private double dElevation;
        private bool bElevation;

        internal static TraceLogger tl;
        /// <summary>
        /// Set by a successful nonzero MoveAxis, cleared by a successful zero-rate MoveAxis, and
        /// read by Slewing.
        /// </summary>
        private bool bMoveAxis;
        private short nSlewSettle = 1;
    }
}
