/*
 * Drives the StarBookTen driver and its setup dialog against controller processes reached over
 * HTTP, each on a free loopback port. The constructor points the ASCOM Profile at a fresh folder,
 * snapshots the driver's registry key, starts one controller and stores its address as already
 * checked. Tests that need another controller start it and rewrite the key before connecting.
 * Dispose kills every controller started, then puts the snapshot back as the key, or leaves the
 * key deleted when there was none.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.StarBookTen;
using ASCOM.Utilities;
using Microsoft.Win32;
using Xunit;
using Timer = System.Windows.Forms.Timer;

// The driver as a client creates it (new Telescope(), as CreateObject does for ASCOM.StarBookTen.Telescope) and its
// setup dialog, against the stand-in controller (bin/Devices.exe starbookten) on a free port of 127.0.0.1. The
// driver keeps its address in the registry (kept and put back by each test), the Profile is in a temporary folder.
public class TelescopeTests : IDisposable
{
    const string Key = @"Software\ASCOM\Driver\Telescope\StarBookTEN";
    /// <summary>
    /// Starts at the output folder, and the constructor climbs from there to the folder holding
    /// Robotics.slnx. The trailing slash is trimmed because GetDirectoryName of a path ending in a
    /// slash returns that same folder.
    /// </summary>
    readonly string root = AppDomain.CurrentDomain.BaseDirectory;
    readonly string profile = Path.Combine(Path.GetTempPath(), "starbookten-tests-" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// Holds the values of the driver's key from before the test, or null when the key did not
    /// exist.
    /// </summary>
    readonly Dictionary<string, object> saved;
    readonly List<Process> controllers = new List<Process>();
    readonly string url;

    public TelescopeTests()
    {
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        using (RegistryKey k = Registry.CurrentUser.OpenSubKey(Key)) saved = k?.GetValueNames().ToDictionary(n => n, n => k.GetValue(n));
        url = StartController();
        Configure(url, true);
    }

    public void Dispose()
    {
        foreach (Process controller in controllers) { controller.Kill(); controller.WaitForExit(); }
        // The key is deleted whole first, so values a test added do not survive beside the
        // restored ones.
        Registry.CurrentUser.DeleteSubKeyTree(Key, false);
        if (saved != null) using (RegistryKey k = Registry.CurrentUser.CreateSubKey(Key)) foreach (var v in saved) k.SetValue(v.Key, v.Value);
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }

    string StartController(params string[] args)
    {
        // Port 0 makes the system choose a free port; the listener stops at once so the controller
        // can bind that port.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        Process controller = Process.Start(new ProcessStartInfo("mono", Path.Combine(root, "bin/Devices.exe") + " starbookten " + port + " " + string.Join(" ", args)) { UseShellExecute = false, RedirectStandardError = true });
        controller.BeginErrorReadLine();                      // its log of requests, read and dropped
        controllers.Add(controller);
        // Waits up to 100 tries of 50 ms, about 5 s, for the port to accept. The sleep runs only
        // after a failed try, and the address is returned even if the port never answered.
        for (int i = 0; i < 100; i++, Thread.Sleep(50))
            try { using (new TcpClient("127.0.0.1", port)) break; } catch (SocketException) { }
        return "http://127.0.0.1:" + port + "/";
    }

    // What the setup dialog stores: the address and whether its firmware was checked.
    static void Configure(string address, bool checkedFirmware)
    {
        using (RegistryKey k = Registry.CurrentUser.CreateSubKey(Key))
        {
            k.SetValue("Url", address);
            k.SetValue("CheckFirmeware", checkedFirmware);
            k.SetValue("SaveLog", 0, RegistryValueKind.DWord);
            k.SetValue("InitOff", false);
        }
    }

    static Telescope Connect()
    {
        var scope = new Telescope { Connected = true };
        Thread.Sleep(300);                                    // the driver's timer sends start and getmountcode
        return scope;
    }

    /// <summary>
    /// Searches depth-first: each child that does not match is searched in turn, and FirstOrDefault
    /// stops at the first hit, so the earliest match in control order wins. It gives null when
    /// nothing matches.
    /// </summary>
    static T Find<T>(Control parent, Func<T, bool> match) where T : Control =>
        parent.Controls.Cast<Control>().Select(c => c is T t && match(t) ? t : Find(c, match)).FirstOrDefault(c => c != null);

    static void Click(Form form, string button) => Find<Button>(form, b => b.Text == button).PerformClick();

    // Where the sky is high: an hour west of the meridian (pier east) or east of it (pier west), at Dec 20.
    static double HourWest(Telescope scope, double hours) => (scope.SiderealTime - hours + 24) % 24;

    [Fact]
    public void SetupDialogChecksTheControllerAndSavesItsAddress()
    {
        Configure("", false);
        var scope = new Telescope { Connected = true };
        Assert.False(scope.Connected);                       // not until the firmware is checked
        var seen = new List<string>();
        // SetupDialog blocks in a modal loop, so the timer must start before it. Ticks that come
        // before the form is open just return, and the first tick that finds the form stops the
        // timer and acts once.
        using (var timer = new Timer { Interval = 100 })
        {
            timer.Tick += (s, e) =>
            {
                if (!(Application.OpenForms.Cast<Form>().LastOrDefault() is SetupDialogForm form)) return;
                timer.Stop();
                TextBox address = Find<TextBox>(form, t => true);
                // Nothing listens at this address, so Check shows the error label and leaves the
                // Now button disabled.
                address.Text = "http://127.0.0.1:1/";
                Click(form, "Check");
                // A missing label yields null, so the entry becomes just the button state and the
                // final comparison fails.
                seen.Add(Find<Label>(form, l => l.Text == "Can not connect!")?.Text + " " + Find<Button>(form, b => b.Text == "Now").Enabled);
                address.Text = url;
                Click(form, "Check");
                // After a good Check, Now is enabled; the entry then needs the firmware label 3.20
                // and a label reading Now.
                Click(form, "Now");
                seen.Add(Find<Label>(form, l => l.Text == "3.20")?.Text + " " + Find<Label>(form, l => l.Text == "Now")?.Text);
                Click(form, "OK");
            };
            timer.Start();
            scope.SetupDialog();
        }
        Assert.Equal(new[] { "Can not connect! False", "3.20 Now" }, seen);
        // Closing with OK left this same instance connected, and the address is in the Profile
        // under IP Address.
        Assert.True(scope.Connected);
        using (var p = new Profile { DeviceType = "Telescope" }) Assert.Equal(url, p.GetValue("ASCOM.StarBookTen.Telescope", "IP Address"));
        var next = new Telescope { Connected = true };        // reads the saved address and check
        Assert.True(next.Connected);
        Assert.Equal(EquatorialCoordinateType.equTopocentric, next.EquatorialSystem);
        next.Connected = false;
        Assert.False(next.Connected);
    }

    [Fact]
    public void ReadsTheFirmwareVersionWhereTheDecimalSeparatorIsAComma()
    {
        CultureInfo culture = Thread.CurrentThread.CurrentCulture;
        Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
        try
        {
            // The controller reports 3.20. Under de-DE, whose decimal separator is a comma, the
            // driver must still return 320, the version in hundredths; the culture is put back in
            // the finally.
            int ver = 0;
            Assert.True(new HttpCom { strUrl = url }.GetFirmewareVersion(ref ver));   // VERSION=3.20
            Assert.Equal(320, ver);
        }
        finally { Thread.CurrentThread.CurrentCulture = culture; }
    }

    [Fact]
    public void ConnectStartsTrackingAndReadsTheMountCode()
    {
        // A second controller, given 3.20 and mount code 16, replaces the address before
        // connecting; the constructor's controller keeps running until Dispose.
        Configure(StartController("3.20", "16"), true);
        Telescope scope = Connect();
        Assert.True(scope.Tracking);
        Assert.Equal(90, scope.TargetDeclination);           // mount code 16: the target is where it points
        Assert.Throws<ValueNotSetException>(() => new Telescope().TargetDeclination);   // not yet asked
    }

    [Fact]
    public void SlewsWaitingOrNotAndAborts()
    {
        Telescope scope = Connect();
        // With sidereal time 0.5, HourWest(scope, 1) is (0.5 − 1 + 24) % 24 = 23.5. Adding 24
        // keeps the result within 0 to 24, and a negative hours value gives a point east of the
        // meridian.
        double ra = HourWest(scope, 1);
        // The synchronous slew returns only when done, so Slewing is already false. RA is checked
        // within 1e-3 hours and Dec to 3 decimal places.
        scope.SlewToCoordinates(ra, 20);
        Assert.False(scope.Slewing);
        Assert.Equal(ra, scope.RightAscension, 1e-3);
        Assert.Equal(20, scope.Declination, 3);
        Assert.Equal(PierSide.pierEast, scope.SideOfPier);
        // No exception is raised; the position simply stays at Dec 20.
        scope.SlewToCoordinates((ra + 12) % 24, -60);        // below the horizon: the controller refuses it
        Assert.Equal(20, scope.Declination, 3);
        Assert.Throws<InvalidValueException>(() => scope.SlewToCoordinates(25, 10));

        // This goal is an hour east, at Dec 60. Slewing is true at once, and an abort after 500 ms
        // leaves Dec between start and goal while tracking stays on.
        scope.SlewToCoordinatesAsync(HourWest(scope, -1), 60);
        Assert.True(scope.Slewing);
        Thread.Sleep(500);
        scope.AbortSlew();
        Assert.False(scope.Slewing);
        Assert.InRange(scope.Declination, 21, 59);           // stopped on the way
        Assert.True(scope.Tracking);
    }

    [Fact]
    public void SlewsAndSyncsToTheTarget()
    {
        Telescope scope = Connect();
        Assert.Throws<ValueNotSetException>(() => scope.SlewToTarget());
        Assert.Throws<InvalidValueException>(() => scope.TargetDeclination = 95);
        scope.TargetRightAscension = HourWest(scope, -1);
        scope.TargetDeclination = 30;
        scope.SlewToTarget();
        Assert.Equal(30, scope.Declination, 3);
        Assert.Equal(PierSide.pierWest, scope.SideOfPier);
        scope.SyncToCoordinates(3.25, -4.5);
        Assert.Equal(3.25, scope.RightAscension, 3);
        Assert.Equal(-4.5, scope.Declination, 3);
        // Only the declination changes here; SyncToTarget reuses the target RA set before the
        // slew.
        scope.TargetDeclination = 10;
        scope.SyncToTarget();
        Assert.Equal(10, scope.Declination, 3);
    }

    [Fact]
    public void FindsHomeAndParks()
    {
        Telescope scope = Connect();
        scope.SlewToCoordinates(HourWest(scope, 1), 20);
        scope.SetPark();
        double alt = scope.Altitude, az = scope.Azimuth;
        // FindHome returns before arriving: AtHome is false at first and true after 2.2 s, with
        // tracking off.
        scope.FindHome();
        Assert.False(scope.AtHome);
        Thread.Sleep(2200);
        Assert.True(scope.AtHome);
        Assert.Equal(35.25, scope.Altitude, 2);              // the pole, at the controller's latitude
        Assert.False(scope.Tracking);

        // Once parked, AtPark holds at once and motion commands throw, while the scope still
        // reaches the stored alt-az within 2.2 s, to 0.1 degrees.
        scope.Park();
        Assert.True(scope.AtPark);
        Assert.Throws<ParkedException>(() => scope.MoveAxis(TelescopeAxes.axisPrimary, 1.25));
        Assert.Throws<ParkedException>(() => scope.PulseGuide(GuideDirections.guideNorth, 100));
        Thread.Sleep(2200);
        Assert.Equal(alt, scope.Altitude, 1e-1);
        Assert.Equal(az, scope.Azimuth, 1e-1);
        scope.Unpark();
        Assert.False(scope.AtPark);
    }

    [Fact]
    public void MovesAnAxisAndGuidesInPulses()
    {
        Telescope scope = Connect();
        // The slowest secondary rate is the minimum of the first range. A rate of 3 is above the
        // range and half the minimum is below it, and both are refused.
        double dec = scope.Declination, slowest = scope.AxisRates(TelescopeAxes.axisSecondary)[1].Minimum;
        Assert.Throws<InvalidValueException>(() => scope.MoveAxis(TelescopeAxes.axisSecondary, 3));
        Assert.Throws<InvalidValueException>(() => scope.MoveAxis(TelescopeAxes.axisSecondary, slowest / 2));
        scope.MoveAxis(TelescopeAxes.axisSecondary, -slowest);
        Assert.True(scope.Slewing);
        Thread.Sleep(500);
        scope.AbortSlew();
        Assert.False(scope.Slewing);
        // Dec fell by rate × time, so dividing by the rate gives the seconds moved; 0.45 to 0.8
        // brackets the 500 ms sleep.
        Assert.InRange((dec - scope.Declination) / slowest, 0.45, 0.8);   // seconds at that rate

        dec = scope.Declination;
        scope.GuideRateDeclination = 0.002;                  // 7"/s
        scope.PulseGuide(GuideDirections.guideNorth, 600);
        Assert.True(scope.IsPulseGuiding);
        Thread.Sleep(800);
        Assert.False(scope.IsPulseGuiding);
        // 0.002°/s for 0.6 s is 0.0012°. At 7"/s the move is 4.2", about 0.00117°, and both round
        // to 0.0012 at four decimals.
        Assert.Equal(7 * 0.6 / 3600, scope.Declination - dec, 4);
    }

    [Fact]
    public void StoppingOneAxisLeavesTheOtherMoving()
    {
        Telescope scope = Connect();
        scope.MoveAxis(TelescopeAxes.axisPrimary, 1.0);
        // Rate 0 stops only the secondary axis. The primary still moves, so Slewing stays true
        // until AbortSlew stops both.
        scope.MoveAxis(TelescopeAxes.axisSecondary, 0);
        Assert.True(scope.Slewing);
        scope.AbortSlew();
        Assert.False(scope.Slewing);
    }

    [Fact]
    public void SetsTrackingSiteAndClock()
    {
        Telescope scope = Connect();
        scope.Tracking = false;
        Assert.False(scope.Tracking);
        scope.SiteLatitude = -33.5;                          // restarts tracking
        Assert.True(scope.Tracking);
        scope.SiteLongitude = -70.75;
        Assert.Equal(-33.5, scope.SiteLatitude);
        Assert.Equal(-70.75, scope.SiteLongitude);
        Assert.Throws<InvalidValueException>(() => scope.SiteLatitude = 91);

        scope.UTCDate = new DateTime(2025, 3, 20, 22, 30, 0);
        Assert.InRange((scope.UTCDate - new DateTime(2025, 3, 20, 22, 30, 0)).TotalSeconds, 0, 2);
        Assert.Equal(5.69694, scope.SiderealTime, 2);        // local sidereal time at 70.75 W then
        // A target two hours east of the meridian lands on the west pier side, and one two hours
        // west lands on the east side.
        Assert.Equal(PierSide.pierWest, scope.DestinationSideOfPier(HourWest(scope, -2), 0));
        Assert.Equal(PierSide.pierEast, scope.DestinationSideOfPier(HourWest(scope, 2), 0));
    }
}
