/*
 * Exercises the ElbeRa telescope driver against the hand-controller device program through a
 * pseudo-terminal. Mount.Start launches it with a firmware version, and the tests check
 * capabilities, coordinates, slews, syncs, parking, tracking, guiding and the setup dialog. The
 * driver's state is static and shared by every Telescope instance, so each test leaves it
 * disconnected. Restart swaps in a device of another version. Tests that change static settings
 * such as showHc, Latitude or SlewSettleTime put them back in a finally. The driver refreshes its
 * position at most every 500 ms, which is why many steps sleep 600 ms before reading coordinates.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.ElbeRa;
using Xunit;

// The mount core (ElbeRaMount, Serial, PulseGuide, Location) through the driver as a client creates it,
// talking to the stand-in hand controller over a pseudo-terminal.
public class MountTests : IDisposable
{
    /// <summary>
    /// Path of the pseudo-terminal link; Mount.Start points the driver's static Serial.ComPort at
    /// it.
    /// </summary>
    const string Port = "/tmp/ttyElbeRa039Test";
    Process device;
    /// <summary>
    /// Field initializers run before the constructor body, so the Telescope exists before
    /// Mount.Start sets the port.
    /// </summary>
    readonly Telescope telescope = new Telescope();   // first: the driver sets its id before its settings are read

    public MountTests()
    {
        // Firmware "042606", which the V command echoes back in PassesCommandStringsThrough.
        device = Mount.Start(Port, "042606");
    }

    public void Dispose()
    {
        // The finally stops the device even when disconnecting throws.
        try { if (telescope.Connected) telescope.Connected = false; }
        finally { Mount.Stop(device, Port); }
    }

    void Restart(string version)
    {
        // Disconnects before the device goes away, so the next connect starts over with the new
        // controller.
        if (telescope.Connected) telescope.Connected = false;
        Mount.Stop(device, Port);
        // Mount.Start waits until 600 ms after the last stop, so the driver cannot report the old
        // device's position.
        device = Mount.Start(Port, version);
        telescope.Connected = true;
    }

    /// <summary>
    /// Recomputed on each read from the current UTC time, in hours from 0 to 24.
    /// </summary>
    double Lst => Mount.Lst(DateTime.UtcNow);

    [Fact]
    public void ConnectionIsSharedByInstancesAndIdentifiesTheController()
    {
        var second = new Telescope();
        // Both instances connect to the same shared connection.
        telescope.Connected = true;
        second.Connected = true;
        Assert.Contains("Scope Type model 5, HC Version 4.38.06", telescope.DriverInfo);
        Assert.True(telescope.CanSetTracking);
        telescope.Connected = false;                       // the other instance keeps the port
        Assert.True(second.Connected);
        Assert.Equal(90.0, second.Declination, 3);
        second.Connected = false;
        // This instance was disconnected above, and the other instance's disconnect leaves it so.
        Assert.False(telescope.Connected);
        Assert.Throws<NotConnectedException>(() => telescope.RightAscension);
        telescope.Connected = false;                       // a second disconnect does nothing
    }

    [Fact]
    public void IdentifiesOlderAndVersion2ControllersAndRefusesASilentPort()
    {
        // Each Restart reconnects, so the checks read the capabilities of that controller version.
        Restart("3.21.0");                                 // the version as raw bytes
        Assert.Contains("HC Version 3.21.00", telescope.DriverInfo);
        Assert.False(telescope.CanSetTracking);
        Restart("v2");
        Assert.Contains("HC Version 2.00.00", telescope.DriverInfo);
        Assert.False(telescope.CanSlewAsync);
        Assert.Equal(90.0, telescope.Declination, 1);
        telescope.Connected = false;
        Mount.Stop(device, Port);
        // socat runs "sleep 10" as the device, which never answers, so the connect must fail.
        device = Mount.Start(Port, null, "sleep 10");      // a port where nothing answers
        Assert.Throws<DriverException>(() => telescope.Connected = true);
        Assert.False(telescope.Connected);
    }

    [Fact]
    public void ShowsTheHandControlWindowWhileConnected()
    {
        // A static switch read on connect; set here and reset in the finally so other tests run
        // without the window.
        ElbeRaMount.showHc = true;
        try
        {
            telescope.Connected = true;
            Mount.WaitFor(() => Mount.Window("ElbeRa HC") != null);
            Form hc = Mount.Window("ElbeRa HC");
            Button up = hc.Controls.OfType<Button>().First(b => b.Text == "Dec/Alt +");
            telescope.SyncToCoordinates(2.0, 60.0);
            // The window belongs to another thread, so Invoke runs the button's protected
            // OnMouseDown there, as a press of the left button would.
            hc.Invoke((Action)(() => up.GetType().GetMethod("OnMouseDown", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(up, new object[] { new MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0) })));
            Assert.True(telescope.Slewing);
            Thread.Sleep(1000);
            hc.Invoke((Action)(() => up.GetType().GetMethod("OnMouseUp", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(up, new object[] { new MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0) })));
            // More than the 500 ms between the driver's position reads, so the stopped position is
            // read fresh.
            Thread.Sleep(600);
            // From 60 at 1 degree per second, one second of holding gives about 61; the range
            // allows for the press and release.
            Assert.InRange(telescope.Declination, 60.7, 61.8);  // 1 deg/s while held
            telescope.Connected = false;
            Mount.WaitFor(() => Mount.Window("ElbeRa HC") == null);
        }
        finally { ElbeRaMount.showHc = false; }
    }

    [Fact]
    public void ReportsPositionTimeAndSiderealTime()
    {
        telescope.Connected = true;
        Assert.Equal(0.0, telescope.RightAscension, 3);
        Assert.Equal(90.0, telescope.Declination, 3);
        Assert.Equal(52.5167, telescope.Altitude, 2);      // the pole stands at the site's latitude, read from the HC
        Assert.Equal(13.4, telescope.SiteLongitude, 3);
        Assert.InRange((telescope.UTCDate - DateTime.UtcNow).TotalSeconds, -3, 3);
        // The tolerance of 1e-2 hours is 36 seconds of sidereal time.
        Assert.Equal(Lst, telescope.SiderealTime, 1e-2);
        var when = new DateTime(2026, 6, 1, 20, 30, 0, DateTimeKind.Utc);
        telescope.UTCDate = when;                          // set in the HC, read back from it
        Assert.InRange((telescope.UTCDate - when).TotalSeconds, -1, 3);
        Assert.Equal(Mount.Lst(when), telescope.SiderealTime, 1e-2);
        // Puts the controller's clock back to now, so later tests compute their hour angles from
        // the right time.
        telescope.UTCDate = DateTime.UtcNow;               // the driver keeps the mount's time for 2 s
    }

    [Fact]
    public void SlewsSyncAndAsyncSettlesAndAborts()
    {
        telescope.Connected = true;
        // One hour past the current sidereal time, keeping the targets on one side of the meridian
        // and above the horizon.
        double ra = (Lst + 1.0) % 24;
        telescope.SyncToCoordinates(ra, 80.0);
        telescope.SlewToCoordinates((ra + 0.2) % 24, 82.0);    // 3 degrees each way: returns when there
        Assert.Equal((ra + 0.2) % 24, telescope.RightAscension, 1e-2);
        Assert.Equal(82.0, telescope.Declination, 2);
        Assert.False(telescope.Slewing);

        // The async slew must report Slewing for one second after arriving, and the setting is
        // restored even if an assertion fails.
        telescope.SlewSettleTime = 1;
        try
        {
            telescope.SlewToCoordinatesAsync(ra, 80.0);
            Assert.True(telescope.Slewing);
            Thread.Sleep(700);                                 // there after 0.3 s, then settling
            Assert.Equal(80.0, telescope.Declination, 2);
            Assert.True(telescope.Slewing);
            Mount.WaitFor(() => !telescope.Slewing, 3000);
        }
        finally { telescope.SlewSettleTime = 0; }

        // A 50-degree slew toward 30; aborted after one second, it has only covered part of the
        // way.
        telescope.SlewToCoordinatesAsync(ra, 30.0);
        Thread.Sleep(1000);
        telescope.AbortSlew();
        Assert.False(telescope.Slewing);
        Thread.Sleep(600);
        double stopped = telescope.Declination;
        Assert.InRange(stopped, 60.0, 75.0);
        Thread.Sleep(600);
        // Equal after another 600 ms, so the axes really stopped and are not still slewing.
        Assert.Equal(stopped, telescope.Declination, 1e-3);
    }

    [Fact]
    public void RefusesTargetsOutOfRangeBelowTheHorizonOrAgainstTheTracking()
    {
        telescope.Connected = true;
        // Declination -95 is beyond ±90 and RA 25 beyond 24 hours; both fail as invalid values
        // before any slew.
        Assert.Throws<InvalidValueException>(() => telescope.SlewToCoordinates(3.0, -95.0));
        Assert.Throws<InvalidValueException>(() => telescope.SlewToCoordinates(25.0, 10.0));
        // Hour angle 12 hours at Dec -60 is below the horizon at latitude 52.5, so the slew is
        // refused.
        Assert.Throws<ASCOM.InvalidOperationException>(() => telescope.SlewToCoordinates((Lst + 12) % 24, -60.0));
        Assert.Throws<TrackingException>(() => telescope.SlewToAltAz(120.0, 45.0));   // tracking: no alt-az slew
        telescope.Tracking = false;
        Assert.False(telescope.Tracking);
        // With tracking off, an equatorial slew throws TrackingException.
        Assert.Throws<TrackingException>(() => telescope.SlewToCoordinates(Lst, 80.0));
        telescope.SlewToAltAz(0.0, 52.0);                      // near the pole
        // An azimuth just under 360 becomes a small negative number, so both sides of north
        // compare to 0.
        Assert.Equal(0.0, telescope.Azimuth < 180 ? telescope.Azimuth : telescope.Azimuth - 360, 0);
        Assert.Equal(52.0, telescope.Altitude, 0);
        telescope.Tracking = true;
    }

    [Fact]
    public void AltAzSlewChecksItsOwnAltitudeNotTheTarget()
    {
        telescope.Connected = true;
        telescope.Tracking = false;
        telescope.TargetRightAscension = (Lst + 12) % 24;     // a target below the horizon, left from before
        telescope.TargetDeclination = -60.0;
        // The alt-az slew succeeds although the stored target is below the horizon: the stored
        // target is not checked.
        telescope.SlewToAltAz(0.0, 52.0);
        Assert.Equal(52.0, telescope.Altitude, 0);
        telescope.TargetDeclination = 80.0;
        // An altitude of -10 is refused, although the target now set is above the horizon.
        Assert.Throws<ASCOM.InvalidOperationException>(() => telescope.SlewToAltAz(180.0, -10.0));
        telescope.Tracking = true;
    }

    [Fact]
    public void SyncsInTheMountOrWithDriverOffsets()
    {
        telescope.Connected = true;
        telescope.SyncToCoordinates(3.0, 70.0);                // sent to the HC
        // After the sync, the controller's own reply to e starts with this position, so the sync
        // was sent to it.
        Assert.StartsWith("20000000,31C71C00", telescope.CommandString("e", true));
        Assert.Equal(3.0, telescope.RightAscension, 3);
        telescope.SyncToCoordinates(3.0, -10.0);               // south of the equator: read back as -10
        Assert.Equal(-10.0, telescope.Declination, 3);

        // With firmware 031500 the sync is applied as offsets inside the driver, so the
        // controller's raw reply to e stays the fixed string below.
        Restart("031500");                                     // too old: the driver keeps offsets
        telescope.SyncToCoordinates(2.0, 45.0);
        Assert.Equal(2.0, telescope.RightAscension, 3);
        Assert.Equal(45.0, telescope.Declination, 3);
        Assert.Equal("00000000,40000000#", telescope.CommandString("e", true));
        // Syncing to the controller's own reported position leaves offsets of zero.
        telescope.SyncToCoordinates(0.0, 90.0);                // offsets back to none
        Assert.Equal(90.0, telescope.Declination, 3);
    }

    [Fact]
    public void ParksAtTheSetPositionAndUnparks()
    {
        telescope.Connected = true;
        telescope.SyncToCoordinates((Lst + 1.0) % 24, 80.0);
        // The park position is stored in the Profile as a declination and an offset from the
        // meridian.
        telescope.SetPark();                                   // one hour east, Dec 80: kept in the profile
        Assert.Equal(80.0, double.Parse(Mount.Setting("ParkDeclination"), System.Globalization.CultureInfo.InvariantCulture), 3);
        telescope.SlewToCoordinates((Lst + 1.1) % 24, 84.0);
        telescope.Park();
        Assert.True(telescope.AtPark);
        Assert.False(telescope.Tracking);
        Assert.Equal(80.0, telescope.Declination, 2);
        // Lst has moved on since SetPark, yet the RA matches the current Lst + 1: the park is held
        // as an hour angle, not a fixed RA.
        Assert.Equal((Lst + 1.0) % 24, telescope.RightAscension, 1e-2);
        Assert.Throws<ParkedException>(() => telescope.SlewToCoordinates(Lst, 80.0));
        Assert.Throws<ParkedException>(() => telescope.SyncToCoordinates(Lst, 80.0));
        // Parking while parked is accepted.
        telescope.Park();                                      // already parked
        telescope.Unpark();
        Assert.False(telescope.AtPark);
        Assert.True(telescope.Tracking);
    }

    [Fact]
    public void TracksAtItsRatesAndMovesTheAxes()
    {
        telescope.Connected = true;
        telescope.SyncToCoordinates(2.0, 60.0);
        telescope.Tracking = false;                            // the sky runs on: RA grows 15"/s
        Thread.Sleep(2000);
        // Without tracking the RA grows 15 arcseconds a second; 2 s give 30 arcseconds, 30 / 54000
        // ≈ 0.00056 hours.
        Assert.InRange(telescope.RightAscension - 2.0, 0.0003, 0.001);
        telescope.Tracking = true;
        telescope.TrackingRate = DriveRates.driveLunar;
        Assert.Equal(DriveRates.driveLunar, telescope.TrackingRate);
        // The lunar rate is accepted but the King rate is not.
        Assert.Throws<InvalidValueException>(() => telescope.TrackingRate = DriveRates.driveKing);
        telescope.TrackingRate = DriveRates.driveSidereal;

        telescope.MoveAxis(TelescopeAxes.axisSecondary, -2.0);
        Assert.True(telescope.Slewing);
        Thread.Sleep(1000);
        telescope.MoveAxis(TelescopeAxes.axisSecondary, 0.0);
        Assert.False(telescope.Slewing);
        Thread.Sleep(600);
        // About 2 degrees down from 60 in one second at -2 deg/s; the range allows for the start
        // and the stop.
        Assert.InRange(telescope.Declination, 57.0, 58.5);
        // 4.5 deg/s is above the fastest axis rate, and the driver supports no tertiary axis.
        Assert.Throws<InvalidValueException>(() => telescope.MoveAxis(TelescopeAxes.axisPrimary, 4.5));
        Assert.Throws<MethodNotImplementedException>(() => telescope.MoveAxis(TelescopeAxes.axisTertiary, 1.0));
    }

    [Fact]
    public void OlderControllerTracksSiderealOnly()
    {
        Restart("031500");
        Assert.True(telescope.Tracking);
        // Firmware 031500 only tracks at the sidereal rate, cannot stop tracking or move an axis,
        // and cannot set the date.
        Assert.Throws<PropertyNotImplementedException>(() => telescope.Tracking = false);
        telescope.TrackingRate = DriveRates.driveSidereal;
        Assert.Throws<InvalidValueException>(() => telescope.TrackingRate = DriveRates.driveSolar);
        Assert.Throws<MethodNotImplementedException>(() => telescope.MoveAxis(TelescopeAxes.axisPrimary, 1.0));
        Assert.Throws<PropertyNotImplementedException>(() => telescope.UTCDate = DateTime.UtcNow);
    }

    [Fact]
    public void PulseGuidesInTheBackgroundAtTheGuideRates()
    {
        telescope.Connected = true;
        telescope.SyncToCoordinates(2.0, 60.0);
        telescope.GuideRateDeclination = 0.004;                // kept as 57 pulses: 0.00396 deg/s
        // 0.004 deg/s × 14400 = 57.6, kept as 57, which reads back as 57 / 14400 ≈ 0.00396 deg/s.
        Assert.Equal(57 / 14400.0, telescope.GuideRateDeclination, 8);
        telescope.PulseGuide(GuideDirections.guideNorth, 1000);
        // Issued while the north pulse runs, so both pulses run together in the background.
        telescope.PulseGuide(GuideDirections.guideEast, 1000);  // RA axis at 30 of 60: RA grows 7.5"/s
        Assert.True(telescope.IsPulseGuiding);
        Mount.WaitFor(() => !telescope.IsPulseGuiding, 3000);
        Thread.Sleep(600);
        // One second at 0.00396 deg/s moves Dec about 0.004 degrees.
        Assert.InRange(telescope.Declination - 60.0, 0.003, 0.005);
        // RA hours times 15 × 3600 gives arcseconds; one second at 7.5"/s gives about 7.5.
        Assert.InRange((telescope.RightAscension - 2.0) * 15 * 3600, 4.0, 11.0);
        // The guide rate is saved to the Profile after the call returns, so the test polls for it.
        Mount.WaitFor(() => Mount.Setting("GuideRateDeclination") == "57", 3000);
    }

    [Fact]
    public void PulseGuideOfNoDurationEndsGuidingAndKeepsTracking()
    {
        telescope.Connected = true;
        telescope.SyncToCoordinates(2.0, 60.0);
        // Zero-length pulses return at once with no guiding left running.
        telescope.PulseGuide(GuideDirections.guideNorth, 0);
        telescope.PulseGuide(GuideDirections.guideEast, 0);
        Assert.False(telescope.IsPulseGuiding);
        Thread.Sleep(2000);
        Assert.Equal(2.0, telescope.RightAscension, 1e-4);     // RA tracks on: it does not drift
    }

    [Fact]
    public void SideOfPierFollowsTheHourAngleOfTheTarget()
    {
        telescope.Connected = true;
        telescope.SyncToCoordinates((Lst + 2.0) % 24, 80.0);
        telescope.SlewToCoordinates((Lst + 2.0) % 24, 81.0);    // east of the meridian
        // A target 2 hours east of the meridian leaves the mount on pierWest; at Lst + 22, 2 hours
        // west, it is on pierEast.
        Assert.Equal(PierSide.pierWest, telescope.SideOfPier);
        telescope.SyncToCoordinates((Lst + 22.0) % 24, 80.0);
        telescope.SlewToCoordinates((Lst + 22.0) % 24, 81.0);   // west
        Assert.Equal(PierSide.pierEast, telescope.SideOfPier);
    }

    [Fact]
    public void PassesCommandStringsThrough()
    {
        telescope.Connected = true;
        // With raw false the command's reply is still returned whole, including its trailing #.
        Assert.Equal("7#", telescope.CommandString("K7", false));
        Assert.Equal("042606#", telescope.CommandString("V", true));
    }

    [Fact]
    public void SetupDialogSavesItsSettingsAndRefusesChangesWhileConnected()
    {
        // Connecting once loads the site from the controller into the static Location that the
        // form shows.
        telescope.Connected = true;                            // the site is read from the HC
        telescope.Connected = false;
        double latitude = ASCOM.ElbeRa.Location.Latitude;
        // The form is never shown; cmdOK_Click runs by reflection to save what the fields hold.
        using (var form = new SetupDialogForm())                // what OK does (opened, it scans every serial port)
        {
            Assert.Equal("52° 31' ", form.Controls.Find("textBoxLatitude", true)[0].Text);
            // Degrees and minutes, with index 1 of comboBoxNS selecting south: 40 + 30/60 = 40.5,
            // stored as -40.5.
            form.Controls.Find("textBoxLatitude", true)[0].Text = "40 30";
            ((ComboBox)form.Controls.Find("comboBoxNS", true)[0]).SelectedIndex = 1;
            ((NumericUpDown)form.Controls.Find("numericUpDownFocalLength", true)[0]).Value = 1000;
            ((NumericUpDown)form.Controls.Find("numericUpDownSlewSettleTime", true)[0]).Value = 2;
            typeof(SetupDialogForm).GetMethod("cmdOK_Click", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, new object[] { null, EventArgs.Empty });
        }
        try
        {
            Assert.Equal(-40.5, ASCOM.ElbeRa.Location.Latitude, 6);
            // The focal length of 1000 entered in the form is reported as 1.0, metres as the ASCOM
            // interface uses.
            Assert.Equal(2, telescope.SlewSettleTime);
            Assert.Equal(1.0, telescope.FocalLength, 6);
            // The Profile is written in the background, so the test polls for at most 3 s.
            Mount.WaitFor(() => Mount.Setting("SiteLatitude") == "-40.5" && Mount.Setting("FocalLength") == "1000", 3000);

            Assert.Null(ASCOM.ElbeRa.Serial.ComPort);          // no controller found (none scanned): no port
            ASCOM.ElbeRa.Serial.ComPort = Port;
            telescope.Connected = true;                        // connected: a message, nothing else
            // SetupDialog's box is modal on this thread, so a Windows Forms timer ticking in that
            // box's message loop finds the box, records its control texts and caption, and closes
            // it.
            var timer = new System.Windows.Forms.Timer { Interval = 100 };
            string said = null;
            timer.Tick += (s, e) =>
            {
                Form box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == "MessageBoxForm");
                if (box == null) return;
                timer.Stop();
                said = string.Join(" ", box.Controls.Cast<Control>().Select(c => c.Text)) + box.Text;
                box.Close();
            };
            timer.Start();
            telescope.SetupDialog();
            Assert.Contains("ElbeRa ASCOM Driver", said);
        }
        finally
        {
            // Location and SlewSettleTime are static, so they are put back for the tests that
            // follow.
            ASCOM.ElbeRa.Location.Latitude = latitude;
            telescope.SlewSettleTime = 0;
        }
    }
}
