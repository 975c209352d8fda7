/*
 * Exercises the ElbeRa Telescope driver's own rules against a hand-controller process that
 * Mount.Start launches on Port. Each test gets a fresh driver from the constructor and a fresh
 * controller. Dispose disconnects, then stops whichever controller device holds at the end, even
 * if disconnecting throws. Tests connect only when the rule needs a link; the optics and the
 * identity attributes are read without one.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.ElbeRa;
using Xunit;

// The Telescope class's own rules (rates, ranges, units, what it leaves out), created as the client creates it and
// talking to the stand-in hand controller.
public class TelescopeTests : IDisposable
{
    const string Port = "/tmp/ttyElbeRa040Test";
    Process device;
    readonly Telescope telescope;

    public TelescopeTests()
    {
        // Picks by reflection the single type whose ProgIdAttribute is Mount.ProgId, which is the
        // class a client gets for that id; Single fails the test if no type or several types
        // match.
        Type type = typeof(Telescope).Assembly.GetTypes().Single(t => t.GetCustomAttributes(typeof(ProgIdAttribute), false)
            .Cast<ProgIdAttribute>().Any(a => a.Value == Mount.ProgId));
        // Counted before creating, so the check below sees exactly one new object.
        int objects = Server.ObjectsCount;
        telescope = (Telescope)Activator.CreateInstance(type);
        Assert.Equal(objects + 1, Server.ObjectsCount);        // a served object, counted by the server
        device = Mount.Start(Port, "042606");
    }

    public void Dispose()
    {
        try { if (telescope.Connected) telescope.Connected = false; }
        finally { Mount.Stop(device, Port); }
    }

    [Fact]
    public void IsServedUnderItsNameAndTakesItsIdFromItsProgId()
    {
        Assert.Equal("ElbeRa Telescope", ((ServedClassNameAttribute)Attribute.GetCustomAttribute(typeof(Telescope), typeof(ServedClassNameAttribute))).DisplayName);
        Assert.Equal(Mount.ProgId, ElbeRaMount.driverID);
        Assert.Equal(3, telescope.InterfaceVersion);
        telescope.Connected = true;
        Assert.Equal("ElbeRa driver,model 5", telescope.Name);
    }

    [Fact]
    public void OffersLunarAndSolarRatesOnlyOnARecentController()
    {
        Assert.Throws<NotConnectedException>(() => telescope.TrackingRates);
        telescope.Connected = true;
        ITrackingRates rates = telescope.TrackingRates;
        // The order is sidereal, lunar, solar, and the indexer is 1-based, so rates[3] is solar.
        Assert.Equal(new[] { DriveRates.driveSidereal, DriveRates.driveLunar, DriveRates.driveSolar }, ((System.Collections.IEnumerable)rates).Cast<DriveRates>().ToArray());
        Assert.Equal(DriveRates.driveSolar, rates[3]);
        telescope.Connected = false;
        // The controller is swapped, while disconnected, for one started with another argument;
        // after reconnecting only sidereal is offered and no axis can move.
        Mount.Stop(device, Port);
        device = Mount.Start(Port, "031500");
        telescope.Connected = true;
        Assert.Equal(new[] { DriveRates.driveSidereal }, ((System.Collections.IEnumerable)telescope.TrackingRates).Cast<DriveRates>().ToArray());
        Assert.False(telescope.CanMoveAxis(TelescopeAxes.axisPrimary));
    }

    [Fact]
    public void MovesPrimaryAndSecondaryAxesUpToFourDegreesASecond()
    {
        telescope.Connected = true;
        Assert.True(telescope.CanMoveAxis(TelescopeAxes.axisSecondary));
        Assert.False(telescope.CanMoveAxis(TelescopeAxes.axisTertiary));
        Assert.Throws<InvalidValueException>(() => telescope.CanMoveAxis((TelescopeAxes)3));
        IAxisRates rates = telescope.AxisRates(TelescopeAxes.axisPrimary);
        Assert.Equal(1, rates.Count);
        // There is one range, at the 1-based index 1, from 0 to 4 degrees per second. The tertiary
        // axis gets an empty set, and only an axis outside the enum throws.
        Assert.Equal(0.0, rates[1].Minimum);
        Assert.Equal(4.0, rates[1].Maximum);
        Assert.Equal(0, telescope.AxisRates(TelescopeAxes.axisTertiary).Count);
        Assert.Throws<InvalidValueException>(() => telescope.AxisRates((TelescopeAxes)3));
    }

    [Fact]
    public void KeepsGuideRatesAndSettleTimeInTheirRanges()
    {
        Assert.Throws<NotConnectedException>(() => telescope.GuideRateRightAscension);
        telescope.Connected = true;
        // In arcseconds, 0.0001°/s is 0.36"/s and 0.005°/s is 18"/s.
        Assert.Throws<InvalidValueException>(() => telescope.GuideRateRightAscension = 0.0001);   // under 0.5"/s
        Assert.Throws<InvalidValueException>(() => telescope.GuideRateRightAscension = 0.005);    // over 15"/s
        telescope.GuideRateRightAscension = 0.003;
        // 0.003°/s is 10.8"/s, and it reads back as 43/14400°/s, which is 10.75"/s or 43 steps of
        // 0.25"/s.
        Assert.Equal(43 / 14400.0, telescope.GuideRateRightAscension, 8);
        Assert.Throws<InvalidValueException>(() => telescope.SlewSettleTime = 101);
    }

    [Fact]
    public void WritesTheSiteToTheControllerAndKeepsTheElevation()
    {
        Assert.Throws<NotConnectedException>(() => telescope.SiteLatitude = 10);
        telescope.Connected = true;
        try
        {
            telescope.SiteLatitude = -33.5;
            telescope.SiteLongitude = -70.25;
            // The reply to "w" holds the site as raw bytes: degrees, minutes, seconds and a 1 that
            // comes with each of these negative values, then '#'. So -33.5 gives 33, 30, 0, 1 and
            // -70.25 gives 70, 15, 0, 1.
            Assert.Equal(new byte[] { 33, 30, 0, 1, 70, 15, 0, 1, (byte)'#' }, Encoding.Default.GetBytes(telescope.CommandString("w", true)));
            Assert.Equal(-33.5, telescope.SiteLatitude, 6);
            Assert.Throws<InvalidValueException>(() => telescope.SiteLatitude = 95);
            Assert.Throws<InvalidValueException>(() => telescope.SiteLongitude = -181);
            // The reply above has no elevation bytes; elevation reads back as set, and 10001 m is
            // refused.
            telescope.SiteElevation = 520;
            Assert.Equal(520, telescope.SiteElevation);
            Assert.Throws<InvalidValueException>(() => telescope.SiteElevation = 10001);
        }
        finally
        {
            // The finally writes a fixed site back however the asserts end.
            telescope.SiteLatitude = 52 + 31 / 60.0;
            telescope.SiteLongitude = 13.4;
        }
    }

    [Fact]
    public void GivesTheOpticsInMetres()
    {
        Assert.Equal(0.15, telescope.ApertureDiameter, 6);    // 150 mm, 1350 mm, obstruction 75 mm
        Assert.Equal(1.35, telescope.FocalLength, 6);
        // This is the clear area: a disc of 75 mm radius less one of 37.5 mm, π × (5625 − 1406.25)
        // mm², about 0.013254 m².
        Assert.Equal(Math.PI * (75 * 75 - 37.5 * 37.5) / 1e6, telescope.ApertureArea, 9);
    }

    [Fact]
    public void SaysWhatItDoesNotImplement()
    {
        telescope.Connected = true;
        Assert.Throws<MethodNotImplementedException>(() => telescope.FindHome());
        Assert.Throws<MethodNotImplementedException>(() => telescope.DestinationSideOfPier(1, 1));
        Assert.Throws<MethodNotImplementedException>(() => telescope.SyncToAltAz(100, 40));
        // CommandString answers "w" in the site test, but CommandBlind and CommandBool throw.
        Assert.Throws<MethodNotImplementedException>(() => telescope.CommandBlind("K1", true));
        Assert.Throws<MethodNotImplementedException>(() => telescope.CommandBool("K1", true));
        Assert.Throws<ActionNotImplementedException>(() => telescope.Action("a", ""));
        Assert.Throws<PropertyNotImplementedException>(() => telescope.DeclinationRate = 1);
        Assert.Throws<PropertyNotImplementedException>(() => telescope.RightAscensionRate = 1);
        Assert.Throws<PropertyNotImplementedException>(() => telescope.DoesRefraction = true);
        Assert.Throws<PropertyNotImplementedException>(() => telescope.SideOfPier = PierSide.pierEast);
        Assert.Empty(telescope.SupportedActions);
    }
}
