/*
 * Runs the focuser driver against a controller process that socat links to a fixed pseudo-terminal
 * path. The constructor starts that process and fills the driver's settings before building the
 * Focuser, so each test begins disconnected. Dispose disconnects and kills the process. The tests
 * drive connection, moves, halting, clamping, bare replies and refusals through the driver's
 * public members, and compare the results with the values the controller starts with.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using ASCOM;
using ASCOM.BravoTra;
using ASCOM.BravoTra.Properties;
using Xunit;

// The driver as a client creates it, talking over a pseudo-terminal to the stand-in controller (bin/Devices.exe bravotra <°C>).
public class FocuserTests : IDisposable
{
    const string Port = "/tmp/ttyBravoTraTest";
    readonly Process device;
    readonly Focuser focuser;

    public FocuserTests()
    {
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        // Removes a link left by an earlier run, so the wait below ends only once the new socat
        // has created its own.
        File.Delete(Port);
        device = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Port + " EXEC:\"mono " + Path.Combine(root, "bin/Devices.exe") + " bravotra -3.7\"") { UseShellExecute = false });
        // Polls for the link up to 100 × 50 ms, five seconds; if it never appears, setup goes on
        // and the tests fail at connect.
        for (int i = 0; i < 100 && !File.Exists(Port); i++) Thread.Sleep(50);
        // What the setup dialog stores; no wait on connect.
        Settings.Default.MyComPort = Port;
        Settings.Default.ComPortSpeed = 9600;
        Settings.Default.SerialPortReadTimeout = 2;
        Settings.Default.DelayOnConnect = 0;
        Settings.Default.TFTDisplay = false;
        Settings.Default.EnableTCOnConnect = true;
        focuser = new Focuser();
    }

    public void Dispose()
    {
        focuser.Connected = false;
        device.Kill();
        device.WaitForExit();
    }

    int WaitForStop()
    {
        // Polls IsMoving up to 100 times at 100 ms, ten seconds, then returns Position whether or
        // not the move finished.
        for (int i = 0; i < 100 && focuser.IsMoving; i++) Thread.Sleep(100);
        return focuser.Position;
    }

    [Fact]
    public void ConnectsMovesHaltsAndReconnects()
    {
        focuser.Connected = true;
        Assert.True(focuser.Connected);
        Assert.Equal(12000, focuser.Position);
        Assert.Equal(30000, focuser.MaxStep);
        Assert.Equal(3.2, focuser.StepSize);
        Assert.Equal(-3.7, focuser.Temperature);   // as the controller was started
        Assert.True(focuser.TempComp);             // switched on by EnableTCOnConnect
        focuser.TempComp = false;
        Assert.False(focuser.TempComp);

        focuser.Move(15000);
        Assert.True(focuser.IsMoving);
        Assert.Equal(15000, WaitForStop());
        focuser.Move(1000);
        focuser.Halt();
        Assert.False(focuser.IsMoving);
        int halted = focuser.Position;
        // A halt taken right after the move starts leaves a position strictly between the start at
        // 15000 and the target at 1000.
        Assert.InRange(halted, 1001, 14999);

        focuser.Connected = false;
        Assert.False(focuser.Connected);
        focuser.Connected = true;                  // the same instance connects again
        Assert.Equal(halted, focuser.Position);
    }

    [Fact]
    public void ClampsMovesToTheTravel()
    {
        focuser.Connected = true;
        focuser.Move(40000);
        // A target past the travel ends at 29999, one short of MaxStep 30000, while a negative
        // target ends at 0.
        Assert.Equal(29999, WaitForStop());
        focuser.Move(-5);
        Assert.Equal(0, WaitForStop());
    }

    [Fact]
    public void TakesAReplyWithoutBodyAsNoAnswer()
    {
        focuser.Connected = true;
        Assert.Equal("", focuser.GetResponse(":99#"));   // the controller answers "#" alone
        Assert.Equal(12000, focuser.Position);
    }

    [Fact]
    public void RefusesWithoutPortOrConnection()
    {
        // Settings are written in the constructor, yet the port is only checked at connect, as the
        // empty port below shows.
        Assert.Throws<PropertyNotImplementedException>(() => focuser.TempComp = true);   // availability is read on connect
        Assert.Throws<DriverException>(() => focuser.Position);
        Settings.Default.MyComPort = "";
        Assert.Throws<DriverException>(() => focuser.Connected = true);
        Assert.False(focuser.Connected);
    }
}
