/*
 * Implements the mount side of an ASCOM Telescope driver, with all state held in one static class
 * and every mount command sent through Serial.ScopeCommand. Init and SetupDialog load and save the
 * ASCOM profile settings. UpdateMountData reads the mount's HcVersion and sets HcMinimumOrMore,
 * which gates tracking control, time setting, axis moves and mount-side sync. Position, slewing,
 * track mode, time and pointing state are read through Throttled wrappers whose Read callbacks
 * send the enquiry commands and refresh the shared static fields. Slews, syncs, park and axis
 * moves pass the Check helpers before commands are sent. Sync offsets, targets and slewState are
 * kept here and applied on both reads and slews.
 */
using System;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Threading;
using System.Reflection;

using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.NOVAS;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;

namespace ASCOM.ElbeRa
{
    #region ElbeRaMount class
    //
    // This class contains all the protocol specific code for the ElbeRa mounts.
    // It is mostly (apart from Init() ) accessed via the static property Telescope.mount.
    //
    internal static class ElbeRaMount
    {
        #region Fields
        //
        // constants
        //
        internal static string driverID;
        /// <summary>
        /// Guards Init so that the profile read and the version log happen only on the first call;
        /// later calls return at once.
        /// </summary>
        static bool initDone;
        /// <summary>
        /// Selects the command variants. Version3 and Version4 share the precise position commands,
        /// and Version2 uses the short getRaDec/getAltAz replies. Any other value makes
        /// CanSlewAsync false and AbortSlew throw. It is not assigned in this class.
        /// </summary>
        internal static ScopeProtocol scopeProtocol;
        /// <summary>
        /// These starting values are replaced by ReadProfile from the profile. CheckHcVersion
        /// compares a major-3 or major-4 HcVersion against the matching minimum.
        /// </summary>
        internal static HcVersion minimumV3Version = new HcVersion(3, 38, 01);
        internal static HcVersion minimumV4Version = new HcVersion(4, 38, 06);
        /// <summary>
        /// The fast interval is shared by the slewing, alt-az, RA/Dec and track mode wrappers. The
        /// time wrapper uses the slow interval, and pointing state has its own ten seconds.
        /// </summary>
        static readonly TimeSpan fastUpdateInterval = TimeSpan.FromMilliseconds(500);
        static readonly TimeSpan slowUpdateInterval = TimeSpan.FromSeconds(2.0);

        //
        // static variables
        //
        internal static HcVersion HcVersion = new HcVersion();
        /// <summary>
        /// Set only in UpdateMountData from CheckHcVersion. While it is false, Sync falls back to
        /// driver offsets, UTCDate uses the PC clock, only the sidereal rate is accepted, and
        /// tracking and MoveAxis are refused.
        /// </summary>
        internal static bool HcMinimumOrMore;
        internal static ScopeModel scopeModel = new ScopeModel();
        /// <summary>
        /// The configured mode sent when tracking is switched on. ReadTrackMode overwrites it only
        /// with a non-off mode read from the mount, so it keeps the last active mode while the
        /// mount is stopped.
        /// </summary>
        internal static TrackMode TrackMode;
        static double rightAscension;                               // approx(?) RA position of the mount (current)
        /// <summary>
        /// RightAscension and Declination add these offsets to the raw mount values, and Slew
        /// subtracts them from the targets. Only the driver-side branch of Sync changes them.
        /// </summary>
        static double rightAscensionOffset = 0.0;                   // user's sync(?) offset in RA
        /// <summary>
        /// NaN means no target has been set. The target getters and CheckSlewAllowed throw
        /// ValueNotSetException while it stays NaN.
        /// </summary>
        static double targetRightAscension = double.NaN;            // slew target RA
        static double declination;                                  // approx(?) Dec position of the mount (current)
        static double declinationOffset = 0.0;                      // user's sync(?) offset in dec
        static double targetDeclination = double.NaN;               // slew target dec
        /// <summary>
        /// The private Slew sets slewing and MoveAxis sets moveAxis. ReadSlewing moves slewing
        /// through settling to noSlew, and AbortSlew and MoveAxis clear it. Slewing reports true
        /// for any value other than noSlew.
        /// </summary>
        internal static SlewState slewState = SlewState.noSlew;     // applies to all slew types
        internal static bool isAligned;                             // set after align with target. stays set until next aligend or connect
        static bool abortSlew;                                      // when slewing, set if AbortSlew method called (see CheckPulseGuide)
        static double altitude;                                     // approx(?) alt position of the mount (current)
        static double azimuth;                                      // approx(?) az position of the mount (current)
        /// <summary>
        /// Reset to now plus maxSlewTime at each goto. While the mount still reports a goto after
        /// this time, ReadSlewing calls AbortSlew. The MaxValue start means no timeout applies
        /// before the first slew.
        /// </summary>
        static DateTime slewEndTime = DateTime.MaxValue;            // time by which the current slew must complete (safety)
        static readonly TimeSpan maxSlewTime = TimeSpan.FromSeconds(180.0);    // time to allow for a slew to complete
        /// <summary>
        /// Set by ReadSlewing to now plus SlewSettleTime seconds when a goto finishes and the
        /// settle time is positive. The settling state lasts until this time passes.
        /// </summary>
        static DateTime settleEndTime;                              // end of settle time
        internal static int SlewSettleTime { get; set; }            // user configurable pause after slew before scope is ready
        internal static bool allowAllSlews = false;                 // user configurable - allow/disallow slews ignoring tracking rate
        /// <summary>
        /// The callback ReadSlewing both queries the mount and advances slewState, so each read of
        /// slewing.Value can change slewState.
        /// </summary>
        static ThrottledValue<bool> slewing = new ThrottledValue<bool>("Slewing", fastUpdateInterval, ReadSlewing);    // whether mount is slewing - not from a slew command but an enquiry command - throttled
        static ThrottledMethod updateAltAz = new ThrottledMethod("UpdateAltAz", fastUpdateInterval, ReadAltAz);     // update alt-az - throtled
        static ThrottledMethod UpdateRaDec = new ThrottledMethod("UpdateRaDec", fastUpdateInterval, ReadRaDec);     // update ra-dec - throttled
        static bool atHome = false;                                 // don't think we do anything with this really
        /// <summary>
        /// Declination in degrees and hour angle in hours, where the hour angle is sidereal time
        /// minus RA wrapped into 0 to 24. SetPark writes both and Park reads them, and both are
        /// persisted in the profile.
        /// </summary>
        static double parkDeclination;                              // saved park mount dec
        static double parkHourAngle;                                // saved park mount HA
        internal static bool atPark = false;                        // are we at the park position
        static bool tracking;                                       // remmeber we usually want the mount to track - can be overridden
        static ThrottledValue<TrackMode> mountTrackMode = new ThrottledValue<TrackMode>("TrackMode", fastUpdateInterval, ReadTrackMode);   // reality mount's tracking state -throttled
        /// <summary>
        /// The TrackingRate getter returns this field without asking the mount. AbortSlew and the
        /// MoveAxis zero-rate path re-send it to restore tracking after manual moves.
        /// </summary>
        internal static DriveRates trackingRate = DriveRates.driveSidereal; // current tracking rate (from the device)
        /// <summary>
        /// The UTCDate getter adds the PC time elapsed since updateTime to lastUtcUpdate.
        /// ReadMountTime sets both together.
        /// </summary>
        static DateTime updateTime;                                 // System time of last mount time update (used to calculate current time in mount)
        static ThrottledMethod updateUTC = new ThrottledMethod("UTCDate", slowUpdateInterval, ReadMountTime);      // update time in mount - throttled
        static DateTime lastUtcUpdate = DateTime.MaxValue;          // base to save reading time every time
        /// <summary>
        /// Slew also writes this value directly with the side predicted from the target hour angle.
        /// ReadPointingState keeps the current value when it cannot ask the mount.
        /// </summary>
        static ThrottledValue<PierSide> pointingState = new ThrottledValue<PierSide>("PointingState", TimeSpan.FromSeconds(10.0), ReadPointingState);  // the pointing state of the mount - throttled
        /// <summary>
        /// Speeds from MoveAxis in the units it sends. Both being zero means no axis is being
        /// driven by MoveAxis, and AbortSlew zeroes both.
        /// </summary>
        static int primaryTps, secondaryTps;                        // speed of move
        internal static bool showHc;                                // show HC form during slewing
        #endregion

