/*
 * Implements the ASCOM ITelescopeV3 driver for a StarBookTEN mount and sends mount commands and
 * status queries through one HttpCom instance, logging through SysLog. Position, slewing and home
 * state come from HttpCom.GetStatus, and every getter that polls it also moves forward the home
 * detection started by FindHome. The Target setters range-check their values and set flags, and
 * SlewToTarget and SyncToTarget require both flags. Synchronous slews poll the status every 50 ms
 * for up to three minutes while pumping Windows messages. Static members add or remove the driver
 * in the ASCOM Profile store during COM registration.
 */
using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;
using System;
using System.Collections;
using System.Diagnostics;
using System.Globalization;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using System.Threading;

namespace ASCOM.StarBookTen
{
    [Guid("bcb8bd51-c643-4089-83d4-6e014567d7d5")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Telescope : ITelescopeV3
    {
        /// <summary>
        /// This key is used by RegUnregASCOM to register the driver and by ReadProfile and
        /// WriteProfile for the IP address entry.
        /// </summary>
        internal static string driverID = "ASCOM.StarBookTen.Telescope";
        private static string driverDescription = "ASCOM Driver for StarBookTen.";

        /// <summary>
        /// This value is passed to Profile.GetValue as the fallback when no IP address entry
        /// exists.
        /// </summary>
        internal static string ipAddresDefault = "192.168.0.x";
        internal static string ipAddressProfileName = "IP Address";

        /// <summary>
        /// The constructor builds three entries: index 0 for primary, 1 for secondary and 2 for
        /// tertiary. AxisRates() maps any other axis value to index 2.
        /// </summary>
        private readonly AxisRates[] _axisRates;
        /// <summary>
        /// The logger is static, so each new Telescope replaces the one shared by all instances and
        /// by LogMessage. Dispose sets it to null.
        /// </summary>
        internal static TraceLogger tl;

        /// <summary>
        /// RA is in hours (0–24) and Dec is in degrees (−90–90). The setters raise the matching
        /// flag only after the range check passes, while SyncToCoordinates writes these values and
        /// leaves the flags as they are.
        /// </summary>
        private double dRaTarget;
        private double dDecTarget;
        /// <summary>
        /// Each target setter clears its flag before checking the new value, so a rejected value
        /// also unsets a target that was valid before.
        /// </summary>
        private bool bRaTarget;
        private bool bDecTarget;

        /// <summary>
        /// This value is kept only in this object and returned by TrackingRate. It starts as
        /// sidereal.
        /// </summary>
        private DriveRates nTrackingRate;
        /// <summary>
        /// This is a cached tracking state. The Tracking getter refreshes it from the mount before
        /// returning it.
        /// </summary>
        private bool bTracking;

        /// <summary>
        /// These fields are volatile because FindHome sets them and any status-polling getter may
        /// change them through CheckAtHome, possibly from another thread.
        /// </summary>
        private volatile bool bAtHome;
        private volatile bool bGoHome;

        /// <summary>
        /// Site elevation in metres. It is held only here and never read from the mount.
        /// </summary>
        private double dElevation;

        /// <summary>
        /// bMoveAxis is true while either axis has a non-zero MoveAxis rate. AbortSlew and Slewing
        /// decide on it.
        /// </summary>
        private bool bMoveAxis;
        private bool bMovePrimary;
        private bool bMoveSecondary;
        /// <summary>
        /// This is the single connection object for every mount command in this class.
        /// SetupDialogForm receives this same instance.
        /// </summary>
        private HttpCom httpcom = new HttpCom();

        private TrackingRates mTrackingRates;

        private bool connectedState;
        private Util utilities;
        private AstroUtils astroUtilities;
        /// <summary>
        /// Holds the product version from the assembly file. It is also handed to httpcom and
        /// appended to DriverInfo.
        /// </summary>
        private string strVersion = "";

        /// <summary>
        /// Both guide rates are sent together to the mount through SetPulseSpeed, on connect and
        /// whenever either GuideRate property is set.
        /// </summary>
        private double dDeclinationRate = 0.004167;//0.25arcmi/s
        private double dRightAscensionRate = 0.004167;//0.25arcmi/s
        /// <summary>
        /// SlewSettleTime returns this value. Its setter only allows values that are zero or
        /// positive.
        /// </summary>
        private short nSlewSettle = 1;

        /// <summary>
        /// Creates the logger first, then resets all local state so a new instance starts with no
        /// target, no tracking and no home move pending. SysLog is started last, using the logging
        /// switch held by httpcom.
        /// </summary>
        public Telescope()
        {
            tl = new TraceLogger("", "StarBookTen");
            ReadProfile();
            tl.LogMessage("Telescope", "Starting initialisation");

            connectedState = false;
            utilities = new Util();
            astroUtilities = new AstroUtils();

            tl.LogMessage("Telescope", "Completed initialisation");

            _axisRates = new AxisRates[3];
            _axisRates[0] = new AxisRates(TelescopeAxes.axisPrimary);
            _axisRates[1] = new AxisRates(TelescopeAxes.axisSecondary);
            _axisRates[2] = new AxisRates(TelescopeAxes.axisTertiary);

            mTrackingRates = new TrackingRates();
            nTrackingRate = DriveRates.driveSidereal;

            // This reads the version resource of the file on disk. DriverVersion instead reads the
            // assembly version.
            FileVersionInfo info = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location);
            strVersion = info.ProductVersion;

            httpcom.strVersion = strVersion;

            bTracking = false;

            bGoHome = false;
            bAtHome = false;
            bRaTarget = false;
            bDecTarget = false;

            SysLog.StartLog(httpcom.bSaveLog);
        }

        public void SetupDialog()
        {
            // The dialog edits the shared httpcom. The address is written to the profile only when
            // the user closes it with OK.
            using (SetupDialogForm F = new SetupDialogForm(httpcom, this))
            {
                if (F.ShowDialog() == DialogResult.OK) WriteProfile();
            }
        }

        public ArrayList SupportedActions
        {
            get
            {
                // Returns a new empty list on every call, because no custom actions are offered
                // and Action always throws.
                return new ArrayList();
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            SysLog.WriteLog(0, "Action", "NotImplementedException");
            throw new ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        public void CommandBlind(string command, bool raw)
        {
            SysLog.WriteLog(0, "CommandBlind", "NotImplementedException");
            throw new MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            SysLog.WriteLog(0, "CommandBool", "NotImplementedException");
            throw new MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw)
        {
            SysLog.WriteLog(0, "CommandString", "NotImplementedException");
            throw new MethodNotImplementedException("CommandString");
        }

        /// <summary>
        /// Releases the logger and the utility objects and leaves httpcom untouched. Since tl is
        /// static, the shared logger goes away for all instances.
        /// </summary>
        public void Dispose()
        {
            tl.Enabled = false; tl.Dispose(); tl = null;
            utilities.Dispose(); utilities = null;
            astroUtilities.Dispose(); astroUtilities = null;
        }

        public bool Connected
        {
            get
            {
                // The result is true only when httpcom reports a connection and its bChkFirme flag
                // is also true. If either is false, the result is false.
                bool connected = httpcom.bConnect;
                if (!httpcom.bChkFirme) connected = false;
                return connected;
            }
            set
            {
                SysLog.WriteLog(0, "Set Connected", value.ToString());
                // On connect the current guide rates are pushed to the mount before the connection
                // flag is set. On disconnect nothing is sent.
                if (value == true) httpcom.SetPulseSpeed(dRightAscensionRate, dDeclinationRate);
                httpcom.bConnect = value;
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
                string driverInfo;

                driverInfo = "ASCOM Contoso StarBookTEN Telescope driver " + strVersion;

                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {

                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverVersion = String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);

                return driverVersion;
            }
        }

        public short InterfaceVersion
        {
            get
            {
                string interfaceVersion;

                interfaceVersion = "3";

                return Convert.ToInt16(interfaceVersion);
            }
        }

        public string Name
        {
            get
            {
                string name;

                name = "StarBookTEN";

                return name;
            }
        }

        /// <summary>
        /// There are two exclusive paths. An active MoveAxis motion is stopped by setting both axes
        /// to rate 0, and the method returns without touching tracking. Otherwise Stop ends the
        /// goto, and because Stop is the same call Tracking uses to turn tracking off, tracking is
        /// restarted afterwards.
        /// </summary>
        public void AbortSlew()
        {
            // A parked mount rejects the abort before any motion flag changes.
            if (httpcom.bPark) throw new ParkedException("AbortSlew");
            if (bMoveAxis)
            {
                httpcom.MoveAxis(TelescopeAxes.axisPrimary, 0);
                httpcom.MoveAxis(TelescopeAxes.axisSecondary, 0);
                bMovePrimary = bMoveSecondary = false;
                bMoveAxis = false;
                return;
            }
            httpcom.Stop();
            ReStartTracking();
        }

        /// <summary>
        /// Starts tracking on the mount and marks it locally. It is used after an abort and after a
        /// change of site latitude or longitude.
        /// </summary>
        private void ReStartTracking()
        {
            httpcom.Start();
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
                // A single GetAltAz call fills both values, and only the altitude is returned
                // here. Azimuth makes its own call.
                double azm;
                double alt;
                httpcom.GetAltAz(out alt, out azm);
                SysLog.WriteLog(0, "Altitude", "alt:" + alt.ToString());
                return alt;
            }
        }

        public double ApertureArea
        {
            get
            {
                // These are fixed values. The driver holds no optics settings, and FocalLength
                // returns the same 1.0.
                return 1.0f;
            }
        }

        public double ApertureDiameter
        {
            get
            {
                return 1.0f;
            }
        }

        public bool AtHome
        {
            // Polls the status first, so a finished homing move is noticed even if no position
            // getter has run. If GetStatus fails, the last known bAtHome is returned.
            get
            {
                double ra;
                double dec = 0;
                bool bgoto = false;
                string ver;

                if (httpcom.GetStatus(out ra, out dec, out bgoto, out ver)) CheckAtHome(bgoto);

                return bAtHome;
            }
        }
        /// <summary>
        /// Acts only while a FindHome is pending, where bgoto false means the mount has stopped.
        /// Example: after FindHome, a poll with bgoto true gives bAtHome false. A later poll with
        /// bgoto false gives bAtHome true and clears bGoHome, and further polls then leave bAtHome
        /// alone until a slew clears it.
        /// </summary>
        private void CheckAtHome(bool bgoto)
        {
            if (bGoHome)
            {
                bAtHome = !bgoto;
                if (bAtHome) bGoHome = false;
            }
        }
        public bool AtPark
        {
            get
            {
                // httpcom holds the park state, and Park and Unpark act through it. Most motion
                // methods in this class throw ParkedException while it is true.
                return httpcom.bPark;
            }
        }

        public IAxisRates AxisRates(TelescopeAxes Axis)
        {
            // Any axis value other than primary and secondary, including values outside the enum,
            // gets the tertiary entry.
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
                double alt;
                double azm;
                httpcom.GetAltAz(out alt, out azm);
                SysLog.WriteLog(0, "Azimuth", "az:" + azm.ToString());
                return azm;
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
        /// Unlike AxisRates(), this method rejects axis values it does not know instead of mapping
        /// them to tertiary.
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

        /// <summary>
        /// This is false, matching the DeclinationRate and RightAscensionRate setters, which throw,
        /// and their getters, which return 0.
        /// </summary>
        public bool CanSetDeclinationRate
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// This is true because both GuideRate setters send the new rate pair to the mount.
        /// </summary>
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
                return true;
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
                bool bgoto;
                string ver;

                // If GetStatus fails, home detection is skipped and dec is returned as the call
                // left it.
                if (httpcom.GetStatus(out ra, out dec, out bgoto, out ver)) CheckAtHome(bgoto);

                return dec;
            }
        }

        public double DeclinationRate
        {
            get
            {
                return 0.0d;
            }
            set
            {
                SysLog.WriteLog(0, "DeclinationRate", "PropertyNotImplementedException");
                throw new PropertyNotImplementedException("DeclinationRate", true);
            }
        }

        public PierSide DestinationSideOfPier(double RightAscension, double Declination)
        {

            // httpcom computes the pier side from the given coordinates, and no state in this
            // class changes.
            return httpcom.CalcSideOfPier(RightAscension, Declination);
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
                throw new PropertyNotImplementedException("DoesRefraction", true);
            }
        }

