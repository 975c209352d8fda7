/*
 * Runs the MaxMount Telescope driver against a device process that socat joins to a
 * pseudo-terminal. The constructor starts that process for each test and Dispose kills it. The
 * static constructor gives this test process its own profile and sets COM port 25. Answering hooks
 * Application.Idle to read and close message boxes through their private msgbox_text field, and
 * hands any other window to a dialog action. Tests run one at a time because they share the port
 * link, the profile and SharedResources' static port.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using ASCOM;
using ASCOM.Interface;
using ASCOM.MaxMount;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The served Telescope as a client creates it, over a pseudo-terminal linked as COM port 25 (/dev/ttyUSB24, so
// run as root) to the stand-in mount (bin/Devices.exe maxmount), started afresh for each test: at the pole on
// the meridian, tracking, low precision, on a site at 42.5 N, 71.1 W (UTC 5 h after its local time).
// Run under a display (xvfb-run): the driver shows message boxes, which the tests close and read.
public class TelescopeTests : IDisposable
{
    const string Id = "ASCOM.MaxMount.Telescope", PortLink = "/dev/ttyUSB24";
    readonly Process device;
    readonly Telescope t;

    static TelescopeTests()
    {
        // The process id in the profile path gives each test run its own profile. The static
        // constructor runs once, before the first test instance.
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Path.GetTempPath(), "MaxMount.Tests." + Process.GetCurrentProcess().Id));
        new ASCOM.Helper.Profile().WriteValue(Id, "COM Port", "25");
    }

    public TelescopeTests()
    {
        // The loop walks up from the build folder until it finds Robotics.slnx, whose folder holds
        // bin/Devices.exe.
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        // Removing a leftover link ensures the wait below sees only the new one.
        File.Delete(PortLink);
        // socat makes a raw pseudo-terminal without echo, links it at PortLink, and runs the
        // device under mono on its other side.
        device = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + PortLink + " EXEC:\"mono " + Path.Combine(root, "bin/Devices.exe") + " maxmount\"") { UseShellExecute = false });
        // The wait lasts up to 5 s; if the link never appears, the test goes on and fails at
        // connect.
        for (int i = 0; i < 100 && !File.Exists(PortLink); i++) Thread.Sleep(50);
        t = new Telescope();
    }

    public void Dispose()
    {
        // Disconnecting sits in a try block, so the device is killed and the link removed even if
        // disconnecting throws.
        try { t.Connected = false; }
        finally
        {
            device.Kill();
            device.WaitForExit();
            File.Delete(PortLink);
        }
    }

    /// <summary>Runs the call; each window it opens goes to the dialog action, each message box is closed.
    /// Gives back the texts of the message boxes.</summary>
    static List<string> Answering(Action call, Action<Form> dialog = null)
    {
        var texts = new List<string>();
        var seen = new HashSet<Form>();
        EventHandler idle = (s, e) =>
        {
            // seen.Add is false for a form already handled, so each window is dealt with once even
            // though Idle fires many times.
            foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.IsHandleCreated && seen.Add(f)).ToList())
            {
                FieldInfo text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                if (text != null) texts.Add((string)text.GetValue(f));
                // Closing goes through BeginInvoke, so the form closes after the idle handler has
                // returned. Without a dialog action, every window is closed.
                if (text != null || dialog == null) f.BeginInvoke(new Action(f.Close));
                else dialog(f);
            }
        };
        Application.Idle += idle;
        try { call(); }
        finally { Application.Idle -= idle; }
        return texts;
    }

    static void WaitWhile(Func<bool> condition)
    {
        // The condition is polled up to 150 times at 100 ms, about 15 s, and must be false at the
        // end.
        for (int i = 0; i < 150 && condition(); i++) Thread.Sleep(100);
        Assert.False(condition());
    }

    static void Dialog(Form f, string port, string button)
    {
        // Find does not search child containers, so both controls must sit directly on the form.
        f.Controls.Find("txtPort", false)[0].Text = port;
        ((Button)f.Controls.Find(button, false)[0]).PerformClick();
    }

    [Fact]
    public void SetupDialogKeepsThePortOnOkOnly()
    {
        try
        {
            // The port entered as " 7 " is stored as "7", in both the profile and SharedResources.
            Answering(t.SetupDialog, f => Dialog(f, " 7 ", "cmdOK"));
            Assert.Equal("7", new ASCOM.Helper.Profile().GetValue(Id, "COM Port"));
            Assert.Equal("7", SharedResources.mPort);
            Answering(t.SetupDialog, f => Dialog(f, "9", "cmdCancel"));
            Assert.Equal("7", SharedResources.mPort);
        }
        finally
        {
            // Port 25 is restored in both places so later tests reach the linked device.
            new ASCOM.Helper.Profile().WriteValue(Id, "COM Port", "25");
            SharedResources.mPort = "25";
        }
    }

    [Fact]
    public void ConnectsInHighPrecisionAndDisconnects()
    {
        // Before connecting, Name and Description return fixed placeholder texts.
        Assert.Equal("No Telescope", t.Name);
        Assert.Equal("No Description Available", t.Description);
        t.Connected = true;
        Assert.True(t.Connected);
        new Telescope();                                 // a second client leaves the link open
        Assert.True(t.Connected);
        Assert.Equal("MAXMOUNT", t.Name);
        Assert.Equal("MAXMOUNT     Rom 2.31  Jan 26 2012 10:15:00", t.Description);
        Assert.Equal("+90\u00df00:00", t.CommandString(":GD#", false));   // toggled to seconds by ":U#"
        t.Connected = false;
        Assert.False(t.Connected);
        Assert.Equal("No Telescope", t.Name);
    }

    [Fact]
    public void AFailedConnectShowsItsMessageOnce()
    {
        // Only SharedResources changes here, so connecting tries port 26, where no device answers.
        SharedResources.mPort = "26";                  // nothing there
        try
        {
            // The failure must produce exactly one message box.
            Assert.Equal(new[] { "Attempt to connect to MaxMount on port 26 failed" }, Answering(() => t.Connected = true));
            Assert.False(t.Connected);
        }
        finally { SharedResources.mPort = "25"; }
    }

    [Fact]
    public void ReadsAndSetsTheSiteAndTime()
    {
        t.Connected = true;
        Assert.Equal(90, t.Declination, 6);
        Assert.Equal(42.5, t.Altitude, 6);
        Assert.Equal(0, t.Azimuth, 6);
        // At the pole on the meridian, the hour angle is zero, so right ascension equals sidereal
        // time.
        Assert.Equal(t.SiderealTime, t.RightAscension, 1e-2);
        Assert.Equal(42.5, t.SiteLatitude, 6);
        Assert.Equal(-71.1, t.SiteLongitude, 6);       // sent as +071ß06, west positive
        Assert.InRange((t.UTCDate - DateTime.UtcNow).TotalSeconds, -3, 3);
        t.SiteLatitude = -33.5;
        t.SiteLongitude = 151.25;
        Assert.Equal(-33.5, t.SiteLatitude, 6);
        Assert.Equal(151.25, t.SiteLongitude, 6);
        Assert.InRange((t.UTCDate - DateTime.UtcNow).TotalSeconds, -3, 3);   // local time now 10 h ahead
        // Values outside ±90 for latitude and ±180 for longitude are rejected.
        Assert.Throws<InvalidValueException>(() => t.SiteLatitude = 91);
        Assert.Throws<InvalidValueException>(() => t.SiteLongitude = -181);
    }

    [Fact]
    public void SlewsToTargetsOnEitherSideAndAborts()
    {
        t.Connected = true;
        // No target has been set yet, so reading it throws.
        Assert.Throws<InvalidValueException>(() => t.TargetDeclination);
        double east = t.SiderealTime + 0.2;
        // east + 24 is read back as east, so right ascension wraps to 0..24 h. A target 0.2 h east
        // of the meridian ends on the east pier side, and this slew raises no message box.
        Assert.Empty(Answering(() => t.SlewToCoordinatesAsync(east + 24, 82)));
        Assert.True(t.Slewing);
        WaitWhile(() => t.Slewing);
        Assert.Equal(east, t.RightAscension, 1e-3);
        Assert.Equal(82, t.Declination, 6);
        Assert.Equal(east, t.TargetRightAscension, 1e-3);
        Assert.Equal(82, t.TargetDeclination, 6);
        Assert.Equal(PierSide.pierEast, t.SideOfPier);

        // east − 0.4 is 0.2 h west of the meridian, so the mount ends on the west side.
        Answering(() => t.SlewToCoordinates(east - 0.4, 84.5));
        Assert.Equal(84.5, t.Declination, 6);
        Assert.Equal(PierSide.pierWest, t.SideOfPier);

        Assert.Throws<ASCOM.InvalidOperationException>(() => t.SlewToCoordinates(east + 12, -70));   // below the horizon: refused, no move
        Assert.Equal(84.5, t.Declination, 6);
        // An out-of-range target declination throws a general Exception.
        Assert.Throws<Exception>(() => Answering(() => t.TargetDeclination = 95));

        Answering(() => t.SlewToCoordinatesAsync(east, 60));
        Thread.Sleep(1000);
        t.AbortSlew();
        Assert.False(t.Slewing);
        // One second into the slew from 84.5 towards 60, aborting leaves the declination between
        // 78 and 83.
        Assert.InRange(t.Declination, 78, 83);
    }

    [Fact]
    public void FindsHomeAndStopsASearchThatIsAborted()
    {
        t.Connected = true;
        Answering(() => t.SlewToCoordinates(t.SiderealTime, 85));
        // A successful home search reports itself in a message box and returns the mount to the
        // pole.
        Assert.Equal(new[] { "Home Search found" }, Answering(t.FindHome));
        Assert.Equal(90, t.Declination, 6);

        Answering(() => t.SlewToCoordinates(t.SiderealTime, 80));
        // FindHome blocks until the search ends, so it runs on a task to let AbortSlew be called
        // meanwhile; the aborted search then throws "Home Search Failed".
        Task search = Task.Run(() => t.FindHome());
        Thread.Sleep(500);
        t.AbortSlew();
        Assert.Equal("Home Search Failed", Assert.Throws<Exception>(() => search.GetAwaiter().GetResult()).Message);
    }

    [Fact]
    public void ParksAndDisconnects()
    {
        t.Connected = true;
        // Parking also disconnects, so a later home request is refused with a message and
        // AbortSlew throws.
        t.Park();
        Assert.True(t.AtPark);
        Assert.False(t.Connected);
        Assert.Equal(new[] { "Telescope is parked, request to home has been cancelled" }, Answering(t.FindHome));
        Assert.Throws<Exception>(() => t.AbortSlew());
    }

    [Fact]
    public void GuidesWithEastAndWestSwappedOnTheWestSide()
    {
        // Guiding before connecting throws.
        Assert.Throws<ASCOM.InvalidOperationException>(() => t.PulseGuide(GuideDirections.guideNorth, 500));
        t.Connected = true;
        Answering(() => t.SlewToCoordinates(t.SiderealTime - 0.2, 80));   // west of the meridian
        Assert.Equal(PierSide.pierWest, t.SideOfPier);
        t.PulseGuide(GuideDirections.guideSouth, 4000);                      // half the sidereal rate: 30"
        // The declination drops by 30 arcseconds, 30/3600 of a degree.
        Assert.Equal(80 - 30 / 3600.0, t.Declination, 6);
        double ra = t.RightAscension;
        t.PulseGuide(GuideDirections.guideEast, 4000);                       // sent as west: RA falls 2 s
        t.PulseGuide(GuideDirections.guideWest, 0);                          // nothing sent
        // Only the eastward pulse moved the mount: 2 s of right ascension, that is 2/3600 of an
        // hour.
        Assert.Equal(ra - 2 / 3600.0, t.RightAscension, 1e-4);
    }

    [Fact]
    public void SetsTheSiderealTrackingFrequencyOnly()
    {
        t.Connected = true;
        // ":ST058.5#" sets the tracking frequency to 58.5, which ":GT#" then reads back.
        Assert.True(t.CommandBool(":ST058.5#", false));
        Assert.Equal("+58.5", t.CommandString(":GT#", false));
        t.TrackingRate = DriveRates.driveLunar;                 // not sent
        Assert.Equal("+58.5", t.CommandString(":GT#", false));
        t.TrackingRate = DriveRates.driveSidereal;
        // Choosing sidereal sends its frequency, 60.1.
        Assert.Equal("+60.1", t.CommandString(":GT#", false));
        Assert.Equal(DriveRates.driveSidereal, t.TrackingRate);
    }
}
