/*
 * Exercises the Telescope class against a mount process that Mount.Start launches for each test
 * and that Dispose stops. The partial Mount.Settings supplies this run's settings, so the optics
 * can be read without connecting. Dispose disconnects first and stops the device in a finally
 * block, so a failed disconnect still ends the process.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Threading;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Dorrovan;
using Xunit;

// This run's settings: optics, and a mount whose site and clock may be set while it is aligned.
static partial class Mount
{
    /// <summary>
    /// Sizes are given in millimetres here; the driver reports them in metres.
    /// </summary>
    static partial void Settings()
    {
        Setting("SetTimeWhenAligned", "True");
        Setting("ApertureDiameter", "200");
        Setting("ObstructionDiameter", "70");
        Setting("FocalLength", "2000");
    }
}

// The Telescope class's own work (actions, pass-through commands, ranges, units, what it leaves out), created as the
// client creates it and talking to the stand-in mount.
public class TelescopeTests : IDisposable
{
    readonly Process device;
    /// <summary>
    /// A field initialiser, so each test gets a new driver before the constructor starts the
    /// device.
    /// </summary>
    readonly Telescope telescope = Mount.Create<Telescope>(Mount.TelescopeId);

    public TelescopeTests()
    {
        device = Mount.Start();
    }

    public void Dispose()
    {
        try { if (telescope.Connected) telescope.Connected = false; }
        finally { Mount.Stop(device); }
    }

    [Fact]
    public void ActionsReachTheMotorsThroughTheAuxPassThrough()
    {
        // The action list can be read before connecting.
        Assert.Equal(8, telescope.SupportedActions.Count);
        telescope.Connected = true;
        telescope.SlewToCoordinates(5.0, 40.0);
        Assert.Equal("7,11,0,0,35", telescope.Action("AuxCommand", "16,254,4"));              // RA motor's version, '#'
        Assert.Equal("0,78,32,35", telescope.Action("TELESCOPE:AUXCOMMAND", "focuser,1,3"));  // focuser at 20000
        // Action results are formatted in the current culture, so they are parsed the same way.
        Assert.Equal(40.0, double.Parse(telescope.Action("AxisPosition", "axisSecondary"), CultureInfo.CurrentCulture), 2);
        // Hour angle in degrees: sidereal time less the target's 5 h, times 15, wrapped into 0 to
        // 360. At sidereal time 3 h this gives (3 - 5) * 15 + 360 = 330.
        double ha = ((telescope.SiderealTime - 5.0) * 15 + 360) % 360;
        Assert.Equal(ha, double.Parse(telescope.Action("Telescope:AxisPosition", "AXISPRIMARY"), CultureInfo.CurrentCulture), 1);
        // Action names may carry the Telescope: prefix and any letter case; a name that is not
        // supported throws.
        Assert.Throws<ActionNotImplementedException>(() => telescope.Action("Telescope:Home", ""));
    }

    [Fact]
    public void SetsSiteAndClockOfTheMount()
    {
        telescope.Connected = true;
        telescope.SiteLatitude = -33.5;
        telescope.SiteLongitude = 151.25;
        // Latitude 95 and elevation 20000 are out of range and throw.
        Assert.Throws<InvalidValueException>(() => telescope.SiteLatitude = 95.0);
        Assert.Throws<InvalidValueException>(() => telescope.SiteElevation = 20000.0);
        DateTime clock = DateTime.UtcNow.AddHours(1);
        telescope.UTCDate = clock;
        // The clock is set an hour ahead and must read back within three seconds.
        Assert.InRange((telescope.UTCDate - clock).TotalSeconds, -3, 3);
        Thread.Sleep(5100);                                        // the site is read back from the mount
        Assert.Equal(-33.5, telescope.SiteLatitude, 6);
        Assert.Equal(151.25, telescope.SiteLongitude, 6);
    }

    [Fact]
    public void PassesCommandsOnGivesItsOpticsInMetresAndRefusesWhatItCannotDo()
    {
        Assert.Equal(0.2, telescope.ApertureDiameter, 6);
        // Annulus area: π(0.1² − 0.035²) m², the 200 mm aperture less the 70 mm obstruction.
        Assert.Equal(Math.PI * (0.1 * 0.1 - 0.035 * 0.035), telescope.ApertureArea, 6);
        Assert.Equal(2.0, telescope.FocalLength, 6);
        telescope.Connected = true;
        // The mount's reply is returned as received, including its trailing '#'.
        Assert.Matches(new Regex("^[0-9A-F]{8},[0-9A-F]{8}#$"), telescope.CommandString("e", false));
        telescope.CommandBlind("M", false);
        Assert.Throws<MethodNotImplementedException>(() => telescope.CommandBool("J", false));
        Assert.Throws<PropertyNotImplementedException>(() => telescope.DeclinationRate = 1.0);
        Assert.Throws<MethodNotImplementedException>(() => telescope.SyncToAltAz(10.0, 10.0));
        // 3 is not a telescope axis.
        Assert.Throws<InvalidValueException>(() => telescope.AxisRates((TelescopeAxes)3));
        // The second rate range on the primary axis has a maximum of 4.
        Assert.Equal(4.0, telescope.AxisRates(TelescopeAxes.axisPrimary)[1].Maximum);
    }
}
