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

// The setup dialog writes its probe to every serial port on the machine, so each of its tests runs where the stand-in
// focuser's port is the only one (stubs/Devices/MelleLix.sh): the test assembly starts itself there with the test's
// name (Main), runs the test in that process, and the test fails with its output if it failed there. There a message
// box is closed at once, its text kept in Boxes.
static class Alone
{
    public static readonly List<string> Boxes = new List<string>();

    public static string Root
    {
        get
        {
            string root = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
            return root;
        }
    }

    static int Main(string[] args)
    {
        new Thread(() =>
        {
            while (true)
            {
                Thread.Sleep(100);
                foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
                {
                    lock (Boxes) Boxes.Add((string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box));
                    box.Invoke((Action)box.Close);
                }
            }
        }) { IsBackground = true }.Start();
        try { typeof(SetupDialogTests).GetMethod(args[0]).Invoke(new SetupDialogTests(), null); return 0; }
        catch (TargetInvocationException e) { Console.WriteLine(e.InnerException); return 1; }
    }

    // Runs test beside the stand-in focuser (-2.15 °C), then hands what the stand-in logged (the frames it took and
    // its replies) to device.
    public static void Run(Action test, Action<string> device, [CallerMemberName] string name = null)
    {
        if (Environment.GetEnvironmentVariable("MELLELIX") != null) { test(); return; }
        string profile = Path.Combine(Path.GetTempPath(), "MelleLix-" + Guid.NewGuid());
        var start = new ProcessStartInfo("sh", "stubs/Devices/MelleLix.sh -2.15 mono " + new Uri(typeof(Alone).Assembly.CodeBase).LocalPath + " " + name)
            { WorkingDirectory = Root, UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
        start.EnvironmentVariables["ASCOM_PROFILE"] = start.EnvironmentVariables["ASCOM_LOGS"] = profile;
        using (Process child = Process.Start(start))
        {
            var log = child.StandardError.ReadToEndAsync();
            string output = child.StandardOutput.ReadToEnd() + log.Result;
            child.WaitForExit();
            if (Directory.Exists(profile)) Directory.Delete(profile, true);
            Assert.True(child.ExitCode == 0, output);
            device(log.Result);
        }
    }

    // The window of this name, once it is shown (null if none is within 15 s).
    public static Form Shown(string name)
    {
        for (int i = 0; i < 150; i++, Thread.Sleep(100))
        {
            Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Name == name);
            if (form != null) return form;
        }
        return null;
    }

    // The text of the next message box.
    public static string Box()
    {
        for (int i = 0; i < 50; i++, Thread.Sleep(100))
            lock (Boxes) if (Boxes.Count > 0) { string text = Boxes[0]; Boxes.RemoveAt(0); return text; }
        return null;
    }
}
