using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ASCOM.SelteDex;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The served Telescope as a client creates it, over a pseudo-terminal to the stand-in mount (bin/Devices.exe
// gspmount), which starts parked at RA 2 h, Dec +45 on a site at N 52.2, E 18.7. The settings are the shared
// in-memory ones that the setup dialog edits, set again before each test; a Profile of its own for the run.
public abstract class MountTest : IDisposable
{
    protected static readonly string Port = "/tmp/ttySelteDex" + typeof(MountTest).Assembly.GetName().Name;
    protected static readonly GlobalSettings Settings = SharedResources.globalSettings;
    readonly Process device;
    readonly List<Telescope> telescopes = new List<Telescope>();

    static MountTest()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Path.GetTempPath(), "SelteDex.Tests." + Process.GetCurrentProcess().Id));
        Settings.readProfileIfNecessary();
    }

    protected MountTest()
    {
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        File.Delete(Port);
        device = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Port + " EXEC:\"mono " + Path.Combine(root, "bin/Devices.exe") + " gspmount\"") { UseShellExecute = false });
        for (int i = 0; i < 100 && !File.Exists(Port); i++) Thread.Sleep(50);
        Settings.comPortName = Port;
        Settings.optBaud115200 = Settings.traceState = false;
        Settings.autoSetTimeAfterConnect = Settings.autoUnparkAfterConnect = Settings.autoSynchToEncoders = Settings.autoStartTrack = false;
        Settings.supressSetTime = Settings.supressSetGeoPosition = Settings.supressUnpark = Settings.supressPark = Settings.supressDefinePark = false;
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

    /// <summary>A new driver instance; its id is the tick count, so instances are made a few ms apart.</summary>
    protected Telescope NewTelescope()
    {
        Thread.Sleep(20);
        var t = new Telescope();
        telescopes.Add(t);
        return t;
    }

    /// <summary>The Dec as the mount has it now (the driver keeps it until RightAscension is read again).</summary>
    protected static double Dec(Telescope t)
    {
        double ra = t.RightAscension;
        return t.Declination;
    }

    protected static void WaitUntil(Func<bool> condition)
    {
        for (int i = 0; i < 100 && !condition(); i++) Thread.Sleep(100);
        Assert.True(condition());
    }

    /// <summary>Runs the call, closes the message box that it shows and gives back its text.</summary>
    protected static string MessageBoxOf(Action call)
    {
        string text = null;
        EventHandler close = null;
        close = (s, e) =>
        {
            Form box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == "MessageBoxForm");
            if (box == null || !box.IsHandleCreated) return;
            Application.Idle -= close;
            text = (string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box);
            box.BeginInvoke(new Action(box.Close));
        };
        Application.Idle += close;
        call();
        Application.Idle -= close;
        return text;
    }
}
