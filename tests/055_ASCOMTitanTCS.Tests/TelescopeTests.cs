using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.Astrometry.Transform;
using ASCOM.DeviceInterface;
using ASCOM.TitanTCS;
using ASCOM.Utilities;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// The stand-in server (bin/ASCOM.TitanTCS.Server.exe), running under the server's process name, so the driver
/// launches none; its printed lines are kept. A Profile and logs of the run's own.
/// </summary>
public class Server : IDisposable
{
    /// <summary>
    /// Lines the server printed, added from the output event's thread and read by Printed under the
    /// same lock.
    /// </summary>
    readonly List<string> output = new List<string>();
    Process process;

    public Server()
    {
        // One folder per test process. The variables are set before Start, so the server process
        // inherits them.
        string dir = Path.Combine(Path.GetTempPath(), "TitanTCS.Tests." + Process.GetCurrentProcess().Id);
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(dir, "profile"));
        Environment.SetEnvironmentVariable("ASCOM_LOGS", Path.Combine(dir, "logs"));
        Start();
    }

    public void Start()
    {
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        // Started with the arguments "ascom None True"; its standard output is read line by line
        // in the background.
        process = Process.Start(new ProcessStartInfo("mono", Path.Combine(root, "bin/ASCOM.TitanTCS.Server.exe") + " ascom None True")
            { UseShellExecute = false, RedirectStandardOutput = true });
        process.OutputDataReceived += (s, e) => { if (e.Data != null) lock (output) output.Add(e.Data); };
        process.BeginOutputReadLine();
        // The server is ready once it prints the pipe name; WaitUntil gives it 10 s and otherwise
        // fails, and 200 ms more are waited after that line.
        TelescopeTests.WaitUntil(() => Printed("pipe " + TitanPipe.PipeName()));
        Thread.Sleep(200);
    }

    public void Stop()
    {
        // Tests also call Stop and Start to take the server away and bring it back during a run.
        process.Kill();
        process.WaitForExit();
    }

    public bool Printed(string text)
    {
        // True if any line printed so far contains the text. Lines are never removed, so a line
        // from an earlier start still counts.
        lock (output) return output.Any(l => l.Contains(text));
    }

    public void Dispose()
    {
        Stop();
        string tmp = Path.GetTempPath(), pid = Process.GetCurrentProcess().Id.ToString();
        // Deletes the .shm files named after the ports NewPort made, which carry this process's
        // id, then deletes the folder of Profile and logs.
        foreach (string f in Directory.GetFiles(tmp, "ASCOM.TitanTCS.TitanTest" + pid + "_*.shm")) File.Delete(f);
        Directory.Delete(Path.Combine(tmp, "TitanTCS.Tests." + pid), true);
    }
}

// The Telescope as a client creates it, reaching its stand-in mount through the stand-in server. Each test opens
// a port of its own and so meets a fresh mount: parked at hour angle 6 h, Dec +90, on a site at N 35, E 7.
public class TelescopeTests : IClassFixture<Server>, IDisposable
{
    const string Id = "ASCOM.TitanTCS.Telescope";
    /// <summary>
    /// Counts ports across all tests of the run; Interlocked.Increment gives each call its own
    /// number.
    /// </summary>
    static int ports;
    readonly Server server;
    /// <summary>
    /// Every Telescope the current test made. xUnit builds this class anew for each test, so
    /// Dispose disconnects one test's instances.
    /// </summary>
    readonly List<Telescope> telescopes = new List<Telescope>();

    public TelescopeTests(Server server)
    {
        this.server = server;
    }

    public void Dispose()
    {
        foreach (Telescope t in telescopes) t.Connected = false;
    }

    internal static void WaitUntil(Func<bool> condition)
    {
        // Polls every 100 ms for up to 10 s, then asserts the condition once more, so a timeout
        // fails the test.
        for (int i = 0; i < 100 && !condition(); i++) Thread.Sleep(100);
        Assert.True(condition());
    }

    /// <summary>
    /// Brings hours into the range 0 ≤ h &lt; 24, negative values included: -1.5 % 24 is -1.5,
    /// adding 24 gives 22.5, and 22.5 % 24 stays 22.5.
    /// </summary>
    static double Wrap(double hours) => (hours % 24 + 24) % 24;

    /// <summary>
    /// "TitanTest", this process's id, "_" and the next count, so the third port of a run ends in
    /// "_3"; a new name means a fresh mount.
    /// </summary>
    static string NewPort() => "TitanTest" + Process.GetCurrentProcess().Id + "_" + Interlocked.Increment(ref ports);

