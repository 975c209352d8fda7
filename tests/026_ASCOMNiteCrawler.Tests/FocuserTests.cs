using System;
using System.Threading;
using ASCOM;
using ASCOM.NiteCrawler;
using Xunit;

// The focuser as a client creates it, talking to the stand-in controller, whose temperature falls 0.5 °C a second.
public class FocuserTests : IDisposable
{
    readonly NiteCrawlerDevice device = new NiteCrawlerDevice("/tmp/ttyNiteCrawler026Test", "3.0", "-0.5");
    readonly Focuser focuser;

    public FocuserTests()
    {
        NiteCrawlerDevice.Write("TemperatureCoefficient", "-20");
        focuser = device.Add(new Focuser());
    }

    public void Dispose() => device.Dispose();

    int WaitForStop()
    {
        // This waits at most about 10 s: 100 polls of 100 ms.
        NiteCrawlerDevice.Wait(() => focuser.IsMoving);
        return focuser.Position;
    }

    [Fact]
    public void ConnectsMovesAndHalts()
    {
        focuser.Connected = true;
        Assert.True(focuser.Connected);
        Assert.Contains("Firmware version 3.1", focuser.DriverInfo);
        Assert.Equal(5000, focuser.Position);
        Assert.Equal(94580, focuser.MaxStep);
        // StepSize is 24500 / 94580, about 0.259 per step.
        Assert.Equal(24500d / 94580, focuser.StepSize);

        focuser.Move(8000);
        Assert.True(focuser.IsMoving);
        Assert.Equal(8000, WaitForStop());
        focuser.Move(60000);
        Thread.Sleep(300);
        // The halt comes 300 ms into a long move, so the position ends strictly between the old
        // and new targets.
        focuser.Halt();
        Assert.False(focuser.IsMoving);
        Assert.InRange(focuser.Position, 8001, 59999);

        focuser.Connected = false;
        Assert.False(focuser.Connected);
    }

    [Fact]
    public void ClampsMovesToTheTravel()
    {
        // This is written before the new Focuser is created, which is when MaxSteps is read.
        NiteCrawlerDevice.Write("MaxSteps", "6000");
        var focuser = device.Add(new Focuser());      // reads the profile again
        focuser.Connected = true;
        focuser.Move(7000);
        Assert.Equal(6000, WaitForStop());
        // A negative target is clamped to 0, just as 7000 was clamped to the 6000 maximum.
        focuser.Move(-100);
        Assert.Equal(0, WaitForStop());
    }

    [Fact]
    public void CompensationFollowsTheFallingTemperature()
    {
        focuser.Connected = true;
        Thread.Sleep(1500);                           // the first readings
        double before = focuser.Temperature;
        // The range allows for the drift already applied before the reading.
        Assert.InRange(before, 19, 21.5);
        focuser.TempComp = true;
        Assert.Equal("True", NiteCrawlerDevice.Read("TempCompOn"));
        // At 0.5 °C a second, 6 s is about 3 °C, well past the 1 degree checked next.
        Thread.Sleep(6000);
        Assert.True(focuser.Temperature < before - 1);
        Assert.InRange(WaitForStop(), 5020, 5100);    // -20 steps a degree, moved in steps of at least 10
        focuser.TempComp = false;
        Assert.False(focuser.TempComp);
    }

    [Fact]
    public void DisposeReleasesThePort()
    {
        focuser.Connected = true;
        focuser.Dispose();
        // Clearing the list keeps device.Dispose from disposing this focuser a second time.
        device.Drivers.Clear();
        Assert.False(focuser.Connected);
        var next = device.Add(new Focuser());
        next.Connected = true;                        // the port is free again
        Assert.Equal(5000, next.Position);
    }

    [Fact]
    public void RefusesWithoutConnectionOrPort()
    {
        Assert.Throws<NotConnectedException>(() => focuser.Position);
        Assert.Throws<NotConnectedException>(() => focuser.Move(100));
        Assert.Throws<NotConnectedException>(() => focuser.Temperature);
        NiteCrawlerDevice.Write("TempCompOn", "True");
        device.Add(new Focuser());                    // reads the profile into the shared hardware
        Assert.True(focuser.TempComp);
        focuser.TempComp = false;                     // needs no connection
        Assert.Equal("False", NiteCrawlerDevice.Read("TempCompOn"));
        Assert.Throws<ActionNotImplementedException>(() => focuser.Action("x", ""));
        Assert.Throws<MethodNotImplementedException>(() => focuser.CommandString("GP", true));

        // No pseudo-terminal is started at this path, so connecting has nothing to open.
        NiteCrawlerDevice.Write("PortName", "/tmp/ttyNiteCrawler026None");
        var lost = device.Add(new Focuser());
        // ThrowsAny because only a failure is required here, not a particular exception type.
        Assert.ThrowsAny<Exception>(() => lost.Connected = true);
        Assert.False(lost.Connected);
    }
}
