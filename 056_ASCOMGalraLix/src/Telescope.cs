using System;
using System.Collections;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Text;
using System.IO.Ports;
using System.IO;
using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;

namespace ASCOM.GalraLix
{
    [Guid("6d571ab7-9542-4e80-8ba2-cfac8066fb5d")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Telescope : ITelescopeV3
    {
        /// <summary>
        /// ASCOM DeviceID (COM ProgID) for this driver.
        /// The DeviceID is used by ASCOM applications to load the driver at runtime.
        /// </summary>
        internal static string driverID = "ASCOM.GalraLix.Telescope";
        /// <summary>
        /// Driver description that displays in the ASCOM Chooser.
        /// </summary>
        private static string driverDescription = "GarneNix MC3 Telescope Driver V1.1 beta (www.mountmaker.example)";

        /// <summary>
        /// These are profile value names. Renaming one makes stored settings unreadable, and the
        /// default then applies.
        /// </summary>
        internal static string comPortProfileName = "COM Port"; // Constants used for Profile persistence
        internal static string comBaudRateProfileName = "Baud rate";
        internal static string traceStateProfileName = "Trace Level";
        internal static string traceStateDefault = "false";
        internal static string autoSetTimeAfterConnectProfileName = "Auto set time after connect";
        internal static string autoSetTimeAfterConnectDefault = "false";
        internal static string autoUnparkAfterConnectProfileName = "Auto unpark after connect";
        internal static string autoUnparkAfterConnectDefault = "false";
        internal static string autoSyncToEncodersAfterConnectProfileName = "Auto sync to encoders after connect";
        internal static string autoSyncToEncodersAfterConnectDefault = "false";
        internal static string autoStartTrackAfterConnectProfileName = "Auto start tracking after connect";
        internal static string autoStartTrackAfterConnectDefault = "false";
        internal static string supressSetTimeProfileName = "Supress set time";
        internal static string supressSetGeoPositionProfileName = "Supress geographic position";
        internal static string supressUnparkProfileName = "Supress unpark";
        internal static string supressParkProfileName = "Supress park";
        internal static string supressDefineParkProfileName = "Supress define park";
        internal static string comPortDefault = "COM12";

        /// <summary>
        /// These are static, so every driver instance in the process shares one configuration.
        /// ReadProfile and the setup dialog overwrite it for all of them.
        /// </summary>
        internal static string comPort; // Variables to hold the currrent device configuration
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

        private double receivedLatitude;
        private double receivedLongitude;
        private bool longitudeIsKnown;
        private double newLatitude;
        private double newLongitude;
        private bool newLatitudeSet;
        private bool newLongitudeSet;
        private double receivedRa;
        private double receivedDec;
        private bool decIsKnown;

        private double targetRa;
        private double targetDec;

        private int prevVelocity;

        private DriveRates selectedTrackRate;
           
        private Serial objSerial;

        private bool connectedState;					// Private variable to hold the connected state
        private Util utilities;					        // Private variable to hold an ASCOM Utilities object
        private AstroUtils astroUtilities;				    // Private variable to hold an ASCOM AstroUtilities object to provide the Range method
        private TraceLogger tl;						    // Private variable to hold the trace logger object (creates a diagnostic log file with information that you specify)

        /// <summary>
        /// This is public and mutable. Callers get the same list instance, not a copy.
        /// </summary>
        public ArrayList actionsArrayList;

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

        /// <summary>
        /// Initializes a new instance of the <see cref="ASCOM.GalraLix"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public Telescope()
        {
            // This is reset before ReadProfile so that a profile without a baud entry leaves 9600
            // selected.
            optBaud115200 = false;            // Reset the option because older version does not have this 
            ReadProfile(); // Read device configuration from the ASCOM Profile store

            // The logger is created after ReadProfile because its Enabled flag comes from the
            // stored trace setting.
            tl = new TraceLogger("", "GalraLix");
            tl.Enabled = traceState;
            tl.LogMessage("Telescope", "Starting initialisation");

            connectedState = false; // Initialise connected to false
            utilities = new Util(); //Initialise util object
            astroUtilities = new AstroUtils(); // Initialise astro utilities object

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

            selectedTrackRate = DriveRates.driveSidereal;

            tl.LogMessage("Telescope", "Completed initialisation");


            // This list is returned as-is by SupportedActions. Action() still rejects every name.
            actionsArrayList = new ArrayList();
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

        /// <summary>
        /// Converts an ASCII encoded decimal number from the given buffer.
        /// Interprets the given buffer positions as an ASCII encoded decimal number
        /// in big endian format. Reading stops at the first non-numeric character.
        /// </summary>
        /// <param name="buffer">The buffer containing the encoded value.</param>
        /// <param name="bufferLength">Maximum length of the buffer (buffer overrun protection).</param>
        /// <param name="startpos">The index into the buffer at which the encoded number begins.</param>
        /// <param name="result">The integer value read from the buffer.</param>
        /// <returns>The first position of the buffer behind the encoded number.</returns>
        private int getDecimalFromAsciiSafe(String buffer, int bufferLength, int startpos, ref int result)
        {
            // This reads digits until the first non-digit or bufferLength. If there is no digit at
            // startpos, result is 0 and startpos is returned unchanged. For example, "12:34" from
            // index 0 gives 12 and returns 2. The value is not checked for int overflow.
            int value = 0;
            int position = startpos;
            while (position < bufferLength)
            {
                char c = buffer[position];
                if (c < '0' || c > '9') break;
                value = value * 10 + ((int)c - (int)'0');
                position++;
            }

            result = value;
            return position;
        }

        /// <summary>
        /// Processes the response of the :GSP microcontroller command.
        /// Interprets the result and stores it in instance variables.
        /// </summary>
        /// <param name="answer">Response string from microcontroller</param>
        private void processTelescopePositionResponse(String answer)
        {
            // Index 0 of the reply is skipped, and one space after it is skipped too. The reply
            // must therefore have at least two characters, or answer[1] throws.
            int len = answer.Length;
            int pos = 1;

            if (answer[1] == ' ') pos = 2;

            // ***** Parse the right ascension string

            // Read hour part of right ascension
            int raH = 0;
            int raM = 0;
            int raS = 0;
            int raD = 0;

            // Each field is read as digits, followed by any run of ':', '.' or ' '. A missing
            // field reads as 0.
            pos = getDecimalFromAsciiSafe(answer, len, pos, ref raH);
            while (((answer[pos] == ':') || (answer[pos] == '.') || (answer[pos] == ' ')) && pos < len) pos++;
            pos = getDecimalFromAsciiSafe(answer, len, pos, ref raM);
            while (((answer[pos] == ':') || (answer[pos] == '.') || (answer[pos] == ' ')) && pos < len) pos++;
            pos = getDecimalFromAsciiSafe(answer, len, pos, ref raS);
            while (((answer[pos] == ':') || (answer[pos] == '.') || (answer[pos] == ' ')) && pos < len) pos++;
            pos = getDecimalFromAsciiSafe(answer, len, pos, ref raD);
            // Each field is scaled to hundredths of a second: h*360000 + m*6000 + s*100 +
            // hundredths. For example, "=12:30:15.50" gives 4501550, and 4501550/360000 = 12.5043
            // h.
            int leftover_hs = raH * 360000 + raM * 6000 + raS * 100 + raD; // 100*hundredths of a second
            receivedRa = leftover_hs / 360000.0;

            // Read separator between the declination and right ascension
            while (((answer[pos] == '/') || (answer[pos] == ';') || (answer[pos] == ' ')) && pos < len) pos++;

            // ***** Parse the declination string

            // Read whether the declination is positive or negative
            bool negative = false;
            // The sign is applied after the whole value is summed, so "-00:30:00.00" gives -0.5°,
            // not a positive minutes part.
            if (answer[pos] == '-')
            {
                negative = true;
                pos++;
            };
            if (answer[pos] == '+') pos++;

            // Read degree part of declination
            int decD = 0;
            int decM = 0;
            int decS = 0;
            int decProc = 0;

            pos = getDecimalFromAsciiSafe(answer, len, pos, ref decD);
            while (((answer[pos] == ':') || (answer[pos] == '.') || (answer[pos] == ' ')) && pos < len) pos++;
            pos = getDecimalFromAsciiSafe(answer, len, pos, ref decM);
            while (((answer[pos] == ':') || (answer[pos] == '.') || (answer[pos] == ' ')) && pos < len) pos++;
            pos = getDecimalFromAsciiSafe(answer, len, pos, ref decS);
            while (((answer[pos] == ':') || (answer[pos] == '.') || (answer[pos] == ' ')) && pos < len) pos++;
            pos = getDecimalFromAsciiSafe(answer, len, pos, ref decProc);
            int leftover_cs = decD * 360000 + decM * 6000 + decS * 100 + decProc; // 100*hundredths of a second
            if (negative) leftover_cs = -leftover_cs;
            receivedDec = leftover_cs / 360000.0;
            // This marks Dec as fresh, so the Declination getter can use the value parsed by any
            // :GSP read, including a RightAscension read.
            decIsKnown = true;

        }

        /// <summary>
        /// Processes the response of the :GTS command of the microcontroller.
        /// Interprets the response and returns the current sidereal time
        /// as decimal hours, e.g. 8.0 for 08:00:00
        /// </summary>
        /// <param name="answer">Response string from the microcontroller</param>
        /// <returns>Sidereal time currently set at the microcontroller</returns>
        private double processTimeResponse(String answer)
        {
            // This uses the same layout as the RA part of :GSP. Index 0 is skipped and an optional
            // space follows. The result is decimal hours, for example "=08:15:00.00" gives 8.25.
            int len = answer.Length;
            int pos = 1;

            if (answer[1] == ' ') pos = 2;

            // ***** Parse the time string

            // Read hour part
            int raH = 0;
            int raM = 0;
            int raS = 0;
            int raD = 0;

            pos = getDecimalFromAsciiSafe(answer, len, pos, ref raH);
            while (((answer[pos] == ':') || (answer[pos] == '.') || (answer[pos] == ' ')) && pos < len) pos++;
            pos = getDecimalFromAsciiSafe(answer, len, pos, ref raM);
            while (((answer[pos] == ':') || (answer[pos] == '.') || (answer[pos] == ' ')) && pos < len) pos++;
            pos = getDecimalFromAsciiSafe(answer, len, pos, ref raS);
            while (((answer[pos] == ':') || (answer[pos] == '.') || (answer[pos] == ' ')) && pos < len) pos++;
            pos = getDecimalFromAsciiSafe(answer, len, pos, ref raD);
            int leftover_hs = raH * 360000 + raM * 6000 + raS * 100 + raD; // 100*hundredths of a second
            return leftover_hs / 360000.0;

        }

        /// <summary>
        /// Processes the response of the :GOP command of the microcontroller.
        /// Interprets the response and stores the data in instance variables.
        /// </summary>
        /// <param name="answer">Response string from the microcontroller</param>
        private void processGeographicPositionResponse(String answer)
        {
            int len = answer.Length;
            int pos = 1;

            // The same flag is reused for latitude and then for longitude. A negative result means
            // south for latitude and west for longitude.
            bool southern = false; // Latitude is determined either by south/north or by negative values
            
            // The microcontroller prepended at least one character to the position data
            if (answer[1] == ' ') pos = 2;
            // After the leading character, a hemisphere letter (N/S) or a space may follow. Only
            // one of these is skipped.
            if ((answer[1] == 'N') || (answer[1] == 'n')) pos = 2;
            if ((answer[1] == 'S') || (answer[1] == 's'))
            {
                southern = true; // The mount is in the southern hemisphere
                pos = 2;
            }

            // ***** Parse the latitude string

            // Read degree part of latitude
            // The microcontroller uses different separators
            // so they have to be ignored.
            int decD = 0;
            int decM = 0;
            int decS = 0;
            int decProc = 0;

            pos = getDecimalFromAsciiSafe(answer, len, pos, ref decD);
            while (((answer[pos] == ':') || (answer[pos] == '.') || (answer[pos] == ' ')) && pos < len) pos++;
            pos = getDecimalFromAsciiSafe(answer, len, pos, ref decM);
            while (((answer[pos] == ':') || (answer[pos] == '.') || (answer[pos] == ' ')) && pos < len) pos++;
            pos = getDecimalFromAsciiSafe(answer, len, pos, ref decS);
            while (((answer[pos] == ':') || (answer[pos] == '.') || (answer[pos] == ' ')) && pos < len) pos++;
            pos = getDecimalFromAsciiSafe(answer, len, pos, ref decProc);
            // This uses the same scaling as the position reply, so "N48:15" gives 48*360000 +
            // 15*6000 = 17370000, which is 48.25°.
            int leftover_cs = decD * 360000 + decM * 6000 + decS * 100 + decProc; // 100*hundredths of a second
            if (southern) leftover_cs = -leftover_cs;
            receivedLatitude = leftover_cs / 360000.0;

            // Read separator between the latitude and longitude
            while (((answer[pos] == '/') || (answer[pos] == ';') || (answer[pos] == ' ')) && pos < len) pos++;

            // The flag is reset here, so the longitude sign depends only on the E/W letter after
            // the separator. With no letter, longitude is positive.
            southern = false;
            
            if ((answer[pos] == 'E') || (answer[pos] == 'e')) pos++;
            if ((answer[pos] == 'W') || (answer[pos] == 'w'))
            {
                southern = true;
                pos++;
            }

            // ***** Parse the longitude string

            // Read degree part of longitude
            decD = 0;
            decM = 0;
            decS = 0;
            decProc = 0;

            pos = getDecimalFromAsciiSafe(answer, len, pos, ref decD);
            while (((answer[pos] == ':') || (answer[pos] == '.') || (answer[pos] == ' ')) && pos < len) pos++;
            pos = getDecimalFromAsciiSafe(answer, len, pos, ref decM);
            while (((answer[pos] == ':') || (answer[pos] == '.') || (answer[pos] == ' ')) && pos < len) pos++;
            pos = getDecimalFromAsciiSafe(answer, len, pos, ref decS);
            while (((answer[pos] == ':') || (answer[pos] == '.') || (answer[pos] == ' ')) && pos < len) pos++;
            pos = getDecimalFromAsciiSafe(answer, len, pos, ref decProc);
            leftover_cs = decD * 360000 + decM * 6000 + decS * 100 + decProc; // 100*hundredths of a second
            if (southern) leftover_cs = -leftover_cs;
            receivedLongitude = leftover_cs / 360000.0;

        }


        /// <summary>
        /// Constructs a string which can be used by the microcontroller to set
        /// the Right Ascension and Declination of the mount.
        /// </summary>
        /// <param name="prefix">First part of the string. Usually the internal command which does the setting,
        /// i.e. either ":SST " for slewing, or ":SSP " for syncing.</param>
        /// <param name="raHours">Right Ascension to set as decimal hours</param>
        /// <param name="decDegs">Declination to set as decimal degrees</param>
        /// <returns>Constructed string</returns>
        private string constructRaDecPositionString(string prefix, double raHours, double decDegs)
        {
            // The angles are rounded to whole arc-seconds (RA in seconds of time, Dec in seconds
            // of arc), so the fraction sent is always ".00". Convert.ToInt32 rounds halves to
            // even. For example, RA 12.5 h gives 45000 s and is sent as "12:30:00.00".
            int raIn100Ths = Convert.ToInt32(raHours * 3600.0);
            int decIn100Ths = Convert.ToInt32(decDegs * 3600.0);

            StringBuilder objSb = new StringBuilder();

            if (prefix != null)
            {
                objSb.Append(prefix);
            };

            // This splits the total seconds into hh:mm:ss. Nothing wraps RA at 24 h, so a value
            // that rounds to 86400 s comes out as "24:00:00".
            int raIter = raIn100Ths;
            int raPart = raIter / 3600;
            raIter %= 3600;
            objSb.Append(raPart.ToString("00"));
            objSb.Append(':');
            raPart = raIter / 60;
            raIter %= 60;
            objSb.Append(raPart.ToString("00"));
            objSb.Append(':');
            objSb.Append(raIter.ToString("00"));
            objSb.Append(".00/");

            int decIter = decIn100Ths;
            // The sign is taken from the rounded value, so a tiny negative Dec that rounds to 0 is
            // sent without a minus. For example, Dec -0.5° gives -1800 s and is sent as
            // "-00:30:00.00#\n".
            if (decIter < 0)
            {
                decIter = -decIter;
                objSb.Append("-");
            };
            int decPart = decIter / 3600;
            decIter %= 3600;
            objSb.Append(decPart.ToString("00"));
            objSb.Append(':');
            decPart = decIter / 60;
            decIter %= 60;
            objSb.Append(decPart.ToString("00"));
            objSb.Append(':');
            objSb.Append(decIter.ToString("00"));
            // The "#\n" terminator ends every command sent with CommandString, because the reply
            // is read up to "\n".
            objSb.Append(".00#\n");
            
            return objSb.ToString();
        }

        private string constructSetDatetimeString(string prefix, DateTime currentUtcDateTime)
        {
            StringBuilder objSb = new StringBuilder();

            if (prefix != null)
            {
                objSb.Append(prefix);
            };

            // The date/time is sent as YYYY.MM.DD:hh.mm.ss, with each field zero-padded. The
            // caller passes UTC.
            objSb.Append(currentUtcDateTime.Year.ToString("0000"));
            objSb.Append('.');
            objSb.Append(currentUtcDateTime.Month.ToString("00"));
            objSb.Append('.');
            objSb.Append(currentUtcDateTime.Day.ToString("00"));
            objSb.Append(':');
            objSb.Append(currentUtcDateTime.Hour.ToString("00"));
            objSb.Append('.');
            objSb.Append(currentUtcDateTime.Minute.ToString("00"));
            objSb.Append('.');
            objSb.Append(currentUtcDateTime.Second.ToString("00"));
            objSb.Append("#\n");

            return objSb.ToString();
        }

        /// <summary>
        /// Constructs a string which can be used by the microcontroller to set
        /// the latitude and longitude of the telescope.
        /// </summary>
        /// <param name="prefix">Should be the internal command which does the setting,
        /// i.e. ":SOP ".</param>
        /// <param name="latitude">Latitude to set as decimal degrees</param>
        /// <param name="longitude">Longitude to set as decimal degrees</param>
        /// <returns>Constructed string</returns>
        private string constructGeographicPositionString(string prefix, double latitude, double longitude)
        {
            // Only degrees and whole minutes are sent. Leftover seconds are dropped by integer
            // division, not rounded. For example, latitude 48.2583 rounds to 173730 s and is sent
            // as "N48:15".
            int latIn100Ths = Convert.ToInt32(latitude * 3600.0);
            int longIn100Ths = Convert.ToInt32(longitude * 3600.0);

            StringBuilder objSb = new StringBuilder();

            if (prefix != null)
            {
                objSb.Append(prefix);
            };


            int latIter = latIn100Ths;
            // A zero or positive latitude is sent with "N", and a negative one with "S". The
            // hemisphere letter replaces a minus sign.
            if (latIter < 0)
            {
                latIter = -latIter;
                objSb.Append("S");  // We are in southern hemisphere
            }
            else
            {
                objSb.Append("N"); // We are in northern hemisphere
            };
            int latPart = latIter / 3600;
            latIter %= 3600;
            objSb.Append(latPart.ToString("00"));
            objSb.Append(':');
            latPart = latIter / 60;
            objSb.Append(latPart.ToString("00"));
            // The ';' separates latitude from longitude, matching the separators the :GOP parser
            // skips.
            objSb.Append(';');


            // A negative longitude is sent as "W" and a positive one as "E". For example, -11.5
            // gives "W11:30".
            int longIter = longIn100Ths;
            if (longIter < 0)
            {
                longIter = -longIter;
                objSb.Append("W"); // We are in western hemisphere
            }
            else
            {
                objSb.Append("E"); // We are in eastern hemisphere
            }
            int longPart = longIter / 3600;
            longIter %= 3600;
            objSb.Append(longPart.ToString("00"));
            objSb.Append(':');
            longPart = longIter / 60;
            objSb.Append(longPart.ToString("00"));
            objSb.Append("#\n");

            return objSb.ToString();
        }


        //
        // PUBLIC COM INTERFACE ITelescopeV3 IMPLEMENTATION
        //

              
        
        #region ITelescope Implementation
        /// <summary>
        /// Displays the Setup Dialog form.
        /// If the user clicks the OK button to dismiss the form, then
        /// the new settings are saved, otherwise the old values are reloaded.
        /// THIS IS THE ONLY PLACE WHERE SHOWING USER INTERFACE IS ALLOWED!
        /// </summary>
        public void SetupDialog()
        {
            // only show the setup dialog if not connected
            if (IsConnected)
                System.Windows.Forms.MessageBox.Show("Already connected, just press OK");
            else
            {
                using (SetupDialogForm F = new SetupDialogForm())
                {
                    var result = F.ShowDialog();
                    if (result == System.Windows.Forms.DialogResult.OK)
                    {
                        // The dialog is expected to have updated the static settings. They are
                        // written only on OK, and this instance does not reload them on cancel.
                        WriteProfile(); // Persist device configuration values to the ASCOM Profile store
                    }
                }
            }
        }

        public ArrayList SupportedActions
        {
            get
            {
                tl.LogMessage("SupportedActions Get", "Returning Actions arrayList");
                return actionsArrayList;
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            // Throw an ActionNotImplemented exception for all actions in this driver 
            throw new ActionNotImplementedException("Action " + actionName + " is not implemented by this driver (Via Action method).");
        }

        public void CommandBlind(string command, bool raw)
        {
            CheckConnected("CommandBlind");
            // Transmit the command without waiting for a reply
            this.objSerial.ClearBuffers();
            this.objSerial.Transmit(command);
            return;
        }

        public bool CommandBool(string command, bool raw)
        {
            tl.LogMessage("CommandBool", "Not implemented");
            throw new ASCOM.MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw)
        {
            // it's a good idea to put all the low level communication with the device here,
            // then all communication calls this function

            CheckConnected("CommandString");
            // Clear out the buffers
            this.objSerial.ClearBuffers();

            // Transmit a command and wait for the reply
            this.objSerial.Transmit(command);
            // This blocks until "\n" arrives or the serial receive timeout expires. The terminator
            // is included in the returned text.
            return this.objSerial.ReceiveTerminated("\n");
        }
        
        public void Dispose()
        {
            // Clean up the tracelogger and util objects
            tl.Enabled = false;
            // Only the logger and utility objects are released here. The serial object is left to
            // the Connected setter.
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
                // Setting the current state again is a no-op, so a second connect does not reopen
                // the port.
                if (value == IsConnected)
                    return;

                if (value)
                {
                    var baudSpeed = "9600";
                    if (optBaud115200)
                    {
                        baudSpeed = "115200";
                    };
                    tl.LogMessage("Connected Set", "Connecting to port " + comPort + "  Baud rate:" + baudSpeed);

                    objSerial = new Serial();
                    objSerial.PortName = comPort;

                    if (optBaud115200)
                    {
                        objSerial.Speed = SerialSpeed.ps115200;
                    }
                    else
                    {
                        objSerial.Speed = SerialSpeed.ps9600; // Use 9600 by default in this case
                    };

                    // This receive timeout is in seconds and bounds every CommandString wait.
                    objSerial.ReceiveTimeout = 3;

                   // Connect to controller
                    try
                    {
                        // This must be true before the first CommandString, because CheckConnected
                        // throws otherwise. It is reset only in the IOException path.
                        connectedState = true;
                        objSerial.Connected = true;

                        // Wait until controller is warming up
                        System.Threading.Thread.Sleep(500);
                        
                        // The version reply is only logged. Its content does not affect the
                        // connection.
                        var answer = CommandString(":GVH#\n", true);
                        tl.LogMessage("Initializing","Reply to :GVH command:"+answer);

                        // Autoset date/time if set in configuration dialog
                        if (autoSetTimeAfterConnect)
                        {
                            DateTime updatedtime = DateTime.UtcNow;
                            var cmd = constructSetDatetimeString(":STU ", updatedtime);
                            answer = CommandString(cmd, true);
                            tl.LogMessage("Initializing", "Set UTC time:" + cmd + " Answer:" + answer);
                        }

                        // Autounpark if set in configuration dialog
                        if (autoUnparkAfterConnect)
                        {
                            answer = CommandString(":IP#\n", true);
                            tl.LogMessage("Initializing", "Unparking telescope. Answer:" + answer);
                        }

                        // Autosync to encoders after connect 
                        if (autoSynchToEncoders)
                        {
                            answer = CommandString(":IE#\n", true);
                            tl.LogMessage("Initializing", "Sync to absolute encoders. Reply from controller:" + answer);
                        }

                        // Autostart tracking after connect
                        if (autoStartTrack)
                        {
                            answer = CommandString(":SSR S#\n", true);
                            tl.LogMessage("Initializing", "Start sidereal tracking. Reply from controller:" + answer);
                        }

                    }
                    catch (System.IO.IOException ex)
                    {
                        tl.LogMessage("Connected Set", "Cannot connect to port " + comPort);
                        connectedState = false;
                        throw new ASCOM.DriverException(ex.Message, ex);
                    };
                }
                else
                {
                    // The flag is cleared before the port closes. A failure in ClearBuffers
                    // therefore still leaves the driver reporting disconnected.
                    connectedState = false;
                    tl.LogMessage("Connected Set", "Disconnecting from port " + comPort);
                    objSerial.ClearBuffers();
                    objSerial.Connected = false;
                };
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
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverInfo = "Information about the driver itself. Version: " + String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                tl.LogMessage("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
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
                // This reports interface version 3 to match ITelescopeV3.
                return Convert.ToInt16("3");
            }
        }

        public string Name
        {
            get
            {
                string name = "GarneNix MC3 Driver 1.0 beta 4";
                tl.LogMessage("Name Get", name);
                return name;
            }
        }
        #endregion

        #region ITelescope Implementation

        public void AbortSlew()
        {
            string cmd = ":Q#";
            string answer = CommandString(cmd, true);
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
                return 0.0;
            }
        }

        public double ApertureArea
        {
            get
            {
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
                // Serial command ":GSS#" returns the current status of the telescope
                var answer = CommandString(":GSS#\n", true);
                tl.LogMessage("Telescope state answer", answer);

                // The telescope is in PARK state if the second character of the answer is a "P" or "p"
                if (((answer[1] == 'P') || (answer[1] == 'p')))
                {
                    return true;
                }
                else
                {
                    return false;
                }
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
                tl.LogMessage("CanFindHome", "Get - " + false.ToString());
                return false;
            }
        }

        public bool CanMoveAxis(TelescopeAxes Axis)
        {
            tl.LogMessage("CanMoveAxis", "Get - " + Axis.ToString());
            switch (Axis)
            {
                case TelescopeAxes.axisPrimary: return true; // Right ascension
                case TelescopeAxes.axisSecondary: return true; // Declination
                case TelescopeAxes.axisTertiary: return false;
                // Values outside the three defined axes are rejected.
                default: throw new ASCOM.InvalidValueException("CanMoveAxis", Axis.ToString(), "0 to 2");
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
                // Dec is re-read only after a slew clears decIsKnown. Otherwise the value from the
                // last :GSP, which may come from a RightAscension read, is returned.
                if ( !decIsKnown )
                {
                    // Serial command ":GSP" returns the position of the telescope
                    var answer = CommandString(":GSP#\n", true);
                    tl.LogMessage("Telescope position answer", answer);
                    processTelescopePositionResponse(answer);
                    decIsKnown = true;
                }
                return receivedDec;
            }
        }

        public double DeclinationRate
        {
            get
            {
                double declinationRate = 0;

                tl.LogMessage("DeclinationRate", "Get - TODO: Revisit");
                return declinationRate;
            }
            set
            {
            }
        }

        public PierSide DestinationSideOfPier(double RightAscension, double Declination)
        {
            // Our mount does not support pier side transition for slews or syncs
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
                // Coordinates sent and received are treated as topocentric, with no conversion in
                // this driver.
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
                return false;

            }
        }

        public void MoveAxis(TelescopeAxes Axis, double Rate)
        {
            tl.LogMessage("moveAxis called", "Rate: " + Rate);
            // Rate is in degrees per second. Multiplying by 24000 gives steps where 100 is about
            // sidereal rate. For example, 0.004178°/s gives 100.
            int slewRateIn4ths = Convert.ToInt32(Rate*24000.0);
            int absSlewRateIn4ths = slewRateIn4ths;
            int slewDirection = 1;
            if (absSlewRateIn4ths < 0)
            {
                absSlewRateIn4ths = -absSlewRateIn4ths;
                slewDirection = -1;
            };
            tl.LogMessage("moveAxis called", "absSlowVelocity:" + absSlewRateIn4ths);
            // Below 200 (under 0.00833°/s), the slow multiplier steps are used. From 200 up, the
            // rate is sent directly.
            if (absSlewRateIn4ths < 200)
            {
                // Slow speed mode
                tl.LogMessage("moveAxis called", "slow velocity mode");
                // This default applies from 183 to 199, where no smaller step matches.
                var cmd = ":SSV 2#\n";
                // If it is moving, select the speed step matching the requested rate
                if (absSlewRateIn4ths >= 12)
                {
                    // The bands centre on quarter steps. For example, 50 (about 0.002°/s) falls in
                    // 37..66 and selects 0.5.
                    if (absSlewRateIn4ths < 37)
                    {
                        cmd = ":SSV 0.25#\n";
                    }
                    else if (absSlewRateIn4ths < 67)
                    {
                        cmd = ":SSV 0.5#\n";
                    }
                    else if (absSlewRateIn4ths < 83)
                    {
                        cmd = ":SSV 0.75#\n";
                    }
                    else if (absSlewRateIn4ths < 112)
                    {
                        cmd = ":SSV 1#\n";
                    }
                    else if (absSlewRateIn4ths < 137)
                    {
                        cmd = ":SSV 1.25#\n";
                    }
                    else if (absSlewRateIn4ths < 167)
                    {
                        cmd = ":SSV 1.5#\n";
                    }
                    else if (absSlewRateIn4ths < 183)
                    {
                        cmd = ":SSV 1.75#\n";
                    }

                }
                else
                {
                    // Otherwise, issue a :Qn (North) or :Qw (West) command to stop movement,
                    // and turn off moving
                    String answer;
                    // For the tertiary axis, no stop command is sent.
                    if (Axis == TelescopeAxes.axisPrimary)
                    {
                        answer = CommandString(":Qw#\n", true);
                    }
                    else if (Axis == TelescopeAxes.axisSecondary)
                    {
                        answer = CommandString(":Qn#\n", true);
                    };
                    // Well obviously, there is no change in the speed, no need to issue a speed change command
                    return;
                };

                String reply = CommandString(cmd, true);
                prevVelocity = 0; // the fast speed must be sent again after a low one
                tl.LogMessage("Set low speed", cmd);
            }
            else
            {
                // Fast speed mode, straightforward
                // The speed is only set when it is different from the previous one.

                int holdV = Convert.ToInt32(Rate*240.0);
                if (holdV != 0)
                {
                    // The speed command is skipped when it equals the last fast speed sent.
                    if (prevVelocity != holdV)
                    {
                        prevVelocity = holdV;

                        int holdVabs = holdV;
                        if (holdVabs < 0) holdVabs = -holdVabs;

                        var cmd = ":SSV " + holdVabs + "#";
                        String answer = CommandString(cmd, true);
                        tl.LogMessage("Set high speed", cmd);
                    }
                };
            };
            // Movement is started after the speed is set. A negative rate moves east or north, and
            // a positive one west or south. The tertiary axis only gets a speed command.
            if (Axis == TelescopeAxes.axisPrimary) // Right ascension
            {
                if (slewDirection < 0) // Move to east
                {
                    CommandBlind(":Me#", true);
                }
                else if (slewDirection > 0) // Move to west
                {
                    CommandBlind(":Mw#", true);
                };
            }
            else if (Axis == TelescopeAxes.axisSecondary) // Declination
            {
                if (slewDirection < 0) // Move north
                {
                    CommandBlind(":Mn#", true);
                }
                else if (slewDirection > 0) // Move south
                {
                    CommandBlind(":Ms#", true);
                };
            };

        }

        public void Park()
        {
            // Go to ascom park point
            string cmd = ":MTP#";
            // No reply is read. AtPark shows completion, because this only starts the move.
            CommandBlind(cmd, true);
            tl.LogMessage("Park", "Send telescope to the park position");

        }

        public void PulseGuide(GuideDirections Direction, int duration)
        {
            tl.LogMessage("PulseGuide", "Duration: " + duration);

            string cmd;
            char directionSign = ' ';

            // A direction outside the four known values sends nothing.
            if (Direction == GuideDirections.guideNorth)
            {
                directionSign = 'N';
            }
            else if (Direction == GuideDirections.guideSouth)
            {
                directionSign = 'S';
            }
            else if (Direction == GuideDirections.guideEast)
            {
                directionSign = 'E';
            }
            else if (Direction == GuideDirections.guideWest)
            {
                directionSign = 'W';
            };

            if (directionSign != ' ')
            {
                // The duration is passed through unchanged in milliseconds, for example ":MGTN
                // 500#". No reply is read and IsPulseGuiding always reports false.
                cmd = ":MGT" + directionSign + " " + duration + "#";
                tl.LogMessage("PulseGuide", cmd);
                CommandBlind(cmd, true);
            };
        }

        public double RightAscension
        {
            get
            {
                tl.LogMessage("RightAscension", "get");

                // Serial command ":GSP" returns the position of the telescope
                var answer = CommandString(":GSP#\n", true);
                tl.LogMessage("Telescope position answer", answer);

                processTelescopePositionResponse(answer);
                return receivedRa;
            }
        }

        public double RightAscensionRate
        {
            get
            {
                double rightAscensionRate = 1.0;

                tl.LogMessage("RightAscensionRate", "Get - " + rightAscensionRate.ToString());
                return rightAscensionRate;
            }
            set
            {
            }
        }
        public void SetPark()
        {
            // When suppressed, no command is sent and no exception is raised, so callers see
            // success.
            if (supressDefinePark)
            {
                tl.LogMessage("SetPark Set: ", "Supressed, as it is disabled on the setup screen.");
            }
            else
            {
                // Mark the current position as park point
                var answer = CommandString(":SPP#\n", true);
                tl.LogMessage("SetPark", "Current position marked as park position.");
            }
        }

        public PierSide SideOfPier
        {
            get
            {
                var answer = CommandString(":GMF#\n", true);
                tl.LogMessage("SideOfPier getter: ", answer);
                // The pier side is read as '=' followed by E or W. Anything else gives
                // pierUnknown.
                if (answer[0] == '=')
                {
                    if ((answer[1] == 'e') || (answer[1] == 'E'))
                    {
                        return PierSide.pierEast;
                    }
                    else if ((answer[1] == 'w') || (answer[1] == 'W'))
                    {
                        return PierSide.pierWest;
                    };
                };
                return PierSide.pierUnknown;
            }
            set
            {
                // Our mount does not support pier side transition for slews or syncs
            }
        }

        public double SiderealTime
        {
            get
            {
                // Serial command ":GTS" should return value of sidereal time at the position
                var answer = CommandString(":GTS#\n", true);
                tl.LogMessage("Sidereal time answer", answer);

                return processTimeResponse(answer);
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
                // Serial command ":GOP" should return geographical position of the telescope
                var answer = CommandString(":GOP#\n", true);
                tl.LogMessage("Geographic position answer", answer);
                processGeographicPositionResponse(answer);
                return receivedLatitude;
            }

            set
            {
                // Latitude is set together with longitude with command ":SOP NDD:MM;EDD:MM#"
                if (supressSetGeoPosition)
                {
                    tl.LogMessage("SiteLatitude Set: ", "Supressed, as it disabled on the setup screen.");
                }
                else
                {
                    // Nothing is sent until both latitude and longitude have been set at least
                    // once, because :SOP carries both. After that, each set resends the pair.
                    newLatitude = value;
                    newLatitudeSet = true;
                    if (newLongitudeSet)
                    {
                        var cmd = constructGeographicPositionString(":SOP ", newLatitude, newLongitude);
                        var answer = CommandString(cmd, true);
                        tl.LogMessage("SiteLatitude Set: ", cmd);
                    }
                    else
                    {
                        tl.LogMessage("SiteLatitude Set: ", "but Longitude is not known.");
                    };
                }
            }
        }

        public double SiteLongitude
        {
            get
            {
                // Longitude is read from the mount once per instance. The setters do not clear
                // this flag, so later gets return the first value read.
                if (!longitudeIsKnown)
                {
                    // Serial command ":GOP" should return geographical position of the telescope
                    var answer = CommandString(":GOP#\n", true);
                    tl.LogMessage("Geographic position answer", answer);
                    processGeographicPositionResponse(answer);
                    longitudeIsKnown = true;
                }
                return receivedLongitude;
            }

            set
            {
                // Longitude is set together with latitude with command ":SOP NDD:MM;EDD:MM#"
                if (supressSetGeoPosition)
                {
                    tl.LogMessage("SiteLongitude Set: ", "Supressed, as it disabled on the setup screen.");
                }
                else
                {
                    // This is the mirror of the latitude setter. :SOP is sent only once latitude
                    // has also been given.
                    newLongitude = value;
                    newLongitudeSet = true;
                    if (newLatitudeSet)
                    {
                        var cmd = constructGeographicPositionString(":SOP ", newLatitude, newLongitude);
                        var answer = CommandString(cmd, true);
                        tl.LogMessage("SiteLongitude Set: ", cmd);
                    }
                    else
                    {
                        tl.LogMessage("SiteLongitude Set: ", "but Latitude is not known.");
                    };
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
            

            // The target is loaded with :SST and then :MTS starts the slew. Both wait for a reply,
            // but neither waits for the slew to end, so this behaves the same as the async form.
            var cmd = constructRaDecPositionString(":SST ", rightAscension, declination);
            tl.LogMessage("SlewToCoordinates", cmd);
            var answer = CommandString(cmd, true);
            answer = CommandString(":MTS#\n", true);
            // This forces the next Declination get to query the mount instead of returning the
            // pre-slew value.
            decIsKnown = false; // When position has been slewed to, get the new declination value

        }

        public void SlewToCoordinatesAsync(double rightAscension, double declination)
        {
            // Note: the mount does not support asynchronous slewing, but some clients require asynchronous to
            // be available.

            tl.LogMessage("SlewToCoordinatesAsync", "rightAscension(hours)=" + rightAscension + " declination(degrees)=" + declination);

            var cmd = constructRaDecPositionString(":SST ", rightAscension, declination);
            tl.LogMessage("SlewToCoordinatesAsync", cmd);
            var answer = CommandString(cmd, true);
 
            answer = CommandString(":MTS#\n", true);
            decIsKnown = false; // When position has been slewed to, get the new declination value
        }

        public void SlewToTarget()
        {
            tl.LogMessage("SlewToTarget", "rightAscension(hours)=" + targetRa + " declination(degrees)=" + targetDec);
            
            // This uses the last TargetRightAscension/TargetDeclination set. Both start at 0 after
            // construction.
            var cmd = constructRaDecPositionString(":SST ",targetRa, targetDec);
            tl.LogMessage("SlewToTarget", cmd);
            var answer = CommandString(cmd, true);
            answer = CommandString(":MTS#\n", true);
            decIsKnown = false; // When position has been slewed to, get the new declination value
        }

        public void SlewToTargetAsync()
        {
            tl.LogMessage("SlewToTargetAsync", "rightAscension(hours)=" + targetRa + " declination(degrees)=" + targetDec);
            
            var cmd = constructRaDecPositionString(":SST ", targetRa, targetDec);
            tl.LogMessage("SlewToTargetAsync", cmd);
            var answer = CommandString(cmd, true);
            answer = CommandString(":MTS#\n", true);
            decIsKnown = false; // When position has been slewed to, get the new declination value
        }

        public bool Slewing
        {
            // Note. It would be possible to tell whether the mount is slewing to a target or at
            // a fixed speed. Instead it is assumed that any slewing is to the target.
            get
            {

                // Serial command ":GSS" returns the current status of the telescope
                var answer = CommandString(":GSS#\n", true);
                tl.LogMessage("Slewing getter: ", answer);

                // The status letter is at index 1. M (manual), G (goto) and K (anti-backlash after
                // a slew) count as slewing. The reply must have at least two characters.
                var ch = answer[1];

                // The mount is slewing when the buttons have been pressed for manual slewing
                // or the drive is autoslewing to a target.
                if ((ch == 'M') || (ch == 'm')) return true;
                if ((ch == 'G') || (ch == 'g')) return true;

                // Additionally, the mount has an anti-backlash system which is triggered every time a slew is completed
                if ((ch == 'K') || (ch == 'k')) return true;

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
            tl.LogMessage("SyncToTarget", "rightAscension(hours)=" + rightAscension + " declination(degrees)=" + declination);

            // :SSP defines the current position as these coordinates. No motion follows, and the
            // cached Dec is not cleared.
            var cmd = constructRaDecPositionString(":SSP ",rightAscension, declination);
            tl.LogMessage("SyncToCoordinates", cmd);
            var answer = CommandString(cmd, true);
        }
        
        public void SyncToTarget()
        {
            tl.LogMessage("SyncToTarget", "rightAscension(hours)=" + targetRa + " declination(degrees)=" + targetDec);
            
            var cmd = constructRaDecPositionString(":SSP ", targetRa, targetDec);
            tl.LogMessage("SyncToTarget", cmd);
            var answer = CommandString(cmd, true);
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
                targetRa = value;
                tl.LogMessage("TargetRightAscension Set", "rightAscension(hours)=" + targetRa);
            }
        }

        public bool Tracking
        {
            get
            {
                // Serial command ":GSS" should return a value starting with an = if the current status 
                // is Tracking. This value at the second position should be a T
                var answer = CommandString(":GSS#\n", true);


                // Tracking is reported only for a reply starting with '=' followed by T or t. Any
                // other reply gives false.
                if (answer[0] == '=')
                {
                    if ((answer[1] == 't') || (answer[1] == 'T'))
                    {
                        tl.LogMessage("Tracking getter: ", "true");
                        return true;
                    };
                };

                tl.LogMessage("Tracking getter: ", "false");
                return false;
            }
            set
            {
                string answer;
                if (value)
                {
                    // Enable star tracking
                    answer = CommandString(":SSR S#\n", true);
                }
                else
                {
                    // Disable star tracking
                    answer = CommandString(":SSR N#\n", true);
                };
                tl.LogMessage("Tracking Set", "value:" + value);
            }
        }

        public DriveRates TrackingRate
        {
            get
            {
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
                // Each rate is logged, and the same enumerable is then returned to the caller.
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

                // Serial command ":GTU#" should return value of UTC time
                var answer = CommandString(":GTU#\n", true);

                tl.LogMessage("UTCDate getter: ", answer);

                return DateTime.UtcNow;
            }
            set
            {
                // If supressing the set of time/date, do not set devices internal time
                if (supressSetTime)
                {
                    tl.LogMessage("UTCDate Set: ", "Supressed, as it disabled on the setup screen.");
                }
                else
                {
                    // Even when not suppressed, the value is not sent to the mount. The time is
                    // sent only by the auto-set on connect.
                    tl.LogMessage("UTCDate Set", "Not implemented");
                }
            }
        }

        public void Unpark()
        {
            // When suppressed, the call returns silently. Otherwise :IP is sent without reading a
            // reply.
            if (supressUnpark)
            {
                tl.LogMessage("Unpark: ", "Supressed, as it disabled on the setup screen.");
            }
            else
            {
                // Unpark command flips the tracking bits and goes to the zero-position
                string cmd = ":IP#";
                CommandBlind(cmd, true);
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
                return connectedState;
            }
        }


        /// <summary>
        /// Use this function to throw an exception if we aren't connected to the hardware
        /// </summary>
        /// <param name="message"></param>
        private void CheckConnected(string message)
        {
            // Only CommandString and CommandBlind call this, so every serial command requires a
            // prior connect.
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
            using (ASCOM.Utilities.Profile driverProfile = new ASCOM.Utilities.Profile())
            {
                driverProfile.DeviceType = "Telescope";
                // Read the configuration which determines whether any additional tracing should be produced
                traceState = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, string.Empty, traceStateDefault));
                // // Read the configuration for the name of the COM port
                comPort = driverProfile.GetValue(driverID, comPortProfileName, string.Empty, comPortDefault);
                // // Read the configuration for the baud rate
                var btmpBaud = driverProfile.GetValue(driverID, comBaudRateProfileName, string.Empty, "9600");
                optBaud115200 = false;
                // Any stored baud other than exactly "115200" selects 9600.
                if (btmpBaud != null)
                {
                    if (btmpBaud.Equals("115200"))
                    {
                        optBaud115200 = true;
                    };
                };
                // Read autoset date time
                autoSetTimeAfterConnect = Convert.ToBoolean(driverProfile.GetValue(driverID, autoSetTimeAfterConnectProfileName, string.Empty, autoSetTimeAfterConnectDefault));
                // Read autounpark
                autoUnparkAfterConnect = Convert.ToBoolean(driverProfile.GetValue(driverID, autoUnparkAfterConnectProfileName, string.Empty, autoUnparkAfterConnectDefault));
                // Read sync to encoders
                autoSynchToEncoders = Convert.ToBoolean(driverProfile.GetValue(driverID, autoSyncToEncodersAfterConnectProfileName, string.Empty, autoSyncToEncodersAfterConnectDefault));
                // Read startup tracking
                autoStartTrack = Convert.ToBoolean(driverProfile.GetValue(driverID, autoStartTrackAfterConnectProfileName, string.Empty, autoStartTrackAfterConnectDefault));
                // Read setting of supresses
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
            using (ASCOM.Utilities.Profile driverProfile = new ASCOM.Utilities.Profile())
            {
                driverProfile.DeviceType = "Telescope";
                driverProfile.WriteValue(driverID, traceStateProfileName, traceState.ToString());
                // comPort must be non-null here, which holds after ReadProfile because a default
                // is supplied.
                driverProfile.WriteValue(driverID, comPortProfileName, comPort.ToString());
                // Only the two supported rates are stored, keeping ReadProfile's "115200" test
                // symmetric.
                if (optBaud115200)
                {
                    driverProfile.WriteValue(driverID, comBaudRateProfileName, "115200");
                }
                else
                {
                    driverProfile.WriteValue(driverID, comBaudRateProfileName, "9600");
                };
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
