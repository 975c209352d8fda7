/*
 * Runs a rotator against a controller device at a test port with 444080 steps per turn. Device
 * settings are written and read through the static Write and Read methods. Connect writes the turn
 * limits before adding and connecting a new Rotator. The tests check moves, sync offsets,
 * reversal, the short-way choice within the limits, and input checks.
 */
using System;
using System.Threading;
using ASCOM;
using ASCOM.NiteCrawler;
using Xunit;

// The rotator as a client creates it, talking to the stand-in controller (a WR30: 444080 steps a turn).
public class RotatorTests : IDisposable
{
    readonly NiteCrawlerDevice device = new NiteCrawlerDevice("/tmp/ttyNiteCrawler062Test");
    Rotator rotator;

    public RotatorTests() { rotator = device.Add(new Rotator()); }

    public void Dispose() => device.Dispose();

    void Connect(string minTurns, string maxTurns)
    {
        // The limits are in turns: 0.5277… × 360 = 190 degrees, and 0.25 × 360 = 90 degrees.
        NiteCrawlerDevice.Write("MinTurns", minTurns);
        NiteCrawlerDevice.Write("MaxTurns", maxTurns);
        rotator = device.Add(new Rotator());
        rotator.Connected = true;
    }

    float WaitForStop()
    {
        NiteCrawlerDevice.Wait(() => rotator.IsMoving);
        return rotator.MechanicalPosition;
    }

    [Fact]
    public void MovesSyncsAndHalts()
    {
        rotator.Connected = true;
        // One step is 360 / 444080 of a degree.
        Assert.Equal(360f / 444080, rotator.StepSize);
        Assert.Equal(0f, rotator.Position);
        rotator.Move(90);
        Assert.True(rotator.IsMoving);
        Assert.Equal(90f, WaitForStop(), 3);
        Assert.Equal(90f, rotator.TargetPosition, 3);

        // Syncing sky angle 10 at mechanical 90 stores an offset of 10 − 90 = −80, and sky angle
        // is mechanical angle plus that offset, taken modulo 360.
        rotator.Sync(10);                           // sky 10 at mechanical 90
        Assert.Equal(10f, rotator.Position, 3);
        Assert.Equal("-80", NiteCrawlerDevice.Read("SyncOffset"));
        rotator.MoveAbsolute(100);
        // Sky angle 100 minus the −80 offset gives mechanical 180.
        Assert.Equal(180f, WaitForStop(), 3);
        Assert.Equal(100f, rotator.Position, 3);
        rotator.MoveMechanical(45);
        Assert.Equal(45f, WaitForStop(), 3);
        // Mechanical 45 plus the −80 offset is −35, which wraps to 325.
        Assert.Equal(325f, rotator.Position, 3);

        rotator.Move(-90);
        Thread.Sleep(200);
        rotator.Halt();
        Assert.False(rotator.IsMoving);
        // The −90 move from 45 heads down towards 315, so a halt after 200 ms leaves the rotator
        // between 0 and 45, with no wrap past 0.
        Assert.InRange(rotator.MechanicalPosition, 0.1f, 44.9f);      // on the way down to 315
    }

    [Fact]
    public void ReverseMirrorsTheAngleAndIsKept()
    {
        rotator.Connected = true;
        rotator.Move(90);
        WaitForStop();
        rotator.Reverse = true;
        // Reversing mirrors mechanical 90 to 360 − 90 = 270 and saves the setting as True.
        Assert.Equal(270f, rotator.Position, 3);
        Assert.Equal("True", NiteCrawlerDevice.Read("Reverse"));
        rotator.MoveMechanical(300);                // 60 degrees on, the short way
        Thread.Sleep(300);
        Assert.InRange(rotator.MechanicalPosition, 270.1f, 299.9f);
        Assert.Equal(300f, WaitForStop(), 3);
    }

    [Fact]
    public void TakesTheShortWayWithinTheTravelLimits()
    {
        Connect("-0.5277777777777778", "0.5277777777777778");   // 190 degrees each way
        rotator.MoveMechanical(250);                // -110 is shorter than +250
        Thread.Sleep(400);
        Assert.InRange(rotator.MechanicalPosition, 250.1f, 359.9f);
        // Going down through 360 reaches 250 in 110 degrees; going up would take 250.
        Assert.Equal(250f, WaitForStop(), 3);
        rotator.MoveMechanical(170);                // on down to -190, the limit
        Assert.Equal(170f, WaitForStop(), 3);
        // From −190, going down 70 more would reach −260, past the −190 limit, so the rotator
        // turns up 290 degrees through 359 to reach 100.
        rotator.MoveMechanical(100);                // -70 would pass the limit, so +290
        Thread.Sleep(400);
        Assert.InRange(rotator.MechanicalPosition, 170.1f, 359.9f);
        Assert.Equal(100f, WaitForStop(), 3);
    }

    [Fact]
    public void RefusesAnglesOutOfRangeOrBeyondTheLimits()
    {
        // Angles must lie in 0 to below 360, and this is checked before the connection.
        Assert.Throws<InvalidValueException>(() => rotator.Move(360));         // checked before the connection
        Assert.Throws<NotConnectedException>(() => rotator.Move(10));
        Assert.Throws<NotConnectedException>(() => rotator.Position);
        Assert.Throws<ActionNotImplementedException>(() => rotator.Action("x", ""));

        Connect("-0.25", "0.25");                  // 90 degrees each way
        Assert.Throws<InvalidValueException>(() => rotator.MoveAbsolute(360));
        Assert.Throws<InvalidValueException>(() => rotator.MoveMechanical(-1));
        // With limits of ±90, mechanical 180 is 180 degrees away in either direction, and −1 is
        // out of range; 270, which is −90, sits on the limit and is allowed.
        Assert.Throws<InvalidValueException>(() => rotator.MoveMechanical(180));
        Assert.False(rotator.IsMoving);
        rotator.MoveMechanical(270);               // the edge is reached
        Assert.Equal(270f, WaitForStop(), 3);
    }
}