    /// <summary>What the setup dialog stores.</summary>
    static void Settings(bool wifi, string port, string ip = "127.0.0.1", bool reconnect = false)
    {
        // Writes the keys the setup dialog writes, so a test picks serial or Wi-Fi and the address
        // without showing the dialog; "Network Type" is "True" for Wi-Fi.
        using (var p = new Profile { DeviceType = "Telescope" })
        {
            p.WriteValue(Id, "Network Type", wifi.ToString());
            p.WriteValue(Id, "COM Port", port);
            p.WriteValue(Id, "IP_Addr", ip);
            p.WriteValue(Id, "Reconnect", reconnect.ToString());
            p.WriteValue(Id, "Log Type", "Info");
            p.WriteValue(Id, "Console", "False");
        }
    }

    Telescope NewTelescope()
    {
        var t = new Telescope();
        telescopes.Add(t);
        return t;
    }

    /// <summary>Connected on a new port, unparked where asked.</summary>
    Telescope Connect(bool unpark = true)
    {
        // Each call uses a new port and so gets a new, parked mount.
        Settings(false, NewPort());
        Telescope t = NewTelescope();
        t.Connected = true;
        Assert.True(t.Connected);
        // AtPark is polled, since the mount may still report parked right after Unpark returns.
        if (unpark)
        {
            t.Unpark();
            WaitUntil(() => !t.AtPark);
        }
        return t;
    }