        #region Initialisiation - called once only at driver connect
        /// <summary>
        /// Reads the profile before any connection, so that the trace, the park position, the
        /// configured track mode and the minimum versions are known before UpdateMountData runs.
        /// </summary>
        internal static void Init()
        {
            if (initDone) return;
            ReadProfile();      // grab what we can from setup before we connect to get Hc version and mount type
            Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
            Log.Message("Init", "Driver Version {0}", version);
            initDone = true;
        }
        #endregion

        #region Setup Dialog - called on demand - does own profile persistence
        /// <summary>
        /// Shows the setup form only when Serial reports no connection. OK persists the values
        /// through SaveProfile, and any other result reloads them from the profile.
        /// </summary>
        internal static void SetupDialog()
        {
            // don't let them mess while connected 
            // (there should be nothing to do anyway as we lock down the HC and force everything to be set via the driver)
            if (Serial.IsConnected) 
            { 
                MessageBox.Show("Already connected, just press OK", "ElbeRa ASCOM Driver"); 
            } 
            else 
            {
                // The using block disposes the form after ShowDialog returns, whichever button
                // closed it.
                using (SetupDialogForm SetupDialog = new SetupDialogForm())
                {
                    DialogResult result = SetupDialog.ShowDialog();
                    if (result == DialogResult.OK)
                    {
                        SaveProfile();
                        return;
                    }
                    ReadProfile();      // back out any changes we made from the saved ones
                }
            }
        }
        #endregion

        #region Profile persistence - done here rather than in driver class because setup needs to persist more
        /// <summary>
        /// Every key is read under driverID, so driverID must hold the driver's id before the first
        /// call. Missing keys fall back to the defaults given here. The minimum version strings are
        /// parsed by the HcVersion constructor.
        /// </summary>
        private static void ReadProfile()
        {
            using (Profile driverProfile = new Profile() { DeviceType = "Telescope" })
            {
                Log.trace.Enabled = driverProfile.GetValue(driverID, "TraceEnabled", true);
                parkHourAngle = driverProfile.GetValue(driverID, "ParkHourAngle", 0.0);
                parkDeclination = driverProfile.GetValue(driverID, "ParkDeclination", 0.0);
                TrackMode = driverProfile.GetValue<TrackMode>(driverID, "TrackMode", ASCOM.ElbeRa.TrackMode.equatorial);
                SlewSettleTime = driverProfile.GetValue(driverID, "SlewSettleTime", 0);
                showHc = driverProfile.GetValue(driverID, "ShowHc", true);
                isAligned = driverProfile.GetValue(driverID, "IsAligned", false);
                allowAllSlews = driverProfile.GetValue(driverID, "AllowAllSlews", false);
                // The minimum versions are read here but never written by SaveProfile, so they
                // come only from the stored profile or these defaults.
                minimumV3Version = new HcVersion(driverProfile.GetValue(driverID, "MinimumV3Version", string.Empty, "032601"));
                minimumV4Version = new HcVersion(driverProfile.GetValue(driverID, "MinimumV4Version", string.Empty, "042606"));
            }
        }

        /// <summary>
        /// Called when the setup dialog returns OK, by SetPark, and by UpdateMountData when the
        /// mount's track mode differs from the configured one.
        /// </summary>
        private static void SaveProfile()
        {
            using (Profile driverProfile = new Profile() { DeviceType = "Telescope" })
            {
                driverProfile.WriteValue(driverID, "TraceEnabled", Log.trace.Enabled);
                driverProfile.WriteValue<ASCOM.ElbeRa.TrackMode>(driverID, "TrackMode", TrackMode);
                driverProfile.WriteValue(driverID, "SlewSettleTime", SlewSettleTime);
                driverProfile.WriteValue(driverID, "ParkHourAngle", parkHourAngle);
                driverProfile.WriteValue(driverID, "ParkDeclination", parkDeclination);
                driverProfile.WriteValue(driverID, "IsAligned", isAligned);
                driverProfile.WriteValue(driverID, "AllowAllSlews", allowAllSlews);
                driverProfile.WriteValue(driverID, "ShowHc", showHc);
            }
        }
        #endregion

        #region Mount actions
        #region mount information: Declination, RightAscension, Altitude, Azimuth, SlewSettleTime
        /// <summary>
        /// Returns the raw mount declination plus the sync offset. The raw value is refreshed
        /// through the throttled RA/Dec read.
        /// </summary>
        internal static double Declination
        {
            get
            { 
                CheckConnected("Declination");
                UpdateRaDec.Update();
                return declination + declinationOffset;
            }
        }
        /// <summary>
        /// Returns the raw mount RA in hours plus the sync offset, after the throttled RA/Dec read.
        /// </summary>
        internal static double RightAscension
        {
            get
            {
                CheckConnected("RightAscension");
                UpdateRaDec.Update();
                return rightAscension + rightAscensionOffset;
            }
        }
        internal static double TargetDeclination
        {
            get
            {
                // Reading before any value is set throws ValueNotSetException through CheckRange's
                // NaN test. The valid range is inclusive, from -90 to 90 degrees.
                CheckRange("TargetDeclination", -90.0, targetDeclination, 90.0);
                Log.Message("TargetDeclination", "Get {0}", targetDeclination);
                return targetDeclination;
            }
            set
            {
                Log.Message("TargetDeclination", "Set {0}", value);
                // A rejected value leaves the previous target unchanged, because the field is
                // assigned only after the range check passes.
                CheckRange("TargetDeclination", -90.0, value, 90.0);
                targetDeclination = value;
            }
        }
        internal static double TargetRightAscension
        {
            get
            {
                Log.Message("TargetRightAscension", "Get {0}", targetRightAscension);
                // RA is in hours with 0 and 24 both accepted. An unset target throws
                // ValueNotSetException.
                CheckRange("Target Right Ascension", 0.0, targetRightAscension, 24);
                return targetRightAscension;
            }
            set
            {
                Log.Message("TargetRightAscension", "Set {0}", value);
                CheckRange("Target Right Ascension", 0.0, value, 24);
                targetRightAscension = value;
            }
        }
        /// <summary>
        /// Altitude is computed from the raw RA/Dec, without sync offsets, through Location's
        /// topocentric conversion rather than read from the mount, and the result is kept in the
        /// altitude field.
        /// </summary>
        internal static double Altitude
        {
            get
            {
                CheckConnected("Altitude");
                UpdateRaDec.Update();
                Location.SetTopocentric(rightAscension, declination);
                altitude = Location.ElevationTopocentric;
                Log.Message("Altitude", "Get {0}", altitude);
                return altitude;
            }
        }
        /// <summary>
        /// Azimuth is computed the same way as Altitude, from the raw RA/Dec converted by Location.
        /// </summary>
        internal static double Azimuth
        {
            get
            {
                CheckConnected("Azimuth");
                UpdateRaDec.Update();
                Location.SetTopocentric(rightAscension, declination);
                azimuth = Location.AzimuthTopocentric;
                Log.Message("Azimuth", "Get {0}", azimuth);
                return azimuth;
            }
        }
        #endregion

