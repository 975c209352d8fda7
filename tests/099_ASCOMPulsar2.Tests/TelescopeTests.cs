/*
 * Exercises the telescope driver through its public ASCOM members. Each test gets a fresh driver
 * whose Profile lives in a temporary folder of its own, chosen through ASCOM_PROFILE before the
 * driver is built. Ready connects, turns tracking on and syncs relative to the current sidereal
 * time, so later slews start from a known point. WaitWhileSlewing polls for about five seconds.
 * Modal setup dialogs are worked by a WinForms timer started before the dialog opens, so its
 * clicks happen inside the dialog's own message loop on this thread. Dispose releases the driver
 * and deletes the profile folder.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Pulsar2;
using ASCOM.Pulsar2.Properties;
using ASCOM.Utilities;
using Xunit;
using NotImplementedException = System.NotImplementedException;

// The driver as a client creates it, over the stand-in mount library (bin/libmeade.so): a German mount at
// latitude 48, longitude 11, starting at home (the pole) and not tracking; slews run at 8 degrees a second.
public class TelescopeTests : IDisposable
{
    /// <summary>
    /// A GUID-named folder under the temp path keeps each test's Profile apart from every other
    /// run. Dispose removes it recursively.
    /// </summary>
    readonly string profile = Path.Combine(Path.GetTempPath(), "ascom099-" + Guid.NewGuid());
    readonly Telescope scope;

    public TelescopeTests()
    {
        // Points ASCOM_PROFILE at this test's own folder before any driver or Profile object
        // exists.
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        // The application setting is written before construction, so every test starts from a
        // known port. ConnectsThroughTheSetPortAndReconnects later changes it to a name that does
        // not open.
        Settings.Default.CommPort = "COM4";
        scope = new Telescope();
    }

    public void Dispose()
    {
        scope.Dispose();
        // The recursive delete removes whatever the Profile stored. The Exists check covers a test
        // that never wrote to the Profile.
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }

    // Connected, tracking, and synced where a slew of a few degrees stays well above the horizon.
    Telescope Ready(double dRA = 0, double dec = 60)
    {
        scope.Connected = true;
        scope.Tracking = true;
        // Adding 24 before the modulo keeps a negative offset inside 0 to 24 hours. For example,
        // SiderealTime 0.5 with dRA -1 gives (0.5 - 1 + 24) % 24 = 23.5 rather than -0.5.
        scope.SyncToCoordinates((scope.SiderealTime + dRA + 24) % 24, dec);
        return scope;
    }

    bool WaitWhileSlewing()
    {
        // Makes at most 50 polls of 100 ms, about five seconds in all. At 8 degrees a second that
        // covers a slew of up to roughly 40 degrees.
        for (int i = 0; i < 50 && scope.Slewing; i++) Thread.Sleep(100);
        // Returns the state after the wait, so callers assert false to show that the slew ended in
        // time.
        return scope.Slewing;
    }

    [Fact]
    public void RegistersInTheProfileAndUnregisters()
    {
        // Registration stores the driver's description as the ProgID's default value, which is
        // read back with the empty value name.
        Telescope.RegisterASCOM(typeof(Telescope));
        using (var p = new Profile { DeviceType = "Telescope" })
        {
            Assert.Equal("ASCOM Telescope Driver for Pulsar 2", p.GetValue("ASCOM.Pulsar2.Telescope", ""));
            // Unregistering inside the using block lets the same Profile instance confirm that the
            // entry is gone.
            Telescope.UnregisterASCOM(typeof(Telescope));
            Assert.False(p.IsRegistered("ASCOM.Pulsar2.Telescope"));
        }
    }

    // The dialog is modal: a timer of this thread fires inside its loop and works it as a user would.
    static void OnDialog(string port, string button)
    {
        // A WinForms timer ticks on the thread that created it, so it fires while SetupDialog's
        // modal loop is running on this thread.
        var timer = new System.Windows.Forms.Timer { Interval = 100 };
        timer.Tick += (s, e) =>
        {
            Form form = Application.OpenForms.OfType<SetupDialogForm>().FirstOrDefault(f => f.Visible);
            // Ticks that come before the dialog is visible do nothing. The timer stops only once a
            // visible form is found, so it acts exactly once.
            if (form == null) return;
            timer.Stop();
            // Single requires the form to hold exactly one combo box. The port text is set before
            // the click so that OK has a value to save.
            form.Controls.OfType<ComboBox>().Single().Text = port;
            // The button is found by its caption text, not by its control name.
            form.Controls.OfType<Button>().First(b => b.Text == button).PerformClick();
        };
        timer.Start();
    }

    [Fact]
    public void SetupDialogSavesThePortOnOkAndKeepsItOnCancel()
    {
        // The timer is armed first because SetupDialog blocks until the dialog closes.
        OnDialog("COM7", "OK");
        scope.SetupDialog();
        using (var p = new Profile { DeviceType = "Telescope" })
            Assert.Equal("COM7", p.GetValue("ASCOM.Pulsar2.Telescope", "CommPort"));
        // Cancel must keep the port that OK saved in the first dialog. This time the port is
        // checked through the application settings rather than the Profile.
        OnDialog("COM9", "Cancel");
        scope.SetupDialog();
        Assert.Equal("COM7", Settings.Default.CommPort);
        // A connect still succeeds on the port that OK saved.
        scope.Connected = true;
        Assert.True(scope.Connected);
    }

    [Fact]
    public void ConnectsThroughTheSetPortAndReconnects()
    {
        // Reading the position before connecting throws instead of returning a value.
        Assert.Throws<NotConnectedException>(() => scope.RightAscension);
        scope.Connected = true;
        Assert.True(scope.Connected);
        scope.Connected = false;
        Assert.False(scope.Connected);
        Assert.Throws<NotConnectedException>(() => scope.Park());
        scope.Connected = true;                                            // the same handle again
        // After reconnecting, the mount still reports that it is at its starting home position.
        Assert.True(scope.AtHome);
        // Dispose also disconnects, so Connected reads false afterwards.
        scope.Dispose();
        Assert.False(scope.Connected);

        Settings.Default.CommPort = "COMX";                                // no such port: stays unconnected
        // Connecting on the bad port does not throw. It only leaves Connected false, and later
        // calls throw NotConnectedException.
        var other = new Telescope();
        other.Connected = true;
        Assert.False(other.Connected);
        Assert.Throws<NotConnectedException>(() => other.Tracking = true);
    }

    [Fact]
    public void ReadsPositionSiteAndTimeInTheClientsUnits()
    {
        scope.Connected = true;
        Assert.Equal(90, scope.Declination, 6);                            // home: the pole, hour angle 0
        // At hour angle 0 the right ascension equals local sidereal time. The tolerance of 1e-3
        // hours is about 3.6 seconds of time.
        Assert.Equal(scope.SiderealTime, scope.RightAscension, 1e-3);
        // The pole's altitude equals the site latitude of 48, and its azimuth is 0.
        Assert.Equal(48, scope.Altitude, 6);
        Assert.Equal(0, scope.Azimuth, 6);
        Assert.Equal(AlignmentModes.algGermanPolar, scope.AlignmentMode);
        Assert.Equal(PierSide.pierEast, scope.SideOfPier);
        Assert.Equal(48, scope.SiteLatitude, 6);
        double st = scope.SiderealTime;
        scope.SiteLongitude = -79;                                         // 90 degrees west: 6 hours earlier
        scope.SiteLatitude = -33.5;
        Assert.Equal(-79, scope.SiteLongitude, 6);
        Assert.Equal(-33.5, scope.SiteLatitude, 6);
        // Moving from longitude 11 to -79 is a change of 90 degrees, which is 6 hours, so the
        // expected value is st + 18 modulo 24. For example, st 3.0 gives 21.0.
        Assert.Equal((st + 18) % 24, scope.SiderealTime, 1e-3);
        scope.UTCDate = new DateTime(2000, 1, 1, 12, 0, 0, DateTimeKind.Utc);   // GMST 18.6974 h at J2000
        // 79 / 15 is 5.2667 hours, so the expected value is 18.6974 - 5.2667 = 13.4307 h, checked
        // to two decimals.
        Assert.Equal(18.6974 - 79 / 15.0, scope.SiderealTime, 2);
        Assert.InRange((DateTime.UtcNow - scope.UTCDate).TotalSeconds, -1, 1);   // read from the computer's clock
    }

    [Fact]
    public void SlewsSyncsAndAbortsOnTheTarget()
    {
        // The sync point is one hour west of the meridian: RA is sidereal time minus 1.
        Ready(-1);
        double ra = scope.RightAscension;
        scope.SlewToCoordinatesAsync((ra + 0.4) % 24, 64);                // 6 and 4 degrees
        // Slewing is already true when the async call returns.
        Assert.True(scope.Slewing);
        // 6 degrees at 8 degrees a second takes under a second, well inside the five-second wait.
        Assert.False(WaitWhileSlewing());
        Assert.Equal((ra + 0.4) % 24, scope.RightAscension, 1e-3);
        Assert.Equal(64, scope.Declination, 6);
        Assert.Equal(64, scope.TargetDeclination, 6);
        Assert.Equal(PierSide.pierEast, scope.SideOfPier);               // west of the meridian

        scope.TargetRightAscension = (ra + 2) % 24;                       // east of the meridian, 30 degrees away
        scope.TargetDeclination = 76.5;
        scope.SlewToTargetAsync();
        // 700 ms stops the slew well short of its 30-degree move.
        Thread.Sleep(700);
        // AbortSlew takes effect before it returns: Slewing is false immediately after.
        scope.AbortSlew();
        Assert.False(scope.Slewing);
        // The declination range 65 to 74 lies strictly between the start of 64 and the target of
        // 76.5.
        Assert.InRange(scope.Declination, 65, 74);
        Assert.Equal(PierSide.pierWest, scope.SideOfPier);
        // SyncToTarget uses the target set above, so the position jumps to it without any motion.
        scope.SyncToTarget();
        Assert.Equal((ra + 2) % 24, scope.RightAscension, 1e-3);
        Assert.Equal(76.5, scope.Declination, 6);
        scope.SideOfPier = PierSide.pierEast;
        Assert.Equal(PierSide.pierEast, scope.SideOfPier);
        // pierUnknown is refused with System.NotImplementedException, which is aliased at the top
        // of the file, not the ASCOM exception of that name.
        Assert.Throws<NotImplementedException>(() => scope.SideOfPier = PierSide.pierUnknown);
    }

    [Fact]
    public void MovesAxesAtTheRatesBandAndPulseGuides()
    {
        Ready(dec: 50);
        // AxisRates is a 1-based collection, hence the range starts at 1. Its maxima are the
        // levels 1 to 4 that MoveAxis takes below.
        Assert.Equal(new[] { 1.0, 2, 3, 4 }, Enumerable.Range(1, scope.AxisRates(TelescopeAxes.axisPrimary).Count)
            .Select(i => scope.AxisRates(TelescopeAxes.axisPrimary)[i].Maximum));
        double ra = scope.RightAscension;
        scope.MoveAxis(TelescopeAxes.axisPrimary, 3);                      // the find speed, 1 degree a second, east
        Assert.True(scope.Slewing);
        Thread.Sleep(600);
        scope.MoveAxis(TelescopeAxes.axisPrimary, 0);
        Assert.False(scope.Slewing);
        // Multiplying RA hours by 15 gives degrees. 0.6 s at 1 degree a second is 0.6, and the
        // range 0.5 to 1 allows for timing.
        Assert.InRange((scope.RightAscension - ra) * 15, 0.5, 1);
        scope.MoveAxis(TelescopeAxes.axisSecondary, -4);                   // slew speed, south
        Thread.Sleep(400);
        scope.MoveAxis(TelescopeAxes.axisSecondary, 0);
        // 0.4 s at 8 degrees a second is 3.2 degrees south of 50, about 46.8.
        Assert.InRange(scope.Declination, 46, 48.5);
        Assert.Throws<InvalidValueException>(() => scope.MoveAxis(TelescopeAxes.axisTertiary, 2));

        double dec = scope.Declination;
        // The expected shift is 15 arc seconds a second times 0.5 times 0.4 s, which is 3 arc
        // seconds.
        scope.PulseGuide(GuideDirections.guideNorth, 400);                 // half the sidereal rate: 3 arc seconds
        Assert.True(scope.IsPulseGuiding);
        Thread.Sleep(600);
        // 600 ms leaves margin after the 400 ms pulse, so guiding must have ended by then.
        Assert.False(scope.IsPulseGuiding);
        // Multiplying the declination change in degrees by 3600 gives arc seconds, compared to one
        // decimal place.
        Assert.Equal(3.0, (scope.Declination - dec) * 3600, 1);
    }

    [Fact]
    public void ParksAtTheSetPositionUnparksAndFindsHome()
    {
        // The sync point is an hour east of the meridian at declination 60, and SetPark records it
        // as the park position.
        Ready(1);
        double ra = scope.RightAscension;
        scope.SetPark();
        // Syncing away means that Park has to slew back to declination 60.
        scope.SyncToCoordinates((ra + 0.3) % 24, 64);
        scope.Park();
        // Park returns before its slew ends, so AtPark stays false until the motion stops.
        Assert.False(scope.AtPark);
        Assert.False(WaitWhileSlewing());
        Assert.True(scope.AtPark);
        // Parking also turns tracking off.
        Assert.False(scope.Tracking);
        Assert.Equal(60, scope.Declination, 6);
        scope.SlewToCoordinatesAsync(ra, 62);                              // refused while parked
        Assert.False(scope.Slewing);
        // Unparking turns tracking back on.
        scope.Unpark();
        Assert.False(scope.AtPark);
        Assert.True(scope.Tracking);

        // FindHome runs in the background like a slew. Home is the pole, at declination 90.
        scope.FindHome();
        Assert.False(WaitWhileSlewing());
        Assert.True(scope.AtHome);
        Assert.Equal(90, scope.Declination, 6);
    }

    [Fact]
    public void TracksAtTheChosenRate()
    {
        Ready();
        var rates = scope.TrackingRates;
        // TrackingRates is 1-based as well. Its items are DriveRates values whose names join into
        // the expected string.
        Assert.Equal("driveSidereal driveLunar driveSolar", string.Join(" ", Enumerable.Range(1, rates.Count).Select(i => rates[i])));
        scope.TrackingRate = DriveRates.driveSolar;
        Assert.Equal(DriveRates.driveSolar, scope.TrackingRate);
        scope.TrackingRate = DriveRates.driveLunar;
        Assert.True(scope.Tracking);
        // driveKing is refused, and the lunar rate set before it stays in place.
        Assert.Throws<NotImplementedException>(() => scope.TrackingRate = DriveRates.driveKing);
        Assert.Equal(DriveRates.driveLunar, scope.TrackingRate);
        scope.Tracking = false;                                            // the sky runs on: RA grows 15"/s
        double ra = scope.RightAscension;
        Thread.Sleep(1000);
        // One second at 15 arc seconds a second is expected. Multiplying hours by 3600 and then by
        // 15 gives arc seconds, allowed to fall between 14 and 17.
        Assert.InRange((scope.RightAscension - ra) * 3600 * 15, 14, 17);
        Assert.Throws<NotImplementedException>(() => scope.TrackingRate);  // stopped has no drive rate
    }
}