        public EquatorialCoordinateType EquatorialSystem
        {
            get
            {
                bool jnow = false;
                EquatorialCoordinateType _radeType;

                // jnow starts false and is passed by reference, so it stays false unless
                // GetRadecType changes it. In that case topocentric is reported.
                httpcom.GetRadecType(ref jnow);
                if (!jnow)
                {
                    _radeType = EquatorialCoordinateType.equTopocentric;
                }
                else
                {
                    _radeType = EquatorialCoordinateType.equJ2000;
                }

                return _radeType;
            }
        }

        /// <summary>
        /// Clears bAtHome first so a stale true is not reported during homing. bGoHome then lets
        /// later status polls detect arrival through CheckAtHome. Tracking is recorded as off
        /// locally, and the Tracking getter re-reads the real state from the mount.
        /// </summary>
        public void FindHome()
        {
            if (httpcom.bPark) throw new ParkedException("FindHome");
            bAtHome = false;
            bGoHome = true;
            httpcom.Home();
            bTracking = false;
        }

        public double FocalLength
        {
            get
            {
                return 1.0f;
            }
        }

        public double GuideRateDeclination
        {
            get
            {

                return dDeclinationRate;//0.25arcmi/s
            }
            set
            {
                // The new rate is kept even if SetPulseSpeed fails; the failure is only logged.
                // The RA setter behaves the same way.
                dDeclinationRate = value;
                var msg = "SetPulseSpeed: ";
                if (httpcom.SetPulseSpeed(dRightAscensionRate, dDeclinationRate)) msg += "<!--OK-->";
                else msg += "Error";
                SysLog.WriteLog(0, "GuideRateDeclination", msg);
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
                dRightAscensionRate = value;
                var msg = "SetPulseSpeed: ";
                if (httpcom.SetPulseSpeed(dRightAscensionRate, dDeclinationRate)) msg += "<!--OK-->";
                else msg += "Error";
                SysLog.WriteLog(0, "GuideRateRightAscension", msg);
            }
        }