        #region slew axis static guide
        /// <summary>
        /// Needs HcMinimumOrMore and a site location other than exactly latitude 0 and longitude 0.
        /// </summary>
        internal static bool CanSlewAltAz
        {
            get
            {
                CheckConnected("CanSlewAltAz");
                if (HcMinimumOrMore)
                    return (Location.Latitude != 0.0 || Location.Longitude != 0.0);
                else
                    return false;
            }
        }
        /// <summary>
        /// True only for Version3 and Version4 protocols, which CheckSlewAllowed checks for async
        /// slews.
        /// </summary>
        internal static bool CanSlewAsync
        {
            get
            {
                CheckConnected("CanSlewAsync");
                switch (scopeProtocol) {
                case ScopeProtocol.Version3:
                case ScopeProtocol.Version4:
                    return true;
                default:
                    return false;
                }
            }
        }

        /// <summary>
        /// Refused when parked. It sends the escape command, clears slewState, and then restores
        /// tracking according to the configured TrackMode.
        /// </summary>
        internal static void AbortSlew()
        {
            CheckConnected("AbortSlew");
            if (atPark) throw new ASCOM.ParkedException();

            switch (scopeProtocol) {
            case ScopeProtocol.Version3:
            case ScopeProtocol.Version4:
                Serial.ScopeCommand(SynScanCommand.escape);
                slewState = SlewState.noSlew;
                break;
            default:
                throw new MethodNotImplementedException("AbortSlew");
            }
            // restore tracking rate or do a fast change back to the previous rate if we aborted a user guided MoveAxis
            switch (TrackMode) {
            // For the off and altAz modes, the Tracking setter re-sends the track mode using the
            // cached tracking flag.
            case TrackMode.off:
            case TrackMode.altAz:
                Tracking = tracking;
                break;
            case TrackMode.equatorial:
            case TrackMode.equatorialPlusPEC:
                // For the equatorial modes, the current rate is re-sent, which ends any MoveAxis
                // guide rate, and both axis speeds are cleared.
                TrackingRate = trackingRate;
                primaryTps = secondaryTps = 0;
                break;
            }
            // The RA/Dec and alt-az wrappers are reset after the mount stops, since the position
            // has changed.
            UpdateRaDec.Reset();
            updateAltAz.Reset();
            Log.trace.LogMessage("AbortSlew", "done");
        }

        /// <summary>
        /// Validates the given coordinates, stores them as targets and slews. The targets are
        /// stored before CheckSlewAllowed runs, so they stay set even if the slew is then rejected.
        /// </summary>
        internal static void Slew(string message, double rightAscension, double declination, bool async)
        {
            Log.Message(message, "Slew Ra {0}, Dec {1}, async {2}", rightAscension, declination, async);
            CheckConnected(message);
            CheckRange(message + " RightAscension", 0.0, rightAscension, 24.0);
            CheckRange(message + " Declination", -90.0, declination, 90.0);
            TargetRightAscension = rightAscension;
            TargetDeclination = declination;
            CheckSlewAllowed(message, false, async);
            Slew(message, async);
        }
        /// <summary>
        /// Slews to the stored targets. With async set it returns once the goto is sent; otherwise
        /// it blocks until Slewing turns false, which includes any settle time.
        /// </summary>
        internal static void Slew(string message, bool async)
        {
            Log.Message(message, "Start, async {0}", async);
            CheckConnected(message);
            CheckSlewAllowed(message, false, async);
            // Targets are in the synced frame, so the offsets are taken off before sending. For
            // example, a target RA of 5.10 h with an offset of 0.10 h sends 5.00 h.
            Slew(targetRightAscension - rightAscensionOffset, targetDeclination - declinationOffset);
            // Predicts the pier side from the target hour angle wrapped into -12 to +12 h. For
            // example, sidereal time 10 h and RA 23 h give -13, which wraps to +11, so pierEast.
            double ha = SiderealTime - targetRightAscension;
            if (ha > 12.0) ha -= 24.0;
            if (ha < -12.0) ha += 24.0;
            pointingState.Value = ha < 0.0 ? PierSide.pierWest : PierSide.pierEast;
            Log.Message("Slew", " ha {0}, pointing State {1}", ha, pointingState.Value);
            if (async) return;

            // Polls every 500 ms. Each read of Slewing runs ReadSlewing, which also applies the
            // slew timeout.
            do { Thread.Sleep(500); } while (Slewing);
        }

        /// <summary>
        /// Sends the goto with RA converted from hours to degrees. Callers must pass coordinates in
        /// the mount's own frame, with offsets already removed.
        /// </summary>
        private static void Slew(double rightAscension, double declination)
        {
            double ra = rightAscension, dec = declination;
            byte[] reply;
            try {
                Log.Message("Slew", "Ra {0}, Dec {1}", ra, dec);
                // The timeout base and the slewing reset come before the command, so the first
                // poll after it sees the new slew.
                slewEndTime = DateTime.Now + maxSlewTime;
                slewing.Reset(); // because this should change the state
                reply = Serial.ScopeCommand(SynScanCommand.goTo,
                                            ConvertSynScan.DegToHex(ra * 15.0),
                                            SynScanCommand.comma,
                                            ConvertSynScan.DegToHex(dec));
                // slewState becomes slewing only after ScopeCommand returns. A throwing command
                // leaves noSlew and rethrows to the caller.
                abortSlew = false;
                slewState = SlewState.slewing;
            }
            catch (Exception ex) {
                Log.Issue("Slew", "Ra {0}, dec {1}, error {2}", rightAscension, declination, ex);
                slewState = SlewState.noSlew;
                throw;
            }
        }

        private static void SlewAxis(double primaryAxis, double secondaryAxis)
        {
            byte[] reply;
            try {
                Log.Message("SlewAxis", "Primary {0}, Secondary {1}", primaryAxis, secondaryAxis);
                slewEndTime = DateTime.Now + maxSlewTime;
                slewing.Reset(); // because this should change the state
                reply = Serial.ScopeCommand(SynScanCommand.passThrough,
                                            ConvertSynScan.DegToHex(primaryAxis),
                                            SynScanCommand.comma,
                                            ConvertSynScan.DegToHex(secondaryAxis));
                abortSlew = false;
                slewState = SlewState.slewing;
            }
            catch (Exception ex) {
                Log.Issue("SlewAxis", "Primary {0}, Secondary {1}, error {2}", primaryAxis, secondaryAxis, ex);
                slewState = SlewState.noSlew;
            }
        }

