using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using ASCOM.Utilities;
using Xunit;

// The hub's objects share static state and one device each, so the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The real telescope and rotator behind the hub: the stand-in hand controller (elbera) and rotator controller
// (nitecrawler) on pseudo-terminals of this run, and a Profile folder of this run that names the ElbeRa telescope and
// the NiteCrawler rotator as the hub's real drivers (the second core: the rotator alone), with 5 steps a derotation adjustment.
public sealed class Hub : IDisposable
{
    readonly string work = Path.Combine(Path.GetTempPath(), "AltAzDS.Tests." + Process.GetCurrentProcess().Id);
    readonly string mountPort, rotatorPort;
    readonly Process mount, rotator;

    public Hub()
    {
        mountPort = "/tmp/ttyAltAzDS067Mount" + Process.GetCurrentProcess().Id;
        rotatorPort = "/tmp/ttyAltAzDS067Rotator" + Process.GetCurrentProcess().Id;
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(work, "profile"));
        Environment.SetEnvironmentVariable("ASCOM_LOGS", Path.Combine(work, "logs"));
        Write("Telescope", "ASCOM.ElbeRa.Telescope", "ComPort", mountPort);
        Write("Telescope", "ASCOM.ElbeRa.Telescope", "ShowHc", "False");
        Write("Focuser", "ASCOM.NiteCrawler.Focuser", "PortName", rotatorPort);
        Write("Rotator", "ASCOM.AltAzDS.Rotator", "Telescope ProgId", "ASCOM.ElbeRa.Telescope");
        Write("Rotator", "ASCOM.AltAzDS.Rotator", "Rotator ProgId", "ASCOM.NiteCrawler.Rotator");
        Write("Rotator", "ASCOM.AltAzDS2.Rotator", "Rotator ProgId", "ASCOM.NiteCrawler.Rotator");
        Write("Rotator", "ASCOM.AltAzDS.Rotator", "Derot Steps Per Adj", "5");
        mount = Start(mountPort, "elbera");
        rotator = Start(rotatorPort, "nitecrawler 3.0 0");
    }

    static void Write(string type, string id, string name, string value) => new Profile { DeviceType = type }.WriteValue(id, name, value);

    static Process Start(string port, string device)
    {
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        File.Delete(port);
        var socat = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + port + " EXEC:\"mono " +
            Path.Combine(root, "bin/Devices.exe") + " " + device + "\"") { UseShellExecute = false });
        for (int i = 0; i < 100 && !File.Exists(port); i++) Thread.Sleep(50);
        Thread.Sleep(200);
        return socat;
    }

    public static void WaitFor(Func<bool> condition, int ms = 15000)
    {
        for (int i = 0; i < ms / 50 && !condition(); i++) Thread.Sleep(50);
        Assert.True(condition());
    }

    public void Dispose()
    {
        foreach (var (socat, port) in new[] { (mount, mountPort), (rotator, rotatorPort) })
        {
            socat.Kill();
            socat.WaitForExit();
            File.Delete(port);
        }
        try { Directory.Delete(work, true); } catch (IOException) { }
    }
}

[CollectionDefinition("Hub")]
public class HubCollection : ICollectionFixture<Hub> { }
