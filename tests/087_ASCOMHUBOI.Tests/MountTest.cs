using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM.HUBOI;
using ASCOM.Utilities;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The served Telescope as a client creates it, with the server's window (frmMain) that its first use starts in the
// test's process, over a pseudo-terminal to the stand-in mount (bin/Devices.exe huboi), which starts at home (the
// pole, RA axis counterweight down, so 6 h west of the meridian) on a site at N 37.5, E 127, not tracking, its
// speeds 0.5, 12, 240 and 1200 times sidereal, going to a target at 60 degrees a second. A Profile of its own for
// the run.
public abstract class MountTest : IDisposable
{
    internal static readonly string Work = Path.Combine(Path.GetTempPath(), "HUBOI.Tests." + Process.GetCurrentProcess().Id);
    protected static readonly string Port = Path.Combine(Work, "tty");
    internal static readonly string Bin;
    readonly Process device;
    readonly List<Telescope> telescopes = new List<Telescope>();

    static MountTest()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Work, "profile"));
        Environment.SetEnvironmentVariable("ASCOM_LOGS", Path.Combine(Work, "logs"));
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        Bin = Path.Combine(root, "bin");
    }

    protected MountTest()
    {
        Directory.CreateDirectory(Work);
        File.Delete(Port);
        device = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Port + " EXEC:\"mono " + Path.Combine(Bin, "Devices.exe") + " huboi 37.5 127 60\"") { UseShellExecute = false });
        for (int i = 0; i < 100 && !File.Exists(Port); i++) Thread.Sleep(50);
        SetPort(Port);
    }

    public void Dispose()
    {
        try { foreach (Telescope t in telescopes) t.Connected = false; }
        finally
        {
            device.Kill();
            device.WaitForExit();
        }
    }

    protected static void SetPort(string port)
    {
        using (var p = new Profile { DeviceType = "Telescope" }) p.WriteValue(Telescope.driverID, Telescope.comPortProfileName, port);
    }

    protected Telescope NewTelescope(bool connect = true)
    {
        var t = new Telescope();
        telescopes.Add(t);
        t.Connected = connect;
        return t;
    }

    /// <summary>Waits for the window's next read of the mount.</summary>
    protected static void Polled() => Thread.Sleep(1200);

    protected static void WaitUntil(Func<bool> condition, int seconds = 10)
    {
        for (int i = 0; i < seconds * 10 && !condition(); i++) Thread.Sleep(100);
        Assert.True(condition());
    }

    /// <summary>A right ascension the given hours east (negative) or west of the meridian now.</summary>
    protected static double HoursWest(Telescope t, double hours) => (t.SiderealTime - hours + 48) % 24;

    /// <summary>Runs the call, and the action on the window of the type named that it shows (on its own thread).</summary>
    protected static void WithWindow(string type, Action<Form> user, Action call)
    {
        EventHandler work = null;
        work = (s, e) =>
        {
            Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == type && f.IsHandleCreated);
            if (form == null || form.InvokeRequired) return;   // Idle comes on the server window's thread too
            Application.Idle -= work;
            user(form);
        };
        Application.Idle += work;
        call();
        Application.Idle -= work;
    }
}
