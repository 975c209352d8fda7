using System;
using System.IO;
using System.Threading;
using ASCOM;
using ASCOM.DalsaBex.Telescope;
using ASCOM.DeviceInterface;
using Xunit;

// The served Telescope as a client creates it, on the stand-in mount (which starts at home, tracking).
public class TelescopeTests : MountTest
{
    static Telescope Connected()
    {
        var t = new Telescope();
        t.Connected = true;
        return t;
    }

    [Fact]
    public void ConnectsReadsThePositionAndSlews()
    {
        Telescope t = Connected();
        Assert.Contains("DalsaBex EQ firmware 1.0.5", t.DriverInfo);
        Assert.Equal(AlignmentModes.algGermanPolar, t.AlignmentMode);
        Assert.True(t.AtHome);
        Assert.Equal(90, t.Declination, 6);
        double lst = t.SiderealTime;
        // The wrap turns RA minus LST into an hour angle in [-12, 12): for RA 0.01 h behind LST,
        // (23.99 + 36) % 24 - 12 = -0.01, whose magnitude is 0.01, inside the range.
        Assert.InRange(Math.Abs((t.RightAscension - lst + 36) % 24 - 12), 0, 0.01);   // home: on the meridian

        // The target is one hour past the meridian, wrapped to 0..24: LST 23.5 gives RA 0.5. At
        // site latitude 0, Dec 30 there is above the horizon.
        double ra = (lst + 1) % 24;
        t.SlewToCoordinatesAsync(ra, 30);
        // The async call returns while the slew is still running, so Slewing is still true here.
        Assert.True(t.Slewing);
        WaitUntil(() => !t.Slewing);
        Assert.Equal(ra, t.RightAscension, 1e-4);
        Assert.Equal(30, t.Declination, 4);
        Assert.False(t.AtHome);
        // At site latitude 0, hour angle 12 h at Dec 0 lies straight below, at altitude -90.
        Assert.Throws<ASCOM.InvalidOperationException>(() => t.SlewToCoordinates((lst + 12) % 24, 0));   // below the horizon
        Assert.Throws<InvalidValueException>(() => t.SlewToCoordinatesAsync(24.5, 0));

        t.Connected = false;
        Assert.Throws<NotConnectedException>(() => t.RightAscension);
    }

    [Fact]
    public void TracksGuidesAndMovesAnAxis()
    {
        Telescope t = Connected();
        t.Tracking = false;
        Assert.False(t.Tracking);
        t.TrackingRate = DriveRates.driveLunar;
        Assert.Equal(DriveRates.driveLunar, t.TrackingRate);

        // Only the Dec rate is set, yet the RA rate reads the same value to nine places, so one
        // rate serves both axes.
        t.GuideRateDeclination = 0.7 * Sidereal;
        Assert.Equal(0.7 * Sidereal, t.GuideRateRightAscension, 9);
        Assert.Throws<InvalidValueException>(() => t.GuideRateRightAscension = Sidereal);   // above 0.9 x sidereal
        t.PulseGuide(GuideDirections.guideSouth, 2000);
        Assert.True(t.IsPulseGuiding);
        // 0.7 x 0.00417807 deg/s x 2 s is about 0.00585 degrees, so Dec reads about 89.99415.
        Assert.Equal(90 - 0.7 * Sidereal * 2, t.Declination, 5);

        Assert.Equal(4, t.AxisRates(TelescopeAxes.axisSecondary)[1].Maximum);
        Assert.Throws<InvalidValueException>(() => t.MoveAxis(TelescopeAxes.axisSecondary, -5));
        t.MoveAxis(TelescopeAxes.axisSecondary, -2);
        // The pause lets the axis start moving. At 2 deg/s for about 0.5 s from near 90, Dec lands
        // near 89, and the range at the end allows for timing.
        Thread.Sleep(500);
        Assert.True(t.Slewing);
        t.AbortSlew();
        Assert.False(t.Slewing);
        Assert.InRange(t.Declination, 88, 89.5);
    }

    [Fact]
    public void ParksFindsHomeAndOpensTheShutter()
    {
        Telescope t = Connected();
        t.Park();
        WaitUntil(() => t.AtPark);
        Assert.Equal(0, t.Declination, 6);
        // Parking leaves Dec at 0 and turns tracking off.
        Assert.False(t.Tracking);
        t.FindHome();
        WaitUntil(() => t.AtHome);
        Assert.Equal(90, t.Declination, 6);

        // A numeric argument yields an empty reply. A non-numeric argument or an unknown action
        // name is refused.
        Assert.Equal("", t.Action("CameraShutter", "500"));
        Assert.Throws<InvalidValueException>(() => t.Action("CameraShutter", "soon"));
        Assert.Throws<ActionNotImplementedException>(() => t.Action("Focus", ""));
    }

    [Fact]
    public void SiteGoesToTheMountAndIsKept()
    {
        Telescope t = Connected();
        t.SiteLongitude = 151.25;
        t.SiteLatitude = -33.5;
        t.SiteElevation = 60;
        // At home (Dec 90) the altitude equals the site latitude, so the north pole sits 33.5
        // degrees below the horizon here.
        Assert.Equal(-33.5, t.Altitude, 4);                // the pole, seen from the new latitude
        Assert.Throws<InvalidValueException>(() => t.SiteLatitude = 95);
        // The refused value leaves the earlier latitude in place.
        Assert.Equal(-33.5, t.SiteLatitude);
        // The Profile folder is the one that MountTest's static constructor put in ASCOM_PROFILE.
        // The site and the port are stored there as element text.
        string profile = File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("ASCOM_PROFILE"), "Telescope Drivers", "ASCOM.DalsaBex.Telescope.xml"));
        Assert.Contains(">-33.5<", profile);
        Assert.Contains(">151.25<", profile);
        Assert.Contains(">" + Port + "<", profile);
    }
}
