using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM.Utilities;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// An in-process Telescope of the ":GSP#" command set as a client creates it (after its settings are in the
// Profile, a Profile of its own for the run), over a pseudo-terminal to the stand-in mount (bin/Devices.exe
// gspmount), which starts parked at RA 2 h, Dec +45 on a site at N 52.2, E 18.7.
public abstract class SerialMount : IDisposable
{
    readonly Process device;
    readonly string driverId;
    protected readonly string Port;

    static SerialMount()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Path.GetTempPath(), "GspMount.Tests." + Process.GetCurrentProcess().Id));
    }

    protected SerialMount(string driverId, string port, string deviceArgs)
    {
        this.driverId = driverId;
        Port = port;
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        File.Delete(Port);
        device = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Port + " EXEC:\"mono " + Path.Combine(root, "bin/Devices.exe") + " gspmount " + deviceArgs + "\"") { UseShellExecute = false });
        for (int i = 0; i < 100 && !File.Exists(Port); i++) Thread.Sleep(50);
        Store("COM Port", Port);
        foreach (string flag in new[] { "Auto set time after connect", "Auto unpark after connect", "Auto sync to encoders after connect",
            "Auto start tracking after connect", "Supress set time", "Supress geographic position", "Supress unpark", "Supress park", "Supress define park" })
            Store(flag, "false");
    }

    public virtual void Dispose()
    {
        device.Kill();
        device.WaitForExit();
    }

    protected void Store(string name, string value) => new Profile { DeviceType = "Telescope" }.WriteValue(driverId, name, value);

    protected string Stored(string name) => new Profile { DeviceType = "Telescope" }.GetValue(driverId, name);

    protected static void WaitUntil(Func<bool> condition)
    {
        for (int i = 0; i < 100 && !condition(); i++) Thread.Sleep(100);
        Assert.True(condition());
    }

    /// <summary>Runs the driver's SetupDialog; once the form shows, sets its port box and one check box, then presses the button.</summary>
    protected static void Setup(Action setupDialog, string port, string check, string button)
    {
        EventHandler fill = null;
        fill = (s, e) =>
        {
            Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && f.GetType().Name == "SetupDialogForm");
            if (form == null) return;
            Application.Idle -= fill;
            form.Controls.Find("tfComPort", true)[0].Text = port;
            ((CheckBox)form.Controls.Find(check, true)[0]).Checked = true;
            ((Button)form.Controls.Find(button, true)[0]).PerformClick();
        };
        Application.Idle += fill;
        setupDialog();
    }
}
