/*
 * Serves an ASCOM ITelescopeV3 object over COM and passes every call on to the static
 * TelescopeHardware class. The constructor first records this class's ProgID and served display
 * name in two static fields, then initialises the hardware. The common members and Connected
 * forward with no checks. The mount members first check TelescopeHardware.Connected and throw
 * NotConnectedException while the link is down. Every instance writes to and reads the same
 * statics, so a connect, disconnect or setting made through one client object is seen through all
 * of them.
 */
using ASCOM.DeviceInterface;
using System;
using System.Collections;
using System.Runtime.InteropServices;

namespace ASCOM.GarriRia.Telescope
{
    /// <summary>
    /// ASCOM Telescope driver for the GarriRia Wireless Unit, served by the local server. Every instance hands
    /// its calls on to the one static <see cref="TelescopeHardware"/>, so all clients share the mount and its link.
    /// </summary>
    [Guid("799ca5f9-16c7-46a6-9113-8d23cc549ed1")]
    [ServedClassName("GarriRia Wireless Unit Telescope")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class Telescope : ReferenceCountedObjectBase, ITelescopeV3
    {
        /// <summary>ProgID of this class, read by the hardware class for its Profile entries.</summary>
        internal static string DriverProgId = "";
        /// <summary>The served class name, shown as the driver's description.</summary>
        internal static string DriverDescription = "";

        /// <summary>
        /// Runs for each client object the local server creates, so the two statics are written
        /// again on every construction.
        /// </summary>
        public Telescope()
        {
            // Both statics are set before InitialiseHardware runs, so the hardware class sees them
            // already filled when it is initialised.
            DriverProgId = Marshal.GenerateProgIdForType(GetType());
            // The cast depends on the ServedClassName attribute on this class. If that attribute
            // were absent, GetCustomAttribute would return null and reading DisplayName would
            // throw a NullReferenceException, so construction would fail.
            DriverDescription = ((ServedClassNameAttribute)Attribute.GetCustomAttribute(GetType(), typeof(ServedClassNameAttribute))).DisplayName;
            // Called only after DriverProgId and DriverDescription hold their values for this
            // type.
            TelescopeHardware.InitialiseHardware();
        }

        /// <summary>Mount members need the link; NotConnectedException tells the client to connect first.</summary>
        private static void CheckConnected(string member)
        {
            // Reads the same static flag that the Connected getter returns. For example,
            // CheckConnected("Altitude") throws with the message "Altitude: not connected".
            // Because the throw comes before any hardware call, a disconnected call never reaches
            // TelescopeHardware, and a value passed to a setter is dropped.
            if (!TelescopeHardware.Connected) throw new NotConnectedException(member + ": not connected");
        }

        #region Common properties and methods

        /// <summary>
        /// These common members have no connection check, so a client can open setup or send
        /// actions and commands before connecting. What those calls do while disconnected is left
        /// to the hardware class.
        /// </summary>
        public void SetupDialog() => TelescopeHardware.SetupDialog();
        public ArrayList SupportedActions => TelescopeHardware.SupportedActions;
        public string Action(string actionName, string actionParameters) => TelescopeHardware.Action(actionName, actionParameters);
        public void CommandBlind(string command, bool raw) => TelescopeHardware.CommandBlind(command, raw);
        public bool CommandBool(string command, bool raw) => TelescopeHardware.CommandBool(command, raw);
        public string CommandString(string command, bool raw) => TelescopeHardware.CommandString(command, raw);

        /// <summary>The shared hardware class stays alive for the other clients; this instance holds nothing.</summary>
        public void Dispose() { }

        /// <summary>
        /// The flag lives in a static member, so setting it from one instance connects or
        /// disconnects the link for every client object at once.
        /// </summary>
        public bool Connected
        {
            get => TelescopeHardware.Connected;
            set => TelescopeHardware.Connected = value;
        }

        /// <summary>
        /// The identity members also skip the connection check, so clients can read them at any
        /// time.
        /// </summary>
        public string Description => TelescopeHardware.Description;
        public string DriverInfo => TelescopeHardware.DriverInfo;
        public string DriverVersion => TelescopeHardware.DriverVersion;
        public short InterfaceVersion => TelescopeHardware.InterfaceVersion;
        public string Name => TelescopeHardware.Name;

        #endregion

        #region ITelescope Implementation

        /// <summary>
        /// Every member from here on follows one pattern: first the connection check, then a single
        /// forward to the matching TelescopeHardware member with its arguments unchanged.
        /// </summary>
        public void AbortSlew() { CheckConnected("AbortSlew"); TelescopeHardware.AbortSlew(); }
        public AlignmentModes AlignmentMode { get { CheckConnected("AlignmentMode"); return TelescopeHardware.AlignmentMode; } }
        public double Altitude { get { CheckConnected("Altitude"); return TelescopeHardware.Altitude; } }
        public double ApertureArea { get { CheckConnected("ApertureArea"); return TelescopeHardware.ApertureArea; } }
        public double ApertureDiameter { get { CheckConnected("ApertureDiameter"); return TelescopeHardware.ApertureDiameter; } }
        public bool AtHome { get { CheckConnected("AtHome"); return TelescopeHardware.AtHome; } }
        public bool AtPark { get { CheckConnected("AtPark"); return TelescopeHardware.AtPark; } }
        /// <summary>
        /// Returns whatever rate collection the hardware class builds for the given axis; this
        /// class does not copy or filter it.
        /// </summary>
        public IAxisRates AxisRates(TelescopeAxes Axis) { CheckConnected("AxisRates"); return TelescopeHardware.AxisRates(Axis); }
        public double Azimuth { get { CheckConnected("Azimuth"); return TelescopeHardware.Azimuth; } }
        /// <summary>
        /// Unlike in the common region, the capability flags here also require a connection, so a
        /// client that queries them before connecting gets NotConnectedException.
        /// </summary>
        public bool CanFindHome { get { CheckConnected("CanFindHome"); return TelescopeHardware.CanFindHome; } }
        public bool CanMoveAxis(TelescopeAxes Axis) { CheckConnected("CanMoveAxis"); return TelescopeHardware.CanMoveAxis(Axis); }
        public bool CanPark { get { CheckConnected("CanPark"); return TelescopeHardware.CanPark; } }
        public bool CanPulseGuide { get { CheckConnected("CanPulseGuide"); return TelescopeHardware.CanPulseGuide; } }
        public bool CanSetDeclinationRate { get { CheckConnected("CanSetDeclinationRate"); return TelescopeHardware.CanSetDeclinationRate; } }
        public bool CanSetGuideRates { get { CheckConnected("CanSetGuideRates"); return TelescopeHardware.CanSetGuideRates; } }
        public bool CanSetPark { get { CheckConnected("CanSetPark"); return TelescopeHardware.CanSetPark; } }
        public bool CanSetPierSide { get { CheckConnected("CanSetPierSide"); return TelescopeHardware.CanSetPierSide; } }
        public bool CanSetRightAscensionRate { get { CheckConnected("CanSetRightAscensionRate"); return TelescopeHardware.CanSetRightAscensionRate; } }
        public bool CanSetTracking { get { CheckConnected("CanSetTracking"); return TelescopeHardware.CanSetTracking; } }
        public bool CanSlew { get { CheckConnected("CanSlew"); return TelescopeHardware.CanSlew; } }
        public bool CanSlewAltAz { get { CheckConnected("CanSlewAltAz"); return TelescopeHardware.CanSlewAltAz; } }
        public bool CanSlewAltAzAsync { get { CheckConnected("CanSlewAltAzAsync"); return TelescopeHardware.CanSlewAltAzAsync; } }
        public bool CanSlewAsync { get { CheckConnected("CanSlewAsync"); return TelescopeHardware.CanSlewAsync; } }
        public bool CanSync { get { CheckConnected("CanSync"); return TelescopeHardware.CanSync; } }
        public bool CanSyncAltAz { get { CheckConnected("CanSyncAltAz"); return TelescopeHardware.CanSyncAltAz; } }
        public bool CanUnpark { get { CheckConnected("CanUnpark"); return TelescopeHardware.CanUnpark; } }
        public double Declination { get { CheckConnected("Declination"); return TelescopeHardware.Declination; } }

        /// <summary>
        /// For read-write properties, both the getter and the setter run the check. A write while
        /// disconnected therefore throws and leaves the hardware value as it was.
        /// </summary>
        public double DeclinationRate
        {
            get { CheckConnected("DeclinationRate"); return TelescopeHardware.DeclinationRate; }
            set { CheckConnected("DeclinationRate"); TelescopeHardware.DeclinationRate = value; }
        }

        /// <summary>
        /// Inside this method the parameter Declination hides the Declination property, so the
        /// caller's argument is passed on, not the mount's current declination.
        /// </summary>
        public PierSide DestinationSideOfPier(double RightAscension, double Declination)
        {
            CheckConnected("DestinationSideOfPier");
            return TelescopeHardware.DestinationSideOfPier(RightAscension, Declination);
        }

        public bool DoesRefraction
        {
            get { CheckConnected("DoesRefraction"); return TelescopeHardware.DoesRefraction; }
            set { CheckConnected("DoesRefraction"); TelescopeHardware.DoesRefraction = value; }
        }

        public EquatorialCoordinateType EquatorialSystem { get { CheckConnected("EquatorialSystem"); return TelescopeHardware.EquatorialSystem; } }
        public void FindHome() { CheckConnected("FindHome"); TelescopeHardware.FindHome(); }
        public double FocalLength { get { CheckConnected("FocalLength"); return TelescopeHardware.FocalLength; } }

        public double GuideRateDeclination
        {
            get { CheckConnected("GuideRateDeclination"); return TelescopeHardware.GuideRateDeclination; }
            set { CheckConnected("GuideRateDeclination"); TelescopeHardware.GuideRateDeclination = value; }
        }

        public double GuideRateRightAscension
        {
            get { CheckConnected("GuideRateRightAscension"); return TelescopeHardware.GuideRateRightAscension; }
            set { CheckConnected("GuideRateRightAscension"); TelescopeHardware.GuideRateRightAscension = value; }
        }

        public bool IsPulseGuiding { get { CheckConnected("IsPulseGuiding"); return TelescopeHardware.IsPulseGuiding; } }
        /// <summary>
        /// Rate goes through unchanged; this class checks only the connection, not the rate's sign
        /// or size.
        /// </summary>
        public void MoveAxis(TelescopeAxes Axis, double Rate) { CheckConnected("MoveAxis"); TelescopeHardware.MoveAxis(Axis, Rate); }
        public void Park() { CheckConnected("Park"); TelescopeHardware.Park(); }
        /// <summary>
        /// Duration is passed on as given; the ASCOM interface defines it in milliseconds.
        /// </summary>
        public void PulseGuide(GuideDirections Direction, int Duration) { CheckConnected("PulseGuide"); TelescopeHardware.PulseGuide(Direction, Duration); }
        public double RightAscension { get { CheckConnected("RightAscension"); return TelescopeHardware.RightAscension; } }

        public double RightAscensionRate
        {
            get { CheckConnected("RightAscensionRate"); return TelescopeHardware.RightAscensionRate; }
            set { CheckConnected("RightAscensionRate"); TelescopeHardware.RightAscensionRate = value; }
        }

        public void SetPark() { CheckConnected("SetPark"); TelescopeHardware.SetPark(); }

        public PierSide SideOfPier
        {
            get { CheckConnected("SideOfPier"); return TelescopeHardware.SideOfPier; }
            set { CheckConnected("SideOfPier"); TelescopeHardware.SideOfPier = value; }
        }

        /// <summary>
        /// Read-only: there is no setter, and the value comes from the hardware class.
        /// </summary>
        public double SiderealTime { get { CheckConnected("SiderealTime"); return TelescopeHardware.SiderealTime; } }

        /// <summary>
        /// The site properties pass through in the units the ASCOM interface defines: elevation in
        /// metres, latitude and longitude in degrees.
        /// </summary>
        public double SiteElevation
        {
            get { CheckConnected("SiteElevation"); return TelescopeHardware.SiteElevation; }
            set { CheckConnected("SiteElevation"); TelescopeHardware.SiteElevation = value; }
        }

        public double SiteLatitude
        {
            get { CheckConnected("SiteLatitude"); return TelescopeHardware.SiteLatitude; }
            set { CheckConnected("SiteLatitude"); TelescopeHardware.SiteLatitude = value; }
        }

        public double SiteLongitude
        {
            get { CheckConnected("SiteLongitude"); return TelescopeHardware.SiteLongitude; }
            set { CheckConnected("SiteLongitude"); TelescopeHardware.SiteLongitude = value; }
        }

        public short SlewSettleTime
        {
            get { CheckConnected("SlewSettleTime"); return TelescopeHardware.SlewSettleTime; }
            set { CheckConnected("SlewSettleTime"); TelescopeHardware.SlewSettleTime = value; }
        }

        /// <summary>
        /// Azimuth and Altitude here are the parameters, hiding the properties of the same names.
        /// The target passed to the hardware is therefore the caller's, not the mount's current
        /// position.
        /// </summary>
        public void SlewToAltAz(double Azimuth, double Altitude) { CheckConnected("SlewToAltAz"); TelescopeHardware.SlewToAltAz(Azimuth, Altitude); }
        public void SlewToAltAzAsync(double Azimuth, double Altitude) { CheckConnected("SlewToAltAzAsync"); TelescopeHardware.SlewToAltAzAsync(Azimuth, Altitude); }
        /// <summary>
        /// Here too, the parameter names hide the RightAscension and Declination properties, so the
        /// requested coordinates are what get forwarded.
        /// </summary>
        public void SlewToCoordinates(double RightAscension, double Declination) { CheckConnected("SlewToCoordinates"); TelescopeHardware.SlewToCoordinates(RightAscension, Declination); }
        public void SlewToCoordinatesAsync(double RightAscension, double Declination) { CheckConnected("SlewToCoordinatesAsync"); TelescopeHardware.SlewToCoordinatesAsync(RightAscension, Declination); }
        /// <summary>
        /// Takes no coordinates: whatever target it uses is held by the hardware class, as set
        /// through the TargetRightAscension and TargetDeclination setters below.
        /// </summary>
        public void SlewToTarget() { CheckConnected("SlewToTarget"); TelescopeHardware.SlewToTarget(); }
        public void SlewToTargetAsync() { CheckConnected("SlewToTargetAsync"); TelescopeHardware.SlewToTargetAsync(); }
        public bool Slewing { get { CheckConnected("Slewing"); return TelescopeHardware.Slewing; } }
        /// <summary>
        /// The sync calls are checked and forwarded in the same way as the slews; this class tests
        /// none of the Can flags before calling.
        /// </summary>
        public void SyncToAltAz(double Azimuth, double Altitude) { CheckConnected("SyncToAltAz"); TelescopeHardware.SyncToAltAz(Azimuth, Altitude); }
        public void SyncToCoordinates(double RightAscension, double Declination) { CheckConnected("SyncToCoordinates"); TelescopeHardware.SyncToCoordinates(RightAscension, Declination); }
        public void SyncToTarget() { CheckConnected("SyncToTarget"); TelescopeHardware.SyncToTarget(); }

        /// <summary>
        /// Writing a target needs a connection too, so a client cannot stage a target before
        /// connecting.
        /// </summary>
        public double TargetDeclination
        {
            get { CheckConnected("TargetDeclination"); return TelescopeHardware.TargetDeclination; }
            set { CheckConnected("TargetDeclination"); TelescopeHardware.TargetDeclination = value; }
        }

        public double TargetRightAscension
        {
            get { CheckConnected("TargetRightAscension"); return TelescopeHardware.TargetRightAscension; }
            set { CheckConnected("TargetRightAscension"); TelescopeHardware.TargetRightAscension = value; }
        }

        public bool Tracking
        {
            get { CheckConnected("Tracking"); return TelescopeHardware.Tracking; }
            set { CheckConnected("Tracking"); TelescopeHardware.Tracking = value; }
        }

        /// <summary>
        /// The DriveRates value is forwarded as given; any check against TrackingRates is not made
        /// here.
        /// </summary>
        public DriveRates TrackingRate
        {
            get { CheckConnected("TrackingRate"); return TelescopeHardware.TrackingRate; }
            set { CheckConnected("TrackingRate"); TelescopeHardware.TrackingRate = value; }
        }

        public ITrackingRates TrackingRates { get { CheckConnected("TrackingRates"); return TelescopeHardware.TrackingRates; } }

        /// <summary>
        /// The DateTime is handed over unchanged, with no conversion of its Kind.
        /// </summary>
        public DateTime UTCDate
        {
            get { CheckConnected("UTCDate"); return TelescopeHardware.UTCDate; }
            set { CheckConnected("UTCDate"); TelescopeHardware.UTCDate = value; }
        }

        /// <summary>
        /// Like Park, this needs a connection, so it throws rather than acting while the link is
        /// down.
        /// </summary>
        public void Unpark() { CheckConnected("Unpark"); TelescopeHardware.Unpark(); }

        #endregion
    }
}
