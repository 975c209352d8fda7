using System;
using System.Linq;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.HUBOI;
using ASCOM.Utilities;
using Xunit;

public class TelescopeTests : MountTest
{
    [Fact]
    public void SetupDialogKeepsPortAndTraceOnOkOnlyAndNotWhileConnected()
    {
        // Reads the stored Profile string for the driver, with "" when the value is absent.
        string Saved(string name) => new Profile { DeviceType = "Telescope" }.GetValue(Telescope.driverID, name, "", "");
        var t = NewTelescope(false);
        WithWindow("SetupDialogForm", f =>
        {
            f.Controls.Find("comboBoxComPort", true)[0].Text = "COM7";
            // The click is queued onto the dialog's thread so it runs after this handler returns
            // and the modal loop is running; clicking directly from inside Idle would close the
            // dialog before it finished showing.
            f.BeginInvoke(new Action(() => ((Button)f.Controls.Find("cmdCancel", true)[0]).PerformClick()));
        }, t.SetupDialog);
        // Cancel discards the edit, so the port written by the constructor remains.
        Assert.Equal(Port, Saved("COM Port"));
        WithWindow("SetupDialogForm", f =>
        {
            f.Controls.Find("comboBoxComPort", true)[0].Text = "COM7";
            ((CheckBox)f.Controls.Find("chkTrace", true)[0]).Checked = true;
            f.BeginInvoke(new Action(() => ((Button)f.Controls.Find("cmdOK", true)[0]).PerformClick()));
        }, t.SetupDialog);
        Assert.Equal("COM7", Saved("COM Port"));
        Assert.Equal("True", Saved("Trace Level"));
        // Checking Trace and pressing OK also switches on the shared trace logger in this process.
        Assert.True(SharedResources.tl.Enabled);

        SetPort(Port);
        var connected = NewTelescope();
        bool told = false;                          // "Already connected": the message box, not the dialog
        WithWindow("MessageBoxForm", f => { told = true; f.BeginInvoke(new Action(f.Close)); }, t.SetupDialog);
        Assert.True(told);
        Assert.Equal(Port, Saved("COM Port"));
    }

    [Fact]
    public void SetupDialogStillSavesAfterAnotherClientIsDisposed()
    {
        var t = NewTelescope(false);
        NewTelescope(false).Dispose();
        WithWindow("SetupDialogForm", f =>
        {
            f.Controls.Find("comboBoxComPort", true)[0].Text = "COM7";
            f.BeginInvoke(new Action(() => ((Button)f.Controls.Find("cmdOK", true)[0]).PerformClick()));
        }, t.SetupDialog);
        Assert.Equal("COM7", new Profile { DeviceType = "Telescope" }.GetValue(Telescope.driverID, "COM Port", "", ""));
    }

    [Fact]
    public void ConnectsCountsTheClientsAndClosesTheLinkWithTheLast()
    {
        Telescope first = NewTelescope(false);
        Assert.False(first.Connected);
        // Before connecting, the raw command is refused as not connected; once connected, it is
        // refused as not implemented.
        Assert.Throws<NotConnectedException>(() => first.CommandString(":GU#", false));
        first.Connected = true;
        Assert.True(first.Connected);
        Assert.Throws<MethodNotImplementedException>(() => first.CommandString(":GU#", false));
        Telescope second = NewTelescope();
        // Both instances share one link, and the shared counter records two connected clients.
        Assert.Equal(2, SharedResources.connections);
        first.Connected = false;
        first.Connected = false;                    // a second disconnect of one client counts nothing
        Assert.Equal(1, SharedResources.connections);
        Assert.Equal(37.5, second.SiteLatitude);    // the link stays open for the other client
        second.Connected = false;
        Assert.False(SharedResources.Connected);
        Assert.Throws<NotConnectedException>(() => second.SiteLatitude);
    }

    [Fact]
    public void APortWhereNoMountAnswersFailsToConnect()
    {
        SetPort(Port + ".none");
        // No device is linked at the ".none" path, so connecting throws, and the message names the
        // port.
        var e = Assert.Throws<NotConnectedException>(() => NewTelescope());
        Assert.StartsWith("No Hubo-i mount answers on " + Port + ".none", e.Message);
    }

