/*
 * Runs a telescope driver end to end against the serial mount that the SerialMount base class sets
 * up on a test port. Profile values are written with Store and read back with Stored. Each test
 * stores its settings before it creates a Telescope. Connect keeps the new instance in the field t
 * so that Dispose can disconnect it.
 */
using System;
using System.Threading;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.GalraLix;
using ASCOM.Utilities;
using Xunit;

public class TelescopeTests : SerialMount
{
    const string Id = "ASCOM.GalraLix.Telescope";
    Telescope t;

    public TelescopeTests() : base(Id, "/tmp/ttyGalraLixTest", "mc3") { }

    /// <summary>
    /// The finally block runs the base cleanup even if the disconnect throws, and a null t skips
    /// the disconnect.
    /// </summary>
    public override void Dispose()
    {
        try { if (t != null) t.Connected = false; }
        finally { base.Dispose(); }
    }

    Telescope Connect()
    {
        t = new Telescope();
        t.Connected = true;
        return t;
    }

    double Dec()
    {
        double ra = t.RightAscension;
        return t.Declination;
    }

    [Fact]
    public void ConnectsWithTheStartupStepsAndDisconnects()
    {
        // All four startup steps are switched on before connecting, so the mount must come up
        // unparked, tracking, and with its UTC clock within five seconds of the machine's.
        foreach (string step in new[] { "Auto set time after connect", "Auto unpark after connect", "Auto sync to encoders after connect", "Auto start tracking after connect" })
            Store(step, "true");
        Connect();
        Assert.True(t.Connected);
        Assert.False(t.AtPark);
        Assert.True(t.Tracking);
        Assert.InRange((t.UTCDate - DateTime.UtcNow).TotalSeconds, -5, 5);
        t.Connected = false;
        Assert.False(t.Connected);
        // After the disconnect a raw command is refused with NotConnectedException rather than
        // sent to the port.
        Assert.Throws<NotConnectedException>(() => t.CommandString(":GVH#\n", true));
    }

    [Fact]
    public void RegistersInTheProfileAndItsDialogEditsTheSettings()
    {
        Telescope.RegisterASCOM(typeof(Telescope));
        Assert.True(new Profile { DeviceType = "Telescope" }.IsRegistered(Id));
        Store("COM Port", Port);
        t = new Telescope();
        Setup(t.SetupDialog, "/tmp/ttyGalraLixOther", "chkBaud115200", "cmdOK");
        Assert.Equal("/tmp/ttyGalraLixOther", Stored("COM Port"));
        Assert.Equal("115200", Stored("Baud rate"));
        // Cancel discards both edits, so the profile still holds the port and the trace value that
        // the OK run left.
        Setup(t.SetupDialog, "COM3", "chkTrace", "cmdCancel");
        Assert.Equal("/tmp/ttyGalraLixOther", Stored("COM Port"));
        Assert.Equal("False", Stored("Trace Level"));
        Telescope.UnregisterASCOM(typeof(Telescope));
        Assert.False(new Profile { DeviceType = "Telescope" }.IsRegistered(Id));
    }

    [Fact]
    public void SlewsSyncsAbortsAndParks()
    {
        Connect();
        Assert.True(t.AtPark);
        t.Unpark();
        Assert.False(t.AtPark);
        t.SlewToCoordinates(1.5, 50);
        Assert.True(t.Slewing);
        WaitUntil(() => !t.Slewing);
        Assert.Equal(1.5, t.RightAscension, 6);
        Assert.Equal(50, t.Declination, 6);
        t.SyncToCoordinates(4, -10.25);
        Assert.Equal(4, t.RightAscension, 6);
        Assert.Equal(-10.25, t.Declination, 6);
        t.TargetRightAscension = 6;
        t.TargetDeclination = 20;
        t.SlewToTarget();
        // The slew to RA 6 is aborted after half a second, so the stopped RA must lie strictly
        // between the synced 4 and the target 6.
        Thread.Sleep(500);
        t.AbortSlew();
        Assert.False(t.Slewing);
        double ra = t.RightAscension, dec = t.Declination;
        Assert.InRange(ra, 4.1, 5.9);
        // SetPark records the aborted position; after the slew away to (4, -5), Park has to return
        // to exactly those coordinates.
        t.SetPark();
        t.SlewToCoordinatesAsync(4, -5);
        WaitUntil(() => !t.Slewing);
        t.Park();
        WaitUntil(() => t.AtPark);
        Assert.Equal(ra, t.RightAscension, 6);
        Assert.Equal(dec, t.Declination, 6);
    }

