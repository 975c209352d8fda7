using System;
using System.Diagnostics;
using System.Linq;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Dorrovan;
using Xunit;

// This run's settings: the mount's clock is set from the PC on connect, which an aligned mount refuses.
static partial class Mount
{
    /// <summary>
    /// Mount's static constructor calls Settings after its own Setting calls and before
    /// DorrovanMount.Init, so this value is in the Profile before the driver reads its settings
    /// once for the process.
    /// </summary>
    static partial void Settings() => Setting("UsePCTime", "True");
}

// The mount core (DorrovanMount with its serial link, throttles, pulse guiding and PEC) through the Telescope as a
// client creates it, talking to the stand-in mount.
public class MountTests : IDisposable
{
    Process device;
    /// <summary>
    /// Create finds the driver class by its ProgId attribute, as a client's activation would, and a
    /// fresh object is made for each test.
    /// </summary>
    readonly Telescope telescope = Mount.Create<Telescope>(Mount.TelescopeId);

    public MountTests()
    {
        device = Mount.Start();
    }

    public void Dispose()
    {
        try { if (telescope.Connected) telescope.Connected = false; }
        finally { Mount.Stop(device); }
    }

    void Connect(string device = null)
    {
        if (device != null)
        {
            if (telescope.Connected) telescope.Connected = false;
            Mount.Stop(this.device);
            this.device = Mount.Start(device);
        }
        telescope.Connected = true;
        Assert.True(telescope.Tracking);
    }

    [Fact]
    public void IdentifiesTheMountAndSharesTheLinkAmongClients()
    {
        // Created before the first connect; both objects use one serial link, which stays open
        // until the last connected client lets go.
        var second = Mount.Create<Telescope>(Mount.TelescopeId);
        Connect();
        second.Connected = true;
        Assert.EndsWith(" 5.28", telescope.Name);                // model and version, read from the mount
        Assert.Equal(AlignmentModes.algGermanPolar, telescope.AlignmentMode);
        Assert.Equal(47.5, telescope.SiteLatitude, 6);             // read from the mount
        telescope.Connected = false;                               // the other client keeps the port
        Assert.Equal(90.0, second.Declination, 3);
        second.Connected = false;
        Assert.False(telescope.Connected);
        Assert.Throws<NotConnectedException>(() => telescope.RightAscension);
        telescope.Dispose();                                       // once the port is closed
    }

    [Fact]
    public void RefusesAPortWhereNoMountAnswers()
    {
        Mount.Stop(device);
        device = Mount.Start(exec: "cat");                         // echoes what it is sent
        // With only echoes coming back, identification fails. Setting Connected throws a
        // DriverException naming the missing scope, and the driver stays disconnected.
        var ex = Assert.Throws<DriverException>(() => telescope.Connected = true);
        Assert.Contains("no Dorrovan scope detected", ex.Message);
        Assert.False(telescope.Connected);
    }

    [Fact]
    public void SlewsSyncsAndAborts()
    {
        Connect();
        telescope.SlewToCoordinates(4.0, 60.0);
        Assert.Equal(4.0, telescope.RightAscension, 2);
        Assert.Equal(60.0, telescope.Declination, 2);
        telescope.SyncToCoordinates(4.5, 61.0);
        Assert.Equal(4.5, telescope.RightAscension, 3);
        Assert.Equal(61.0, telescope.Declination, 3);
        // The async slew from (4.5 h, 61°) towards (8 h, 10°) must still be running after a
        // second. After AbortSlew the declination must hold within 0.01° for another second. It
        // must also lie between the two declinations, with 10.5 to 60.5 giving half a degree of
        // room at each end.
        telescope.SlewToCoordinatesAsync(8.0, 10.0);
        System.Threading.Thread.Sleep(1000);
        Assert.True(telescope.Slewing);
        telescope.AbortSlew();
        Assert.False(telescope.Slewing);
        double dec = telescope.Declination;
        System.Threading.Thread.Sleep(1000);
        Assert.Equal(dec, telescope.Declination, 1e-2);
        Assert.InRange(dec, 10.5, 60.5);
        // 25 hours lies outside the 0 to 24 hour range of right ascension and is refused.
        Assert.Throws<InvalidValueException>(() => telescope.SlewToCoordinates(25.0, 0.0));
        // Altitude and azimuth are in degrees and are read back to one decimal once the
        // synchronous slew returns.
        telescope.SlewToAltAz(120.0, 30.0);
        Assert.Equal(120.0, telescope.Azimuth, 1);
        Assert.Equal(30.0, telescope.Altitude, 1);
    }

