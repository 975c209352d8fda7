/*
 * Tests the DorraLia Telescope driver through SerialMount, with the device process in its borealis
 * mode on /tmp/ttyDorraLiaTest. A test that needs different settings writes them with Store before
 * calling Connect, so the connect sees them. Dispose disconnects the telescope, if one was made,
 * and the finally still stops the device process when disconnecting throws. The tests cover the
 * startup steps, registration and the setup dialog, the parked state, range checks, slews and
 * syncs, moves, guiding, rates and site values.
 */
using System;
using System.Threading;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.DorraLia;
using ASCOM.Utilities;
using Xunit;

// The Borealis layout of the stand-in: RA and time come with a sign ("=+02:00:00.00/+45:00:00.00#").
public class TelescopeTests : SerialMount
{
    const string Id = "ASCOM.DorraLia.Telescope";
    /// <summary>
    /// Kept in a field so Dispose can disconnect whatever a test connected; a null here skips the
    /// disconnect.
    /// </summary>
    Telescope t;

    public TelescopeTests() : base(Id, "/tmp/ttyDorraLiaTest", "borealis") { }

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

    /// <summary>
    /// Each call reads RightAscension and then Declination, and returns only the declination.
    /// </summary>
    double Dec()
    {
        double ra = t.RightAscension;
        return t.Declination;
    }

    [Fact]
    public void ConnectsWithTheStartupStepsAndDisconnects()
    {
        Store("Auto unpark after connect", "true");
        Store("Auto start tracking after connect", "true");
        Connect();
        Assert.True(t.Connected);
        Assert.False(t.AtPark);
        Assert.True(t.Tracking);
        // The raw command passes straight to the mount, and the reply comes back whole, framing
        // included.
        Assert.Equal("=Borealis 3.52#\n", t.CommandString(":GVH#\n", true));
        t.Connected = false;
        Assert.False(t.Connected);
        Assert.Throws<NotConnectedException>(() => t.RightAscension);
    }

    [Fact]
    public void RegistersInTheProfileAndItsDialogEditsTheSettings()
    {
        Telescope.RegisterASCOM(typeof(Telescope));
        Assert.True(new Profile { DeviceType = "Telescope" }.IsRegistered(Id));
        Store("COM Port", Port);
        t = new Telescope();
        // OK saves the new port and the ticked auto-start flag, which then reads back as "True".
        Setup(t.SetupDialog, "/tmp/ttyDorraLiaOther", "chkAutoStartTrack", "cmdOK");
        Assert.Equal("/tmp/ttyDorraLiaOther", Stored("COM Port"));
        Assert.Equal("True", Stored("Auto start tracking after connect"));
        // With Cancel, neither COM3 nor the ticked park box is saved.
        Setup(t.SetupDialog, "COM3", "chkSupressPark", "cmdCancel");
        Assert.Equal("/tmp/ttyDorraLiaOther", Stored("COM Port"));
        Assert.Equal("False", Stored("Supress park"));
        Telescope.UnregisterASCOM(typeof(Telescope));
        Assert.False(new Profile { DeviceType = "Telescope" }.IsRegistered(Id));
    }

    [Fact]
    public void RefusesMotionWhileItTakesTheMountForParked()
    {
        Connect();
        // Right after connect the driver has not yet read the state, so it treats the mount as
        // parked; AtPark then confirms it.
        Assert.Throws<ParkedException>(() => t.SlewToCoordinates(3, 50));   // until the park state is read
        Assert.True(t.AtPark);
        Assert.Throws<ParkedException>(() => t.MoveAxis(TelescopeAxes.axisPrimary, 1));
        t.Unpark();
        t.SlewToCoordinates(2.5, 47.5);
        Assert.True(t.Slewing);
        WaitUntil(() => !t.Slewing);
        Assert.Equal(2.5, t.RightAscension, 6);
        Assert.Equal(47.5, t.Declination, 6);
        t.Park();
        WaitUntil(() => t.AtPark);
        Assert.Throws<ParkedException>(() => t.PulseGuide(GuideDirections.guideNorth, 100));
        Assert.Throws<ParkedException>(() => t.AbortSlew());
    }

    [Fact]
    public void RejectsValuesOutOfRange()
    {
        Connect();
        Assert.True(t.AtPark);
        t.Unpark();
        // 24.2 h and -91.5° fall just outside RA 0–24 h and Dec ±90°.
        Assert.Throws<InvalidValueException>(() => t.SlewToCoordinates(24.2, 0));
        Assert.Throws<InvalidValueException>(() => t.SlewToCoordinatesAsync(0, -91.5));
        Assert.Throws<InvalidValueException>(() => t.SyncToCoordinates(-0.2, 0));
        Assert.Throws<InvalidValueException>(() => t.TargetDeclination = 95);
        Assert.Throws<InvalidValueException>(() => t.TargetRightAscension = 25);
        Assert.Throws<InvalidValueException>(() => t.SiteLatitude = 100);
        Assert.Throws<InvalidValueException>(() => t.SiteLongitude = -181);
        Assert.Throws<InvalidValueException>(() => t.MoveAxis(TelescopeAxes.axisTertiary, 1));
        Assert.Equal(2.0, t.RightAscension, 6);    // nothing moved
        Assert.Equal(45.0, t.Declination, 6);
    }

