/*
 * Drives an ASCOM telescope mount over a serial link. It works out which of several wire protocols
 * the mount speaks, then turns position, sync, slew, tracking, park, guide-rate, pier-side and PEC
 * requests into byte commands and decodes the replies. Public members first check capabilities
 * derived from scopeProtocol, version, starSense and scopeModel. They then go through ScopeCommand
 * or AuxCommand to one of the SendMessage methods, which hold lockMessage so each send stays
 * paired with its reply. All state is static and shared by every client, and the Throttled
 * wrappers cache hardware reads for fixed intervals. Init loads the profile, setting Connected to
 * true identifies the mount and reads its parameters, and disconnecting the last client saves the
 * profile.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using ASCOM.Astrometry;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System.Runtime.InteropServices;
using ASCOM.Utilities.Exceptions;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.Astrometry.Transform;
using System.Collections.Concurrent;
using System.Windows.Forms;
using System.Reflection;
using System.Globalization;
using System.Threading;
using ASCOM.Astrometry.NOVAS;

namespace ASCOM.Dorrovan
{
    /// <summary>
    /// State lives in static fields, so every client in the process shares one serial port and one
    /// view of the mount. DisconnectSerial uses the connections map, keyed by client id, to decide
    /// whether the port must stay open.
    /// </summary>
    public static class DorrovanMount
    {
        //Misc constants
        private static readonly TimeSpan shortWait = TimeSpan.FromMilliseconds(200);     //  Short telescope wait
        /// <summary>
        /// longWait is the pause after sending abortSlew on the ultima protocol.
        /// </summary>
        private static readonly TimeSpan longWait = TimeSpan.FromMilliseconds(1800);    //  Long telescope time for initialisation

        /// <summary>
        /// Filled by ReadScopeParameters from the version bytes and, for most versions, the model
        /// name returned by GetScopeType.
        /// </summary>
        public static string scopeModelString = "";

        //The Driver ID and descriptions.
        public static string driverID = "ASCOM.Dorrovan.Telescope";

        /// <summary>
        /// Used by index: RightAscensionRate checks against entry 0 and DeclinationRate against
        /// entry 1, both after converting arc seconds per second to degrees per second by dividing
        /// by 3600.
        /// </summary>
        public static readonly AxisRates[] axisRates = new AxisRates[] { new AxisRates(TelescopeAxes.axisPrimary), new AxisRates(TelescopeAxes.axisSecondary), new AxisRates(TelescopeAxes.axisTertiary) };

        //Local variables for property values. These are all initialised from hardware and the Profile in the Init method.
        internal static ScopeModel scopeModel = ScopeModel.unknown;
        /// <summary>
        /// Set from the first byte of the getHcModel reply in ReadScopeParameters. When true, most
        /// capability checks pass whatever the version number is.
        /// </summary>
        internal static bool starSense = false;
        /// <summary>
        /// Set only by IdentifyDorrovan and reset on disconnect or on a failed parameter read.
        /// ScopeCommand throws for unknown and gt, so nothing reaches the mount until
        /// identification succeeds.
        /// </summary>
        private static ScopeProtocol scopeProtocol = ScopeProtocol.unknown;
        /// <summary>
        /// Packed as major * 256 + minor from the getVersion reply. Reply bytes 4 and 21 give
        /// 0x415, shown as "4.21", so a literal such as 0x106 in the checks below means version
        /// 1.6.
        /// </summary>
        private static HcVersion version = HcVersion.version00;
        private static string versionString = "0.0";
        /// <summary>
        /// When true, ReadScopeParameters reads the site from the mount and the UTCDate setter is
        /// allowed. When false, the setter throws.
        /// </summary>
        private static bool extendedMode = false;
        /// <summary>
        /// isGem and hasPEC are set together from scopeModel in ReadScopeParameters. Unlisted
        /// models get false for both.
        /// </summary>
        private static bool isGem = false;
        private static bool hasPEC = false;
        /// <summary>
        /// Set from CheckPulseGuide when parameters are read. GetGuideRate and SetGuideRate return
        /// zero or throw while it is false.
        /// </summary>
        public static bool canPulseGuide = false;
        /// <summary>
        /// Cleared for good by the guide-rate readers once GetGuideRate returns its negative
        /// failure value. After that they return a fixed half-sidereal rate.
        /// </summary>
        public static bool canSetGuideRate = true;
        /// <summary>
        /// minimalMode and isSynta skip hardware queries in several capability checks: location,
        /// guide rates and PEC, plus time for minimalMode.
        /// </summary>
        public static bool minimalMode = false;
        public static bool isSynta = false;

        /// <summary>
        /// Offsets from a driver-side sync, in hours and degrees. RightAscension and Declination
        /// add them to the raw reading, and SlewAsync() subtracts them from the target before
        /// sending.
        /// </summary>
        private static double rightAscensionOffset = 0.0;
        /// <summary>
        /// NaN means not yet set. CheckSlewAllowed throws ValueNotSetException while either target
        /// is NaN.
        /// </summary>
        private static double targetRightAscension = double.NaN;
        /// <summary>
        /// Stored as the caller passed it: RA in seconds of time per second, Dec in arc seconds per
        /// second. CheckSlewAllowed and TrackingRate reset both to zero.
        /// </summary>
        public static double rightAscensionRate = 0.0;
        private static double declinationOffset = 0.0;
        private static double targetDeclination = double.NaN;
        public static double declinationRate = 0.0;

        /// <summary>
        /// A latitude and longitude of exactly 0, 0 is treated as no site. CanSlewAltAz and
        /// SlewAltAz refuse in that case.
        /// </summary>
        public static double siteLatitude = 0;
        public static double siteLongitude = 0;
        public static double siteElevation = 0;

        public static decimal apertureDiameter = 200m;
        public static decimal focalLength = 2000m;
        public static decimal obstructionDiameter = 0m;

        /// <summary>
        /// noSlew goes to slewing when a slew is sent or the mount reports motion. slewing goes to
        /// settling when motion stops and a settle time is set. settling goes back to noSlew once
        /// settleFinishTime passes. moveAxis stays until MoveAxis is called with a zero rate.
        /// </summary>
        private enum SlewState { noSlew, settling, slewing, moveAxis }
        private static SlewState slewState = SlewState.noSlew;

        /// <summary>
        /// Only ever cached as true by CheckAligned. Park (hibernate path) and Unpark clear it to
        /// force a fresh query.
        /// </summary>
        private static bool isAligned = false;
        private static bool abortSlew = false;

        //Configuration items not stored in Settings class
        internal static bool traceEnabled = false;
        internal static bool showAllPorts = false;
        /// <summary>
        /// slewIfNotAligned lets CheckSlewAllowed pass RA/Dec slews on an unaligned mount.
        /// allowAllSlews makes CheckTracking accept any tracking state. Both are read from the
        /// profile but never saved by it.
        /// </summary>
        private static bool slewIfNotAligned = false;
        private static bool allowAllSlews = false;

        /// <summary>
        /// The short interval throttles RaDec and paces the slew-state thread. The long one is used
        /// for the track-mode read and the destination-side-of-pier cache. The very long one is
        /// used for guide-rate reads.
        /// </summary>
        private static readonly TimeSpan shortUpdateInterval = TimeSpan.FromSeconds(0.5);		//	min interval between scope state updates
        private static readonly TimeSpan longUpdateInterval = TimeSpan.FromSeconds(2);		//	max interval for infrequent updates
        private static readonly TimeSpan veryLongUpdateInterval = TimeSpan.FromSeconds(30);
        /// <summary>
        /// showHc, hcRate and hcOnTop are persisted. The form is shown on connect only when showHc
        /// is set and the mount supports HC moves.
        /// </summary>
        internal static bool showHc = false;
        public static int hcRate = 0;
        public static bool hcOnTop = false;
        private static HandControlForm handControlForm = new HandControlForm();

        private static AstroUtils astroUtils = new AstroUtils();

        /// <summary>
        /// initDone makes Init a one-time call. usePcTime makes ReadScopeParameters push the PC
        /// clock to the mount while connecting.
        /// </summary>
        private static bool initDone = false;
        private static bool usePcTime = false;

        // these objects are used for locking with respect to sender tasks and listeners
        private static readonly object lockMount = new object();
        /// <summary>
        /// DisconnectSerial disposes this and sets it to null. Connected and DorrovanComPorts
        /// create a new one when needed.
        /// </summary>
        private static Serial serial = new Serial();
        public static ConcurrentDictionary<Guid, bool> connections = new ConcurrentDictionary<Guid, bool>();
        private static readonly object lockMessage = new object();

        /// <summary>
        /// Set when MoveAxis leaves a rate on the primary axis. CheckSlewAllowed then restores the
        /// tracking rate before the next slew and clears the flag.
        /// </summary>
        private static bool m_RaRateSet = false;

        /// <summary>
        /// Base value for the azimuth motor rate. RightAscensionRate adds it to the scaled offset
        /// rate.
        /// </summary>
        private const short SIDEREAL_MC_RATE = 15390 + 11; //15.0167 ms/Sec
        private const short LUNAR_MC_RATE = 14780 + 17;
        private const short SOLAR_MC_RATE = 15318 + 42;
        private const double sidRate = 0.9972695677; // sidereal rate = 360 / sidereal day
        // an approximate note on the conversion of sidereal rate to deg/sec
        // the sidereal day is 23h56m04s or 86164s
        // so the sidereal rate is 360 degrees per 86164s = 0.00417807 deg/sec (and that includes ha only !)
        private const int SPD = 86400;  // seconds per day
        /// <summary>
        /// Used as 100 percent for guide rates: a rate byte of 128 from the mount means 128 / 256
        /// of this, about 0.002089 degrees per second.
        /// </summary>
        private const double siderealRateDegPerSec = 360.0 / SPD / sidRate;
        /// <summary>
        /// UTCDate waits this many seconds between checks that GPS time is valid, and re-reads GPS
        /// time after GPS_RESYNC_INTERVAL seconds.
        /// </summary>
        private const int GPS_LINK_RETRY_INTERVAL = 10;                                 // seconds between retries for wait for GPS time
        private const int GPS_RESYNC_INTERVAL = 3600;                                 // seconds between re-syncs of GPS and mount time

        private const int maxCount = 4;
        /// <summary>
        /// Raw mount position, hours and degrees, without sync offsets. A reply that fails
        /// UpdateRaDec's format check stores NaN here.
        /// </summary>
        private static double rightAscension; //hours
        private static double declination; //degrees

        /// <summary>
        /// guideRates is built in ReadScopeParameters when pulse guiding is possible. Its second
        /// rate spans 5 to 100 percent of sidereal.
        /// </summary>
        internal static AxisRates guideRates;
        internal static E_TRACK_MODE trackMode;
        /// <summary>
        /// An empty or blank commPort makes Connected scan every serial port for a mount.
        /// </summary>
        internal static string commPort;
        internal static bool enablePEC;
        /// <summary>
        /// For German mounts these hold raw axis positions read by SetPark and sent by SlewAxis.
        /// For others they hold azimuth and altitude in degrees.
        /// </summary>
        private static double parkAzimuth;
        private static double parkAltitude;
        /// <summary>
        /// setTimeWhenAligned lets time and location be written to an aligned mount. useDriverSync
        /// forces Sync to keep offsets in the driver instead of syncing the mount.
        /// </summary>
        private static bool setTimeWhenAligned;
        private static bool useDriverSync;

        /// <summary>
        /// Reads the raw position with the command and reply layout of the current protocol, and
        /// stores it even when it is NaN. It is normally reached through the RaDec throttle, but
        /// UpdateSlewOffset calls it directly.
        /// </summary>
        private static void UpdateRaDec()
        {
            // These stay NaN if the reply does not match the expected layout, so a malformed reply
            // clears the position instead of keeping a stale one.
            double ra = double.NaN;
            double dec = double.NaN;

            try
            {
                switch (scopeProtocol)
                {
                    case ScopeProtocol.unknown:
                        break;
                    // After ScopeCommand drops the first reply byte, the layout is four hex
                    // digits, a comma at 4, four hex digits and '#' at 9. For example,
                    // "4000,2000#" gives RA 90 / 15 = 6 hours and Dec 45 degrees.
                    case ScopeProtocol.ultima:
                        {
                            byte[] rb = ScopeCommand(NexStarCommand.getRaDecLp);
                            // unroll loops to avoid string handling
                            if (rb[4] == ',' && rb[9] == '#')
                            {
                                ra = HexToDegB(rb, 0, 3) / 15.0;
                                dec = HexToDegB(rb, 5, 8);
                            }
                        }
                        break;
                    case ScopeProtocol.nexStar58:
                        // ScopeCommand returns null here while a slew is in progress, so the
                        // length test leaves both values NaN.
                        byte[] r58 = ScopeCommand(NexStarCommand.getRaDecLp);
                        if(r58 != null && r58.Length == 4)
                        {
                            ra = ByteToDeg(r58, 0, 1) / 15.0;
                            dec = ByteToDeg(r58, 2, 3);
                        }
                        break;
                    case ScopeProtocol.nexStarGps:
                        CheckAligned();
                        // The high-precision reply has eight hex digits per axis, a comma at 8 and
                        // '#' at 17. Only the first six digits of each are decoded, as a 24-bit
                        // angle.
                        if (starSense || version >= (HcVersion)0x106)
                        {
                            byte[] rb = ScopeCommand(NexStarCommand.getRaDecHp);
                            if (rb[8] == ',' && rb[17] == '#')
                            {
                                ra = HexToDegB(rb, 0, 5) / 15.0;
                                dec = HexToDegB(rb, 9, 14);
                            }
                        }
                        else
                        {
                            byte[] rb = ScopeCommand(NexStarCommand.getRaDecLp);
                            // unroll loops to avoid string handling
                            if (rb[4] == ',' && rb[9] == '#')
                            {
                                ra = HexToDegB(rb, 0, 3) / 15.0;
                                dec = HexToDegB(rb, 5, 8);
                            }
                        }
                        break;
                    case ScopeProtocol.gt:
                        // Sent straight to the port because ScopeCommand throws for gt. Bytes 2
                        // and 5 of the six-byte reply must be zero.
                        byte[] r2 = serial.Command(new byte[] { (byte)NexStarCommand.getRaDecLp }, 6);
                        if (r2[2] == 0 && r2[5] == 0)
                        {
                            ra = ByteToDeg(r2, 0, 1) / 15.0;
                            dec = ByteToDeg(r2, 3, 4);
                        }
                        break;
                    default:
                        throw new MethodNotImplementedException("Get RaDec");
                }
                // HexToDeg returns Dec in the 0 to 360 span. A reading of 0xF000 is 337.5 degrees,
                // and subtracting 360 gives -22.5.
                if (dec > 90)
                {
                    dec -= 360;
                }
                rightAscension = ra;
                declination = dec;

                Log.LogMessageFormat("GetRaDec", "Ra {0}, Dec {1}", rightAscension, declination);

            }
            catch (Exception e)
            {
                // A failed read is logged and swallowed. The exception comes before the
                // assignments, so the previous position stays.
                Log.LogIssueFormat("UpdateRaDec", "Error {0}", e);
            }
        }

        /// <summary>
        /// Converts the raw mount RA/Dec, without sync offsets, to topocentric altitude and azimuth
        /// for the stored site. It is the only place Altitude and Azimuth are set.
        /// </summary>
        public static void GetAltAz()
        {
            RaDec.Update();

            using (Transform transform = new Transform())
            {
                transform.SiteElevation = siteElevation;
                transform.SiteLatitude = siteLatitude;
                transform.SiteLongitude = siteLongitude;
                transform.SetTopocentric(rightAscension, declination);
                Altitude = transform.ElevationTopocentric;
                Azimuth = transform.AzimuthTopocentric;
            }
        }

        /// <summary>
        /// Uses one of three sync methods. ultima gets a low-precision sync command; mounts passing
        /// CanHCSync get a high-precision one; every other case, including nexStar58 and
        /// useDriverSync, stores target-minus-raw offsets in the driver. CheckSlewAllowed requires
        /// connection, no park and both targets set, and clears any rates.
        /// </summary>
        public static void Sync()
        {
            CheckSlewAllowed(false, false);
            if (scopeProtocol == ScopeProtocol.ultima)
            {
                ScopeCommand(NexStarCommand.syncLp, DegToHexB(targetRightAscension * 15, false), NexStarCommand.nsComma, DegToHexB(targetDeclination, false));
            }
            else
            {

                if (CanHCSync)
                {
                    ScopeCommand(NexStarCommand.syncHp, DegToHexB(targetRightAscension * 15, true), NexStarCommand.nsComma, DegToHexB(targetDeclination, true));

                    Log.LogMessageFormat("Sync", "Scope Sync: {0}, {1}", targetRightAscension, targetDeclination);
                }
                else
                {
                    RaDec.Update();
                    // Example: target 10.000 h with a raw reading of 9.995 h stores 0.005 h, which
                    // RightAscension then adds to every later raw reading.
                    rightAscensionOffset = targetRightAscension - rightAscension;
                    declinationOffset = targetDeclination - declination;
                    Log.LogMessageFormat("Sync", "driver sync: {0}, {1}, offsets {2}, {3}", targetRightAscension, targetDeclination, rightAscensionOffset, declinationOffset);
                }
            }
            // force a read
            RaDec.Reset();
            RaDec.Update();
        }

        /// <summary>
        /// Both getters only combine cached fields. They never read the hardware, so callers
        /// refresh RaDec first when they need a current value.
        /// </summary>
        public static double Declination { get { return declination + declinationOffset; } }
        public static double RightAscension { get { return rightAscension + rightAscensionOffset; } }


        /// <summary>
        /// No range check is done here. NaN marks an unset target and is rejected by
        /// CheckSlewAllowed.
        /// </summary>
        public static double TargetRA
        {
            get { return targetRightAscension; }
            set { targetRightAscension = value; }
        }

        public static double TargetDec
        {
            get { return targetDeclination; }
            set { targetDeclination = value; }
        }

        #region support methods

        // try to connect to all ports, check for a version string on each. !!!!!! Bit dangerous..........
        internal static string[] DorrovanComPorts(bool showAllPorts, bool checkFocuser = false)
        {
            // serial may be null after a disconnect, so a fresh object is created before probing.
            if (serial == null)
            {
                serial = new Serial();
            }
            serial.Speed = SerialSpeed.ps9600;

            int oldTimeout = serial.ReceiveTimeoutMs;

            string[] myPorts = serial.AvailableCOMPorts;

            // With showAllPorts every port name is returned without opening any of them.
            if (showAllPorts)
            {
                return myPorts;
            }

            List<string> portNames = new List<string>();
            // Each port is opened at 9600 baud with a 500 ms receive timeout and probed. The
            // finally block closes it and restores the timeout. IdentifyDorrovan sets
            // scopeProtocol as a side effect, so after the scan it holds the result for the last
            // port probed.
            foreach (string portName in myPorts)
            {
                try
                {
                    serial.PortName = portName; ;
                    serial.ReceiveTimeoutMs = 500;
                    serial.Connected = true;

                    if (IdentifyDorrovan())
                    {
                        portNames.Add(portName);
                    }

                }
                catch (Exception ex)
                {
                    Log.LogMessageFormat("DorrovanComPorts", "error connecting to port {0}: {1}", portName, ex);
                }
                finally
                {
                    serial.Connected = false;
                    serial.ReceiveTimeoutMs = oldTimeout;
                }
            }
            return portNames.ToArray();
        }
        /////////////////////////////////
        ///////////////////////////
        // most very slow commands work by sending the command, getting an acknowledgement, 
        //then having to wait a while for the result before sending a request for it
        // a lock is used to ensure that the sends on the receives are done together
        // this function does the send and receive together,
        // it also waits until a second command has been sent before sending the send/receive
        // so command2 is sent and will wait until it gets a character back
        // this helps with monitoring tasks that keep resending a message while the mount is busy

        private static byte[] SendMessageTerminated(byte[] message)
        {
            // Sends a command and reads until the '#' byte (35). Callers index that terminator in
            // the result; UpdateRaDec, for example, checks rb[9] == '#'. The exception is logged
            // and rethrown so the caller sees the failure.
            byte[] result;
            lock (lockMessage)
            {
                try
                {
                    Log.LogMessageFormat("SendMessageTerminated", "send {0}", ToPrintableString(message));
                    result = serial.Command(message, new byte[] { 35 });

                    Log.LogMessageFormat("SendMessageTerminated", " received {0}", ToPrintableString(result));

                    return result;
                }
                catch (Exception ex)
                {
                    Log.LogIssueFormat("SendMessageTerminated", " error: {0}", ex.Message);
                    throw;
                }
            }
        }

        /// <summary>
        /// Reads a fixed count first, then single bytes until the last byte is '#'. For getVersion
        /// the count 3 covers two version bytes and the terminator, so no extra read follows. An
        /// empty first read makes Last() throw, which is logged and rethrown.
        /// </summary>
        private static byte[] SendMessageCounted(byte[] message, int replycounts)
        {
            List<byte> rb;

            // used for when there is no list start, buffer does not bneed to be cleared
            lock (lockMessage)
            {
                try
                {
                    Log.LogMessageFormat("SendMessageCounted", "send {0}, expect {1}", ToPrintableString(message, true), replycounts);
                    rb = new List<byte>(serial.Command(message, replycounts));
                    while (rb.Last() != '#')
                    {
                        rb.Add(serial.ReceiveByte());
                    }

                }
                catch (Exception ex)
                {
                    Log.LogIssueFormat("SendMessageCounted", " error: {0}", ex.Message);
                    throw;
                }

                Log.LogMessageFormat("SendMessageCounted", " received {0}", ToPrintableString(rb.ToArray(), true));
                return rb.ToArray();

            }
        }

        /// <summary>
        /// Two-step exchange: send '?' and wait for '#', then send the command. The at string
        /// records which step failed for the error log. The original receive timeout is restored in
        /// the finally block even when a step throws.
        /// </summary>
        private static byte[] SendMessageNS58(byte[] message)
        {
            string at = "start";
            int oldTimeout = serial.ReceiveTimeoutMs;
            lock (lockMessage)
            {
                try
                {
                    Log.LogMessageFormat("SendMessageNS58", "message {0}", ToPrintableString(message));

                    byte[] reply = new byte[] { };

                    at = "send '?', expect '#'";
                    reply = serial.Command(new byte[] { 63 }, new byte[] { 35 });

                    Log.LogMessageFormat("SendMessageNS58", "send '?', expect '#', reply {0}", ToPrintableString(reply));

                    // If the handshake reply does not start with '#', the command is not sent and
                    // the handshake reply is returned unchanged.
                    if (reply[0] == '#')
                    {
                        at = $"send {ToPrintableString(message)}";
                        // Single-byte commands expect a four-byte reply. Longer ones wait for '@'
                        // (64) with a longer timeout, so a slew sent by SlewNs58 blocks here until
                        // that byte arrives or the wait runs out.
                        if (message.Length == 1)
                        {
                            Log.LogMessageFormat("SendMessageNS58", "Send {0}, expect 4 bytes", ToPrintableString(message));
                            reply = serial.Command(message, 4);
                        }
                        else
                        {
                            Log.LogMessageFormat("SendMessageNS58", "Send {0}, length {1}, expect '@'", ToPrintableString(message), message.Length);
                            serial.ReceiveTimeout = 120;
                            reply = serial.Command(message, new byte[] { 64 });
                        }
                    }
                    else
                    {
                        Log.LogMessageFormat("SendMessageNS58", "unexpected reply {0}", ToPrintableString(reply));
                    }

                    Log.LogMessageFormat("SendMessageNS58", " receive {0}", ToPrintableString(reply));
                    return reply.ToArray();
                }
                catch (Exception ex)
                {
                    Log.LogIssueFormat("SendMessageNS58", "at {0} error: {1}", at, ex);
                    throw;
                }
                finally
                {
                    serial.ReceiveTimeoutMs = oldTimeout;
                }

            }
        }

        /// <summary>
        /// Printable ASCII (32 to 126) is kept as characters and every other byte becomes [XX]. For
        /// example, {0x45, 0x0D} prints as "E[0D]". With asHex every byte is bracketed.
        /// </summary>
        private static string ToPrintableString(byte[] buff, bool asHex = false)
        {
            StringBuilder sb = new StringBuilder();
            foreach (byte b in buff)
            {
                if (!asHex && b >= 32 && b <= 126)
                {
                    sb.Append((char)b);
                }
                else
                {
                    sb.AppendFormat("[{0:X2}]", b);
                }
            }

            return sb.ToString();
        }
        ////////////////////////////
        ///////////////////////////
        /////////////////// Low level interface
        ////////////////////////////
        private static byte[] ScopeCommand(NexStarCommand cmd)
        {
            // Wraps a lone command code as a one-byte packet.
            return ScopeCommand(new byte[] { (byte)cmd });
        }

        private static byte[] ScopeCommand(NexStarCommand cmd, byte byt)
        {
            return ScopeCommand(new byte[] { (byte)cmd, byt });
        }

        private static byte[] ScopeCommand(NexStarCommand cmd, byte[] arg1, NexStarCommand sep, byte[] arg2)
        {
            // Packet layout is command byte, arg1, separator byte, arg2. Two four-byte arguments
            // make a ten-byte packet.
            byte[] command = new byte[arg1.Length + arg2.Length + 2];
            command[0] = (byte)cmd;
            arg1.CopyTo(command, 1);
            command[arg1.Length + 1] = (byte)sep;
            arg2.CopyTo(command, arg1.Length + 2);
            return ScopeCommand(command);
        }

        /// <summary>
        /// Routes a packet to the sender for the current protocol, and logs and rethrows any
        /// failure. unknown and gt reach the default case and throw.
        /// </summary>
        private static byte[] ScopeCommand(byte[] command)
        {
            try
            {
                switch (scopeProtocol)
                {
                    case ScopeProtocol.ultima:
                        // A carriage return (0x0D) is appended. The first reply byte is then
                        // dropped, so callers find the data at index 0.
                        List<byte> commandPlus = new List<byte>(command);
                        commandPlus.Add(0x0d);

                        byte[] data = SendMessageTerminated(commandPlus.ToArray());

                        byte[] resultb = new byte[data.Length - 1];
                        Buffer.BlockCopy(data, 1, resultb, 0, data.Length - 1);
                        return resultb;

                    // The reply length is fixed for some first bytes. For aux packets, byte 7
                    // holds the expected response length and one more is read for the '#'. Every
                    // other command reads up to '#'.
                    case ScopeProtocol.nexStarGps:
                        {
                            NexStarCommand firstByte = (NexStarCommand)command[0];
                            switch (firstByte)
                            {
                                case NexStarCommand.echoCmd:
                                    return SendMessageCounted(command, 2);
                                case NexStarCommand.getVersion:
                                    return SendMessageCounted(command, 3);
                                case NexStarCommand.getTime:
                                case NexStarCommand.getTimeHp:
                                case NexStarCommand.getLocation:
                                    return SendMessageCounted(command, 9);
                                case NexStarCommand.auxCmd:
                                    int counts = command[7] + 1;
                                    return SendMessageCounted(command, counts);
                                default:
                                    {
                                        return SendMessageTerminated(command);
                                    }
                            }
                        }
                    case ScopeProtocol.nexStar58:
                        // While a nexStar58 slew is running, nothing is sent and null is returned.
                        // Callers must accept null, as UpdateRaDec does.
                        if (slewState != SlewState.slewing)
                        {
                            return SendMessageNS58(command);
                        }
                        else
                        {
                            return null;
                        }

                    default:
                        throw new MethodNotImplementedException("ScopeCommandBinary()");
                }
            }
            catch (Exception ex)
            {
                Log.LogIssueFormat("ScopeCommand", " error: {0}", ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Each character is cast to a byte, keeping only its low eight bits. The reply is
        /// discarded. For ultima, ScopeCommand still appends the carriage return.
        /// </summary>
        public static void CommandBlind(string command)
        {
            if (scopeProtocol == ScopeProtocol.nexStarGps || scopeProtocol == ScopeProtocol.ultima)
            {
                byte[] commandB = new byte[command.Length];
                for (int i = 0; i < command.Length; i++)
                {
                    commandB[i] = (byte)command[i];
                }
                Log.LogMessageFormat("CommandBlind", "send string {0}", command);
                ScopeCommand(commandB);
            }
            else
            {
                throw new MethodNotImplementedException("CommandBlind");
            }
        }

        /// <summary>
        /// The command is encoded with code page 1252 and the reply decoded with Encoding.Default.
        /// The reply string includes whatever terminator ScopeCommand returned.
        /// </summary>
        public static string CommandString(string Command)
        {
            switch (scopeProtocol)
            {
                case ScopeProtocol.nexStarGps:

                    Log.LogMessageFormat("CommandString", "send {0}", Command);

                    byte[] sendbytes = Encoding.GetEncoding(1252).GetBytes(Command);
                    byte[] recieve = ScopeCommand(sendbytes);

                    string r = Encoding.Default.GetString(recieve);

                    Log.LogMessageFormat("CommandString", " reply {0}", r);

                    return r;

                default:
                    throw new MethodNotImplementedException("CommandString");
            }
        }

        /// <summary>
        /// Makes two attempts. Each clears the buffers, sends '?', waits 50 ms, sends 'E' and
        /// classifies the first reply byte. A hex digit means nexStarGps; '#' means nexStar58, with
        /// four more bytes read. Any other exception is swallowed and the next attempt runs, and
        /// after two misses the protocol is set to unknown.
        /// </summary>
        private static bool IdentifyDorrovan()
        {
            for (int i = 0; i < 2; i++)
            {
                try
                {
                    serial.ClearBuffers();
                    // try Nexstar first - shortest time out

                    serial.TransmitBinary(new Byte[] { 63 });
                    Thread.Sleep(50);
                    serial.TransmitBinary(new Byte[] { (Byte)'E' });
                    try
                    {
                        byte b = serial.ReceiveByte();
                        // Accepts '0'-'9' (48-57) and 'A'-'F' (65-70). The rest of the reply, up
                        // to '#', is read so it does not stay in the buffer.
                        if ((b >= 48 && b <= 57) || (b >= 65 && b <= 70))
                        {
                            string tt = serial.ReceiveTerminated("#");
                            scopeProtocol = ScopeProtocol.nexStarGps;
                            Log.LogMessageFormat("IdentifyDorrovan", "Port {0} - found NexStarGPS", serial.PortName);
                            return true;
                        }

                        if (b == 35) // nexstar 5 or 8
                        {
                            string tt = serial.ReceiveCounted(4);

                            scopeProtocol = ScopeProtocol.nexStar58;
                            Log.LogMessageFormat("IdentifyDorrovan", "Port {0} - found NexStar 5 or 8", serial.PortName);
                            return true;
                        }

                        if (b == '1') // GT version of Nexstar version, not NexStarGPS
                        {
                            scopeProtocol = ScopeProtocol.gt;
                            Log.LogMessageFormat("IdentifyDorrovan", "Port {0} - found NexStar GT", serial.PortName);
                            return false;
                        }
                    }
                    catch (COMException ex)
                    {
                        // Only a COMException carrying this exact error code starts the ultima
                        // probe. It sends a carriage return and reads up to '#'.
                        if (ex.ErrorCode == -2147220478) // must be ultima2000, this may have a long timeout
                        {
                            // ultima explorers report an $A192 response to an alignment query - that is not documented
                            byte[] cmd = serial.Command(new byte[] { 13 }, new byte[] { 35 });
                            int commaPos = Array.IndexOf(cmd, (byte)',');
                            int hashPos = Array.IndexOf(cmd, (byte)'#');
                            // The reply must have a comma at index 4 or later and a '#' at least
                            // five bytes after it, matching the "hhhh,hhhh#" position layout.
                            if (commaPos >= 4 && hashPos >= commaPos + 5)
                            {
                                scopeProtocol = ScopeProtocol.ultima;
                                Log.LogMessageFormat("IdentifyDorrovan", "Port {0} - found Ultima 2000", serial.PortName);
                                return true;
                            }
                        }
                    }
                }
                catch
                {
                }
            }
            // all other cases
            scopeProtocol = ScopeProtocol.unknown;

            Log.LogMessageFormat("IdentifyDorrovan", "Port {0} - found nothing", serial.PortName);
            return false;
        }

        /// <summary>
        /// Runs once per connect, after identification. It only does work for nexStarGps; other
        /// protocols just reset the slew state. It reads version and model, derives capability
        /// flags, site, guide rates and optionally the time, and any failure disconnects and
        /// rethrows as a DriverException.
        /// </summary>
        private static void ReadScopeParameters()
        {
            if (scopeProtocol != ScopeProtocol.nexStarGps)
            {
                slewState = SlewState.noSlew;
                return;
            }
            try
            {

                Log.LogMessageFormat("ReadScopeParameters", "start");

                version = HcVersion.version00;
                byte[] versb = ScopeCommand(NexStarCommand.getVersion);
                if (versb.Length >= 2)
                {
                    // Example: reply bytes 5 and 28 give version 0x51C and versionString "5.28".
                    // Values from 25600 to 26367 are collapsed to version00.
                    version = (HcVersion)(versb[0] * 256 + versb[1]);
                    versionString = string.Format("{0}.{1}", versb[0], versb[1]);
                    if (version >= (HcVersion)25600 && version <= (HcVersion)26367)
                    {
                        version = HcVersion.version00;
                    }
                }
                Log.LogMessageFormat("ReadScopeParameters", "Version {0}", versionString);
                // The model query runs with a shortened receive timeout. A COMException there is
                // taken as no starSense, and the finally block puts the old timeout back.
                int oldTimeout = 4000;

                try
                {
                    oldTimeout = serial.ReceiveTimeoutMs;
                    serial.ReceiveTimeout = 1;
                    // test for starsense
                    versb = ScopeCommand(NexStarCommand.getHcModel);
                    if (versb.Length >= 2)
                    {
                        starSense = versb[0] == 0x13;
                    }
                }
                catch (COMException)
                {
                    starSense = false;
                }
                finally
                {
                    serial.ReceiveTimeoutMs = oldTimeout;
                }

                // The branches are tested in order and the first match wins. starSense comes
                // first; then versions below 0x106 are classed as gt without a model query, and
                // the remaining ranges set the label and extendedMode. Version 0x415, for
                // instance, falls in the 0x400 to 0x463 branch, with extendedMode true.
                if (starSense)
                {
                    scopeModelString = string.Format("StarSense {0} {1}", GetScopeType(), versionString);
                    extendedMode = true;
                }
                else if (version < (HcVersion)0x106)
                {
                    scopeModel = ScopeModel.gt;
                    scopeModelString = "NexStar GT " + versionString;
                    extendedMode = false;
                }
                else if (version == HcVersion.version16)
                {
                    scopeModel = ScopeModel.gps;
                    scopeModelString = string.Format("NexStar GPS {0}", versionString);
                    extendedMode = false;
                }
                else if (version >= (HcVersion)0x106 && version <= (HcVersion)0x202)
                {
                    // GetScopeType also sets scopeModel as a side effect, which the switch below
                    // depends on.
                    scopeModelString = string.Format("NexStar {0} {1}", GetScopeType(), versionString);
                    extendedMode = false;
                }
                else if (version > (HcVersion)0x202 && version < (HcVersion)0x300)
                {
                    scopeModelString = string.Format("NexStar {0} {1}", GetScopeType(), versionString);
                    extendedMode = true;
                }
                else if (version >= (HcVersion)0x300 && version <= HcVersion.version34)
                {
                    scopeModelString = string.Format("{0} {1}", GetScopeType(), versionString);
                    extendedMode = false;
                }
                else if (version > HcVersion.version34 && version < (HcVersion)0x400)
                {
                    scopeModelString = string.Format("{0} {1}", GetScopeType(), versionString);
                    extendedMode = true;
                }
                else if ((version >= (HcVersion)0x400 && version <= (HcVersion)0x463) || (version > (HcVersion)26367))
                {
                    scopeModelString = string.Format("{0} {1}", GetScopeType(), versionString);
                    extendedMode = true;
                }
                //10 - Nexstar +
                else if (version >= (HcVersion)0x500 && version < (HcVersion)(0x2800))
                {
                    scopeModelString = string.Format("Nexstar+ {0} {1}", GetScopeType(), versionString);
                    extendedMode = true;
                }
                //28 - beta
                else if (version >= (HcVersion)(0x2800) && version <= (HcVersion)26367)
                {
                    scopeModelString = string.Format("Beta {0} {1}", GetScopeType(), versionString);
                    extendedMode = true;
                }
                else
                {
                    scopeModelString = string.Format("Unrecognised {0} {1}", GetScopeType(), versionString);
                    extendedMode = false;
                }
                Log.LogMessageFormat("ReadScopeParameters", "Scope Type {0}", scopeModelString);

                // Maps the model to PEC support and German-mount geometry. Any model not listed
                // gets false for both.
                switch (scopeModel)
                {
                    case ScopeModel.gps:
                    case ScopeModel.gpsSa:
                    case ScopeModel.cpc:
                    case ScopeModel.cpc_deluxe:
                        hasPEC = true;
                        isGem = false;
                        break;
                    case ScopeModel.asc:
                        hasPEC = false;
                        isGem = true;
                        break;
                    // non GEM
                    case ScopeModel.iSeries:
                    case ScopeModel.iSeriesSe:
                    case ScopeModel.slt:
                    case ScopeModel.se4_5:
                    case ScopeModel.se6_8:
                    case ScopeModel.lcm:
                    case ScopeModel.skyProdigy:
                    case ScopeModel.gt16:
                    case ScopeModel.starseeker:
                    case ScopeModel.cosmos:
                    case ScopeModel.cevo:
                        hasPEC = false;
                        isGem = false;
                        break;
                    // GEM
                    case ScopeModel.cge:
                    case ScopeModel.c20:
                    case ScopeModel.cge2:
                    case ScopeModel.eq6:
                    case ScopeModel.avx:
                    case ScopeModel.cgx:
                    case ScopeModel.cgxl:
                        hasPEC = true;
                        isGem = true;
                        break;
                    default:
                        // do not really know, so assume not
                        hasPEC = false;
                        isGem = false;
                        break;
                }

                // hasGps comes from the profile and is kept only if the GPS device answers a
                // version query.
                if (hasGps )
                {
                    hasGps = DeviceExists(DeviceId.gps);

                    Log.LogMessageFormat("ReadScopeParameters", "Has GPS {0}", hasGps);
                }

                if (minimalMode)
                {
                    Log.LogMessageFormat("ReadScopeParameters", "Miniml Mode is set");
                }

                // Extended firmware reports the site through getLocation. Otherwise a GPS unit, if
                // present, is read through aux commands.
                if (extendedMode)
                {
                    UpdateLocation.Update();
                }
                else if (hasGps)
                {
                    GetAUXparameters ();
                }

                canPulseGuide = CheckPulseGuide;
                if (canPulseGuide)
                {
                    // The range is 5 to 100 percent of sidereal, about 0.000209 to 0.00418 degrees
                    // per second.
                    guideRates = new AxisRates(TelescopeAxes.axisPrimary);
                    guideRates[1].Maximum = siderealRateDegPerSec;
                    guideRates[1].Minimum = 0.05 * siderealRateDegPerSec;

                    if (minimalMode || isSynta)
                    {
                        // Instead of asking the hardware, both guide rates are fixed at half
                        // sidereal and the next read time is moved 1000 days ahead.
                        guideRateRaT.nextReadTime =  DateTime.Now + TimeSpan.FromDays(1000);
                        guideRateRaT.Value = 0.5 * siderealRateDegPerSec;
                        guideRateDecT.nextReadTime = DateTime.Now + TimeSpan.FromDays(1000);
                        guideRateDecT.Value = 0.5 * siderealRateDegPerSec;

                    }
                    else
                    {
                        guideRateRaT.Value = GetGuideRate(DeviceId.azm);
                        guideRateDecT.Value = GetGuideRate(DeviceId.alt);
                    }
                }

                if (usePcTime)
                {
                    try
                    {
                        // Pushes the PC clock to the mount. The setter can refuse, for example on
                        // an aligned mount, and that is only logged.
                        UTCDate = DateTime.Now.ToUniversalTime();
                    }
                    catch
                    {
                        Log.LogMessageFormat("ReadScopeParameters", "UTCDate not set");
                    }
                }
                Log.LogMessageFormat("ReadScopeParameters", "end");
            }
            catch (Exception ex)
            {
                Log.LogIssueFormat("ReadScopeParameters", "error: {0}", ex);

                // Every client is marked disconnected and the port is closed before the
                // DriverException carries the original error out.
                DisconnectSerial(true);
                scopeProtocol = ScopeProtocol.unknown;

                throw new DriverException("Failure in ReadScopeParameters", ErrorCodes.DriverBase + 5, ex);
            }
        }

        /// <summary>
        /// Applies only to nexStarGps below 0x2800. German mounts qualify from 0x516 and all others
        /// from 0x518, so 0x517 enables it only on a German mount.
        /// </summary>
        static bool CanHibernate
        {
            get
            {
                if (scopeProtocol != ScopeProtocol.nexStarGps) return false;
                if (isGem && version >= (HcVersion)0x516 && version < (HcVersion)0x2800)
                    return true;
                else if (version >= (HcVersion)0x518 && version < (HcVersion)0x2800)
                    return true;
                return false;
            }
        }

        /// <summary>
        /// HC moves, tracking control and high-precision goto all need nexStarGps with version 1.6
        /// or later, or starSense.
        /// </summary>
        static bool CanMoveHC { get { return scopeProtocol == ScopeProtocol.nexStarGps && (version >= (HcVersion)0x106 || starSense); } }
        /// <summary>
        /// Location writing needs version 2.3 or later, or starSense. Reading also works with a GPS
        /// unit, and both are disabled in minimal mode.
        /// </summary>
        static bool CanSetLocation
        {
            get
            {
                if (minimalMode || isSynta) return false;
                return scopeProtocol == ScopeProtocol.nexStarGps && (version >= (HcVersion)0x203 || starSense);
            }
        }
        static bool CanGetLocation { get {
                if (minimalMode || isSynta) return false;
                return CanSetLocation || hasGps; } }

        /// <summary>
        /// Version 0x40F up to but not including 25600, or starSense, and never in minimal mode. It
        /// gates mount sidereal time, destination pier side and pier-side reads.
        /// </summary>
        static bool CanGetHCTime
        {
            get
            {
                if (minimalMode)
                {
                    return false;
                }
                return scopeProtocol == ScopeProtocol.nexStarGps && ((version >= (HcVersion)0x40F && version < (HcVersion)25600) || starSense);
            }
        }

        /// <summary>
        /// Sync in the mount needs version 0x40A or later, or starSense. useDriverSync turns it off
        /// so Sync keeps offsets in the driver.
        /// </summary>
        static bool CanHCSync
        {
            get
            {
                if (useDriverSync) return false;
                return scopeProtocol == ScopeProtocol.nexStarGps && ((version >= (HcVersion)0x40A && version < (HcVersion)25600) || starSense);
            }
        }

        static bool CanMeridianMode
        {
            get
            {
                // does get but does not have effect on GEM
                return scopeProtocol == ScopeProtocol.nexStarGps && (version >= (HcVersion)0x40F && version < (HcVersion)25600);
            }
        }
        #endregion

        #region ASCOM functions
        /// <summary>
        /// Throws NotConnectedException naming the caller when the port is missing or closed.
        /// </summary>
        public static void CheckConnected(string propertyOrMethod)
        {
            if (serial == null || !serial.Connected)
            {
                Log.LogIssueFormat("CheckConnected", "Failed for {0}", propertyOrMethod);
                throw new NotConnectedException(propertyOrMethod);

            }
        }

        /// <summary>
        /// Builds the eight-byte aux packet: command, length, device, message, up to three argument
        /// bytes, and the expected response length at index 7, which ScopeCommand uses to size the
        /// read. Arguments past the third are dropped.
        /// </summary>
        public static byte[] AuxCommand(DeviceId deviceID, MessageId msgID, int responseBytes, params byte[] args)
        {
            byte[] bytes = new byte[8];
            int count;

            bool word = false;
            bytes[0] = (byte)NexStarCommand.auxCmd;
            bytes[2] = (byte)deviceID;
            bytes[3] = (byte)msgID;
            for (count = 0; count < 3; count++)
            {
                if (count < args.Length)
                {
                    bytes[4 + count] = args[count];
                    if (args[count] == 59) word = true;
                }
            }
            bytes[7] = (byte)responseBytes;
            // The length byte is the argument count plus one, capped at 4. MCRate's three
            // arguments give 4. Any argument byte equal to 59 also forces 4.
            count = args.Length + 1;
            if (count > 4) count = 4;
            if (word) count = 4;
            bytes[1] = (byte)count;

            return (ScopeCommand(bytes));

        }

        /// <summary>
        /// Versions 0x300 to version34 are identified from the version alone. Every other version
        /// asks the mount with getModel, and the first reply byte becomes scopeModel. A byte with
        /// no case here gives "Type n".
        /// </summary>
        private static string GetScopeType()
        {
            if (version == HcVersion.version34) { scopeModel = ScopeModel.asc; return "ASC"; }
            if (version >= (HcVersion)0x300 && version < HcVersion.version34) { scopeModel = ScopeModel.cge; return "CGE"; }

            byte[] returned = ScopeCommand(NexStarCommand.getModel);
            scopeModel = (ScopeModel)returned[0];

            switch (scopeModel)
            {
                case ScopeModel.gps: return "GPS";
                case ScopeModel.gpsSa: return "GPS SA";
                case ScopeModel.iSeries: return "iSeries";
                case ScopeModel.iSeriesSe: return "iSeries SE";
                case ScopeModel.cge: return "CGE";
                case ScopeModel.asc: return "ASC";
                case ScopeModel.slt: return "SLT";
                case ScopeModel.c20: return "C20";
                case ScopeModel.cpc: return "CPC";
                case ScopeModel.gt: return "GT";
                case ScopeModel.se4_5: return "4/5 SE";
                case ScopeModel.se6_8: return "6/8 SE";
                case ScopeModel.cge2: return "CGE Pro";
                case ScopeModel.eq6: return "CGE2";
                case ScopeModel.lcm: return "LCM";
                case ScopeModel.skyProdigy: return "SkyProdigy";
                case ScopeModel.cpc_deluxe: return "CPC deluxe";
                case ScopeModel.gt16: return "Costco GT";
                case ScopeModel.starseeker: return "StarSeeker";
                case ScopeModel.avx: return "AVX";
                case ScopeModel.cosmos: return "Cosmos";
                case ScopeModel.cevo: return "EVO";
                case ScopeModel.cgx: return "CGX";
                case ScopeModel.cgxl: return "CGX-L";
                case ScopeModel.astrofi: return "AstroFi";
                case ScopeModel.elbera: return "ElbeRa";
            }

            return "Type " + returned[0];
        }

        /// <summary>
        /// Sends GET_VER to the device with a 5 s timeout and treats a nonzero revision as present.
        /// Any exception, including a timeout, means absent, and the old timeout is restored in
        /// every case.
        /// </summary>
        public static bool DeviceExists(DeviceId device)
        {
            // The 4000 default is only used if reading the current timeout throws before it is
            // saved.
            int oldTimeout = 4000;

            try
            {
                oldTimeout = serial.ReceiveTimeoutMs;
                serial.ReceiveTimeoutMs = 5000;
                byte[] returnBytes = AuxCommand(device, MessageId.GET_VER, 5);

                int revnumber = returnBytes[0] * 256 + returnBytes[1];
                int firmwareDate = returnBytes[2] * 256 + returnBytes[3];

                Log.LogMessageFormat("DeviceExists", "{0}: version {1}.{2}.{3}", device, returnBytes[0], returnBytes[1], firmwareDate);
                return revnumber > 0;
            }
            catch
            {
                Log.LogMessageFormat("DeviceExists", "{0}: false", device);
                return false;
            }
            finally
            {
                serial.ReceiveTimeoutMs = oldTimeout;
            }
        }

        /// <summary>
        /// Only when the GPS reports a link (reply byte 1) are latitude and longitude read, each as
        /// a three-byte angle. Without a link the stored site is left as it is.
        /// </summary>
        private static void GetAUXparameters()
        {
            if (minimalMode) return;

            byte[] rb = AuxCommand(DeviceId.gps, MessageId.GPS_LINKED, 1);
            if (rb[0] == 1)
            {
                rb = AuxCommand(DeviceId.gps, MessageId.MC_GET_POSITION, 3);

                siteLatitude = ByteToDeg(rb, 0, 2);

                rb = AuxCommand(DeviceId.gps, MessageId.MC_GOTO_FAST, 3);

                siteLongitude = ByteToDeg(rb, 0, 2);

                // The longitude comes back in the 0 to 360 span, so 350 becomes -10.
                if (siteLongitude > 180) siteLongitude -= 360.0;

                Log.LogMessageFormat("GetAUXParameters", "Latitude {0}, Longitude {1}", siteLatitude, siteLongitude);
            }
        }


        /// <summary>
        /// Angle in format 3 HEX bytes converted to degrees (0 - 360)
        /// </summary>
        /// <param name="buf"></param>
        /// <returns></returns>
        private static double ByteToDeg(byte[] buf, int first, int last)
        {
            // Builds a 24-bit big-endian value: buf[first] is the top byte, buf[first + 1] the
            // middle and buf[last] the bottom. With only two bytes the bottom byte is zero.
            // BitConverter reads the array as little-endian on the usual Windows platforms.
            byte[] newarray = new byte[4];
            newarray[1] = buf[first + 1];
            newarray[2] = buf[first];
            if (last > first + 1) newarray[0] = buf[last];
            int deg = BitConverter.ToInt32(newarray, 0);
            // A full turn is 0x1000000, so bytes 0x40, 0x00 give 0x400000 and 90 degrees.
            // AstroUtils.Range is then called with bounds of -180 inclusive and 360 exclusive.
            double degd = deg * 360.0 / 0x1000000;
            return astroUtils.Range(degd, -180, true, 360, false);
        }

        private static double HexToDegB(byte[] hb, int first, int last)
        {
            // Decodes the ASCII hex characters from first to last, inclusive, as one string.
            return HexToDeg(System.Text.Encoding.UTF8.GetString(hb, first, last - first + 1));
        }

        private static double HexToDeg(string s)
        {
            // Convert.ToInt64 throws FormatException on a non-hex character. The length picks the
            // scale: four digits use 65536 per turn and six use 16777216, so "4000" and "400000"
            // both mean 90 degrees. Any other length returns 0.
            long val = Convert.ToInt64(s, 16);
            double deg = 0;

            switch (s.Length)
            {
                case 4:
                    deg = val * 360.0 / 65536;
                    break;
                case 6:
                    deg = val * 360.0 / 16777216;
                    break;
                case 8:
                    deg = val * 360.0 / 65536;
                    break;
            }
            return astroUtils.Range(deg, -180, true, 360, false);
        }

        /// <summary>
        /// Scales degrees so a full turn is 0x1000000, with negative angles taken from 360. High
        /// precision yields six digits plus "00"; low precision drops the bottom byte and yields
        /// four digits. For example, -10 degrees gives F8E38E00, or F8E3 at low precision.
        /// </summary>
        private static byte[] DegToHexB(double deg, bool hiPrecision)
        {
            int val;
            if (deg >= 0)
                val = (int)(deg * (65536.0 * 256) / 360);
            else
                val = (int)((360.0 + deg) * (65536.0 * 256) / 360);
            if (hiPrecision)
                return HexB(val, 6);
            else
            {
                val = val / 256;
                return HexB(val, 4);
            }
        }

        /// <summary>
        /// Fills hex digits from the right, one nibble at a time, using upper-case letters. Only
        /// the low nibbles are written, so 0x1000000 (360 degrees) comes out as "000000". For six
        /// digits the array gets two more '0' bytes at the end.
        /// </summary>
        private static byte[] HexB(int d, int nb)
        {
            byte[] hexchars = new byte[nb];
            byte[] bh = BitConverter.GetBytes(d);
            int nibble = nb - 1;
            if (nb == 6)
            {
                hexchars = new byte[8];
                nibble = 5; hexchars[6] = 0x30; hexchars[7] = 0x30;
            }
            while (nibble >= 0)
            {
                byte nib = (byte)(d & 0xf);
                if (nib >= 0x0 && nib <= 0x9) hexchars[nibble] = (byte)(nib + 0x30);
                else if (nib >= 0xa && nib < 0x10) hexchars[nibble] = (byte)(nib - 0xa + 0x41);
                d = d >> 4;
                nibble--;
            }
            return hexchars;
        }
        /// <summary>
        /// Angle in degrees converted to 2 HEX bytes
        /// </summary>
        /// <param name="deg"></param>
        /// <returns></returns>
        private static byte[] DegToByteB(double deg)
        {
            // Sixteen-bit angle: a full turn is 65536, negatives are taken from 360, and the
            // result is high byte then low byte. 360 degrees wraps to 0, 0 through the remainder.
            int val;
            if (deg >= 0)
                val = (int)(deg * 65536 / 360);
            else
                val = (int)((360.0 + deg) * 65536 / 360);

            val = (int)Math.IEEERemainder(val, 65536);

            return new byte[] { (byte)(val >> 8), (byte)(val & 0xff) };
        }

        /// <summary>
        /// Angle in degrees converted to 3 HEX bytes
        /// </summary>
        /// <param name="deg"></param>
        /// <returns></returns>
        private static byte[] DegToByte(double deg)
        {
            // Twenty-four bit angle in big-endian order: 90 degrees gives 0x40, 0x00, 0x00.
            int result = (int)(deg * 0x1000000 / 360);
            byte[] barray = BitConverter.GetBytes(result);
            return new byte[] { barray[2], barray[1], barray[0] };
        }

        private static double DegRad(double deg)
        {
            return deg / 180 * Math.PI;
        }

        private static double RadDeg(double rad)
        {
            return rad / Math.PI * 180;
        }

        /// <summary>
        /// Four bytes: degrees, minutes, seconds and a sign flag, where 1 means negative. {33, 30,
        /// 0, 1} decodes to -33.5.
        /// </summary>
        internal static double DecodeDegrees ( byte[] bdeg, int index)
        {
            double d = bdeg[index];
            double m = bdeg[index+1];
            int s = bdeg[index + 2];
            int o = bdeg[index + 3];

            d = d + m / 60.0 + s / 3600.0;
            if (o == 1) d = -d;
            return d;
        }

        /// <summary>
        /// Inverse of DecodeDegrees. It wraps into -180 to 180, sets the sign flag and splits whole
        /// seconds. -33.5 becomes 120600 s, then {33, 30, 0, 1}; fractions of a second are
        /// truncated.
        /// </summary>
        internal static byte[] EncodeDegrees(double deg)
        {
            while (deg < -180.0) deg += 360;
            while (deg >  180.0) deg -= 360;

            double d = deg;
            byte o = 0;
            if (deg < 0)
            {
                d = -deg;
                o = 1;
            }
            int s = (int)(d * 3600.0);
            int ss = s % 60;
            s = (s - ss) / 60;
            int m = s % 60;
            int h = (s - m) / 60;
            byte[] result = new byte[] { (byte)h, (byte)m, (byte)ss, o };

            return result;
        }


        /// <summary>
        /// NaN is reported as not set, and values outside the inclusive min to max range are
        /// reported as invalid.
        /// </summary>
        public static void CheckRange(string parameter, double min, double value, double max)
        {
            if (double.IsNaN(value))
                throw new ValueNotSetException(parameter);
            if (value < min || value > max)
                throw new InvalidValueException(parameter, value.ToString(), min + " to " + max);

        }

        #region Helper methods for below

        /// <summary>
        /// Async slews are refused up front on protocols without async support. Everything else
        /// goes through the single-argument overload.
        /// </summary>
        public static void CheckSlewAllowed(bool altAzSlew, bool async)
        {
            if (async && !CanSlewAsync)
            {
                throw new MethodNotImplementedException("Async slew not available");
            }
            CheckSlewAllowed(altAzSlew);
        }

        /// <summary>
        /// Checks, in order: connected, not parked, then the kind of slew. Alt-az slews need
        /// CanSlewAltAz; RA/Dec slews need both targets and an aligned mount, unless
        /// slewIfNotAligned is set. Afterwards any RA rate left by MoveAxis is replaced by the
        /// tracking rate, and both offset rates are zeroed.
        /// </summary>
        public static void CheckSlewAllowed(bool altAzSlew)
        {
            CheckConnected("CheckSlewAllowed");
            CheckParked(altAzSlew ? "AltAz" : "RaDec");

            if (altAzSlew)
            {
                // alt az may work if at home even if the scope is not aligned
                if (!CanSlewAltAz)
                {
                    throw new MethodNotImplementedException("AltAz slew not available");
                }
            }
            else
            {
                if (double.IsNaN(targetDeclination))
                    throw new ValueNotSetException("Target Declination");
                if (double.IsNaN(targetRightAscension))
                    throw new ValueNotSetException("Target Right Ascension");
                CheckAligned();
                if (!slewIfNotAligned && !isAligned)
                {
                    throw new DriverException("Slew is not possible if the scope is not aligned");
                }
            }

            if (m_RaRateSet && AlignmentMode != AlignmentModes.algAltAz)
            {
                // tracking will be stopped in the move call later because tracking might not be on. A move call with 0 rate does this as well
                SetTrackingRate();
                m_RaRateSet = false;
            }

            declinationRate = 0.0;
            rightAscensionRate = 0.0;
        }

        /// <summary>
        /// Once the mount reports aligned, the answer is cached and later calls do not touch the
        /// hardware. nexStar58 and ultima are taken as aligned. On the first aligned answer the
        /// tracking flag is refreshed, and a tracking mount is marked as not parked.
        /// </summary>
        private static bool CheckAligned()
        {
            if (isAligned)
            {
                return isAligned;
            }
            // original ultima does not have isAligned
            if (scopeProtocol == ScopeProtocol.nexStar58 || scopeProtocol == ScopeProtocol.ultima)
            {
                isAligned = true;
                return true;
            }
            // look it up on the hardware
            byte[] status = ScopeCommand(NexStarCommand.isAligned);
            // Reply byte 1 means aligned. Any other value leaves isAligned false, so the next call
            // asks again.
            if (status[0] == 1)
            {
                isAligned = true;
                if (version >= (HcVersion)0x203 || starSense)
                {
                    // force it to be true if it is aligned and CANNOT be tracking
                    tracking = Tracking;

                    Log.LogMessageFormat("CheckAligned", "Tracking {0}, mode {1}", tracking, trackMode);

                }
                else
                {
                    tracking = true; // assume so
                }

                if (tracking) atPark = false;
            }
            return isAligned;
        }

        /// <summary>
        /// CheckAligned runs first so a tracking mount clears atPark before the test. A park still
        /// in progress is refused as well.
        /// </summary>
        internal static void CheckParked(string message)
        {
            CheckAligned();
            if (atPark)
            {
                Log.LogIssueFormat("CheckParked", "AtPark - {0}", message);
                throw new ParkedException();
            }
            if (parkInProgress)
            {
                Log.LogIssueFormat("CheckParked", "ParkInProgress - {0}", message);
                throw new ParkedException("Park is in progress - " + message);
            }
        }

        /// <summary>
        /// Unless allowAllSlews is set, alt-az slews require tracking off and RA/Dec slews require
        /// tracking on.
        /// </summary>
        private static void CheckTracking(bool altAzSlew)
        {
            if (allowAllSlews) return;
            if (altAzSlew && tracking)
                throw new TrackingException("Slew", true, true);
            else if (!altAzSlew && !tracking)
                throw new TrackingException("Slew", false, false);
        }

        /// <summary>
        /// Only equatorial track modes get a command. eqN and eqS select the positive or negative
        /// rate message, and alt-az or off modes are just logged. The drive rate picks sidereal,
        /// solar or lunar, and the command goes to the azimuth motor.
        /// </summary>
        private static void SetTrackingRate()
        {
            MessageId Msg;
            TrackRates tr;

            switch (trackMode)
            {
                case E_TRACK_MODE.eqN:
                    Msg = MessageId.MC_SET_POS_GUIDERATE;
                    break;
                case E_TRACK_MODE.eqS:
                    Msg = MessageId.MC_SET_NEG_GUIDERATE;
                    break;
                default:
                    Log.LogMessageFormat("SetTrackingRate", "invalid track mode {0}", trackMode);
                    return;
            }
            tr = TrackRates.sidereal;
            switch (trackRate)
            {
                case DriveRates.driveSolar:
                    tr = TrackRates.solar;
                    break;
                case DriveRates.driveLunar:
                    tr = TrackRates.lunar;
                    break;
            }

            Log.LogMessageFormat("SetTrackingRate", "hw to {0}, msg {0}, tr {2}", trackRate, Msg, tr);

            AuxCommand(DeviceId.azm, Msg, 0, new byte[] { (byte)((int)tr / 256), (byte)((int)tr ^ 256) });

            m_RaRateSet = false;
        }

        /// <summary>
        /// Needs a connected nexStarGps mount. DorrovanPulseGuide.CanAuxGuide decides first; if
        /// that is false, the asc model or any non-alt-az alignment still counts as able. Any
        /// exception, including not connected, gives false.
        /// </summary>
        static bool CheckPulseGuide
        {
            get
            {
                try
                {
                    CheckConnected("CheckPulseGuide");
                    if (scopeProtocol != ScopeProtocol.nexStarGps)
                    {
                        Log.LogMessageFormat("CheckPulseGuide", "scope protocol not correct");
                        return false;
                    }

                    // GEM only allows pulseGuide when GEM in the right mode - unlike other scopes......
                    // also only works before/when aligned
                    // PulseGuide does not work fine for GEMs mounts when the scope is tracking because every pulseguide is interrupted by the tracking action.
                    // Successive Pulse commands on axis1 introduce more and more error.
                    bool result = DorrovanPulseGuide.CanAuxGuide;
                    if (!result)
                    {
                        // firmware 34 GEM also reports correct firmware version numbers, but does not respond to the track mode command
                        if (scopeModel == ScopeModel.asc) result = true ;
                        else if (AlignmentMode != AlignmentModes.algAltAz) result = true ; // for now
                    }


                    Log.LogMessageFormat("CheckPulseGuide", "CanAuxGuide - {0}", result);

                    return result;
                }
                catch(Exception ex)
                {
                    Log.LogIssueFormat("CheckPulseGuide", "Exception {0}", ex);

                    return false;
                }
            }
        }

        /// <summary>
        /// Reads the rate byte from the given motor. The reply must be the byte followed by '#',
        /// with a first byte other than 71. Byte 128 means 128 / 256 of sidereal, about 0.002089
        /// degrees per second. A bad reply returns minus half sidereal, which the guide-rate
        /// readers treat as a failure.
        /// </summary>
        private static double GetGuideRate(DeviceId id)
        {
            if (canPulseGuide)
            {
                double grate;

                byte[] rb = AuxCommand(id, MessageId.MC_GET_AUTOGUIDE_RATE, 1);
                if (rb[1] == 35 && rb[0] != 71)
                {
                    grate = rb[0] / 256.0 * siderealRateDegPerSec;
                    // return to known state
                    if (!DorrovanPulseGuide.CanAuxGuide)
                    {
                        // gem
                        grate = grate > 0.75 * siderealRateDegPerSec ? siderealRateDegPerSec : (0.5 * siderealRateDegPerSec);

                    }
                }
                else
                    grate = -(0.5 * siderealRateDegPerSec);

                Log.LogMessageFormat("GetGuideRate", "rate {0}, {1:F0}% sidereal", grate, grate*100/siderealRateDegPerSec);
                return grate;
            }
            else
            {
                return 0.0;
            }
        }

        /// <summary>
        /// Converts degrees per second to a fraction of 256: half sidereal gives 128, and anything
        /// at or above full sidereal is capped at 255. The stored value is recomputed from the byte
        /// actually sent, so 255 reads back as about 99.6 percent.
        /// </summary>
        public static void SetGuideRate(DeviceId id, double rateDegPerSec)
        {
            if (canPulseGuide)
            {
                if (RateIsInRange(rateDegPerSec, guideRates))
                {
                    int percent = (int)(rateDegPerSec / siderealRateDegPerSec * 256);
                    // % max value of 256, which is 100%
                    if (percent > 255) percent = 255;
                    if (!DorrovanPulseGuide.CanAuxGuide)
                    {
                        // gem mode has valid values of 0 - 128;
                        // it also has an intrinsic rate of 1 / 128 sidereal
                        // 129 to 255 results in 0....
                        percent = percent > 192 ? 255 : 128;

                    }
                    AuxCommand(id, MessageId.MC_SET_AUTOGUIDE_RATE, 0, new byte[] { (byte)(percent) });
                    Log.trace.LogMessage("SetGuideRate", string.Format("id {0}, rate {1}", id, rateDegPerSec));
                    if (id == DeviceId.azm)
                        guideRateRaT.Value = percent / 256.0 * siderealRateDegPerSec;
                    else
                        guideRateDecT.Value = percent / 256.0 * siderealRateDegPerSec;
                }
                else
                    throw new InvalidValueException("Property Set GuideRate", rateDegPerSec.ToString(), "");
            }
            else
                throw new PropertyNotImplementedException("PulseGuide", true);
        }

        #endregion

        /// <summary>
        /// Compares the absolute value, so negative rates pass if their size is in range. True if
        /// any Rate in the set contains it, bounds included.
        /// </summary>
        public static bool RateIsInRange(double rate, AxisRates rates)
        {
            foreach (Rate r in rates)
            {
                if (Math.Abs(rate) <= r.Maximum && Math.Abs(rate) >= r.Minimum) return true;
            }
            return false;
        }

        /// <summary>
        /// Pops up a setup dialog to edit the configuration
        /// </summary>
        public static void SetupDialog()
        {
            // Editing is blocked while connected. OK writes every current setting to the profile,
            // and Cancel re-reads the profile so the in-memory settings return to the stored
            // values.
            if (Connected)
            {
                MessageBox.Show("Already connected, just press OK", "Dorrovan ASCOM Driver");
            }
            else
            {
            

                using (SetupDialogForm F = new SetupDialogForm())
                {
                    var result = F.ShowDialog();
                    if (result == DialogResult.OK)
                    {
                        SaveProfile();
                    }
                    else
                    {
                        ReadProfile();
                    }
                }
            }
        }

        /// <summary>
        /// Pops up a setup dialog to edit the configuration
        /// </summary>
        public static int SetupFocuserDialog(int backlash)
        {
            // Returns the backlash from the form only on OK. While connected or on Cancel the
            // value passed in comes back unchanged.
            if (Connected)
            {
                MessageBox.Show("Already connected, just press OK", "Dorrovan ASCOM Driver");
                return backlash;
            }
            else
            {
                using (SetupFocuserDialog F = new SetupFocuserDialog())
                {
                    F.Backlash = backlash;
                    var result = F.ShowDialog();
                    if (result == DialogResult.OK)
                    {
                        SaveProfile();
                        return F.Backlash;
                    }
                    else
                    {
                        ReadProfile();
                        return backlash;
                    }
                }
            }
        }

        #endregion

        #region init stuff

        /// <summary>
        /// Loads the profile before tracing is turned on, so the profile decides whether the
        /// version line below is logged. Later calls return at once.
        /// </summary>
        public static void Init()
        {
            if (initDone) return;

            ReadProfile();

            Log.trace.Enabled = traceEnabled;

            Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
            Log.LogMessageFormat("Init", "Driver Version {0}", version);
            initDone = true;
        }

        /// <summary>
        /// Reading TrackingRates creates the object if it does not exist yet. Setting Connected to
        /// false then runs the normal disconnect path.
        /// </summary>
        public static void Dispose()
        {
            if (TrackingRates != null)
                TrackingRates.Dispose();
            Connected = false;

        }

        #endregion

        #region connection and disconnection
        /// <summary>
        /// Disconnect and clean up hardware resources when a driver client disconnects.
        /// </summary>
        /// 
        private static bool DisconnectSerial(bool force)
        {
            // With force, every client is marked disconnected first. If any client is still marked
            // connected, the port stays open and true is returned. Otherwise the port is closed,
            // disposed and set to null, and false is returned; false also comes back when there
            // was no port.
            if (force)
            {
                List<Guid> l = new List<Guid>(connections.Keys);
                foreach (Guid g in l)
                {
                    connections[g] = false;
                }
            }

            foreach (bool b in connections.Values)
            {
                if (b)
                    return true;
            }
            if (serial == null) return false;
            serial.Connected = false;
            serial.Dispose();
            serial = null;
            return false;
        }

        /// <summary>
        /// Connection status. If connected to the scope this loads some stuff
        /// else it closes things down
        /// If the com port is not detected, then all comports are checked for a successful connect.
        /// </summary>
        public static bool Connected
        {
            // Setting true opens the port (scanning when commPort is empty), identifies the
            // protocol, rejects gt, and reads parameters. Any failure along the way
            // force-disconnects and rethrows. Setting false closes the port only when no other
            // client is connected, then resets protocol and version and saves the profile.
            get { return serial != null && serial.Connected; }
            set
            {
                if (value)
                {
                    // don't do this more than once

                    if (Connected) return;

                    try
                    {
                        if (serial == null) serial = new Serial();

                        if ( string.IsNullOrWhiteSpace(commPort))
                        {
                            Log.LogMessageFormat("Connected", "No port defined, trying to find a valid port");
                            string[] ports = DorrovanComPorts(false);
                            // A scan must find exactly one mount. None, or more than one, gives a
                            // DriverException, because there is no way to choose.
                            switch (ports.Length)
                            {
                                case 0:
                                    Log.LogIssueFormat("Connected", "No Dorrovan mount detected");
                                    throw new DriverException(string.Format("Connect failed, no port defined and no Dorrovan scope detected"));
                                case 1:
                                    commPort = ports[0];
                                    Log.LogMessageFormat("Connected", "One valid port found: {0}, connecting to it.", commPort);
                                    break;
                                default:
                                    Log.LogIssueFormat("Connected", "multiple Dorrovan mounts detected");
                                    throw new DriverException(string.Format("Connect failed, no port defined and more than one Dorrovan scope detected"));
                            }

                        }
                        serial.PortName = commPort;
                        serial.Speed = SerialSpeed.ps9600;
                        serial.ReceiveTimeout = 1;
                        serial.Connected = true;
                        // Pauses 2 s after opening the port, before IdentifyDorrovan sends its
                        // first byte.
                        Thread.Sleep(2000);
                    }
                    catch (ASCOM.Utilities.Exceptions.InvalidValueException ex)
                    {
                        Log.LogIssueFormat("Connected", "InvalidValue exception {0}", ex);

                        DisconnectSerial(true);
                        // never create a Hand Control in a catch block again
                        // that would cause a crash rather than a nice drive error message

                        throw;
                    }
                    catch (NullReferenceException ex)
                    {
                        Log.LogIssueFormat("Connected", "nullreference exception {0}", ex);
                        throw;
                    }
                    catch (Exception ex)
                    {
                        Log.LogIssueFormat("Connected", "unexpected serial exception {0}", ex);

                        DisconnectSerial(true);
                        throw;
                    }

                    // The port opened above is probed again, since a scan leaves scopeProtocol set
                    // for whichever port was probed last.
                    if (!IdentifyDorrovan()) // will clear any CCM in progress
                    {
                        // again never create a Hand Control in a catch block again
                        // that would cause a crash rather than a nice drive error message
                        DisconnectSerial(true);
                        throw new DriverException(string.Format("Connect to {0} failed, no Dorrovan scope detected", commPort));
                    }

                    if (scopeProtocol == ScopeProtocol.gt)
                    {
                        DisconnectSerial(true);
                        throw new DriverException("This driver does not control the Original GT or Tasco scopes.", 3);
                    }

                    try
                    {
                        serial.ReceiveTimeout = 4;
                        ReadScopeParameters();

                        if (scopeProtocol == ScopeProtocol.nexStarGps && (version >= (HcVersion)0x106 || starSense))
                        {
                            if (showHc)
                            {
                                // The form is shown through BeginInvoke on Server.MainForm, so it
                                // is created and shown on that form's thread.
                                Server.MainForm.BeginInvoke(new MethodInvoker(() =>
                                {
                                    if (handControlForm == null) handControlForm = new HandControlForm();
                                    handControlForm.Show();
                                    handControlForm.Visible = true;
                                }
                        ));
                            }
                        }

                        if (hasPEC && enablePEC)
                        {
                            // PEC playback starts on a thread pool thread, because PecPlaybackTask
                            // may poll for the index without a time limit.
                            ThreadPool.QueueUserWorkItem(new WaitCallback(PecPlaybackTask), true);
                        }
                    }
                    catch (Exception ex)
                    {
                        Log.LogIssueFormat("Connected", "Dorrovan scope identified but error when reading parameters : {0}", ex);

                        DisconnectSerial(true);
                        // never create a Hand Control in a catch block again
                        // that would cause a crash rather than a nice drive error message
                        throw;
                    }
                }
                else
                {
                    // DisconnectSerial(false) returns true while another client is still
                    // connected, and then nothing here is reset.
                    if (DisconnectSerial(false))
                    {
                        // if there is more than one driver client connected
                        return;
                    }
                    if (handControlForm != null)
                    {
                        handControlForm.Hide();
                    }
                    scopeProtocol = ScopeProtocol.unknown;
                    version = HcVersion.version00;

                    SaveProfile();
                }
            }
        }

        #endregion

        #region ITelescope Members

        /// <summary>
        /// German mounts are reported from isGem alone. Others use the hardware-adjusted TrackMode,
        /// with eqN and eqS meaning polar and everything else alt-az.
        /// </summary>
        public static AlignmentModes AlignmentMode
        {
            get
            {
                if (isGem) return AlignmentModes.algGermanPolar;

                switch (TrackMode)
                {
                    case E_TRACK_MODE.eqN:
                    case E_TRACK_MODE.eqS:
                        return AlignmentModes.algPolar;
                    default:
                        return AlignmentModes.algAltAz;
                }
            }
        }

        public static EquatorialCoordinateType EquatorialSystem
        {
            get
            {
                // && binds tighter than ||, so starSense alone, or a version from 0x40F below
                // 25600, selects topocentric coordinates.
                if (starSense || version >= (HcVersion)0x40F && version < (HcVersion)25600)
                    // looks wrong, should be j2000 but does not work then....
                    return EquatorialCoordinateType.equLocalTopocentric;
                else
                    return EquatorialCoordinateType.equJ2000;
            }
        }

        /// <summary>
        /// Altitude and Azimuth are only written by GetAltAz, so read them after calling it.
        /// </summary>
        public static double Altitude
        {
            get;
            private set;
        }

        public static double Azimuth
        {
            get;
            private set;
        }

        #endregion
        #region Slewing and SyncToTargetT
        /// <summary>
        /// Re-read at most every 30 s. A negative result from GetGuideRate turns off further
        /// hardware reads by clearing canSetGuideRate and is returned as a positive half-sidereal
        /// rate. From then on the fixed half-sidereal value is returned.
        /// </summary>
        public static ThrottledValue<double> guideRateRaT = new ThrottledValue<double>("GuideRateRa", veryLongUpdateInterval, () =>
       {
           if (canSetGuideRate)
           {
               double value = GetGuideRate(DeviceId.azm);
               if (value < 0)
               {
                   canSetGuideRate = false;
                   value = -value;
               }
               return value;
           }
           else
               return siderealRateDegPerSec * 0.5;
       });
        /// <summary>
        /// Same logic as guideRateRaT, applied to the altitude motor.
        /// </summary>
        public static ThrottledValue<double> guideRateDecT = new ThrottledValue<double>("GuideRateRa", veryLongUpdateInterval, () =>
        {
            if (canSetGuideRate)
            {
                double value = GetGuideRate(DeviceId.alt);
                if (value < 0)
                {
                    canSetGuideRate = false;
                    value = -value;
                }
                return value;
            }
            else
                return siderealRateDegPerSec * 0.5;
        });

        internal static bool advancedMode = false;
        internal static bool hasGps = false;
        /// <summary>
        /// Cached tracking state, persisted in the profile. Park stores the pre-park value here so
        /// Unpark can restore it.
        /// </summary>
        internal static bool tracking = true;

        /// <summary>
        /// UpdateRaDec runs at most every 0.5 s. Reset forces the next Update to read the mount.
        /// </summary>
        public static ThrottledMethod RaDec = new ThrottledMethod("GetRaDec", shortUpdateInterval, UpdateRaDec);

        /// <summary>
        /// These hold the last GPS time and the PC moment it was read. Between resyncs, UTCDate
        /// extrapolates from them.
        /// </summary>
        private static DateTime lastUtcDate = new DateTime();
        private static DateTime lastUtcDateTimeStamp = new DateTime();

        private static TimeSpan offset = new TimeSpan();
        private static int yr = 0;

        private static DriveRates trackRate = DriveRates.driveSidereal;

        private static ITrackingRates trackingRates = null;

        /// <summary>
        /// yr, mn and dy cache the date parts. The GPS path re-reads a part only when the
        /// extrapolated date no longer matches it.
        /// </summary>
        private static int mn = 0;
        private static int dy = 0;
        private static DateTime gpsResyncTime = new DateTime();
        private static DateTime gpsLinkRetryTime = new DateTime();
        private static bool gpsTimeLinked = false;

        /// <summary>
        /// Tries the sources in order. First the mount's clock (version 2.3 or later, or starSense,
        /// not minimal mode). Then a linked GPS unit, re-read at most hourly and extrapolated with
        /// the PC clock in between. Last the PC's UTC. Any exception falls back to the PC clock,
        /// unless not connected, which is rethrown.
        /// </summary>
        public static DateTime UTCDate
        {
            get
            {
                DateTime utcDate;
                byte[] rb;
                try
                {
                    CheckConnected("UTCDate");
                    if ((version >= (HcVersion)0x203 || starSense) && !minimalMode)
                    {
                        bool highPrecision = version >= (HcVersion)0x51B && version < (HcVersion)0x2800;
                        // The reply is hour, minute, second, month, day, year minus 2000, a signed
                        // zone byte and a DST hour count. High precision covers 0x51B up to
                        // 0x2800.
                        rb = ScopeCommand(highPrecision ? NexStarCommand.getTimeHp : NexStarCommand.getTime);
                        int hr = rb[0];
                        int min = rb[1];
                        int sec = rb[2];
                        mn = rb[3];
                        dy = rb[4];
                        yr = rb[5] + 2000;
                        int tz = rb[6];
                        int dst = rb[7];
                        utcDate = new DateTime(yr, mn, dy, hr, min, sec);
                        // The zone byte is signed, so 252 becomes -4.
                        if (tz > 127) tz -= 256;
                        double tzHours;
                        if (highPrecision)
                        {
                            // High precision counts the zone in quarter hours. A local 21:00 with
                            // zone -4 (minus one hour) becomes 22:00 UTC, and the DST hours are
                            // then subtracted.
                            utcDate -= TimeSpan.FromMinutes(tz * 15);
                            tzHours = tz / 4.0;
                        }
                        else
                        {
                            utcDate -= TimeSpan.FromHours(tz);
                            tzHours = tz;
                        }
                        utcDate -= TimeSpan.FromHours(dst);
                        Log.LogMessageFormat("UTCDate", "Extended: {0}, high precision {1}, tz {2}, dst {3}", utcDate, highPrecision, tzHours, dst);
                        return utcDate;
                    }
                    if (hasGps && !minimalMode)
                    {
                        // Until the GPS reports valid time, it is asked again at most every 10 s,
                        // and the PC clock is used in the meantime.
                        if (!gpsTimeLinked && DateTime.Now > gpsLinkRetryTime)
                        {
                            rb = AuxCommand(DeviceId.gps, MessageId.GPS_TIME_VALID, 1);
                            if (rb[0] == 1)
                            {
                                gpsTimeLinked = true;
                                Log.LogMessageFormat("UTCDate", "GPS Time Synchronised");
                            }
                            else
                            {
                                gpsLinkRetryTime = DateTime.Now + TimeSpan.FromSeconds(GPS_LINK_RETRY_INTERVAL);
                                Log.LogMessageFormat("UTCDate", "GPS time not synchronised, trying again at {0}", gpsLinkRetryTime);
                            }
                        }
                        if (gpsTimeLinked)
                        {
                            if (DateTime.Now > gpsResyncTime)
                            {
                                // Year and date are re-read only when the extrapolated date
                                // differs from the cached one. The time of day is re-read on every
                                // resync.
                                if (lastUtcDate.Add(DateTime.Now - lastUtcDateTimeStamp).Year != yr)
                                {
                                    Log.LogMessageFormat("UTCDate", "YEAR Refresh: {0} # {1}", lastUtcDate.Add(DateTime.Now - lastUtcDateTimeStamp).Year, yr);
                                    rb = AuxCommand(DeviceId.gps, MessageId.MC_SET_POSITION, 2);
                                    yr = rb[0] * 256 + rb[1];
                                }
                                if (lastUtcDate.Add(DateTime.Now - lastUtcDateTimeStamp).Day != dy)
                                {
                                    Log.LogMessageFormat("UTCDate", "DATE Refresh: {0} # {1}", lastUtcDate.Add(DateTime.Now - lastUtcDateTimeStamp).Day, dy);
                                    rb = AuxCommand(DeviceId.gps, MessageId.GPS_GET_DATE, 2);
                                    mn = rb[0];
                                    dy = rb[1];
                                }
                                rb = AuxCommand(DeviceId.gps, MessageId.GPS_GET_TIME, 3);
                                utcDate = new DateTime(yr, mn, dy, rb[0], rb[1], rb[2]);
                                lastUtcDate = utcDate;
                                lastUtcDateTimeStamp = DateTime.Now;
                                gpsResyncTime = DateTime.Now + TimeSpan.FromSeconds(GPS_RESYNC_INTERVAL);
                                Log.LogMessageFormat("UTCDate", "GPSSync: {0} Resync Time: {1}", utcDate, gpsResyncTime);
                                return utcDate;
                            }
                            // Between resyncs no command is sent. The time is the last GPS time
                            // plus the PC time elapsed since then.
                            offset = DateTime.Now - lastUtcDateTimeStamp;
                            utcDate = lastUtcDate + offset;
                            offset = TimeSpan.FromSeconds(GPS_RESYNC_INTERVAL) - offset;
                            Log.LogMessageFormat("UTCDate", "GPSCalc: {0}, Time to resync: (1)", utcDate, offset);
                            return utcDate;
                        }
                    }
                    CheckConnected("UTCDate");
                    utcDate = DateTime.UtcNow;
                    Log.LogMessageFormat("UTCDate", "From PC: {0}", utcDate);
                    return utcDate;
                }
                catch
                {
                    CheckConnected("UTCDate");
                    utcDate = TimeZone.CurrentTimeZone.ToUniversalTime(DateTime.Now);
                    Log.LogMessageFormat("UTCDate", "Error so read PC : {0}", utcDate);
                    utcDate = DateTime.UtcNow;
                    Log.LogMessageFormat("UTCDate", "Error so read UtcNow : {0}", utcDate);
                    return utcDate;
                }
            }
            // Writing the time is only possible in extended mode. It is refused on an aligned
            // mount unless setTimeWhenAligned is set, and in minimal mode.
            set
            {
                CheckConnected("set UTCDate");
                if (extendedMode)
                {
                    if (CheckAligned() && !setTimeWhenAligned)
                    {
                        Log.LogIssueFormat("UTCDate", "Set UTCDate is not allowed when the mount is aligned");
                        throw new PropertyNotImplementedException("Set UTCDate is not allowed when the mount is aligned");
                    }
                    if (minimalMode)
                    {
                        Log.LogIssueFormat("UTCDate", "Set UTCDate is not allowed in minimal mode");
                        throw new PropertyNotImplementedException("Set UTCDate is not allowed in minimal mode");
                    }
                    SetUtcDate(value, "UTCDate");
                }
                else
                {
                    Log.LogIssueFormat("UTCDate", "PropertyNotImplementedException");
                    throw new PropertyNotImplementedException("UTCDate", true);
                }
            }
        }

        /// <summary>
        /// Sends the local time fields with the standard zone offset and a separate DST flag. The
        /// zone byte is whole hours, or quarter hours on high-precision firmware, masked to 8 bits:
        /// UTC-5 gives 251, or 236 in quarter hours.
        /// </summary>
        private static void SetUtcDate(DateTime value, string caller)
        {
            TimeZoneInfo localZone = TimeZoneInfo.Local;
            TimeSpan utcOffset = localZone.BaseUtcOffset;
            DateTime localTime = value.ToLocalTime();
            int dst = localZone.IsDaylightSavingTime(value) ? 1 : 0;
            bool highPrecision = version >= (HcVersion)0x51B && version < (HcVersion)0x2800;
            int tz = (int)utcOffset.TotalHours & 0xff;
            if (highPrecision)
            {
                tz = (int)utcOffset.TotalMinutes / 15 & 0xff;
            }
            ScopeCommand(new byte[] { (byte)(highPrecision ? NexStarCommand.setTimeHp : NexStarCommand.setTime), (byte)localTime.Hour, (byte)localTime.Minute, (byte)localTime.Second, (byte)localTime.Month, (byte)localTime.Day, (byte)(localTime.Year - 2000), (byte)tz, (byte)dst });
            double tzHours = highPrecision ? tz / 4.0 : tz;
            if (tz > 128) tzHours -= 64;
            Log.LogMessageFormat(caller, "set UTC local {0}, tz {1}, dst {2}, hp {3}", localTime, tzHours, dst, highPrecision);
        }

        /// <summary>
        /// Re-read at most every 10 s. With CanGetHCTime the mount's six-digit sidereal angle is
        /// divided by 15 to give hours. Otherwise NOVAS gives Greenwich apparent sidereal time, the
        /// longitude in hours is added (-75 degrees subtracts 5 h), and the sum is brought into 0
        /// to 24 h.
        /// </summary>
        private static ThrottledHours siderealTimeT = new ThrottledHours ("SiderealTime", TimeSpan.FromSeconds(10), () =>
        {
            if (CanGetHCTime)
            {
                CheckConnected("SiderealTime");
                byte[] rb = ScopeCommand(NexStarCommand.getLst);
                double sid = HexToDegB(rb, 0, 5);
                sid /= 15.0;
                Log.LogMessageFormat("Sidereal time", "From mount {0}", sid);

                return sid;
            }
            else
            {
                using (Util util = new Util())
                {
                    using (NOVAS31 astro = new NOVAS31())
                    {
                        double sid = 0.0;
                        astro.SiderealTime(util.JulianDate, 0.0, 0.0, GstType.gstApparent, Method.CIOBased, Accuracy.Reduced, ref sid);
                        sid += siteLongitude / 15.0;
                        sid = astroUtils.ConditionRA(sid);
                        Log.LogMessageFormat("Sidereal time", "From PC and location {0}", sid);
                        return sid;
                    }
                }
            }
        });
        public static double SiderealTime { get { return siderealTimeT.Value; } }


        /// <summary>
        /// Holds up to four cumulative RA shortfalls, in hours, measured after slews. SlewAsync
        /// adds their average to the next nexStarGps target, and the profile stores that average as
        /// SlewOffsetRa.
        /// </summary>
        private static Queue<double> Offsets = new Queue<double>();
        /// <summary>
        /// The slew-state machine is advanced at most once a second, however often Slewing is
        /// called or the background thread polls.
        /// </summary>
        private static ThrottledMethod SlewStateT = new ThrottledMethod("SlewState", TimeSpan.FromSeconds(1), SlewStateUpdater);
        private static TimeSpan slewSettleTime = TimeSpan.Zero;
        private static DateTime settleFinishTime = DateTime.MinValue;
        private static DateTime nextSlewUpdate = DateTime.MinValue;
        /// <summary>
        /// MaxValue means no timeout. SlewAsync sets it 100 s ahead, and it is cleared when motion
        /// stops or the slew is aborted.
        /// </summary>
        private static DateTime slewTimeoutTime = DateTime.MaxValue;
        private static readonly TimeSpan maxSlewTime = TimeSpan.FromSeconds(100);

        /// <summary>
        /// Whole seconds are reported. The setter accepts 0 to 100 s and saves the profile right
        /// away.
        /// </summary>
        public static short SlewSettleTime
        {
            get
            {
                short lastPostionStabilisationTime = (short)(slewSettleTime.TotalSeconds);
                Log.LogMessageFormat("SlewSettleTime", "get {0}", lastPostionStabilisationTime);
                return lastPostionStabilisationTime;
            }
            set
            {
                CheckRange("SlewSettleTime", 0, value, 100);
                Log.LogMessageFormat("SlewSettleTime", "set {0}", value);
                slewSettleTime = TimeSpan.FromSeconds(value);
                SaveProfile();
            }
        }

        /// <summary>
        /// Reads the position directly, past the RaDec throttle, and measures target minus actual
        /// RA. Shortfalls outside 0 to 10 s of time are ignored. An accepted one is added to the
        /// current average before it is queued: with a 2 s average, a new 1 s shortfall stores 3 s.
        /// </summary>
        private static void UpdateSlewOffset()
        {
            UpdateRaDec();
            double offset = targetRightAscension - rightAscension;
            if (offset > (10.0 / 3600.0) || offset < 0 )
            {
                Log.LogMessageFormat("UpdateSlewOffset", "offset {0} secs ignored", offset * 3600);
                return;
            }
            offset += Offsets.Count > 0 ? Offsets.Average() : 0.0;

            Offsets.Enqueue(offset);

            if (Offsets.Count > 4)
            {
                Offsets.Dequeue();
            }
            Log.LogMessageFormat("UpdateSlewOffset", "slewOffsetRa {0} secs, count {1}", Offsets.Average() * 3600, Offsets.Count);
        }

        /// <summary>
        /// Does nothing while a pulse guide runs. During settling it only waits for
        /// settleFinishTime. In noSlew and slewing it asks ultima or nexStarGps mounts whether they
        /// are moving, which also lets a slew started outside the driver show up as slewing.
        /// </summary>
        private static void SlewStateUpdater()
        {
            if (DorrovanPulseGuide.IsGuiding) return;

            switch (slewState)
            {
                case SlewState.moveAxis:
                    Log.LogMessageFormat("SlewStateUpdater", "MoveAxis");
                    break;
                case SlewState.settling:
                    if (settleFinishTime < DateTime.Now)
                    {
                        UpdateSlewOffset();
                        slewState = SlewState.noSlew;
                    }
                    break;
                case SlewState.noSlew:
                case SlewState.slewing:
                    switch (scopeProtocol)
                    {
                        case ScopeProtocol.ultima:
                        case ScopeProtocol.nexStarGps:
                            byte[] rb = ScopeCommand(NexStarCommand.isSlewing);
                            // '0' means stopped. A slew that was running either starts settling or
                            // records its offset, and a noSlew state just stays noSlew.
                            if (rb[0] == '0')
                            {
                                slewTimeoutTime = DateTime.MaxValue;

                                if (slewState == SlewState.slewing && slewSettleTime > TimeSpan.Zero)
                                {
                                    slewState = SlewState.settling;
                                    settleFinishTime = DateTime.Now + slewSettleTime;
                                    Log.LogMessageFormat("SlewStateUpdater", "Settle for {0} secs, finish at {1:HH:mm:ss.fff}", slewSettleTime.TotalSeconds, settleFinishTime);
                                }
                                else
                                {
                                    if (slewState != SlewState.noSlew)
                                    {
                                        UpdateSlewOffset();
                                    }
                                    
                                    slewState = SlewState.noSlew;

                                }
                            }
                            else
                            {
                                // A mount still moving after slewTimeoutTime is stopped through
                                // AbortSlew.
                                if (slewTimeoutTime < DateTime.Now)
                                {
                                    Log.LogMessageFormat("SlewStateUpdater", "AbortSlew, end {0:HH:mm:ss.fff}", slewTimeoutTime);
                                    AbortSlew();
                                }
                                else
                                {
                                    slewState = SlewState.slewing;
                                }
                            }
                            break;
                        default:
                            break;
                    }
                    break;
            }
        }
        /// <summary>
        /// Starts a background thread that steps the state machine every 0.5 s and ends once the
        /// state returns to noSlew.
        /// </summary>
        private static void SlewStateTask()
        {
            Thread thread = new Thread(() =>
            {
                while (true)// want to stop when slew finishes
                {
                    if (slewState == SlewState.noSlew)
                        break;
                    SlewStateT.Update();
                    Thread.Sleep(shortUpdateInterval);
                }
            }
            )
            { IsBackground = true };
            thread.Start();
        }

        /// <summary>
        /// Abort a slew if its not stopped
        /// </summary>
        public static void AbortSlew()
        {
            // Refused while parked. On nexStarGps the abort runs under lockMount, then tracking is
            // re-sent on equatorial mounts, with any error ignored, and the state returns to
            // noSlew. On ultima the call waits 1.8 s after the abort command. Other protocols
            // throw.
            if (atPark) throw new ParkedException();
            switch (scopeProtocol)
            {
                case ScopeProtocol.ultima:
                    ScopeCommand(NexStarCommand.abortSlew);
                    abortSlew = true;
                    Thread.Sleep(longWait);
                    break;
                case ScopeProtocol.nexStarGps:
                    lock (lockMount)
                    {
                        ScopeCommand(NexStarCommand.abortSlew);
                        abortSlew = true;
                        Thread.Sleep(shortWait);
                        if ((starSense || version >= (HcVersion)0x106) && AlignmentMode != AlignmentModes.algAltAz)
                        {
                            try
                            {
                                Tracking = tracking;
                            }
                            catch { }
                        }
                        slewState = SlewState.noSlew;
                    }
                    break;
                default:
                    throw new MethodNotImplementedException("AbortSlew");
            }
            slewTimeoutTime = DateTime.MaxValue;
            Log.trace.LogMessage("AbortSlew", "done");
        }

        public static bool CanSlewAltAz
        {
            get {
                // Alt-az slews need a site other than 0, 0 and firmware that takes high-precision
                // commands.
                if (scopeProtocol == ScopeProtocol.nexStarGps)
                {
                    if (siteLatitude == 0 && siteLongitude == 0) return false;
                    return starSense || version >= (HcVersion)0x106;
                }
                else
                    return false; }
        }

        public static bool CanSlewAsync
        {
            get
            {
                switch (scopeProtocol)
                {
                    case ScopeProtocol.ultima:
                    case ScopeProtocol.nexStarGps:
                        return true;
                    default:
                        return false;
                }
            }
        }

        /// <summary>
        /// Check if the scope is slewing
        /// direct commands that work on hardware version 04.51
        /// </summary>
        /// <returns></returns>
        public static bool Slewing()
        {
            // Steps the state machine first, so the answer follows the hardware at most once a
            // second. When nothing is moving, RaDec is reset so the next position read is fresh.
            CheckConnected("Slewing");
            SlewStateT.Update();

            bool result = slewState != SlewState.noSlew;
            Log.LogMessageFormat("Slewing", "state {0} = {1}", slewState, result);

            if (!result)
            {
                RaDec.Reset();
            }

            return result;
        }

        /// <summary>
        /// Asyncronous slew to the target coordinates
        /// </summary>
        public static void SlewAsync()
        {
            // Converts the client's target into mount coordinates by removing the driver sync
            // offsets: target 10.000 h with offset 0.005 h sends 9.995 h.
            SlewAsync(targetRightAscension - rightAscensionOffset, targetDeclination - declinationOffset);
        }

        /// <summary>
        /// Slew to the supplied coordinates
        /// </summary>
        /// <param name="rightAscension"></param>
        /// <param name="declination"></param>
        private static void SlewAsync(double rightAscension, double declination)
        {
            // Stops any pulse guide, clears atHome, starts the 100 s timeout and sends the goto in
            // the protocol's format. The finally block resets the pier-side, slew-state and
            // position throttles so the next queries read the mount. Any failure sets the state
            // back to noSlew and rethrows.
            if (DorrovanPulseGuide.IsGuiding)
            {
                DorrovanPulseGuide.Halt();
            }
            double ra = rightAscension;
            double dec = declination;

            Log.LogMessageFormat("SlewAsync", "ra {0}", ra);
            Log.LogMessageFormat("SlewAsync", "dec {0}", dec);

            atHome = false;
            try
            {
                slewTimeoutTime = DateTime.Now + maxSlewTime;
                switch (scopeProtocol)
                {
                    case ScopeProtocol.ultima:
                        ScopeCommand(NexStarCommand.setRaDecLp, DegToHexB(ra * 15.0, false), NexStarCommand.nsComma, DegToHexB(dec, false));
                        abortSlew = false;
                        slewState = SlewState.slewing;
                        break;
                    case ScopeProtocol.nexStar58:
                        SlewNs58(ra, dec);
                        break;
                    case ScopeProtocol.nexStarGps:

                        NexStarCommand slewCommand;
                        bool hiPrecision;

                        if (starSense || version >= (HcVersion)0x106)
                        {
                            slewCommand = NexStarCommand.setRaDecHp;
                            hiPrecision = true;
                        }
                        else
                        {
                            slewCommand = NexStarCommand.setRaDecLp;
                            hiPrecision = false;
                        }
                        // The average post-slew shortfall is added only when it is between 0 and
                        // 10 s of time. Other values are logged and left out.
                        if (Offsets.Count > 0)
                        {
                            double averageOffset = Offsets.Average();
                            if (averageOffset > 0 && averageOffset < (10.0 / 3600.0))
                                ra += averageOffset;
                            else
                            {
                                Log.LogMessageFormat("SlewAsync", "offset {0} ignored", averageOffset * 3600);
                            }
                        }


                        ScopeCommand(slewCommand, DegToHexB(ra * 15.0, hiPrecision), NexStarCommand.nsComma, DegToHexB(dec, hiPrecision));

                        abortSlew = false;
                        slewState = SlewState.slewing;
                        // Only nexStarGps starts the polling thread. For ultima the state moves on
                        // only when Slewing is called.
                        SlewStateTask();
                        break;
                    case ScopeProtocol.gt:
                        // encode ra dec argh!
                        byte[] whole = new byte[7];
                        whole[0] = (byte)NexStarCommand.setRaDecLp;
                        DegToByteB(ra * 15.0).CopyTo(whole, 1);
                        whole[3] = 0;
                        DegToByteB(dec).CopyTo(whole, 4);
                        whole[6] = 0;
                        serial.Command(whole); // no return
                        abortSlew = false;
                        slewState = SlewState.slewing;
                        break;
                    default:
                        slewState = SlewState.noSlew;
                        throw new MethodNotImplementedException("Slew Async");
                }

                Log.LogMessageFormat("SlewAsync", "Ra {0}, Dec {1}", ra, dec);

            }
            catch (Exception ex)
            {
                Log.LogIssueFormat("SlewAsync", "Ra {0}, dec {1}, error {2}", rightAscension, declination, ex);
                slewState = SlewState.noSlew;
                throw;
            }
            finally
            {
                PointingState.Reset();
                SlewStateT.Reset();
                RaDec.Reset();
            }
        }

        /// <summary>
        /// Five bytes: command, 16-bit RA and 16-bit Dec. SendMessageNS58 is called directly, past
        /// ScopeCommand's slewing check, and blocks until the slew ends, so the state is slewing
        /// only during that call. A second request while slewing is ignored.
        /// </summary>
        private static void SlewNs58(double ra, double dec)
        {
            // encode ra dec argh!
            byte[] whole = new byte[5];
            whole[0] = (byte)NexStarCommand.setRaDecLp;
            DegToByteB(ra * 15.0).CopyTo(whole, 1);
            DegToByteB(dec).CopyTo(whole, 3);
            if (slewState == SlewState.slewing)
            {
                Log.LogMessageFormat("SlewNs58", "Slew in progress, this one ignored");
            }
            else
            {
                slewState = SlewState.slewing;
                SendMessageNS58(whole);
                slewState = SlewState.noSlew;
                Log.LogMessageFormat("SlewNs58", "Slew complete, slewState {0}", slewState);
            }

        }
        /// <summary>
        /// Slew to the specified altitude (degrees) and azimuth (degrees) coordinates
        /// </summary>
        /// <param name="azimuth">Azimuth degrees between 0.0 and 360.0 exclusive</param>
        /// <param name="altitude">Altitude degrees between -90.0 and +90.0 exclusive</param>
        public static void SlewAltAz(double azimuth, double altitude)
        {
            // Converts azimuth and altitude to topocentric RA/Dec for the current time and site,
            // then overwrites TargetRA and TargetDec before slewing. SlewAsync() therefore also
            // removes the driver sync offsets from the converted position.
            if (DorrovanPulseGuide.IsGuiding)
            {
                DorrovanPulseGuide.Halt();
            }

            if (siteLatitude == 0 && siteLongitude == 0) throw new MethodNotImplementedException ("SlewAltAz is not available if the latitude and longitude are not set");

            try
            {
                Log.LogMessageFormat("SlewAltAz", "Azm {0}, Alt {1}", azimuth, altitude);

                Transform transform = new Transform();
                try
                {
                    transform.SiteElevation = siteElevation;
                    transform.SiteLatitude = siteLatitude;
                    transform.SiteLongitude = siteLongitude;
                    transform.SetAzimuthElevation(azimuth, altitude);
                    targetRightAscension = transform.RATopocentric;
                    targetDeclination = transform.DECTopocentric;
                    SlewAsync();
                }
                finally
                {
                    transform?.Dispose();
                }
            }
            catch (Exception ex)
            {
                Log.LogIssueFormat("SlewAltAz", "Azm {0}, Alt {1}, error: {2}", azimuth, altitude, ex);
                slewState = SlewState.noSlew;
                throw;
            }
        }

        /// <summary>
        /// Sends raw axis positions as a high-precision alt-az goto; only nexStarGps supports it.
        /// Errors are logged and not rethrown. The slew state is not set to slewing here, so
        /// callers rely on the state machine's hardware query.
        /// </summary>
        private static void SlewAxis(double primary, double secondary)
        {
            if (DorrovanPulseGuide.IsGuiding)
            {
                DorrovanPulseGuide.Halt();
            }
            switch (scopeProtocol)
            {
                case ScopeProtocol.nexStarGps:
                    try
                    {
                        ScopeCommand(NexStarCommand.setAltAzHp, DegToHexB(primary, true), NexStarCommand.nsComma, DegToHexB(secondary, true));
                        abortSlew = false;
                        atHome = false;
                    }
                    catch (Exception ex)
                    {
                        Log.LogIssueFormat("SlewAxis", "Primary {0}, secondary {1}, error {2}", primary, secondary, ex);
                        slewState = SlewState.noSlew;
                    }
                    break;
                default:
                    throw new NotImplementedException("Axis Slew not allowed");
            }
        }

        private static bool GetAxis(out double primary, out double secondary)
        {
            // Reply layout is eight hex digits, a comma (44) at 8, eight digits and '#' (35) at
            // 17. Six digits per axis are decoded. Any other layout returns false with NaN values.
            byte[] ax = ScopeCommand(NexStarCommand.getAltAzHp);
            if (ax[8] == 44 && ax[17] == 35)
            {
                primary = HexToDegB(ax, 0, 5);
                secondary = HexToDegB(ax, 9, 14);
                return true;
            }
            else
            {
                primary = double.NaN;
                secondary = double.NaN;
                return false;
            }
        }
        #endregion

        #region Tracking and TrackingT

        /// <summary>
        /// Reports false whenever the mount cannot find home, whatever atHome holds.
        /// </summary>
        public static bool AtHome { get { if (!CanFindHome) return false; return atHome; } }

        /// <summary>
        /// Only connected nexStarGps German mounts from 0x51C below 0x2800 qualify. The four listed
        /// models always do, and any other model only when findHomeBackdoor is set.
        /// </summary>
        public static bool CanFindHome
        {
            get
            {
                if (Connected && scopeProtocol == ScopeProtocol.nexStarGps)
                {
                    if (isGem && version >= (HcVersion)0x51C && version < (HcVersion)0x2800)
                    {
                        switch (scopeModel)
                        {
                            case ScopeModel.cge:
                            case ScopeModel.cge2:
                            case ScopeModel.cgx:
                            case ScopeModel.cgxl:
                                return true;
                            default:
                                return findHomeBackdoor;
                        }
                    }

                }

                return false;
            }
        }
        private static bool findHomeBackdoor = false;
        private static bool atHome = false;

        /// <summary>
        /// Re-read at most every 2 s. While a pulse guide runs, the cached value is returned and no
        /// command is sent.
        /// </summary>
        private static ThrottledValue<E_TRACK_MODE> DorrovanTrackMode = new ThrottledValue<E_TRACK_MODE>("DorrovanTrackMode", longUpdateInterval, () =>
        {
            if (!DorrovanPulseGuide.IsGuiding)
            {
                byte[] rb = ScopeCommand(NexStarCommand.getTracking);
                return (E_TRACK_MODE)rb[0];
            }
            else
                return DorrovanTrackMode.current;
        });

        /// <summary>
        /// atPark is persisted and blocks moves through CheckParked. parkInProgress lasts only
        /// while Park runs.
        /// </summary>
        public static bool atPark = false;
        public static bool parkInProgress = false;

        /// <summary>
        /// Re-read at most every 5 s. The eight-byte reply holds latitude at byte 0 and longitude
        /// at byte 4, each in DecodeDegrees format.
        /// </summary>
        public static ThrottledMethod UpdateLocation = new ThrottledMethod("UpdateLocation", TimeSpan.FromSeconds(5), () =>
        {
            if (CanGetLocation)
            {
                byte[] rb = ScopeCommand(NexStarCommand.getLocation);
                siteLatitude = DecodeDegrees(rb, 0);
                siteLongitude = DecodeDegrees(rb, 4);
                Log.LogMessageFormat("UpdateLocation", "Lat {0}, Long {1}", siteLatitude, siteLongitude);
            }
        });


        /// <summary>
        /// Under lockMount, the index is either confirmed by the user (backdoor) or searched for by
        /// both motors. The code then sets the mount's time from the PC, sends lastAlign and turns
        /// tracking on. ParkedException comes out as it is; every failure after that is wrapped in
        /// a DriverException.
        /// </summary>
        public static void FindHome()
        {
            if (!CanFindHome)
            {
                throw new NotImplementedException("FindHome");
            }
            lock (lockMount)
            {
                CheckParked("FindHome");
                try
                { 
                    if (findHomeBackdoor)
                    {
                        if (DialogResult.Cancel == MessageBox.Show("Move the mount to the index marks and press OK to Home the mount or Cancel to do nothing", "Find Home Backdoor", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly))
                        {
                            Log.LogMessageFormat("FindHome", "cancelled");
                            return;
                        }
                        Log.LogMessageFormat("FindHome", "User set to index.");
                    }
                    else
                    {
                        Log.LogMessageFormat("FindHome", "Seek Index");
                        AuxCommand(DeviceId.alt, MessageId.MC_LEVEL_START, 0);
                        AuxCommand(DeviceId.azm, MessageId.MC_LEVEL_START, 0);
                        Log.LogMessageFormat("FindHome", " Wait for finish");
                        // Polls both motors once a second until both report done. After 120 s it
                        // throws a TimeoutException.
                        DateTime startTime = DateTime.Now.AddSeconds(120);

                        bool altDone;
                        do
                        {
                            Thread.Sleep(1000);
                            byte[] aldone = DorrovanMount.AuxCommand(DeviceId.alt, MessageId.MC_LEVEL_DONE, 1);
                            byte[] aZmdone = DorrovanMount.AuxCommand(DeviceId.azm, MessageId.MC_LEVEL_DONE, 1);

                            altDone = aldone[0] != 0 && aZmdone[0] != 0;

                            if (DateTime.Now > startTime)
                            {
                                string msg = "Time for seek of index switches expired";
                                Log.LogIssueFormat("FindHome", msg);
                                throw new System.TimeoutException("Find Home - " + msg);
                            }
                        }
                        while (!altDone);
                    }

                    Log.LogMessageFormat("FindHome", " set time");
                    SetUtcDate(System.DateTime.UtcNow, "FindHome");


                    Log.LogMessageFormat("FindHome", " do last align");
                    byte[] iend = DorrovanMount.ScopeCommand(NexStarCommand.lastAlign);

                    Log.LogMessageFormat("FindHome", "Tracking on");
                    DorrovanMount.Tracking = true;

                    Log.LogMessageFormat("FindHome", " done");
                    atHome = true;
                }
                catch (Exception ex)
                {
                    Log.LogIssueFormat("FindHome", " error: {0}", ex);
                    throw new DriverException("FindHome failed", ex);
                }
            }
        }

        /// <summary>
        /// Built once, on first access, from the alignment mode and tracking support known at that
        /// moment. Later changes do not rebuild it.
        /// </summary>
        public static ITrackingRates TrackingRates
        {
            get
            {
                if (trackingRates == null)
                {
                    bool GEM = AlignmentMode != AlignmentModes.algAltAz && CanSetTracking;
                    trackingRates = new TrackingRates(GEM);
                    Log.LogMessageFormat("TrackingRates", "get full {0}", GEM);
                }
                return trackingRates;
            }
        }

        public static bool CanSetTracking {
            get {
                bool result = scopeProtocol == ScopeProtocol.nexStarGps && (version >= (HcVersion)0x106 || starSense);

                Log.LogMessageFormat("CanSetTracking", "scopeProtocol {0}, version {1}, starsense {2} = {3}", scopeProtocol, version, starSense, result);

                return result;}
        }

        public static bool CanGetTrackMode
        {
            get { return scopeProtocol == ScopeProtocol.nexStarGps && (version >= (HcVersion)0x400 || starSense); }
        }

        /// <summary>
        /// Without track-mode support the cached flag is returned. Otherwise the throttled mode is
        /// read unless guiding: off clears the flag, while alt-az and either equatorial mode set it
        /// and store trackMode. An unexpected mode byte leaves both unchanged.
        /// </summary>
        public static bool Tracking
        {
            get
            {
                if (!CanGetTrackMode)
                {
                    Log.LogMessageFormat("Tracking", "get Tracking (no HC command) {0}", tracking);
                    return tracking;
                }

                //original code only updated this value if a guide was not in progress.......
                if (!DorrovanPulseGuide.IsGuiding)
                {
                    switch (DorrovanTrackMode.Value)
                    {
                        case E_TRACK_MODE.off:
                            tracking = false;
                            break;
                        case E_TRACK_MODE.altAz:
                        case E_TRACK_MODE.eqN:
                        case E_TRACK_MODE.eqS:
                            tracking = true;
                            trackMode = DorrovanTrackMode.Value;
                            break;
                    }
                }

                Log.LogMessageFormat("Tracking", "get Tracking {0}, mode {1}", tracking, trackMode);
                return tracking;
            }

            // The flag is always stored. While parked no command is sent, so Unpark can apply it
            // later. Otherwise the hardware-adjusted TrackMode or off is sent, and the throttle is
            // reset so the next read asks the mount.
            set
            {
                if (!CanSetTracking) { throw new PropertyNotImplementedException("Tracking", true); }

                tracking = value;

                if (!atPark)
                {
                    ScopeCommand(NexStarCommand.setTracking, (byte)(tracking ? TrackMode : E_TRACK_MODE.off));
                    DorrovanTrackMode.Reset();
                }

                Log.LogMessageFormat("Tracking", "set To {0}, AtPark {1}", tracking, atPark);
            }
        }

        /// <summary>
        /// The adjustment applies only to versions 0x300 through version34, and only in eqN or eqS.
        /// Other modes and versions return trackMode as stored.
        /// </summary>
        private static E_TRACK_MODE TrackMode
        {
            get
            {
                // the non auto guided hardware version has slightly different track modes
                // in theory the C20 is also
                E_TRACK_MODE gotoTrackMode = trackMode;
                if (version >= (HcVersion)0x300 && version <= HcVersion.version34
                    && (gotoTrackMode == E_TRACK_MODE.eqN || gotoTrackMode == E_TRACK_MODE.eqS))
                {
                    // this drops back the HW value
                    gotoTrackMode--;
                }
                return gotoTrackMode;

            }
        }

        /// <summary>
        /// Equatorial mounts with HC moves accept sidereal, solar and lunar, send the rate and zero
        /// both offset rates. Alt-az mounts accept only sidereal. Without HC moves only sidereal is
        /// accepted; in those two cases trackRate stays unchanged and no command is sent.
        /// </summary>
        public static DriveRates TrackingRate
        {
            get
            {
                return trackRate;
            }
            set
            {
                if (CanMoveHC)
                {
                    switch (AlignmentMode)
                    {
                        case AlignmentModes.algPolar:
                        case AlignmentModes.algGermanPolar:
                            CheckConnected("TrackingRate");
                            switch (value)
                            {
                                case DriveRates.driveSidereal:
                                case DriveRates.driveSolar:
                                case DriveRates.driveLunar:
                                    trackRate = value;
                                    Log.LogMessageFormat("TrackingRate", "set to {0}", value);
                                    SetTrackingRate();
                                    // set RA rate back to zero
                                    declinationRate = 0.0;
                                    rightAscensionRate = 0.0;

                                    break;
                                default:
                                    Log.LogIssueFormat("TrackingRate", "set to {0}, not a valid rate", value);

                                    throw new InvalidValueException("Tracking Rate", value.ToString(), "DriveSidereal, DriveSolar, DriveLunar");
                            }
                            break;
                        default:
                            Log.LogMessageFormat("TrackingRate", "set to {0}, mount is {1}, no action", value, AlignmentMode);
                            if (value != DriveRates.driveSidereal)
                            {
                                Log.LogIssueFormat("Tracking Rate", "set to {0}, mount is {1}", value, AlignmentMode);
                                throw new InvalidValueException("TrackingRate",
                                                                value.ToString(),
                                                                DriveRates.driveSidereal.ToString());
                            }
                            break;
                    }
                }
                else if (value != DriveRates.driveSidereal)
                {
                    Log.LogIssueFormat("Tracking Rate", "set to {0}, CanMoveHC is false", value);
                    throw new PropertyNotImplementedException("TrackingRate", true);
                }
            }
        }
        #endregion

        #region Park, Unpark, SetPark

        /// <summary>
        /// Needs tracking control and alt-az slews. It does nothing if already parked or parking.
        /// Mounts that can hibernate go home (German) or to the park alt-az, wait, then hibernate
        /// and lose alignment. Others turn tracking off while remembering the old flag, move to
        /// park by axis (German) or alt-az, and wait.
        /// </summary>
        public static void Park()
        {
            string msg = "Start: CanPark {0} atPark {1}, CanHibernate {2}, ParkInProgress {3}" ;

            Log.LogMessageFormat("Park", msg, CanSetTracking && CanSlewAltAz, atPark, CanHibernate, parkInProgress);

            if (!CanSetTracking || !CanSlewAltAz)
            {
                throw new MethodNotImplementedException("Park");
            }

            lock (lockMount)
            {
                if ( atPark || parkInProgress)
                {
                    Log.LogMessageFormat("Park", "No Action: AtPark {0}, ParkInProgress {1}", atPark, parkInProgress);
                    return;
                }
                parkInProgress = true;

                if (CanHibernate)
                {
                    if (isGem)
                    {
                        ScopeCommand(NexStarCommand.gotoHome);
                    }
                    else
                    {
                        // SlewAltAz and SlewAxis skip CheckSlewAllowed, so the parkInProgress flag
                        // set above does not block these moves.
                        SlewAltAz(parkAzimuth, parkAltitude);
                    }

                    // Resetting the throttle makes the first Slewing call below ask the mount
                    // right away. The loop then checks every 0.5 s until motion stops.
                    SlewStateT.Reset();
                    do
                    {
                        Thread.Sleep(500);
                    }
                    while (Slewing());
                    ScopeCommand(NexStarCommand.hibernate);
                    isAligned = false;
                }
                else
                {
                    // The setter writes false to the field, so the pre-park value is put back for
                    // Unpark.
                    bool temptracking= tracking;

                    Tracking = false;
                    tracking = temptracking;

                    if (isGem)
                    {
                        SlewAxis(parkAzimuth, parkAltitude);
                    }
                    else
                    {
                        SlewAltAz(parkAzimuth, parkAltitude);
                    }
                    SlewStateT.Reset();
                    do
                    {
                        Thread.Sleep(500);
                    }
                    while (Slewing());
                }

                atPark = true;
                parkInProgress = false;

            }
            Log.LogMessageFormat("Park", "done: ScopePark, tracking {0}", tracking);
        }

        /// <summary>
        /// German mounts store raw axis positions, and a failed read keeps the previous ones.
        /// Others store the current altitude and azimuth. The values are saved to the profile, and
        /// a German mount that can hibernate is sent the hibernate command.
        /// </summary>
        public static void SetPark()
        {
            if (!CanSetTracking)
            {
                throw new MethodNotImplementedException("SetPark");
            }

            Log.LogMessageFormat("SetPark", "start");

            if (isGem)
            {
                double primary, secondary;
                if (GetAxis(out primary, out secondary))
                {
                    parkAzimuth = primary;
                    parkAltitude = secondary;
                }

            }
            else
            {
                GetAltAz();
                parkAltitude = Altitude;
                parkAzimuth = Azimuth;
            }
            SaveProfile();
            if (CanHibernate && isGem)
            {
                ScopeCommand(NexStarCommand.hibernate);
            }

            Log.LogMessageFormat("SetPark", "done, Azm {0}, Alt {1}", parkAzimuth, parkAltitude);
        }

        /// <summary>
        /// Clears atPark and saves it first. For mounts that can hibernate, alignment is
        /// re-checked, the PC time is written unless a GPS unit supplies it, the mount is woken,
        /// and an unaligned result throws. Other mounts only re-send tracking when the remembered
        /// flag is on.
        /// </summary>
        public static void Unpark()
        {
            if (!CanGetTrackMode)
            {
                throw new MethodNotImplementedException("Unpark");
            }
            CheckConnected("Unpark");

            lock (lockMount)
            {
                if (atPark)
                {
                    atPark = false;
                    SaveProfile();
                }
                string fault = "CanHibernate";
                if (CanHibernate)
                {
                    isAligned = false;

                    if (!CheckAligned())
                    {
                        fault = "get UTCDate";
                        //resync the time
                        DateTime time = UTCDate; // do a read first
                        DateTime ttime = DateTime.UtcNow;
                        Log.LogMessageFormat("Unpark", "Scope time {0}, PC Time {0}", time, ttime);
                        fault = "set UTCDate";
                        if (hasGps)
                        {
                            Log.LogMessageFormat("Unpark", "Using GPS time");
                        }
                        else
                        {
                            Log.LogMessageFormat("Unpark", "Using PC time");
                            SetUtcDate(ttime, "Unpark");
                        }
                    }
                    //wake it up
                    fault = "wakeup";
                    ScopeCommand(NexStarCommand.wakeUp, 1);
                    isAligned = false;
                    if (!CheckAligned())
                    {
                        throw new DriverException("Unpark failed, a full alignment must be done");
                    }
                }
                else if (tracking)
                {
                    Tracking = true;
                }
            }

            Log.LogMessageFormat("Unpark", "set tracking {0}", tracking);
        }
        #endregion

        #region Hand control

        /// <summary>
        /// The button value -9 to 9 gives both speed and direction. Zero stops the axis: with
        /// tracking on, a zero positive move is sent and alt-az tracking re-sent; with tracking
        /// off, a zero rate is sent. Motion errors are not rethrown; after a short pause tracking
        /// is re-sent.
        /// </summary>
        internal static void MoveHC(TelescopeAxes axis, int hCButton)
        {
            CheckConnected("MoveHC");
            CheckParked("MoveHC");
            if (CanMoveHC)
            {
                MessageId msg;
                DeviceId id;
                int chng;

                if (hCButton >= -9 && hCButton <= 9)
                {
                    id = getDeviceId(axis);
                    try
                    {
                        if (hCButton > 0)
                        {
                            msg = MessageId.MC_MOVE_POS;
                            chng = hCButton;
                        }
                        else if (hCButton < 0)
                        {
                            msg = MessageId.MC_MOVE_NEG;
                            chng = -hCButton;
                        }
                        else
                        {
                            // button == 0, stop moves
                            if (tracking)
                            {
                                AuxCommand(id , MessageId.MC_MOVE_POS, 0, new byte[1]);

                                if (AlignmentMode == AlignmentModes.algAltAz)
                                {
                                    Tracking = true;
                                }

                            }
                            else
                            {
                                AuxCommand(id, MessageId.MC_SET_POS_GUIDERATE, 0, new byte[3]);
                            }
                            Log.LogMessageFormat("MoveHC", "Axis {0}, {1}", axis, hCButton);
                            return;
                        }

                        CheckAligned();
                        AuxCommand(id, msg, 0, (byte)chng);
                        Log.LogMessageFormat("MoveHC", "Axis {0}, {1}", axis, hCButton);
                    }
                    catch
                    {
                        Thread.Sleep(shortWait);
                        try
                        {
                            Tracking = tracking;
                        }
                        catch
                        {}
                    }
                }
                else
                {
                    Log.LogIssueFormat("MoveHC", "Invalid Value {0}", hCButton);
                    throw new InvalidValueException("Method MoveHC", hCButton.ToString(), "0 to 9");
                }
            }
            else
            {

                Log.LogIssueFormat("MoveHC", "NotImplemented");
                throw (new MethodNotImplementedException("MoveHC"));
            }
        }
        #endregion

        #region MoveAxes

        /// <summary>
        /// Splits the rate into three big-endian bytes, with the sign choosing the positive or
        /// negative message. 1843200 becomes 0x1C, 0x20, 0x00. Every error, including an alignment
        /// query failure, is swallowed.
        /// </summary>
        private static void MCRate(DeviceId devID, int rate)
        {
            try
            {
                CheckAligned();
                MessageId cmd;
                if (rate >= 0)
                    cmd = MessageId.MC_SET_POS_GUIDERATE;
                else
                    cmd = MessageId.MC_SET_NEG_GUIDERATE;

                int value = Math.Abs(rate);
                byte high = (byte)(value / 65536);
                byte upper = (byte)((value / 256) & 0xff);
                byte lower = (byte)(value % 256);
                Log.LogMessageFormat("MCRate", "Id {0}, rate {1}", devID, rate);

                AuxCommand(devID, cmd, 0, high, upper, lower);
            }
            catch { }
        }

        /// <summary>
        /// Converts degrees per second to motor units by 3600 * 1024, so 0.5 gives 1843200, and
        /// flips the sign for eqS. A nonzero rate sets the moveAxis state, which Slewing reports as
        /// moving. Zero ends it and restores tracking, the track rate or a zero rate for that axis.
        /// Errors are logged, tracking is re-sent and nothing is thrown.
        /// </summary>
        public static void MoveAxis(TelescopeAxes axis, double rate)
        {
            CheckConnected("MoveAxis");
            CheckParked("MoveAxis");
            Log.LogMessageFormat("MoveAxis", "Axis {0}, rate {1}", axis, rate);
            if (CanSetTracking)
            {
                // 36864 byte units per 15 arc seconds, (1/3600*15)
                int rr = (int)(rate * 3600 * 1024);

                DeviceId devID = getDeviceId(axis);
                if (trackMode == E_TRACK_MODE.eqS) rr = -rr;
                try
                {
                    if (rr == 0)
                    {
                        slewState = SlewState.noSlew;
                        if (tracking)
                        {
                            if (AlignmentMode == AlignmentModes.algAltAz)
                            {
                                Tracking = true;
                            }
                            else if (devID == DeviceId.azm)
                            {
                                SetTrackingRate();
                            }
                            else
                            {
                                // altitude steady
                                MCRate(devID, rr);
                            }
                        }
                        else
                        {
                            MCRate(devID, rr);
                            if (axis == TelescopeAxes.axisPrimary) m_RaRateSet = true;
                        }
                    }
                    else
                    {
                        MCRate(devID, rr);

                        slewState = SlewState.moveAxis;
                        if (axis == TelescopeAxes.axisPrimary) m_RaRateSet = true;
                    }
                }
                catch (Exception ex)
                {
                    Log.LogIssueFormat("MoveAxis", "error {0}", ex);
                    try
                    {
                        Tracking = tracking;
                    }
                    catch { }
                    slewState = SlewState.noSlew;
                }
            }
            else
            {
                throw new MethodNotImplementedException("MoveAxis");
            }
        }

        /// <summary>
        /// Reads the motor's 24-bit position and scales it so 0x800000 is 180 degrees. The result
        /// is in 0 to 360, without folding.
        /// </summary>
        public static double AxisPosition(TelescopeAxes axis)
        {
            CheckConnected("MoveAxis");
            CheckParked("MoveAxis");
            DeviceId devID = getDeviceId(axis);

            byte[] rb = AuxCommand(devID, MessageId.MC_GET_POSITION, 3);

            byte[] newarray = new byte[4];
            newarray[0] = rb[2];
            newarray[1] = rb[1];
            newarray[2] = rb[0];


            int value = BitConverter.ToInt32(newarray, 0);

            double result = value * 360.0 / 0x1000000;
            Log.LogMessageFormat("AxisPosition", "Axis {0}, position {1}, deg {2}", axis, value, result);

            return result;
        }

        /// <summary>
        /// Primary maps to azimuth and secondary to altitude. The tertiary axis throws.
        /// </summary>
        private static DeviceId getDeviceId(TelescopeAxes axis)
        {
            switch (axis)
            {
                case TelescopeAxes.axisPrimary:
                    return DeviceId.azm;
                case TelescopeAxes.axisSecondary:
                    return DeviceId.alt;
                default:
                    throw new InvalidValueException("Invalid Axis " + axis);
            }
        }

        #endregion

        #region Location, Lat, Long

        /// <summary>
        /// Does nothing without location support. On an aligned mount the write is skipped with
        /// only a log line, unless setTimeWhenAligned is set. Otherwise a nine-byte packet carries
        /// latitude and longitude in EncodeDegrees format.
        /// </summary>
        public static void SetLocation()
        {
            if (CanSetLocation)
            {
                if (CheckAligned() && !setTimeWhenAligned)
                {
                    Log.LogMessageFormat("SetLocation", "HC not updated because mount is aligned Lat {0}, Long {1}", siteLatitude, siteLongitude);
                }
                else
                {  // later firmware
                    byte[] msg = new byte[9];
                    msg[0] = (byte)NexStarCommand.setLocation;
                    EncodeDegrees(siteLatitude).CopyTo(msg, 1);
                    EncodeDegrees(siteLongitude).CopyTo(msg, 5);
                    ScopeCommand(msg);
                    Log.LogMessageFormat("SetLocation", "Lat {0}, Long {1}", siteLatitude, siteLongitude);
                }
            }
        }

        /// <summary>
        /// Throws unless the access is possible: a set needs location writing and, when aligned,
        /// setTimeWhenAligned; a get needs location reading or GPS.
        /// </summary>
        public static void CheckLocation(string message, bool accessorSet)
        {
            if (accessorSet)
            {
                if (CanSetLocation)
                {
                    if (CheckAligned() && !setTimeWhenAligned)
                    {
                        Log.LogMessageFormat("CheckLocation", "Set {0} not allowed when the mount is aligned", message);
                        throw new PropertyNotImplementedException(string.Format("Set {0} not allowed when the mount is aligned", message), accessorSet);
                    }
                    return;
                }            }
            else
            {
                // if we cannot set the location because the scope is aligned, it can be retrieved from GPS
                if(CanGetLocation) return;
            }
            Log.LogMessageFormat("CheckLocation", "{0} {1} not allowed when the mount is aligned", accessorSet?"set":"Get", message);
            throw new PropertyNotImplementedException(message, accessorSet);
       }
        #endregion

        #region Guide rates
        /// <summary>
        /// Needs high-precision firmware on an equatorial mount. The rate is arc seconds per second
        /// and is checked against the secondary axis range after dividing by 3600. It is scaled by
        /// 1024 and flipped for eqS.
        /// </summary>
        internal static void DeclinationRate(double newVal)
        {
            if ((starSense || version >= (HcVersion)0x106) && AlignmentMode != AlignmentModes.algAltAz)
            {
                if (RateIsInRange(newVal / 3600, axisRates[1]))
                {
                    declinationRate = newVal;
                    int tr = (int)(declinationRate * 1024);
                    if (trackMode == E_TRACK_MODE.eqS) tr = -tr;
                    MCRate(DeviceId.alt, tr);
                    Log.LogMessageFormat("DeclinationRate", "Set {0}", declinationRate);
                }
                else
                    throw new InvalidValueException("DeclinationRate", newVal.ToString(), "0 to 4");
            }
            else
            {
                throw new NotImplementedException("DeclinationRate");
            }
        }
        /// <summary>
        /// Seconds of time per second times 15 gives arc seconds per second, reduced by sidRate: an
        /// input of 1 gives about 14.959, or 15318 motor units. The sidereal base is added (30719
        /// in total) and the sign flipped for eqS. A zero input restores the plain tracking rate
        /// instead.
        /// </summary>
        internal static void RightAscensionRate(double newVal)
        {
            double rate = newVal * sidRate * 15; // trackingSpeed is in heavenly bodies per SD
            // take sideral rate of 1.0027379 into account, and then there is SD = 23:56:04.0 / 24:00:00
            if ((starSense || version >= (HcVersion)0x106) && AlignmentMode != AlignmentModes.algAltAz)
            {
                if (RateIsInRange(rate / 3600, axisRates[0]))
                {
                    rightAscensionRate = newVal;
                    Log.LogMessageFormat("RightAscensionRate", "Set {0}", newVal);
                    int sideral = (int)((rate * 1024.0 + SIDEREAL_MC_RATE));
                    // base value of mount is inverted
                    if (trackMode == E_TRACK_MODE.eqS)
                    {
                        sideral = -sideral;
                    }

                    if (rightAscensionRate != 0.0)
                    {
                        MCRate(DeviceId.azm, sideral);
                    }
                    else
                    {
                        SetTrackingRate();
                    }
                }
                else
                    throw new InvalidValueException("RightAscensionRate", newVal.ToString(), "0 to 4");
            }
            else
            {
                throw new NotImplementedException("RightAscensionRate");
            }
        }

        #endregion

        #region Pier side, Destination side of pier and pier flipping

        /// <summary>
        /// If the mount has the capability, returns true
        /// </summary>
        public static bool CanSetPierSide
        {
            // Only non-starSense mounts with mount sidereal time and one of the five listed models
            // qualify, and then only if the mount is a German mount.
            get
            {
                if (CanGetHCTime && !starSense && (scopeModel == ScopeModel.cge2 || scopeModel == ScopeModel.eq6 || scopeModel == ScopeModel.avx || scopeModel == ScopeModel.cgx || scopeModel == ScopeModel.cgxl))
                {
                    Log.LogMessageFormat("CanSetPierSide", "{0}", isGem);
                    return isGem;
                }
                else
                {
                    Log.LogMessageFormat("CanSetPierSide", "is false");
                    return false;
                }
            }
        }
        /// <summary>
        /// nextDsopTime, lastDsop and dsop cache the last destination-pier answer for 2 s.
        /// </summary>
        private static DateTime nextDsopTime = DateTime.MinValue;

        /// <summary>
        /// Re-read at most every 10 s. SlewAsync resets it, so the first read after a slew asks
        /// again.
        /// </summary>
        private static ThrottledValue<PierSide> PointingState = new ThrottledValue<PierSide>("PointingState", TimeSpan.FromSeconds(10), sideofpier);

        /// <summary>
        /// German mounts only. With CanGetHCTime the mount is asked, unless the cache is under 2 s
        /// old and RA is within 0.0003 h; declination is not compared. Otherwise the side comes
        /// from the hour angle: LST 10 h with RA 12 h gives -2 h and pierWest.
        /// </summary>
        public static PierSide DestinationSideOfPier(double rightAscension, double declination)
        {
            if (AlignmentMode != AlignmentModes.algGermanPolar)
            {
                throw new MethodNotImplementedException("DestinationSideOfPier");
            }
            if (CanGetHCTime)
            {
                if (DateTime.Now < nextDsopTime && Math.Abs(rightAscension - lastDsop) < 0.0003)
                {

                    return dsop;

                }
                byte[] rb = ScopeCommand(NexStarCommand.getDestPierSide, DegToHexB(rightAscension * 15.0, true), NexStarCommand.nsComma, DegToHexB(declination, true));
                nextDsopTime = DateTime.Now + longUpdateInterval;
                lastDsop = rightAscension;

                //  180 degrees of the target is pointing east of the axis
                switch ((NexStarCommand)(rb[0]))
                {
                    case NexStarCommand.NS_W:
                        dsop = PierSide.pierEast;
                        break;
                    case NexStarCommand.NS_E:
                        dsop = PierSide.pierWest;
                        break;
                    default:
                        dsop = PierSide.pierUnknown;
                        break;
                }
                Log.LogMessageFormat("DestinationSideOfPier", "from hw, Ra {0}, Dec {1} = {2}", rightAscension, declination, dsop);
            }
            else
            {
                double ha = astroUtils.ConditionHA(SiderealTime - rightAscension);
                dsop = ha < 0 ? PierSide.pierWest : PierSide.pierEast;

                Log.LogMessageFormat("DestinationSideOfPier", "from ha, Ra {0}, Dec {1} = {2}", rightAscension, declination, dsop);
            }


            return dsop;
        }

        static double lastDsop;
        static PierSide dsop;
        public static PierSide SideOfPier()
        {
            if (!isGem)
            {
                throw new PropertyNotImplementedException("SideOfPier", false);
            }
            return PointingState.Value;
        }

        /// <summary>
        /// While guiding, the cached value is returned without a command. In the southern
        /// hemisphere, firmware up to 0x518 without starSense has its reply mapping swapped.
        /// Without mount sidereal time, the side comes from the hour angle of the current raw RA.
        /// </summary>
        private static PierSide sideofpier()
        {
            PierSide result;
            if (CanGetHCTime)
            {
                if (DorrovanPulseGuide.IsGuiding)
                {
                    Log.LogMessageFormat("sideofpier", "guiding {0}", PointingState.current);
                    return PointingState.current;
                }
                byte[] rb = ScopeCommand(NexStarCommand.getPierSide);
                bool reverse = false;
                if (siteLatitude < 0)
                {
                    if (version <= (HcVersion)0x518 && !starSense)
                    {
                        reverse = true;
                    }
                }
                switch ((NexStarCommand)(rb[0]))
                {
                    case NexStarCommand.NS_W:
                        result = reverse ? PierSide.pierWest : PierSide.pierEast;
                        break;
                    case NexStarCommand.NS_E:
                        result = reverse ? PierSide.pierEast : PierSide.pierWest;
                        break;
                    default:
                        result = PierSide.pierUnknown;
                        break;
                }
                Log.LogMessageFormat("SideOfPier", "From hardware, returns {0}, reversed {1}", result, reverse);


            }
            else
            {
                RaDec.Update();
                double ha = astroUtils.ConditionHA(SiderealTime - rightAscension);
                result = ha < 0 ? PierSide.pierWest : PierSide.pierEast;
                Log.LogMessageFormat("SideOfPier", "From hour angle, returns {0}", result);
            }


            return result;
        }

        /// <summary>
        /// Returns at once if the mount is already on that side. Otherwise the meridian preference
        /// is set toward the requested side (not on starSense), and the mount is asked which side a
        /// goto to the current position would use. A match re-slews there; otherwise the old
        /// preference is restored and the call throws.
        /// </summary>
        public static void SetSideOfPier(PierSide side)
        {
            if (!CanSetPierSide) throw new PropertyNotImplementedException("SideOfPier", true);

            Log.LogMessageFormat("SetSideOfPier", "set to {0}", side);
            PierSide expected = SideOfPier();

            if (side == expected) return;

            E_MERIDIAN_MODE oldMode = E_MERIDIAN_MODE.useMeridian;
            if (!starSense)
            {
                oldMode = MeridianMode;
                switch (side)
                {
                    case PierSide.pierWest:
                        MeridianMode = E_MERIDIAN_MODE.favourEast;
                        break;
                    case PierSide.pierEast:
                        MeridianMode = E_MERIDIAN_MODE.favourWest;
                        break;
                    default:
                        return; // cannot set it
                }
            }
            RaDec.Update();
            PierSide switched = DestinationSideOfPier(rightAscension, declination);
            if (switched == side)
            {
                Log.LogMessageFormat("SetSideOfPier", "Slew to {0}",side);
                // The current position becomes the target, so the flip slew does not leave an
                // older target in place.
                targetRightAscension = rightAscension;
                targetDeclination = declination;
                SlewAsync(rightAscension, declination);
            }
            else
            {
                if (!starSense)
                {
                    MeridianMode = oldMode;
                }
                throw new InvalidValueException(String.Format("Setting the side of pier to {0} cannot be done because the current position cannot be reached with the mount on that side of the pier", side == PierSide.pierEast?"East":"West"));
            }
        }

        /// <summary>
        /// Read and written as a mount configuration item. Both accessors throw when
        /// CanMeridianMode is false.
        /// </summary>
        private static E_MERIDIAN_MODE MeridianMode
        {
            // ignord on GEM
            get
            {
                if (CanMeridianMode)
                {
                    E_MERIDIAN_MODE value = (E_MERIDIAN_MODE)GetConfigItem(ConfigItem.meridianMode);
                    Log.LogMessageFormat("MeridianMode", "get {0}", value);
                    return value;
                }
                else
                {
                    throw new PropertyNotImplementedException("MeridianMode", false);
                }
            }

            set
            {
                if (CanMeridianMode)
                {
                    Log.LogMessageFormat("MeridianMode", "set {0}", value);
                    SetConfigItem(ConfigItem.meridianMode, (int)value);
                }
                else
                {
                    throw new PropertyNotImplementedException("MeridianMode", true);
                }
            }
        }

        private static void SetConfigItem(ConfigItem item, int mode)
        {
            // Sends a four-digit hex item number, a comma and an eight-digit hex value.
            ScopeCommand(NexStarCommand.setConfigItem,
                        HexB((int)item, 4), NexStarCommand.nsComma, HexB(mode, 8));
        }

        /// <summary>
        /// Builds a five-byte request with the four-digit item, then parses the first eight
        /// characters of the reply as an integer.
        /// </summary>
        private static int GetConfigItem(ConfigItem item)
        {
            byte[] cmd = new byte[5];
            cmd[0] = (byte)NexStarCommand.getConfigItem;
            HexB((int)item, 4).CopyTo(cmd, 1);
            byte[] hbValue = ScopeCommand(cmd);
            string sValue = System.Text.Encoding.UTF8.GetString(hbValue);
            return (int.Parse(sValue.Substring(0, 8)));
        }

        #endregion

        #region tart stuff (PEC)
        /// <summary>
        /// The state of play with periodic error correction
        /// </summary>
        public enum PECState { None, notAvailable, available, seeking, indexed, active, recording }

        /// <summary>
        /// First use sets available or notAvailable from CanPec. Each read then moves available or
        /// seeking to indexed once the index is found, and recording to indexed whenever PecRecord
        /// reads false. Other states are returned as they are.
        /// </summary>
        public static PECState PecState
        {
            get
            {
                if (pecState == PECState.None)
                {
                    pecState = CanPec ? PECState.available : PECState.notAvailable;
                }

                switch (pecState)
                {
                    // hand control only determines availability just after switching back on
                    case PECState.available:
                        if (PecAtIndex()) pecState = PECState.indexed;
                        break;
                    case PECState.seeking:
                        if (PecAtIndex())
                        {
                            pecState = PECState.indexed;
                        }
                        break;
                    case PECState.recording:
                        if (!PecRecord)
                        {
                            pecState = PECState.indexed;
                        }
                        break;
                }
                return pecState;
            }
        }
        private static PECState pecState = PECState.None;

        /// <summary>
        /// Starts the index search on the azimuth motor and marks the state as seeking. PecState
        /// moves on once the index is reached.
        /// </summary>
        public static void PecSeekIndex()
        {
            AuxCommand(DeviceId.azm, MessageId.MC_SEEK_INDEX, 0);
            pecState = PECState.seeking;
        }

        /// <summary>
        /// The getter is true when the record-done reply byte is 255. Starting a recording marks
        /// the state as recording; stopping leaves the state for PecState to update.
        /// </summary>
        public static bool PecRecord
        {
            get
            {
                CheckPec("get PecRecord");
                byte[] rb = AuxCommand(DeviceId.azm, MessageId.MC_PEC_RECORD_DONE, 1);
                return rb[0] == 255;
            }

            set
            {
                CheckPec("set PecRecord");
                MessageId cmd = value ? MessageId.MC_PEC_RECORD_START : MessageId.MC_PEC_RECORD_STOP;
                AuxCommand(DeviceId.azm, cmd, 0);
                if (value)
                {
                    pecState = PECState.recording;
                }
            }
        }
        /// <summary>
        /// Errors are logged, not rethrown. Turning playback on marks the state active, and turning
        /// it off leaves the state unchanged.
        /// </summary>
        public static void PecPlayback(bool value)
        {
            CheckPec("set PecPlayback");

            try
            {
                Log.LogMessageFormat("PecPlayback", "Set {0}", value);
                byte newval = (byte)(value ? 1 : 0);
                AuxCommand(DeviceId.azm, MessageId.MC_PEC_PLAYBACK, 0, newval);
                pecState = value ? PECState.active : pecState;
            }
            catch(Exception ex)
            {
                Log.LogIssueFormat("PecPlayback", "Exception {0}", ex);
            }
        }

        /// <summary>
        /// Item 0x3F gives the number of points, and point i is at 0x40 + i. Writing needs exactly
        /// that many values, and each is truncated to one byte.
        /// </summary>
        public static int[] PecData
        {
            get
            {
                CheckPec("get PecData");
                byte[] rb = AuxCommand(DeviceId.azm, MessageId.MC_PEC_READ_DATA, 1, 0x3f);
                int len = rb[0];
                int[] peripe = new int[len];
                for (int i = 0; i < len; i++)
                {
                    rb = AuxCommand(DeviceId.azm, MessageId.MC_PEC_READ_DATA, 1, (byte)(0x40 + i));
                    peripe[i] = rb[0];
                }
                return peripe;
            }

            set
            {
                CheckPec("set PecData");
                byte[] rb = AuxCommand(DeviceId.azm, MessageId.MC_PEC_READ_DATA, 1, 0x3f);
                int len = rb[0];
                if (len != value.Length)
                {
                    throw new InvalidOperationException("set PecData, incorrect number of PEC data points");
                }
                for (int i = 0; i < len; i++)
                {
                    rb = AuxCommand(DeviceId.azm, MessageId.MC_PEC_WRITE_DATA, 0, (byte)(0x40 + i),(byte)value[i]);
                }
            }
        }

        #endregion

        #region PEC support methods
        /// <summary>
        /// PEC needs nexStarGps, an equatorial alignment, a model with PEC, and neither minimal
        /// mode nor isSynta.
        /// </summary>
        private static bool CanPec
        {
            get
            {
                if (scopeProtocol != ScopeProtocol.nexStarGps) return false;
                if (AlignmentMode == AlignmentModes.algAltAz) return false;
                if (minimalMode || isSynta) return false;
                return hasPEC ;
            }
        }

        private static void CheckPec(string message)
        {
            CheckConnected(message);
            if (!CanPec)
            {
                throw new ActionNotImplementedException(message);
            }
        }

        /// <summary>
        /// Reply byte 255 means the motor is at the index.
        /// </summary>
        private static bool PecAtIndex()
        {
            byte[] rb = AuxCommand(DeviceId.azm, MessageId.MC_AT_INDEX, 1);
            return rb[0] == 255;
        }

        /// <summary>
        /// Runs on a thread pool thread. If not at the index it starts a search and polls every 100
        /// ms, with no time limit, before setting playback to the queued value.
        /// </summary>
        private static void PecPlaybackTask(object value)
        {
            CheckPec("PecPlaybackTask");

            if (!PecAtIndex())
            {
                PecSeekIndex();
                do
                {
                    System.Threading.Thread.Sleep(100);
                }
                while (!PecAtIndex());
            }
            PecPlayback((bool)value);
        }
        #endregion

        #region configuration
        /// <summary>
        /// Each key is parsed on its own, and a missing or unreadable value falls back to its
        /// default, so one bad entry does not affect the rest. Numbers use the invariant culture.
        /// SaveProfile writes no value for slewIfNotAligned, allowAllSlews, findHomeBackdoor,
        /// setTimeWhenAligned or useDriverSync.
        /// </summary>
        private static void ReadProfile()
        {
            using (Profile p = new Profile { DeviceType = "Telescope" })
            {
                try
                {
                    traceEnabled = bool.Parse(p.GetValue(driverID, "TraceEnabled", string.Empty, bool.FalseString));
                }
                catch
                {
                    traceEnabled = false;
                }
                try
                {
                    hasGps = bool.Parse(p.GetValue(driverID, "HasGPS", string.Empty, bool.FalseString));
                }
                catch
                {
                    hasGps = false;
                }

                try
                {
                    siteLatitude = double.Parse(p.GetValue(driverID, "SiteLatitude", string.Empty, "0"), CultureInfo.InvariantCulture);
                }
                catch
                {
                    siteLatitude = 0;
                }
                try
                {
                    siteLongitude = double.Parse(p.GetValue(driverID, "SiteLongitude", string.Empty, "0"), CultureInfo.InvariantCulture);
                }
                catch
                {
                    siteLongitude = 0;
                }
                try
                {
                    siteElevation = double.Parse(p.GetValue(driverID, "SiteElevation", string.Empty, "0"), CultureInfo.InvariantCulture);
                }
                catch
                {
                    siteElevation = 0;
                }
                try
                {
                    atPark = bool.Parse(p.GetValue(driverID, "AtPark", string.Empty, bool.FalseString));
                }
                catch
                {
                    atPark = false;
                }

                try
                {
                    tracking = bool.Parse(p.GetValue(driverID, "Tracking", string.Empty, bool.TrueString));
                }
                catch
                {
                    tracking = true;
                }

                try
                {
                    // A missing key gives eqN, while an unreadable value falls back to altAz.
                    trackMode = (E_TRACK_MODE)Enum.Parse(typeof(E_TRACK_MODE), p.GetValue(driverID, "TrackMode", string.Empty, E_TRACK_MODE.eqN.ToString()));
                }
                catch { trackMode = E_TRACK_MODE.altAz; }

                try
                {
                    trackRate = (DriveRates)Enum.Parse(typeof(DriveRates), p.GetValue(driverID, "TrackRate", string.Empty, DriveRates.driveSidereal.ToString()));
                }
                catch
                {
                    trackRate = DriveRates.driveSidereal;
                }

                try
                {
                    commPort = p.GetValue(driverID, "CommPort", string.Empty, string.Empty);
                }
                catch
                {
                    commPort = string.Empty;
                }

                try
                {
                    showHc = bool.Parse(p.GetValue(driverID, "ShowHc", string.Empty, bool.TrueString));
                }
                catch
                {
                    showHc = true;
                }
                try
                {
                    enablePEC = bool.Parse(p.GetValue(driverID, "EnablePEC", string.Empty, bool.FalseString));
                }
                catch
                {
                    enablePEC = false;
                }

                try
                {
                    parkAzimuth = double.Parse(p.GetValue(driverID, "ParkAzimuth", string.Empty, "0"), CultureInfo.InvariantCulture);
                }
                catch
                {
                    parkAzimuth = 0;
                }
                try
                {
                    parkAltitude = double.Parse(p.GetValue(driverID, "ParkAltitude", string.Empty, "0"), CultureInfo.InvariantCulture);
                }
                catch
                {
                    parkAltitude = 0;
                }

                try
                {
                    hcRate = int.Parse(p.GetValue(driverID, "HcRate", string.Empty, "5"), CultureInfo.InvariantCulture);
                }
                catch
                {
                    hcRate = 5;
                }
                try
                {
                    hcOnTop = bool.Parse(p.GetValue(driverID, "HcOnTop", string.Empty, bool.TrueString));
                }
                catch
                {
                    hcOnTop = true;
                }

                try
                {
                    advancedMode = bool.Parse(p.GetValue(driverID, "AdvancedMode", string.Empty, bool.FalseString));
                }
                catch
                {
                    advancedMode = false;
                }
                try
                {
                    apertureDiameter = decimal.Parse(p.GetValue(driverID, "ApertureDiameter", string.Empty, "150"), CultureInfo.InvariantCulture);
                }
                catch
                {
                    apertureDiameter = 150;
                }
                try
                {
                    focalLength = decimal.Parse(p.GetValue(driverID, "FocalLength", string.Empty, "1350"), CultureInfo.InvariantCulture);
                }
                catch
                {
                    focalLength = 750;
                }
                try
                {
                    obstructionDiameter = decimal.Parse(p.GetValue(driverID, "ObstructionDiameter", string.Empty, "75"), CultureInfo.InvariantCulture);
                }
                catch
                {
                    obstructionDiameter = 0;
                }

                try
                {
                    slewIfNotAligned = bool.Parse(p.GetValue(driverID, "SlewIfNotAligned", string.Empty, bool.FalseString));
                }
                catch
                {
                    slewIfNotAligned = false;
                }

                try
                {
                    showAllPorts = bool.Parse(p.GetValue(driverID, "ShowAllPorts", string.Empty, bool.FalseString));
                }
                catch
                {
                    showAllPorts = false;
                }
                try
                {
                    allowAllSlews = bool.Parse(p.GetValue(driverID, "AllowAllSlews", string.Empty, bool.FalseString));
                }
                catch
                {
                    allowAllSlews = false;
                }
                try
                {
                    usePcTime = bool.Parse(p.GetValue(driverID, "UsePCTime", string.Empty, bool.FalseString));
                }
                catch
                {
                    usePcTime = false;
                }

                try
                {
                    minimalMode = bool.Parse(p.GetValue(driverID, "MinimalMode", string.Empty, bool.FalseString));
                }
                catch
                {
                    minimalMode = false;
                }

                try
                {
                    slewSettleTime = TimeSpan.FromSeconds(double.Parse(p.GetValue(driverID, "SlewSettleTime", string.Empty, "0")));
                }
                catch
                {
                    slewSettleTime = TimeSpan.Zero;
                }

                try
                {
                    findHomeBackdoor = bool.Parse(p.GetValue(driverID, "FindHomeBackdoor", string.Empty, bool.FalseString));
                }
                catch
                {
                    findHomeBackdoor = false;
                }

                try
                {
                    setTimeWhenAligned = bool.Parse(p.GetValue(driverID, "SetTimeWhenAligned", string.Empty, bool.FalseString));
                }
                catch
                {
                    setTimeWhenAligned = false;
                }

                try
                {
                    useDriverSync = bool.Parse(p.GetValue(driverID, "UseDriverSync", string.Empty, bool.FalseString));
                }
                catch
                {
                    useDriverSync = false;
                }



                try
                {
                    // The queue is reset to the single stored average, and only a positive value
                    // is kept.
                    double guideoffset = double.Parse(p.GetValue(driverID, "SlewOffsetRa", string.Empty, "0"), CultureInfo.InvariantCulture);
                    Offsets.Clear();
                    if (guideoffset > 0) Offsets.Enqueue(guideoffset);
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Writes every persisted setting with the invariant culture. The settle time is rounded to
        /// whole seconds, and the offset queue is reduced to its average, or 0 when empty.
        /// </summary>
        private static void SaveProfile()
        {
            using (Profile p = new Profile { DeviceType = "Telescope" })
            {
                p.WriteValue(driverID, "TraceEnabled", traceEnabled.ToString(CultureInfo.InvariantCulture));
                p.WriteValue(driverID, "HasGPS", hasGps.ToString(CultureInfo.InvariantCulture));
                p.WriteValue(driverID, "SiteLatitude", siteLatitude.ToString(CultureInfo.InvariantCulture));
                p.WriteValue(driverID, "SiteLongitude", siteLongitude.ToString(CultureInfo.InvariantCulture));
                p.WriteValue(driverID, "SiteElevation", siteElevation.ToString(CultureInfo.InvariantCulture));
                p.WriteValue(driverID, "AtPark", atPark.ToString(CultureInfo.InvariantCulture));
                p.WriteValue(driverID, "Tracking", tracking.ToString(CultureInfo.InvariantCulture));
                p.WriteValue(driverID, "TrackMode", trackMode.ToString());
                p.WriteValue(driverID, "TrackRate", trackRate.ToString());
                p.WriteValue(driverID, "CommPort", commPort);
                p.WriteValue(driverID, "ShowHc", showHc.ToString(CultureInfo.InvariantCulture));
                p.WriteValue(driverID, "EnablePEC", enablePEC.ToString(CultureInfo.InvariantCulture));

                p.WriteValue(driverID, "ParkAzimuth", parkAzimuth.ToString(CultureInfo.InvariantCulture));
                p.WriteValue(driverID, "ParkAltitude", parkAltitude.ToString(CultureInfo.InvariantCulture));
                p.WriteValue(driverID, "HcRate", hcRate.ToString(CultureInfo.InvariantCulture));
                p.WriteValue(driverID, "HcOnTop", hcOnTop.ToString(CultureInfo.InvariantCulture));
                p.WriteValue(driverID, "AdvancedMode", advancedMode.ToString(CultureInfo.InvariantCulture));
                p.WriteValue(driverID, "ApertureDiameter", apertureDiameter.ToString(CultureInfo.InvariantCulture));
                p.WriteValue(driverID, "FocalLength", focalLength.ToString(CultureInfo.InvariantCulture));
                p.WriteValue(driverID, "ObstructionDiameter", obstructionDiameter.ToString(CultureInfo.InvariantCulture));
                p.WriteValue(driverID, "ShowAllPorts", showAllPorts.ToString(CultureInfo.InvariantCulture));
                p.WriteValue(driverID, "UsePCTime", usePcTime.ToString(CultureInfo.InvariantCulture));
                p.WriteValue(driverID, "MinimalMode", minimalMode.ToString(CultureInfo.InvariantCulture));
                p.WriteValue(driverID, "SlewSettleTime", slewSettleTime.TotalSeconds.ToString("F0",CultureInfo.InvariantCulture));

                if (Offsets != null)
                {
                    double av = Offsets.Count > 0 ? Offsets.Average() : 0;
                    p.WriteValue(driverID, "SlewOffsetRa", av.ToString(CultureInfo.InvariantCulture));
                }
            }
        }
        #endregion
    }
}
