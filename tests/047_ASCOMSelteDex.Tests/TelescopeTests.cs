/*
 * Tests for the SelteDex Telescope driver, covering connect and disconnect, position and site
 * reads, slews and parking, axis moves, pulse guiding, and the calls the driver refuses. Each test
 * gets its telescope from NewTelescope. Where a test sets Settings flags, it sets them before that
 * call, so those flags govern the connect that follows. The comparisons rely on the mount starting
 * parked at RA 2 h, Dec 45° and latitude 52.2, longitude 18.7. Waits and reads go through the base
 * class's WaitUntil, Dec and MessageBoxOf.
 */
using System;
using System.Threading;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.SelteDex;
using Xunit;

public class TelescopeTests : MountTest
{
    [Fact]
    public void ConnectsWithTheStartupStepsAndDisconnects()
    {
        // All four startup flags are set before the telescope is made, so connecting runs the
        // startup steps checked below.
        Settings.autoSetTimeAfterConnect = Settings.autoUnparkAfterConnect = Settings.autoSynchToEncoders = Settings.autoStartTrack = true;
        Telescope t = NewTelescope();
        t.Connected = true;
        Assert.True(t.Connected);
        Assert.False(t.AtPark);                    // unparked and tracking by the startup steps
        Assert.True(t.Tracking);
        // With raw true the command goes out as written, and the reply comes back with its
        // terminator and newline.
        Assert.Equal("=MC3 3.52#\n", t.CommandString(":GVH#\n", true));
        t.Connected = false;
        Assert.False(t.Connected);
        Assert.Equal("", t.CommandString(":GVH#\n", true));   // nothing is sent once the port is closed
    }

    [Fact]
    public void ReadsPositionStateAndSiteAndKeepsDecUntilRaIsRead()
    {
        Telescope t = NewTelescope();
        t.Connected = true;
        // Without the startup flags, connecting leaves the mount parked and not tracking, at RA 2
        // h and Dec 45°.
        Assert.True(t.AtPark);
        Assert.False(t.Slewing);
        Assert.False(t.Tracking);
        Assert.Equal(2.0, t.RightAscension, 6);
        Assert.Equal(45.0, t.Declination, 6);
        t.SyncToCoordinates(5.25, -20.5);
        Assert.Equal(45.0, t.Declination, 6);      // kept from the last position read
        // Reading RA fetches a new position, so the next Dec read shows the synced value.
        Assert.Equal(5.25, t.RightAscension, 6);
        Assert.Equal(-20.5, t.Declination, 6);
        double lst = t.SiderealTime;
        Assert.InRange(lst, 0, 24);
        // The side follows the hour angle LST − RA, wrapped into 0–24 h. For example, with LST 8 h
        // the hour angle is (8 − 5.25 + 24) % 24 = 2.75 h, which is under 12 and gives pierEast.
        Assert.Equal((lst - 5.25 + 24) % 24 < 12 ? PierSide.pierEast : PierSide.pierWest, t.SideOfPier);
        Assert.Equal(52.2, t.SiteLatitude, 6);
        Assert.Equal(18.7, t.SiteLongitude, 6);
        t.SiteLatitude = -33.5;                    // sent only once the longitude is given too
        Assert.Equal(52.2, t.SiteLatitude, 6);
        t.SiteLongitude = -70.25;
        Assert.Equal(-33.5, t.SiteLatitude, 6);
        Assert.Equal(-70.25, t.SiteLongitude, 6);
        // UTCDate must lie within 5 s of the host's clock.
        Assert.InRange((t.UTCDate - DateTime.UtcNow).TotalSeconds, -5, 5);
    }

    [Fact]
    public void SlewsAbortsSetsTheParkAndParks()
    {
        Telescope t = NewTelescope();
        t.Connected = true;
        t.Unpark();
        Assert.False(t.AtPark);
        t.SlewToCoordinates(2.5, 40);
        Assert.True(t.Slewing);
        WaitUntil(() => !t.Slewing);
        Assert.Equal(2.5, t.RightAscension, 6);
        Assert.Equal(40, t.Declination, 6);

        t.TargetRightAscension = 4;
        t.TargetDeclination = 10;
        t.SlewToTarget();
        // The slew from (2.5 h, 40°) toward (4 h, 10°) is cut after 500 ms, so both axes should
        // stop between their start and target values.
        Thread.Sleep(500);
        t.AbortSlew();
        Assert.False(t.Slewing);
        double ra = t.RightAscension, dec = t.Declination;
        Assert.InRange(ra, 2.6, 3.9);
        Assert.InRange(dec, 11, 39);

        // SetPark stores the aborted position, and Park later returns exactly there, not to the
        // slew's end point.
        t.SetPark();
        t.SlewToCoordinatesAsync(2, 50);
        WaitUntil(() => !t.Slewing);
        t.Park();
        Assert.False(t.AtPark);                    // on its way
        WaitUntil(() => t.AtPark);
        Assert.Equal(ra, t.RightAscension, 6);
        Assert.Equal(dec, t.Declination, 6);
        // Parking turns tracking off.
        Assert.False(t.Tracking);
    }