    [Theory]
    [InlineData("ultima")]  // found by its answer to a CR once '?' 'E' went unanswered; syncs in the controller
    [InlineData("ns58")]    // answers '?'; its goto returns once there; syncs in the driver
    public void SlewsAndSyncsWithTheOlderControllers(string protocol)
    {
        Connect(protocol);
        telescope.SlewToCoordinates(4.0, 60.0);
        Assert.Equal(4.0, telescope.RightAscension, 2);
        double ra = telescope.RightAscension, dec = telescope.Declination;
        Assert.Equal(60.0, dec, 2);
        telescope.SyncToCoordinates(4.5, -20.0);
        Assert.Equal(4.5, telescope.RightAscension, 2);
        Assert.Equal(-20.0, telescope.Declination, 2);
        telescope.SyncToCoordinates(ra, dec);                      // a driver's offsets stay for the process
    }

    [Theory]
    [InlineData("5.28")]   // the mount hibernates at its park position
    [InlineData("5.10")]   // tracking stops and the axes go to the park position
    public void ParksWhereItWasSetAndUnparks(string version)
    {
        Connect(version);
        telescope.SlewToCoordinates(3.0, 50.0);
        telescope.SetPark();
        telescope.SlewToCoordinates(6.0, 20.0);
        // Park returns to the position stored by SetPark (3 h, 50°), not to the 6 h, 20° the mount
        // had just slewed to.
        telescope.Park();
        Assert.True(telescope.AtPark);
        Assert.Equal(50.0, telescope.Declination, 2);
        Assert.Equal(3.0, telescope.RightAscension, 1);
        // While parked, both goto and manual axis moves throw ParkedException.
        Assert.Throws<ParkedException>(() => telescope.SlewToCoordinates(1.0, 1.0));
        Assert.Throws<ParkedException>(() => telescope.MoveAxis(TelescopeAxes.axisPrimary, 1.0));
        telescope.Unpark();
        Assert.False(telescope.AtPark);
        // Tracking is polled for up to 5 s after Unpark, and the closing slew shows that the mount
        // accepts moves again.
        Mount.WaitFor(() => telescope.Tracking, 5000);
        telescope.SlewToCoordinates(3.5, 40.0);
    }

    [Fact]
    public void FindsHomeAtTheIndexMarks()
    {
        Connect();
        telescope.SlewToCoordinates(2.0, 30.0);
        Assert.False(telescope.AtHome);
        // FindHome drives to the index marks and ends at declination 90 with tracking still on.
        telescope.FindHome();
        Assert.True(telescope.AtHome);
        Assert.Equal(90.0, telescope.Declination, 2);
        Assert.True(telescope.Tracking);
    }

    [Fact]
    public void TracksAtTheChosenRateAndMovesItsAxes()
    {
        Connect();
        // The rates, read through the non-generic IEnumerable, are exactly sidereal, lunar and
        // solar in that order, so King is refused below.
        Assert.Equal(new[] { DriveRates.driveSidereal, DriveRates.driveLunar, DriveRates.driveSolar },
            ((System.Collections.IEnumerable)telescope.TrackingRates).Cast<DriveRates>().ToArray());
        telescope.TrackingRate = DriveRates.driveLunar;
        Assert.Equal(DriveRates.driveLunar, telescope.TrackingRate);
        Assert.Throws<InvalidValueException>(() => telescope.TrackingRate = DriveRates.driveKing);
        telescope.TrackingRate = DriveRates.driveSidereal;
        telescope.Tracking = false;
        Assert.False(telescope.Tracking);
        telescope.Tracking = true;

        telescope.SlewToCoordinates(5.0, 20.0);
        // Moving the declination axis at 2°/s for about a second takes it from 20 to roughly 22;
        // the range accepts 1.5 to 3.5 degrees of travel. Rate 0 ends the move, and Slewing falls
        // back to false.
        telescope.MoveAxis(TelescopeAxes.axisSecondary, 2.0);
        Assert.True(telescope.Slewing);
        System.Threading.Thread.Sleep(1000);
        telescope.MoveAxis(TelescopeAxes.axisSecondary, 0.0);
        Assert.False(telescope.Slewing);
        Assert.InRange(telescope.Declination, 21.5, 23.5);
        // A rate of 5 on the primary axis is refused with InvalidValueException, while 2 was
        // accepted on the secondary axis.
        Assert.Throws<InvalidValueException>(() => telescope.MoveAxis(TelescopeAxes.axisPrimary, 5.0));
    }

