/*
 * Implements the ITelescopeV3 COM interface as a driver that turns each ASCOM call into a text
 * command for a mount controller and parses the text reply it gets back. Every command goes
 * through CommandString or CommandBlind to SharedResources.SendMessage. The connection itself is
 * requested from SharedResources under a per-instance id taken from the system tick count. Replies
 * carrying positions, sidereal time or site coordinates are split into degree, minute, second and
 * hundredth fields by getDecimalFromAsciiSafe, and outgoing coordinates, dates and site positions
 * are built by the construct...String helpers. Instance fields cache the last parsed position and
 * site, hold target coordinates until a slew or sync, keep one half of a latitude/longitude pair
 * until both are set, and remember the last fast axis speed so it is not sent again; settings from
 * the shared GlobalSettings decide tracing, the steps run after connecting and which set
 * operations are suppressed.
 */
using System;
using System.Collections;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Text;
using System.Reflection;
using System.Windows.Forms;

using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;


namespace ASCOM.SelteDex
{
    //
    // Your driver's DeviceID is ASCOM.SelteDex.Telescope
    //
    // The Guid attribute sets the CLSID for ASCOM.SelteDex.Telescope
    // The ClassInterface/None addribute prevents an empty interface called
    // _SelteDex from being created and used as the [default] interface
    //
    [Guid("cf13b00d-88b4-48ac-b39e-ab5c5203ecef")]
    [ClassInterface(ClassInterfaceType.None)]
    [ServedClassName("GarneNix Telescope Multidriver")]
    [ProgId("ASCOM.SelteDex.Telescope")]
    public class Telescope : ReferenceCountedObjectBase, ITelescopeV3
    {
        /// <summary>
        /// ASCOM DeviceID (COM ProgID) for this driver.
        /// The DeviceID is used by ASCOM applications to load the driver at runtime.
        /// </summary>
        internal static string driverID = "ASCOM.SelteDex.Telescope";

        /// <summary>
        /// Driver description that displays in the ASCOM Chooser.
        /// </summary>
        private static string driverName = "GarneNix Multidriver V1.1 beta 1";
        private static string driverDescription = "GarneNix Telescope MultiDriver V1.1 beta 1 (www.garnenix.example)";
        /// <summary>
        /// Settings object taken from SharedResources in the constructor; its flags gate the
        /// connect steps, SetPark, Unpark, the site setters and the UTCDate setter.
        /// </summary>
        private GlobalSettings mglobalSettings;

        /// <summary>
        /// GetTickCount64 from kernel32 returns the milliseconds since system start as a 64-bit
        /// count; here it is used only to form the instance id.
        /// </summary>
        [DllImport("kernel32", SetLastError = true)]
        static extern ulong GetTickCount64();
        /// <summary>
        /// Id under which this instance asks SharedResources to connect and disconnect; it is set
        /// once in the constructor and not changed afterwards.
        /// </summary>
        ulong myUniqueId;

        /// <summary>
        /// Site latitude and longitude in signed degrees as last parsed from a :GOP# reply; south
        /// and west come out negative, north and east positive.
        /// </summary>
        double receivedLatitude;
        double receivedLongitude;
        /// <summary>
        /// When true, the SiteLongitude getter returns receivedLongitude without a query; it is set
        /// after the first read and nothing in this class clears it again.
        /// </summary>
        bool longitudeIsKnown;
        /// <summary>
        /// Values written through the SiteLatitude and SiteLongitude setters; they are kept apart
        /// from the received values and sent together in one :SOP command.
        /// </summary>
        double newLatitude;
        double newLongitude;
        /// <summary>
        /// Mark which of the two new values has been written; the :SOP command is sent only once
        /// both are true, and from then on with every further set of either one.
        /// </summary>
        bool newLatitudeSet;
        bool newLongitudeSet;

        /// <summary>
        /// Mount position from the last :GSP# reply, right ascension in hours and declination in
        /// signed degrees.
        /// </summary>
        double receivedRa;
        double receivedDec;
        /// <summary>
        /// When true, the Declination getter returns receivedDec without a new query;
        /// processTelescopePositionResponse sets it and every slew method clears it.
        /// </summary>
        bool decIsKnown;
        /// <summary>
        /// Target coordinates set through TargetRightAscension and TargetDeclination and read by
        /// SlewToTarget and SyncToTarget; both start at zero.
        /// </summary>
        double targetRa;
        double targetDec;
        /// <summary>
        /// Last signed fast-speed value sent by MoveAxis, used to skip resending an unchanged :SSV
        /// command; zero means none is current, so at start or after a slow speed the next fast
        /// speed is always sent.
        /// </summary>
        int prevVelocity;

        /// <summary>
        /// Tracking rate reported back to clients; it is only stored, and changing it sends nothing
        /// to the controller.
        /// </summary>
        ASCOM.DeviceInterface.DriveRates selectedTrackRate;

        /// <summary>
        /// Connection flag behind IsConnected and the Connected getter; it copies what
        /// SharedResources.isConnected returned at the last connect request and is cleared on
        /// disconnect.
        /// </summary>
        bool connectedState;
        Util utilities;
        AstroUtils astroUtilities;
        TraceLogger tl;

        /// <summary>
        /// Names reported by SupportedActions; they are filled in the constructor, while Action
        /// throws for any name it gets.
        /// </summary>
        public ArrayList actionsArrayList;

        /// <summary>
        /// Initializes a new instance of the <see cref="ASCOM.SelteDex"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public Telescope()
        {
            //Creating an unique ID. When the current instance talks with the serial port manager, it shoud be unique
            myUniqueId = GetTickCount64();

            // The settings object is shared through SharedResources; readProfileIfNecessary runs
            // before any setting is read so traceState below already holds the stored value.
            mglobalSettings = SharedResources.globalSettings;
            mglobalSettings.readProfileIfNecessary();

            //Creating a logger
            tl = SharedResources.Logger;
            // The Connected setter reads traceState again, so a change made later takes effect on
            // the next connect or disconnect.
            tl.Enabled = mglobalSettings.traceState;

            connectedState = false;
            utilities = new Util(); //Initialise util object
            astroUtilities = new AstroUtils(); // Initialise astro utilities object

            //Init global variables
            receivedLatitude = 0;
            receivedLongitude = 0;
            longitudeIsKnown = false;
            newLatitude = 0;
            newLongitude = 0;
            newLatitudeSet = false;
            newLongitudeSet = false;

            receivedRa = 0;
            receivedDec = 0;
            decIsKnown = false;
            targetRa = 0;
            targetDec = 0;
            prevVelocity = 0;
            // Sidereal is the rate reported until a client sets TrackingRate.
            selectedTrackRate = DriveRates.driveSidereal;

            tl.LogMessage("Telescope", "Completed initialisation [" + myUniqueId + "]");

            //Init  ASCOM Actions
            actionsArrayList = new ArrayList();
            // These strings are only returned through SupportedActions; Action does not look them
            // up.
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
            actionsArrayList.Add("SupportedActions");
        }

