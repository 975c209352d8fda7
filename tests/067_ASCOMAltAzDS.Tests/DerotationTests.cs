using System;
using System.Threading;
using ASCOM.AltAzDS;
using Xunit;

// Derotation of the hub's rotator while the real telescope tracks: the field turns at the sidereal rate times
// cos(latitude) cos(azimuth) / cos(altitude), and the rotator is moved against it one adjustment (5 steps) at a time.
[Collection("Hub")]
public class DerotationTests
{
    static AltAzDerotationServer2 Derotation => SharedResources.Derotation;

    static bool Derotating => Derotation != null && Derotation.DerotationIsInProgress;

    // Points the stopped telescope, lets it track again, and gives the rotator's turn over a few seconds, in adjustments.
    static double Turn(Telescope t, Rotator r, double hoursFromMeridian, double declination)
    {
        t.Tracking = false;
        Hub.WaitFor(() => !Derotating);
        t.SyncToCoordinates((t.SiderealTime + hoursFromMeridian + 24) % 24, declination);
        t.Tracking = true;
        Hub.WaitFor(() => Derotating);
        float start = r.Position;
        Thread.Sleep(4000);
        double adjustments = (r.Position - start) / (5 * r.StepSize);
        Assert.InRange(Math.Abs(adjustments - Math.Round(adjustments)), 0, 0.3);   // whole adjustments
        double rate = 360.0 / 86164.09 * Math.Cos(t.SiteLatitude * Math.PI / 180) * Math.Cos(Derotation.CurrentAzimuth * Math.PI / 180)
            / Math.Cos(Derotation.CurrentAltitude * Math.PI / 180);
        Assert.Equal(rate, Derotation.DerotationRate, 6);
        return adjustments;
    }

    [Fact]
    public void TurnsTheRotatorAgainstTheFieldWhileTheTelescopeTracks()
    {
        Telescope t = new Telescope();
        Rotator r = new Rotator();
        t.Connected = true;
        r.Connected = true;
        r.MoveAbsolute(90);
        Hub.WaitFor(() => !r.IsMoving);

        Assert.InRange(Turn(t, r, 12, 60), -4, -1);      // low in the north: the field turns one way
        Assert.InRange(Turn(t, r, 0, 20), 2, 8);         // high in the south: the other, faster

        r.MoveAbsolute(200);                              // a client's move ends the derotation, which goes on from there
        Hub.WaitFor(() => !r.IsMoving && Derotating);
        Assert.Equal(200, r.Position, 1);

        r.Connected = false;                              // no rotator client: derotation stops, the telescope stays
        Assert.False(Derotating);
        Assert.False(SharedResources.Core1.Rotator.Connected);
        Assert.True(SharedResources.Core1.Telescope.Connected);
        t.Connected = false;
    }
}