        /// <summary>
        /// The value comes from the slewing wrapper, whose read callback also moves slewState on,
        /// so this getter can change state.
        /// </summary>
        internal static bool Slewing
        {
            get
            {
                CheckConnected("Slewing");
                Log.Message("Slewing", "SlewState {0}, slewing {1}", slewState, slewing.Value);
                return slewing.Value;
            }
        }
        /// <summary>
        /// Checks the capability, the slew preconditions and the ranges, then rejects any altitude
        /// below zero. Azimuth must be 0 to 360 and altitude -90 to 90, inclusive.
        /// </summary>
        internal static void SlewToAltAz(double azimuth, double altitude, bool async, string message)
        {
            Log.Message(message, "SlewToAltAz Azm {0}, Alt {1}, async {2}", azimuth, altitude, async);
            CheckConnected(message);
            if (!CanSlewAltAz) {
                Log.Message(message, "Not implemented");
                throw new MethodNotImplementedException(message);
            }
            CheckSlewAllowed(message, true, async);
            CheckRange(message + " Azimuth", 0.0, azimuth, 360.0);
            CheckRange(message + " Altitude", -90.0, altitude, 90.0);
            if (altitude < 0.0) {
                Log.Message(message, "Positions that are below the horizon are not allowed");
                throw new InvalidOperationException(message + " - positions that are below the horizon are not allowed");
            }
            // Location converts the alt-az pair to topocentric RA/Dec, which is sent directly with
            // no sync offsets taken off and no targets changed.
            Location.SetAzimuthElevation(azimuth, altitude);
            Slew(Location.RATopocentric, Location.DECTopocentric);
            if (async) return;
            // Polls every 500 ms until the slew, including settling, completes.
            do { Thread.Sleep(500); } while (Slewing);
        }
        internal static bool CanSync
        {
            get { return true; }
        }
        /// <summary>
        /// Syncs to the stored targets. With HcMinimumOrMore the mount is told its position;
        /// otherwise the driver keeps offsets between target and raw position.
        /// </summary>
        internal static void Sync(string message)
        {
            CheckConnected(message);
            CheckParked(message);
            if (HcMinimumOrMore) {
                double rightAscension = targetRightAscension;
                double declination = targetDeclination;
                Log.Message(message, "Target: {0}, {1}", rightAscension, declination);
                // Mount-side sync sends RA in degrees (hours times 15) and leaves the driver
                // offsets as they were.
                Serial.ScopeCommand(SynScanCommand.sync, 
                                    ConvertSynScan.DegToHex(rightAscension * 15.0), 
                                    SynScanCommand.comma, 
                                    ConvertSynScan.DegToHex(declination));
            }
            else {  // apply environmental correction to avoid drift
                // The forced update makes the raw position current before the offsets are taken
                // from it.
                UpdateRaDec.Update(true);       // update while user adjusts so no correction at next update
                // For example, a target RA of 5.10 h against a raw 5.00 h gives an offset of 0.10,
                // so RightAscension later reports raw plus 0.10.
                rightAscensionOffset = targetRightAscension - rightAscension;
                declinationOffset = targetDeclination - declination;
                Log.Message(message, "driver sync: {0}, {1}, offsets {2}, {3}", targetRightAscension, targetDeclination, rightAscensionOffset, declinationOffset);
            }
            UpdateRaDec.Reset();    // that was a oneoff sync so don't inhibit normal updates
        }
        private static void UpdateAltAz()
        {
            updateAltAz.Update();
        }

        /// <summary>
        /// Always false here, so AtHome always returns false and FindHome always throws.
        /// </summary>
        internal static bool CanFindHome
        {
            get { return false; }
        }
        internal static bool AtHome
        {
            get
            {
                if (!CanFindHome) return false;
                return atHome;
            }
        }
        internal static void FindHome()
        {
            throw new NotImplementedException("FindHome"); 
        }
        /// <summary>
        /// Parking needs the ability to stop tracking, and CanUnpark and CanSetPark follow this
        /// value.
        /// </summary>
        internal static bool CanPark
        {
            get
            {
                CheckConnected("CanPark");
                return CanSetTracking;  // can only do it if we can disable tracking
            }
        }
        internal static bool CanUnpark
        {
            get { return CanPark; } // has to be the same
        }
        internal static bool CanSetPark
        {
            get { return CanPark; } // if we can Park then we can define a park position
        }
        // Blocking, confirmed implementation
        internal static void Park()
        {
            // Blocks until the park slew ends or three minutes pass. Does nothing more when
            // already parked.
            CheckConnected("Park");
            if (!CanPark) {
                Log.Message("Park", "Not implemented");
                throw new MethodNotImplementedException("Park");
            }

            if (atPark) {
                Log.Message("Park", "already parked");
            }
            else {
                Log.Message("Park", "start, atPark {0}", atPark);
                // Turns the saved hour angle back into an RA for the current sidereal time. For
                // example, sidereal 3 h and park HA 5 h give -2, which becomes 22 h.
                double ha =  SiderealTime - parkHourAngle;
                if (ha < 0.0) { ha += 24.0; }
                // The slew is started async so this method can apply its own timeout. Slew's
                // checks require tracking to be on unless allowAllSlews is set.
                Slew("Park", ha, parkDeclination, true);
                DateTime timeout = DateTime.Now + TimeSpan.FromSeconds(180);
                // Polls each second. After 180 s it aborts the slew and throws DriverException,
                // leaving atPark false.
                while (Slewing) {
                    Thread.Sleep(1000);
                    if (DateTime.Now > timeout) {
                        Log.Issue("Park", "Not completed in 3 minutes");
                        AbortSlew();
                        throw new DriverException("Park failed to move to the Park position in 3 minutes");
                    }
                }
                // Tracking is stopped before atPark is set, so a failing Tracking setter leaves
                // the mount unparked.
                Tracking = false;
                atPark = true;
                Log.Message("Park", "done, atPark {0}", atPark);
            }
        }
        /// <summary>
        /// Stores the current raw position as the park position, refusing positions below the
        /// horizon.
        /// </summary>
        internal static void SetPark()
        {
            CheckConnected("SetPark");
            if (!CanSetPark) {
                Log.Message("SetPark", "Not implemented");
                throw new MethodNotImplementedException("SetPark");
            }
            UpdateRaDec.Update();
            CheckForHorizon("SetPark", rightAscension, declination);
            parkDeclination = declination;
            // For example, sidereal 2 h and RA 20 h give -18, which becomes an hour angle of 6 h.
            double ha = SiderealTime - rightAscension;
            if (ha < 0.0) { ha += 24.0; }
            parkHourAngle = ha;
            Log.Message("SetPark", "ParkHourAngle {0}, ParkDeclination {1}", parkHourAngle, parkDeclination);
            // Persisted at once, so the park position survives a restart.
            SaveProfile();
        }
        // Blocking, confirmed implementation;
        internal static void Unpark()
        {
            // Clears the parked state after switching tracking on. The Tracking setter can throw
            // before atPark is cleared.
            CheckConnected("Unpark");
            if (!CanUnpark) {
                Log.Message("Unpark", "Not implemented");
                throw new MethodNotImplementedException("Unpark");
            }
            Tracking = true;    // start tracking usually. Some drivers may want to do additional things too
            atPark = false;
        }
        #endregion

        #region tracking static guide
        /// <summary>
        /// Only Version3 and Version4 mounts that pass the version minimum can switch tracking.
        /// </summary>
        internal static bool CanSetTracking
        {
            // we are doing the HcMinimumOrMore version here
            get
            {
                switch (scopeProtocol) {
                case ScopeProtocol.Version3:
                case ScopeProtocol.Version4:
                    return HcMinimumOrMore;
                default:  // earlier versions not supported
                    return false;
                }
            }
        }