    [Fact]
    public void ReadsPositionStateSiteAndTime()
    {
        Telescope t = NewTelescope();
        Assert.Equal(90, t.Declination);
        Assert.Equal(37.5, t.Altitude, 6);
        Assert.Equal(0, t.Azimuth, 6);
        Assert.Equal(PierSide.pierEast, t.SideOfPier);
        Assert.True(t.AtHome);
        Assert.False(t.AtPark || t.Slewing || t.IsPulseGuiding || t.Tracking);
        Assert.Equal(127, t.SiteLongitude);
        // This compares right ascensions with wrap-around. If the expected value is 23.995 h and
        // the read value is 0.005 h, (23.99 + 36) % 24 - 12 = -0.01, which is inside the range
        // even though the raw difference is almost 24 h.
        Assert.InRange((HoursWest(t, 6) - t.RightAscension + 36) % 24 - 12, -0.01, 0.01);
        t.SiteLatitude = -33.5;
        t.SiteLongitude = -70.25;
        Assert.Equal(-33.5, t.SiteLatitude);
        Assert.Equal(-70.25, t.SiteLongitude);
        // A longitude of 200 lies outside ±180 and is refused.
        Assert.Throws<InvalidValueException>(() => t.SiteLongitude = 200);
        WaitUntil(() => Math.Abs(t.Altitude + 33.5) < 1e-6                  // a poll after both settings
            && Math.Abs((HoursWest(t, 6) - t.RightAscension + 36) % 24 - 12) < 0.01);
        // The mount's UTC date is expected within two seconds of this machine's clock.
        Assert.InRange((t.UTCDate - DateTime.UtcNow).TotalSeconds, -2, 2);
    }

    [Fact]
    public void SlewsToCoordinatesTargetAndAltAzAndAborts()
    {
        Telescope t = NewTelescope();
        // Five hours west of the meridian, one hour east of home's right ascension, and on the
        // same east pier side as home.
        double ra = HoursWest(t, 5);
        t.SlewToCoordinates(ra, 80);                // waits for the mount
        Assert.False(t.Slewing);
        Assert.Equal(ra, t.RightAscension, 1e-3);
        Assert.Equal(80, t.Declination, 3);
        Assert.Equal(PierSide.pierEast, t.SideOfPier);
        Assert.True(t.Tracking);
        t.TargetRightAscension = HoursWest(t, 4.5);
        t.TargetDeclination = 75;
        t.SlewToTarget();
        Assert.Equal(75, t.Declination, 3);
        // Azimuth comes first: 10° azimuth, 40° altitude.
        t.SlewToAltAz(10, 40);
        Assert.InRange(t.Altitude, 39.8, 40.2);     // read as it arrives, tracking since the slew began
        Assert.InRange(t.Azimuth, 9.8, 10.2);
        // One hour east of the meridian at 20° needs a pass over the pole from here, so the mount
        // is still moving when the abort arrives.
        t.SlewToCoordinatesAsync(HoursWest(t, -1), 20);
        Assert.True(t.Slewing);
        t.AbortSlew();
        // Slewing reflects the window's last read, so the test waits one poll after the abort.
        Polled();
        Assert.False(t.Slewing);
        Assert.InRange(t.Declination, 21, 90);     // stopped on the way over the pole
        Assert.Throws<ASCOM.InvalidOperationException>(() => t.SlewToCoordinates(HoursWest(t, 12), -70));  // below the horizon
        // A right ascension of 25 h is outside 0–24 and is refused before anything is sent.
        Assert.Throws<InvalidValueException>(() => t.SlewToCoordinatesAsync(25, 0));
        // An altitude of -5° is refused.
        Assert.Throws<InvalidValueException>(() => t.SlewToAltAzAsync(10, -5));
    }

    [Fact]
    public void SyncsToCoordinatesAndTarget()
    {
        Telescope t = NewTelescope();
        t.SyncToCoordinates(3.25, 45);
        WaitUntil(() => Math.Abs(t.RightAscension - 3.25) < 1e-3 && Math.Abs(t.Declination - 45) < 1e-3);
        // A sync also sets the target right ascension to the synced value.
        Assert.Equal(3.25, t.TargetRightAscension);
        t.TargetDeclination = 44;
        t.SyncToTarget();
        WaitUntil(() => Math.Abs(t.Declination - 44) < 1e-3);
        // Syncing by altitude and azimuth is not implemented.
        Assert.Throws<MethodNotImplementedException>(() => t.SyncToAltAz(10, 10));
    }

