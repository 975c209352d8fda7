using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using ASCOM.Dorrovan;
using ASCOM.Utilities;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The stand-in mount (bin/Devices.exe dorrovan [version] [model] [nofocuser]) behind a pseudo-terminal of this test
// run, and the settings that the driver reads once a process (read at once here): a Profile and trace folder of this
// run, the port, every port listed without a scan, no hand-control window, and what a test project adds.
static partial class Mount
{
    internal const string TelescopeId = "ASCOM.Dorrovan.Telescope", FocuserId = "ASCOM.Dorrovan.Focuser";
    internal static readonly string Root, Work = Path.Combine(Path.GetTempPath(), "Dorrovan.Tests." + Process.GetCurrentProcess().Id);
    internal static readonly string Port = Path.Combine(Work, "tty");

    static Mount()
    {
        Root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(Root, "Robotics.slnx"))) Root = Path.GetDirectoryName(Root.TrimEnd('/'));
        Directory.CreateDirectory(Work);
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Work, "profile"));
        Environment.SetEnvironmentVariable("ASCOM_LOGS", Path.Combine(Work, "logs"));
        AppDomain.CurrentDomain.ProcessExit += (s, e) => { try { Directory.Delete(Work, true); } catch (IOException) { } };
        Setting("CommPort", Port);
        Setting("ShowHc", "False");
        Setting("ShowAllPorts", "True");
        Settings();
        DorrovanMount.Init();
    }

    static partial void Settings();

    internal static void Setting(string name, string value)
    {
        using (var p = new Profile { DeviceType = "Telescope" }) p.WriteValue(TelescopeId, name, value);
    }

    /// <summary>A driver class made as the client makes it: the class whose ProgId attribute is the id.</summary>
    internal static T Create<T>(string progId) =>
        (T)Activator.CreateInstance(typeof(DorrovanMount).Assembly.GetTypes().Single(t => t.GetCustomAttributes(typeof(System.Runtime.InteropServices.ProgIdAttribute), false)
            .Cast<System.Runtime.InteropServices.ProgIdAttribute>().Any(a => a.Value == progId)));

    internal static Process Start(string args = "", string exec = null)
    {
        File.Delete(Port);
        exec = exec ?? ("mono " + Path.Combine(Root, "bin/Devices.exe") + " dorrovan " + args).Trim();
        var socat = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Port + " EXEC:\"" + exec + "\"") { UseShellExecute = false });
        for (int i = 0; i < 100 && !File.Exists(Port); i++) Thread.Sleep(50);
        Thread.Sleep(300);
        return socat;
    }

    internal static void Stop(Process socat)
    {
        socat.Kill();
        socat.WaitForExit();
        File.Delete(Port);
    }

    internal static void WaitFor(Func<bool> condition, int ms = 15000)
    {
        for (int i = 0; i < ms / 100 && !condition(); i++) Thread.Sleep(100);
        Assert.True(condition());
    }
}