        public bool IsPulseGuiding
        {
            get
            {
                bool bSts = false;
                // This is false unless GetGuideStatus sets it, so a query that leaves it untouched
                // reads as not guiding.
                httpcom.GetGuideStatus(ref bSts);
                return bSts;
            }
        }

        /// <summary>
        /// The checks run in a fixed order: tertiary axis, then park, then rate range, then the
        /// mount call. The axis flags change only when httpcom accepts the command.
        /// </summary>
        public void MoveAxis(TelescopeAxes Axis, double Rate)
        {
            var msg = "axis:" + Axis.ToString() + ", rate:" + Rate.ToString();
            SysLog.WriteLog(0, "MoveAxis", msg);

            if (Axis == TelescopeAxes.axisTertiary)
            {
                SysLog.WriteLog(0, "MoveAxis", "NotImplementedException");
                throw new MethodNotImplementedException("MoveAxis Tertiary");
            }
            if (httpcom.bPark)
            {
                msg += ", httpcom.bPark:" + httpcom.bPark.ToString();
                SysLog.WriteLog(0, "MoveAxis OK.", msg);
                // Park specification v1.1 section 4.3.10: "Disable all motions at the mount level."
                throw new ParkedException("MoveAxis");
            }

            if (Rate != 0)
            {
                // A non-zero rate must have a magnitude within these bounds, with the sign giving
                // direction. For example, −1.0 passes because |−1.0| = 1.0, while 0.001 and 3.0
                // are rejected. A rate of 0 skips this check and stops the axis.
                if (Math.Abs(Rate) < 0.0020833329 || Math.Abs(Rate) > 2.0833333331)
                {
                    SysLog.WriteLog(0, "MoveAxis", "InvalidValueException");
                    throw new InvalidValueException("MoveAxis");
                }
            }
            if (httpcom.MoveAxis(Axis, Rate))
            {

                // A rate of 0 clears the axis flag and any other rate sets it. Example: primary at
                // 1.0 then secondary at 0 leaves bMoveAxis true until primary is also stopped.
                if (Axis == TelescopeAxes.axisPrimary) bMovePrimary = Rate != 0;
                else bMoveSecondary = Rate != 0;
                bMoveAxis = bMovePrimary || bMoveSecondary;
                msg += ", bMoveAxis:" + bMoveAxis.ToString();
                SysLog.WriteLog(0, "MoveAxis OK.", msg);
            }
            else
            {
                SysLog.WriteLog(0, "MoveAxis_httpcom", "InvalidValueException");
                // A command that httpcom refuses is reported as an invalid value, and all motion
                // flags stay unchanged.
                throw new InvalidValueException("MoveAxis");
            }
        }

