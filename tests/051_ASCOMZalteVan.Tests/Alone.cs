using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows.Forms;
using Xunit;

// The driver's auto connect writes its probe to every serial port on the machine, so each test runs where the
// stand-in cover's port is the only one (stubs/Devices/ZalteVan.sh): the test assembly starts itself there with the
// test's name (Main), runs the test in that process, and the test fails with its output if it failed there. There a
// message box of the driver is closed at once, its message kept in Boxes.
static class Alone
{
    public static readonly List<string> Boxes = new List<string>();

    static int Main(string[] args)
    {
        new Thread(() =>
        {
            while (true)
            {
                Thread.Sleep(100);
                foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
                {
                    string text = (string)box.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic)?.GetValue(box);
                    lock (Boxes) Boxes.Add(text ?? box.Text);
                    box.Invoke((Action)box.Close);
                }
            }
        }) { IsBackground = true }.Start();
        try { typeof(CoverCalibratorTests).GetMethod(args[0]).Invoke(new CoverCalibratorTests(), null); return 0; }
        catch (TargetInvocationException e) { Console.WriteLine(e.InnerException); return 1; }
    }

    // Runs test beside the stand-in cover started with these arguments, then hands what the stand-in logged (the
    // commands it took and its replies) to device.
    public static void Run(string cover, Action test, Action<string> device = null, [CallerMemberName] string name = null)
    {
        if (Environment.GetEnvironmentVariable("ZALTEVAN_DEV") != null) { test(); return; }
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        string profile = Path.Combine(Path.GetTempPath(), "ZalteVan-" + Guid.NewGuid());
        var start = new ProcessStartInfo("sh", "stubs/Devices/ZalteVan.sh \"" + cover + "\" mono " + new Uri(typeof(Alone).Assembly.CodeBase).LocalPath + " " + name)
            { WorkingDirectory = root, UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
        start.EnvironmentVariables["ASCOM_PROFILE"] = start.EnvironmentVariables["ASCOM_LOGS"] = profile;
        using (Process child = Process.Start(start))
        {
            var log = child.StandardError.ReadToEndAsync();
            string output = child.StandardOutput.ReadToEnd() + log.Result;
            child.WaitForExit();
            if (Directory.Exists(profile)) Directory.Delete(profile, true);
            Assert.True(child.ExitCode == 0, output);
            device?.Invoke(log.Result);
        }
    }

    // The driver's window of this name, once it is shown (null if none is within 5 s).
    public static Form Shown(string name)
    {
        for (int i = 0; i < 50; i++, Thread.Sleep(100))
        {
            Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Name == name);
            if (form != null) return form;
        }
        return null;
    }

    // Waits up to 10 s for the cover to stop moving.
    public static void Settle(Func<bool> moving)
    {
        for (int i = 0; i < 100 && moving(); i++) Thread.Sleep(100);
    }
}
