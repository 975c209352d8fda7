/*
 * Tests for the GarriRia Telescope driver, covering connect, clock and site settings, slews,
 * syncs, parking, axis moves, guiding, the TCP link and the setup dialog. The static constructor
 * sets the profile and log folders under the test binaries and writes the unit's address before
 * any driver exists. Each test's constructor finds the repository root, starts the device process,
 * waits until it answers, then builds the driver. Dispose disconnects, unparks the static
 * TelescopeHardware and kills the process. Ask and Field read the unit's state directly, so checks
 * do not depend on the driver's own reads, and Pump, Find and Button work the WinForms dialogs.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.GarriRia.Connection;
using ASCOM.GarriRia.Telescope;
using ASCOM.Utilities;
using Xunit;
using Telescope = ASCOM.GarriRia.Telescope.Telescope;
using Timer = System.Windows.Forms.Timer;

// The served driver as a client creates it, talking UDP to the stand-in Wireless Unit (bin/Devices.exe wirelessunit)
// on a loopback address of these tests; the Profile holds that address, as the setup dialog stores it.
public class TelescopeTests : IDisposable
{
    const string Address = "127.0.0.150", Id = "ASCOM.GarriRia.Telescope.Telescope";
    /// <summary>
    /// The profile lives beside the binaries and persists between runs, so the address is rewritten
    /// each time.
    /// </summary>
    static readonly string root = AppDomain.CurrentDomain.BaseDirectory;
    readonly Process device;
    readonly Telescope scope;

    static TelescopeTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(root, "profile"));
        Environment.SetEnvironmentVariable("ASCOM_LOGS", Path.Combine(root, "logs"));
        // The address must be in the profile before any Telescope is created, because the driver
        // reads it from there.
        new Profile().WriteValue(Id, "IP Address", Address);
    }

    public TelescopeTests()
    {
        string top = root;
        while (!File.Exists(Path.Combine(top, "Robotics.slnx"))) top = Path.GetDirectoryName(top.TrimEnd('/'));
        device = Process.Start(new ProcessStartInfo("mono", Path.Combine(top, "bin/Devices.exe") + " wirelessunit " + Address) { UseShellExecute = false, RedirectStandardError = true });
        // Standard error is read and discarded, so a full pipe cannot stall the device process.
        device.ErrorDataReceived += (s, e) => { };
        device.BeginErrorReadLine();
        // Up to 100 tries of (300 ms receive timeout + 100 ms) are spent waiting for the unit to
        // answer its version query.
        for (int i = 0; i < 100 && Ask("$SYVER?") == null; i++) Thread.Sleep(100);
        scope = new Telescope();
    }

    public void Dispose()
    {
        scope.Connected = false;
        // TelescopeHardware is static, and a park left by one test would refuse the next test's
        // slews.
        TelescopeHardware.Unpark();
        // The check is needed because one test has already killed the device.
        if (!device.HasExited) device.Kill();
        device.WaitForExit();
    }

    // A command straight to the stand-in unit, to see its state.
    static string Ask(string command)
    {
        using (var udp = new UdpClient())
        {
            // A reply missing after 300 ms raises SocketException, which Ask turns into null.
            udp.Client.ReceiveTimeout = 300;
            udp.Connect(Address, 60023);
            byte[] bytes = Encoding.ASCII.GetBytes(command + "\r\n");
            udp.Send(bytes, bytes.Length);
            var from = new IPEndPoint(IPAddress.Any, 0);
            try { return Encoding.ASCII.GetString(udp.Receive(ref from)).Trim(); }
            catch (SocketException) { return null; }
        }
    }

    /// <summary>
    /// Splits a reply such as "$MTAGS=2,0.5" after '=' and then on commas; index 1 gives 0.5. The
    /// tests read field 8 of $MTSTA? as RA hours and field 9 as Dec degrees.
    /// </summary>
    static double Field(string command, int index) => double.Parse(Ask(command).Split('=')[1].Split(',')[index], System.Globalization.CultureInfo.InvariantCulture);

    static void Pump(Func<bool> until)
    {
        // This waits up to 500 × 20 ms, about 10 s. DoEvents lets the dialog's handlers and posted
        // callbacks run on this thread.
        for (int i = 0; i < 500 && !until(); i++) { Application.DoEvents(); Thread.Sleep(20); }
    }

    static T Find<T>(Control parent, Func<T, bool> match) where T : Control =>
        parent.Controls.Cast<Control>().Select(c => c is T t && match(t) ? t : Find(c, match)).FirstOrDefault(c => c != null);

    /// <summary>
    /// The tag tells apart buttons that share a label, such as the several SET buttons.
    /// </summary>
    static Button Button(Control form, string text, string tag = null) => Find<Button>(form, b => b.Text == text && (tag == null || (string)b.Tag == tag));

    [Fact]
    public void ConnectsAndReadsTheUnit()
    {
        Assert.Throws<NotConnectedException>(() => scope.RightAscension);
        scope.Connected = true;
        Assert.True(scope.Connected);
        Assert.Equal(35.25, scope.SiteLatitude);
        Assert.Equal(139.5, scope.SiteLongitude);
        // 7 fixed rates, 1.25 and 2.08 below the model's top goto speed (1000 x sidereal), then a range up to it
        IAxisRates rates = scope.AxisRates(TelescopeAxes.axisPrimary);
        Assert.Equal(10, rates.Count);
        // 1000 × 15.041″/s ÷ 3600 gives about 4.178 °/s.
        Assert.Equal(1000 * 15.041 / 3600, rates[10].Maximum, 9);
    }

    [Fact]
    public void ConnectFailsWhenTheUnitIsSilent()
    {
        device.Kill();
        device.WaitForExit();
        // A silent unit makes the connect throw and leaves Connected false.
        Assert.Throws<DriverException>(() => scope.Connected = true);
        Assert.False(scope.Connected);
    }

    [Fact]
    public void SetsTheClockAndSite()
    {
        scope.Connected = true;
        var t = new DateTime(2025, 3, 1, 12, 0, 0, DateTimeKind.Utc);
        scope.UTCDate = t;
        // The read-back may run up to 2 s past the set time.
        Assert.InRange((scope.UTCDate - t).TotalSeconds, 0, 2);
        Thread.Sleep(1200);                               // one status poll brings the unit's date
        Assert.InRange(scope.SiderealTime, 7.92, 7.95);   // 22.636 h at Greenwich, + 139.5 / 15 h
        scope.SiteLongitude = -75;
        Assert.Equal(-75, scope.SiteLongitude);
        // 200° is outside the longitude range.
        Assert.Throws<InvalidValueException>(() => scope.SiteLongitude = 200);
        // Crossing the equator initialises the mount (home at the south pole) and moves the park to the south.
        scope.SiteLatitude = -30;
        Assert.Equal(-30, scope.SiteLatitude);
        // Field 9, the Dec, now reads the south-pole home of −90.
        Assert.Equal(-90, Field("$MTSTA?", 9));
        Assert.Equal("90", new Profile().GetValue(Id, "Park Position Az"));
    }

    [Fact]
    public void SlewsSyncsAndTracks()
    {
        scope.Connected = true;
        // An RA equal to LST puts the target on the meridian. west is 2 h past it; for example,
        // LST 10 gives 8.
        double lst = scope.SiderealTime, ra = lst, west = (lst + 22) % 24;
        scope.SlewToCoordinates(ra, 40);                  // returns when the goto is over
        Assert.Equal(ra, scope.RightAscension, 1e-4);
        Assert.Equal(40, scope.Declination, 4);
        Assert.True(scope.Tracking);
        Assert.False(scope.Slewing);
        Assert.Throws<InvalidValueException>(() => scope.SlewToCoordinatesAsync((lst + 12) % 24, -60));   // below the horizon
        // The refused slew leaves the earlier target in place.
        Assert.Equal(ra, scope.TargetRightAscension, 6);
        scope.SyncToCoordinates(west, 41);
        // Syncing rewrites the unit's RA to the west value.
        Assert.Equal(west, Field("$MTSTA?", 8), 3);
        scope.TargetDeclination = 20;
        scope.SlewToTargetAsync();
        Assert.True(scope.Slewing);
        Assert.Throws<InvalidValueException>(() => scope.SlewToAltAz(400, 30));
        scope.SlewToAltAz(120, 30);
        // An alt-az slew is accepted during the target slew and turns tracking off.
        Assert.False(scope.Tracking);
        Assert.Equal(120, scope.Azimuth, 1);
        Assert.Equal(30, scope.Altitude, 1);
    }

    [Fact]
    public void SyncsToTheTargetThatTheClientSet()
    {
        scope.Connected = true;
        scope.TargetRightAscension = 3.5;
        scope.TargetDeclination = 25;
        scope.SyncToTarget();
        Assert.Equal(3.5, Field("$MTSTA?", 8), 3);
        // The sync uses the target that the client set, for both RA and Dec.
        Assert.Equal(25, Field("$MTSTA?", 9), 3);
    }

    [Fact]
    public void ParksAndFindsHome()
    {
        scope.Connected = true;
        scope.SlewToAltAz(200, 45);
        scope.SetPark();
        // SetPark stores the current azimuth in the profile.
        Assert.Equal(200, double.Parse(new Profile().GetValue(Id, "Park Position Az")), 1);
        scope.SlewToAltAz(100, 30);
        scope.Park();
        // AtPark is already true while the 2 s park goto is still running.
        Assert.True(scope.AtPark);
        Assert.Throws<ParkedException>(() => scope.SlewToCoordinates(1, 1));
        Assert.Throws<ParkedException>(() => scope.Tracking = true);
        Thread.Sleep(3200);                               // the 2 s goto, then a status poll
        Assert.Equal(200, scope.Azimuth, 1);
        scope.Unpark();
        Assert.False(scope.AtPark);
        scope.FindHome();
        Assert.True(scope.AtHome);
        scope.MoveAxis(TelescopeAxes.axisPrimary, 0);
        // Any MoveAxis, even at rate 0, clears AtHome.
        Assert.False(scope.AtHome);
    }

    [Fact]
    public void MovesAnAxisUntilAborted()
    {
        scope.Connected = true;
        Assert.Throws<InvalidValueException>(() => scope.MoveAxis(TelescopeAxes.axisSecondary, 5));   // above the top speed
        double dec = Field("$MTSTA?", 9);
        scope.MoveAxis(TelescopeAxes.axisSecondary, -0.125);
        Assert.True(scope.Slewing);
        Thread.Sleep(3500);                               // past one command's 3 s: the driver sends it again
        scope.AbortSlew();
        Assert.False(scope.Slewing);
        // 3.5 s at 0.125 °/s is 0.4375°. The negative rate lowers Dec, which the window 0.4–0.5
        // expects.
        Assert.InRange(dec - Field("$MTSTA?", 9), 0.4, 0.5);
    }

    [Fact]
    public void PulseGuidesForTheGivenTime()
    {
        scope.Connected = true;
        scope.GuideRateRightAscension = 2 * 15.041 / 3600;   // twice sidereal
        // The unit holds guide rates as multiples of sidereal: 2 for RA, with Dec left at 0.5.
        Assert.Equal("$MTAGS=2,0.5", Ask("$MTAGS?"));
        scope.PulseGuide(GuideDirections.guideWest, 600);
        Thread.Sleep(300);
        Assert.True(scope.IsPulseGuiding);
        Thread.Sleep(500);
        // The 600 ms pulse is running at 300 ms and over by 800 ms.
        Assert.False(scope.IsPulseGuiding);
        // A 5 ms pulse is refused.
        Assert.Throws<InvalidValueException>(() => scope.PulseGuide(GuideDirections.guideEast, 5));
    }

    [Fact]
    public void TcpTimedCommandAfterAFailureWaitsItsOwnTimeout()
    {
        // Port 0 lets the system choose a free port, which is read back for the connection.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        var unit = new Thread(() =>
        {
            Socket first = listener.AcceptSocket();      // its command gets no reply
            first.Receive(new byte[64]);
            Socket second = listener.AcceptSocket();     // the reconnect
            second.Receive(new byte[64]);
            Thread.Sleep(1500);                          // past the default 500 ms, within the call's 5 s
            second.Send(Encoding.ASCII.GetBytes("$WFAPL=Observatory\r\n"));
            // The first socket closes only after the reply, so the driver's reconnect, not the
            // close, is what is tested.
            first.Close();
            second.Close();
        }) { IsBackground = true };
        unit.Start();
        var tcp = new TcpConnection(new ConnectionParam { type = ConnectionType.TCP, ipAddress = "127.0.0.1", port = ((IPEndPoint)listener.LocalEndpoint).Port });
        Assert.True(tcp.StartConnection());
        Assert.Null(tcp.SendCommand("$SYVER?\r\n"));    // no reply: the link is marked down
        Assert.False(tcp.IsConnected());
        // The 5000 ms timeout covers the reply that comes 1.5 s after the command.
        Assert.Equal("$WFAPL=Observatory\r\n", tcp.SendCommand("$WFAPL?\r\n", 5000));
        tcp.StopConnection();
        listener.Stop();
    }

    [Fact]
    public void SetupDialogChecksTheAddressAndSavesTheSettings()
    {
        var captions = new List<string>();
        int step = 0;
        using (var timer = new Timer { Interval = 100 })
        {
            timer.Tick += (s, e) =>
            {
                // The last modal form is the dialog or a message box over it. Message boxes have
                // their caption recorded and are closed.
                Form top = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal);
                if (top == null) return;
                if (!(top is SetupDialogForm)) { captions.Add(top.Text); top.Close(); return; }
                // The address box holds either the valid address or the bad one typed on the
                // previous round.
                TextBox ip = Find<TextBox>(top, t => t.Text == Address || t.Text.StartsWith("300"));
                ip.Text = step++ == 0 ? "300.1.2.3" : Address;
                // step has already been incremented, so it reads 1 on the first round and 2 on the
                // second; only the second round turns tracing on.
                Find<CheckBox>(top, c => c.Text == "Trace on").Checked = step == 2;
                Find<CheckBox>(top, c => c.Text == "Initialise mount").Checked = false;
                // Clicked after this tick: Mono runs no timer tick while that timer's handler still runs.
                top.BeginInvoke(new Action(Button(top, "OK").PerformClick));
            };
            timer.Start();
            scope.SetupDialog();
        }
        // Exactly one message box appears, the one for the invalid address.
        Assert.Equal(new[] { "Input Error" }, captions);
        var profile = new Profile();
        Assert.Equal(Address, profile.GetValue(Id, "IP Address"));
        Assert.Equal("True", profile.GetValue(Id, "Trace Level"));
        Assert.Equal("False", profile.GetValue(Id, "Init Mount"));
        TelescopeHardware.tl.Enabled = false;
        TelescopeHardware.device.initMount = true;
        // Tracing off and initMount true are written back, undoing what the dialog saved.
        TelescopeHardware.WriteProfile();
    }

    [Fact]
    public void SetupDialogReadsAndSetsTheUnit()
    {
        using (var form = new SetupDialogForm())
        {
            // The form is shown without a modal loop, so Pump must run its messages.
            form.Show();
            Button(form, "CONNECT").PerformClick();
            Label status = Find<Label>(form, l => l.Text == "please wait...");
            Pump(() => status.Text != "please wait...");
            Assert.Equal("Firmware 2.20, mount SX2 1.50", status.Text);
            // The spinner reading 700 shows the unit's goto speed; it is changed to 400 and sent
            // with the SET tagged "Goto speed".
            Find<NumericUpDown>(form, n => n.Value == 700).Value = 400;
            Button(form, "SET", "Goto speed").PerformClick();
            Assert.Equal("$MTGTS=400", Ask("$MTGTS?"));
            // Wi-Fi station mode: only an access point that the unit sees connects.
            Button(form, "SCAN").PerformClick();
            Label station = Find<Label>(form, l => l.Text.StartsWith("Access points"));
            Assert.Equal("Access points: Observatory, Home", station.Text);
            GroupBox wifi = Find<GroupBox>(form, g => g.Text == "Wi-Fi station mode");
            TextBox ssid = wifi.Controls.OfType<TextBox>().First();
            ssid.Text = "Nowhere";
            Button(wifi, "SET").PerformClick();
            Button(wifi, "CONNECT").PerformClick();
            // An SSID missing from the scan cannot connect.
            Assert.Equal("Failed to send the command", status.Text);
            ssid.Text = "Observatory";
            Button(wifi, "SET").PerformClick();
            Button(wifi, "CONNECT").PerformClick();
            Assert.Equal("Station mode: connected, " + Address, station.Text);
            // The firmware that the driver carries (2.60) goes to the unit block by block.
            Button update = Button(form, "UPDATE FIRMWARE");
            Assert.True(update.Enabled);
            update.PerformClick();
            // Waits for either the success or the failure text.
            Pump(() => status.Text.StartsWith("Updated") || status.Text.EndsWith("failed."));
            Assert.Equal("Updated: firmware 2.60", status.Text);
            Assert.Equal("$SYVER=2.60", Ask("$SYVER?"));
        }
    }
}
