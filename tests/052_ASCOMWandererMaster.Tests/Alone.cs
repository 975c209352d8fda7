using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Xunit;

// For drivers and dialogs that write their probe to every serial port on the machine: each test runs where the
// stand-in's port is the only one (the script stubs/Devices/<Device>.sh that each test assembly names): the test
// assembly starts itself there with the test's name (Main), runs the test in that process, and the test fails with
// its output if it failed there. There a message box is closed at once, its text kept in Boxes.
static partial class Alone
{
    public static readonly List<string> Boxes = new List<string>();
    static bool inside;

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
        inside = true;
        new Thread(() =>
        {
            while (true)
            {
                Thread.Sleep(100);
                foreach (Form box in Forms().Where(f => f.GetType().Name == "MessageBoxForm"))
                {
                    string text = (string)box.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic)?.GetValue(box);
                    lock (Boxes) Boxes.Add(text ?? box.Text);
                    box.Invoke((Action)box.Close);
                }
            }
        }) { IsBackground = true }.Start();
        Type tests = typeof(Alone).Assembly.GetTypes().First(t => !t.IsAbstract && t.GetMethod(args[0]) != null);
        int code = 0;
        try { tests.GetMethod(args[0]).Invoke(Activator.CreateInstance(tests), null); }
        catch (TargetInvocationException e) { Console.WriteLine(e.InnerException); code = 1; }
        // Ends without the runtime's shutdown, which aborts the pool threads: one still running the loop of a window
        // that the driver shows modally there and closed from another thread can crash in Mono's X11 code then.
        Console.Out.Flush();
        _exit(code);
        return code;
    }

    [DllImport("libc")]
    static extern void _exit(int status);

    // Runs test beside the stand-in started with these arguments, then hands what the stand-in logged (the commands
    // it took and its replies) to device.
    public static void Run(string arguments, Action test, Action<string> device = null, [CallerMemberName] string name = null)
    {
        if (inside) { test(); return; }
        string profile = Path.Combine(Path.GetTempPath(), Device + "-" + Guid.NewGuid());
        var start = new ProcessStartInfo("sh", "stubs/Devices/" + Device + ".sh \"" + arguments + "\" mono " + new Uri(typeof(Alone).Assembly.CodeBase).LocalPath + " " + name)
            { WorkingDirectory = Root, UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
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

    // The open windows: a copy that met a window opening or closing on another thread is taken again.
    static List<Form> Forms()
    {
        while (true)
            try { return Application.OpenForms.Cast<Form>().ToList(); }
            catch (InvalidOperationException) { }
    }

    // The window of this name, once it is shown (null if none is within the seconds given).
    public static Form Shown(string name, int seconds = 5)
    {
        for (int i = 0; i < seconds * 10; i++, Thread.Sleep(100))
        {
            Form form = Forms().FirstOrDefault(f => f.Name == name);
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

    // Clicks the button with this text on the driver's control panel (Form1), as its user does.
    public static void Click(string text)
    {
        Form panel = Shown("Form1");
        panel.Invoke((Action)(() => panel.Controls.OfType<Button>().First(b => b.Text == text).PerformClick()));
    }

    // Waits up to 10 s for the device to stop moving.
    public static void Settle(Func<bool> moving)
    {
        for (int i = 0; i < 100 && moving(); i++) Thread.Sleep(100);
    }
}