    [Fact]
    public void SyncsSlewsToTheTargetAndAborts()
    {
        Connect();
        Assert.True(t.AtPark);
        t.Unpark();
        t.SyncToCoordinates(10, 20);               // also the new target
        Assert.Equal(10, t.RightAscension, 6);
        Assert.Equal(20, t.Declination, 6);
        Assert.Equal(10, t.TargetRightAscension);
        t.TargetRightAscension = 12;
        t.TargetDeclination = -10;
        t.SlewToTargetAsync();
        // After 500 ms the slew from RA 10, Dec 20 toward RA 12, Dec -10 is partway, so after the
        // abort the RA lies strictly between and the Dec between the two ends, with a degree of
        // margin.
        Thread.Sleep(500);
        t.AbortSlew();
        Assert.False(t.Slewing);
        Assert.InRange(t.RightAscension, 10.1, 11.9);
        Assert.InRange(t.Declination, -9, 19);
        t.SetPark();
        t.MoveAxis(TelescopeAxes.axisSecondary, 0.5);
        Assert.True(t.Slewing);
        t.MoveAxis(TelescopeAxes.axisSecondary, 0);
        double lst = t.SiderealTime;
        // (LST − RA + 24) mod 24 is the hour angle; below 12 h means east. E.g. LST 5, RA 10: (5 −
        // 10 + 24) % 24 = 19, so pierWest.
        Assert.Equal((lst - t.RightAscension + 24) % 24 < 12 ? PierSide.pierEast : PierSide.pierWest, t.SideOfPier);
    }

    [Fact]
    public void MovesGuidesAndOffsetsAtTheRatesAsked()
    {
        Connect();
        Assert.True(t.AtPark);
        t.Unpark();
        t.MoveAxis(TelescopeAxes.axisSecondary, 0.5);   // fast, slow, then fast again
        t.MoveAxis(TelescopeAxes.axisSecondary, 0.004);
        double from = Dec();
        t.MoveAxis(TelescopeAxes.axisSecondary, 0.5);
        Thread.Sleep(1000);
        t.MoveAxis(TelescopeAxes.axisSecondary, 0);
        // At 0.5° a second for 1 s the declination drops about 0.5°; 0.4–0.7 leaves room for
        // timing.
        Assert.InRange(from - Dec(), 0.4, 0.7);

        from = Dec();
        t.PulseGuide(GuideDirections.guideSouth, 2000);   // half the sidereal rate: 15"
        // PulseGuide returns only after the pulse, so guiding is already over and the declination
        // has dropped by 15/3600°.
        Assert.False(t.IsPulseGuiding);
        Assert.Equal(from - 15 / 3600.0, Dec(), 6);

        double ra = t.RightAscension;
        from = t.Declination;
        t.RightAscensionRate = 0.05;               // seconds of RA a second, sent as n/1024
        t.DeclinationRate = -0.5;                  // arcseconds a second, sent as n/68
        Assert.Equal(0.05, t.RightAscensionRate);
        Thread.Sleep(2000);
        t.RightAscensionRate = 0;
        t.DeclinationRate = 0;
        // 0.05 s of RA a second for 2 s gives 0.1 s; RA in hours × 3600 is seconds.
        Assert.InRange((t.RightAscension - ra) * 3600, 0.08, 0.13);
        // -0.5" a second for 2 s gives -1"; degrees × 3600 are arcseconds.
        Assert.InRange((t.Declination - from) * 3600, -1.2, -0.9);

        t.Tracking = false;
        Assert.False(t.Tracking);
        Assert.Equal(52.2, t.SiteLatitude, 6);
        t.SiteLongitude = -70.25;
        t.SiteLatitude = -33.5;
        Assert.Equal(-33.5, t.SiteLatitude, 6);
        Assert.Equal(-70.25, t.SiteLongitude, 6);
        Assert.Equal(1, t.TrackingRates.Count);
        Assert.Equal(18, t.SupportedActions.Count);
        Assert.Throws<ActionNotImplementedException>(() => t.Action("MoveAxis", ""));
    }

    [Fact]
    public void ASupressedParkSendsNothing()
    {
        Store("Supress park", "true");
        Connect();
        t.Unpark();
        t.Park();
        // With parking suppressed, Park sends nothing, so the mount stays unparked.
        Assert.False(t.AtPark);
    }

    [Fact]
    public void AMissingPortFailsTheConnect()
    {
        Store("COM Port", "/tmp/ttyDorraLiaMissing");
        t = new Telescope();
        Assert.Throws<DriverException>(() => t.Connected = true);
        Assert.False(t.Connected);
        // No terminal exists at that path, so the connect fails; t is cleared so Dispose does not
        // disconnect it.
        t = null;
    }
}