        /// <simmary>
        /// Processes a portion of the ascii buffer and returns an integer value until a decimal dot is found
        /// 
        /// Params:
        /// buffer: ASCII buffer
        /// bufferLength: length of the ascii buffer
        /// startpos: the position to start proceeding from
        /// result: a place where result must be placed
        /// 
        /// return value: the position, where the reading ended
        /// </simmary>
        private int getDecimalFromAsciiSafe(string buffer, int bufferLength, int startpos, ref int result)
        {
            char ch;
            int res = 0;
            int i;

            // Reads digits from startpos up to the first non-digit or the end of the string and
            // returns that index, so the caller can skip separators from there. With no digit at
            // startpos the result is 0 and startpos comes back unchanged. Example: "12:34" read
            // from 0 gives 12 and returns 2, the index of the colon.
            for (i = startpos; i < bufferLength; i++)
            {
                ch = buffer[i];
                if ((ch >= '0') && (ch <= '9'))
                {
                    // Accumulates left to right, so "056" gives 56; leading zeros have no effect
                    // on the value.
                    res = res * 10 + (ch - '0');
                }
                else break;
            }
            result = res;
            return i;
        }

        /// <simmary>
        ///  processes the back answer of the :GSP# serial command
        /// </simmary>
        private void processTelescopePositionResponse(string answer)
        {
            // answer must be like: +12:34:56.12/+42:34:56.12#
            int answerLength = answer.Length;
            // Index 0 of the reply is skipped without being looked at, and index 1 as well when it
            // is a space; the right ascension digits start there.
            int pos = 1;
            if (answer[1] == ' ') pos = 2;

            int r1, r2, r3, r4;
            r1 = 0;
            r2 = 0;
            r3 = 0;
            r4 = 0;
            // Hours, minutes, whole seconds and the digits after the seconds dot are read in turn,
            // each pair separated by any run of colons, dots or spaces.
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r1);
            while ((answer[pos] == ':' || answer[pos] == '.' || answer[pos] == ' ') && (pos < answerLength))
                pos++;
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r2);
            while ((answer[pos] == ':' || answer[pos] == '.' || answer[pos] == ' ') && (pos < answerLength))
                pos++;
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r3);
            while ((answer[pos] == ':' || answer[pos] == '.' || answer[pos] == ' ') && (pos < answerLength))
                pos++;
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r4);
            // All four fields are combined in hundredths of a second, 360000 to the hour. Example
            // from +12:34:56.12: 12*360000 + 34*6000 + 56*100 + 12 = 4529612, and 4529612/360000 =
            // 12.582256 hours. The fraction digits are taken as a whole count of hundredths, so
            // two digits are expected there.
            int r1234 = r1 * 360000 + r2 * 6000 + r3 * 100 + r4;
            receivedRa = r1234 / 360000.0;
            // A slash, semicolon or space separates the right ascension from the declination.
            while ((answer[pos] == '/' || answer[pos] == ';' || answer[pos] == ' ') && (pos < answerLength))
                pos++;
            // Only the declination carries a sign; a minus is remembered and applied after the
            // fields are combined, and a plus is simply stepped over.
            bool minus = false;
            if (answer[pos] == '-')
            {
                minus = true;
                pos++;
            }
            if (answer[pos] == '+') pos++;
            r1 = 0;
            r2 = 0;
            r3 = 0;
            r4 = 0;
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r1);
            while ((answer[pos] == ':' || answer[pos] == '.' || answer[pos] == ' ') && (pos < answerLength))
                pos++;
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r2);
            while ((answer[pos] == ':' || answer[pos] == '.' || answer[pos] == ' ') && (pos < answerLength))
                pos++;
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r3);
            while ((answer[pos] == ':' || answer[pos] == '.' || answer[pos] == ' ') && (pos < answerLength))
                pos++;
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r4);
            // Same hundredths scaling as for right ascension, now per degree; -42:34:56.12 gives
            // -4529612, that is -42.582256 degrees.
            int d1234 = r1 * 360000 + r2 * 6000 + r3 * 100 + r4;
            if (minus) d1234 = -d1234;
            receivedDec = d1234 / 360000.0;
            // Setting the flag here lets the Declination getter reuse the value parsed during a
            // RightAscension read.
            decIsKnown = true;
        }

        /// <simmary>
        ///  processes the back answer of the :GTS# serial command
        /// </simmary>
        private double processTimeResponse(string answer)
        {
            // Parses the :GTS# reply with the same layout as the right ascension part of the :GSP#
            // reply: index 0 skipped, an optional space, then hours, minutes, seconds and
            // hundredths.
            int answerLength = answer.Length;
            int pos = 1;
            if (answer[1] == ' ') pos = 2;

            int r1, r2, r3, r4;
            r1 = 0;
            r2 = 0;
            r3 = 0;
            r4 = 0;
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r1);
            while ((answer[pos] == ':' || answer[pos] == '.' || answer[pos] == ' ') && (pos < answerLength))
                pos++;
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r2);
            while ((answer[pos] == ':' || answer[pos] == '.' || answer[pos] == ' ') && (pos < answerLength))
                pos++;
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r3);
            while ((answer[pos] == ':' || answer[pos] == '.' || answer[pos] == ' ') && (pos < answerLength))
                pos++;
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r4);
            // Returns hours; for example 06:30:00.00 gives 6*360000 + 30*6000 = 2340000, and
            // 2340000/360000 = 6.5. No sign is read, so the result is never negative.
            int r1234 = r1 * 360000 + r2 * 6000 + r3 * 100 + r4;
            return (r1234 / 360000.0);
        }

        /// <simmary>
        ///  processes the back answer of the :GOP# serial command
        /// </simmary>
        private void processGeographicPositionResponse(string answer)
        {
            // answer must be like: N+52:12;E+018:42#
            int answerLength = answer.Length;
            // Latitude comes first; index 0 is skipped and index 1 may be a space, or N or S in
            // either case, after which the digits start at index 2.
            int pos = 1; int r1, r2, r3, r4;
            bool minus = false;
            pos = 1;
            if (answer[1] == ' ') pos = 2;
            if ((answer[1] == 'N') || (answer[1] == 'n')) pos = 2;
            // S makes the latitude negative; N or no letter leaves it positive.
            if ((answer[1] == 'S') || (answer[1] == 's'))
            {
                minus = true;
                pos = 2;
            }

            r1 = 0;
            r2 = 0;
            r3 = 0;
            r4 = 0;
            // The four fields are read as for the position reply; when the reply gives only
            // degrees and minutes, the next character is the semicolon, so seconds and hundredths
            // stay 0 without moving pos.
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r1);
            while ((answer[pos] == ':' || answer[pos] == '.' || answer[pos] == ' ') && (pos < answerLength))
                pos++;
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r2);
            while ((answer[pos] == ':' || answer[pos] == '.' || answer[pos] == ' ') && (pos < answerLength))
                pos++;
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r3);
            while ((answer[pos] == ':' || answer[pos] == '.' || answer[pos] == ' ') && (pos < answerLength))
                pos++;
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r4);

            // Example: 52:30 gives 52*360000 + 30*6000 = 18900000, and 18900000/360000 = 52.5
            // degrees; an S before it turns this into -52.5.
            int r1234 = r1 * 360000 + r2 * 6000 + r3 * 100 + r4;
            if (minus) r1234 = -r1234;
            receivedLatitude = r1234 / 360000.0;

            while ((answer[pos] == '/' || answer[pos] == ';' || answer[pos] == ' ') && (pos < answerLength))
                pos++;
            minus = false;
            // E leaves the longitude positive and W makes it negative, so east is positive in
            // receivedLongitude.
            if ((answer[pos] == 'E') || (answer[pos] == 'e')) pos++;
            if ((answer[pos] == 'W') || (answer[pos] == 'w'))
            {
                minus = true;
                pos++;
            }

            r1 = 0;
            r2 = 0;
            r3 = 0;
            r4 = 0;
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r1);
            while ((answer[pos] == ':' || answer[pos] == '.' || answer[pos] == ' ') && (pos < answerLength))
                pos++;
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r2);
            while ((answer[pos] == ':' || answer[pos] == '.' || answer[pos] == ' ') && (pos < answerLength))
                pos++;
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r3);
            while ((answer[pos] == ':' || answer[pos] == '.' || answer[pos] == ' ') && (pos < answerLength))
                pos++;
            pos = getDecimalFromAsciiSafe(answer, answerLength, pos, ref r4);

            // Example: W018:45 gives 18*360000 + 45*6000 = 6750000, that is 18.75 degrees, stored
            // as -18.75.
            int r1234_2 = r1 * 360000 + r2 * 6000 + r3 * 100 + r4;
            if (minus) r1234_2 = -r1234_2;
            receivedLongitude = r1234_2 / 360000.0;
        }

        /// <simmary>
        ///  constructs the :Sr or :MS serial command string by input parameters
        /// </simmary>
        private string constructRaDecPositionString(string prefix, double raHours, double decDegs)
        {
            // Both angles become whole seconds; Convert.ToInt32 rounds to the nearest integer,
            // with exact halves going to the even number. Example: 12.5 hours gives 45000 seconds
            // and -10.25 degrees gives -36900.
            int raSeconds = Convert.ToInt32(raHours * 3600.0);
            int decSeconds = Convert.ToInt32(decDegs * 3600.0);

            StringBuilder positionString = new StringBuilder();

            if (prefix != null)
            {
                positionString.Append(prefix);
            }

            // Right ascension is written as HH:MM:SS with two-digit fields and a fixed .00
            // fraction, then the slash that separates it from the declination; 45000 becomes
            // 12:30:00.00/.
            int temp = raSeconds;
            int num;
            num = temp / 3600;
            temp = temp % 3600;
            positionString.Append(num.ToString("00"));
            positionString.Append(':');
            num = temp / 60;
            temp = temp % 60;
            positionString.Append(num.ToString("00"));
            positionString.Append(':');
            positionString.Append(temp.ToString("00"));
            positionString.Append(".00/");

            // Only a negative declination gets a sign, so positive values are written bare; the
            // sign is removed before dividing so the quotient and remainders stay positive.
            temp = decSeconds;
            if (temp < 0)
            {
                temp = -temp;
                positionString.Append("-");
            }

            // Example: -36900 becomes -10:15:00.00 followed by the # terminator and a newline, so
            // with the :SST prefix the whole command reads :SST 12:30:00.00/-10:15:00.00# plus the
            // newline.
            num = temp / 3600;
            temp = temp % 3600;
            positionString.Append(num.ToString("00"));
            positionString.Append(':');
            num = temp / 60;
            temp = temp % 60;
            positionString.Append(num.ToString("00"));
            positionString.Append(':');
            positionString.Append(temp.ToString("00"));
            positionString.Append(".00#\n");

            return positionString.ToString();
        }

        /// <simmary>
        ///  constructs the :SSD or :SSM serial command string to set the telescope datetime
        /// </simmary>
        private string constructSetDatetimeString(string prefix, DateTime currentUtcDateTime)
        {
            // Writes the time as year.month.day:hour.minute.second, four digits for the year and
            // two for each other field, then # and a newline; the fields are used as given, so the
            // caller must pass a UTC value, and Connected adds the :STU prefix.
            StringBuilder singleCommandString = new StringBuilder();
            if (prefix != null)
            {
                singleCommandString.Append(prefix);
            }

            singleCommandString.Append(currentUtcDateTime.Year.ToString("0000"));
            singleCommandString.Append('.');
            singleCommandString.Append(currentUtcDateTime.Month.ToString("00"));
            singleCommandString.Append('.');
            singleCommandString.Append(currentUtcDateTime.Day.ToString("00"));
            singleCommandString.Append(':');
            singleCommandString.Append(currentUtcDateTime.Hour.ToString("00"));
            singleCommandString.Append('.');
            singleCommandString.Append(currentUtcDateTime.Minute.ToString("00"));
            singleCommandString.Append('.');
            singleCommandString.Append(currentUtcDateTime.Second.ToString("00"));
            singleCommandString.Append("#\n");

            return singleCommandString.ToString();
        }

        /// <simmary>
        ///  constructs the :SOP or :SSC serial command string to set the telescope geographic position
        /// </simmary>
        private string constructGeographicPositionString(string prefix, double latitude, double longitude)
        {
            // Latitude and longitude are rounded to whole arcseconds, then written with N or S and
            // E or W in place of a sign, as degrees and minutes only. Example: 52.5 and -18.75
            // give 189000 and -67500 seconds, written N52:30;W18:45 followed by # and a newline.
            int latitudeSec = Convert.ToInt32(latitude * 3600.0);
            int longitudeSec = Convert.ToInt32(longitude * 3600.0);
            StringBuilder positionString = new StringBuilder();
            if (prefix != null)
            {
                positionString.Append(prefix);
            }
            int temp = latitudeSec;
            int num;
            if (temp < 0)
            {
                temp = -temp;
                positionString.Append("S");
            }
            else
            {
                positionString.Append("N");
            }
            // Integer division drops the seconds left in temp, so 52.508 degrees (189029 seconds)
            // still gives 52:30.
            num = temp / 3600;
            temp = temp % 3600;
            positionString.Append(num.ToString("00"));
            positionString.Append(':');
            num = temp / 60;
            positionString.Append(num.ToString("00"));
            positionString.Append(';');

            temp = longitudeSec;
            if (temp < 0)
            {
                temp = -temp;
                positionString.Append("W");
            }
            else
            {
                positionString.Append("E");
            }

            num = temp / 3600;
            temp = temp % 3600;
            // The "00" format pads to at least two digits, so a longitude of 100 degrees or more
            // is written with three.
            positionString.Append(num.ToString("00"));
            positionString.Append(':');
            num = temp / 60;
            positionString.Append(num.ToString("00"));
            positionString.Append("#\n");
            return positionString.ToString();
        }

        //
        // PUBLIC COM INTERFACE ITelescopeV3 IMPLEMENTATION
        //

        #region Common properties and methods.
        /// <summary>
        /// Displays the Setup Dialog form.
        /// THIS IS THE ONLY PLACE WERE SHOWING USER INTERFACE IS ALLOWED!!!!
        /// </summary>
        public void SetupDialog()
        {
            // Don't permit device setup if we are connected to the device
            if (SharedResources.SharedSerial.Connected)
            {
                MessageBox.Show("Already connected, just press OK");
            }
            else
            {
                // The using block disposes the form as soon as the modal dialog closes.
                using (SetupDialogForm F = new SetupDialogForm())
                {
                    F.ShowDialog();
                }
            }
        }

        public ArrayList SupportedActions
        {
            //Returns the list of custom action names supported by this driver.
            get
            {
                tl.LogMessage("SupportedActions Get", "Returning Actions arrayList");
                // Returns the field itself, the same list instance on every call, so a caller that
                // changes it changes what later calls see.
                return actionsArrayList;
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            // Throws ActionNotImplementedException for every name, without looking at the
            // parameters.
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver (Via Action method).");
        }

        /// <summary>
        /// The raw flag is ignored; the command text goes unchanged to SharedResources.SendMessage
        /// and whatever it returns is discarded.
        /// </summary>
        public void CommandBlind(string command, bool raw)
        {
            //Sends a command to the device and does not wait for a response.
            //NO RESPONSE IS EXPECTED.
            SharedResources.SendMessage(command);
        }

        public bool CommandBool(string command, bool raw)
        {
            //Sends a command to the device and waits for a boolean response.
            tl.LogMessage("CommandBool", "Not implemented");
            // Throws MethodNotImplementedException after logging, for any command.
            throw new ASCOM.MethodNotImplementedException("FindHome");
        }

        /// <summary>
        /// The raw flag is ignored here too; the reply from SendMessage is returned as is, and the
        /// callers in this class index into it, so they rely on it holding at least the characters
        /// they read.
        /// </summary>
        public string CommandString(string command, bool raw)
        {
            //Sends a command to the device and waits for a string response.
            //The response must alway have a trailing # character
            return SharedResources.SendMessage(command);
        }
        /// <summary>
        /// Disables and disposes the logger, then disposes the two utility objects and sets all
        /// three to null; any member that logs or uses them must not be called after this.
        /// </summary>
        public void Dispose()
        {
            // Clean up the objects
            // Our trace logger object
            tl.Enabled = false;
            tl.Dispose();
            tl = null;
            // Util utility object
            utilities.Dispose();
            utilities = null;
            // AstroUtils Astronomy utility object
            astroUtilities.Dispose();
            astroUtilities = null;
        }

        public bool Connected
        {
            get
            {
                // The getter reports only the stored flag and sends nothing to the controller.
                tl.LogMessage("Connected Get - DLL", IsConnected.ToString() + "[" + myUniqueId + "]");
                return IsConnected;
            }
            set
            {
                // Tracing is switched from the current settings on every set, whether connecting
                // or disconnecting.
                tl.Enabled = mglobalSettings.traceState;
                if (value == true)
                {
                    // The shared manager is asked to connect under this instance's id, and the
                    // flag copies its answer; the commands below are sent without checking that
                    // flag.
                    SharedResources.requestToConnect(myUniqueId);
                    connectedState = SharedResources.isConnected();
                    // A half-second pause comes before the first query, :GVH#, whose reply is only
                    // logged.
                    System.Threading.Thread.Sleep(500);
                    string ret;
                    ret = CommandString(":GVH#\n", true);
                    tl.LogMessage("Initializing", "Reply to :GVH command:" + ret); //Get product version
                    // The optional steps run in a fixed order: set UTC time, unpark, sync to the
                    // absolute encoders, start sidereal tracking; each runs only when enabled in
                    // the settings, and each reply is only logged.
                    if (mglobalSettings.autoSetTimeAfterConnect)//Setting UTC time, if supported
                    {
                        DateTime currentUtcTime = System.DateTime.UtcNow;
                        //According to the new spec: :STU<year>.<month>.<day>:<hour>.<min>.<sec>#
                        string currentDatetimeString = constructSetDatetimeString(":STU ", currentUtcTime); 
                        ret = CommandString(currentDatetimeString, true);
                        tl.LogMessage("Initializing", "Set UTC time:" + currentDatetimeString + " Answer:" + ret);
                    }
                    if (mglobalSettings.autoUnparkAfterConnect)//Unpark telescope, if supported
                    {
                        ret = CommandString(":IP#\n", true);
                        tl.LogMessage("Initializing", "Unparking telescope. Answer:" + ret);
                    }
                    if (mglobalSettings.autoSynchToEncoders)//Sync to absolute encoders, if supported
                    {
                        ret = CommandString(":IE#\n", true);
                        tl.LogMessage("Initializing", "Sync to absolute encoders. Reply from controller:" + ret);
                    }
                    if (mglobalSettings.autoStartTrack)//Start sidereal tracking
                    {
                        // This is the same command the Tracking setter sends for true.
                        ret = CommandString(":SSR S#\n", true);
                        tl.LogMessage("Initializing", "Start sidereal tracking. Reply from controller:" + ret);
                    }
                }
                else
                {
                    // Disconnecting is a request to the shared manager under this instance's id.
                    SharedResources.requestToDisconnect(myUniqueId);
                    connectedState = false;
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
                // Only the major and minor parts of the assembly version are reported, formatted
                // with the invariant culture so the separator is always a dot.
                System.Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                String driverInfo = "Information about the driver itself. Version: " + String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                tl.LogMessage("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                // Get our own assembly and report its version number
                System.Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                // Same major.minor form as DriverInfo, without the leading text.
                string driverVersion = String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                tl.LogMessage("DriverVersion Get", driverVersion);
                return driverVersion;
            }
        }

        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                // Returns 3, the interface version of ITelescopeV3.
                return Convert.ToInt16("3");
            }
        }

        public string Name
        {
            get
            {
                tl.LogMessage("Name Get", driverName);
                return driverName;
            }
        }

        public void AbortSlew()
        {
            string command;
            string sReceived;
            // The :Q# reply is read but not checked, so the call returns as soon as the controller
            // answers.
            command = ":Q#";
            sReceived = CommandString(command, true);
        }

        public AlignmentModes AlignmentMode
        {
            get
            {
                // The mount type is a fixed value; nothing is asked of the controller.
                return AlignmentModes.algGermanPolar;
            }
        }

        public double Altitude
        {
            get
            {
                // Always 0; no altitude is read from the controller.
                return 0;
            }
        }

        public double ApertureArea
        {
            get
            {
                // ASCOM gives aperture area in square metres and diameter in metres, so these are
                // fixed values of 0.05 and 0.1.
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
                // Sends :GSS# and looks only at the character at index 1; P in either case means
                // parked, any other character means not parked. Slewing and Tracking read the same
                // status reply.
                string telescopePos = CommandString(":GSS#\n", true);
                tl.LogMessage("Telescope state answer", telescopePos);
                if ((telescopePos[1] == 'P') || (telescopePos[1] == 'p')) return true;
                else return false;
            }
        }

        public IAxisRates AxisRates(TelescopeAxes Axis)
        {
            tl.LogMessage("AxisRates", "Get - " + Axis.ToString());
            // A new AxisRates object for the requested axis is built on every call.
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
                //no home switch, not findable
                tl.LogMessage("CanFindHome", "Get - " + false.ToString());
                return false;
            }
        }

        public bool CanMoveAxis(TelescopeAxes Axis)
        {
            tl.LogMessage("CanMoveAxis", "Get - " + Axis.ToString());
            // Primary and secondary axes can be moved, the two axes MoveAxis sends start commands
            // for; any value outside the enum throws InvalidValueException.
            switch (Axis)
            {
                case TelescopeAxes.axisPrimary: return true;
                case TelescopeAxes.axisSecondary: return true;
                case TelescopeAxes.axisTertiary: return false;
                default: throw new ASCOM.InvalidValueException("CanMoveAxis", Axis.ToString(), "0 to 2");
            }
        }

        public bool CanPark
        {
            get
            {
                tl.LogMessage("CanPark", "Get - true");
                // This and the other capability flags around it are constants; none of them
                // queries the controller.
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
                tl.LogMessage("CanSetDeclinationRate", "Get - false");
                return false;
            }
        }

        public bool CanSetGuideRates
        {
            get
            {
                tl.LogMessage("CanSetGuideRates", "Get - false");
                return false;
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
                tl.LogMessage("CanSetRightAscensionRate", "Get - " + false.ToString());
                return false;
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
                tl.LogMessage("CanSlew", "Get - " + true.ToString());
                return true;
            }
        }

        public bool CanSlewAltAz
        {
            get
            {
                tl.LogMessage("CanSlewAltAz", "Get - " + false.ToString());
                return false;
            }
        }

        public bool CanSlewAltAzAsync
        {
            get
            {
                tl.LogMessage("CanSlewAltAzAsync", "Get - " + false.ToString());
                return false;
            }
        }

        public bool CanSlewAsync
        {
            get
            {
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
                tl.LogMessage("CanSyncAltAz", "Get - " + false.ToString());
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
                // Queries :GSP# only when no position is cached; otherwise returns the declination
                // parsed by the last RightAscension read or earlier query, which every slew
                // invalidates by clearing decIsKnown.
                if (!decIsKnown)
                {
                    string telescopePos = CommandString(":GSP#\n", true);
                    tl.LogMessage("Telescope position answer", telescopePos);
                    processTelescopePositionResponse(telescopePos);
                    decIsKnown = true;
                }
                return receivedDec;
            }
        }

        public double DeclinationRate
        {
            get
            {
                // Reports 0, and the setter throws, in line with CanSetDeclinationRate being
                // false.
                double declinationRate = 0.0;
                tl.LogMessage("DeclinationRate", "Get - TODO: Revisit");
                return declinationRate;
            }
            set
            {
                tl.LogMessage("DeclinationRate Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("DeclinationRate", true);
            }
        }

        public PierSide DestinationSideOfPier(double RightAscension, double Declination)
        {
            tl.LogMessage("DestinationSideOfPier Get", "Not implemented");
            throw new ASCOM.PropertyNotImplementedException("DestinationSideOfPier", false);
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
                // Coordinates are reported as local topocentric; the value is fixed and not read
                // from the controller.
                const EquatorialCoordinateType equatorialSystem = EquatorialCoordinateType.equLocalTopocentric;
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
                tl.LogMessage("GuideRateDeclination Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("GuideRateDeclination", false);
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
                tl.LogMessage("GuideRateRightAscension Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("GuideRateRightAscension", false);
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
                return false;
            }
        }

        public void MoveAxis(TelescopeAxes Axis, double Rate)
        {
            tl.LogMessage("moveAxis called", "Rate: " + Rate);

            int rateToApply;
            int direction;

            // Rate is scaled by 24000 and rounded, and the sign is split off into direction.
            // Example: Rate 0.002 gives 48 with direction 1; Rate -0.007 gives -168, so
            // rateToApply is 168 and direction -1.
            int rateTimes240 = Convert.ToInt32(Rate * 24000.0);
            rateToApply = rateTimes240;
            direction = 1;
            if (rateToApply < 0)
            {
                rateToApply = -rateToApply;
                direction = -1;
            }

            tl.LogMessage("moveAxis called", "absSlowVelocity:" + rateToApply);
            //Sets the speed, if necessary

            string theResponse;
            // Below 200 a stepped low speed is chosen from fixed bands; from 200 up the speed is
            // sent as a number computed from the rate.
            if (rateToApply < 200)
            {
                tl.LogMessage("moveAxis called", "slow velocity mode");
                string velocityString; //See "Hand control" in the v35x command set documentation
                // Below 12 the move counts as a stop: the primary axis gets :Qw#, the secondary
                // :Qn#, and the method returns without a start command. A Rate of 0 always ends
                // here.
                if (rateToApply < 12)
                {
                    if (Axis == TelescopeAxes.axisPrimary)
                    {
                        theResponse = CommandString(":Qw#\n", true); //stop further
                    }
                    else if (Axis == TelescopeAxes.axisSecondary)
                    {
                        theResponse = CommandString(":Qn#\n", true); //stop north
                    }
                    return;
                }
                else if (rateToApply < 37)
                {
                    // The bands give speeds in steps of 0.25: 48 falls in 37 to 66 and sends :SSV
                    // 0.5, 96 falls in 83 to 111 and sends :SSV 1, 168 falls in 167 to 182 and
                    // sends :SSV 1.75.
                    velocityString = ":SSV 0.25#\n";
                }
                else if (rateToApply < 67)
                {
                    velocityString = ":SSV 0.5#\n";
                }
                else if (rateToApply < 83)
                {
                    velocityString = ":SSV 0.75#\n";
                }
                else if (rateToApply < 112)
                {
                    velocityString = ":SSV 1#\n";
                }
                else if (rateToApply < 137)
                {
                    velocityString = ":SSV 1.25#\n";
                }
                else if (rateToApply < 167)
                {
                    velocityString = ":SSV 1.5#\n";
                }
                else if (rateToApply < 183)
                {
                    velocityString = ":SSV 1.75#\n";
                }
                else
                {
                    // Values from 183 up to 199 take speed 2, where the fast speeds begin.
                    velocityString = ":SSV 2#\n";
                }
                // The reply to the speed command is not checked before the start command is sent.
                theResponse = CommandString(velocityString, true);
                prevVelocity = 0; // the fast speed must be sent again after a low one
                tl.LogMessage("Set low speed", velocityString);
            }
            else
            {
                // The fast speed is Rate times 240, rounded, that is a hundredth of the scaled
                // value above. Example: Rate 3 gives 720 and sends :SSV 720#; Rate 0.01 scales to
                // 240, falls here, and 2.4 rounds to 2, continuing the slow bands that end at 2.
                int rateTimes2400 = Convert.ToInt32(Rate * 240.0); //e.g. 720
                if (rateTimes2400 != 0)
                {
                    // prevVelocity holds the signed value, so the same speed in the opposite
                    // direction is sent again, while repeating the same rate and sign sends no
                    // speed command.
                    if (prevVelocity != rateTimes2400) //Velocity needs setting
                    {
                        prevVelocity = rateTimes2400;
                        int absVelocity = rateTimes2400;
                        if (absVelocity < 0)
                        {
                            absVelocity = -absVelocity;
                        }
                        string velocityString = ":SSV " + absVelocity + "#";
                        theResponse = CommandString(velocityString, true);
                        tl.LogMessage("Set high speed", velocityString);
                    }
                }
            }

            //Start command
            if (Axis == TelescopeAxes.axisPrimary)
            {
                // A negative rate moves the primary axis east and a positive one west; these go
                // through CommandBlind, so no reply is read. A tertiary axis gets the speed
                // command above but no start command.
                if (direction < 0)
                {
                    CommandBlind(":Me#", true); //Move East
                }
                else if (direction > 0)
                {
                    CommandBlind(":Mw#", true); //Move West
                }
            }
            else if (Axis == TelescopeAxes.axisSecondary)
            {
                // On the secondary axis a negative rate moves north and a positive one south.
                if (direction < 0)
                {
                    CommandBlind(":Mn#", true); //Move North
                }
                else if (direction > 0)
                {
                    CommandBlind(":Ms#", true); //Move South
                }
            }
        }

        /// <summary>
        /// Sends the telescope to the park position.
        /// </summary>
        public void Park()
        {
            string command;
            // Sent blind, so Park returns without waiting; AtPark reports the end state once the
            // status reply shows P.
            command = ":MTP#";
            CommandBlind(command, true);
            tl.LogMessage("Park", "Send telescope to the park position");
        }

        public void PulseGuide(GuideDirections Direction, int duration)
        {
            tl.LogMessage("PulseGuide", "Duration: " + duration);

            //Determine guide direction
            String strCommand;
            // A space marks a direction that none of the four cases matched, and then nothing is
            // sent.
            Char direction = ' ';
            if (Direction == GuideDirections.guideNorth)
            {
                direction = 'N';
            }
            else if (Direction == GuideDirections.guideSouth)
            {
                direction = 'S';
            }
            else if (Direction == GuideDirections.guideEast)
            {
                direction = 'E';
            }
            else if (Direction == GuideDirections.guideWest)
            {
                direction = 'W';
            }

            //Construct it and send it
            if (direction != ' ')
            {
                // Example: guideNorth with 500 gives :MGTN 500#; the duration is passed through
                // unchanged, and IsPulseGuiding always reports false, so callers see no busy
                // state.
                strCommand = ":MGT" + direction + " " + duration + "#";
                tl.LogMessage("PulseGuide", strCommand);
                CommandBlind(strCommand, true);
            }
        }

        public double RightAscension
        {
            get
            {
                tl.LogMessage("RightAscension", "get");
                // Always queries :GSP#; the parse also refreshes receivedDec and sets decIsKnown,
                // so a Declination read right after needs no second query.
                string telescopePos = CommandString(":GSP#\n", true);
                tl.LogMessage("Telescope position answer", telescopePos);
                processTelescopePositionResponse(telescopePos);
                return receivedRa;
            }
        }

        public double RightAscensionRate
        {
            get
            {
                // Reports a fixed 1.0, and the setter throws.
                double declination = 1.0f;
                tl.LogMessage("RightAscensionRate", "Get - " + declination.ToString());
                return declination;
            }
            set
            {
                tl.LogMessage("RightAscensionRate Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("RightAscensionRate", true);
            }
        }

        public void SetPark()
        {
            // The setup option can turn this into a logged no-op; otherwise :SPP# is sent and its
            // reply is ignored.
            if (mglobalSettings.supressDefinePark)
            {
                tl.LogMessage("SetPark Set: ", "Supressed, as it disabled on the setup screen.");
            }
            else
            {
                //Park in the current position
                //Send the command and ignore the answer
                string ret = CommandString(":SPP#\n", true);
                tl.LogMessage("SetPark", "Current position marked as park position.");
            }
        }

        public PierSide SideOfPier
        {
            get
            {
                // Sends :GMF# and expects = followed by E or W in either case; any other reply,
                // including one without = at index 0, gives pierUnknown.
                string stdAnswer = CommandString(":GMF#\n", true);
                tl.LogMessage("SideOfPier getter: ", stdAnswer);

                if ((stdAnswer[0] == '=') && ((stdAnswer[1] == 'e') || (stdAnswer[1] == 'E')))
                {
                    return PierSide.pierEast;
                }
                if ((stdAnswer[0] == '=') && ((stdAnswer[1] == 'w') || (stdAnswer[1] == 'W')))
                {
                    return PierSide.pierWest;
                }
                else return PierSide.pierUnknown;
            }
            // The setter accepts a value and does nothing; CanSetPierSide reports false.
            set
            {
            }
        }

        public double SiderealTime
        {
            get
            {
                // The reply is turned into hours by processTimeResponse.
                string stdAnswer = CommandString(":GTS#\n", true);
                tl.LogMessage("Sidereal time answer", stdAnswer);
                return processTimeResponse(stdAnswer);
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
                //get the geographic position of the telescope
                string stdAnswer = CommandString(":GOP#\n", true);
                tl.LogMessage("Geographic position answer", stdAnswer);

                // Every read queries :GOP#, and the parse also refreshes receivedLongitude.
                processGeographicPositionResponse(stdAnswer);
                return receivedLatitude;
            }
            set
            {
                //The firmware does not make a difference between longitude and latitude setting, e.g.
                //:SOP sets a fixed pointer to the internal geographic position information, there is no
                //command to set lat and long values separately.
                if (mglobalSettings.supressSetGeoPosition)
                {
                    tl.LogMessage("SiteLatitude Set: ", "Supressed, as it disabled on the setup screen.");
                }
                else
                {
                    // Example: setting latitude 52.5 first only stores it and logs; a later
                    // longitude set of -18.75 then sends :SOP N52:30;W18:45#. After both have been
                    // set once, every further set of either one sends the pair again.
                    newLatitude = value;
                    newLatitudeSet = true;
                    if (newLongitudeSet)
                    {
                        //The tcu has no setter for ASCOM's geographic latitude only
                        //so we need to update the related variable, but we can exec the
                        //firmware's command only, if the geographic longitude is also known,
                        //because the firmware wants to know them both at once
                        string geoPosString = constructGeographicPositionString(":SOP ", newLatitude, newLongitude);
                        // The reply to :SOP is not checked, and receivedLatitude is not changed by
                        // the setter.
                        string ret = CommandString(geoPosString, true);
                        tl.LogMessage("SiteLatitude Set: ", geoPosString);
                    }
                    else
                    {
                        tl.LogMessage("SiteLatitude Set: ", "but Longitude is not known.");
                    }
                }
            }
        }

        public double SiteLongitude
        {
            get
            {
                // Unlike SiteLatitude, the longitude is queried only on the first read and then
                // cached; a SiteLatitude read refreshes receivedLongitude as well, and the setter
                // writes newLongitude, not receivedLongitude.
                if (!longitudeIsKnown)
                {
                    //get the geographic position of the telescope
                    string stdAnswer = CommandString(":GOP#\n", true);
                    tl.LogMessage("Geographic position answer", stdAnswer);
                    processGeographicPositionResponse(stdAnswer);
                    longitudeIsKnown = true;
                }
                return receivedLongitude;
            }
            set
            {
                //The firmware does not make a difference between longitude and latitude setting, e.g.
                //:SOP sets a fixed pointer to the internal geographic position information, there is no
                //command to set lat and long values separately.
                if (mglobalSettings.supressSetGeoPosition)
                {
                    tl.LogMessage("SiteLongitude Set: ", "Supressed, as it disabled on the setup screen.");
                }
                else
                {
                    // Same pairing rule as SiteLatitude: the pair is sent with whichever latitude
                    // was stored last.
                    newLongitude = value;
                    newLongitudeSet = true;
                    if (newLatitudeSet)
                    {
                        //The tcu has no setter for ASCOM's geographic longitude only
                        //so we need to update the related variable, but we can exec the
                        //firmware's command only, if the geographic latitude is also known,
                        //because the firmware wants to know them both at once
                        string geoPosString = constructGeographicPositionString(":SOP ", newLatitude, newLongitude);
                        string ret = CommandString(geoPosString, true);
                        tl.LogMessage("SiteLongitude Set: ", geoPosString);
                    }
                    else
                    {
                        tl.LogMessage("SiteLongitude Set: ", "but Latitude is not known.");
                    }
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
            tl.LogMessage("SlewToCoordinates", "rightAscension(hours)=" + rightAscension + " declination(degrees)=" + declination);

            // Two steps: :SST sets the target, then :MTS# starts the slew; both replies are
            // ignored, and the method returns without waiting for the move to end, so Slewing must
            // be polled.
            string slewString = constructRaDecPositionString(":SST ", rightAscension, declination);
            tl.LogMessage("SlewToCoordinates", slewString);
            string ret = CommandString(slewString, true);
            ret = CommandString(":MTS#\n", true);
            // Clearing the flag makes the next Declination read query the mount instead of
            // returning the value from before the slew.
            decIsKnown = false;
        }

        public void SlewToCoordinatesAsync(double rightAscension, double declination)
        {
            tl.LogMessage("SlewToCoordinatesAsync", "rightAscension(hours)=" + rightAscension + " declination(degrees)=" + declination);

            // Sends the same commands as SlewToCoordinates; neither of the two waits for the slew.
            string slewString = constructRaDecPositionString(":SST ", rightAscension, declination);
            tl.LogMessage("SlewToCoordinatesAsync", slewString);
            string ret = CommandString(slewString, true);
            ret = CommandString(":MTS#\n", true);
            decIsKnown = false;
        }

        public void SlewToTarget()
        {
            tl.LogMessage("SlewToTarget", "rightAscension(hours)=" + targetRa + " declination(degrees)=" + targetDec);

            // Uses the stored target fields, which are 0 until TargetRightAscension and
            // TargetDeclination are set.
            string slewString = constructRaDecPositionString(":SST ", targetRa, targetDec);
            tl.LogMessage("SlewToTarget", slewString);
            string ret = CommandString(slewString, true);
            ret = CommandString(":MTS#\n", true);
            decIsKnown = false;
        }

        public void SlewToTargetAsync()
        {
            tl.LogMessage("SlewToTargetAsync", "rightAscension(hours)=" + targetRa + " declination(degrees)=" + targetDec);

            // Same command pair as SlewToTarget, built from the same stored target fields.
            string slewString = constructRaDecPositionString(":SST ", targetRa, targetDec);
            tl.LogMessage("SlewToTargetAsync", slewString);
            string ret = CommandString(slewString, true);
            ret = CommandString(":MTS#\n", true);
            decIsKnown = false;
        }

        public bool Slewing
        {
            get
            {
                string stdAnswer = CommandString(":GSS#\n", true);
                tl.LogMessage("Slewing getter: ", stdAnswer);
                // Reads index 1 of the :GSS# status reply; M, G or K in either case count as
                // moving, any other character as not slewing.
                char isSlewing = stdAnswer[1];
                if ((isSlewing == 'M') || (isSlewing == 'm')) return true;
                else
                    if ((isSlewing == 'G') || (isSlewing == 'g')) return true;
                    else
                        if ((isSlewing == 'K') || (isSlewing == 'k')) return true;
                        else return false;
            }
        }

        public void SyncToAltAz(double Azimuth, double Altitude)
        {
            tl.LogMessage("SyncToAltAz", "Not implemented");
            throw new ASCOM.MethodNotImplementedException("SyncToAltAz");
        }


        public void SyncToCoordinates(double rightAscension, double declination)
        {
            tl.LogMessage("SyncToTarget", "rightAscension(hours)=" + rightAscension + " declination(degrees)=" + declination);

            // A sync uses the slew coordinate format under the :SSP prefix with no start command,
            // and it leaves decIsKnown as it is.
            string syncString = constructRaDecPositionString(":SSP ", rightAscension, declination);
            tl.LogMessage("SyncToCoordinates", syncString);
            string ret = CommandString(syncString, true);
        }

        public void SyncToTarget()
        {
            tl.LogMessage("SyncToTarget", "rightAscension(hours)=" + targetRa + " declination(degrees)=" + targetDec);

            // Synchronises to the stored target fields, with the reply ignored.
            string syncString = constructRaDecPositionString(":SSP ", targetRa, targetDec);
            tl.LogMessage("SyncToTarget", syncString);
            string ret = CommandString(syncString, true);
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
                // No range check is made; the value is stored and used by the next SlewToTarget or
                // SyncToTarget.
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
                // Hours are stored as given, without wrapping into 0 to 24.
                targetRa = value;
                tl.LogMessage("TargetRightAscension Set", "rightAscension(hours)=" + targetRa);
            }
        }

        public bool Tracking
        {
            get
            {
                //issue a GS command to check if error-free or not
                string stdAnswer = CommandString(":GSS#\n", true);
                // Tracking is reported only when the status reply starts with = and has T in
                // either case at index 1; a park or slew status letter reads as false.
                if ((stdAnswer[0] == '=') && ((stdAnswer[1] == 't') || (stdAnswer[1] == 'T')))
                {
                    tl.LogMessage("Tracking getter: ", "true");
                    return true;
                }
                else
                {
                    tl.LogMessage("Tracking getter: ", "false");
                    return false;
                }
            }
            set
            {
                //issue the SR or SN command to start or stop the tracking function
                string stdAnswer;
                // :SSR S# starts sidereal tracking and :SSR N# stops it; the reply is kept only in
                // a local and is not checked.
                if (value)
                {
                    //Sidereal tracking
                    stdAnswer = CommandString(":SSR S#\n", true);
                }
                else
                {
                    //Tracking off
                    stdAnswer = CommandString(":SSR N#\n", true);
                }
                tl.LogMessage("Tracking Set", "value:" + value);
            }
        }

        public ASCOM.DeviceInterface.DriveRates TrackingRate
        {
            get
            {
                // Returns the stored value; nothing is asked of the controller.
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
                // A new TrackingRates collection is built on every read, and each entry is logged
                // before it is returned.
                ITrackingRates trackingRates = new TrackingRates();
                tl.LogMessage("TrackingRates", "Get - ");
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
                //Command: :GTU#
                string timeEnc = CommandString(":GTU#\n", true);
                // The :GTU# reply is only logged; the value returned comes from the computer's UTC
                // clock.
                tl.LogMessage("UTCDate getter: ", timeEnc);
                return System.DateTime.UtcNow;
            }
            set
            {
                // Neither branch sends a command; only the log message differs, and the controller
                // clock is set only by the :STU step in Connected.
                if (mglobalSettings.supressSetTime)
                {
                    tl.LogMessage("UTCDate Set: ", "Supressed, as it disabled on the setup screen.");
                }
                else
                {
                    tl.LogMessage("UTCDate Set", "Not implemented");
                }
            }
        }

        public void Unpark()
        {
            //Supress command, if user wanted that
            if (mglobalSettings.supressUnpark)
            {
                tl.LogMessage("Unpark: ", "Supressed, as it disabled on the setup screen.");
            }
            else
            {
                // Sent blind, the same :IP# command the connect step can send; the reply is not
                // read.
                string command = ":IP#";
                CommandBlind(command, true);
            }
        }

        #endregion

        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development

        /// <summary>
        /// Returns true if there is a valid connection to the driver hardware
        /// </summary>
        private bool IsConnected
        {
            get
            {
                // Reports the cached flag without asking SharedResources.
                return connectedState;
            }
        }

        /// <summary>
        /// Use this function to throw an exception if we aren't connected to the hardware
        /// </summary>
        /// <param name="message"></param>
        private void CheckConnected(string message)
        {
            // Throws NotConnectedException with the given message whenever the cached flag is
            // false.
            if (!IsConnected)
            {
                throw new ASCOM.NotConnectedException(message);
            }
        }

        #endregion
    }
}
