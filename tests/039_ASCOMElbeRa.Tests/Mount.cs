using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM.ElbeRa;
using ASCOM.Utilities;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The stand-in hand controller (bin/Devices.exe elbera <version>) behind a pseudo-terminal, and the settings that
// the driver reads once a process: a Profile and trace folder of this test run, the port, no hand-control window.
static class Mount
{
    internal const string ProgId = "ASCOM.ElbeRa.Telescope";
    static readonly string Root, Work = Path.Combine(Path.GetTempPath(), "ElbeRa.Tests." + Process.GetCurrentProcess().Id);
    static DateTime stopped = DateTime.MinValue;

    static Mount()
    {
        Root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(Root, "Robotics.slnx"))) Root = Path.GetDirectoryName(Root.TrimEnd('/'));
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Work, "profile"));
        Environment.SetEnvironmentVariable("ASCOM_LOGS", Path.Combine(Work, "logs"));
        using (var p = new Profile { DeviceType = "Telescope" })
            p.WriteValue(ProgId, "ShowHc", "False");
    }

    internal static Process Start(string port, string version, string device = "elbera")
    {
        File.Delete(port);
        string exec = device == "elbera" ? "mono " + Path.Combine(Root, "bin/Devices.exe") + " elbera " + version : device;
        var socat = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + port + " EXEC:\"" + exec + "\"") { UseShellExecute = false });
        for (int i = 0; i < 100 && !File.Exists(port); i++) Thread.Sleep(50);
        Thread.Sleep(200);
        // The driver's state is static and it reads the position at most every 500 ms: connected sooner after
        // the last device stopped, it would give the last device's position.
        while (DateTime.Now < stopped.AddMilliseconds(600)) Thread.Sleep(50);
        ASCOM.ElbeRa.Serial.ComPort = port;
        return socat;
    }

    internal static void Stop(Process socat, string port)
    {
        socat.Kill();
        socat.WaitForExit();
        stopped = DateTime.Now;
        File.Delete(port);
        try { Directory.Delete(Work, true); } catch (IOException) { }   // the driver writes it again as it goes
    }

    internal static string Setting(string name)
    {
        using (var p = new Profile { DeviceType = "Telescope" }) return p.GetValue(ProgId, name);
    }

    internal static void WaitFor(Func<bool> condition, int ms = 10000)
    {
        for (int i = 0; i < ms / 50 && !condition(); i++) Thread.Sleep(50);
        Assert.True(condition());
    }

    // The local sidereal time of the stand-in's site (longitude 13.4 E), in hours.
    internal static double Lst(DateTime utc) =>
        ((18.697374558 + 24.06570982441908 * (utc.ToOADate() + 2415018.5 - 2451545.0) + 13.4 / 15) % 24 + 24) % 24;

    internal static Form Window(string text) => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Text == text);
}
