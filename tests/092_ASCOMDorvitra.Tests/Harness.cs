using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM.Utilities;
using Xunit;

// The focuser and the rotator share one Profile variable, so their classes run one after the other.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The stand-in motor controller (bin/Devices.exe dorvitra) behind a pseudo-terminal, and a fresh Profile folder.
sealed class Motor : IDisposable
{
    public readonly string Port = "/tmp/ttyDorvitra092Test" + Process.GetCurrentProcess().Id;
    readonly string profile = Path.Combine(Path.GetTempPath(), "dorvitra-" + Guid.NewGuid());
    Process socat;

    public Motor() { Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile); }

    public void Start(string settings)
    {
        Stop();
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        File.Delete(Port);
        socat = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Port + " EXEC:\"mono " + Path.Combine(root, "bin/Devices.exe") + (" dorvitra " + settings).TrimEnd() + "\"") { UseShellExecute = false });
        for (int i = 0; i < 100 && !File.Exists(Port); i++) Thread.Sleep(50);
    }

    void Stop()
    {
        if (socat == null) return;
        socat.Kill();
        socat.WaitForExit();
    }

    public static void Select(string deviceType, string id, string key) => new Profile { DeviceType = deviceType }.WriteValue(id, "SelectedKey", key);

    public static string Read(string deviceType, string id, string name) => new Profile { DeviceType = deviceType }.GetValue(id, name);

    public static void Wait(Func<bool> moving) { for (int i = 0; i < 100 && moving(); i++) Thread.Sleep(100); }

    // The dialog is modal: a timer of this thread fires inside its loop and works it as a user would.
    public static void OnDialog(Action<Form> act)
    {
        var timer = new System.Windows.Forms.Timer { Interval = 100 };
        timer.Tick += (s, e) =>
        {
            Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            timer.Stop();
            act(form);
        };
        timer.Start();
    }

    public static T Find<T>(Form form, string name) where T : Control => (T)form.Controls.Find(name, true)[0];

    public void Dispose()
    {
        Stop();
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }
}
