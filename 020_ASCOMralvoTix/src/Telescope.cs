/*
 * Implements the ASCOM ITelescopeV3 interface as a COM-visible driver that never opens a port
 * itself: it exchanges all data with a separately running control program through keys in the
 * ASCOM Profile store. Commands are written into a numbered mailbox by AddCommand, and replies are
 * polled from a matching key; position, park, home and tracking state are read from Profile keys
 * such as RA, Dec, Alt and Parked. Setting Connected to true comes first: it starts the control
 * program if none is running, counts the connection, and waits for an Alive flag and a model
 * number. That model number then switches alt-az or equatorial handling across the class. Slews
 * and parks send set-target commands followed by a move command, and the blocking variants spin on
 * Slewing or AtPark.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Reflection;

using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;
using ASCOM.ralvoTix;

namespace ASCOM.ralvoTix
{
    /// <summary>
    /// COM identity used when the class is registered for interop; together with DriverID it is how
    /// ASCOM clients create this driver.
    /// </summary>
    [Guid("8eb9f523-aae0-4f50-81de-40048db641cd")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class Telescope : ITelescopeV3
    {
        /// <summary>
        /// Profile key under which every shared value and the command mailbox are stored, and the
        /// ID registered with the Chooser.
        /// </summary>
        private const string DriverID = "ASCOM.ralvoTix.Telescope";
        private const string driverDescription = "ralvoTix Mount .NET ASCOM Driver"; //Short driver description - visible to user; it will be used in the "Choose ASCOM Device" window

        //Driver internal variables for the mount
        private const string NotConnectedString = "Cannot connect to COM port!";
        /// <summary>
        /// Appended directly to a member name, so messages read like "DeclinationRate" followed by
        /// this text with no space between them.
        /// </summary>
        private const string NotImplementedString = "is not supported by this mount.";
        private const string InvalidValueString = "Invalid value has been set in";
        private const string ParkedString = " after parked!";

        /// <summary>
        /// Degrees per radian; the code divides by it to convert degrees to radians for Math calls
        /// and multiplies by it to convert back.
        /// </summary>
        private const double ArcToAngle = 180.0 / Math.PI;
        /// <summary>
        /// Reply timeout for AddCommand in milliseconds, also used as the minimum age before the
        /// site latitude and longitude are requested again.
        /// </summary>
        private const int CommandInterval = 1010; //ms
        
        /// <summary>
        /// One AxisRates per TelescopeAxes value, indexed by the enum's integer value in
        /// AxisRates().
        /// </summary>
        private readonly AxisRates[] _axisRates; //Axis rates object

        /// <summary>
        /// Created anew on each SetupDialog call.
        /// </summary>
        SetupDialogForm FormSetupDialog;
        Utilities.Profile Profile;

        /// <summary>
        /// Scratch interval shared by Delay, AddCommand, Connected, Slewing and IsPulseGuiding;
        /// each method overwrites it before reading it.
        /// </summary>
        TimeSpan Elapse;
        /// <summary>
        /// Start time of the current Delay busy-wait.
        /// </summary>
        DateTime CommandDelay;
        /// <summary>
        /// Start time of the current reply wait in AddCommand or the Alive wait in Connected.
        /// </summary>
        DateTime ReceivingTimeout;
        
        /// <summary>
        /// Reply text of the last waiting AddCommand call; it stays empty when the reply times out.
        /// </summary>
        string Received;
        /// <summary>
        /// Program Files folder, preferring the 32-bit location, used to build the path of the
        /// control program started by Connected.
        /// </summary>
        string ProgramFiles;
        /// <summary>
        /// Scratch sign character ('+' or '-') shared by every command formatter that sends a
        /// signed angle.
        /// </summary>
        char cSign;

        /// <summary>
        /// Settle time in seconds that Slewing adds after motion stops; 0 disables settling.
        /// </summary>
        int SlewSettleSec;
        /// <summary>
        /// 0 when no goto is being tracked, 1 after an RA/Dec goto and 2 after an alt-az goto on
        /// model 46; Slewing uses it to compare the current position against the target.
        /// </summary>
        int SlewCommandIssued;
        
        /// <summary>
        /// Cached result of the last Connected check.
        /// </summary>
        bool Linked;
        /// <summary>
        /// True until Connected is set to true, and set again on disconnect or when the Alive wait
        /// fails; while true, the Connected getter returns false without checking anything.
        /// </summary>
        bool Disconnect;
        bool RAreadable;
        /// <summary>
        /// Set by the TargetDeclination setter; while false the getter throws ValueNotSetException,
        /// and so do SlewToTargetAsync and SyncToTarget.
        /// </summary>
        bool DECreadable;
        /// <summary>
        /// Result of the previous Slewing call, used to detect the moment a slew stops so the
        /// settle window can begin.
        /// </summary>
        bool Lastslewing;
        
        /// <summary>
        /// When the settle window began; Slewing stays true for SlewSettleSec seconds after this.
        /// </summary>
        DateTime StartSlewSettle;
        /// <summary>
        /// True from the start of a settle window until the next slew command clears it, so the
        /// window runs only once per slew.
        /// </summary>
        bool SlewSettling;
        /// <summary>
        /// Time the current pulse-guide move ends; IsPulseGuiding is true until then.
        /// </summary>
        DateTime EndPulseGuiding;

        /// <summary>
        /// Mount model number read from the Profile "Model" key. It is static, so every instance in
        /// the process shares it, and each constructor resets it to 0. The value 46 switches many
        /// members to alt-az behaviour.
        /// </summary>
        internal static int model;

        /// <summary>
        /// Julian date most recently read from the Profile "JD" key.
        /// </summary>
        double JDNow;
        double TargetAlt;
        double TargetAzi;
        /// <summary>
        /// Target fields hold the last goto target: RA in hours, Dec and Alt/Azi in degrees.
        /// Slewing compares the current position against them.
        /// </summary>
        double TargetRA;
        double TargetDec;
        /// <summary>
        /// Park position in degrees, set by SetPark; it starts at 0/0 and is held only by this
        /// instance, not stored in the Profile.
        /// </summary>
        double ParkingAlt;
        double ParkingAzi;
        /// <summary>
        /// Output of RADec: RA in hours (0 to 24) and Dec in degrees.
        /// </summary>
        double RA;
        double Dec;

        //
        // Constructor - Must be public for COM registration!
        //
        public Telescope()
        {
            // Index order must match the TelescopeAxes values (primary 0, secondary 1, tertiary 2)
            // because AxisRates() indexes this array with the enum.
            _axisRates = new AxisRates[3] { new AxisRates(TelescopeAxes.axisPrimary), new AxisRates(TelescopeAxes.axisSecondary),
                                            new AxisRates(TelescopeAxes.axisTertiary) };

            SlewSettleSec = 0;
            ParkingAlt = 0.0;
            ParkingAzi = 0.0;
            SlewSettling = false;
            SlewCommandIssued = 0;
            StartSlewSettle = DateTime.MinValue;
            EndPulseGuiding = DateTime.MinValue;

            // Every later Profile read and write in this class goes through this object under
            // DriverID, so DeviceType must be set before any of them.
            Profile = new Utilities.Profile();
            Profile.DeviceType = "Telescope";
            model = 0;
            // The driver starts disconnected, so Connected reads false until a client sets it to
            // true.
            Disconnect = true;

            // Tries the 32-bit Program Files folder first; on systems where that path is empty it
            // falls back to the plain Program Files folder.
            ProgramFiles = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86);
            if (String.IsNullOrEmpty(ProgramFiles))
                ProgramFiles = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);
        }

        //
        // PUBLIC COM INTERFACE ITelescopeV3 IMPLEMENTATION
        //

        #region Common properties and methods.

        /// <summary>
        /// Registers or unregisters the driver with ASCOM.
        /// </summary>
        /// <param name="bRegister">If set to <c>true</c> registration done,
        /// otherwise unregisteration done.</param>
        private static void RegUnregASCOM(bool bRegister)
        {
            // A separate Profile is created here because the method is static and runs during COM
            // registration, without a driver instance.
            using (var P = new ASCOM.Utilities.Profile())
            {
                P.DeviceType = "Telescope";
                if (bRegister)
                {
                    // Adds DriverID with its description to the Telescope device type in the ASCOM
                    // Profile; clients list drivers from this entry.
                    P.Register(DriverID, driverDescription);
                }
                else
                {
                    P.Unregister(DriverID);
                }
            }
        }

        /// <summary>
        /// This function registers the driver with the ASCOM Chooser and
        /// is called automatically whenever this class is registered for
        /// COM Interop.
        /// </summary>
        /// <param name="t"></param>
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            // Runs when the assembly is registered for COM; t is unused because only this one
            // driver ID is registered.
            RegUnregASCOM(true);
        }

        /// <summary>
        /// This function unregisters the driver from the ASCOM Chooser and
        /// is called automatically whenever this class is unregistered from
        /// COM Interop.
        /// </summary>
        /// <param name="t"></param>
        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            // Runs when the assembly is unregistered; it removes the same DriverID entry.
            RegUnregASCOM(false);
        }

        /// <summary>
        /// Julian date for a Gregorian calendar date, where d is the day plus a fraction of a day.
        /// Example: y=2000, m=1, d=1.5 gives a=20 and b=-13; the month becomes 13 in year 1999;
        /// then 2452653 + 428 + 1.5 - 13 - 1524.5 = 2451545.0. The century correction b is computed
        /// from the year as passed in, before January and February are moved to months 13 and 14 of
        /// the previous year.
        /// </summary>
        internal double JD(int y, int m, double d)
        {
            int a = y / 100;
            int b = 2 - a + a / 4;

            if (m < 3)
            {
                m = m + 12;
                y = y - 1;
            }
            return (int)(365.25 * (y + 4716)) + (int)(30.6001 * (m + 1)) + d + b - 1524.5;
        }
        
        /// <summary>
        /// Busy-waits on the wall clock for DelayTime milliseconds, using the shared CommandDelay
        /// and Elapse fields; the thread is held the whole time.
        /// </summary>
        private void Delay(int DelayTime)
        {
            CommandDelay = DateTime.Now;
            Elapse = DateTime.Now - CommandDelay;
            while (Elapse.TotalMilliseconds < DelayTime) Elapse = DateTime.Now - CommandDelay;
        }

        /// <summary>
        /// Converts azimuth A and altitude h in degrees to equatorial coordinates, storing the
        /// results in the RA and Dec fields. It reads SiteLatitude and SiderealTime, and each of
        /// those may send a refresh request.
        /// </summary>
        private void RADec(double A, double h)
        {
            double t;
            // Adds 180 degrees to the azimuth so the formulas below, which measure azimuth from
            // south, receive a north-based azimuth.
            double AZ = A + 180.0;

            double H = h;
            double L = SiteLatitude;
            // Within 0.0001 degree of the zenith or nadir, Tan(H) grows without bound, so the hour
            // angle t is fixed at 0 there.
            if (H > 89.9999 || H < -89.9999)
                t = 0.0;
            else
                t = Math.Atan2(Math.Sin(AZ / ArcToAngle), Math.Cos(AZ / ArcToAngle) * Math.Sin(L / ArcToAngle) + Math.Tan(H / ArcToAngle) * Math.Cos(L / ArcToAngle)) * ArcToAngle;
            // Standard spherical-astronomy relation sin(Dec) = sin(lat)·sin(alt) −
            // cos(lat)·cos(alt)·cos(AZ), with AZ measured from south.
            Dec = Math.Asin(Math.Sin(L / ArcToAngle) * Math.Sin(H / ArcToAngle) - Math.Cos(L / ArcToAngle) * Math.Cos(H / ArcToAngle) * Math.Cos(AZ / ArcToAngle)) * ArcToAngle;
            // The hour angle t is in degrees, so dividing by 15 gives hours, and RA = local
            // sidereal time − hour angle.
            RA = SiderealTime - t / 15.0;
            // Wraps RA into [0, 24); for example, -1.5 h becomes 22.5 h.
            RA -= Math.Floor(RA / 24.0) * 24.0;
        }
        #endregion

        #region ITelescope Implementation

        /// <summary>
        /// Queues a command in a Profile mailbox. "Pos" is a running counter, and the slot suffix
        /// is its last two decimal digits (position 7 gives "07", 123 gives "23"), so slots repeat
        /// every 100 commands. The command, the length value and an emptied reply key are written
        /// under that suffix. When waiting is true, it polls the reply key every 10 ms and leaves
        /// the text in Received; if more than CommandInterval ms pass first, Received is left
        /// empty.
        /// </summary>
        private void AddCommand(string command, int length, bool waiting)
        {
            // "Pos" must hold an integer, otherwise int.Parse throws before anything is queued.
            int position = int.Parse(Profile.GetValue(DriverID, "Pos"));
            Profile.WriteValue(DriverID, "Pos", (position + 1).ToString());
            Profile.WriteValue(DriverID, "~Cmd" + position / 10 % 10 + position % 10, command);
            Profile.WriteValue(DriverID, "~Len" + position / 10 % 10 + position % 10, length.ToString());
            // Clears the reply key so a reply left over from an earlier command in the same slot
            // is not read as this command's answer.
            Profile.WriteValue(DriverID, "~Re" + position / 10 % 10 + position % 10, "");
            if (waiting)
            {
                Received = "";
                ReceivingTimeout = DateTime.Now;
                while (Received == "")
                {
                    Elapse = DateTime.Now - ReceivingTimeout;
                    if (Elapse.TotalMilliseconds > CommandInterval)
                    {
                        Received = "";
                        return;
                    }
                    Received = Profile.GetValue(DriverID, "~Re" + position / 10 % 10 + position % 10);
                    Delay(10);
                }
            }
        }

        /// <summary>
        /// Connection state comes from other processes. The getter is false if this instance was
        /// never connected, or if no process with the control program's name is running. Otherwise
        /// it needs the Profile "Alive" key to be "1", polling for up to about 5 seconds. On
        /// success it loads the model number; on failure it marks the instance disconnected and
        /// lowers the shared "Connections" count, never below 0.
        /// </summary>
        public bool Connected
        {
            get
            {
                if (Disconnect)
                {
                    Linked = false;
                    return Linked;
                }
                // Looked up by process name, so any running process with that name counts as the
                // control program.
                Process[] processes = Process.GetProcessesByName("ralvoTix Remote Control Center");
                if (processes.Length == 0)
                {
                    Linked = false;
                    int n = int.Parse(Profile.GetValue(DriverID, "Connections")) - 1;
                    // The shared count is decremented here without setting Disconnect, so every
                    // later read while the process is gone lowers it again, clamped at 0.
                    if (n < 0) Profile.WriteValue(DriverID, "Connections", "0"); else Profile.WriteValue(DriverID, "Connections", n.ToString());
                    return Linked;
                }
                Linked = (Profile.GetValue(DriverID, "Alive") == "1");
                // The model is read only after Alive is "1"; every model-dependent member uses
                // this value afterwards.
                if (Linked) model = int.Parse(Profile.GetValue(DriverID, "Model"));
                else
                {
                    ReceivingTimeout = DateTime.Now;
                    Elapse = DateTime.Now - ReceivingTimeout;
                    // Spins for up to 5050 ms re-reading the Alive key with no pause between
                    // reads.
                    while (Elapse.TotalMilliseconds < 5050)
                    {
                        Linked = (Profile.GetValue(DriverID, "Alive") == "1");
                        if (Linked)
                        {
                            model = int.Parse(Profile.GetValue(DriverID, "Model"));
                            break;
                        }
                        Elapse = DateTime.Now - ReceivingTimeout;
                    }
                }
                if (!Linked)
                {
                    Disconnect = true;
                    int n = int.Parse(Profile.GetValue(DriverID, "Connections")) - 1;
                    if (n < 0) Profile.WriteValue(DriverID, "Connections", "0"); else Profile.WriteValue(DriverID, "Connections", n.ToString());
                }
                return Linked;
            }
            set
            {
                // Setting the current value again does nothing, so the connection count is not
                // changed twice.
                if (Linked == value) return;

                if (value)
                {
                    // Disconnect must be cleared before the getter call at the end, or that getter
                    // would return false at once.
                    Disconnect = false;
                    
                    Process[] processes = Process.GetProcessesByName("ralvoTix Remote Control Center");
                    if (processes.Length == 0)
                    {
                        // Starts the control program from the Common Files ASCOM Telescope folder
                        // under ProgramFiles and marks it with "External" = "1".
                        Process.Start(ProgramFiles + @"\Common Files\ASCOM\Telescope\ralvoTix Remote Control Center.exe");
                        Profile.WriteValue(DriverID, "External", "1");
                    }
                    // "Connections" is shared through the Profile by all driver instances that are
                    // connected at the same time.
                    Profile.WriteValue(DriverID, "Connections", (int.Parse(Profile.GetValue(DriverID, "Connections")) + 1).ToString());
                    // Runs the getter, which may block for about 5 seconds waiting for Alive.
                    Linked = Connected;
                }
                else
                {
                    Disconnect = true;
                    
                    int n = int.Parse(Profile.GetValue(DriverID, "Connections")) - 1;
                    // The count is clamped at 0, so a disconnect with no recorded connection
                    // leaves it at 0.
                    if (n < 0) Profile.WriteValue(DriverID, "Connections", "0"); else Profile.WriteValue(DriverID, "Connections", n.ToString());
                    Linked = false;
                }
            }
        }
        public void AbortSlew()
        {
            // Like most motion commands, this refuses to run while the Profile "Parked" key is
            // "1".
            if (AtPark) throw new ASCOM.ParkedException("Cannot " + MethodInfo.GetCurrentMethod().Name + ParkedString);

            // Clearing the "Slewing" key and SlewCommandIssued lets Slewing report false without
            // waiting for the target comparison.
            Profile.WriteValue(DriverID, "Slewing", "0");
            SlewCommandIssued = 0;
            AddCommand(":Q#", 1, false);
        }

        public AlignmentModes AlignmentMode
        {
            get
            {
                // Model 46 is treated as alt-az everywhere in this class; every other model is
                // treated as German equatorial.
                if (model == 46) return AlignmentModes.algAltAz;
                return AlignmentModes.algGermanPolar;
            }
        }

        public double Altitude
        {
            get
            {
                // Position keys hold integers scaled by 360000 per degree (0.01 arcsecond steps);
                // for example, 16200000 reads as 45.0 degrees.
                return int.Parse(Profile.GetValue(DriverID, "Alt")) / 360000.0;
            }
        }

        public bool AtHome
        {
            get
            {
                // Read only from the "Home" key; FindHome waits on this value.
                return (Profile.GetValue(DriverID, "Home") == "1");
            }
        }

        public bool AtPark
        {
            get
            {
                // Read only from the "Parked" key; Park waits on it and Unpark clears it.
                return (Profile.GetValue(DriverID, "Parked") == "1");
            }
        }

        public double Azimuth
        {
            get
            {
                // Same scaling as Altitude: 360000 per degree.
                return int.Parse(Profile.GetValue(DriverID, "Azi")) / 360000.0;
            }
        }
        
        public bool CanPulseGuide
        {
            get
            {
                // Pulse guiding is refused on model 46; PulseGuide and IsPulseGuiding throw for
                // it.
                if (model == 46) return false;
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
                if (model == 46) return false;
                return true;
            }
        }

        public bool CanSetRightAscensionRate
        {
            get
            {
                return false;
            }
        }

        public bool CanSyncAltAz
        {
            get
            {
                // Only model 46 takes alt-az syncs; SyncToAltAz throws for the others.
                if (model == 46) return true;
                return false;
            }
        }

        public double Declination
        {
            get
            {
                // Same 360000-per-degree scaling as the alt-az keys, so negative integers give
                // southern declinations.
                return int.Parse(Profile.GetValue(DriverID, "Dec")) / 360000.0;
            }
        }

        public double DeclinationRate
        {
            get
            {
                return 0.0;
            }
            set
            {
                // RA and Dec rate offsets cannot be set; the getter always reports 0.
                throw new ASCOM.NotImplementedException("DeclinationRate" + NotImplementedString);
            }
        }

        /// <summary>
        /// Chooses a side from the hour angle HA = sidereal time − RA in hours, without wrapping
        /// it. HA in [0, 12) or below -12 gives west; anything else gives east. Example: LST 10 h,
        /// RA 4 h gives HA 6 and so west; RA 22 h gives HA -12 and so east.
        /// </summary>
        public PierSide DestinationSideOfPier(double rightAscension, double declination)
        {
            if (model == 46) throw new ASCOM.NotImplementedException("DestinationSideOfPier" + NotImplementedString);

            double HA = SiderealTime - rightAscension;
            if (HA < -12 || HA >= 0 && HA < 12) return PierSide.pierWest;
            return PierSide.pierEast;
        }

        public bool DoesRefraction
        {
            get
            {
                return false;
            }
            set
            {
                // Only false is accepted; asking for refraction correction throws.
                if (value) throw new ASCOM.NotImplementedException("DoesRefraction" + NotImplementedString);
            }
        }

        /// <summary>
        /// Sends the home command and then spins until the "Home" key reads "1", so the call
        /// returns only after the Profile reports the mount at home.
        /// </summary>
        public void FindHome()
        {
            if (AtPark) throw new ASCOM.ParkedException("Cannot " + MethodInfo.GetCurrentMethod().Name + ParkedString);

            AddCommand(":MH#", 1, false);
            do
            {
            } while (!AtHome);
        }

        public double GuideRateDeclination
        {
            get
            {
                // Waits for a reply and parses its first three characters. The count goes to
                // degrees per second as count / 24000, so a reply of "050" gives 0.00208 degrees
                // per second.
                AddCommand(":AG#", 4, true);
                return (double.Parse(Received.Substring(0, 3))) / 24000.0;
            }
            set
            {
                // Converts degrees per second to the 3-digit count (the 1e-6 offsets truncation
                // error). For example, 0.002 gives 48 and sends ":RG048#". Counts outside 10 to 90
                // are dropped without a command or an error.
                int GuideRate = (int)(value * 24000 + 0.000001);
                if (GuideRate > 9 && GuideRate < 91) AddCommand(string.Format(":RG{0:d3}#", GuideRate), 1, false);
            }
        }

        public bool IsPulseGuiding
        {
            get
            {
                if (model == 46) throw new ASCOM.NotImplementedException("IsPulseGuiding" + NotImplementedString);

                // Pulse-guide state is kept only in this instance: true while the current time is
                // before EndPulseGuiding, which PulseGuide sets.
                Elapse = DateTime.Now - EndPulseGuiding;
                if (Elapse.TotalMilliseconds < 0.0) return true;
                return false;
            }
        }

        /// <summary>
        /// Moves one axis at rate degrees per second, where the sign chooses the direction. A rate
        /// of zero (below 1e-6) stops that axis. Other rates become steps of 1/240 degree per
        /// second (15 arcseconds per second) and are checked against the model's limit. Only the
        /// step values listed in the switch send a speed selection, and then the direction command
        /// follows.
        /// </summary>
        public void MoveAxis(TelescopeAxes axis, double rate)
        {
            if (AtPark) throw new ASCOM.ParkedException("Cannot " + MethodInfo.GetCurrentMethod().Name + ParkedString);
            if (axis == TelescopeAxes.axisTertiary) throw new ASCOM.NotImplementedException("MoveAxis" + NotImplementedString);
            bool s = false;
            if (rate < 0.0)
            {
                rate = -rate;
                s = true;
            }
            // A zero rate stops only the given axis and clears the "Slewing" key; it does not
            // touch SlewCommandIssued.
            if (rate < 0.000001)
            {
                Profile.WriteValue(DriverID, "Slewing", "0");
                if (axis == TelescopeAxes.axisPrimary) AddCommand(":qR#", 1, false); else AddCommand(":qD#", 1, false);
                return ;
            }

            // Example: 1.0 degree per second gives 240 steps, which is not in the switch below, so
            // no speed command is sent before the direction command. 3.75 degrees per second gives
            // 900 and selects ":SR9#".
            int newRate = (int)(rate * 240 + 0.000001);
            int maxRate;
            switch (model)
            {
                case 60:
                case 61:
                    maxRate = 900;
                    break;

                case 45:
                case 46:
                    maxRate = 1400;
                    break;

                default:
                    maxRate = 900;
                    break;
            }
            // Rates below one step (under about 0.0042 degree per second) or above the model limit
            // throw InvalidValueException.
            if (newRate > maxRate || newRate < 1) throw new ASCOM.InvalidValueException(InvalidValueString + "MoveAxis");

            switch (newRate)
            {
                case 1:
                    AddCommand(":SR1#", 1, false);
                    break;

                case 2:
                    AddCommand(":SR2#", 1, false);
                    break;

                case 8:
                    AddCommand(":SR3#", 1, false);
                    break;

                case 16:
                    AddCommand(":SR4#", 1, false);
                    break;

                case 64:
                    AddCommand(":SR5#", 1, false);
                    break;

                case 128:
                    AddCommand(":SR6#", 1, false);
                    break;

                case 256:
                    AddCommand(":SR7#", 1, false);
                    break;

                case 512:
                    AddCommand(":SR8#", 1, false);
                    break;

                case 900:
                case 1400:
                    AddCommand(":SR9#", 1, false);
                    break;
            }
            // Marks slewing in the Profile so Slewing reports true until a stop, abort or other
            // writer clears the key.
            Profile.WriteValue(DriverID, "Slewing", "1");
            if (s)
            {
                // A negative rate moves west on the primary axis and south on the secondary axis;
                // a positive rate moves east and north.
                if (axis == TelescopeAxes.axisPrimary) AddCommand(":mw#", 0, false);
                else if (axis == TelescopeAxes.axisSecondary) AddCommand(":ms#", 0, false);
            }
            else
            {
                if (axis == TelescopeAxes.axisPrimary) AddCommand(":me#", 0, false);
                else if (axis == TelescopeAxes.axisSecondary) AddCommand(":mn#", 0, false);
            }
        }

        /// <summary>
        /// Sends the park position as a target, sends the park command, then spins until the
        /// "Parked" key is "1". Model 46 gets the stored alt-az directly. Other models first
        /// convert it to RA/Dec for the current sidereal time through RADec. Because ParkingAlt and
        /// ParkingAzi live only in this instance, parking without SetPark targets azimuth 0,
        /// altitude 0.
        /// </summary>
        public void Park()
        {
            if (model == 46)
            {
                // Azimuth is sent unsigned in 9 digits at 360000 per degree; for example, 180
                // degrees becomes "064800000".
                AddCommand(string.Format(":Sz{0:d9}#", (int)(ParkingAzi * 360000)), 1, false);
                if (ParkingAlt < 0) cSign = '-'; else cSign = '+';
                AddCommand(string.Format(":Sa{0}{1:d8}#", cSign, (int)(Math.Abs(ParkingAlt) * 360000)), 1, false);
            }
            else
            {
                RADec(ParkingAzi, ParkingAlt);
                // RA is sent in 8 digits at 3600000 per hour (milliseconds of time); for example,
                // 12.5 h becomes "45000000".
                AddCommand(string.Format(":Sr{0:d8}#", (int)(RA * 3600000)), 1, false);
                if (Dec < 0) cSign = '-'; else cSign = '+';
                AddCommand(string.Format(":Sd{0}{1:d8}#", cSign, (int)(Math.Abs(Dec) * 360000)), 1, false);
            }
            AddCommand(":MP1#", 1, false);

            do
            {
            } while (!AtPark);
        }

        /// <summary>
        /// Sends a timed guide move of Duration milliseconds in one direction. It turns tracking on
        /// if it is off, waits for any earlier pulse of this instance to finish, clamps the time to
        /// the 5-digit field limit of 99999 ms, and records when the pulse ends for IsPulseGuiding.
        /// Example: north for 500 ms sends ":Mn00500#".
        /// </summary>
        public void PulseGuide(GuideDirections Direction, int Duration)
        {
            if (model == 46) throw new ASCOM.NotImplementedException(MethodInfo.GetCurrentMethod().Name + NotImplementedString);
            if (AtPark) throw new ASCOM.ParkedException("Cannot " + MethodInfo.GetCurrentMethod().Name + ParkedString);
            // A zero or negative duration returns before tracking is changed or anything is sent.
            if (Duration <= 0) return;
            if (!Tracking) Tracking = true;

            // Spins while this instance's previous pulse is still running, so pulses do not
            // overlap.
            do
            {
            } while (IsPulseGuiding);

            if (Duration > 99999) Duration = 99999;
            char cdirection;
            switch (Direction)
            {
                case GuideDirections.guideNorth:
                    cdirection = 'n';
                    break;

                case GuideDirections.guideSouth:
                    cdirection = 's';
                    break;

                case GuideDirections.guideEast:
                    cdirection = 'e';
                    break;

                case GuideDirections.guideWest:
                    cdirection = 'w';
                    break;

                // An unknown direction returns after tracking may already have been switched on,
                // but before any move is sent.
                default:
                    return;
            }

            // EndPulseGuiding only moves later, never earlier.
            Elapse = DateTime.Now.AddMilliseconds(Duration) - EndPulseGuiding;
            if (Elapse.TotalMilliseconds > 0.0) EndPulseGuiding = DateTime.Now.AddMilliseconds(Duration);
            AddCommand(string.Format(":M{0}{1:d5}#", cdirection, Duration), 0, false);
        }

        public double RightAscension
        {
            get
            {
                // RA key is scaled at 3600000 per hour, so 45000000 reads as 12.5 hours.
                return int.Parse(Profile.GetValue(DriverID, "RA")) / 3600000.0;
            }
        }

        public double RightAscensionRate
        {
            get
            {
                return 0.0;
            }
            set
            {
                throw new ASCOM.NotImplementedException("RightAscensionRate" + NotImplementedString);
            }
        }

        public void SetPark()
        {
            // Captures the current alt-az as the park position. It is kept in this instance only,
            // so the next Park in the same instance uses it.
            ParkingAlt = Altitude;
            ParkingAzi = Azimuth;
        }

        public PierSide SideOfPier
        {
            get
            {
                return DestinationSideOfPier(RightAscension, Declination);
            }
            set
            {
                throw new ASCOM.NotImplementedException("SideOfPier" + NotImplementedString);
            }
        }

        public double SiderealTime
        {
            get
            {
                // Julian date comes from the Profile "JD" key, so the sidereal time follows
                // whatever that key last held, not this machine's clock.
                JDNow = double.Parse(Profile.GetValue(DriverID, "JD"));
                double t = (JDNow - 2451535.0) / 36525.0;
                // Greenwich mean sidereal time in degrees from a polynomial in the Julian date.
                // Adding the site longitude in degrees (east positive) gives local sidereal time.
                // Reading SiteLongitude may send a refresh request.
                double ST = 280.46061837 + 360.98564736629 * (JDNow - 2451545.0) + 0.000387933 * t * t - t * t * t / 38710000.0 + SiteLongitude;
                // Wraps into [0, 360) before dividing by 15 to get hours in [0, 24).
                ST -= Math.Floor(ST / 360) * 360;
                return ST / 15.0;
            }
        }

        public double SiteElevation
        {
            get
            {
                return (double.Parse(Profile.GetValue(DriverID, "Elevation")));
            }
            set
            {
                // Accepts -300 to 10000 metres; the value is only stored in the Profile, and no
                // command is sent.
                if (value < -300.0 || value > 10000.0) throw new ASCOM.InvalidValueException(InvalidValueString + "SiteElevation");
                Profile.WriteValue(DriverID, "Elevation", value.ToString());
            }
        }

        /// <summary>
        /// Returns the "Lat" key in degrees. If more than CommandInterval ms have passed since the
        /// time stamp in "TimeLat", it first sends a latitude request and waits for its reply. The
        /// stamp is written before the request, so another read that overlaps this one skips its
        /// own request. It is written again after the wait.
        /// </summary>
        public double SiteLatitude
        {
            get
            {
                double jd;
                double ts = double.Parse(Profile.GetValue(DriverID, "TimeLat"));
                DateTime d = DateTime.UtcNow;
                // The current UTC time becomes a fractional day so that JD() gives a Julian date
                // to the millisecond.
                double days = d.Day + d.Hour / 24.0 + d.Minute /1440.0 + d.Second /86400.0 + d.Millisecond / 86400000.0;
                jd = JD(d.Year, d.Month, days);
                // If the stored stamp is in the future (for example, after a clock change), it is
                // treated as now, so no request is sent until real time passes it.
                if (jd < ts) jd = ts;
                // Days are turned into milliseconds: an age of 0.0000117 day is about 1011 ms,
                // just over the interval.
                if ((jd - ts) * 86400000.0 > CommandInterval)
                {
                    Profile.WriteValue(DriverID, "TimeLat", jd.ToString());
                    AddCommand(":Gt#", 8, true);
                    Profile.WriteValue(DriverID, "TimeLat", jd.ToString());
                }
                return double.Parse(Profile.GetValue(DriverID, "Lat"));
            }
            set
            {
                if (value < -90.0 || value > 90.0) throw new ASCOM.InvalidValueException(InvalidValueString + "SiteLatitude");

                if (value < 0.0)
                {
                    value = -value;
                    cSign = '-';
                }
                else cSign = '+';
                // Sent as a sign plus whole arcseconds in 6 digits; for example, -33.5 degrees
                // sends ":St-120600#". The Profile "Lat" key is not written here.
                AddCommand(string.Format(":St{0}{1:d6}#", cSign, (int)(value * 3600)), 1, false);
            }
        }

        /// <summary>
        /// Same caching scheme as SiteLatitude, using the "TimeLon" stamp, the longitude request
        /// and the "Lon" key.
        /// </summary>
        public double SiteLongitude
        {
            get
            {
                double jd;
                double ts = double.Parse(Profile.GetValue(DriverID, "TimeLon"));
                DateTime d = DateTime.UtcNow;
                double days = d.Day + d.Hour / 24.0 + d.Minute / 1440.0 + d.Second / 86400.0 + d.Millisecond / 86400000.0;
                jd = JD(d.Year, d.Month, days);
                if (jd < ts) jd = ts;
                if ((jd - ts) * 86400000.0 > CommandInterval)
                {
                    Profile.WriteValue(DriverID, "TimeLon", jd.ToString());
                    AddCommand(":Gg#", 8, true);
                    Profile.WriteValue(DriverID, "TimeLon", jd.ToString());
                }
                return double.Parse(Profile.GetValue(DriverID, "Lon"));
            }
            set
            {
                if (value < -180.0 || value > 180.0) throw new ASCOM.InvalidValueException(InvalidValueString + "SiteLongitude");

                if (value < 0.0)
                {
                    value = -value;
                    cSign = '-';
                }
                else cSign = '+';
                // Sign plus whole arcseconds in 6 digits, so 180 degrees is 648000; east is
                // positive, matching its use in SiderealTime.
                AddCommand(string.Format(":Sg{0}{1:d6}#", cSign, (int)(value * 3600)), 1, false);
            }
        }

        /// <summary>
        /// True while the "Slewing" key is "1". After a goto it also stays true until the position
        /// is within 0.001 h RA / 0.01 degree Dec of the target (or 0.01 degree alt/az for model
        /// 46). Once that is reached, the goto flag is cleared. Then, if SlewSettleSec is above 0,
        /// the first call that sees motion stop opens a settle window and keeps returning true for
        /// that many seconds. Settling happens once per slew, because SlewSettling stays set until
        /// the next goto clears it.
        /// </summary>
        public bool Slewing
        {
            get
            {
                bool SlewComplete;
                SlewComplete = (Profile.GetValue(DriverID, "Slewing") == "1");
                if (SlewCommandIssued == 1 && !SlewComplete)
                {
                    if (Math.Abs(TargetRA - RightAscension) > 0.001 || Math.Abs(TargetDec - Declination) > 0.01) SlewComplete = true;
                    else SlewCommandIssued = 0;
                }
                if (SlewCommandIssued == 2 && !SlewComplete)
                {
                    if (Math.Abs(TargetAlt - Altitude) > 0.01 || Math.Abs(TargetAzi - Azimuth) > 0.01) SlewComplete = true;
                    else SlewCommandIssued = 0;
                }
                Elapse = DateTime.Now - StartSlewSettle;
                // The >= 0 check ignores a start time in the future. Before any settle window,
                // StartSlewSettle is MinValue, and SlewSettling is false, so this line has no
                // effect.
                if (SlewSettling && Elapse.TotalMilliseconds >=0 && Elapse.TotalMilliseconds < SlewSettleSec * 1000) SlewComplete = true;
                // Opens the settle window on the falling edge: the previous call returned true and
                // this one would return false.
                if (Lastslewing && !SlewComplete && SlewSettleSec > 0 && !SlewSettling)
                {
                    StartSlewSettle = DateTime.Now;
                    SlewComplete = true;
                    SlewSettling = true;
                }
                // Stored so the next call can detect the true-to-false transition.
                Lastslewing = SlewComplete;
                return SlewComplete;
            }
        }

        public short SlewSettleTime
        {
            get
            {
                return (short) SlewSettleSec;
            }
            set
            {
                if (value < 0) throw new ASCOM.InvalidValueException(InvalidValueString + "SlewSettleTime");
                SlewSettleSec = value;
            }
        }

        /// <summary>
        /// Synchronous form: it queues the slew and then spins on Slewing, including any settle
        /// time, before returning.
        /// </summary>
        public void SlewToAltAz(double azimuth, double altitude)
        {
            if (AtPark) throw new ASCOM.ParkedException("Cannot " + MethodInfo.GetCurrentMethod().Name + ParkedString);

            SlewToAltAzAsync(azimuth, altitude);
            do
            {
            } while (Slewing);
        }

        public void SlewToAltAzAsync(double azimuth, double altitude)
        {
            if (AtPark) throw new ASCOM.ParkedException("Cannot " + MethodInfo.GetCurrentMethod().Name + ParkedString);

            TargetAlt = altitude;
            TargetAzi = azimuth;
            // The targets are stored before this check, so a refused below-horizon request still
            // replaces TargetAlt and TargetAzi.
            if (TargetAlt < 0.0) throw new ASCOM.InvalidValueException("Cannot slew to the target below the horizon!");
            if (model == 46)
            {
                AddCommand(string.Format(":Sz{0:d9}#", (int)(azimuth * 360000)), 1, false);
                if (altitude < 0) cSign = '-'; else cSign = '+';
                AddCommand(string.Format(":Sa{0}{1:d8}#", cSign, (int)(Math.Abs(altitude) * 360000)), 1, false);
                SlewCommandIssued = 2;
            }
            else
            {
                // Non-alt-az models get the alt-az target converted to RA/Dec at the current
                // sidereal time. Those values become the targets that Slewing compares against.
                RADec(TargetAzi, TargetAlt);
                AddCommand(string.Format(":Sr{0:d8}#", (int)(RA * 3600000)), 1, false);
                if (Dec < 0) cSign = '-'; else cSign = '+';
                AddCommand(string.Format(":Sd{0}{1:d8}#", cSign, (int)(Math.Abs(Dec) * 360000)), 1, false);
                TargetRA = RA;
                TargetDec = Dec;
                SlewCommandIssued = 1;
            }
            // The move command follows the coordinate commands. Setting the "Slewing" key here
            // means Slewing reports true at once, before any other writer of that key changes it.
            AddCommand(":MS#", 1, false);
            Profile.WriteValue(DriverID, "Slewing", "1");
            // Clears any settle window left from an earlier slew so a new one can start when this
            // slew ends.
            SlewSettling = false;
        }

        public void SlewToCoordinates(double rightAscension, double declination)
        {
            if (AtPark) throw new ASCOM.ParkedException("Cannot " + MethodInfo.GetCurrentMethod().Name + ParkedString);

            SlewToCoordinatesAsync(rightAscension, declination);
            do
            {
            } while (Slewing);
        }

        public void SlewToCoordinatesAsync(double rightAscension, double declination)
        {
            if (AtPark) throw new ASCOM.ParkedException("Cannot " + MethodInfo.GetCurrentMethod().Name + ParkedString);

            // Goes through the property setters, so out-of-range coordinates throw before any
            // command is sent.
            TargetRightAscension = rightAscension;
            TargetDeclination = declination;
            SlewToTargetAsync();
        }

        public void SlewToTarget()
        {
            if (AtPark) throw new ASCOM.ParkedException("Cannot " + MethodInfo.GetCurrentMethod().Name + ParkedString);

            SlewToTargetAsync();
            do
            {
            } while (Slewing);
        }

        public void SlewToTargetAsync()
        {
            if (AtPark) throw new ASCOM.ParkedException("Cannot " + MethodInfo.GetCurrentMethod().Name + ParkedString);

            // TargetRightAscension and TargetDeclination throw ValueNotSetException if they were
            // never set, so nothing is queued in that case.
            AddCommand(string.Format(":Sr{0:d8}#", (int)(TargetRightAscension * 3600000)), 1, false);
            if (TargetDeclination < 0) cSign = '-'; else cSign = '+';
            AddCommand(string.Format(":Sd{0}{1:d8}#", cSign, (int)(Math.Abs(TargetDeclination) * 360000)), 1, false);
            AddCommand(":MS#", 1, false);
            Profile.WriteValue(DriverID, "Slewing", "1");
            // Marks an RA/Dec goto so Slewing keeps reporting true until the position is near the
            // target.
            SlewCommandIssued = 1;
            SlewSettling = false;
        }

        /// <summary>
        /// Available only on model 46. It sends the position as a target, then overwrites the
        /// cached Alt/Azi keys so Altitude and Azimuth report the synced values at once, and then
        /// sends the sync command.
        /// </summary>
        public void SyncToAltAz(double azimuth, double altitude)
        {
            if (AtPark) throw new ASCOM.ParkedException("Cannot " + MethodInfo.GetCurrentMethod().Name + ParkedString);
            if (model != 46) throw new ASCOM.NotImplementedException("SyncToAltAz" + NotImplementedString);

            AddCommand(string.Format(":Sz{0:d9}#", (int)(azimuth * 360000)), 1, false);
            if (altitude < 0) cSign = '-'; else cSign = '+';
            AddCommand(string.Format(":Sa{0}{1:d8}#", cSign, (int)(Math.Abs(altitude) * 360000)), 1, false);
            // Values are truncated to integers at 360000 per degree, the scale the position
            // getters divide by.
            Profile.WriteValue(DriverID, "Alt", ((int)(altitude * 360000)).ToString());
            Profile.WriteValue(DriverID, "Azi", ((int)(azimuth * 360000)).ToString());
            AddCommand(":CM#", 1, false);
        }

        /// <summary>
        /// Goes through the target setters for range checks, then syncs on that target.
        /// </summary>
        public void SyncToCoordinates(double rightAscension, double declination)
        {
            if (AtPark) throw new ASCOM.ParkedException("Cannot " + MethodInfo.GetCurrentMethod().Name + ParkedString);

            TargetRightAscension = rightAscension;
            TargetDeclination = declination;
            SyncToTarget();
        }

        public void SyncToTarget()
        {
            if (AtPark) throw new ASCOM.ParkedException("Cannot " + MethodInfo.GetCurrentMethod().Name + ParkedString);

            AddCommand(string.Format(":Sr{0:d8}#", (int)(TargetRightAscension * 3600000)), 1, false);
            if (TargetDeclination < 0) cSign = '-'; else cSign = '+';
            AddCommand(string.Format(":Sd{0}{1:d8}#", cSign, (int)(Math.Abs(TargetDeclination) * 360000)), 1, false);
            // Overwrites the cached RA/Dec keys with the synced values so RightAscension and
            // Declination report them at once, ahead of the sync command.
            Profile.WriteValue(DriverID, "RA", ((int)(TargetRightAscension * 3600000)).ToString());
            Profile.WriteValue(DriverID, "Dec", ((int)(TargetDeclination * 360000)).ToString());
            AddCommand(":CM#", 1, false);
        }

        public double TargetDeclination
        {
            get
            {
                if (DECreadable) return TargetDec;
                throw new ASCOM.ValueNotSetException("Value not set in TargetDeclination");
            }
            set
            {
                // Accepts -90 to +90 degrees inclusive; an out-of-range value leaves the previous
                // target and its readable flag unchanged.
                if (value < -90.0 || value > 90.0) throw new ASCOM.InvalidValueException(InvalidValueString + "TargetDeclination");
                DECreadable = true;
                TargetDec = value;
            }
        }

        public double TargetRightAscension
        {
            get
            {
                if (RAreadable) return TargetRA;
                throw new ASCOM.ValueNotSetException("Value not set in TargetRightAscension");
            }
            set
            {
                // Accepts 0 up to but not including 24 hours.
                if (value < 0.0 || value >= 24.0) throw new ASCOM.InvalidValueException(InvalidValueString + "TargetRightAscension");
                RAreadable = true;
                TargetRA = value;
            }
        }

        public bool Tracking
        {
            get
            {
                // Reported from the "Tracking" key; the setter writes that key itself before
                // sending the command.
                return (Profile.GetValue(DriverID, "Tracking") == "1");
            }
            set
            {
                if (!value)
                {
                    Profile.WriteValue(DriverID, "Tracking", "0");
                    AddCommand(":ST0#", 1, false);
                }
                else
                {
                    Profile.WriteValue(DriverID, "Tracking", "1");
                    AddCommand(":ST1#", 1, false);
                }
            }
        }

        public DriveRates TrackingRate
        {
            get
            {
                // The stored codes 0 to 3 map to sidereal, lunar, solar and King; 4 and any other
                // integer read as sidereal.
                switch (int.Parse(Profile.GetValue(DriverID, "TrackingRate")))
                {
                    case 0:
                        return DriveRates.driveSidereal;

                    case 1:
                        return DriveRates.driveLunar;

                    case 2:
                        return DriveRates.driveSolar;

                    case 3:
                        return DriveRates.driveKing;

                    case 4:
                        return DriveRates.driveSidereal;
                }
                return DriveRates.driveSidereal;
            }
            set
            {
                int rate;

                switch (value)
                {
                    case DriveRates.driveLunar:
                        rate = 1;
                        break;

                    case DriveRates.driveSolar:
                        rate = 2;
                        break;

                    case DriveRates.driveKing:
                        rate = 3;
                        break;

                    // Sidereal and any unknown value are stored and sent as code 0.
                    default:
                        rate = 0;
                        break;
                }
                Profile.WriteValue(DriverID, "TrackingRate", rate.ToString());
                // Single-digit code; for example, lunar sends ":RT1#".
                AddCommand(string.Format(":RT{0:d1}#", rate), 1, false);
            }
        }

        public void Unpark()
        {
            // The "Parked" key is cleared before the command is sent, so AtPark reads false right
            // away without waiting for the mount.
            Profile.WriteValue(DriverID, "Parked", "0");
            AddCommand(":MP0#", 1, false);
        }

        public DateTime UTCDate
        {
            get
            {
                JDNow = double.Parse(Profile.GetValue(DriverID, "JD"));
                // Days since JD(1, 1, 1.0) = 1721425.5, which is the start of DateTime, are
                // multiplied by 864000000000 ticks per day (86400 s × 10^7). The result is the
                // date held in the "JD" key.
                return new DateTime((long)((JDNow - JD(1, 1, 1.0)) * 864000000000.0)); //ticks
            }
            set
            {
                // Adds the "TimeZone" offset in minutes and one more hour when "DST" is "1", so
                // the date and time sent are local, not the UTC passed in.
                value = value.AddMinutes(int.Parse(Profile.GetValue(DriverID, "TimeZone")));
                if (Profile.GetValue(DriverID, "DST") == "1") value = value.AddHours(1.0);
                int y = value.Year;
                int m = value.Month;
                int d = value.Day;
                int h = value.Hour;
                int mi = value.Minute;
                int s = value.Second;
                // Date as year minus 2000, month and day, two digits each; years before 2000 give
                // a negative number in the first field.
                AddCommand(string.Format(":SC{0:d2}{1:d2}{2:d2}#", y - 2000, m, d), 1, false);
                // Time of day as hours, minutes and seconds, two digits each.
                AddCommand(string.Format(":SL{0:d2}{1:d2}{2:d2}#", h, mi, s), 1, false);
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            // No actions are supported; this only checks the connection and returns an empty
            // string.
            if (!Connected) throw new ASCOM.NotConnectedException(NotConnectedString);
            return "";
        }

        public double ApertureArea
        {
            get
            {
                return 1d;
            }
        }

        public double ApertureDiameter
        {
            get
            {
                return 1d;
            }
        }
        /// <summary>
        /// The enum value is the array index; see the constructor.
        /// </summary>
        public IAxisRates AxisRates(TelescopeAxes axis)
        {
            return _axisRates[(int)axis];
        }

        public bool CanFindHome
        {
            get 
            {
                return true;
            }
        }

        public bool CanMoveAxis(TelescopeAxes axis)
        {
            // Only the primary and secondary axes can move, matching the check at the top of
            // MoveAxis.
            if (axis == TelescopeAxes.axisTertiary) return false;
            return true;
        }

        public bool CanPark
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
                return true; 
            }
        }

        public bool CanSlewAltAzAsync
        {
            get 
            { 
                return true; 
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

        public bool CanUnpark
        {
            get 
            {
                return true;
            }
        }

        public void CommandBlind(string command, bool raw)
        {
            // The raw command methods all throw; commands reach the mount only through AddCommand
            // inside this class.
            throw new ASCOM.NotImplementedException("CommandBlind" + NotImplementedString);
        }

        public bool CommandBool(string command, bool raw)
        {
            throw new ASCOM.NotImplementedException("CommandBool" + NotImplementedString);
        }

        public string CommandString(string command, bool raw)
        {
            throw new ASCOM.NotImplementedException("CommandString" + NotImplementedString);
        }

        public string Description
        {
            get 
            {
                // Reading Connected here can block for about 5 seconds while the Alive key is
                // awaited.
                if (!Connected) throw new ASCOM.NotConnectedException(NotConnectedString);
                return driverDescription; 
            }
        }

        /// <summary>
        /// Nothing is released here; the connection count changes only when Connected is set to
        /// false.
        /// </summary>
        public void Dispose()
        {
        }

        public string DriverInfo
        {
            get
            {
                String Version = DriverVersion;
                String Info = "ralvoTix Mount .NET ASCOM Driver V" + Version;
                return Info; 
            }
        }
        public string DriverVersion
        {
            get
            {
                // Reports only the major and minor parts of the executing assembly's version, for
                // example "1.2".
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                String Version = String.Format("{0}.{1}", version.Major, version.Minor);
                return Version; 
            }
        }

        public EquatorialCoordinateType EquatorialSystem
        {
            get 
            {
                // Coordinates are reported as local topocentric.
                return EquatorialCoordinateType.equLocalTopocentric; 
            }
        }

        public double FocalLength
        {
            get
            {
                return 1d;
            }
        }

        public double GuideRateRightAscension
        {
            get
            {
                // RA and Dec share a single guide-rate setting, so reading or writing either one
                // queries or sets the same value.
                return GuideRateDeclination;
            }
            set
            {
                GuideRateDeclination = value;
            }
        }

        public short InterfaceVersion
        {
            get 
            {
                return 3; 
            }
        }

        public string Name
        {
            get 
            {
                return driverDescription; 
            }
        }

        public void SetupDialog()
        {
            // A new modal setup form is created on each call, and the call returns only after the
            // form is closed.
            FormSetupDialog = new SetupDialogForm();
            FormSetupDialog.ShowDialog();
        }

        public ArrayList SupportedActions
        {
            get
            {
                // Empty because Action supports no actions.
                ArrayList list = new ArrayList();

                return list;
            }
        }

        public ITrackingRates TrackingRates
        {
            get
            {
                // A new TrackingRates object is returned on every read.
                ITrackingRates ITrackingRates = new TrackingRates();
                return ITrackingRates;
            }
        }
        #endregion
    }
}
