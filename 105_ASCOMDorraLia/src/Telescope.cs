/*
 * Implements an ASCOM ITelescopeV3 driver for a telescope controller on a serial port. Each
 * property and method becomes short colon-prefixed, '#'-terminated text commands, and some replies
 * are parsed back. Settings live in static fields: ReadProfile loads them from the ASCOM Profile
 * store in the constructor, and WriteProfile saves them after the setup dialog. Connected opens
 * the port and can run optional start-up commands, and every controller command needs it set
 * first, since CommandString and CommandBlind both call CheckConnected. Position, sidereal time
 * and site replies are decoded by hand-written scanners into fractional hours or degrees, while
 * park state, declination and longitude are cached in fields that later calls read or reset.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections;
using System.Text;
using System.Threading;

using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Astrometry.AstroUtils;



namespace ASCOM.DorraLia
{
    //
    // Your driver's DeviceID is ASCOM.DorraLia.Telescope
    //
    // The Guid attribute sets the CLSID for ASCOM.DorraLia.Telescope
    // The ClassInterface/None addribute prevents an empty interface called
    // _Telescope from being created and used as the [default] interface
    //
    [Guid("82e782d2-2fc6-437b-b79f-cd6f1895eb3b")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Telescope : ITelescopeV3
    {
        /// <summary>
        /// Identifier under which the driver registers in the ASCOM Profile; it also keys every
        /// profile value read or written below.
        /// </summary>
        internal static string driverID = "ASCOM.DorraLia.Telescope";
        /// <summary>
        /// Returned by Description and passed to Profile.Register when the driver is registered
        /// with COM.
        /// </summary>
        private static string driverDescription = "Ascom driver for Borealis telescope controllers. V.1.3 (www.borealis.example)";

        /// <summary>
        /// Key names in the Profile store. ReadProfile and WriteProfile must use the same strings,
        /// or a saved setting is not found on the next load and its default is used instead.
        /// </summary>
        internal static string comPortProfileName = "COM Port"; // Constants used for Profile persistence
        internal static string comBaudRateProfileName = "Baud rate";
        internal static string traceStateProfileName = "Trace Level";
        /// <summary>
        /// Defaults are strings because Profile.GetValue returns text; ReadProfile turns them into
        /// bools with Convert.ToBoolean.
        /// </summary>
        internal static string traceStateDefault = "false";

        /// <summary>
        /// Each auto flag enables one extra command that the Connected setter sends right after the
        /// port has been opened.
        /// </summary>
        internal static string autoSetTimeAfterConnectProfileName = "Auto set time after connect";
        internal static string autoSetTimeAfterConnectDefault = "false";
        internal static string autoUnparkAfterConnectProfileName = "Auto unpark after connect";
        internal static string autoUnparkAfterConnectDefault = "false";
        internal static string autoSyncToEncodersAfterConnectProfileName = "Auto sync to encoders after connect";
        internal static string autoSyncToEncodersAfterConnectDefault = "false";
        internal static string autoStartTrackAfterConnectProfileName = "Auto start tracking after connect";
        internal static string autoStartTrackAfterConnectDefault = "false";

        /// <summary>
        /// Suppress flags make the matching member log and return without contacting the
        /// controller: UTCDate setter, SiteLatitude/SiteLongitude setters, Unpark, Park and
        /// SetPark.
        /// </summary>
        internal static string supressSetTimeProfileName = "Supress set time";
        internal static string supressSetGeoPositionProfileName = "Supress geographic position";
        internal static string supressUnparkProfileName = "Supress unpark";
        internal static string supressParkProfileName = "Supress park";
        internal static string supressDefineParkProfileName = "Supress define park";

        /// <summary>
        /// Port name used when the profile holds no COM port value.
        /// </summary>
        internal static string comPortDefault = "COM14";
        /// <summary>
        /// These are static, so all Telescope instances share one configuration, and each new
        /// instance re-reads the profile and overwrites it for every other instance too.
        /// </summary>
        internal static string comPort; // Variables to hold the currrent device configuration
        /// <summary>
        /// False selects 9600 baud and true 115200; the profile stores it as the text "9600" or
        /// "115200".
        /// </summary>
        internal static bool optBaud115200;
        internal static bool traceState;
        internal static bool autoSetTimeAfterConnect;
        internal static bool autoUnparkAfterConnect;
        internal static bool autoSynchToEncoders;
        internal static bool autoStartTrack;

        internal static bool supressSetTime;
        internal static bool supressSetGeoPosition;
        internal static bool supressUnpark;
        internal static bool supressPark;
        internal static bool supressDefinePark;

        // internal variables

        private bool parkStateInternal;

        /// <summary>
        /// Site position in signed degrees as last decoded from a :GOP# reply; south latitude and
        /// west longitude are negative.
        /// </summary>
        private double receivedLatitude;
        private double receivedLongitude;
        /// <summary>
        /// Set by the first SiteLongitude read and never cleared in this class, so later reads
        /// reuse receivedLongitude without asking the controller.
        /// </summary>
        private bool longitudeIsKnown;

        /// <summary>
        /// Values given to the SiteLatitude/SiteLongitude setters. The :SOP command carries both
        /// together, so each setter keeps its half until the other one has arrived.
        /// </summary>
        private double newLatitude;
        private double newLongitude;
        /// <summary>
        /// Neither flag is reset after sending, so once both setters have run, every later change
        /// is transmitted at once together with the other stored value.
        /// </summary>
        private bool newLatitudeSet;    //true, when new latitude is set, but longitude is unknown
        private bool newLongitudeSet;   //true, when new longitude is set, but latitude is unknown

        /// <summary>
        /// Mount position decoded from the last :GSP# reply: RA in hours, declination in signed
        /// degrees.
        /// </summary>
        private double receivedRa;
        private double receivedDec;
        /// <summary>
        /// Declination cache flag: set by every :GSP# parse and cleared after each slew command, so
        /// Declination re-queries only after a slew has been started.
        /// </summary>
        private bool decIsKnown;

        /// <summary>
        /// Target used by SlewToTarget and SyncToTarget; written by the Target* setters and also by
        /// SlewToCoordinates(Async) and SyncToCoordinates.
        /// </summary>
        private double targetRa;
        private double targetDec;

        /// <summary>
        /// Last signed high-speed step count sent by MoveAxis, compared against the new count
        /// before the :SSV command is sent again.
        /// </summary>
        private int prevVelocity;

        /// <summary>
        /// Offset rates last written through RightAscensionRate and DeclinationRate; the getters
        /// return these stored values without querying the controller.
        /// </summary>
        private double currentRaOffsetGuideRate;
        private double currentDecOffsetGuideRate;

        /// <summary>
        /// Only stored and returned by TrackingRate; changing it sends nothing to the controller.
        /// </summary>
        private DriveRates selectedTrackRate;

        // Private variables

        private Serial objSerial;
        /// <summary>
        /// Backing flag for IsConnected. It is set before the port opens and reflects the driver's
        /// own bookkeeping, not a live check of the serial line.
        /// </summary>
        private bool connectedState;
        private Util utilities;
        private AstroUtils astroUtilities;
        /// <summary>
        /// Trace logger, enabled according to traceState from the profile; almost every member logs
        /// through it.
        /// </summary>
        private TraceLogger tl;

        /// <summary>
        /// Names reported by SupportedActions; they match ITelescopeV3 member names, and Action
        /// throws for every one of them.
        /// </summary>
        public ArrayList actionsArrayList;

        /// <summary>
        /// Initializes a new instance of the <see cref="Telescope"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public Telescope()
        {
            optBaud115200 = false; // init default to low speed
            // The profile must be read before the logger is created, because tl.Enabled takes the
            // traceState value loaded here.
            ReadProfile(); // Read device configuration from the ASCOM Profile store

            tl = new TraceLogger("", "DorraLia");
            tl.Enabled = traceState;
            tl.LogMessage("Telescope", "Starting initialisation");

            connectedState = false; // Initialise connected to false
            utilities = new ASCOM.Utilities.Util(); //Initialise util object

            astroUtilities = new AstroUtils();

            // A fresh instance counts as parked until AtPark or Unpark says otherwise, so the
            // motion methods throw ParkedException until then.
            parkStateInternal = true;
            receivedLatitude = 0.0;
            receivedLongitude = 0.0;
            longitudeIsKnown = false;
            newLatitude = 0.0;
            newLongitude = 0.0;
            newLatitudeSet = false;
            newLongitudeSet = false;
            receivedRa = 0.0;
            receivedDec = 0.0;
            decIsKnown = false;
            targetRa = 0.0;
            targetDec = 0.0;
            prevVelocity = 0;
            currentRaOffsetGuideRate = 0.0;
            currentDecOffsetGuideRate = 0.0;
            selectedTrackRate = DriveRates.driveSidereal; //default tracking mode

            tl.LogMessage("Telescope", "Completed initialisation");

            // create the list of supported actions
            actionsArrayList = new ArrayList();
            // SupportedActions hands out this same list instance, so a caller that modifies it
            // changes what later callers see.
            actionsArrayList.Add("CanMoveAxis");
            actionsArrayList.Add("MoveAxis");
            actionsArrayList.Add("RightAscension");
            actionsArrayList.Add("Declination");
            actionsArrayList.Add("Slewing");
            actionsArrayList.Add("AbortSlew");
            actionsArrayList.Add("SlewToTarget");
            actionsArrayList.Add("SlewToTargetAsync");
            actionsArrayList.Add("SlewToCoordinates");
            actionsArrayList.Add("SlewToCoordinatesAsync");
            actionsArrayList.Add("SyncToTarget");
            actionsArrayList.Add("SyncToCoordinates");
            actionsArrayList.Add("PulseGuide");
            actionsArrayList.Add("CanSetRightAscensionRate");
            actionsArrayList.Add("RightAscensionRate");
            actionsArrayList.Add("CanSetDeclinationRate");
            actionsArrayList.Add("DeclinationRate");
            actionsArrayList.Add("SupportedActions");
        }

        /// <summary>
        /// Reads an unsigned decimal value from ASCII text
        /// </summary>
        /// <param name="buffer">Buffer containing ASCI text</param>
        /// <param name="bufferLength">Size of the buffer containing text</param>
        /// <param name="startpos">Pointer / index to the start of the decimal value</param>
        /// <param name="result">reference to the result decimal value</param>
        /// <returns>Pointer / index to the last decimal character of the value</returns>
        private int getDecimalFromAsciiSafe(string buffer, int bufferLength, int startpos, ref int result)
        {
            // Accumulates consecutive ASCII digits from startpos and stops at the first non-digit
            // or at bufferLength. It returns the index of that stopping character, not of the last
            // digit. Example: "12:34" from index 0 gives result 12 and returns 2 (the ':'). If
            // startpos already points at a non-digit, result is 0 and startpos comes back
            // unchanged. No sign character is read.
            char tmpByte;
            int pa = 0;
            int pos = startpos;
            while (pos < bufferLength)
            {
                tmpByte = buffer[pos];
                if ((tmpByte >= '0') && (tmpByte <= '9'))
                {
                    // Shift the running value one decimal place and add the digit, e.g. 1 followed
                    // by '2' becomes 12.
                    pa = pa * 10 + ((int)(tmpByte) - (int)'0');
                    pos++;
                    continue;
                }
                break;
            }
            // result is written even when no digit was consumed, so callers see 0 for an empty
            // field.
            result = pa;
            return pos;
        }

        /// <summary>
        /// Process the answer to :GSP# request
        /// </summary>
        /// <param name="answer">ASCII answer from the telescope</param>
        private void processTelescopePositionResponse(string answer)
        {
            // Decodes a :GSP# reply laid out as hh:mm:ss.hh, a separator, then an optionally
            // signed dd:mm:ss.hh, into receivedRa (hours) and receivedDec (degrees). Between
            // fields, runs of ':', '.' or ' ' are stepped over, so the hundredths after the dot
            // are read as a fourth field.
            int ansLength = answer.Length;

            // Index 0 is never parsed; scanning starts at index 2, or at index 1 when the
            // character there is a space.
            int dmsPosition = 1;
            if (answer[1] != ' ') dmsPosition = 2;
            int raHour = 0;
            int raMinute= 0;
            int raSecond = 0;
            int raHunSec = 0;

            //read until the delimiter (space, :, /)
            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref raHour);
            // Step over the whole separator run so the next call starts on the next digit group.
            while ((answer[dmsPosition] == ':' || answer[dmsPosition] == '.' || answer[dmsPosition] == ' ') && dmsPosition < ansLength)
            {
                dmsPosition++;
            }
            
            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref raMinute);
            while ((answer[dmsPosition] == ':' || answer[dmsPosition] == '.' || answer[dmsPosition] == ' ') && dmsPosition < ansLength)
            {
                dmsPosition++;
            }

            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref raSecond);
            while ((answer[dmsPosition] == ':' || answer[dmsPosition] == '.' || answer[dmsPosition] == ' ') && dmsPosition < ansLength)
            {
                dmsPosition++;
            }

            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref raHunSec);
            
            // Fields are combined in hundredths of a second: 360000 per hour, 6000 per minute, 100
            // per second. Example: 12:30:15.50 gives 4320000 + 180000 + 1500 + 50 = 4501550, and
            // 4501550 / 360000.0 ≈ 12.5043 hours.
            int result = raHour * 360000 + raMinute * 6000 + raSecond * 100 + raHunSec;
            receivedRa = result / 360000.0;

            //jump to next separator character and step over the separator
            while ((answer[dmsPosition] == '/' || answer[dmsPosition] == ';' || answer[dmsPosition] == ' ') && dmsPosition < ansLength)
            {
                dmsPosition++;
            }

            //read the declination
            bool negDec = false;

            // A leading '-' makes the declination negative; a '+' is just skipped, and no sign at
            // all means positive.
            if (answer[dmsPosition] == '-')
            {
                negDec = true;
                dmsPosition++;
            }

            if (answer[dmsPosition] == '+')
            {
                dmsPosition++;
            }

            int decDeg = 0;
            int decMin = 0;
            int decSec = 0;
            int decHunSec = 0;

            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref decDeg);
            while ((answer[dmsPosition] == ':' || answer[dmsPosition] == '.' || answer[dmsPosition] == ' ') && dmsPosition < ansLength)
            {
                dmsPosition++;
            }

            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref decMin);
            while ((answer[dmsPosition] == ':' || answer[dmsPosition] == '.' || answer[dmsPosition] == ' ') && dmsPosition < ansLength)
            {
                dmsPosition++;
            }

            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref decSec);
            while ((answer[dmsPosition] == ':' || answer[dmsPosition] == '.' || answer[dmsPosition] == ' ') && dmsPosition < ansLength)
            {
                dmsPosition++;
            }

            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref decHunSec);

            // Same hundredths scale as RA, with the sign applied to the total. Example:
            // -45:30:00.00 gives 16200000 + 180000 = 16380000, negated, so receivedDec = -45.5
            // degrees.
            int decResult = decDeg * 360000 + decMin * 6000 + decSec * 100 + decHunSec;
            if (negDec)
            {
                decResult = -decResult;
            }
            receivedDec = decResult / 360000.0;
            // RightAscension calls this parser on every read, so this also refreshes the
            // declination that Declination will return from cache.
            decIsKnown = true;
        }

        /// <summary>
        /// Process the answer to :GTS#
        /// </summary>
        /// <param name="answer">ASCII answer from the telescope</param>
        /// <returns>local sidereal time</returns>
        private double processTimeResponse(string answer)
        {
            // Parses a :GTS# reply with the same start-index rule and hh:mm:ss.hh layout as the RA
            // half of the position reply, and returns fractional hours without touching any field.
            // Example: 06:45:00.00 gives 2160000 + 270000 = 2430000, and 2430000 / 360000.0 =
            // 6.75.
            int ansLength = answer.Length;

            int dmsPosition = 1;
            if (answer[1] != ' ') dmsPosition = 2;
            int raHour = 0;
            int raMinute = 0;
            int raSecond = 0;
            int raHunSec = 0;

            //read until the delimiter (space, :, /)
            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref raHour);
            while ((answer[dmsPosition] == ':' || answer[dmsPosition] == '.' || answer[dmsPosition] == ' ') && dmsPosition < ansLength)
            {
                dmsPosition++;
            }

            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref raMinute);
            while ((answer[dmsPosition] == ':' || answer[dmsPosition] == '.' || answer[dmsPosition] == ' ') && dmsPosition < ansLength)
            {
                dmsPosition++;
            }

            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref raSecond);
            while ((answer[dmsPosition] == ':' || answer[dmsPosition] == '.' || answer[dmsPosition] == ' ') && dmsPosition < ansLength)
            {
                dmsPosition++;
            }

            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref raHunSec);
            
            int result = raHour * 360000 + raMinute * 6000 + raSecond * 100 + raHunSec;
            return result / 360000.0;
        }

        /// <summary>
        /// Process the answer to :GOP# request
        /// </summary>
        /// <param name="answer">ASCII answer from the telescope</param>
        private void processGeographicPositionResponse(string answer)
        {
            // Decodes a :GOP# reply into receivedLatitude and receivedLongitude in signed degrees.
            // The latitude may carry an N/S letter and the longitude an E/W letter, with S and W
            // giving negative values.
            int ansLength = answer.Length;
            int dmsPosition;
            int latDeg, latMin, latSec, latHunSec;
            int lngDeg, lngMin, lngSec, lngHunSec;
            bool neg = false;

            // Start at index 2 unless index 1 is a space. An N or S at index 1 is therefore
            // skipped, and S also sets the sign.
            dmsPosition = 1;
            if (answer[1] != ' ') dmsPosition = 2;
            if (answer[1] == 'N' || answer[1] == 'n') dmsPosition = 2;
            if (answer[1] == 'S' || answer[1] == 's')
            {
                neg = true;
                dmsPosition = 2;
            }

            latDeg = 0;
            latMin = 0;
            latSec = 0;
            latHunSec = 0;

            //read until the delimiter (space, :, /)
            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref latDeg);
            while ((answer[dmsPosition] == ':' || answer[dmsPosition] == '.' || answer[dmsPosition] == ' ') && dmsPosition < ansLength)
            {
                dmsPosition++;
            }

            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref latMin);
            while ((answer[dmsPosition] == ':' || answer[dmsPosition] == '.' || answer[dmsPosition] == ' ') && dmsPosition < ansLength)
            {
                dmsPosition++;
            }

            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref latSec);
            while ((answer[dmsPosition] == ':' || answer[dmsPosition] == '.' || answer[dmsPosition] == ' ') && dmsPosition < ansLength)
            {
                dmsPosition++;
            }

            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref latHunSec);
            // Example: S33:52:00.00 gives 11880000 + 312000 = 12192000, negated, so
            // receivedLatitude ≈ -33.8667.
            int latResult = latDeg * 360000 + latMin * 6000 + latSec * 100 + latHunSec;
            if (neg)
            {
                latResult = -latResult;
            }
            receivedLatitude = latResult / 360000.0;

            //jump to next separator character and step over the separator
            while ((answer[dmsPosition] == '/' || answer[dmsPosition] == ';' || answer[dmsPosition] == ' ') && dmsPosition < ansLength)
            {
                dmsPosition++;
            }

            //read the longitude
            neg = false;

            // E is stepped over as positive, and W is stepped over and marks the longitude
            // negative. The letter must come directly after the separator run that follows the
            // latitude.
            if (answer[dmsPosition] == 'E' || answer[dmsPosition] == 'e') dmsPosition++;
            if (answer[dmsPosition] == 'W' || answer[dmsPosition] == 'w')
            {
                neg = true;
                dmsPosition++;
            }

            lngDeg = 0;
            lngMin = 0;
            lngSec = 0;
            lngHunSec = 0;

            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref lngDeg);
            while ((answer[dmsPosition] == ':' || answer[dmsPosition] == '.' || answer[dmsPosition] == ' ') && dmsPosition < ansLength)
            {
                dmsPosition++;
            }

            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref lngMin);
            while ((answer[dmsPosition] == ':' || answer[dmsPosition] == '.' || answer[dmsPosition] == ' ') && dmsPosition < ansLength)
            {
                dmsPosition++;
            }

            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref lngSec);
            while ((answer[dmsPosition] == ':' || answer[dmsPosition] == '.' || answer[dmsPosition] == ' ') && dmsPosition < ansLength)
            {
                dmsPosition++;
            }

            dmsPosition = getDecimalFromAsciiSafe(answer, ansLength, dmsPosition, ref lngHunSec);

            // Example: W019:15:00.00 reads 019 as 19, giving 6840000 + 90000 = 6930000, negated,
            // so receivedLongitude = -19.25.
            int lngResult = lngDeg * 360000 + lngMin * 6000 + lngSec * 100 + lngHunSec;
            if (neg)
            {
                lngResult = -lngResult;
            }
            // longitudeIsKnown is not touched here; only the SiteLongitude getter sets it. A
            // SiteLatitude read therefore refreshes receivedLongitude without marking it cached.
            receivedLongitude = lngResult / 360000.0;
        }

        /// <summary>
        /// Constructs a command string for setting RA and DEC
        /// </summary>
        /// <param name="prefix">command begin string</param>
        /// <param name="raHours">RA in hours</param>
        /// <param name="decDegs">DEC in degrees</param>
        /// <returns></returns>
        private string constructRaDecPositionString(string prefix, double raHours, double decDegs)
        {
            // Converts to whole seconds of time and of arc with Convert.ToInt32, which rounds to
            // the nearest integer with halves going to the even neighbour. Any fraction of a
            // second is lost, and the ".00" hundredths written below are always fixed.
            int raSecs = System.Convert.ToInt32(raHours * 3600.0);
            int decSecs = System.Convert.ToInt32(decDegs * 3600.0);
            int part;

            System.Text.StringBuilder sb = new StringBuilder();
            if (prefix != null)
            {
                sb.Append(prefix);
            }

            // RA is split by integer division: hours = s/3600, minutes = (s%3600)/60, seconds =
            // s%60, each padded to at least two digits. Example: 5.5 h gives 19800 s and the text
            // "05:30:00.00/". Only the declination gets a sign character.
            part = raSecs;
            sb.Append((part / 3600).ToString("00"));
            part %= 3600;
            sb.Append(':');
            sb.Append((part / 60).ToString("00"));
            part %= 60;
            sb.Append(':');
            sb.Append(part.ToString("00"));
            sb.Append(".00/");

            part = decSecs;
            // A negative declination is written as '-' followed by its magnitude, and positive
            // values get no '+'. Example: -12.25° gives -44100 and "-12:15:00.00"; with prefix
            // ":SST " and RA 5.5 the command is ":SST 05:30:00.00/-12:15:00.00#" followed by a
            // newline.
            if (part < 0)
            {
                part = -part;
                sb.Append("-");
            }
            sb.Append((part / 3600).ToString("00"));
            part %= 3600;
            sb.Append(':');
            sb.Append((part / 60).ToString("00"));
            part %= 60;
            sb.Append(':');
            sb.Append(part.ToString("00"));
            sb.Append(".00#\n");
            return sb.ToString();
        }

        /// <summary>
        /// Constructs the telescope command for the set datetime function
        /// </summary>
        /// <param name="prefix">prefix (probably it is ':S')</param>
        /// <param name="currentUtcDateTime">UTC time. This method uses the UTC part only.</param>
        /// <returns>command string</returns>
        private string constructSetDatetimeString(string prefix, DateTime currentUtcDateTime)
        {
            // Builds prefix + year.month.day:hour.minute.second + '#' and a newline, with each
            // field zero-padded (year to four digits). No time-zone conversion happens here, so
            // the caller must pass UTC, as Connected does with DateTime.UtcNow.
            System.Text.StringBuilder sb = new StringBuilder();
            if (prefix != null)
            {
                sb.Append(prefix);
            }
            sb.Append(currentUtcDateTime.Year.ToString("0000"));
            sb.Append('.');
            sb.Append(currentUtcDateTime.Month.ToString("00"));
            sb.Append('.');
            sb.Append(currentUtcDateTime.Day.ToString("00"));
            sb.Append(':');
            sb.Append(currentUtcDateTime.Hour.ToString("00"));
            sb.Append('.');
            sb.Append(currentUtcDateTime.Minute.ToString("00"));
            sb.Append('.');
            sb.Append(currentUtcDateTime.Second.ToString("00"));
            sb.Append("#\n");
            return sb.ToString();
        }

        /// <summary>
        /// Constructs a command string for setting latitude and longitude
        /// </summary>
        /// <param name="prefix">command begin string</param>
        /// <param name="latitude">latitude in degrees</param>
        /// <param name="longitude">longitude in degrees</param>
        /// <returns></returns>
        private string constructGeographicPositionString(string prefix, double latitude, double longitude)
        {
            // Both angles are converted to whole arcseconds (degrees × 3600, rounded by
            // Convert.ToInt32) before being split into degrees and minutes.
            int latHunsecs = System.Convert.ToInt32(latitude * 3600.0);
            int lngHunsecs = System.Convert.ToInt32(longitude * 3600.0);
            int part;

            System.Text.StringBuilder sb = new StringBuilder();
            if (prefix != null)
            {
                sb.Append(prefix);
            }

            // Latitude becomes N or S plus dd:mm. The leftover seconds are dropped, so minutes are
            // truncated rather than rounded. A latitude of exactly zero is written as N, and a
            // longitude of zero as E.
            part = latHunsecs;
            if (part < 0)
            {
                part = -part;
                sb.Append("S");
            }
            else
            {
                sb.Append("N");
            }

            sb.Append((part / 3600).ToString("00"));
            part %= 3600;
            sb.Append(':');
            sb.Append((part / 60).ToString("00"));
            sb.Append(';');

            // Longitude uses W for negative and E otherwise, again with only degrees and minutes.
            // Example: latitude 47.5 and longitude -19.25 with prefix ":SOP " give ":SOP
            // N47:30;W19:15#" plus a newline; 120° east prints as E120, since "00" only sets a
            // minimum width.
            part = lngHunsecs;
            if (part < 0)
            {
                part = -part;
                sb.Append("W");
            }
            else
            {
                sb.Append("E");
            }

            sb.Append((part / 3600).ToString("00"));
            part %= 3600;
            sb.Append(':');
            sb.Append((part / 60).ToString("00"));
            sb.Append("#\n");
            return sb.ToString();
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
            // The dialog is refused while connected, so port and speed cannot be changed under an
            // open connection.
            if (IsConnected)
            {
                System.Windows.Forms.MessageBox.Show("Already connected, just press OK");
                return;
            }

            using (SetupDialogForm F = new SetupDialogForm())
            {
                System.Windows.Forms.DialogResult result = F.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    // WriteProfile saves whatever the static fields hold at this moment; on any
                    // result other than OK nothing is written.
                    WriteProfile(); // Persist device configuration values to the ASCOM Profile store
                }
            }
        }

        public ArrayList SupportedActions
        {
            get
            {
                // The same list instance built in the constructor is returned each time.
                tl.LogMessage("SupportedActions Get", "Returning Actions arrayList");
                return actionsArrayList;
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            // Every action name ends here, including the names listed by SupportedActions.
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver (Via Action method).");
        }

        public void CommandBlind(string command, bool raw)
        {
            // Sends without reading a reply. Whatever the controller answers stays in the receive
            // buffer until the next command clears it. The raw flag is ignored here and in
            // CommandString.
            CheckConnected("CommandBlind");
            // Call CommandString and return as soon as it finishes
            objSerial.ClearBuffers();
            objSerial.Transmit(command);
        }

        public bool CommandBool(string command, bool raw)
        {
            // Always throws; nothing in this class calls it.
            tl.LogMessage("CommandBool", "Not implemented");
            throw new ASCOM.MethodNotImplementedException("FindHome");
        }

        public string CommandString(string command, bool raw)
        {
            CheckConnected("CommandString");
            // it's a good idea to put all the low level communication with the device here,
            // then all communication calls this function
            // you need something to ensure that only one command is in progress at a time

            objSerial.ClearBuffers();
            // ClearBuffers first discards stale bytes, such as an unread answer to an earlier
            // CommandBlind, so the line read next belongs to this command. ReceiveTerminated waits
            // for a newline, bounded by the 3-second ReceiveTimeout set in Connected.
            objSerial.Transmit(command);
            return objSerial.ReceiveTerminated("\n");
        }


        public void Dispose()
        {
            // Clean up the tracelogger and util objects
            tl.Enabled = false;
            // From here on, members that log through tl cannot be used on this instance.
            tl.Dispose();
            tl = null;
            utilities.Dispose();
            utilities = null;
            astroUtilities.Dispose();
            astroUtilities = null;
        }

        public bool Connected
        {
            get
            {
                tl.LogMessage("Connected Get", IsConnected.ToString());
                return IsConnected;
            }
            set
            {
                tl.LogMessage("Connected Set", value.ToString());
                // Setting the current state again does nothing. This also keeps the disconnect
                // branch from touching objSerial when no port was ever opened.
                if (value == IsConnected)
                    return;

                if (value)
                {
                    string status;
                    DateTime utcTime;
                    string setDateTimeStr;

                    // Used only for the log message; the port speed itself is chosen from the same
                    // flag below.
                    string baudRate = "9600";
                    if (optBaud115200)
                    {
                        baudRate = "115200";
                    }
                    tl.LogMessage("Connected Set", "Connecting to port " + comPort + "  Baud rate:" + baudRate);
                    objSerial = new Serial();
                    objSerial.PortName = comPort;
                    if (optBaud115200)
                    {
                        objSerial.Speed = SerialSpeed.ps115200;
                    }
                    else
                    {
                        objSerial.Speed = SerialSpeed.ps9600;
                    }
                    objSerial.ReceiveTimeout = 3; //3 seconds

                    try
                    {
                        // Set before any command is sent, so CheckConnected inside CommandString
                        // passes during the start-up sequence below.
                        connectedState = true;
                        objSerial.Connected = true; // open the port and control-lines
                        // Waits half a second after the port opens before the first command is
                        // sent.
                        Thread.Sleep(500);

                        // check version of the firmware
                        status = CommandString(":GVH#\n", true);
                        // The reply is only logged. No reply in the start-up sequence is checked,
                        // so an unexpected answer does not stop the connection. The steps run in
                        // fixed order: firmware query, time, unpark, encoder sync, tracking.
                        tl.LogMessage("Initializing", "Reply to :GVH command:" + status);

                        // if needed, set datetime
                        if (autoSetTimeAfterConnect)
                        {
                            utcTime = DateTime.UtcNow;
                            // The command has the form ":STU " + yyyy.MM.dd:HH.mm.ss + '#' and a
                            // newline, taken from the PC's UTC clock.
                            setDateTimeStr = constructSetDatetimeString(":STU ", utcTime);
                            status = CommandString(setDateTimeStr, true);
                            tl.LogMessage("Initializing", "Set UTC time:" + setDateTimeStr + " Answer:" + status);
                        }

                        // if needed, unpark the telescope
                        if (autoUnparkAfterConnect)
                        {
                            // Sends the unpark command but leaves parkStateInternal as it is, so
                            // the motion methods still throw ParkedException until AtPark is read
                            // or Unpark is called.
                            status = CommandString(":IP#\n", true);
                            tl.LogMessage("Initializing", "Unparking telescope. Answer:" + status);
                        }

                        // if needed, sync to encoders
                        if (autoSynchToEncoders)
                        {
                            status = CommandString(":IE#\n", true);
                            tl.LogMessage("Initializing", "Sync to absolute encoders. Reply from controller:" + status);
                        }

                        // if needed, start sidereal tracking
                        if (autoStartTrack)
                        {
                            status = CommandString(":SSR S#\n", true);
                            tl.LogMessage("Initializing", "Start sidereal tracking. Reply from controller:" + status); 
                        }
                    }
                    catch (System.IO.IOException e)
                    {
                        tl.LogMessage("Connected Set", "Cannot connect to port " + comPort);
                        // Only IOException is converted to a DriverException. The flag is cleared
                        // first so IsConnected reports false afterwards.
                        connectedState = false;
                        throw new ASCOM.DriverException(e.Message, e);
                    }
                }
                else
                {
                    // The flag is cleared before the port closes, so any call that follows is
                    // rejected by CheckConnected.
                    connectedState = false;
                    tl.LogMessage("Connected Set", "Disconnecting from port " + comPort);
                    objSerial.ClearBuffers();
                    objSerial.Connected = false;
                }
            }
        }

        public string Description
        {
            get
            {
                tl.LogMessage("Description Get", driverDescription);
                return driverDescription;
            }
        }

        public string DriverInfo
        {
            get
            {
                // Reported as major.minor of the executing assembly, formatted with the invariant
                // culture.
                Version ver = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverInfo = "Ascom driver for Borealis telescope controllers. Version: " + String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}", ver.Major, ver.Minor);
                tl.LogMessage("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                Version ver = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverVersion = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}", ver.Major, ver.Minor);
                tl.LogMessage("DriverVersion Get", driverVersion);
                return driverVersion;
            }
        }

        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                // Parses the literal "3", so the reported interface version is 3, matching
                // ITelescopeV3.
                return Convert.ToInt16("3");
            }
        }

        public string Name
        {
            get
            {
                string name = "Borealis Telescope Driver 1.3.";
                tl.LogMessage("Name Get", name);
                return name;
            }
        }
        #endregion

        #region ITelescope Implementation

        public void AbortSlew()
        {
            // Uses the cached park flag, which AtPark and Unpark refresh. It starts as true, so
            // AtPark must be read (or Unpark called) before motion commands are accepted.
            if (parkStateInternal)
            {
                throw new ASCOM.ParkedException("Not allowed when telescope is parked");
            }

            // CommandString waits for the controller's answer, which is then ignored.
            string template = ":Q#";
            string ans = CommandString(template, true);
        }

        public AlignmentModes AlignmentMode
        {
            get
            {
                // Fixed answer; the controller is not asked.
                return AlignmentModes.algGermanPolar;
            }
        }

        public double Altitude
        {
            get
            {
                // Always 0.0; no altitude is computed or read.
                return 0.0;
            }
        }

        public double ApertureArea
        {
            get
            {
                // Fixed optical values (square metres and metres in ASCOM units), reported the
                // same whatever instrument is attached.
                return 0.05;
            }
        }

        public double ApertureDiameter
        {
            get
            {
                return 0.1;
            }
        }

        public bool AtHome
        {
            get
            {
                tl.LogMessage("AtHome", "Get: returns false");
                return false;
            }
        }

        public bool AtPark
        {
            get
            {
                // read and store status
                string mountState = CommandString(":GSS#\n", true);
                tl.LogMessage("Telescope state answer", mountState);
                // The :GSS# reply is read as a status code at index 1: 'P' or 'p' means parked,
                // anything else unparked. The result also refreshes parkStateInternal, which the
                // motion methods check.
                if (mountState[1] != 'P' && mountState[1] != 'p')
                {
                    parkStateInternal = false;
                }
                else
                {
                    parkStateInternal = true;
                }
                return parkStateInternal;
            }
        }

        public IAxisRates AxisRates(TelescopeAxes Axis)
        {
            tl.LogMessage("AxisRates", "Get - " + Axis.ToString());
            return new AxisRates(Axis);
        }

        public double Azimuth
        {
            get
            {
                tl.LogMessage("Azimuth", "Not implemented");
                return 0.0;
            }
        }

        public bool CanFindHome
        {
            get
            {
                tl.LogMessage("CanFindHome", "Get - false");
                return false;
            }
        }

        public bool CanMoveAxis(TelescopeAxes Axis)
        {
            tl.LogMessage("CanMoveAxis", "Get - " + Axis.ToString());
            // Primary and secondary axes can be driven by MoveAxis, tertiary cannot; MoveAxis
            // enforces the same rule.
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
                tl.LogMessage("CanPark", "Get - true");
                return true;
            }
        }

        public bool CanPulseGuide
        {
            get
            {
                tl.LogMessage("CanPulseGuide", "Get - true");
                return true;
            }
        }

        public bool CanSetDeclinationRate
        {
            get
            {
                tl.LogMessage("CanSetDeclinationRate", "Get - true");
                return true;
            }
        }

        public bool CanSetGuideRates
        {
            get
            {
                tl.LogMessage("CanSetGuideRates", "Get - true");
                return true;
            }
        }

        public bool CanSetPark
        {
            get
            {
                tl.LogMessage("CanSetPark", "Get - true");
                return true;
            }
        }

        public bool CanSetPierSide
        {
            get
            {
                tl.LogMessage("CanSetPierSide", "Get - false");
                return false;
            }
        }

        public bool CanSetRightAscensionRate
        {
            get
            {
                tl.LogMessage("CanSetRightAscensionRate", "Get - true");
                return true;
            }
        }

        public bool CanSetTracking
        {
            get
            {
                tl.LogMessage("CanSetTracking", "Get - true");
                return true;
            }
        }

        public bool CanSlew
        {
            get
            {
                tl.LogMessage("CanSlew", "Get - true");
                return true;
            }
        }

        public bool CanSlewAltAz
        {
            get
            {
                tl.LogMessage("CanSlewAltAz", "Get - false");
                return false;
            }
        }

        public bool CanSlewAltAzAsync
        {
            get
            {
                tl.LogMessage("CanSlewAltAzAsync", "Get - false");
                return false;
            }
        }

        public bool CanSlewAsync
        {
            get
            {
                // The async slews send exactly the same commands as the synchronous ones, and
                // neither waits for the slew to end.
                tl.LogMessage("CanSlewAsync", "Get - true");
                return true;
            }
        }

        public bool CanSync
        {
            get
            {
                tl.LogMessage("CanSync", "Get - true");
                return true;
            }
        }

        public bool CanSyncAltAz
        {
            get
            {
                tl.LogMessage("CanSyncAltAz", "Get - false");
                return false;
            }
        }

        public bool CanUnpark
        {
            get
            {
                tl.LogMessage("CanUnpark", "Get - true");
                return true;
            }
        }

        public double Declination
        {
            get
            {
                // Queries :GSP# only when the cache flag is false. Otherwise it returns the value
                // from the last parse, which may have come from a RightAscension read. Every slew
                // method clears the flag.
                if (!decIsKnown)
                {
                    // update internal values from the telescope
                    string response = CommandString(":GSP#\n", true);
                    tl.LogMessage("Telescope position answer", response);
                    processTelescopePositionResponse(response);
                    decIsKnown = true;
                }

                return receivedDec;
            }
        }

        public double DeclinationRate
        {
            get
            {
                tl.LogMessage("DeclinationRate", "Get - " + currentDecOffsetGuideRate.ToString());
                return currentDecOffsetGuideRate;
            }
            set
            {
                currentDecOffsetGuideRate = value;

                // The rate is scaled by 68 and rounded to an integer, and the sign picks the
                // direction letter. Example: 0.5 gives 34 and ":MGON 34#"; -0.25 gives -17 and
                // ":MGOS 17#"; 0 sends ":MGON 0#". The value is stored before sending, so the
                // getter shows it even if the command fails.
                double dV = currentDecOffsetGuideRate * 68.0;
                int iV = System.Convert.ToInt32(dV);
                string res;

                if(iV < 0)
                {
                    string command = @":MGOS " + (-iV).ToString() + @"#";
                    res = CommandString(command, true);
                }
                else
                {
                    string command = @":MGON " + (iV).ToString() + @"#";
                    res = CommandString(command, true);
                }

                tl.LogMessage("DeclinationRate", "Set - " + currentDecOffsetGuideRate.ToString());
            }
        }

        public PierSide DestinationSideOfPier(double RightAscension, double Declination)
        {
            tl.LogMessage("DestinationSideOfPier Get", "Not implemented");
            throw new ASCOM.MethodNotImplementedException("DestinationSideOfPier");
        }

        public bool DoesRefraction
        {
            get
            {
                tl.LogMessage("DoesRefraction Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("DoesRefraction", false);
            }
            set
            {
                tl.LogMessage("DoesRefraction Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("DoesRefraction", true);
            }
        }

        public EquatorialCoordinateType EquatorialSystem
        {
            get
            {
                // No coordinate conversion happens anywhere in this class; positions go to and
                // come from the controller unchanged.
                EquatorialCoordinateType equatorialSystem = EquatorialCoordinateType.equTopocentric;
                tl.LogMessage("EquatorialSystem", "Get - " + equatorialSystem.ToString());
                return equatorialSystem;
            }
        }

        public void FindHome()
        {
            tl.LogMessage("FindHome", "Not implemented");
            throw new ASCOM.MethodNotImplementedException("FindHome");
        }

        public double FocalLength
        {
            get
            {
                tl.LogMessage("FocalLength Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("FocalLength", false);
            }
        }

        public double GuideRateDeclination
        {
            get
            {
                // Fixed 1.0; the setter throws instead of storing a value.
                return 1.0;
            }
            set
            {
                tl.LogMessage("GuideRateDeclination Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("GuideRateDeclination", true);
            }
        }

        public double GuideRateRightAscension
        {
            get
            {
                return 1.0;
            }
            set
            {
                tl.LogMessage("GuideRateRightAscension Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("GuideRateRightAscension", true);
            }
        }

        public bool IsPulseGuiding
        {
            get
            {
                tl.LogMessage("IsPulseGuiding Get", "called");
                // Always false, because PulseGuide hands the timed move to the controller and does
                // not track when it ends.
                return false;
            }
        }
        
        public void MoveAxis(TelescopeAxes Axis, double Rate)
        {
            tl.LogMessage("moveAxis called", "Rate: " + Rate);
            // Axis and park checks come first; the park check uses the cached parkStateInternal,
            // not a fresh query.
            if (Axis == TelescopeAxes.axisTertiary)
            {
                throw new ASCOM.InvalidValueException("Move of the third axis is not allowed.");
            }
            else if (parkStateInternal)
            {
                throw new ASCOM.ParkedException("Not allowed when telescope is parked");
            }

            // Rate is scaled by 24000 and rounded. The magnitude picks the speed command and the
            // sign picks the direction. Example: Rate 0.003 gives 72; Rate -0.003 gives -72, so
            // the magnitude is 72 and the direction -1.
            int iRate = System.Convert.ToInt32(Rate * 24000.0);
            int absSlowVelocity = iRate;
            int iDirection = 1; //west and south

            if (absSlowVelocity< 0)
            {
                absSlowVelocity= -absSlowVelocity;
                iDirection = -1; //east and north
            }
            tl.LogMessage("moveAxis called", "absSlowVelocity:" + absSlowVelocity);

            // set fastest correctional speed
            if (absSlowVelocity< 200)
            {
                // Magnitudes below 200 use the low-speed table. A magnitude from 183 to 199
                // matches no band below and keeps the initial ":SSV 2#".
                tl.LogMessage("moveAxis called", "slow velocity mode");
                string command2 = ":SSV 2#\n";
                string ans;

                // Magnitudes under 12, including a rate of 0, stop the axis with :Qw# (primary) or
                // :Qn# (secondary) and return before any speed or move command. MoveAxis(axis, 0)
                // therefore ends a manual move.
                if (absSlowVelocity < 12)
                {
                    if (Axis == TelescopeAxes.axisPrimary)
                    {
                        ans = CommandString(":Qw#\n", true);
                    }
                    else if (Axis == TelescopeAxes.axisSecondary)
                    {
                        ans = CommandString(":Qn#\n", true);
                    }
                    return;
                }
                else if (absSlowVelocity < 37)
                {
                    // Each band maps to a quarter step of the :SSV value. Example: 72 is at least
                    // 67 and below 83, so ":SSV 0.75#" is sent; 150 falls in the 137–166 band and
                    // gives ":SSV 1.5#".
                    command2 = ":SSV 0.25#\n";
                }
                else if (absSlowVelocity < 67)
                {
                    command2 = ":SSV 0.5#\n";
                }
                else if (absSlowVelocity < 83)
                {
                    command2 = ":SSV 0.75#\n";
                }
                else if (absSlowVelocity < 112)
                {
                    command2 = ":SSV 1#\n";
                }
                else if (absSlowVelocity < 137)
                {
                    command2 = ":SSV 1.25#\n";
                }
                else if (absSlowVelocity < 167)
                {
                    command2 = ":SSV 1.5#\n";
                }
                else if (absSlowVelocity < 183)
                {
                    command2 = ":SSV 1.75#\n";
                }
                string ans2 = CommandString(command2, true);
                prevVelocity = 0; // the fast speed must be sent again after a low one
                tl.LogMessage("Set low speed", command2);

            }
            else
            {
                // set highest correctional speed
                int numSpeedSteps = System.Convert.ToInt32(Rate * 240.0);
                // The high-speed setting is resent only when the signed step count changes.
                if (numSpeedSteps != 0 && prevVelocity != numSpeedSteps)
                {
                    // Example: Rate 1.0 gives 240 steps and sends ":SSV 240#". A second MoveAxis
                    // with Rate 1.0 skips the command, while Rate -1.0 (-240) differs and sends
                    // ":SSV 240#" again.
                    prevVelocity = numSpeedSteps;

                    int asbNumSpeedSteps = numSpeedSteps;
                    if (asbNumSpeedSteps < 0)
                        asbNumSpeedSteps = -asbNumSpeedSteps;

                    string command3 = ":SSV " + asbNumSpeedSteps + "#";
                    string ans3 = CommandString(command3, true);
                    tl.LogMessage("Set high speed", command3);

                }
            }

            // move in an axis
            if (Axis == TelescopeAxes.axisPrimary)
            {
                // start RA correction
                if (iDirection < 0)
                {
                    // The speed command is always sent before the move command. The move itself
                    // goes out through CommandBlind, so no reply is awaited.
                    CommandBlind(":Me#", true);
                }
                else if (iDirection > 0)
                {
                    CommandBlind(":Mw#", true);
                }
            }
            else if (Axis == TelescopeAxes.axisSecondary)
            {
                // start DEC correction
                if (iDirection < 0)
                {
                    CommandBlind(":Mn#", true);
                }
                else if (iDirection > 0)
                {
                    CommandBlind(":Ms#", true);
                }
            }
        }

        /// <summary>
        /// The supressPark setting skips the command, as in SetPark; no park precondition is applied.
        /// </summary>
        public void Park()
        {
            if (supressPark)
            {
                tl.LogMessage("Park: ", "Supressed, as it is disabled on the setup screen.");
                return;
            }
            // Sent blind. parkStateInternal is not set here, so the cached state changes only when
            // AtPark is next read.
            string command = @":MTP#";
            CommandBlind(command, true);
            tl.LogMessage("Park", "Send telescope to the park position");
        }

        public void PulseGuide(GuideDirections Direction, int duration)
        {
            tl.LogMessage("PulseGuide", "Duration: " + duration);

            //the MC has internal guide offsets, and not instantenous guiding speeds
            
            string command = "";

            // A space means no direction was matched; a value outside the four cases leaves it
            // unchanged, and then nothing is sent.
            char guideCode = ' ';
            if (parkStateInternal)
            {
                throw new ASCOM.ParkedException("Not allowed when telescope is parked");
            }

            if (Direction == GuideDirections.guideNorth)
            {
                guideCode = 'N';
            }
            else if (Direction == GuideDirections.guideSouth)
            {
                guideCode = 'S';
            }
            else if (Direction == GuideDirections.guideEast)
            {
                guideCode = 'E';
            }
            else if (Direction == GuideDirections.guideWest)
            {
                guideCode = 'W';
            }

            if (guideCode != ' ')
            {
                //MGT means move guiding with time

                command = ":MGT" + guideCode + " " + duration + "#";
                // Example: guideNorth with duration 500 produces ":MGTN 500#"; the duration is
                // passed through unchanged and the command is sent blind.
                tl.LogMessage("PulseGuide", command);

                CommandBlind(command, true);
            }
        }

        public double RightAscension
        {
            get
            {
                // Always queries :GSP#. The parse also updates receivedDec and sets decIsKnown, so
                // a following Declination read reuses this reply.
                tl.LogMessage("RightAscension", "get");
                // update internal values from the telescope
                string response = CommandString(":GSP#\n", true);
                tl.LogMessage("Telescope position answer", response);
                processTelescopePositionResponse(response);
                return receivedRa;
            }
        }

        public double RightAscensionRate
        {
            get
            {
                tl.LogMessage("RightAscensionRate", "Get - " + currentRaOffsetGuideRate.ToString());
                return currentRaOffsetGuideRate;
            }
            set
            {
                currentRaOffsetGuideRate = value;

                // Scaled by 1024 and rounded; a negative value selects E and any other value W.
                // Example: 0.5 gives 512 and ":MGOW 512#"; -0.25 gives -256 and ":MGOE 256#".
                double dV = currentRaOffsetGuideRate * 1024.0;
                int iV = System.Convert.ToInt32(dV);
                string res;

                if (iV < 0)
                {
                    string command = @":MGOE " + (-iV).ToString() + @"#";
                    res = CommandString(command, true);
                }
                else
                {
                    string command = @":MGOW " + (iV).ToString() + @"#";
                    res = CommandString(command, true);
                }

                tl.LogMessage("RightAscensionRate", "Set - " + currentRaOffsetGuideRate.ToString());
            }
        }

        public void SetPark()
        {
            // When suppressed, only a log entry is written. Otherwise :SPP# marks the current
            // position as park, and the reply is ignored.
            if (supressDefinePark)
            {
                tl.LogMessage("SetPark Set: ", "Supressed, as it is disabled on the setup screen.");
            }
            else
            {
                string ans = CommandString(":SPP#\n", true);
                tl.LogMessage("SetPark", "Current position marked as park position.");
            }
        }

        public PierSide SideOfPier
        {
            get
            {
                // A reply starting with '=' and holding E or W at index 1 gives the side; any
                // other reply gives pierUnknown.
                string response = CommandString(":GMF#\n", true);
                tl.LogMessage("SideOfPier getter: ", response);
                if (response[0] == '=')
                {
                    if (response[1] == 'e' || response[1] == 'E')
                    {
                        return PierSide.pierEast;
                    }
                    if (response[1] == 'w' || response[1] == 'W')
                    {
                        return PierSide.pierWest;
                    }
                }
                return PierSide.pierUnknown;
            }
            set
            {
                //Writes not implemented, but setter to remain silent.
            }
        }

        public double SiderealTime
        {
            get
            {
                // update internal values from the telescope
                string response = CommandString(":GTS#\n", true);
                // Decoded afresh on every read; nothing is cached.
                tl.LogMessage("Sidereal time answer", response);
                return processTimeResponse(response);
            }
        }

        public double SiteElevation
        {
            get
            {
                tl.LogMessage("SiteElevation Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("SiteElevation", false);
            }
            set
            {
                tl.LogMessage("SiteElevation Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("SiteElevation", true);
            }
        }

        public double SiteLatitude
        {
            get
            {
                // update internal values from the telescope
                string response = CommandString(":GOP#\n", true);
                // Every read queries :GOP#, and the parse also refreshes receivedLongitude.
                tl.LogMessage("Geographic position answer", response);
                processGeographicPositionResponse(response);
                return receivedLatitude;
            }
            set
            {
                // throw exception if the received latitude is beyond the validity range
                if (value < -90.0)
                {
                    throw new InvalidValueException("Invalid latitude value.");
                }
                if (value > 90.0)
                {
                    throw new InvalidValueException("Invalid latitude value.");
                }

                // supress the command if it is supressed on the setup page
                if (supressSetGeoPosition)
                {
                    // The range checks above run first, so out-of-range values throw even when
                    // suppressed. A suppressed value is not stored either, so it can never be
                    // paired with a later longitude.
                    tl.LogMessage("SiteLatitude Set: ", "Supressed, as it disabled on the setup screen.");
                    return;
                }

                // store the new value. We can use it immediately, or wait for the longitude, if it is unknown
                newLatitude = value;
                // Example: setting 47.5 with no longitude yet only stores it. A later
                // SiteLongitude = -19.25 then sends ":SOP N47:30;W19:15#" plus a newline.
                newLatitudeSet = true;

                // send the new data to the telescope controller
                if (newLongitudeSet)
                {
                    // Once both halves have been set, every new latitude is sent immediately
                    // together with the last stored longitude; the reply is ignored.
                    string command = constructGeographicPositionString(":SOP ", newLatitude, newLongitude);
                    string ans = CommandString(command, true);
                    tl.LogMessage("SiteLatitude Set: ", command);
                }
                else // or wait for the longitude
                {
                    tl.LogMessage("SiteLatitude Set: ", "but Longitude is not known.");
                }
            }
        }

        public double SiteLongitude
        {
            get
            {
                // Only the first read after construction queries :GOP#. Later reads return the
                // stored value even after SiteLongitude has been set, because the setter writes
                // newLongitude, not receivedLongitude.
                if (!longitudeIsKnown)
                {
                    // update internal values from the telescope
                    string response = CommandString(":GOP#\n", true);
                    tl.LogMessage("Geographic position answer", response);
                    processGeographicPositionResponse(response);
                    longitudeIsKnown = true;
                }

                return receivedLongitude;
            }
            set
            {
                // throw exception if the received longitude is beyond the validity range
                if (value < -180.0)
                {
                    throw new InvalidValueException("Invalid longitude value.");
                }
                if (value > 180.0)
                {
                    throw new InvalidValueException("Invalid longitude value.");
                }

                // supress the command if it is supressed on the setup page
                if (supressSetGeoPosition)
                {
                    tl.LogMessage("SiteLongitude Set: ", "Supressed, as it disabled on the setup screen.");
                    return;
                }

                // store the new value. We can use it immediately, or wait for the latitude, if it is unknown
                newLongitude = value;
                // Mirrors the latitude setter: a longitude on its own is only stored, and it is
                // sent once a latitude has been set.
                newLongitudeSet = true;

                // send the new data to the telescope controller
                if (newLatitudeSet)
                {
                    string command = constructGeographicPositionString(":SOP ", newLatitude, newLongitude);
                    string ans = CommandString(command, true);
                    tl.LogMessage("SiteLongitude Set: ", command);
                }
                else // or wait for the latitude
                {
                    tl.LogMessage("SiteLongitude Set: ", "but Latitude is not known.");
                }

            }
        }

        public short SlewSettleTime
        {
            get
            {
                tl.LogMessage("SlewSettleTime Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("SlewSettleTime", false);
            }
            set
            {
                tl.LogMessage("SlewSettleTime Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("SlewSettleTime", true);
            }
        }

        public void SlewToAltAz(double Azimuth, double Altitude)
        {
            tl.LogMessage("SlewToAltAz", "Not implemented");
            throw new ASCOM.MethodNotImplementedException("SlewToAltAz");
        }

        public void SlewToAltAzAsync(double Azimuth, double Altitude)
        {
            tl.LogMessage("SlewToAltAzAsync", "Not implemented");
            throw new ASCOM.MethodNotImplementedException("SlewToAltAzAsync");
        }

        public void SlewToCoordinates(double rightAscension, double declination)
        {
            if (parkStateInternal)
            {
                throw new ASCOM.ParkedException("Not allowed when telescope is parked");
            }

            // The limits are slightly wider than 0–24 h and ±90°, so values a little outside still
            // pass; TargetDeclination instead enforces exactly ±90.
            if (rightAscension < -0.1)
            {
                throw new ASCOM.InvalidValueException("Invalid right ascension value.");
            }
            if (rightAscension > 24.1)
            {
                throw new ASCOM.InvalidValueException("Invalid right ascension value.");
            }
            if (declination < -91.0)
            {
                throw new ASCOM.InvalidValueException("Invalid declination value.");
            }
            if (declination > 91.0)
            {
                throw new ASCOM.InvalidValueException("Invalid declination value.");
            }

            // The coordinates also become the stored target, so a later SlewToTarget repeats this
            // slew.
            targetRa = rightAscension;
            targetDec = declination;

            tl.LogMessage("SlewToCoordinates", "rightAscension(hours)=" + rightAscension + " declination(degrees)=" + declination);

            string command = constructRaDecPositionString(":SST ", rightAscension, declination);
            tl.LogMessage("SlewToCoordinates", command);

            // Two steps: :SST sets the target on the controller, then :MTS# starts the move.
            // Neither reply is checked, and the method returns without waiting for the slew to
            // finish.
            string ans = CommandString(command, true);

            ans = CommandString(":MTS#\n", true);
            // Forces the next Declination read to query the controller again.
            decIsKnown = false;
        }

        public void SlewToCoordinatesAsync(double rightAscension, double declination)
        {
            // Same checks, commands and cache reset as SlewToCoordinates; only the log label
            // differs.
            if (parkStateInternal)
            {
                throw new ASCOM.ParkedException("Not allowed when telescope is parked");
            }

            if (rightAscension < -0.1)
            {
                throw new ASCOM.InvalidValueException("Invalid right ascension value.");
            }
            if (rightAscension > 24.1)
            {
                throw new ASCOM.InvalidValueException("Invalid right ascension value.");
            }
            if (declination < -91.0)
            {
                throw new ASCOM.InvalidValueException("Invalid declination value.");
            }
            if (declination > 91.0)
            {
                throw new ASCOM.InvalidValueException("Invalid declination value.");
            }

            targetRa = rightAscension;
            targetDec = declination;

            tl.LogMessage("SlewToCoordinatesAsync", "rightAscension(hours)=" + rightAscension + " declination(degrees)=" + declination);

            string command = constructRaDecPositionString(":SST ", rightAscension, declination);
            tl.LogMessage("SlewToCoordinatesAsync", command);

            string ans = CommandString(command, true);

            ans = CommandString(":MTS#\n", true);
            decIsKnown = false;
        }

        public void SlewToTarget()
        {
            if (parkStateInternal)
            {
                throw new ASCOM.ParkedException("Not allowed when telescope is parked");
            }

            // The stored target is used without range checks here; every path that writes
            // targetRa/targetDec has already checked it, and the constructor starts both at 0.
            tl.LogMessage("SlewToTarget", "rightAscension(hours)=" + targetRa + " declination(degrees)=" + targetDec);

            string command = constructRaDecPositionString(":SST ", targetRa, targetDec);
            tl.LogMessage("SlewToTarget", command);

            string ans = CommandString(command, true);

            ans = CommandString(":MTS#\n", true);
            decIsKnown = false;
        }

        public void SlewToTargetAsync()
        {
            // Same steps as SlewToTarget: park check, :SST with the stored target, :MTS#, then
            // cache reset.
            if (parkStateInternal)
            {
                throw new ASCOM.ParkedException("Not allowed when telescope is parked");
            }

            tl.LogMessage("SlewToTargetAsync", "rightAscension(hours)=" + targetRa + " declination(degrees)=" + targetDec);

            string command = constructRaDecPositionString(":SST ", targetRa, targetDec);
            tl.LogMessage("SlewToTargetAsync", command);

            string ans = CommandString(command, true);

            ans = CommandString(":MTS#\n", true);
            decIsKnown = false;
        }

        public bool Slewing
        {
            get
            {

                // update internal values from the telescope
                string respons = CommandString(":GSS#\n", true);
                tl.LogMessage("Slewing getter: ", respons); 
                // The :GSS# status character at index 1 counts as slewing for M, G or K in either
                // case; every other code means not slewing.
                char tmpChar = respons[1];
                if (tmpChar == 'M' || tmpChar == 'm') return true;
                if (tmpChar == 'G' || tmpChar == 'g') return true;
                if (tmpChar == 'K' || tmpChar == 'k') return true;

                return false;
                
            }
        }

        public void SyncToAltAz(double Azimuth, double Altitude)
        {
            tl.LogMessage("SyncToAltAz", "Not implemented");
            throw new ASCOM.MethodNotImplementedException("SyncToAltAz");
        }

        public void SyncToCoordinates(double rightAscension, double declination)
        {
            if (parkStateInternal)
            {
                throw new ASCOM.ParkedException("Not allowed when telescope is parked");
            }

            if (rightAscension < -0.1)
            {
                throw new ASCOM.InvalidValueException("Invalid right ascension value.");
            }
            if (rightAscension > 24.1)
            {
                throw new ASCOM.InvalidValueException("Invalid right ascension value.");
            }
            if (declination < -91.0)
            {
                throw new ASCOM.InvalidValueException("Invalid declination value.");
            }
            if (declination > 91.0)
            {
                throw new ASCOM.InvalidValueException("Invalid declination value.");
            }

            targetRa = rightAscension;
            targetDec = declination;

            tl.LogMessage("SyncToTarget", "rightAscension(hours)=" + rightAscension + " declination(degrees)=" + declination);

            // Same range rules and target update as SlewToCoordinates, but with the :SSP prefix
            // and no move command; the reply is ignored. Example: 5.5 h and -12.25° give ":SSP
            // 05:30:00.00/-12:15:00.00#" plus a newline.
            string command = constructRaDecPositionString(":SSP ", rightAscension, declination);
            tl.LogMessage("SyncToCoordinates", command);

            string ans = CommandString(command, true);

        }

        public void SyncToTarget()
        {
            if (parkStateInternal)
            {
                throw new ASCOM.ParkedException("Not allowed when telescope is parked");
            }

            tl.LogMessage("SyncToTarget", "rightAscension(hours)=" + targetRa + " declination(degrees)=" + targetDec);

            // Syncs to the stored target, for example one set through TargetRightAscension and
            // TargetDeclination.
            string command = constructRaDecPositionString(":SSP ", targetRa, targetDec);
            tl.LogMessage("SyncToTarget", command);

            string ans = CommandString(command, true);
        }

        public double TargetDeclination
        {
            get
            {
                tl.LogMessage("TargetDeclination Get", "declination(degrees)=" + targetDec);
                return targetDec;
            }
            set
            {
                // Stricter than the slew and sync checks: only -90 to 90 inclusive is accepted.
                if (value < -90.0)
                {
                    throw new ASCOM.InvalidValueException("Invalid declination value.");
                }
                if (value > 90.0)
                {
                    throw new ASCOM.InvalidValueException("Invalid declination value.");
                }

                //set the internal target
                targetDec = value;
                tl.LogMessage("TargetDeclination Set", "declination(degrees)=" + targetDec);
            }
        }

        public double TargetRightAscension
        {
            get
            {
                tl.LogMessage("TargetRightAscension Get", "rightAscension(hours)=" + targetRa);
                return targetRa;
            }
            set
            {
                // Same -0.1 to 24.1 window as the coordinate methods; the value is only stored,
                // and nothing is sent until a slew or sync uses it.
                if (value < -0.1)
                {
                    throw new ASCOM.InvalidValueException("Invalid right ascension value.");
                }
                if (value > 24.1)
                {
                    throw new ASCOM.InvalidValueException("Invalid right ascension value.");
                }

                //set the internal target
                targetRa = value;
                tl.LogMessage("TargetRightAscension Set", "rightAscension(hours)=" + targetRa);
            }
        }

        public bool Tracking
        {
            get
            {
                string respons = CommandString(":GSS#\n", true);
                // Tracking is reported only for a reply that starts with '=' and has T or t at
                // index 1. This is the same :GSS# status query that AtPark and Slewing read.
                if (respons[0] == '=')
                {
                    if (respons[1] == 't' || respons[1] =='T')
                    {
                        tl.LogMessage("Tracking getter: ", "true");
                        return true;
                    }
                }
                tl.LogMessage("Tracking getter: ", "false");
                return false;

            }
            set
            {
                string response;
                // True sends ":SSR S#", the command Connected also uses for auto-start tracking,
                // and false sends ":SSR N#". The reply is ignored, and TrackingRate has no effect
                // on which command is sent.
                if (value)
                {
                    response = CommandString(":SSR S#\n", true);
                } 
                else
                {
                    response = CommandString(":SSR N#\n", true);
                } 

                tl.LogMessage("Tracking Set", "value:" + value);
            }
        }

        public DriveRates TrackingRate
        {
            get
            {
                // Returns the stored value only; the setter sends nothing to the controller.
                return selectedTrackRate;
            }
            set
            {
                selectedTrackRate = value;
            }
        }


        public ITrackingRates TrackingRates
        {
            get
            {
                ITrackingRates trackingRates = new TrackingRates();
                tl.LogMessage("TrackingRates", "Get - ");
                // The collection is enumerated only to log each rate before it is returned.
                foreach (DriveRates driveRate in trackingRates)
                {
                    tl.LogMessage("TrackingRates", "Get - " + driveRate.ToString());
                }
                return trackingRates;
            }
        }

        public DateTime UTCDate
        {
            get
            {
                // The controller's reply is logged but not parsed; the value returned is the
                // computer's own UTC clock.
                string respons = CommandString(":GTU#\n", true);
                tl.LogMessage("UTCDate getter: ", respons);
                return DateTime.UtcNow;
            }
            set
            {
                if (supressSetTime)
                {
                    tl.LogMessage("UTCDate Set: ", "Supressed, as it disabled on the setup screen.");
                    return;
                }

                // Past the suppress check no command is sent, so the controller's time is set only
                // by the auto-set-time step in Connected.
                tl.LogMessage("UTCDate Set", "Not implemented");
            }
        }

        public void Unpark()
        {
            if (supressUnpark)
            {
                tl.LogMessage("Unpark: ", "Supressed, as it disabled on the setup screen.");
                return;
            }
            // Sent blind without checking the reply. parkStateInternal is cleared at once, which
            // is what lets the motion methods run.
            string command = @":IP#";
            CommandBlind(command, true);
            parkStateInternal = false;
        }

        #endregion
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
            // Registers the driver under the Telescope device type with driverID as key and
            // driverDescription as display text; unregistering removes that entry by driverID.
            using (var P = new ASCOM.Utilities.Profile())
            {
                P.DeviceType = "Telescope";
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

        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            // Runs during COM registration through the ComRegisterFunction attribute; the Type
            // argument is not used.
            RegUnregASCOM(true);
        }

        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            RegUnregASCOM(false);
        }

        #endregion

        #region private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development

        /// <summary>
        /// Returns true if there is a valid connection to the driver hardware
        /// </summary>
        private bool IsConnected
        {
            get
            {
                // Reports the connectedState flag kept by the Connected setter; the port itself is
                // not checked.
                return connectedState;
            }
        }

        /// <summary>
        /// Use this function to throw an exception if we aren't connected to the hardware
        /// </summary>
        /// <param name="message"></param>
        private void CheckConnected(string message)
        {
            // Used by CommandString and CommandBlind, so every controller command throws
            // NotConnectedException until Connected has been set to true.
            if (!IsConnected)
            {
                throw new ASCOM.NotConnectedException(message);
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
                // Each value falls back to its default when missing. The booleans go through
                // Convert.ToBoolean, which accepts only "true"/"false" text in any letter case and
                // throws FormatException for anything else.
                traceState = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, string.Empty, traceStateDefault));
                comPort = driverProfile.GetValue(driverID, comPortProfileName, string.Empty, comPortDefault);
                // Only the exact text "115200" selects the fast speed; any other value, including
                // the "9600" default, means 9600.
                string baudRate = driverProfile.GetValue(driverID, comBaudRateProfileName, string.Empty, "9600");

                optBaud115200 = false;
                if (baudRate != null)
                { 
                    if (baudRate.Equals("115200"))
                    {
                        optBaud115200 = true;
                    }
                }

                autoSetTimeAfterConnect = Convert.ToBoolean(driverProfile.GetValue(driverID, autoSetTimeAfterConnectProfileName, string.Empty, autoSetTimeAfterConnectDefault));
                autoUnparkAfterConnect = Convert.ToBoolean(driverProfile.GetValue(driverID, autoUnparkAfterConnectProfileName, string.Empty, autoUnparkAfterConnectDefault));
                autoSynchToEncoders = Convert.ToBoolean(driverProfile.GetValue(driverID, autoSyncToEncodersAfterConnectProfileName, string.Empty, autoSyncToEncodersAfterConnectDefault));
                autoStartTrack = Convert.ToBoolean(driverProfile.GetValue(driverID, autoStartTrackAfterConnectProfileName, string.Empty, autoStartTrackAfterConnectDefault));

                supressSetTime = Convert.ToBoolean(driverProfile.GetValue(driverID, supressSetTimeProfileName, string.Empty, "false"));
                supressSetGeoPosition = Convert.ToBoolean(driverProfile.GetValue(driverID, supressSetGeoPositionProfileName, string.Empty, "false"));
                supressUnpark = Convert.ToBoolean(driverProfile.GetValue(driverID, supressUnparkProfileName, string.Empty, "false"));
                supressPark = Convert.ToBoolean(driverProfile.GetValue(driverID, supressParkProfileName, string.Empty, "false"));
                supressDefinePark = Convert.ToBoolean(driverProfile.GetValue(driverID, supressDefineParkProfileName, string.Empty, "false"));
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
                // Booleans are written with ToString, giving "True"/"False", which ReadProfile's
                // Convert.ToBoolean reads back.
                driverProfile.WriteValue(driverID, traceStateProfileName, traceState.ToString());
                driverProfile.WriteValue(driverID, comPortProfileName, comPort.ToString());

                // The baud rate is stored as the literal text that ReadProfile compares against.
                if (optBaud115200)
                {
                    driverProfile.WriteValue(driverID, comBaudRateProfileName, "115200");
                }
                else
                {
                    driverProfile.WriteValue(driverID, comBaudRateProfileName, "9600");
                }

                driverProfile.WriteValue(driverID, autoSetTimeAfterConnectProfileName, autoSetTimeAfterConnect.ToString());
                driverProfile.WriteValue(driverID, autoUnparkAfterConnectProfileName, autoUnparkAfterConnect.ToString());
                driverProfile.WriteValue(driverID, autoSyncToEncodersAfterConnectProfileName, autoSynchToEncoders.ToString());
                driverProfile.WriteValue(driverID, autoStartTrackAfterConnectProfileName, autoStartTrack.ToString());

                driverProfile.WriteValue(driverID, supressSetTimeProfileName, supressSetTime.ToString());
                driverProfile.WriteValue(driverID, supressSetGeoPositionProfileName, supressSetGeoPosition.ToString());
                driverProfile.WriteValue(driverID, supressUnparkProfileName, supressUnpark.ToString());
                driverProfile.WriteValue(driverID, supressParkProfileName, supressPark.ToString());
                driverProfile.WriteValue(driverID, supressDefineParkProfileName, supressDefinePark.ToString());
            }
        }

        #endregion
    }
}