        /// <summary>
        /// Without HcMinimumOrMore, the getter returns the cached flag, which UpdateMountData sets
        /// to true.
        /// </summary>
        internal static bool Tracking
        {
            get
            {
                CheckConnected("Tracking");
                // we can't enquire whether the mount is tracking or not
                // but since HC 3.40 we do get the tracking mode - so we infer tracking state from the tracking mode
                // this will throw an exception if it fails
                if (HcMinimumOrMore) {
                    // Reading mountTrackMode.Value can run ReadTrackMode, which also updates
                    // tracking and TrackMode.
                    tracking = (mountTrackMode.Value != TrackMode.off);
                }
                Log.Message("get Tracking", "get {0}", tracking);
                return tracking;
            }
            set
            {
                CheckConnected("Tracking");
                if (!CanSetTracking) { 
                    throw new PropertyNotImplementedException("Tracking", true);        // if the mount has no brakes
                }
                Log.Message("Tracking", "set {0}", value);
                if (HcMinimumOrMore) {
                    tracking = value;
                    // On sends the configured TrackMode as a byte, and off sends TrackMode.off.
                    // The cached flag is updated before the command is sent.
                    TrackMode trackMode = value ? TrackMode : TrackMode.off;
                    Serial.ScopeCommand(SynScanCommand.setTrackMode, (byte)trackMode);
                    mountTrackMode.Reset();     // so next read is fresh
                }
            }
        }
        /// <summary>
        /// Derived from the configured TrackMode, not read from the mount.
        /// </summary>
        internal static AlignmentModes AlignmentMode
        {
            // reports alt-az when the track mode is alt-az, otherwise german polar
            get
            {
                CheckConnected("AlignmentMode");
                AlignmentModes alignmentMode = (TrackMode == TrackMode.altAz) ? AlignmentModes.algAltAz : AlignmentModes.algGermanPolar;
                Log.Message("AlignmentMode", "Get {0}", alignmentMode);
                return alignmentMode;
            }
        }

        /// <summary>
        /// The getter returns the cached field. The setter maps lunar, sidereal and solar to
        /// TrackRates and sends it as a guide rate on the azimuth axis.
        /// </summary>
        internal static DriveRates TrackingRate
        {
            // ignored if tracking is off
            get 
            {
                return trackingRate;
            }
            set 
            {
                CheckConnected("TrackingRate");
                // specs say that setting it back to sidereal should work even if the mount doesn't
                if (!HcMinimumOrMore) {
                    // Without HcMinimumOrMore, sidereal is accepted as a no-op and any other rate
                    // throws.
                    if (value == DriveRates.driveSidereal) {
                        return;
                    }
                    throw new InvalidValueException("Tracking Rate", value.ToString(), "Sidereal rate only");
                }
                TrackRates trackRate = TrackRates.sidereal;
                switch (value) {
                case DriveRates.driveLunar:
                    trackingRate = value;
                    trackRate = TrackRates.lunar;
                    break;
                case DriveRates.driveSidereal:
                    trackingRate = value;
                    trackRate = TrackRates.sidereal;
                    break;
                case DriveRates.driveSolar:
                    trackingRate = value;
                    trackRate = TrackRates.solar;
                    break;
                default: 
                    throw new InvalidValueException("TrackingRate", value.ToString(), "Sidereal, Solar, Lunar");
                }
                try {
                    // The guide-rate sign follows the hemisphere: positive for latitude 0 and
                    // above, negative for southern sites.
                    MessageId posNeg = Location.Latitude >= 0.0 ? MessageId.MC_SET_POS_GUIDERATE : MessageId.MC_SET_NEG_GUIDERATE;
                    AuxCommand(DeviceId.azm, posNeg, 0, (int)trackRate);
                }
                catch (Exception ex) {
                    Log.Issue("set TrackingRate", "Error {0}", ex);
                    throw;
                }
            }
        }
        #endregion
        #region mount time/position static guide
        /// <summary>
        /// The getter extrapolates the last mount time by the PC time since it was read. The setter
        /// sends local time fields to the mount.
        /// </summary>
        internal static DateTime UTCDate
        {
            get
            {
                CheckConnected("UTCDate");
                updateUTC.Update();
                // For example, if the mount read 21:00:00 and 1.5 s have passed since updateTime,
                // 21:00:01.5 is returned.
                return lastUtcUpdate + (DateTime.UtcNow - updateTime);
            }
            set
            {
                CheckConnected("set UTCDate");
                if (!HcMinimumOrMore) {
                    Log.Message("UTCDate", "PropertyNotImplementedException");
                    throw new PropertyNotImplementedException("UTCDate", true);
                }
                // The mount takes local time fields, the year minus 2000, the standard UTC offset
                // in whole hours as a byte, and a daylight flag.
                TimeZoneInfo timeZone = TimeZoneInfo.Local;
                TimeSpan tzOffset = timeZone.BaseUtcOffset;
                DateTime localTime = value.ToLocalTime();
                int isDst = timeZone.IsDaylightSavingTime(value) ? 1:0;
                // A negative offset is masked into one byte. For example, -5 h becomes 251.
                int tzByte = (int)tzOffset.TotalHours & 0xff;
                try {
                    Serial.ScopeCommand(SynScanCommand.setTime, (byte)localTime.Hour, (byte)localTime.Minute, (byte)localTime.Second,
                                                                (byte)localTime.Month, (byte)localTime.Day, (byte)(localTime.Year - 2000),
                                                                (byte)tzByte, (byte)isDst);
                    // The byte is turned back into a signed value for the log only, so 251 logs as
                    // -5.
                    if (tzByte > 127) tzByte -= 256;
                    Log.Message("UTCDate", "set UTC local {0}, tz {1}, dst {2}", localTime, tzByte, isDst);
                }
                catch (Exception ex) {
                    Log.Issue("set UTCDate", "Error : {0}", ex);
                    throw;
                }
                finally {
                    // Resets the time wrapper whether the command succeeded or failed.
                    updateUTC.Reset();      // so we repoll next time
                }
            }
        }

        /// <summary>
        /// Returns local apparent sidereal time in hours: Greenwich apparent sidereal time from
        /// NOVAS 3.1 plus longitude divided by 15, wrapped into 0 to 24.
        /// </summary>
        internal static double SiderealTime
        {
            get
            {
                using (var novas31 = new ASCOM.Astrometry.NOVAS.NOVAS31()) { 
                    double siderealTime = 0.0;
                    double date = Utilities.SUtil.DateUTCToJulian(UTCDate);
                    // The Julian date comes from UTCDate, so it follows the mount's clock when
                    // HcMinimumOrMore is set.
                    novas31.SiderealTime(date, 0, novas31.DeltaT(date),
                                         ASCOM.Astrometry.GstType.GreenwichApparentSiderealTime, 
                                         Method.CIOBased, Accuracy.Reduced, ref siderealTime);
                    // For example, Greenwich 3 h at longitude -75 degrees gives 3 - 5 = -2, which
                    // becomes 22 h. Greenwich 23 h at +150 degrees gives 33, which the modulo
                    // turns into 9.
                    siderealTime += Location.Longitude / 15.0;
                    if (siderealTime < 0.0) siderealTime += 24.0;
                    siderealTime = siderealTime % 24.0;
                    Log.Message("Sidereal time", "{0}", siderealTime);
                    return siderealTime;
                }
            }
        }
        /// <summary>
        /// Throws PropertyNotImplementedException when the pointing state is unknown, including
        /// after a failed read. Setting the side is never supported.
        /// </summary>
        internal static PierSide SideOfPier
        {
            get 
            {
                CheckConnected("SideOfPier");
                PierSide sideOfPier = pointingState.Value;
                Log.Message("SideOfPier", "get {0}", sideOfPier);
                if (sideOfPier == PierSide.pierUnknown) {
                    throw new PropertyNotImplementedException("SideOfPier", false); // that's what the API calls for
                }
                return sideOfPier;
            }
            set 
            {
                Log.Message("SideOfPier", "Set Not implemented");
                throw new PropertyNotImplementedException("SideOfPier", true); 
            }
        }
        /// <summary>
        /// Uses the hour angle wrapped into -12 to +12 h, with a dead band of 0.05 h each side of
        /// the meridian. For example, HA -0.03 returns pierUnknown, and HA -2 returns pierWest.
        /// </summary>
        internal static PierSide DestinationSideOfPier(double rightAscension, double declination)
        {
            // this assumes the mount is NEVER deliberately parked on the other side of the pier
            double ha = SiderealTime - rightAscension;
            if (ha > 12.0) ha -= 24.0;
            if (ha < -12.0) ha += 24.0;
            PierSide sideOfPier = PierSide.pierUnknown;
            if (ha < -0.05) sideOfPier = PierSide.pierWest;
            if (ha > 0.05) sideOfPier = PierSide.pierEast;
            Log.Message("DestinationSideOfPier", "Ra {0}, Dec {1}, Ha {2}, DSOP {3}", rightAscension, declination, ha, sideOfPier);
            return sideOfPier;
        }
        #endregion