        public void Park()
        {
            // httpcom carries out the park request and keeps the park state that AtPark reports.
            httpcom.Park();
        }

        public void PulseGuide(GuideDirections Direction, int Duration)
        {
            // The direction is sent as its integer enum value. A pulse that fails is logged and
            // not thrown.
            if (httpcom.bPark) throw new ParkedException("PulseGuide");

            var msg = "Dir:" + ((int)Direction).ToString() + ", ms:" + Duration.ToString();
            SysLog.WriteLog(0, "PulseGuide", msg);

            msg = "MovePluse: ";
            if (httpcom.MovePulse((int)Direction, Duration)) msg += "<!--OK-->";
            else msg += "Error";
            SysLog.WriteLog(0, "PulseGuide", msg);
        }

        public double RightAscension
        {
            get
            {
                double ra = 0;
                double dec = 0;
                bool bgoto;
                string ver;

                // Any poll of RA or Dec can also finish home detection through CheckAtHome.
                if (httpcom.GetStatus(out ra, out dec, out bgoto, out ver)) CheckAtHome(bgoto);

                return ra;
            }
        }

        public double RightAscensionRate
        {
            get
            {
                return 0.0d;
            }
            set
            {
                SysLog.WriteLog(0, "RightAscensionRate", "PropertyNotImplementedException");
                throw new PropertyNotImplementedException("RightAscensionRate", true);
            }
        }

        public void SetPark()
        {
            httpcom.SetPark();
        }

        public PierSide SideOfPier
        {
            get
            {
                return httpcom.GetPierSide();
            }
            set
            {
                throw new PropertyNotImplementedException("SideOfPier", true);
            }
        }

        public double SiderealTime
        {
            get
            {
                // stime stays 0 if reading either the site (longitude and timezone offset) or the
                // mount clock fails.
                double stime = 0;
                int timezone;
                double lon;
                double lat;
                if (httpcom.GetPlace(out lon, out lat, out timezone))
                {
                    DateTime tnow = new DateTime();
                    if (httpcom.GetTime(ref tnow))
                    {
                        stime = getSiderealTime(tnow, lon, timezone);
                        string msg = stime.ToString() + " " + tnow.ToString("yyyy/MM/dd HH:mm:ss") + " tmz="
                            + timezone.ToString();
                        SysLog.WriteLog(0, "get SiderealTime", msg);
                    }
                }
                return stime;
            }
        }
        /// <summary>
        /// Converts the mount's local time into local sidereal time in hours. It subtracts the
        /// timezone offset to get UT, builds a Julian Day from the calendar date, applies the
        /// sidereal-day ratio, keeps the day fraction as hours and adds longitude/15.
        /// </summary>
        private double getSiderealTime(DateTime tm, double longitude, int timezone)
        {
            // Converts local clock time to UT. For example, 21:00 with timezone 9 gives 12:00 on
            // the same day.
            DateTime tmgrn = tm.AddHours(-timezone);
            int Y = tmgrn.Year;
            int M = tmgrn.Month;
            int D = tmgrn.Day;
            int h = tmgrn.Hour;
            int m = tmgrn.Minute;
            int s = tmgrn.Second;
            // January and February count as months 13 and 14 of the previous year, so the leap day
            // falls at the end of the counted year. For example, February 2024 becomes Y=2023,
            // M=14.
            if (M <= 2) { M += 12; Y--; }
            double UT = h / 24.0 + m / 1440.0 + s / (24.0 * 60.0 * 60.0);
            // Y / 400 and Y / 100 are integer divisions that give the Gregorian leap-year
            // corrections. Adding 1721088.5 plus the day fraction gives the Julian Day.
            double Djy = (int)(Y * 365.25) + Y / 400 - Y / 100 + (int)(30.59 * (M - 2)) + D + (1721088.5 + UT);
            // Counts days from JD 2440000.5, the day count against which the sidereal constants on
            // the next line are expressed.
            Djy -= 2440000.5;
            double GtmST = 0.671262 + 1.0027379094 * Djy;
            // Only the fraction of a sidereal day is kept, and it is then scaled to hours.
            int TDjy = (int)GtmST;
            GtmST = GtmST - (double)TDjy;
            GtmST = GtmST * 24.0;
            // East longitudes add time; for example, 135° adds 9 h and −120° subtracts 8 h.
            GtmST = GtmST + longitude / 15.0;
            // Wraps the result into 0–24 h. For example, 20 h + 9 h = 29 h becomes 5 h, and 3 h −
            // 8 h = −5 h becomes 19 h. One wrap is enough while the longitude stays within ±180°.
            if (GtmST < 0.0) GtmST += 24.0;
            if (GtmST > 24.0) GtmST -= 24.0;
            return GtmST;
        }

