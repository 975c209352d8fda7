using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.Astrometry.NOVAS;
using ASCOM.DeviceInterface;
using ASCOM.LocalServer;
using ASCOM.Utilities;
using System;
using System.Globalization;
using System.Threading;

namespace ASCOM.DalsaBex.Telescope
{
    /// <summary>
    /// The DalsaBex mount as the local server's window and every driver instance share it: the serial link (JSON
    /// requests through PtlJson), the settings kept in the Profile and the state that the window shows. While
    /// connected, a poll reads the mount's status each second and shows it in the window.
    /// </summary>
    [HardwareClass()]
    internal static class TelescopeHardware
    {
        internal const string DriverProgId = "ASCOM.DalsaBex.Telescope";
        const string comPortProfileName = "COM Port", traceStateProfileName = "Trace Level";
        const string longitudeProfileName = "Site Longitude", latitudeProfileName = "Site Latitude", elevationProfileName = "Site Elevation";

        internal static string comPort;                 // the port the window or the Profile names
        internal static int workMode;                   // 0 AZ, 1 EQ, 2 SKY, as the mount last reported it
        internal static string deviceName, deviceVersion;
        static bool connectedState;
        static double siteLongitude, siteLatitude, siteElevation;
        static DriveRates trackingRate = DriveRates.driveSidereal;
        static FrmMain setupForm;                       // the window that SetupDialog shows, while it is open
        static Thread poll;
        static readonly TraceLogger tl = new TraceLogger("", "DalsaBex.Hardware");
        static readonly Util util = new Util();
        static readonly AstroUtils astroUtilities = new AstroUtils();

        // The mount's status as last read (Status): driver_status 0 stopped, 1 tracking, 2 slewing, 3 moved by hand;
        // home_pos 1 at home, 2 parked.
        static readonly object statusLock = new object();
        static int driverStatus, voltage, homePos;
        static double ra, dec, az, alt;

        static TelescopeHardware()
        {
            using (Profile profile = new Profile { DeviceType = "Telescope" })
            {
                tl.Enabled = Convert.ToBoolean(profile.GetValue(DriverProgId, traceStateProfileName, string.Empty, "false"));
                comPort = profile.GetValue(DriverProgId, comPortProfileName, string.Empty, "COM1");
                siteLongitude = double.Parse(profile.GetValue(DriverProgId, longitudeProfileName, string.Empty, "0"), CultureInfo.InvariantCulture);
                siteLatitude = double.Parse(profile.GetValue(DriverProgId, latitudeProfileName, string.Empty, "0"), CultureInfo.InvariantCulture);
                siteElevation = double.Parse(profile.GetValue(DriverProgId, elevationProfileName, string.Empty, "0"), CultureInfo.InvariantCulture);
            }
        }

        static void WriteProfile()
        {
            using (Profile profile = new Profile { DeviceType = "Telescope" })
            {
                profile.WriteValue(DriverProgId, comPortProfileName, comPort ?? "");
                profile.WriteValue(DriverProgId, longitudeProfileName, siteLongitude.ToString(CultureInfo.InvariantCulture));
                profile.WriteValue(DriverProgId, latitudeProfileName, siteLatitude.ToString(CultureInfo.InvariantCulture));
                profile.WriteValue(DriverProgId, elevationProfileName, siteElevation.ToString(CultureInfo.InvariantCulture));
            }
        }

        internal static void LogMessage(string identifier, string message)
        {
            tl.LogMessage(identifier, message);
        }

        /// <summary>The window: the setup dialog while it is open, else the local server's main window (none when a
        /// client hosts the driver itself).</summary>
        static FrmMain Form => setupForm ?? ASCOM.ElbeRa.Server.MainForm as FrmMain;

        /// <summary>Runs a change of the window's controls on its thread; nothing while it has no handle.</summary>
        internal static void OnForm(Action<FrmMain> change)
        {
            FrmMain form = Form;
            if (form == null) return;
            try { form.Invoke(new Action(() => change(form))); }
            catch (System.InvalidOperationException) { }
        }

        /// <summary>The port picker as the setup dialog: the user picks the port and connects in it.</summary>
        internal static void SetupDialog()
        {
            using (setupForm = new FrmMain())
            {
                setupForm.DefaultHide();
                setupForm.ShowDialog();
            }
            setupForm = null;
        }

        static DriverException NoAnswer(string instruction) => new DriverException("The mount gave no answer to " + instruction);

        /// <summary>
        /// Connecting opens the port and asks the mount who it is (which also sets its clock); a port where no mount
        /// answers is closed again. The mount then gets the site, and the window its name, mode, site and tracking.
        /// </summary>
        internal static bool Connected
        {
            get => connectedState;
            set
            {
                if (value == connectedState) return;
                LogMessage("Connected", value + " on " + comPort);
                if (value)
                {
                    SharedResources.SharedSerial.PortName = comPort;
                    SharedResources.SharedSerial.Connected = true;
                    if (!PtlJson.Potocol_GetInfor(UnixTime(DateTime.UtcNow), siteLatitude, out deviceName, out deviceVersion))
                    {
                        SharedResources.SharedSerial.Connected = false;
                        throw new NotConnectedException("No DalsaBex mount answers on " + comPort);
                    }
                    connectedState = true;
                    WriteProfile();
                    PtlJson.Potocol_WorkMode(null);
                    PtlJson.Potocol_Site((float)siteLongitude, (float)siteLatitude, (float)siteElevation);
                    PtlJson.Potocol_TrackOn(true, false, 0, out bool tracking);
                    FrmMain form = Form;
                    form?.DeviceName(deviceName);
                    form?.DeviceVersion(deviceVersion);
                    form?.WorkMode(workMode);
                    form?.SiteLongitude(siteLongitude);
                    form?.SiteLatitude(siteLatitude);
                    form?.SiteElevation(siteElevation);
                    OnForm(f => f.TrackOnStatus = tracking);
                    if (poll == null || !poll.IsAlive)
                    {
                        poll = new Thread(Poll) { IsBackground = true, Name = "DalsaBex status" };
                        poll.Start();
                    }
                }
                else
                {
                    connectedState = false;
                    SharedResources.SharedSerial.Connected = false;
                }
                Form?.ConnectBotton(value ? "Disconnet" : "Connet");
            }
        }