        #region static pulseguide
        /// <summary>
        /// Drives one axis by sending a guide rate. HcMinimumOrMore and the axis are checked before
        /// the connection check, and the tertiary axis is never supported.
        /// </summary>
        internal static void MoveAxis(TelescopeAxes axis, double rate)
        {
            if (!HcMinimumOrMore || axis == TelescopeAxes.axisTertiary) {
                Log.Message("MoveAxis", "Not implemented");
                throw new MethodNotImplementedException("MoveAxis");
            }
            CheckConnected("MoveAxis");
            // The rate is in degrees per second, limited to plus or minus 4 inclusive.
            CheckRange("MoveAxis", -4.0, rate, 4.0);
            CheckParked("MoveAxis");

            // Scales degrees per second to arcseconds per second times 4. For example, 0.5 deg/s
            // gives 7200 and 4 deg/s gives 57600.
            int tps = (int)(rate * 3600.0 * 4.0);
            Log.Message("MoveAxis", "Axis {0}, rate {1}, tps {2}", axis, rate, tps);
            DeviceId deviceId;
            MessageId msgId;
            switch (axis) {
            case TelescopeAxes.axisPrimary:
                deviceId = DeviceId.azm;
                primaryTps = tps;
                // A zero primary rate while tracking re-sends the tracking rate instead of a zero
                // guide rate, and clears slewState only when the secondary axis is also still.
                if (tps == 0 && tracking) {     // special case : restore tracking state (Rate is always 0)
                    TrackingRate = trackingRate;
                    if (secondaryTps == 0) slewState = SlewState.noSlew;
                    return;                     // avoid resetting slewState to moveAxis
                }
                break;      // otherwise allow tracking to be turned off and feedback that we are sending mount is slewing
            case TelescopeAxes.axisSecondary:
                deviceId = DeviceId.alt;
                secondaryTps = tps;
                break;      // otherwise allow tracking to be turned off and feedback that we are sending mount is slewing
            default:        // cannot actually happen (well not unless ASCOM makes another breaking change)
                return;
            }
            // see manual PC_Command_set_v2.pdf
            // 4.38 does not appear to use the command_set_2 because it does not appear to have the signature bytes
            msgId = (tps > 0) ? MessageId.MC_SET_POS_GUIDERATE : MessageId.MC_SET_NEG_GUIDERATE;
            Log.Message("MoveAxis", "Device {0}, MsgId {1}, primayTps {2}, secondaryTps {3}", deviceId, msgId, primaryTps, secondaryTps);
            AuxCommand(deviceId, msgId, 0, Math.Abs(tps));
            // There's no point doing an axis move with rate 0
            if (primaryTps == 0 && secondaryTps == 0) {
                slewState = SlewState.noSlew;
                Tracking = tracking;        // restore tracking state
            }
            else {
                slewState = SlewState.moveAxis;
                slewing.Reset();            // because this should change the state
            }
        }
        #endregion
        #endregion

        #region support functions
        #region check code
        /// <summary>
        /// Throws NotConnectedException and logs the property or method name whenever Serial
        /// reports no connection.
        /// </summary>
        internal static void CheckConnected(string propertyOrMethod)
        {
            if (!Serial.IsConnected) {
                Log.Issue("CheckConnected", "Failed for {0}", propertyOrMethod);
                throw new NotConnectedException(propertyOrMethod);
            }
        }

        /// <summary>
        /// Bounds are inclusive. NaN is treated as never set and throws ValueNotSetException before
        /// the range test.
        /// </summary>
        internal static void CheckRange(string parameter, double min, double value, double max)
        {
            if (double.IsNaN(value)) {
                Log.Message("CheckRange", "{0} is NaN", parameter);
                throw new ValueNotSetException(parameter);
            }
            if (value < min || value > max) {
                Log.Message("CheckRange", "{0} = {1} is not in the range {2} to {3}", parameter, value, min, max);
                throw new InvalidValueException(parameter, value.ToString(), String.Format("{0} to {1}", min, max));
            }
        }

        /// <summary>
        /// Treats the coordinates as J2000 and rejects the slew when Location's topocentric
        /// elevation is below zero.
        /// </summary>
        internal static void CheckForHorizon(string message, double rightAscension, double declination)
        {
            Location.SetJ2000(rightAscension, declination);
            if (Location.ElevationTopocentric < 0.0) {
                Log.Message(message, "Positions that are below the horizon are not allowed");
                throw new InvalidOperationException(message+ " - positions that are below the horizon are not allowed");
            }
        }

        //
        // Preconditions are true for a mount in this state and a slew command would throw an exception if any are false
        // This just finds them.
        // It doesn't actually change any property or set/reset any state, although one or 2 methods update
        // member variables that will be seen externally - in the cause of optimising read transactions with the mount
        // under the assumption that the environment is unchanged.
        //
        private static void CheckSlewAllowed(string message, bool altAzSlew, bool async)
        {
            // The order of checks decides which exception the caller sees: connection, capability
            // or targets, async support, parked, tracking state, then horizon.
            CheckConnected(message);
            if (altAzSlew) {
                if (!CanSlewAltAz) {
                    Log.Message(message, "AltAz slew Not implemented");
                    throw new MethodNotImplementedException(message + " AltAz slew not available");
                }
            }
            else {
                // Equatorial slews need both targets set. Alt-az slews only need CanSlewAltAz.
                if (double.IsNaN(targetDeclination)) {
                    Log.Message(message, "Target Declination not set");
                    throw new ValueNotSetException("Target Declination");
                }
                if (double.IsNaN(targetRightAscension)) {
                    Log.Message(message, "Target Right Ascension not set");
                    throw new ValueNotSetException("Target Right Ascension");
                }
            }
            if (async && !CanSlewAsync) {
                Log.Message(message, "Async slew not available");       // don't think this will ever happen
                throw new MethodNotImplementedException("Async slew not available");
            }
            CheckParked(message);
            CheckTracking(message, altAzSlew);      // if AltAz and tracking, or RaDec and not tracking
            // The horizon check uses the stored targets, which still include the sync offsets.
            if (!altAzSlew) CheckForHorizon(message, targetRightAscension, targetDeclination);
        }

        /// <summary>
        /// Throws ParkedException while atPark is set. Sync, MoveAxis and every slew path call it.
        /// </summary>
        internal static void CheckParked(string message)
        {
            if (atPark) {
                Log.Issue(message, "Not allowed when Parked");
                throw new ParkedException();
            }
        }

