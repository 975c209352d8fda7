/*
 * Implements the ASCOM Telescope interface by handing each call to the static TelescopeHardware
 * state or to a PtlJson request. Most members that reach the mount first check the shared
 * connection, and a false return from a PtlJson call becomes an exception. The only per-instance
 * state is the slew target and the end time of the last pulse, so each client instance keeps its
 * own target while all of them drive one mount. A slew needs both targets set first, and the
 * blocking slew polls Slewing until it clears. The guide rate, axis rates and alignment mode are
 * asked of the mount on every read.
 */
using ASCOM.DeviceInterface;
using System;
using System.Collections;
using System.Globalization;
using System.Runtime.InteropServices;

namespace ASCOM.DalsaBex.Telescope
{
    /// <summary>
    /// The DalsaBex mount's ASCOM Telescope driver, served by the local server. Every instance works on the one
    /// shared <see cref="TelescopeHardware"/> and its JSON link (<see cref="PtlJson"/>).
    /// </summary>
    [Guid("5b0f7c2e-9d3a-4e61-8a47-1f2c6d9e0b35")]
    [ProgId("ASCOM.DalsaBex.Telescope")]
    [ServedClassName("DalsaBex Telescope")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class Telescope : ReferenceCountedObjectBase, ITelescopeV3
    {
        /// <summary>
        /// Sidereal rate in arcseconds a second, divided by 3600 to give about 0.004178 degrees a
        /// second.
        /// </summary>
        const double siderealRate = 15.0410671787 / 3600.0;     // degrees a second
        /// <summary>
        /// These stay null until a client sets them, and the getters then throw
        /// ValueNotSetException, so a slew without both fails before anything is sent.
        /// </summary>
        double? targetRightAscension, targetDeclination;
        /// <summary>
        /// MinValue means no pulse has been sent yet, so IsPulseGuiding starts out false.
        /// </summary>
        DateTime pulseEnd = DateTime.MinValue;

        public Telescope()
        {
            TelescopeHardware.LogMessage("Telescope", "Driver instance created");
        }

        static void CheckConnected(string member)
        {
            if (!TelescopeHardware.Connected) throw new NotConnectedException(member + ": the mount is not connected");
        }

        /// <summary>
        /// Invariant culture keeps '.' as the decimal mark in error text whatever the PC's locale
        /// is.
        /// </summary>
        static string Text(double value) => value.ToString(CultureInfo.InvariantCulture);

        #region Common properties and methods

        public void SetupDialog() => TelescopeHardware.SetupDialog();

        public ArrayList SupportedActions => new ArrayList { "CameraShutter" };

        /// <summary>CameraShutter: opens the camera shutter cable for the given milliseconds.</summary>
        public string Action(string actionName, string actionParameters)
        {
            if (!string.Equals(actionName, "CameraShutter", StringComparison.OrdinalIgnoreCase)) throw new ActionNotImplementedException(actionName);
            CheckConnected("Action");
            // The parameter must be a whole number of milliseconds, such as "500". Values like
            // "0", "-5" or "0.5" are refused before anything is sent.
            if (!int.TryParse(actionParameters, NumberStyles.Integer, CultureInfo.InvariantCulture, out int ms) || ms <= 0)
                throw new InvalidValueException("CameraShutter", actionParameters, "a time in milliseconds above 0");
            if (!PtlJson.Potocol_CameraShutter(ms)) throw new DriverException("The mount gave no answer to camera_shutter");
            // An empty string is the reply on success.
            return "";
        }

        public void CommandBlind(string command, bool raw) => throw new MethodNotImplementedException("CommandBlind");
        public bool CommandBool(string command, bool raw) => throw new MethodNotImplementedException("CommandBool");
        public string CommandString(string command, bool raw) => throw new MethodNotImplementedException("CommandString");

        public void Dispose() { }

        /// <summary>A client's connection is the mount's: the window shows the mount in place of its port picker.</summary>
        public bool Connected
        {
            get => TelescopeHardware.Connected;
            set
            {
                TelescopeHardware.Connected = value;
                // Only connecting asks the window to update, and a disconnect leaves it as it is.
                if (value) TelescopeHardware.OnForm(f => f.ConnectShowHide());
            }
        }

        public string Description => "DalsaBex Telescope";
        /// <summary>
        /// The device name and firmware version are appended only while connected.
        /// </summary>
        public string DriverInfo => "DalsaBex mount, JSON over serial" + (TelescopeHardware.Connected ? "; " + TelescopeHardware.deviceName + " firmware " + TelescopeHardware.deviceVersion : "");
        public string DriverVersion => GetType().Assembly.GetName().Version.ToString(2);
        public short InterfaceVersion => 3;
        public string Name => "DalsaBex";

        #endregion

        #region Position and state

        /// <summary>
        /// Each state getter checks the connection and then returns the value that
        /// TelescopeHardware holds.
        /// </summary>
        public double RightAscension { get { CheckConnected("RightAscension"); return TelescopeHardware.RightAscension; } }
        public double Declination { get { CheckConnected("Declination"); return TelescopeHardware.Declination; } }
        public double Altitude { get { CheckConnected("Altitude"); return TelescopeHardware.Altitude; } }
        public double Azimuth { get { CheckConnected("Azimuth"); return TelescopeHardware.Azimuth; } }
        public bool Slewing { get { CheckConnected("Slewing"); return TelescopeHardware.Slewing; } }
        public bool AtHome { get { CheckConnected("AtHome"); return TelescopeHardware.AtHome; } }
        public bool AtPark { get { CheckConnected("AtPark"); return TelescopeHardware.AtPark; } }
        /// <summary>
        /// This is read without a connection check, unlike the getters above.
        /// </summary>
        public double SiderealTime => TelescopeHardware.SiderealTime;
        public EquatorialCoordinateType EquatorialSystem => EquatorialCoordinateType.equTopocentric;

        /// <summary>The mount's work mode: AZ is alt-azimuth, EQ (and SKY) equatorial.</summary>
        public AlignmentModes AlignmentMode
        {
            get
            {
                CheckConnected("AlignmentMode");
                // A work_mode request is sent on each read before workMode is looked at.
                if (!PtlJson.Potocol_WorkMode(null)) throw new DriverException("The mount gave no answer to work_mode");
                // Only mode 0 is alt-azimuth, and any other value is reported as German
                // equatorial.
                return TelescopeHardware.workMode == 0 ? AlignmentModes.algAltAz : AlignmentModes.algGermanPolar;
            }
        }

        public DateTime UTCDate
        {
            // The PC's UTC clock is returned, and the mount's clock is not read.
            get => DateTime.UtcNow;
            set
            {
                CheckConnected("UTCDate");
                // The date is sent as Unix time with the current site latitude, and both values
                // that get_infor gives back are discarded.
                if (!PtlJson.Potocol_GetInfor(TelescopeHardware.UnixTime(value), TelescopeHardware.SiteLatitude, out _, out _))
                    throw new DriverException("The mount gave no answer to get_infor");
            }
        }

        /// <summary>
        /// The site can be read without a connection, but setting it needs one.
        /// </summary>
        public double SiteLatitude { get => TelescopeHardware.SiteLatitude; set { CheckConnected("SiteLatitude"); TelescopeHardware.SiteLatitude = value; } }
        public double SiteLongitude { get => TelescopeHardware.SiteLongitude; set { CheckConnected("SiteLongitude"); TelescopeHardware.SiteLongitude = value; } }
        public double SiteElevation { get => TelescopeHardware.SiteElevation; set { CheckConnected("SiteElevation"); TelescopeHardware.SiteElevation = value; } }

        #endregion

        #region Tracking and guiding

        public bool CanSetTracking => true;
        public bool Tracking { get { CheckConnected("Tracking"); return TelescopeHardware.Tracking; } set { CheckConnected("Tracking"); TelescopeHardware.Tracking = value; } }
        /// <summary>
        /// The rate can be read without a connection but not set.
        /// </summary>
        public DriveRates TrackingRate { get => TelescopeHardware.TrackingRate; set { CheckConnected("TrackingRate"); TelescopeHardware.TrackingRate = value; } }
        /// <summary>
        /// A new list is made on each call, with sidereal at [1] and king at [4].
        /// </summary>
        public ITrackingRates TrackingRates => new TrackingRates();

        public bool CanPulseGuide => true;
        public bool CanSetGuideRates => true;

        /// <summary>The guide rate is the mount's guide factor in tenths of the sidereal rate, 1 to 9; both axes share it.</summary>
        public double GuideRateRightAscension
        {
            get
            {
                CheckConnected("GuideRateRightAscension");
                // Reading passes 10, outside the 1 to 9 that the setter sends. A factor of 5 gives
                // 5 × 0.1 × 0.004178 ≈ 0.002089 degrees a second.
                if (!PtlJson.Potocol_GuideFactor(10, out int factor)) throw new DriverException("The mount gave no answer to factor");
                return factor * 0.1 * siderealRate;
            }
            set
            {
                CheckConnected("GuideRateRightAscension");
                // Rounds to the nearest tenth of sidereal, so 0.0015 / 0.0004178 ≈ 3.59 gives
                // factor 4. A result below 1 or above 9 is refused.
                int factor = (int)Math.Round(value / (0.1 * siderealRate));
                if (factor < 1 || factor > 9) throw new InvalidValueException("GuideRate", Text(value), Text(0.1 * siderealRate), Text(0.9 * siderealRate));
                if (!PtlJson.Potocol_GuideFactor(factor, out _)) throw new DriverException("The mount gave no answer to factor");
            }
        }

        /// <summary>
        /// Both axes share one factor, so setting either one changes both.
        /// </summary>
        public double GuideRateDeclination { get => GuideRateRightAscension; set => GuideRateRightAscension = value; }

        /// <summary>
        /// This is worked out from the PC clock after the request, not reported by the mount.
        /// </summary>
        public bool IsPulseGuiding => DateTime.UtcNow < pulseEnd;

        public void PulseGuide(GuideDirections Direction, int Duration)
        {
            CheckConnected("PulseGuide");
            if (Duration < 0) throw new InvalidValueException("PulseGuide", Duration.ToString(), "0 or more milliseconds");
            // The enum value indexes "NSEW": guideNorth (0) is "N", guideSouth (1) "S", guideEast
            // (2) "E" and guideWest (3) "W".
            if (!PtlJson.Potocol_GuidePulse("NSEW".Substring((int)Direction, 1), Duration)) throw new DriverException("The mount gave no answer to pulse");
            // The end time is counted from when the request returned, and a new pulse overwrites
            // it.
            pulseEnd = DateTime.UtcNow.AddMilliseconds(Duration);
        }

        public bool CanSetDeclinationRate => false;
        public bool CanSetRightAscensionRate => false;
        /// <summary>
        /// Offset rates cannot be set, so reading gives 0.
        /// </summary>
        public double DeclinationRate { get => 0; set => throw new PropertyNotImplementedException("DeclinationRate", true); }
        public double RightAscensionRate { get => 0; set => throw new PropertyNotImplementedException("RightAscensionRate", true); }

        #endregion

        #region Slewing and moving

        public bool CanSlew => true;
        public bool CanSlewAsync => true;
        public bool CanSlewAltAz => false;
        public bool CanSlewAltAzAsync => false;
        public bool CanSync => false;
        public bool CanSyncAltAz => false;

        public double TargetRightAscension
        {
            get => targetRightAscension ?? throw new ValueNotSetException("TargetRightAscension");
            set
            {
                // Hours in [0, 24): 23.99 passes, but 24 is refused.
                if (value < 0 || value >= 24) throw new InvalidValueException("TargetRightAscension", Text(value), "0", "24");
                targetRightAscension = value;
            }
        }

        public double TargetDeclination
        {
            get => targetDeclination ?? throw new ValueNotSetException("TargetDeclination");
            set
            {
                // Degrees, with both poles allowed.
                if (value < -90 || value > 90) throw new InvalidValueException("TargetDeclination", Text(value), "-90", "90");
                targetDeclination = value;
            }
        }

        /// <summary>A goto to the target; the mount refuses one that it cannot reach (below the horizon).</summary>
        public void SlewToTargetAsync()
        {
            CheckConnected("SlewToTargetAsync");
            // Reading through the properties throws if either target was never set.
            double raTarget = TargetRightAscension, decTarget = TargetDeclination;
            // The coordinates and the site longitude, latitude and elevation are narrowed to float
            // before sending.
            if (!PtlJson.Potocol_GotoStar(0, "", (float)raTarget, (float)decTarget, (float)TelescopeHardware.SiteLongitude, (float)TelescopeHardware.SiteLatitude, (float)TelescopeHardware.SiteElevation))
                throw new InvalidOperationException("The mount refused the slew to RA " + Text(raTarget) + " h, Dec " + Text(decTarget) + "°");
        }

        public void SlewToTarget()
        {
            // Blocks and checks Slewing every 200 ms until the mount reports it has stopped, with
            // no time limit.
            SlewToTargetAsync();
            while (TelescopeHardware.Slewing) System.Threading.Thread.Sleep(200);
        }

        public void SlewToCoordinatesAsync(double RightAscension, double Declination)
        {
            // Going through the properties applies their range checks, and the target stays set
            // after the slew.
            TargetRightAscension = RightAscension;
            TargetDeclination = Declination;
            SlewToTargetAsync();
        }

        public void SlewToCoordinates(double RightAscension, double Declination)
        {
            TargetRightAscension = RightAscension;
            TargetDeclination = Declination;
            SlewToTarget();
        }

        /// <summary>Stops both axes, which also ends a goto.</summary>
        public void AbortSlew()
        {
            CheckConnected("AbortSlew");
            // Axis 0 and then axis 1 get speed 0 with flag 0. Because || short-circuits, a failed
            // first request means the second is never sent.
            if (!PtlJson.Potocol_ManualMove(0, 0, 0) || !PtlJson.Potocol_ManualMove(1, 0, 0)) throw new DriverException("The mount gave no answer to manual_move");
        }

        /// <summary>
        /// The primary and secondary axes can move, but the tertiary axis cannot.
        /// </summary>
        public bool CanMoveAxis(TelescopeAxes Axis) => Axis != TelescopeAxes.axisTertiary;

        /// <summary>One range from 0 to the mount's top speed (degrees a second).</summary>
        public IAxisRates AxisRates(TelescopeAxes Axis)
        {
            CheckConnected("AxisRates");
            // An axis that cannot move gets an empty list with Count 0.
            if (!CanMoveAxis(Axis)) return new AxisRates();
            if (!PtlJson.Potocol_SpeedMax(out double max)) throw new DriverException("The mount gave no answer to max");
            return new AxisRates(new Rate(0, max));
        }

        public void MoveAxis(TelescopeAxes Axis, double Rate)
        {
            CheckConnected("MoveAxis");
            if (!CanMoveAxis(Axis)) throw new InvalidValueException("MoveAxis", Axis.ToString(), "the primary or secondary axis");
            // Item [1] is used because the collection counts from 1, so each move asks the mount
            // for its top speed.
            double max = AxisRates(Axis)[1].Maximum;
            // Either sign is allowed up to the top speed, so with a top of 4, -3 passes and 4.5 is
            // refused.
            if (Math.Abs(Rate) > max) throw new InvalidValueException("MoveAxis", Text(Rate), Text(-max), Text(max));
            // A non-zero rate sends flag 1 and zero sends 0, the same stop request that AbortSlew
            // sends.
            if (!PtlJson.Potocol_ManualMove((int)Axis, Rate, Rate != 0 ? 1 : 0)) throw new DriverException("The mount gave no answer to manual_move");
        }

        public bool CanFindHome => true;
        public bool CanPark => true;
        /// <summary>
        /// Parking can be neither undone nor moved through this driver.
        /// </summary>
        public bool CanUnpark => false;
        public bool CanSetPark => false;
        /// <summary>
        /// Home and park go to TelescopeHardware after the connection check.
        /// </summary>
        public void FindHome() { CheckConnected("FindHome"); TelescopeHardware.FindHome(); }
        public void Park() { CheckConnected("Park"); TelescopeHardware.Park(); }
        public void Unpark() => throw new MethodNotImplementedException("Unpark");
        public void SetPark() => throw new MethodNotImplementedException("SetPark");

        public void SlewToAltAz(double Azimuth, double Altitude) => throw new MethodNotImplementedException("SlewToAltAz");
        public void SlewToAltAzAsync(double Azimuth, double Altitude) => throw new MethodNotImplementedException("SlewToAltAzAsync");
        public void SyncToAltAz(double Azimuth, double Altitude) => throw new MethodNotImplementedException("SyncToAltAz");
        public void SyncToCoordinates(double RightAscension, double Declination) => throw new MethodNotImplementedException("SyncToCoordinates");
        public void SyncToTarget() => throw new MethodNotImplementedException("SyncToTarget");
        public short SlewSettleTime { get => 0; set => throw new PropertyNotImplementedException("SlewSettleTime", true); }

        #endregion

        #region Optics and pier

        /// <summary>
        /// The driver holds no optics values, so these throw when read.
        /// </summary>
        public double ApertureArea => throw new PropertyNotImplementedException("ApertureArea", false);
        public double ApertureDiameter => throw new PropertyNotImplementedException("ApertureDiameter", false);
        public double FocalLength => throw new PropertyNotImplementedException("FocalLength", false);
        /// <summary>
        /// Refraction is never applied, so reading gives false.
        /// </summary>
        public bool DoesRefraction { get => false; set => throw new PropertyNotImplementedException("DoesRefraction", true); }
        public bool CanSetPierSide => false;
        /// <summary>
        /// The pier side is always reported as unknown.
        /// </summary>
        public PierSide SideOfPier { get => PierSide.pierUnknown; set => throw new PropertyNotImplementedException("SideOfPier", true); }
        public PierSide DestinationSideOfPier(double RightAscension, double Declination) => throw new MethodNotImplementedException("DestinationSideOfPier");

        #endregion
    }
}