    [Fact]
    public void SupressedStepsSendNothing()
    {
        // With these three steps suppressed, the mount stays parked after Unpark, keeps its
        // latitude of 52.2, and parks at its earlier park position, not at the synced one.
        Store("Supress unpark", "true");
        Store("Supress geographic position", "true");
        Store("Supress define park", "true");
        Connect();
        t.Unpark();
        Assert.True(t.AtPark);
        t.SiteLatitude = 10;
        t.SiteLongitude = 10;
        Assert.Equal(52.2, t.SiteLatitude, 6);
        t.CommandBlind(":IP#", true);
        t.SyncToCoordinates(3, 30);
        t.SetPark();
        t.Park();
        WaitUntil(() => t.AtPark);
        Assert.Equal(2, t.RightAscension, 6);      // the old park position
    }

    [Fact]
    public void MovesGuidesTracksAndReportsTheSite()
    {
        Connect();
        Assert.True(t.AtPark);
        t.Unpark();
        t.MoveAxis(TelescopeAxes.axisPrimary, 0.5);                // fast, slow, then fast again
        t.MoveAxis(TelescopeAxes.axisPrimary, 0.004);
        double from = t.RightAscension;
        // At 0.5 degrees a second for one second the axis turns about half a degree; RA is in
        // hours, so the drop is multiplied by 15 and checked against 0.4 to 0.7 degrees.
        t.MoveAxis(TelescopeAxes.axisPrimary, 0.5);                // west: RA falls
        Thread.Sleep(1000);
        t.MoveAxis(TelescopeAxes.axisPrimary, 0);
        Assert.InRange((from - t.RightAscension) * 15, 0.4, 0.7);

        from = Dec();
        // PulseGuide returns only when the pulse has ended, so IsPulseGuiding is already false; 15
        // arcseconds over 2000 ms is a rate of 7.5 arcseconds a second.
        t.PulseGuide(GuideDirections.guideNorth, 2000);
        Assert.False(t.IsPulseGuiding);
        Assert.Equal(from + 15 / 3600.0, Dec(), 6);

        t.Tracking = true;
        Assert.True(t.Tracking);
        double lst = t.SiderealTime;
        // The hour angle is LST minus RA, brought into 0 to 24 by adding 24 before the modulo; LST
        // 3 and RA 20 give 7, which is under 12, so the pier side is east.
        Assert.Equal((lst - t.RightAscension + 24) % 24 < 12 ? PierSide.pierEast : PierSide.pierWest, t.SideOfPier);
        t.SiteLatitude = 48.25;
        t.SiteLongitude = 11.5;
        Assert.Equal(48.25, t.SiteLatitude, 6);
        Assert.Equal(11.5, t.SiteLongitude, 6);
        Assert.Equal(0, t.AxisRates(TelescopeAxes.axisTertiary).Count);
        Assert.Throws<InvalidValueException>(() => t.CanMoveAxis((TelescopeAxes)7));
        Assert.Equal(14, t.SupportedActions.Count);
        Assert.Throws<ActionNotImplementedException>(() => t.Action("Slewing", ""));
    }

    [Fact]
    public void AMissingPortFailsTheConnect()
    {
        Store("COM Port", "/tmp/ttyGalraLixMissing");
        t = new Telescope();
        Assert.Throws<DriverException>(() => t.Connected = true);
        Assert.False(t.Connected);
        // Clearing t keeps Dispose from disconnecting a telescope that never connected.
        t = null;
    }
}