        /// <summary>
        /// With allowAllSlews set, both tracking rules are skipped. Otherwise alt-az slews need
        /// tracking off and RA/Dec slews need it on.
        /// </summary>
        private static void CheckTracking(string message, bool altAzSlew)
        {
            if (allowAllSlews) return;      // this has always been in because it doesn't seem right to me
            if (altAzSlew && tracking) {    // slewing in altaz mode while tracking is bad
                Log.Message(message, "AltAz slew not allowed when tracking");
                throw new TrackingException(message, altAzSlew: true, tracking: true);
            }
            if (!altAzSlew && !tracking) {  // slewing in RaDec mode while not tracking is bad
                Log.Message(message, "RaDec slew not allowed when not tracking");
                throw new TrackingException(message, altAzSlew: false, tracking: false);
            }
        }
        #endregion
        #region 'update' functions
        /// <summary>
        /// this function was used in an older version of the driver
        /// since the driver is using the GoTo command the motor is already aligned
        /// 
        /// now this function returns value only from a calculation
        /// this calculation is for old driver version where alignment was true after
        /// the  first startup
        /// from this last driver version alignment require one goto operation before the new align command
        /// 
        /// Since version 6.0, alignment call new align command.
        /// </summary>
        private static bool IsAligned
        {
            get
            {
                if (isAligned) {
                    return isAligned;
                }
                else if (scopeProtocol == ScopeProtocol.Version2) {
                    isAligned = true;           // (they could have done a sync)
                    return true;                // for previous alignment mechanism still in use in that protocol
                }
                else

                {
                    try {
                        var response = Serial.ScopeCommand(SynScanCommand.check_unknown1);
                        if (response[0] == 1) {
                            isAligned = true;
                            Log.Message("IsAligned", "true, Tracking {0}, TrackMode {1}", tracking, TrackMode);
                            if (tracking) {
                                atPark = false;
                            }
                        }
                    }
                    catch (Exception ex) {
                        Log.Issue("IsAligned", "Error {0}", ex);
                        throw;
                    }
                    return isAligned;
                }
            }
        }
        /// <summary>
        /// Reads HcVersion, then, when it meets the minimum, the model, the location and the track
        /// mode. Each read failure is logged rather than thrown.
        /// </summary>
        internal static void UpdateMountData()
        {
            byte[] response;
            try {
                response = Serial.ScopeCommand(SynScanCommand.getVersion);
                // The reply length decides the version format: 2 or 3 bytes give major and minor,
                // 4 bytes give three parts, and 6 or 7 bytes are parsed as text. Other lengths
                // leave HcVersion unchanged.
                switch (response.Length) {
                case 2:
                case 3:
                    HcVersion = new HcVersion((int)response[0], (int)response[1], 0);
                    break;
                case 4:
                    HcVersion = new HcVersion((int)response[0], (int)response[1], (int)response[2]);
                    break;
                case 6:
                case 7:
                    // Code page 1252 turns each reply byte into one character for the HcVersion
                    // string constructor.
                    string responseString = Encoding.GetEncoding(1252).GetString(response);
                    HcVersion = new HcVersion(responseString);
                    break;
                default:
                    Log.Message("UpdateMountData", "GetVersion - unrecognised reply, length {0}", response.Length);
                    break;
                }
                Log.Message("UpdateMountData", "HC version {0}", HcVersion);
            }
            catch (Exception ex) {
                Log.Issue("UpdateMountData", "Error reading HC version : {0}", ex);
            }
            // Computed even after a failed read, from whatever HcVersion holds at that point.
            HcMinimumOrMore = CheckHcVersion(HcVersion);
            if (HcMinimumOrMore) {   // these commands appear in 3.40
                try {
                    response = Serial.ScopeCommand(SynScanCommand.getModel);
                    scopeModel = new ScopeModel((int)response[0]);
                    Log.Message("UpdateMountData", "Scope Model {0}", scopeModel);
                }
                catch (Exception ex) {
                    Log.Issue("UpdateMountData", "Error reading mount model : {0}", ex);
                }
                try {
                    Location.Update();
                }
                catch (Exception ex) {
                    Log.Issue("UpdateMountData", "Error reading location : {0}", ex);
                }
                try {
                    // The configured mode is captured before mountTrackMode.Value runs
                    // ReadTrackMode, which can overwrite TrackMode. The profile is saved only when
                    // the two differ.
                    TrackMode mode = TrackMode;
                    if (mode != mountTrackMode.Value) {
                        SaveProfile();
                    }
                    Log.Message("UpdateMountData", "Track Mode read {0}", mountTrackMode.Value);
                }
                catch (Exception) {
                    Log.Issue("UpdateMountData", "Can't read tracking state");
                }
            }
            else {
                // Mounts below the minimum cannot report or change tracking, so tracking is
                // assumed on.
                tracking = true;        // default cos we can't change it
            }
            Log.Message("UpdateMountData", "tracking {0}, HcMinimumOrMore {1}", tracking, HcMinimumOrMore);
        }
        /// <summary>
        /// True only when the major version is 3 or 4 and the version is at or above that major's
        /// minimum. Any other major returns false.
        /// </summary>
        internal static bool CheckHcVersion(HcVersion value) 
        {
            bool retval = false;
            switch (value.Major) {
            case 3: retval = value >= minimumV3Version; break;
            case 4: retval = value >= minimumV4Version; break;
            default: retval = false; break;
            }
            Log.Message("CheckHcVersion", "version {0}, returns {1}", value, retval);
            return retval;
        }
        #endregion
        #region throttled update functions
        // reads whether a goto is in progress and moves the slew state on
        private static bool ReadSlewing()
        {
            // A reply of SS_0 is treated as the goto having finished, which moves slewing to
            // settling or noSlew and ends settling once settleEndTime passes.
            byte[] reply = Serial.ScopeCommand(SynScanCommand.gotoInProgress);
            switch ((SynScanCommand)reply[0]) {
            case SynScanCommand.SS_0:
                switch (slewState) {
                case SlewState.settling:
                    if (settleEndTime < DateTime.Now) {
                        slewState = SlewState.noSlew;
                    }
                    break;
                case SlewState.slewing:
                    if (SlewSettleTime > 0) {
                        slewState = SlewState.settling;
                        settleEndTime = DateTime.Now + TimeSpan.FromSeconds(SlewSettleTime);
                    }
                    else {
                        slewState = SlewState.noSlew;
                    }
                    break;
                }
                break;
            // Terminator and SS_1 are treated as still moving. Any state other than noSlew past
            // slewEndTime triggers AbortSlew.
            case SynScanCommand.terminator:
            case SynScanCommand.SS_1:
                if (slewState != SlewState.noSlew && slewEndTime < DateTime.Now) {
                    Log.Message("throttled Slewing", "Max time for slew exceeded, sending AbortSlew");
                    AbortSlew();
                }
                break;
            }
            // Returns true for slewing, settling and moveAxis alike.
            return slewState != SlewState.noSlew;
        }

        /// <summary>
        /// Reads azimuth and altitude in degrees. If the reply fails its checks, NaN is stored, and
        /// exceptions are only logged.
        /// </summary>
        private static void ReadAltAz()
        {
            double azm = double.NaN, alt = double.NaN;
            byte[] reply;
            try {
                switch (scopeProtocol) {
                case ScopeProtocol.Version2:
                    reply = Serial.ScopeCommand(SynScanCommand.getAltAz);
                    if (reply != null && reply.Length == 4) {
                        azm = ConvertSynScan.ByteToDeg(reply, 0, 1);
                        alt = ConvertSynScan.ByteToDeg(reply, 2, 3);
                    }
                    break;
                case ScopeProtocol.Version3:
                case ScopeProtocol.Version4:
                    reply = Serial.ScopeCommand(SynScanCommand.getPreciseAltAz);
                    // The precise reply is taken as valid only with a comma at index 8 and '#' at
                    // index 17. Azimuth comes from bytes 0 to 5 and altitude from bytes 9 to 14.
                    if (reply[8] == ',' && reply[17] == '#') {
                        azm = ConvertSynScan.HexToDegB(reply, 0, 5);
                        alt = ConvertSynScan.HexToDegB(reply, 9, 14);
                    }
                    break;
                }
                // Folds wrapped values. For example, an altitude of 350 becomes -10, and an
                // azimuth of -20 becomes 340.
                if (alt > 90.0) alt -= 360.0;
                if (azm < 0.0) azm += 360.0;
                azimuth = azm;
                altitude = alt;
                Log.Message("UpdateAltAz", "Azm {0}, Alt {1}", azimuth, altitude);
            }
            catch (Exception ex) {
                Log.Issue("UpdateAltAz", "Error {0}", ex);
            }
        }