    [Fact]
    public void MovesAnAxisAtAPresetOrArbitraryRateWithinTheMountsSpeeds()
    {
        Telescope t = NewTelescope();
        IAxisRates rates = t.AxisRates(TelescopeAxes.axisSecondary);
        Assert.Equal(1, rates.Count);
        // Sidereal rate is 15/3600 ≈ 0.004167 °/s, so 12 times is 0.05 °/s and 1200 times is 5
        // °/s.
        Assert.Equal(0.05, rates[1].Minimum, 9);    // 12 and 1200 times sidereal
        Assert.Equal(5, rates[1].Maximum, 9);
        Assert.Equal(0, t.AxisRates(TelescopeAxes.axisTertiary).Count);
        Assert.Throws<InvalidValueException>(() => t.MoveAxis(TelescopeAxes.axisPrimary, 5.5));
        // Each rate's magnitude is checked against the range. 5.5 is above 5, and 0.04 is below
        // 0.05.
        Assert.Throws<InvalidValueException>(() => t.MoveAxis(TelescopeAxes.axisPrimary, -0.04));
        // 1 °/s is 240 × 0.004167; the negative sign moves the axis in the opposite direction.
        t.MoveAxis(TelescopeAxes.axisSecondary, -1.0);  // the preset 240 times
        Assert.True(t.Slewing);
        System.Threading.Thread.Sleep(2000);
        t.MoveAxis(TelescopeAxes.axisSecondary, 0);
        Assert.False(t.Slewing);
        // About 2 s at 1 °/s away from 90° should leave the declination near 88°.
        WaitUntil(() => t.Declination < 88.5);
        Assert.InRange(t.Declination, 87, 88.5);
        // 2 °/s divided by 0.004167 °/s is 480 times sidereal.
        t.MoveAxis(TelescopeAxes.axisPrimary, 2.0); // arbitrary: speed 2 becomes 480 times
        t.MoveAxis(TelescopeAxes.axisPrimary, 0);
        // Reads the stored speed straight from the mount through the window's raw command.
        Assert.Equal("480", Server.s_MainForm.RainbowWrite(":Cu2#"));
        // 0.73 / 0.004167 ≈ 175.2, kept as 175 times; 0.8333 °/s would be 200 times.
        t.MoveAxis(TelescopeAxes.axisPrimary, 0.73); // below 0.8333: speed 1 becomes 175 times
        t.MoveAxis(TelescopeAxes.axisPrimary, 0);
        WaitUntil(() => SharedResources.nSlewSpeed1 == 175);
        Assert.Throws<InvalidValueException>(() => t.MoveAxis(TelescopeAxes.axisPrimary, 0.5));   // now below the slowest
        Assert.False(t.CanMoveAxis(TelescopeAxes.axisTertiary));
    }

    [Fact]
    public void ParksWhereSetRefusesMovesThereUnparksAndFindsHome()
    {
        Telescope t = NewTelescope();
        t.SlewToCoordinates(HoursWest(t, 5), 85);
        // The park position becomes the spot just reached: 5 h west at 85°.
        t.SetPark();
        t.FindHome();                               // waits for the mount
        Assert.True(t.AtHome);
        Assert.Equal(90, t.Declination, 6);
        // Park goes back to the stored spot and stops tracking.
        t.Park();
        WaitUntil(() => t.AtPark);
        Assert.Equal(85, t.Declination, 3);
        Assert.False(t.Tracking);
        // While parked, the driver refuses every motion, aborting included.
        Assert.Throws<ASCOM.InvalidOperationException>(() => t.SlewToCoordinatesAsync(HoursWest(t, 3), 60));
        Assert.Throws<ASCOM.InvalidOperationException>(() => t.MoveAxis(TelescopeAxes.axisPrimary, 1));
        Assert.Throws<ASCOM.InvalidOperationException>(() => t.PulseGuide(GuideDirections.guideNorth, 100));
        Assert.Throws<ASCOM.InvalidOperationException>(() => t.AbortSlew());
        Assert.Throws<ASCOM.InvalidOperationException>(() => t.Tracking = true);   // the mount refuses
        // After unparking, the mount accepts tracking again.
        t.Unpark();
        Assert.False(t.AtPark);
        t.Tracking = true;
        Assert.True(t.Tracking);
    }

