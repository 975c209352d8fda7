/*
 * Drives the telescope driver against a companion program, with this process and the companion
 * both given the same ASCOM_PROFILE folder, which is unique to each test. Connect starts the
 * companion in the background through sh and captures its process id. It then waits until the
 * companion's Alive value appears in the profile, and only then connects. Value reads a profile
 * value, Sent waits for a command to show in the companion's stderr log, and Wait polls any
 * condition for up to ten seconds. Dispose disconnects and kills the companion only if one was
 * started, then deletes the profile folder.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.ralvoTix;
using ASCOM.Utilities;
using Xunit;

// The driver as a client creates it, against the stand-in companion program (stubs/RalvoTixCompanion, started by
// its start.sh under the process name that the driver looks for), each test in a Profile folder of its own.
public class TelescopeTests : IDisposable
{
    const string Id = "ASCOM.ralvoTix.Telescope";
    /// <summary>
    /// A new Guid per instance gives every test its own folder, since xUnit builds the class afresh
    /// for each test.
    /// </summary>
    readonly string profileDir = Path.Combine(Path.GetTempPath(), "ralvoTix-" + Guid.NewGuid().ToString("N"));
    readonly Telescope scope;
    /// <summary>
    /// Process id of the background companion; 0 when the test never called Connect, which Dispose
    /// checks.
    /// </summary>
    int companion;

    public TelescopeTests()
    {
        // Invariant culture keeps number formatting and parsing on this thread independent of the
        // machine's locale.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profileDir);
        scope = new Telescope();
    }

    public void Dispose()
    {
        if (companion != 0)
        {
            // Disconnects while the companion still runs, then kills it and waits for its /proc
            // entry to vanish, so it is gone before the folder is deleted.
            scope.Connected = false;
            Process.GetProcessById(companion).Kill();
            Wait(() => !Directory.Exists("/proc/" + companion));
        }
        if (Directory.Exists(profileDir)) Directory.Delete(profileDir, true);
    }

    // Starts the companion with its model, site, elevation, time zone and DST, and connects. Mono names a child
    // process after the path that started it, so the companion runs apart from this process, as a user starts it.
    void Connect(params string[] args)
    {
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        Directory.CreateDirectory(profileDir);
        // The outer sh starts start.sh in the background with its stderr written to the log file,
        // and echo $! prints that job's process id, which the first line read picks up.
        var start = new ProcessStartInfo("sh", "-c \"sh stubs/RalvoTixCompanion/start.sh " + string.Join(" ", args) + " 2>'" + profileDir + "/log' & echo $!\"")
        { UseShellExecute = false, RedirectStandardOutput = true, WorkingDirectory = root };
        // The companion gets the same profile folder as this process, so both see the values the
        // test reads.
        start.EnvironmentVariables["ASCOM_PROFILE"] = profileDir;
        using (Process sh = Process.Start(start))
            companion = int.Parse(sh.StandardOutput.ReadLine());
        // Connecting before the companion has written Alive = 1 would find nothing to talk to.
        Wait(() => Value("Alive") == "1");
        scope.Connected = true;
        Assert.True(scope.Connected);
    }

    /// <summary>
    /// A fresh Profile on each call, so every read reflects what the companion has written so far.
    /// </summary>
    string Value(string name) => new Profile { DeviceType = "Telescope" }.GetValue(Id, name);

    static void Wait(Func<bool> done)
    {
        // Up to 200 × 50 ms, ten seconds; the final Assert checks done once more, so a timeout
        // fails the test.
        for (int i = 0; i < 200 && !done(); i++) Thread.Sleep(50);
        Assert.True(done());
    }

    // Whether the companion has worked this command.
    void Sent(string command) => Wait(() => File.ReadAllLines(profileDir + "/log").Any(l => l.StartsWith("<- " + command)));

    [Fact]
    public void ConnectsReadsTheMountAndDisconnects()
    {
        Connect();
        // The profile's Connections value is 1 after connecting and 0 after the disconnect below.
        Assert.Equal("1", Value("Connections"));
        Assert.Equal(AlignmentModes.algGermanPolar, scope.AlignmentMode);
        Assert.True(scope.AtHome);                          // the companion starts at home, the pole
        Assert.False(scope.AtPark);
        Assert.Equal(90, scope.Declination, 3);
        Assert.Equal(48.5, scope.Altitude, 3);
        Assert.Equal(48.5, scope.SiteLatitude);
        Assert.Equal(9.25, scope.SiteLongitude);
        Assert.Equal(420, scope.SiteElevation);
        Assert.InRange((scope.UTCDate - DateTime.UtcNow).TotalSeconds, -2, 2);
        Assert.Equal("", scope.Action("any", ""));
        scope.Connected = false;
        Assert.False(scope.Connected);
        Assert.Equal("0", Value("Connections"));
        // Once disconnected, even Description throws NotConnected.
        Assert.Throws<NotConnectedException>(() => scope.Description);
    }

    [Fact]
    public void FailsToConnectWithoutTheCompanion()
    {
        Directory.CreateDirectory(profileDir);
        // The folder and a Connections value of 0 exist, but no companion is running.
        new Profile { DeviceType = "Telescope" }.WriteValue(Id, "Connections", "0");
        Assert.Throws<Win32Exception>(() => scope.Connected = true);   // no companion program at its Windows path
        Assert.False(scope.Connected);
    }

    [Fact]
    public void RegistersWithTheProfile()
    {
        Telescope.RegisterASCOM(typeof(Telescope));
        var profile = new Profile { DeviceType = "Telescope" };
        Assert.Equal("ralvoTix Mount .NET ASCOM Driver", profile.GetValue(Id, ""));
        Telescope.UnregisterASCOM(typeof(Telescope));
        Assert.False(profile.IsRegistered(Id));
    }

    [Fact]
    public void SlewsSyncsAndAborts()
    {
        Connect();
        scope.Tracking = true;
        // Subtracting one hour with wrap: sidereal time 5.0 gives 4.0, and 0.5 gives 23.5.
        double ra = (scope.SiderealTime + 23) % 24;                        // an hour west of the meridian
        scope.SlewToCoordinatesAsync(ra, 70);
        Assert.True(scope.Slewing);
        // From declination 90 toward 70 at 10 degrees a second, 700 ms leaves it near 83, inside
        // the range checked.
        Thread.Sleep(700);
        double dec = scope.Declination;
        Assert.InRange(dec, 71, 89);                                       // on its way, at 10 degrees a second
        scope.AbortSlew();
        Assert.False(scope.Slewing);
        // The two later readings, 300 ms apart, must agree exactly, which shows the mount stopped
        // rather than slowed.
        Thread.Sleep(300);
        dec = scope.Declination;
        Assert.InRange(dec, 71, 89);
        Thread.Sleep(300);
        Assert.Equal(dec, scope.Declination);                              // stopped short of the target
        scope.SlewToCoordinates(ra, 68.5);
        Assert.False(scope.Slewing);
        Assert.Equal(ra, scope.RightAscension, 1e-5);
        Assert.Equal(68.5, scope.Declination, 5);
        // Syncs a quarter hour further in right ascension, wrapping past 24, and one degree higher
        // in declination.
        scope.SyncToCoordinates((ra + 0.25) % 24, 69);
        Sent(":CM#");
        Wait(() => Math.Abs(scope.RightAscension - (ra + 0.25) % 24) < 1e-5 // the companion's state write after the sync:
            && Math.Abs(scope.Declination - 69) < 1e-5);                   // one from before it can still land first
        // Aims 2 degrees higher and 3 degrees lower in azimuth than the current position; a
        // tolerance of 0.1 degree is allowed.
        double alt = scope.Altitude + 2, az = scope.Azimuth - 3;
        scope.SlewToAltAz(az, alt);                                        // sent as right ascension and declination
        Assert.Equal(alt, scope.Altitude, 1e-1);
        Assert.Equal(az, scope.Azimuth, 1e-1);
        // Right ascension 24 is rejected before any slew starts.
        Assert.Throws<InvalidValueException>(() => scope.SlewToCoordinatesAsync(24, 0));
    }

    [Fact]
    public void ParksHomesAndUnparks()
    {
        Connect();
        scope.SlewToAltAz(0, 60);                                          // above the pole
        scope.SetPark();
        // The park altitude kept here is compared after Park, which must return to this position
        // rather than to home.
        double alt = scope.Altitude;
        scope.FindHome();
        Assert.True(scope.AtHome);
        // Home is the pole, whose altitude equals the site latitude of 48.5.
        Assert.Equal(48.5, scope.Altitude, 2);
        scope.Park();
        Assert.True(scope.AtPark);
        Assert.False(scope.Tracking);
        Assert.Equal(alt, scope.Altitude, 1e-1);
        Assert.Throws<ParkedException>(() => scope.SlewToCoordinatesAsync(1, 2));
        Assert.Throws<ParkedException>(() => scope.MoveAxis(TelescopeAxes.axisPrimary, 1));
        Assert.Throws<ParkedException>(() => scope.FindHome());
        scope.Unpark();
        // Waits for the companion to work the unpark command before AtPark is read.
        Sent(":MP0#");
        Assert.False(scope.AtPark);
    }

    [Fact]
    public void MovesAxesAtTheNineSpeeds()
    {
        Connect();
        IAxisRates rates = scope.AxisRates(TelescopeAxes.axisPrimary);
        Assert.Equal(9, rates.Count);
        // Rates are indexed from 1. Dividing units by 240 gives degrees a second: rate 5 is 64
        // units, about 0.267.
        Assert.Equal(64 / 240.0, rates[5].Maximum);
        Assert.Equal(3.75, rates[9].Maximum);                              // 900 units for model 60
        // The tertiary axis has no rates, and moving it throws NotImplemented.
        Assert.Equal(0, scope.AxisRates(TelescopeAxes.axisTertiary).Count);
        double ra = scope.RightAscension;
        scope.MoveAxis(TelescopeAxes.axisPrimary, rates[5].Maximum);
        Sent(":SR5#");
        Sent(":me#");
        Assert.True(scope.Slewing);
        Thread.Sleep(1000);
        scope.MoveAxis(TelescopeAxes.axisPrimary, 0);
        Sent(":qR#");
        Assert.False(scope.Slewing);
        // About one second at 0.267 degrees a second, with the change in hours turned into degrees
        // by × 15, gives close to 0.27.
        Assert.InRange((scope.RightAscension - ra) * 15, 0.2, 0.4);        // east at 64/240 degree a second
        scope.MoveAxis(TelescopeAxes.axisSecondary, -rates[9].Maximum);
        Sent(":SR9#");
        Sent(":ms#");
        scope.MoveAxis(TelescopeAxes.axisSecondary, 0);
        Sent(":qD#");
        // 1000 units is about 4.17 degrees a second, above rate 9's 3.75, so it is refused.
        Assert.Throws<InvalidValueException>(() => scope.MoveAxis(TelescopeAxes.axisPrimary, 1000 / 240.0));
        Assert.Throws<ASCOM.NotImplementedException>(() => scope.MoveAxis(TelescopeAxes.axisTertiary, 1));
    }

    [Fact]
    public void PulseGuidesAtTheGuideRate()
    {
        Connect();
        scope.GuideRateDeclination = 0.003;
        // With the rate unit of the comment below, 0.003 × 24000 = 72, sent as three digits.
        Sent(":RG072#");
        Assert.Equal(0.003, scope.GuideRateRightAscension, 6);            // one rate for both axes
        scope.GuideRateRightAscension = 0.01;                             // 240 units: out of 10..90, ignored
        Assert.Equal(0.003, scope.GuideRateDeclination, 6);
        double dec = scope.Declination;
        // A 1000 ms pulse south at 0.003 degrees a second should lower declination by about 0.003
        // degrees.
        scope.PulseGuide(GuideDirections.guideSouth, 1000);
        Assert.True(scope.IsPulseGuiding);
        Assert.True(scope.Tracking);                                      // switched on first
        Sent(":Ms01000#");
        Wait(() => !scope.IsPulseGuiding);
        // Gives the companion time to write its final declination before it is read.
        Thread.Sleep(300);
        Assert.InRange(dec - scope.Declination, 0.002, 0.004);
    }

    [Fact]
    public void TracksAtTheChosenRate()
    {
        Connect();
        ITrackingRates rates = scope.TrackingRates;
        // Rates are indexed 1 to Count and must come in exactly this order.
        Assert.Equal(new[] { DriveRates.driveSidereal, DriveRates.driveLunar, DriveRates.driveSolar, DriveRates.driveKing },
            Enumerable.Range(1, rates.Count).Select(i => rates[i]).ToArray());
        double ra = scope.RightAscension;
        Thread.Sleep(1000);
        // Right ascension rises by about one second of time per second, so the change × 3600 is
        // near 1.
        Assert.InRange((scope.RightAscension - ra) * 3600, 0.5, 1.5);      // not tracking: it keeps its hour angle
        scope.Tracking = true;
        Sent(":ST1#");
        scope.TrackingRate = DriveRates.driveSolar;
        Sent(":RT2#");
        Assert.Equal(DriveRates.driveSolar, scope.TrackingRate);
        scope.TrackingRate = DriveRates.driveSidereal;
        Sent(":RT0#");
        Thread.Sleep(300);
        ra = scope.RightAscension;
        Thread.Sleep(1000);
        // Back at sidereal with tracking on, right ascension holds to within 1e-5 hours over a
        // second.
        Assert.Equal(ra, scope.RightAscension, 1e-5);
        scope.Tracking = false;
        Sent(":ST0#");
        Assert.False(scope.Tracking);
    }

    [Fact]
    public void SetsTheSiteAndTheClock()
    {
        // Arguments follow Connect's order; the time zone -300 is in minutes, so -5 hours.
        Connect("60", "48.5", "9.25", "420", "-300", "1");                // UTC-5 hours, summer time
        scope.SiteLatitude = -33.5;
        // -33.5 × 3600 = -120600 arcseconds, the figure in the command; the longitude below gives
        // 151.25 × 3600 = 544500.
        Sent(":St-120600#");
        scope.SiteLongitude = 151.25;
        Sent(":Sg+544500#");
        Thread.Sleep(1100);                                                // read from the mount at most once a cycle
        Assert.Equal(-33.5, scope.SiteLatitude);
        Assert.Equal(151.25, scope.SiteLongitude);
        Assert.Throws<InvalidValueException>(() => scope.SiteLatitude = 95);
        Assert.Throws<InvalidValueException>(() => scope.SiteLongitude = -181);
        scope.SiteElevation = 1234.5;
        Assert.Equal(1234.5, scope.SiteElevation);
        // A negative elevation of -500 is refused, while 1234.5 is kept as given.
        Assert.Throws<InvalidValueException>(() => scope.SiteElevation = -500);
        var utc = new DateTime(2026, 3, 1, 22, 30, 0);
        scope.UTCDate = utc;
        // The date goes out as two-digit year, month and day.
        Sent(":SC260301#");
        Sent(":SL183000#");                                                // local time: 22:30 - 5 h + 1 h
        Wait(() => Math.Abs((scope.UTCDate - utc).TotalSeconds) < 2);
    }

    [Fact]
    public void ComputesSiderealTimeAndTheSideOfPier()
    {
        Connect();
        double days = (DateTime.UtcNow - new DateTime(2000, 1, 1, 12, 0, 0)).TotalDays;
        // Mean sidereal angle in degrees from days since the J2000 epoch, plus the east longitude
        // 9.25, wrapped into 0..360 (the extra + 360 handles a negative remainder) and divided by
        // 15 to give hours.
        double lst = ((280.46061837 + 360.98564736629 * days + 9.25) % 360 + 360) % 360 / 15;
        Assert.Equal(lst, scope.SiderealTime, 1e-2);
        // A target one hour west of the meridian gives pierWest; one hour east gives pierEast.
        Assert.Equal(PierSide.pierWest, scope.DestinationSideOfPier((lst + 23) % 24, 0));
        Assert.Equal(PierSide.pierEast, scope.DestinationSideOfPier((lst + 1) % 24, 0));
        // After syncing three hours east of the meridian, SideOfPier must become pierEast.
        scope.SyncToCoordinates((lst + 3) % 24, 10);
        Wait(() => scope.SideOfPier == PierSide.pierEast);               // its state write before the sync may land between
    }

    [Fact]
    public void DrivesAnAltAzMount()
    {
        Connect("46", "-33.5", "151.25");
        // With model 46, the driver reports an alt-az mount.
        Assert.Equal(AlignmentModes.algAltAz, scope.AlignmentMode);
        Assert.True(scope.CanSyncAltAz);
        // Rate 9 on this model is 1400 units, about 5.83 degrees a second.
        Assert.Equal(1400 / 240.0, scope.AxisRates(TelescopeAxes.axisSecondary)[9].Maximum);
        scope.Tracking = true;
        scope.SlewToAltAz(170, 40);
        Assert.Equal(40, scope.Altitude, 2);
        Assert.Equal(170, scope.Azimuth, 2);
        // Altitude -5 is refused.
        Assert.Throws<InvalidValueException>(() => scope.SlewToAltAzAsync(90, -5));
        scope.SyncToAltAz(171.5, 41.25);
        Sent(":CM#");
        Sent(":Sa+14850000#");
        Wait(() => Math.Abs(scope.Altitude - 41.25) < 1e-2);             // the companion's state after the sync; it tracks from there
        // Pulse guiding and SideOfPier are not implemented for this alt-az mount.
        Assert.Throws<ASCOM.NotImplementedException>(() => scope.PulseGuide(GuideDirections.guideEast, 100));
        Assert.Throws<ASCOM.NotImplementedException>(() => scope.SideOfPier);
    }

    [Fact]
    public void SetupDialogShowsAndCloses()
    {
        bool shown = false;
        var timer = new System.Windows.Forms.Timer { Interval = 100 };
        timer.Tick += (s, e) =>
        {
            // Waits for a visible setup form, stops the timer so the form is handled only once,
            // then presses its accept button so SetupDialog returns.
            Form form = Application.OpenForms.OfType<SetupDialogForm>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            timer.Stop();
            shown = true;
            form.AcceptButton.PerformClick();
        };
        timer.Start();
        scope.SetupDialog();
        // Shows the dialog really appeared, rather than SetupDialog returning at once.
        Assert.True(shown);
    }
}