        /// <summary>
        /// Reads the raw mount RA (converted to hours) and declination. If the reply fails its
        /// checks, NaN is stored, and exceptions are only logged.
        /// </summary>
        private static void ReadRaDec()
        {
            double ra = double.NaN, dec = double.NaN;
            byte[] reply;
            try {
                switch (scopeProtocol) {
                case ScopeProtocol.Version2:
                    reply = Serial.ScopeCommand(SynScanCommand.getRaDec);
                    if (reply != null && reply.Length == 4) {
                        ra = ConvertSynScan.ByteToDeg(reply, 0, 1) / 15.0;
                        dec = ConvertSynScan.ByteToDeg(reply, 2, 3);
                    }
                    break;
                case ScopeProtocol.Version3:
                case ScopeProtocol.Version4:
                    reply = Serial.ScopeCommand(SynScanCommand.getPreciseRaDec);
                    if (reply[8] == ',' && reply[17] == '#') {
                        ra = ConvertSynScan.HexToDegB(reply, 0, 5) / 15.0;
                        dec = ConvertSynScan.HexToDegB(reply, 9, 14);
                    }
                    break;
                }
                // A declination past a pole is reflected back. For example, 100 becomes 80 and
                // -100 becomes -80. A negative RA gains 24 h.
                if (dec > 90.0) dec = 180.0 - dec;
                if (dec < -90.0) dec = -180.0 - dec;
                if (ra < 0.0) ra += 24.0;
                rightAscension = ra;
                declination = dec;
                Log.Message("UpdateRaDec", "Ra {0}, Dec {1}", rightAscension, declination);
            }
            catch (Exception ex) {
                Log.Issue("UpdateRaDec", "Error {0}", ex);
            }
        }

        /// <summary>
        /// Asks the mount only when HcMinimumOrMore is set and no pulse guide is running. Otherwise
        /// it returns the wrapper's current value.
        /// </summary>
        private static TrackMode ReadTrackMode()
        {
            if (HcMinimumOrMore && !PulseGuide.IsGuiding) {
                byte[] reply = Serial.ScopeCommand(SynScanCommand.getTrackMode);
                TrackMode mode = (TrackMode)reply[0];
                tracking = mode != TrackMode.off;
                if (tracking) {
                    // Only a non-off mode replaces TrackMode, so switching tracking back on
                    // restores the last active mode.
                    TrackMode = mode;
                }
                Log.Message("throttledTrackMode", "get {0}, TrackMode {1}", mode, TrackMode);
                return mode;
            }
            return mountTrackMode.current;
        }

        /// <summary>
        /// Without HcMinimumOrMore, or when the mount read fails, the PC's UtcNow is used.
        /// updateTime is stamped in every case.
        /// </summary>
        private static void ReadMountTime()
        {
            if (!HcMinimumOrMore) {
                Log.Message("UTCDate", "Use PC UTCNow");
                lastUtcUpdate = DateTime.UtcNow;
            }
            else {
                try {
                    byte[] reply = Serial.ScopeCommand(SynScanCommand.getTime);
                    int year = reply[5] + 2000;
                    int tz = reply[6];
                    byte dst = reply[7];
                    // Reply bytes 0 to 5 are hour, minute, second, month, day and year minus 2000.
                    // Byte 6 is a signed UTC offset and byte 7 the daylight hours.
                    DateTime utc = new DateTime(year, reply[3], reply[4], reply[0], reply[1], reply[2]);
                    // For example, byte 254 gives -2, so local 10:00 with dst 0 becomes 12:00 UTC.
                    if (tz > 127) tz -= 256;
                    utc -= TimeSpan.FromHours(tz);
                    utc -= TimeSpan.FromHours(dst);
                    Log.Message("UTCDate", "UTC: {0}, tz {1}, dst {2}", utc, tz, dst);
                    lastUtcUpdate = utc;
                }
                catch (Exception ex) {
                    Log.Issue("get UTCDate", "Error; {0}", ex);
                    lastUtcUpdate = DateTime.UtcNow;
                    Log.Message("UTCDate", "Error so read UtcNow : {0}", lastUtcUpdate);
                }
            }
            updateTime = DateTime.UtcNow;
        }

        /// <summary>
        /// 'E' maps to pierWest and 'W' to pierEast. Other replies, or a version below the minimum,
        /// keep the current value, and any exception gives pierUnknown.
        /// </summary>
        private static PierSide ReadPointingState()
        {
            try {
                if (CheckHcVersion(HcVersion)) {
                    byte[] reply = Serial.ScopeCommand(SynScanCommand.getPointingState);
                    switch (reply[0]) {
                    case (byte)'E':
                        return PierSide.pierWest;
                    case (byte)'W':
                        return PierSide.pierEast;
                    }
                }
                return pointingState.current;
            }
            catch (Exception) {
                return PierSide.pierUnknown;
            }
        }
        #endregion
        #region device aux command marshalling
        /// <summary>
        /// Splits the value into high and low bytes. For example, 7200 (0x1C20) is sent as 0x1C and
        /// 0x20, so values above 65535 lose their high bits.
        /// </summary>
        internal static byte[] AuxCommand(DeviceId deviceID, MessageId msgID, int responseBytes, int value) // to use when value is an int
        {
            return AuxCommand(deviceID, msgID, responseBytes, new byte[] { (byte)(value >> 8), (byte)(value & (byte)0xff) });
        }
        
        // marshalls a command to the pasthrough command
        internal static byte[] AuxCommand(DeviceId deviceID, MessageId msgID, int responseBytes, params byte[] args)
        {
            // Builds the 8-byte pass-through frame: 'P', length, device id, message id, up to
            // three argument bytes (unused ones stay 0), and the expected reply byte count.
            byte[] a = new byte[8];
            a[0] = (byte)'P';
            a[2] = (byte)deviceID;
            a[3] = (byte)msgID;
            bool containsSignature = false;
            // Only the first three arguments are copied. A ';' byte among them marks a signature.
            for (int i=0; i<3; i++) {
                if (i<args.Length) {
                    a[i + 4] = args[i];
                    if (args[i] == (byte)';') containsSignature = true;
                }
            }
            a[7] = (byte)responseBytes;
            // The length counts the arguments plus device and message ids, capped at 4. For
            // example, two arguments give 4 and one argument gives 3.
            int len = args.Length + 2;      // to count device id and message id
            if (len > 4) len = 4;           // for SynScan... Cannot exceed 4 bytes
            // A signature forces the length to 4 whatever the argument count.
            if (containsSignature) len = 4; // for AZEQ6, which needs to have 3 bytes and a signature
            a[1] = (byte)len;
            return Serial.ScopeCommand(a);
        }
        #endregion
        #endregion

    }
    #endregion
}