    [Fact]
    public void PulseGuidesAtTheOneGuideRateOfBothAxes()
    {
        Telescope t = NewTelescope();
        t.SlewToCoordinates(HoursWest(t, 5), 80);
        // The default guide rate is half sidereal: 0.5 × 15 / 3600 ≈ 0.00208 °/s.
        Assert.Equal(0.5 * 15 / 3600, t.GuideRateDeclination, 9);
        t.GuideRateRightAscension = 0.8 * 15 / 3600;
        // Both axes share one rate, so setting the right-ascension rate changes the declination
        // rate too.
        Assert.Equal(0.8 * 15 / 3600, t.GuideRateDeclination, 9);
        // 0.01 °/s is 2.4 times sidereal and is out of range.
        Assert.Throws<InvalidValueException>(() => t.GuideRateDeclination = 0.01);
        double dec = t.Declination;
        t.PulseGuide(GuideDirections.guideNorth, 1500);
        Assert.True(t.IsPulseGuiding);
        WaitUntil(() => !t.IsPulseGuiding);
        // A 1.5 s pulse at 0.8 × 15/3600 °/s moves 0.005° north.
        Assert.Equal(dec + 1.5 * 0.8 * 15 / 3600, t.Declination, 1e-4);
        t.MoveAxis(TelescopeAxes.axisPrimary, 1);
        // Guiding is refused while an axis moves.
        Assert.Throws<ASCOM.InvalidOperationException>(() => t.PulseGuide(GuideDirections.guideSouth, 100));
        t.MoveAxis(TelescopeAxes.axisPrimary, 0);
    }

    [Fact]
    public void TracksAtSiderealLunarOrSolarRate()
    {
        Telescope t = NewTelescope();
        t.Tracking = true;
        Assert.True(t.Tracking);
        Assert.Equal(DriveRates.driveSidereal, t.TrackingRate);
        t.TrackingRate = DriveRates.driveLunar;
        WaitUntil(() => t.TrackingRate == DriveRates.driveLunar);
        t.TrackingRate = DriveRates.driveSolar;
        WaitUntil(() => t.TrackingRate == DriveRates.driveSolar);
        // The King rate is not supported.
        Assert.Throws<PropertyNotImplementedException>(() => t.TrackingRate = DriveRates.driveKing);
        Assert.Equal(3, t.TrackingRates.Count);
        // TrackingRates is indexed from 1, so index 3 is the last of the three.
        Assert.Equal(DriveRates.driveSolar, t.TrackingRates[3]);
        t.Tracking = false;
        Assert.False(t.Tracking);
    }

    [Fact]
    public void SettingPierSideEastFlipsAMountWestOfThePier()
    {
        Telescope t = NewTelescope();
        // Half an hour east of the meridian, which puts the mount on the west side of the pier.
        double ra = HoursWest(t, -0.5);
        t.SlewToCoordinates(ra, 80);
        Assert.Equal(PierSide.pierWest, t.SideOfPier);
        // Setting east starts a flip slew to the same coordinates. The wait allows up to 50 s for
        // it.
        t.SideOfPier = PierSide.pierEast;
        Assert.True(t.Slewing);
        WaitUntil(() => !t.Slewing, 50);
        Assert.Equal(PierSide.pierEast, t.SideOfPier);
        Assert.Equal(ra, t.RightAscension, 1e-3);
        Assert.Equal(80, t.Declination, 3);
        t.SideOfPier = PierSide.pierWest;          // only a flip to the east is done
        Assert.False(t.Slewing);
        // Half an hour west of the meridian, a goto puts the mount on the east side again.
        t.SlewToCoordinates(HoursWest(t, 0.5), 80); // a goto takes the usual side again
        Assert.Equal(PierSide.pierEast, t.SideOfPier);
    }
}
