using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using ASCOM.Utilities;

// The stand-in controller (bin/Devices.exe nitecrawler) behind a pseudo-terminal, and a fresh Profile folder whose
// settings point the drivers at it. The drivers made in a test are disposed with it, so the shared hardware goes too.
sealed class NiteCrawlerDevice : IDisposable
{
    public const string Id = "ASCOM.NiteCrawler.Focuser";
    public readonly string Port;
    /// <summary>
    /// Typed as object so that focusers and rotators can share one list.
    /// </summary>
    public readonly List<object> Drivers = new List<object>();
    readonly string profile = Path.Combine(Path.GetTempPath(), "nitecrawler-" + Guid.NewGuid());
    Process socat;

    /// <summary>
    /// The Profile path is set before Write, so the settings land in the new folder.
    /// </summary>
    public NiteCrawlerDevice(string port, string size = "3.0", string drift = "0")
    {
        Port = port;
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        Write("PortName", port);
        Write("Trace", "False");
        Start(size, drift);
    }

    public void Start(string size, string drift = "0")
    {
        Stop();
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        // The old link is removed so the wait below succeeds only once socat has created a new
        // one.
        File.Delete(Port);
        socat = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Port + " EXEC:\"mono " + Path.Combine(root, "bin/Devices.exe") + " nitecrawler " + size + " " + drift + "\"") { UseShellExecute = false });
        // This waits at most about 5 s for the link to appear.
        for (int i = 0; i < 100 && !File.Exists(Port); i++) Thread.Sleep(50);
    }

    void Stop()
    {
        if (socat == null) return;
        socat.Kill();
        // Waiting for exit makes sure the old process is gone before Start launches a new one.
        socat.WaitForExit();
    }

    public T Add<T>(T driver) { Drivers.Add(driver); return driver; }

    public static void Write(string name, string value) => new Profile { DeviceType = "Focuser" }.WriteValue(Id, name, value);

    public static string Read(string name) => new Profile { DeviceType = "Focuser" }.GetValue(Id, name);

    /// <summary>
    /// Returns as soon as moving is false, or after about 10 s.
    /// </summary>
    public static void Wait(Func<bool> moving) { for (int i = 0; i < 100 && moving(); i++) Thread.Sleep(100); }

    public void Dispose()
    {
        // The method is looked up by name through reflection, so any driver type with a public
        // parameterless Dispose works.
        Drivers.ForEach(d => d.GetType().GetMethod("Dispose").Invoke(d, null));   // a driver's Dispose, not IDisposable's
        Stop();
        // This runs after Stop, once nothing should be using the folder.
        Directory.Delete(profile, true);
    }
}