    [Fact]
    public void TurnsToTheAskedSideOfThePier()
    {
        Connect();
        // Hour angle is LST minus RA, so LST + 22 gives +2 h and LST + 2 gives −2 h. Taking modulo
        // 24 keeps each RA in 0 to 24.
        double lst = telescope.SiderealTime;
        telescope.SlewToCoordinates((lst + 22.0) % 24, 30.0);     // two hours west of the meridian
        // With the target west of the meridian, the German mount reports the east side; the target
        // at −2 h would need the west side.
        Assert.Equal(PierSide.pierEast, telescope.SideOfPier);
        Assert.Equal(PierSide.pierWest, telescope.DestinationSideOfPier((lst + 2.0) % 24, 30.0));
        // Setting SideOfPier starts a flip that runs on its own, hence the wait for Slewing to
        // clear.
        telescope.SideOfPier = PierSide.pierWest;                 // the same place from the other side
        Mount.WaitFor(() => !telescope.Slewing);
        Assert.Equal(PierSide.pierWest, telescope.SideOfPier);
        telescope.SlewToCoordinates((lst + 16.0) % 24, 30.0);     // eight hours west: one side only
        // At hour angle +8 h the flip to the west side is refused with InvalidValueException.
        Assert.Throws<InvalidValueException>(() => telescope.SideOfPier = PierSide.pierWest);
    }

    [Fact]
    public void PulseGuidesAtTheGuideRates()
    {
        Connect();
        telescope.SlewToCoordinates(3.0, 30.0);
        // 0.004°/s is 14.4″/s, about 0.96 of sidereal (15.041″/s), and reads back as the full
        // rate, 255/256 of sidereal. 0.002°/s, about 0.48 of sidereal, becomes exactly half.
        telescope.GuideRateDeclination = 0.004;                    // a German mount guides at 1/2 or 1 x sidereal
        Assert.Equal(255 / 256.0 * 15.041 / 3600, telescope.GuideRateDeclination, 5);
        telescope.GuideRateRightAscension = 0.002;
        Assert.Equal(0.5 * 15.041 / 3600, telescope.GuideRateRightAscension, 5);
        double dec = telescope.Declination;
        // A 1000 ms north pulse at about 0.00417°/s should add about 0.00416°. IsPulseGuiding is
        // true at once and must clear within 3 s, and the extra 600 ms lets the position settle
        // before it is read.
        telescope.PulseGuide(GuideDirections.guideNorth, 1000);
        Assert.True(telescope.IsPulseGuiding);
        Mount.WaitFor(() => !telescope.IsPulseGuiding, 3000);
        System.Threading.Thread.Sleep(600);
        Assert.Equal(dec + 0.00416, telescope.Declination, 1e-3);

        // A 2000 ms south pulse at the declination guide rate should take 2 × GuideRateDeclination
        // degrees off the declination.
        Connect("5.28 9");                                         // a fork: its motors time the pulses
        telescope.SlewToCoordinates(3.0, 30.0);
        dec = telescope.Declination;
        telescope.PulseGuide(GuideDirections.guideSouth, 2000);
        Assert.True(telescope.IsPulseGuiding);
        Mount.WaitFor(() => !telescope.IsPulseGuiding, 4000);
        System.Threading.Thread.Sleep(600);
        Assert.Equal(dec - 2 * telescope.GuideRateDeclination, telescope.Declination, 1e-3);
        // 7 is not one of the GuideDirections values, and the pulse is refused.
        Assert.Throws<InvalidValueException>(() => telescope.PulseGuide((GuideDirections)7, 100));
    }

