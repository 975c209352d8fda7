/*
 * Drives the AAF focuser driver against the SDK library, with a fresh AAF for each test. The
 * constructor points ASCOM_PROFILE at a temporary directory unique to this test instance and sets
 * TOUPCAM_AAFS to 1 before any test body uses the driver. Dispose releases the focuser first and
 * then deletes that directory. The tests cover connecting, moving and reading the temperature,
 * turning away a second client, and profile registration.
 */
using System;
using System.IO;
using System.Threading;
using ASCOM;
using ASCOM.AlveRel;
using ASCOM.Utilities;
using Xunit;

// The SDK stand-in (bin/libtoupcam.so) is the process's own: one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The AlveRel focuser as a client creates it, over the SDK stand-in with one AAF ("aaf-1": 10000 steps, 21.5 C).
public class AafTests : IDisposable
{
    /// <summary>
    /// A new Guid for each instance keeps one test's settings and registrations out of the next
    /// test.
    /// </summary>
    readonly string profile = Path.Combine(Path.GetTempPath(), "ascom104-" + Guid.NewGuid());
    readonly AAF aaf = new AAF();

    public AafTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        Environment.SetEnvironmentVariable("TOUPCAM_AAFS", "1");
    }

    public void Dispose()
    {
        aaf.Dispose();
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }

    [Fact]
    public void ConnectsMovesAndDisconnects()
    {
        aaf.Connected = true;
        Assert.True(aaf.Link);
        Assert.Equal(21.5, aaf.Temperature);
        aaf.Move(1000);
        // Waits at most 100 × 50 ms, about 5 s, so the next move starts from 1000.
        for (int i = 0; i < 100 && aaf.IsMoving; i++) Thread.Sleep(50);
        aaf.Move(7000);
        Thread.Sleep(1000);
        // From 1000 toward 7000, one second later the position should be near 1000 + 2000 = 3000.
        Assert.InRange(aaf.Position, 2500, 3500);        // 2000 steps a second
        for (int i = 0; i < 100 && aaf.IsMoving; i++) Thread.Sleep(50);
        Assert.Equal(7000, aaf.Position);
        aaf.Link = false;
        Assert.Throws<NotConnectedException>(() => aaf.Temperature);
    }

    [Fact]
    public void RefusesAFocuserInUse()
    {
        aaf.Connected = true;
        var other = new AAF();
        var e = Assert.Throws<DriverException>(() => other.Connected = true);
        Assert.Equal("The device is in use by another program.", e.Message);
        Assert.False(other.Connected);
        aaf.Connected = false;                           // once it is free, the other takes it
        other.Connected = true;
        Assert.Equal(10000, other.MaxStep);
        other.Dispose();
    }

    [Fact]
    public void RegistersAsAFocuser()
    {
        var focusers = new Profile { DeviceType = "Focuser" };
        AAF.RegisterASCOM(typeof(AAF));
        Assert.Equal("ASCOM AlveRel AAF", focusers.GetValue("ASCOM.AlveRel.AAF", ""));
        AAF.UnregisterASCOM(typeof(AAF));
        Assert.False(focusers.IsRegistered("ASCOM.AlveRel.AAF"));
    }
}