        static void Poll()
        {
            while (connectedState)
            {
                FrmMain form = Form;
                if (form != null)
                {
                    if (PtlJson.Potocol_GetStatus(out _, out double r, out double d, out double z, out double a, out int v, out _))
                    {
                        form.RightAscension(r);
                        form.Declination(d);
                        form.Azimuth(z);
                        form.Altitude(a);
                        form.SysVoltage(v);
                    }
                    DateTime now = DateTime.Now;
                    form.CurrentDate(now.ToString("yyyy-MM-dd"));
                    form.CurrentTime(now.ToString("HH:mm:ss"));
                    form.CurrentLST(SiderealTime);
                }
                Thread.Sleep(1000);
            }
        }

        internal static long UnixTime(DateTime utc) => (long)(utc - new DateTime(1970, 1, 1)).TotalSeconds;

        /// <summary>Reads the mount's status and gives the value asked for from it.</summary>
        static T Status<T>(Func<T> value)
        {
            lock (statusLock)
            {
                if (!PtlJson.Potocol_GetStatus(out driverStatus, out ra, out dec, out az, out alt, out voltage, out homePos))
                    throw NoAnswer("status");
                return value();
            }
        }

        internal static double RightAscension => Status(() => ra);
        internal static double Declination => Status(() => dec);
        internal static double Azimuth => Status(() => az);
        internal static double Altitude => Status(() => alt);
        internal static bool Slewing => Status(() => driverStatus >= 2);
        internal static bool AtHome => Status(() => homePos == 1);
        internal static bool AtPark => Status(() => homePos == 2);

        internal static double SiderealTime
        {
            get
            {
                double gst = 0;
                using (NOVAS31 novas = new NOVAS31())
                {
                    double jd = util.DateUTCToJulian(DateTime.UtcNow);
                    novas.SiderealTime(jd, 0, novas.DeltaT(jd), GstType.GreenwichApparentSiderealTime, Method.EquinoxBased, Accuracy.Reduced, ref gst);
                }
                return astroUtilities.ConditionRA(gst + siteLongitude / 15.0);
            }
        }

        /// <summary>The mount's tracking; set while not connected, the wish waits for the mount's own state at connect.</summary>
        internal static bool Tracking
        {
            get
            {
                if (!PtlJson.Potocol_TrackOn(true, false, 0, out bool on)) throw NoAnswer("track_on");
                return on;
            }
            set
            {
                if (!connectedState) return;
                if (!PtlJson.Potocol_TrackOn(false, value, (float)siteLatitude, out bool on)) throw NoAnswer("track_on");
                OnForm(f => f.TrackOnStatus = on);
            }
        }

        internal static DriveRates TrackingRate
        {
            get => trackingRate;
            set
            {
                if (connectedState && !PtlJson.Potocol_TrackSpeed(value)) throw NoAnswer("track");
                trackingRate = value;
            }
        }

        // The site: kept in the Profile, sent to the mount at connect and on each change while connected.
        internal static double SiteLongitude
        {
            get => siteLongitude;
            set
            {
                if (value < -180 || value > 180) throw new InvalidValueException("SiteLongitude", value.ToString(), "-180", "180");
                if (connectedState && !PtlJson.Potocol_SiteLongitude((float)value)) throw NoAnswer("site_long");
                siteLongitude = value;
                WriteProfile();
                Form?.SiteLongitude(value);
            }
        }

        internal static double SiteLatitude
        {
            get => siteLatitude;
            set
            {
                if (value < -90 || value > 90) throw new InvalidValueException("SiteLatitude", value.ToString(), "-90", "90");
                if (connectedState && !PtlJson.Potocol_SiteLatitude((float)value)) throw NoAnswer("site_lat");
                siteLatitude = value;
                WriteProfile();
                Form?.SiteLatitude(value);
            }
        }

        internal static double SiteElevation
        {
            get => siteElevation;
            set
            {
                if (value < -300 || value > 10000) throw new InvalidValueException("SiteElevation", value.ToString(), "-300", "10000");
                if (connectedState && !PtlJson.Potocol_SiteElevation((float)value)) throw NoAnswer("site_elev");
                siteElevation = value;
                WriteProfile();
                Form?.SiteElevation(value);
            }
        }

        internal static void Park()
        {
            if (!PtlJson.Potocol_HomePark("park")) throw NoAnswer("home_park");
        }

        internal static void FindHome()
        {
            if (!PtlJson.Potocol_HomePark("home")) throw NoAnswer("home_park");
        }
    }
}
