/*
 * Drives the hub's client-side Telescope, Rotator and Rotator2 and checks each result on the cores
 * they forward to, SharedResources.Core1 and Core2. Each test connects its own clients, reads
 * state back from the core, and disconnects every client at the end so the next test finds the
 * cores disconnected.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using ASCOM;
using ASCOM.AltAzDS;
using ASCOM.DeviceInterface;
using Xunit;

// The hub's drivers as a client creates them, in front of the real ElbeRa telescope and NiteCrawler rotator.
[Collection("Hub")]
public class HubTests
{
    static MainCore Core1 => SharedResources.Core1;

    /// <summary>
    /// Hub.WaitFor asserts, so a rotator still moving after 15 s fails the test instead of hanging
    /// it.
    /// </summary>
    static float WaitForStop(Rotator r)
    {
        Hub.WaitFor(() => !r.IsMoving);
        return r.Position;
    }

    /// <summary>
    /// Copies the enumerable into a List so two TrackingRates collections compare element by
    /// element in Assert.Equal.
    /// </summary>
    static List<DriveRates> Rates(ITrackingRates rates)
    {
        var list = new List<DriveRates>();
        foreach (DriveRates rate in rates) list.Add(rate);
        return list;
    }

    [Fact]
    public void TelescopeHandsItsCallsToTheRealMountForEachClient()
    {
        Telescope a = new Telescope(), b = new Telescope();
        a.Connected = true;
        b.Connected = true;
        Assert.True(Core1.Telescope.Connected);

        a.SyncToCoordinates(5, 40);
        // The sync made through client a is read back through client b, so both reach one mount.
        Assert.Equal(5, b.RightAscension, 2);
        Assert.Equal(40, b.Declination, 2);
        // RA 25 h and declination 100° are both out of range, so the refusal must reach the client
        // as InvalidValueException.
        Assert.Throws<InvalidValueException>(() => a.SlewToCoordinates(25, 100));
        IAxisRates real = Core1.Telescope.AxisRates(TelescopeAxes.axisPrimary), copy = a.AxisRates(TelescopeAxes.axisPrimary);
        Assert.Equal(real.Count, copy.Count);
        Assert.Equal(real[1].Maximum, copy[1].Maximum);
        Assert.Equal(Rates(Core1.Telescope.TrackingRates), Rates(a.TrackingRates));

        a.Connected = false;                        // the other client keeps the mount
        Assert.False(a.Connected);
        Assert.True(b.Connected);
        Assert.True(Core1.Telescope.Connected);
        b.Connected = false;
        // Only the last client's disconnect lets the core release the mount.
        Assert.False(Core1.Telescope.Connected);
    }

    [Fact]
    public void RotatorMovesTheRealRotatorWithinOneTurn()
    {
        var r = new Rotator();
        r.Connected = true;
        Assert.False(r.IsMoving);                   // nothing commanded yet
        Assert.True(Core1.Rotator.Connected);
        Assert.True(Core1.Telescope.Connected);     // derotation follows the telescope

        r.MoveAbsolute(350);
        Assert.True(r.IsMoving);
        Assert.Equal(350, WaitForStop(r), 1);
        // 350 + 20 = 370, which wraps to 10.
        r.Move(20);                                 // past 360
        Assert.Equal(10, WaitForStop(r), 1);
        // The absolute target -30 wraps the same way, to 330.
        r.MoveAbsolute(-30);
        Assert.Equal(330, WaitForStop(r), 1);
        r.Move(-90);
        Thread.Sleep(300);
        r.Halt();
        Assert.False(r.IsMoving);
        // Halted 300 ms into the move from 330 towards 240, so the position lies between the two
        // ends.
        Assert.InRange(r.Position, 240.5f, 329.5f);

        r.Connected = false;
        // Disconnecting the only rotator client also releases the telescope the core connected for
        // derotation.
        Assert.False(Core1.Rotator.Connected);
        Assert.False(Core1.Telescope.Connected);
    }

    [Fact]
    public void Rotator2HandsItsCallsToTheSecondCore()
    {
        var r = new Rotator2();
        r.Connected = true;
        Assert.True(SharedResources.Core2.Rotator.Connected);
        Assert.Null(SharedResources.Core2.Telescope);
        r.MoveAbsolute(400);
        // 400 wraps to 40, as on the first core.
        Assert.Equal(40, WaitForStop(r), 1);
        r.Reverse = true;
        Assert.True(SharedResources.Core2.Rotator.Reverse);
        r.Reverse = false;
        r.Connected = false;
        Assert.False(SharedResources.Core2.Rotator.Connected);
    }

    static float WaitForStop(Rotator2 r)
    {
        Hub.WaitFor(() => !r.IsMoving);
        return r.Position;
    }
}
