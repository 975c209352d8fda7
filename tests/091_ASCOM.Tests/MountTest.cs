using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using ASCOM.DalsaBex.Telescope;
using Xunit;

// The driver's hardware class is shared (one mount, one port), so the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The stand-in mount (bin/Devices.exe dalsabex), fresh for each test, on a pseudo-terminal that the shared hardware
// class's port names; a Profile of its own for the run.
public abstract class MountTest : IDisposable
{
    protected static readonly string Port = "/tmp/ttyDalsaBex." + Process.GetCurrentProcess().Id;
    protected const double Sidereal = 15.0410671787 / 3600;
    readonly Process socat;

    static MountTest()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Path.GetTempPath(), "DalsaBex.Tests." + Process.GetCurrentProcess().Id));
    }

    protected MountTest()
    {
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        File.Delete(Port);
        socat = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Port + " EXEC:\"mono " + Path.Combine(root, "bin/Devices.exe") + " dalsabex\"")
            { UseShellExecute = false, RedirectStandardError = true });
        for (int i = 0; i < 100 && !File.Exists(Port); i++) Thread.Sleep(50);
        TelescopeHardware.comPort = Port;
        TelescopeHardware.SiteLongitude = TelescopeHardware.SiteLatitude = 0;
    }

    public void Dispose()
    {
        try { TelescopeHardware.Connected = false; }
        finally
        {
            socat.Kill();
            socat.WaitForExit();
            File.Delete(Port);
        }
    }

    protected static void WaitUntil(Func<bool> condition)
    {
        for (int i = 0; i < 100 && !condition(); i++) Thread.Sleep(100);
        Assert.True(condition());
    }
}