    [Fact]
    public void SeeksTheIndexRecordsAndWritesTheCorrectionTable()
    {
        Connect();
        // The action name is accepted both with and without the Telescope: prefix.
        Assert.Equal("available", telescope.Action("Telescope:PecState", ""));
        Assert.Equal("seeking", telescope.Action("PecSeekIndex", ""));
        // Seeking and recording run in the mount, so the state is polled until it is back at
        // indexed.
        Mount.WaitFor(() => telescope.Action("PecState", "") == "indexed", 5000);
        Assert.Equal("recording", telescope.Action("PecRecord", "true"));
        Mount.WaitFor(() => telescope.Action("PecState", "") == "indexed", 5000);
        // The table comes back as 88 comma-separated values. Entry 5 is changed to 99, written and
        // read back unchanged, while a 3-value table is refused.
        string[] table = telescope.Action("PecGetData", "").Split(',');
        Assert.Equal(88, table.Length);
        string changed = string.Join(",", table.Select((v, i) => i == 5 ? "99" : v));
        Assert.Equal("OK", telescope.Action("PecSetData", changed));
        Assert.Equal(changed, telescope.Action("PecGetData", ""));
        Assert.Throws<ASCOM.InvalidOperationException>(() => telescope.Action("PecSetData", "1,2,3"));
        Assert.Equal("active", telescope.Action("PecPlayback", "true"));
    }

    [Fact]
    public void ReadsTimeAndSiteButKeepsThemOnAnAlignedMount()
    {
        Connect();
        // UsePCTime set the mount's clock from the PC on connect, so UTCDate must be within 3 s of
        // now.
        Assert.InRange((telescope.UTCDate - DateTime.UtcNow).TotalSeconds, -3, 3);
        // Expected local sidereal time is worked out as follows. The OLE date plus 2415018.5 is
        // the Julian date, and subtracting 2451545.0 counts days since J2000. That count is
        // multiplied by 24.0657 h a day and added to 18.697 h, with 8.5/15 h added for the site
        // longitude. The double modulo keeps a negative result in 0 to 24.
        double lst = ((18.697374558 + 24.06570982441908 * (DateTime.UtcNow.ToOADate() + 2415018.5 - 2451545.0) + 8.5 / 15) % 24 + 24) % 24;
        Assert.Equal(lst, telescope.SiderealTime, 1e-2);
        // On this aligned mount, writing the site or the date is refused as not implemented.
        Assert.Throws<PropertyNotImplementedException>(() => telescope.SiteLatitude = 10.0);
        Assert.Throws<PropertyNotImplementedException>(() => telescope.UTCDate = DateTime.UtcNow);
    }

    [Fact]
    public void SetupDialogSavesOnOkForgetsOnCancelAndWaitsWhileConnected()
    {
        // said is null until the first setup dialog is handled, then "", then the title of the
        // message box.
        string said = null;
        // A Windows Forms timer ticks on this thread, so it only fires while a modal dialog's loop
        // pumps messages. A message box is recognised by its form type's name.
        var timer = new Timer { Interval = 200 };
        timer.Tick += (s, e) =>
        {
            Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && (f is SetupDialogForm || f.GetType().Name == "MessageBoxForm"));
            if (form == null) return;
            if (form is SetupDialogForm)
            {
                ((NumericUpDown)form.Controls.Find("Focal length (mm)", true)[0]).Value = 1000;
                ((Button)form.Controls.Find(said == null ? "cancel" : "ok", true)[0]).PerformClick();
                // After the first pass, the next setup dialog is confirmed with OK rather than
                // cancelled.
                said = "";
            }
            else
            {
                said = form.Text;
                form.Close();
            }
        };
        timer.Start();
        double focalLength = telescope.FocalLength;
        telescope.SetupDialog();                                   // Cancel
        Assert.Equal(focalLength, telescope.FocalLength);
        telescope.SetupDialog();                                   // OK
        // OK saved 1000 mm; FocalLength reports it in metres, and the Profile keeps the millimetre
        // string.
        Assert.Equal(1.0, telescope.FocalLength);
        using (var p = new ASCOM.Utilities.Profile()) Assert.Equal("1000", p.GetValue(Mount.TelescopeId, "FocalLength"));
        Connect();
        // While connected, the timer finds a message box, records its title and closes it.
        telescope.SetupDialog();
        timer.Stop();
        Assert.Equal("Dorrovan ASCOM Driver", said);        // "Already connected, just press OK"
    }
}