        public double SiteElevation
        {
            get
            {
                return dElevation;
            }
            set
            {
                // The value is stored locally only and must lie between −300 and 10000 m
                // inclusive.
                if ((value < -300) || (value > 10000)) throw new InvalidValueException("SiteElevation");
                dElevation = value;
            }
        }

        public double SiteLatitude
        {
            get
            {
                int nGmtOffset=0;
                double dLatitude=0;
                double dLongitude=0;
                // Reads the whole site record but returns only the latitude. The timezone offset
                // is logged alongside it.
                httpcom.GetPlace(out dLongitude, out dLatitude, out nGmtOffset);
                var msg="getSiteLati:" + dLatitude.ToString() +" tmz=" + nGmtOffset.ToString();
                SysLog.WriteLog(0, "SiteLatitude", msg);
                return dLatitude;
            }
            set
            {
                var msg = "setSiteLati:" + value.ToString("f3");
                SysLog.WriteLog(0, "SiteLatitude", msg);
                if (value >= -90.0d && value <= 90.0d)
                {
                    double lon, lat;
                    int tmzone;
                    // This is a read-modify-write. The current longitude and timezone are fetched
                    // so that only latitude changes, and a failed read throws DriverException
                    // instead of writing unknown values.
                    if (!httpcom.GetPlace(out lon, out lat, out tmzone)) throw new DriverException("SiteLatitude");
                    lat = value;
                    httpcom.SetPlace (lon, lat, tmzone);
                    // Tracking is restarted after any site change and recorded as on.
                    ReStartTracking();
                }
                else
                {
                    SysLog.WriteLog(0, "SiteLatitude", "InvalidValueException");
                    throw new InvalidValueException("SiteLatitude");
                }
            }
        }

