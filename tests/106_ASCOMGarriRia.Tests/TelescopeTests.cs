/*
 * Tests the GarriRia telescope driver over UDP against the Wireless Unit run by bin/Devices.exe.
 * Unit is a class fixture, so xunit builds one for all tests here. It saves the driver's registry
 * values, points "IP Address" at a loopback address, starts the unit and waits for it to answer.
 * Its Dispose stops the process and puts the key back. xunit builds TelescopeTests anew for each
 * test, so every test gets its own Telescope, while the unit's state carries over from test to
 * test. Ask reads the unit's state without the driver. Drive steps through the setup and update
 * windows on a WinForms timer.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.GarriRia;
using Microsoft.Win32;
using Xunit;
using Timer = System.Windows.Forms.Timer;

// The stand-in Wireless Unit (bin/Devices.exe wirelessunit) on a loopback address of these tests; the driver's registry
// value "IP Address" points it there, and the key is put back as it was afterwards.
public class Unit : IDisposable
{
    /// <summary>
    /// The driver and Ask both reach the unit at this loopback address; Key lies under
    /// HKEY_CURRENT_USER.
    /// </summary>
    public const string Address = "127.0.0.107", Key = @"Software\ASCOM\Driver\Telescope\GarriRia";
    /// <summary>
    /// Every value the key held before the run, written back by Dispose.
    /// </summary>
    readonly Dictionary<string, object> saved = new Dictionary<string, object>();
    readonly Process device;

    public Unit()
    {
        string root = AppDomain.CurrentDomain.BaseDirectory;
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(root, "profile"));
        using (RegistryKey key = Registry.CurrentUser.CreateSubKey(Key))
        {
            foreach (string name in key.GetValueNames()) saved[name] = key.GetValue(name);
            key.SetValue("IP Address", Address);
            key.Flush();                       // written now: Mono would write it again at exit, after Dispose
        }
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        device = Process.Start(new ProcessStartInfo("mono", Path.Combine(root, "bin/Devices.exe") + " wirelessunit " + Address) { UseShellExecute = false, RedirectStandardError = true });
        // Standard error is read asynchronously and thrown away, so an unread, full pipe cannot
        // stall the unit.
        device.ErrorDataReceived += (s, e) => { };
        device.BeginErrorReadLine();
        // Up to 100 tries, each a 300 ms receive wait plus 100 ms, for the unit to answer; if it
        // never answers, the constructor goes on anyway.
        for (int i = 0; i < 100 && Ask("$SYVER?") == null; i++) Thread.Sleep(100);
    }

    public void Dispose()
    {
        device.Kill();
        device.WaitForExit();
        // Deleting the whole tree and writing back only the saved values removes whatever the
        // tests added, e.g. InitOff; with nothing saved, the key stays gone.
        Registry.CurrentUser.DeleteSubKeyTree(Key, false);
        if (saved.Count > 0)
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(Key))
                foreach (var value in saved) key.SetValue(value.Key, value.Value);
    }

    // A command straight to the unit, to see its state.
    public static string Ask(string command)
    {
        using (var udp = new UdpClient())
        {
            // A reply that takes longer than 300 ms raises SocketException, which becomes null
            // below.
            udp.Client.ReceiveTimeout = 300;
            // Connect fixes the remote end on port 60023, so Send needs no address and only that
            // end's datagrams are received.
            udp.Connect(Address, 60023);
            byte[] bytes = Encoding.ASCII.GetBytes(command + "\r\n");
            udp.Send(bytes, bytes.Length);
            var from = new IPEndPoint(IPAddress.Any, 0);
            try { return Encoding.ASCII.GetString(udp.Receive(ref from)).Trim(); }
            catch (SocketException) { return null; }
        }
    }
}

// The driver as a client creates it (ProgId ASCOM.GarriRia.Telescope), talking UDP to the stand-in unit.
public class TelescopeTests : IClassFixture<Unit>
{
    readonly Telescope scope = new Telescope();

    /// <summary>
    /// Takes the value at index among the comma-separated values after '=' in the $MTSTA? reply.
    /// The tests read index 8 as RA in hours and 9 as Dec in degrees. InvariantCulture keeps the
    /// dot a decimal point under any thread culture.
    /// </summary>
    static double Field(int index) => double.Parse(Unit.Ask("$MTSTA?").Split('=')[1].Split(',')[index], CultureInfo.InvariantCulture);

    /// <summary>
    /// Searches child controls too; the [0] throws if no control has the name.
    /// </summary>
    static T Control<T>(Form form, string name) where T : Control => (T)form.Controls.Find(name, true)[0];

    // A click that may open a window of its own: it runs from the message loop, after this tick.
    static bool Click(Form form, string name)
    {
        // Returns true so that a step can end with the click and count as done.
        form.BeginInvoke(new Action(Control<Button>(form, name).PerformClick));
        return true;
    }

    // Opens a dialog and runs one step a tick on the topmost window; a step that returns false runs again. Message
    // boxes are closed and their captions returned.
    static List<string> Drive(Action open, params Func<Form, bool>[] steps)
    {
        var captions = new List<string>();
        int next = 0;
        using (var timer = new Timer { Interval = 150 })
        {
            timer.Tick += (s, e) =>
            {
                // The topmost modal window is the last modal form in OpenForms.
                Form top = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal);
                // Nothing happens while no modal window is up or after the last step, though the
                // timer keeps ticking until the dialog closes.
                if (top == null || next >= steps.Length) return;
                // Any other modal window is taken for a message box: its caption is kept and it is
                // closed without using up a step.
                if (!(top is SetupDialogForm) && !(top is frmUpdate)) { captions.Add(top.Text); top.Close(); return; }
                // next moves on before the step runs and moves back if the step returns false, so
                // the same step runs again on the next tick.
                if (!steps[next++](top)) next--;
            };
            timer.Start();
            // open() blocks in the dialog's modal loop, which also runs the timer's ticks; the
            // timer is disposed only after it returns.
            open();
        }
        // Every step must have run; a dialog that closed early leaves next short.
        Assert.Equal(steps.Length, next);
        return captions;
    }

    [Fact]
    public void SetupDialogReadsTheUnitSetsItsSiteAndSavesTheSettings()
    {
        Unit.Ask("$SYLTM=2010,1,2,3,4,5");     // more than 1000 days off: the dialog sets the unit's clock and site
        Unit.Ask("$MTGTS=400");
        string model = null, firmware = null, speed = null;
        bool update = false;
        // The steps: check the connection; read what it filled in, type 36 latitude degrees and
        // send the site; type a non-numeric longitude and send again, which raises the one Input
        // Error box; then tick InitOff and save with OK.
        var captions = Drive(scope.SetupDialog,
            f => Click(f, "cmdCheckConnect"),
            f =>
            {
                model = Control<GroupBox>(f, "grbMountSettings").Text;
                firmware = Control<Label>(f, "lblFirmeVer").Text;
                speed = Control<ComboBox>(f, "cmbGotoSpd").Text;
                update = Control<Button>(f, "btnWlUpdate").Enabled;
                Control<TextBox>(f, "txtLatitude0").Text = "36";
                return Click(f, "btnSiteInfo");
            },
            f => { Control<TextBox>(f, "txtLongitude0").Text = "east"; return Click(f, "btnSiteInfo"); },
            f => { Control<CheckBox>(f, "chkInitOff").Checked = true; return Click(f, "cmdOK"); });
        Assert.Equal(new[] { "Input Error" }, captions);
        Assert.Equal("Mount SX2", model);
        Assert.Equal("2.20", firmware);
        Assert.Equal("x400", speed);
        Assert.True(update);                   // 2.20 is older than the driver's 2.3
        // The site in the unit has the typed 36 latitude degrees and not the rejected longitude.
        Assert.Equal("$SYLOC=139.506,36.258,9", Unit.Ask("$SYLOC?"));
        Assert.StartsWith("$SYLTM=" + DateTime.Now.Year + ",", Unit.Ask("$SYLTM?"));
        using (RegistryKey key = Registry.CurrentUser.OpenSubKey(Unit.Key))
        {
            Assert.Equal("True", key.GetValue("InitOff"));
            Assert.Equal("36", key.GetValue("Latitude0"));
        }
    }

    // West and south: the minutes and seconds go away from zero with the degrees' sign.
    [Fact]
    public void SetupDialogSendsAWesternSouthernSite()
    {
        Drive(scope.SetupDialog,
            f => Click(f, "cmdCheckConnect"),
            f =>
            {
                Control<TextBox>(f, "txtLongitude0").Text = "-70";
                Control<TextBox>(f, "txtLongitude1").Text = "30";
                Control<TextBox>(f, "txtLongitude2").Text = "0";
                Control<TextBox>(f, "txtLatitude0").Text = "-33";
                Control<TextBox>(f, "txtLatitude1").Text = "15";
                Control<TextBox>(f, "txtLatitude2").Text = "0";
                return Click(f, "btnSiteInfo");
            },
            f => Click(f, "cmdCancel"));
        // -70° − 30/60 gives -70.5 and -33° − 15/60 gives -33.25.
        Assert.StartsWith("$SYLOC=-70.5,-33.25,", Unit.Ask("$SYLOC?"));
    }

    [Fact]
    public void UpdateWindowRefusesTheFirmwareThatIsNotHad()
    {
        string text = null;
        // "u is frmUpdate" and "f is SetupDialogForm" hold their steps back until that window is
        // on top, and the fourth step repeats until "Transfer Time" shows.
        Drive(scope.SetupDialog,
            f => Click(f, "cmdCheckConnect"),
            f => Click(f, "btnWlUpdate"),
            u => u is frmUpdate && Click(u, "btnStart"),
            u => (text = Control<TextBox>(u, "txtRecived").Text).Contains("Transfer Time") && Click(u, "btnCancel"),
            f => f is SetupDialogForm && Click(f, "cmdCancel"));
        Assert.StartsWith("\r\nFile checksum error!", text);
        Assert.Equal("$SYUPD=00000000", Unit.Ask("$SYUPD?"));   // no block went to the unit
        Assert.Equal("$SYVER=2.20", Unit.Ask("$SYVER?"));
    }

    [Fact]
    public void SlewsAndSyncs()
    {
        // west is LST − 1 h and east LST + 2 h, kept within 0–24; e.g. LST 23.5 gives (23.5 + 23)
        // % 24 = 22.5 and (23.5 + 2) % 24 = 1.5.
        double lst = scope.SiderealTime, west = (lst + 23) % 24, east = (lst + 2) % 24;
        scope.SlewToCoordinates(west, 30);     // returns when the goto is over
        Assert.Equal(west, scope.RightAscension, 1e-3);
        Assert.Equal(30, scope.Declination, 3);
        // West of the meridian (hour angle +1 h) the mount is on pierEast; the east target at hour
        // angle −2 h needs pierWest.
        Assert.Equal(PierSide.pierEast, scope.SideOfPier);
        Assert.Equal(PierSide.pierWest, scope.DestinationSideOfPier(east, 40));
        Assert.Throws<InvalidValueException>(() => scope.SlewToCoordinates(25, 10));
        scope.SlewToCoordinatesAsync(east, 40);
        Assert.True(scope.Slewing);
        // The goto must be over within 2.3 s.
        Thread.Sleep(2300);
        Assert.False(scope.Slewing);
        Assert.Equal(east, scope.RightAscension, 1e-3);
        scope.SyncToCoordinates(west, 41);
        // Field(8) is the unit's own RA, so the sync reached the unit and not just the driver.
        Assert.Equal(west, Field(8), 1e-3);
        scope.TargetRightAscension = east;
        scope.TargetDeclination = 50;
        scope.SlewToTarget();
        Assert.Equal(50, scope.Declination, 3);
        scope.TargetDeclination = 51;
        scope.SyncToTarget();
        Assert.Equal(51, Field(9), 3);
        Assert.Throws<InvalidValueException>(() => scope.TargetDeclination = 91);
        // After SyncToTarget and the rejected 91, SlewToTarget finds no target set.
        Assert.Throws<ValueNotSetException>(() => scope.SlewToTarget());
    }

    // A PC whose regional settings write a comma for the decimal point: the unit's commands and replies keep the dot.
    [Fact]
    public void SlewsAndSyncsWithCommaDecimals()
    {
        CultureInfo culture = Thread.CurrentThread.CurrentCulture;
        // de-DE writes decimals with a comma, e.g. 30,5.
        Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
        try
        {
            double west = (scope.SiderealTime + 23) % 24;
            scope.SlewToCoordinates(west, 30.5);
            Assert.Equal(west, Field(8), 1e-3);
            Assert.Equal(west, scope.RightAscension, 1e-3);
            Assert.Equal(30.5, scope.Declination, 3);
            scope.SyncToCoordinates(west, 31.25);
            Assert.Equal(31.25, Field(9), 3);
        }
        finally { Thread.CurrentThread.CurrentCulture = culture; }
    }

    [Fact]
    public void MovesAnAxisAndAborts()
    {
        double lst = scope.SiderealTime, west = (lst + 23) % 24;
        scope.SlewToCoordinates(west, 30);
        scope.MoveAxis(TelescopeAxes.axisSecondary, 1.25);
        Assert.True(scope.Slewing);
        Thread.Sleep(1000);
        scope.MoveAxis(TelescopeAxes.axisSecondary, 0);
        Assert.False(scope.Slewing);
        // 1.25° a second for about 1 s moves Dec about 1.25°; 1.0–1.8 leaves room for timing.
        Assert.InRange(scope.Declination - 30, 1.0, 1.8);
        Assert.Throws<InvalidValueException>(() => scope.MoveAxis(TelescopeAxes.axisPrimary, 5));
        // The tertiary axis is not supported at all, which is a different exception from an
        // out-of-range rate.
        Assert.Throws<MethodNotImplementedException>(() => scope.MoveAxis(TelescopeAxes.axisTertiary, 1));
        scope.SlewToCoordinatesAsync((lst + 2) % 24, 40);
        scope.AbortSlew();                     // stops, then tracks where it stands
        Thread.Sleep(2300);
        Assert.False(scope.Slewing);
        Assert.InRange(scope.RightAscension, west - 0.1, west + 0.1);   // stopped near where the goto began
    }

    [Fact]
    public void PulseGuidesAtTheGuideRate()
    {
        scope.SlewToCoordinates((scope.SiderealTime + 23) % 24, 30);
        scope.GuideRateRightAscension = 0;
        scope.GuideRateDeclination = 15.041 / 3600;    // sidereal
        scope.MoveAxis(TelescopeAxes.axisSecondary, 0);   // ends the move that setting the rates starts
        Thread.Sleep(1300);
        double dec = Field(9);
        scope.PulseGuide(GuideDirections.guideNorth, 1000);
        // PulseGuide returns at once and the pulse runs on; it is over after 1.2 s.
        Assert.True(scope.IsPulseGuiding);
        Thread.Sleep(1200);
        Assert.False(scope.IsPulseGuiding);
        // 15.041" a second for 1 s is 15.041/3600 ≈ 0.0042°.
        Assert.InRange(Field(9) - dec, 0.0038, 0.0046);  // 15 arcseconds
    }

    [Fact]
    public void ParksAtTheSetPosition()
    {
        double lst = scope.SiderealTime;
        scope.SlewToCoordinates((lst + 23) % 24, 30);
        // Records the pointing after the first slew as the park position; its azimuth and altitude
        // are the values to compare later.
        scope.SetPark();
        double az = scope.Azimuth, alt = scope.Altitude;
        scope.SlewToCoordinates((lst + 2) % 24, 40);
        scope.Park();
        try
        {
            Assert.True(scope.AtPark);
            Assert.Throws<ParkedException>(() => scope.SlewToCoordinates(lst, 40));
            Assert.Throws<ParkedException>(() => scope.AbortSlew());
            Thread.Sleep(2300);
            Assert.Equal(az, scope.Azimuth, 0.1);
            Assert.Equal(alt, scope.Altitude, 0.1);
        }
        finally { scope.Unpark(); }
        Assert.False(scope.AtPark);
    }

    [Fact]
    public void FindsHomeAndKeepsTheSiteAndClock()
    {
        scope.SiteLongitude = 140.25;
        Assert.Equal(140.25, scope.SiteLongitude);
        Assert.Throws<InvalidValueException>(() => scope.SiteLatitude = 95);
        var t = new DateTime(2026, 3, 1, 12, 0, 0, DateTimeKind.Utc);
        scope.UTCDate = t;
        // The clock set reads back within 2 s of the value written.
        Assert.InRange((scope.UTCDate - t).TotalSeconds, 0, 2);
        scope.FindHome();
        // FindHome returns before the mount gets home.
        Assert.False(scope.AtHome);
        Thread.Sleep(2300);
        Assert.True(scope.AtHome);
        Assert.Equal(90, scope.Declination, 3);
        // The tolerance 1e-2 is in hours of RA.
        Assert.Equal(scope.SiderealTime, scope.RightAscension, 1e-2);   // home points at the meridian
        // Puts the unit's clock back to now for the tests that share it.
        scope.UTCDate = DateTime.UtcNow;
    }
}