    [Fact]
    public void MovesAnAxisAtTheRateAskedAndStops()
    {
        Telescope t = NewTelescope();
        t.Connected = true;
        t.Unpark();
        t.MoveAxis(TelescopeAxes.axisSecondary, 0.5);     // fast: south at 120 x sidereal
        Assert.True(t.Slewing);
        Thread.Sleep(300);
        t.MoveAxis(TelescopeAxes.axisSecondary, 0.004);   // slow: 1 x sidereal
        Thread.Sleep(300);
        double from = Dec(t);
        t.MoveAxis(TelescopeAxes.axisSecondary, 0.5);     // fast again: the speed is sent again
        Thread.Sleep(1000);
        t.MoveAxis(TelescopeAxes.axisSecondary, 0);
        Assert.False(t.Slewing);
        // One second at 120 × sidereal (15″/s) is 1800″, which is 0.5° south. The window 0.4–0.7
        // allows for timing.
        Assert.InRange(from - Dec(t), 0.4, 0.7);

        t.MoveAxis(TelescopeAxes.axisPrimary, -0.5);     // east: RA grows
        Thread.Sleep(1000);
        t.MoveAxis(TelescopeAxes.axisPrimary, 0);
        // The RA change is turned from hours into degrees (× 15) and compared with about 0.5° for
        // 1 s at 0.5°/s, starting from RA 2 h.
        Assert.InRange((t.RightAscension - 2) * 15, 0.4, 0.7);
    }

    [Theory]
    [InlineData(0.0073, 1.75)]    // the top band of the hand-control speeds
    [InlineData(0.0080, 2.0)]     // just below the fast speeds
    public void SlowRatesTakeTheNearestHandControlSpeed(double rate, double multiple)
    {
        Telescope t = NewTelescope();
        t.Connected = true;
        t.Unpark();
        double from = Dec(t);
        t.MoveAxis(TelescopeAxes.axisSecondary, -rate);   // north
        Thread.Sleep(2000);
        t.MoveAxis(TelescopeAxes.axisSecondary, 0);
        // Sidereal rate is 1/240 °/s, so 2 s at the chosen multiple should move multiple/240 × 2
        // degrees. For 1.75 that is about 0.01458°, and the ratio must fall within 5 %.
        Assert.InRange((Dec(t) - from) / (multiple / 240 * 2), 0.95, 1.05);
    }

    [Fact]
    public void GuidesTracksAndReportsItsRates()
    {
        Telescope t = NewTelescope();
        t.Connected = true;
        t.Unpark();
        t.PulseGuide(GuideDirections.guideNorth, 2000);   // half the sidereal rate for 2 s: 15"
        Assert.False(t.IsPulseGuiding);
        // 15″ is 15/3600 of a degree.
        Assert.Equal(45 + 15 / 3600.0, Dec(t), 6);
        t.PulseGuide(GuideDirections.guideWest, 2000);
        // 15″ of arc is one second of time, 1/3600 h, and a west pulse lowers the RA.
        Assert.Equal(2 - 1 / 3600.0, t.RightAscension, 6);

        t.Tracking = true;
        Assert.True(t.Tracking);
        t.Tracking = false;
        Assert.False(t.Tracking);
        t.TrackingRate = DriveRates.driveLunar;            // kept, not sent
        Assert.Equal(DriveRates.driveLunar, t.TrackingRate);
        Assert.Equal(1, t.TrackingRates.Count);
        // The collection is indexed from 1.
        Assert.Equal(DriveRates.driveSidereal, t.TrackingRates[1]);
        IAxisRates rates = t.AxisRates(TelescopeAxes.axisPrimary);
        Assert.Equal(1, rates.Count);
        // The primary axis offers one rate range, with a top of 4 °/s.
        Assert.Equal(4, rates[1].Maximum);
        Assert.Equal(0, t.AxisRates(TelescopeAxes.axisTertiary).Count);
    }

    [Fact]
    public void SupressedStepsSendNothing()
    {
        // With these flags, Unpark, the site setters and SetPark send nothing, so the mount stays
        // parked, the site keeps its startup values, and parking returns to the startup park.
        Settings.supressUnpark = Settings.supressSetGeoPosition = Settings.supressDefinePark = true;
        Telescope t = NewTelescope();
        t.Connected = true;
        t.Unpark();
        Assert.True(t.AtPark);
        t.SiteLatitude = 10;
        t.SiteLongitude = 10;
        Assert.Equal(52.2, t.SiteLatitude, 6);
        Assert.Equal(18.7, t.SiteLongitude, 6);

        t.CommandBlind(":IP#", true);             // raw commands still go out
        t.SlewToCoordinates(2.5, 45);
        WaitUntil(() => !t.Slewing);
        t.SetPark();
        t.Park();
        WaitUntil(() => t.AtPark);
        Assert.Equal(2, t.RightAscension, 6);     // the old park position
    }

    [Fact]
    public void RefusesWhatItDoesNotDo()
    {
        Telescope t = NewTelescope();
        // An axis value outside the enum is refused with InvalidValueException.
        Assert.Throws<InvalidValueException>(() => t.CanMoveAxis((TelescopeAxes)5));
        Assert.Equal(14, t.SupportedActions.Count);
        Assert.Throws<ActionNotImplementedException>(() => t.Action("Slewing", ""));
        Assert.Throws<MethodNotImplementedException>(() => t.CommandBool(":GSS#\n", true));
        Assert.Throws<PropertyNotImplementedException>(() => t.RightAscensionRate = 0.1);
        t.Connected = true;
        // While connected, the setup dialog shows only this message box.
        Assert.Equal("Already connected, just press OK", MessageBoxOf(t.SetupDialog));
    }
}