    /// <summary>Runs the call; closes a message box that it shows (giving back its text) and hands the setup form to act.</summary>
    static string Dialog(Action call, Action<SetupDialogForm> act)
    {
        string text = null;
        bool acted = false;
        // Runs whenever the message loop of this thread goes idle; the modal dialog or box keeps
        // that loop turning while call blocks. The handler keeps only the first box's text, read
        // from the box form's private msgbox_text field, and acts on the setup form only once.
        EventHandler idle = (s, e) =>
        {
            foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
            {
                if (f.GetType().Name == "MessageBoxForm" && f.IsHandleCreated && text == null)
                {
                    text = (string)f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f);
                    // Queued with BeginInvoke, so the box closes from the message loop after this
                    // handler has returned.
                    f.BeginInvoke(new Action(f.Close));
                }
                else if (f is SetupDialogForm form && form.Visible && !acted)
                {
                    acted = true;
                    form.BeginInvoke(new Action(() => act(form)));
                }
            }
        };
        Application.Idle += idle;
        try { call(); }
        finally { Application.Idle -= idle; }
        // Fails if the call never showed the setup form; the text returned is null if no message
        // box appeared.
        Assert.True(acted);
        return text;
    }

    /// <summary>
    /// The first control of type T on the form whose name or shown text matches; First throws when
    /// there is none.
    /// </summary>
    static T Find<T>(Form f, string nameOrText) where T : Control =>
        f.Controls.OfType<T>().First(c => c.Name == nameOrText || c.Text == nameOrText);

    static string Stored(string name)
    {
        // Reads a value stored under the driver's id, through a Profile that is disposed right
        // after.
        using (var p = new Profile { DeviceType = "Telescope" }) return p.GetValue(Id, name);
    }

    [Fact]
    public void SetupDialogStoresTheLinkAndIsReadOnlyWhileConnected()
    {
        // Starts from a serial link and another address, so the values read afterwards can only
        // come from the dialog.
        Settings(false, "COM3", "192.168.4.1");
        Telescope t = NewTelescope();
        Assert.Null(Dialog(t.SetupDialog, f =>
        {
            Find<RadioButton>(f, "Wi-Fi").Checked = true;
            Find<TextBox>(f, "textIp").Text = "127.0.0.1";
            Find<ComboBox>(f, "comboLog").SelectedItem = "Debug";
            Find<Button>(f, "OK").PerformClick();
        }));
        Assert.Equal("True", Stored("Network Type"));
        Assert.Equal("127.0.0.1", Stored("IP_Addr"));
        Assert.Equal("Debug", Stored("Log Type"));

        t.Connected = true;                                  // over Wi-Fi, to the address set
        Assert.True(t.Connected);
        Assert.True(server.Printed("mount open on 127.0.0.1"));
        // While connected, a message box with this text comes up and the address field of the form
        // is disabled.
        Assert.Equal("Already connected, just press OK", Dialog(t.SetupDialog, f =>
        {
            Assert.False(Find<TextBox>(f, "textIp").Enabled);
            Find<Button>(f, "OK").PerformClick();
        }));
    }

    [Fact]
    public void ConnectsThroughTheServerAndRefusesABadAddress()
    {
        Telescope t = Connect(unpark: false);
        Assert.True(t.AtPark);                               // the mount's state, from shared memory
        t.Connected = false;
        Assert.False(t.Connected);
        t.Connected = true;                                  // the same instance again
        Assert.True(t.Connected);

        Settings(true, "COM3", "127.0.0");                   // no IPv4 address: no link is tried
        Telescope u = NewTelescope();
        // Connecting fails here without an exception, and the instance reports itself not
        // connected.
        u.Connected = true;
        Assert.False(u.Connected);
    }

    [Fact]
    public void ReconnectsWhenTheServerIsBack()
    {
        // With Reconnect on, the same instance should come back by itself once the server returns.
        Settings(false, NewPort(), reconnect: true);
        Telescope t = NewTelescope();
        t.Connected = true;
        server.Stop();
        Thread.Sleep(300);
        Assert.False(t.Connected);                           // the reconnect finds no server
        // Start returns once the server has printed its pipe name; the instance then reads
        // connected again and finds the mount parked.
        server.Start();
        Assert.True(t.Connected);
        Assert.True(t.AtPark);
    }

    [Fact]
    public void ReadsThePositionSiteAndStateOfTheMount()
    {
        Telescope t = Connect(unpark: false);
        Assert.False(t.Tracking);
        Assert.Equal(AlignmentModes.algGermanPolar, t.AlignmentMode);
        Assert.Equal(35, t.SiteLatitude);                    // "+35*00:00"
        Assert.Equal(7, t.SiteLongitude);                    // "353*00:00", west positive on the wire
        Assert.Equal(90, t.Declination);
        // Parked at hour angle 6 h: sidereal time minus right ascension, wrapped into 0–24, is 6
        // within 0.01 h.
        Assert.InRange(Wrap(t.SiderealTime - t.RightAscension), 5.99, 6.01);

        t.Unpark();
        WaitUntil(() => t.Tracking);
        // One hour before the sidereal time is hour angle +1 h, west of the meridian, which is why
        // the side of pier below is East.
        double ra = Wrap(t.SiderealTime - 1);
        t.SyncToCoordinates(ra, 20);
        WaitUntil(() => t.Declination == 20);
        // Altitude and azimuth are checked against the platform's Transform for the same site, to
        // within 0.02 degree.
        var site = new Transform { SiteLatitude = 35, SiteLongitude = 7 };
        site.SetApparent(t.RightAscension, t.Declination);
        Assert.InRange(t.Altitude - site.ElevationTopocentric, -0.02, 0.02);
        Assert.InRange(t.Azimuth - site.AzimuthTopocentric, -0.02, 0.02);
        Assert.Equal(PierSide.pierEast, t.SideOfPier);       // west of the meridian
        Assert.False(t.Slewing);
        // Half the sidereal rate: 0.5 × 15 arcseconds per second / 3600 ≈ 0.0020833 degree per
        // second, compared to 9 decimal places.
        Assert.Equal(0.5 * 15 / 3600, t.GuideRateRightAscension, 9);
    }

    [Fact]
    public void SlewsAcrossTheMeridianSyncsAndAborts()
    {
        Telescope t = Connect();
        double lst = t.SiderealTime;
        // Hour angle +0.2 h, west of the meridian, so the mount is on the East side of the pier.
        t.SyncToCoordinates(Wrap(lst - 0.2), 30);
        WaitUntil(() => t.Declination == 30);
        Assert.Equal(PierSide.pierEast, t.SideOfPier);

        // The target is at hour angle -0.3 h, east of the meridian; Slewing must already be true
        // when the async call returns.
        t.SlewToCoordinatesAsync(Wrap(lst + 0.3), 32);
        Assert.True(t.Slewing);
        WaitUntil(() => Math.Abs(t.RightAscension - Wrap(lst + 0.3)) < 1e-3 && t.Declination == 32);
        Assert.Equal(PierSide.pierWest, t.SideOfPier);       // east of the meridian: flipped

        t.TargetDeclination = -10;
        // Heading from Dec 32 toward -10. After 1 s the slew is aborted; Dec must then hold still
        // over the next 300 ms and lie between 10 and 30.
        t.SlewToTarget();
        Thread.Sleep(1000);
        t.AbortSlew();
        Thread.Sleep(200);
        double dec = t.Declination;
        Thread.Sleep(300);
        Assert.Equal(dec, t.Declination);
        Assert.InRange(dec, 10, 30);

        Assert.Equal(35, t.SiteLatitude);                    // the site that Altitude and Azimuth are reckoned for
        // Slews to azimuth 150 and altitude 45, which must be reached within 0.1 degree.
        t.SlewToAltAzAsync(150, 45);
        WaitUntil(() => Math.Abs(t.Altitude - 45) < 0.1 && Math.Abs(t.Azimuth - 150) < 0.1);
    }

    [Fact]
    public void ParksWhereSetAndRefusesMovesThere()
    {
        Telescope t = Connect();
        double lst = t.SiderealTime;
        // The park position is set at hour angle +2 h and Dec 60, then the mount moves to 55, so
        // Park must bring it back to 60.
        t.SyncToCoordinates(Wrap(lst - 2), 60);
        WaitUntil(() => t.Declination == 60);
        t.SetPark();
        t.SlewToCoordinatesAsync(Wrap(lst - 2.2), 55);
        WaitUntil(() => t.Declination == 55);

        t.Park();
        WaitUntil(() => t.AtPark);
        Assert.Equal(60, t.Declination);
        Assert.False(t.Tracking);
        // While parked, slewing and guiding throw the ASCOM InvalidOperationException, not the
        // System one.
        Assert.Throws<ASCOM.InvalidOperationException>(() => t.SlewToCoordinates(lst, 10));
        Assert.Throws<ASCOM.InvalidOperationException>(() => t.PulseGuide(GuideDirections.guideNorth, 100));
        t.Unpark();
        WaitUntil(() => t.Tracking);
    }

    [Fact]
    public void GuidesMovesTracksAndSetsSiteAndClock()
    {
        Telescope t = Connect();
        t.SyncToCoordinates(Wrap(t.SiderealTime - 1), 10);
        WaitUntil(() => t.Declination == 10);
        // 400 ms north at the guide rate: 0.4 s × 0.0020833 degree/s ≈ 0.00083 degree, inside the
        // range checked below.
        t.PulseGuide(GuideDirections.guideNorth, 400);
        Assert.True(t.IsPulseGuiding);
        WaitUntil(() => !t.IsPulseGuiding);
        Thread.Sleep(100);
        Assert.InRange(t.Declination - 10, 0.0007, 0.001);  // 400 ms at half the sidereal rate

        // 0.5 degree per second for about 500 ms is about 0.25 degree; the range allows for the
        // timing of the sleeps.
        t.MoveAxis(TelescopeAxes.axisSecondary, 0.5);
        Thread.Sleep(500);
        t.MoveAxis(TelescopeAxes.axisSecondary, 0);
        Thread.Sleep(100);
        Assert.InRange(t.Declination - 10, 0.2, 0.35);

        // With tracking off, the right ascension grows as the sky turns past the stopped mount.
        t.Tracking = false;
        WaitUntil(() => !t.Tracking);
        double ra = t.RightAscension;
        Thread.Sleep(400);
        Assert.True(t.RightAscension > ra);                  // the sky turns on
        t.Tracking = true;
        t.TrackingRate = DriveRates.driveLunar;
        Assert.Equal(DriveRates.driveLunar, t.TrackingRate);
        // Lunar rate is accepted; King rate is refused with PropertyNotImplementedException.
        Assert.Throws<PropertyNotImplementedException>(() => t.TrackingRate = DriveRates.driveKing);

        t.SiteLatitude = -33.5;
        Assert.Equal(-33.5, t.SiteLatitude);
        // -110.25 degrees is 7.35 h west, which takes that much off the local sidereal time; the
        // result must still be wrapped into 0–24.
        t.SiteLongitude = -110.25;
        Assert.Equal(-110.25, t.SiteLongitude);
        Assert.InRange(t.SiderealTime, 0, 24);               // also while Greenwich is less than 7.35 h
        t.UTCDate = new DateTime(2031, 3, 4, 5, 6, 7, DateTimeKind.Utc);
        // The date set reaches the mount, and the server prints it in UTC.
        WaitUntil(() => server.Printed("clock set: UTC 2031-03-04 05:06:07"));
    }

    [Fact]
    public void RefusesValuesOutOfRangeAndRawCommands()
    {
        // Raw commands throw NotConnectedException before a connection and
        // MethodNotImplementedException after one.
        Assert.Throws<NotConnectedException>(() => NewTelescope().CommandString(":GR#", false));
        Telescope t = Connect();
        Assert.Throws<MethodNotImplementedException>(() => t.CommandBlind(":Q#", false));
        // RA 24.5 h, Dec 91, latitude 95 and azimuth 370 are each out of range and throw
        // InvalidValueException.
        Assert.Throws<InvalidValueException>(() => t.SlewToCoordinates(24.5, 10));
        Assert.Throws<InvalidValueException>(() => t.TargetDeclination = 91);
        Assert.Throws<InvalidValueException>(() => t.SiteLatitude = 95);
        Assert.Throws<InvalidValueException>(() => t.SyncToAltAz(370, 10));
    }
}