        public double SiteLongitude
        {
            get
            {
                int nGmtOffset=0;
                double dLatitude =0;
                double dLongitude=0;
                // Uses the same site read as SiteLatitude and returns only the longitude.
                httpcom.GetPlace(out dLongitude, out dLatitude, out nGmtOffset);
                var msg="getSiteLongi:" + dLongitude.ToString() +" tmz=" + nGmtOffset.ToString();
                SysLog.WriteLog(0, "SiteLongitude",msg);
                return dLongitude;
            }
            set
            {
                var msg = "setSiteLongi:" + value.ToString("f3");
                SysLog.WriteLog(0, "SiteLongitude", msg);
                if (value >= -180.0d && value <= 180.0d)
                {
                    double lon, lat;
                    int tmzone;
                    // Uses the same read-modify-write as SiteLatitude, keeping the latitude and
                    // timezone while replacing the longitude.
                    if (!httpcom.GetPlace(out lon, out lat, out tmzone)) throw new DriverException("SiteLongitude");
                    lon = value;
                    httpcom.SetPlace(lon, lat, tmzone);
                    ReStartTracking();
                }
                else
                {
                    SysLog.WriteLog(0, "SiteLongitude", "InvalidValueException");
                    throw new InvalidValueException("SiteLongitude");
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
                // Zero is accepted and only negative values are rejected.
                if (value >= 0)
                {
                    nSlewSettle = value;
                }
                else
                {
                    SysLog.WriteLog(0, "SlewSettleTime", "InvalidValueException");
                    throw new InvalidValueException("SlewSettleTime");
                }
            }
        }
        public void SlewToAltAz(double Azimuth, double Altitude)
        {
            SysLog.WriteLog(0, "SlewToAltAz", "NotImplementedException");
            throw new MethodNotImplementedException("SlewToAltAz");
        }

        public void SlewToAltAzAsync(double Azimuth, double Altitude)
        {
            throw new MethodNotImplementedException("SlewToAltAzAsync");
        }

        /// <summary>
        /// A synchronous goto. It validates both coordinates through the target setters, checks
        /// park, starts the goto, then blocks until the mount reports it finished or three minutes
        /// pass. A timeout returns without error.
        /// </summary>
        public void SlewToCoordinates(double RightAscension, double Declination)
        {
            var msg = "Ra:" + RightAscension.ToString("f3") + ", Dec:" + Declination.ToString("f3");
            SysLog.WriteLog(0, "SlewToCoordinates", msg);

            // Both flags are reset first so an out-of-range argument leaves no target set. The
            // range checks here mean the setters never get values they would reject.
            bDecTarget = bRaTarget = false;
            if (RightAscension >= 0 && RightAscension <= 24)
            {
                TargetRightAscension = RightAscension;
                bRaTarget = true;
            }
            if (Declination >= -90 && Declination <= 90)
            {
                TargetDeclination = Declination;
                bDecTarget = true;
            }

            if (!bDecTarget || !bRaTarget)
            {
                throw new InvalidValueException("SlewToCoordinates");
            }
            // Park is checked after validation, so invalid coordinates on a parked mount raise
            // InvalidValueException, not ParkedException.
            if (httpcom.bPark) throw new ParkedException("SlewToCoordinates");

            // Starting a slew cancels any pending home detection.
            bGoHome = false;
            bAtHome = false;
            // If GotoRaDec returns false, the method returns at once without waiting or throwing.
            if (httpcom.GotoRaDec(RightAscension, Declination))
            {
                DateTime tEnd = DateTime.Now.AddMinutes(3);
                while (true)
                {
                    // Pumps Windows messages so a UI thread that calls this stays responsive
                    // during the wait.
                    Application.DoEvents();
                    double ra, dec;
                    bool bgoto;
                    string ver;
                    if (httpcom.GetStatus(out ra, out dec, out bgoto, out ver))
                    {
                        // The loop ends at the first successful status showing no goto in
                        // progress. A failed status read simply keeps the loop polling until the
                        // deadline.
                        if (!bgoto) break;
                    }
                    if (DateTime.Now > tEnd) break;
                    Thread.Sleep(50);
                }
            }
        }
        /// <summary>
        /// Uses the same validation and order as SlewToCoordinates but returns right after sending
        /// the goto. The result is only logged as ok or ng.
        /// </summary>
        public void SlewToCoordinatesAsync(double RightAscension, double Declination)
        {
            bDecTarget = bRaTarget = false;
            if (RightAscension >= 0 && RightAscension <= 24)
            {
                TargetRightAscension = RightAscension;
                bRaTarget = true;
            }
            if (Declination >= -90 && Declination <= 90)
            {
                TargetDeclination = Declination;
                bDecTarget = true;
            }

            if (!bDecTarget || !bRaTarget)
            {
                throw new InvalidValueException("SlewToCoordinates");
            }
            if (httpcom.bPark) throw new ParkedException("SlewToCoordinates");

            bGoHome = false;
            bAtHome = false;
            var sts = httpcom.GotoRaDec(RightAscension, Declination) ? ", ok" : ", ng";
            var msg = "Ra:" + RightAscension.ToString("f3") + ", Dec:" + Declination.ToString("f3") + sts;
            SysLog.WriteLog(0, "SlewToCoordinatesAsync", msg);
        }

        public void SlewToTarget()
        {
            // Unlike SlewToCoordinates, park is checked before anything else. Missing targets
            // raise ValueNotSetException, and the wait is the same three-minute poll.
            if (httpcom.bPark) throw new ParkedException("SlewToTarget");

            var msg = "Ra:" + dRaTarget.ToString("f3") + ", Dec:" + dDecTarget.ToString("f3");
            SysLog.WriteLog(0, "SlewToTarget", msg);

            if (bDecTarget && bRaTarget)
            {
                bGoHome = false;
                bAtHome = false;
                if (httpcom.GotoRaDec(dRaTarget, dDecTarget))
                {
                    DateTime tEnd = DateTime.Now.AddMinutes(3);
                    while (true)
                    {
                        Application.DoEvents();
                        double ra, dec;
                        bool bgoto;
                        string ver;
                        if (httpcom.GetStatus(out ra, out dec, out bgoto, out ver))
                        {
                            if (!bgoto) break;
                        }
                        if (DateTime.Now > tEnd) break;
                        Thread.Sleep(50);
                    }
                }
            }
            else
            {
                throw new ValueNotSetException("SlewToTarget");
            }
        }

        public void SlewToTargetAsync()
        {
            // Park is checked first. The home flags are cleared even when the target turns out to
            // be unset, and a missing target gives InvalidValueException in this method.
            if (httpcom.bPark) throw new ParkedException("SlewToTargetAsync");

            bGoHome = false;
            bAtHome = false;
            if (bDecTarget && bRaTarget)
            {
                httpcom.GotoRaDec(dRaTarget, dDecTarget);
                var msg = "Ra:" + dRaTarget.ToString("f3") + ", Dec:" + dDecTarget.ToString("f3");
                SysLog.WriteLog(0, "SlewToTargetAsync", msg);
            }
            else
            {
                SysLog.WriteLog(0, "SlewToTargetAsync", "InvalidValueException");
                throw new InvalidValueException("SlewToTargetAsync");
            }
        }

        public bool Slewing
        {
            get
            {
                double ra, dec;
                bool bgoto=false;
                string ver;
                // bgoto comes from GetStatus whether or not the call succeeds, and is combined
                // with any active MoveAxis motion.
                httpcom.GetStatus(out ra, out dec, out bgoto, out ver);

                var msg = bgoto || bMoveAxis ? "true" : "false";
                SysLog.WriteLog(0, "Slewing Property:" + msg, "-----");

                return bgoto || bMoveAxis;
            }
        }

        public void SyncToAltAz(double Azimuth, double Altitude)
        {
            SysLog.WriteLog(0, "SyncToAltAz", "NotImplementedException");
            throw new MethodNotImplementedException("SyncToAltAz");
        }

        public void SyncToCoordinates(double RightAscension, double Declination)
        {
            if (httpcom.bPark) throw new ParkedException("SyncToCoordinates");

            var msg = "Ra:" + RightAscension.ToString("f3");
            msg += ", Dec:" + Declination.ToString("f3");
            SysLog.WriteLog(0, "SyncToCoordinates", msg);

            // Both RA 24 and Dec ±90 lie inside the accepted bounds.
            if (RightAscension >= 0 && RightAscension <= 24 && Declination >= -90 && Declination <= 90)
            {
                // After aligning, the coordinates are stored as target values but the target flags
                // keep their previous state. SlewToTarget and SyncToTarget therefore still require
                // targets that were set through the properties.
                httpcom.Align(RightAscension, Declination);
                dRaTarget = RightAscension;
                dDecTarget = Declination;
            }
            else
            {
                SysLog.WriteLog(0, "SyncToCoordinates", "InvalidValueException");
                throw new InvalidValueException("SyncToCoordinates");
            }
        }

        public void SyncToTarget()
        {
            if (httpcom.bPark) throw new ParkedException("SyncToTarget");

            var msg = "Ra:" + dRaTarget.ToString("f3");
            msg += bRaTarget ? " true" : " false";
            msg += ", Dec:" + dDecTarget.ToString("f3");
            msg += bDecTarget ? " true" : " false";
            SysLog.WriteLog(0, "SyncToTarget", msg);

            // Both flags must be set. A rejected target value clears its flag, and so does
            // argument validation in either SlewToCoordinates method.
            if (bDecTarget && bRaTarget)
            {
                httpcom.Align(dRaTarget, dDecTarget);
            }
            else
            {
                throw new ValueNotSetException("SyncToTarget");
            }
        }

        public double TargetDeclination
        {
            get
            {
                // When nMountCode is 16, the getter returns the mount's current declination from
                // GetStatus in place of the stored target.
                if (httpcom.nMountCode == 16)
                {
                    double ra;
                    double dec = 0;
                    bool bgoto;
                    string ver;
                    httpcom.GetStatus(out ra, out dec, out bgoto, out ver);
                    return dec;
                }
                else
                {
                    if (bDecTarget)
                    {
                        var msg = "getDec:" + dDecTarget.ToString("f3");
                        SysLog.WriteLog(0, "TargetDeclination", msg);
                        return dDecTarget;
                    }
                    else
                    {
                        SysLog.WriteLog(0, "TargetDeclination", "InvalidValueException");
                        throw new ValueNotSetException("TargetDeclination");
                    }
                }
            }
            set
            {
                // The flag is cleared before validation, so an out-of-range value unsets an
                // earlier valid target. For example, setting 45 and then 100 leaves bDecTarget
                // false.
                bDecTarget = false;
                var msg = "setDec:" + value.ToString("f3");
                SysLog.WriteLog(0, "TargetDeclination", msg);
                if (value >= -90d && value <= 90d)
                {
                    dDecTarget = value;
                    bDecTarget = true;
                }
                if (!bDecTarget)
                {
                    bDecTarget = false;
                    SysLog.WriteLog(0, "TargetDeclination", "InvalidValueException");
                    throw new InvalidValueException("TargetDeclination");
                }
            }
        }

        public double TargetRightAscension
        {
            get
            {
                // When nMountCode is 16, this returns the current RA, matching TargetDeclination.
                if (httpcom.nMountCode == 16)
                {
                    double ra = 0;
                    double dec;
                    bool bgoto;
                    string ver;

                    httpcom.GetStatus(out ra, out dec, out bgoto, out ver);
                    return ra;
                }
                else
                {
                    if (bRaTarget)
                    {
                        var msg = "getRa:" + dRaTarget.ToString("f3");
                        SysLog.WriteLog(0, "TargetRightAscension", msg);
                        return dRaTarget;
                    }
                    else
                    {
                        SysLog.WriteLog(0, "TargetRightAscension", "InvalidValueException");
                        throw new ValueNotSetException("TargetRightAscension");
                    }
                }
            }
            set
            {
                bRaTarget = false;
                var msg = "SetRa:" + value.ToString("f3");
                SysLog.WriteLog(0, "TargetRightAscension", msg);

                // Both 0 and 24 hours are accepted.
                if (value >= 0d && value <= 24d)
                {
                    dRaTarget = value;
                    bRaTarget = true;
                }
                if (!(bRaTarget))
                {
                    bRaTarget = false;
                    SysLog.WriteLog(0, "TargetRightAscension", "InvalidValueException");
                    throw new InvalidValueException("TargetRightAscension");
                }
            }
        }

        public bool Tracking
        {
            get
            {
                // Refreshes the cached flag from the mount. If GetTrackStatus does not assign it,
                // the previously cached value is returned.
                httpcom.GetTrackStatus(ref bTracking);
                var msg = "get:";
                msg += bTracking ? "true" : "false";
                SysLog.WriteLog(0, "Tracking", msg);
                return bTracking;
            }
            set
            {
                // The cache is set before the mount call, so it holds the requested state whether
                // Start or Stop succeeds or not.
                bTracking = value;
                if (bTracking)
                {
                    httpcom.Start();
                }
                else
                {
                    httpcom.Stop();
                }
                var msg = "set:";
                msg += bTracking ? "true" : "false";
                SysLog.WriteLog(0, "Tracking", msg);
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
                // Accepts enum integer values 0 to 4 inclusive, so (DriveRates)5 or (DriveRates)−1
                // is rejected. The value is only stored here.
                if (((int)value >= 5) || ((int)value < 0))
                {
                    SysLog.WriteLog(0, "TrackingRate", "InvalidValueException");
                    throw new InvalidValueException("TargetTrackingRate");
                }
                nTrackingRate = value;
            }
        }

        public ITrackingRates TrackingRates
        {
            get
            {
                return mTrackingRates;
            }
        }

        public DateTime UTCDate
        {
            get
            {
                int tmz = 0;
                double dLon, dLat;
                DateTime tms = new DateTime();

                // Tries up to three times, 50 ms apart, and each attempt needs both the site (for
                // the timezone offset) and the mount time. If all three fail, the default DateTime
                // is returned.
                for (int i = 0; i < 3; i++)
                {
                    if (httpcom.GetPlace(out dLon, out dLat, out tmz))
                    {
                        if (httpcom.GetTime(ref tms))
                        {
                            // The mount clock runs in local time, so the offset is subtracted; for
                            // example, 21:00 with tmz 9 gives 12:00 UTC.
                            tms = tms.AddHours(-tmz);
                            break;
                        }
                    }
                    Thread.Sleep(50);
                }
                var msg = tms.ToString("yyyy/MM/dd HH:mm:ss") + " tmz=" + tmz.ToString();

                SysLog.WriteLog(0, "get UTCDate", msg);
                return tms;   //gmt!
            }
            set
            {

                int tmz = 0;
                double dLon, dLat;
                // Tries GetPlace up to three times with no pause. tmz then holds what the last
                // call produced, and the time is written in any case.
                for (int i = 0; i < 3; i++)
                {
                    if (httpcom.GetPlace(out dLon, out dLat, out tmz))
                    {
                        break;
                    }
                }
                DateTime tms = value;
                // Converts UTC to mount local time; for example, 12:00 UTC with tmz 9 is sent as
                // 21:00.
                tms = tms.AddHours(tmz);
                httpcom.SetTime(tms);

                var msg = tms.ToString("yyyy/MM/dd HH:mm:ss") + " tmz=" + tmz.ToString();
                SysLog.WriteLog(0, "set UTCDate", msg);
            }
        }

        public void Unpark()
        {
            // httpcom clears the park state, which ends the ParkedException checks in the motion
            // methods.
            httpcom.UnPark();
        }
        #region ASCOM Registration

        // Register or unregister the driver with ASCOM's Profile store
        private static void RegUnregASCOM(bool bRegister)
        {
            // Get ASCOM's Profile object
            using (Profile profile = new Profile())
            {
                // Set the device type we will use
                profile.DeviceType = "Telescope";

                // Register or unregister the driver with ASCOM's Profile store
                if (bRegister) profile.Register(driverID, driverDescription);
                else profile.Unregister(driverID);
            }
        }

        // This function registers the driver with the ASCOM Chooser and
        // is called automatically whenever this class is registered for COM Interop.
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            RegUnregASCOM(true);
        }

        // This function unregisters the driver from the ASCOM Chooser and
        // is called automatically whenever this class is unregistered from COM Interop.
        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            RegUnregASCOM(false);
        }
        #endregion

        /// <summary>
        /// Reports httpcom's connection flag alone, without the bChkFirme condition that Connected
        /// adds.
        /// </summary>
        private bool IsConnected
        {
            get
            {
                return httpcom.bConnect;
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
                // ipAddresDefault is supplied as the value to use when the entry is missing.
                driverProfile.GetValue(driverID, ipAddressProfileName, string.Empty, ipAddresDefault);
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
                // Saves the address currently held by httpcom, as edited in the setup dialog.
                driverProfile.WriteValue(driverID, ipAddressProfileName, httpcom.strUrl);
            }
        }

        /// <summary>
        /// Log helper function that takes formatted strings and arguments
        /// </summary>
        internal static void LogMessage(string identifier, string message, params object[] args)
        {
            // message is a composite format string whose placeholders are filled from args; for
            // example, ("{0} deg", 5) gives "5 deg".
            var msg = string.Format(message, args);
            tl.LogMessage(identifier, msg);
        }
    }
}
