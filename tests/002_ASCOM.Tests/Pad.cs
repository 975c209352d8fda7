using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows.Forms;
using ASCOM.SytedorFD_v2;
using ASCOM.Utilities;
using Xunit;

// The control pad keeps its state in statics, owns its process (closing it, or its error window, ends the
// program) and opens once a process: so each test starts this assembly again with its name (Main) and runs there,
// beside a stand-in drive (bin/Devices.exe sytedor) whose port the Profile names. There each message box is
// answered with the button named by Answer, its text kept in Boxes. The test fails with the child's output unless
// that says "passed", or "ending" where the test ends the program itself (Ends), and no "failed: ".
static class Pad
{
    public static readonly List<string> Boxes = new List<string>();
    public static volatile string Answer = "OK";

    [STAThread]
    static int Main(string[] args)
    {
        new Thread(() =>
        {
            var answered = new HashSet<Form>();
            while (true)
            {
                Thread.Sleep(100);
                foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm" && f.Visible && answered.Add(f)).ToList())
                {
                    lock (Boxes) Boxes.Add((string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box));
                    Button button = box.Controls.OfType<Button>().FirstOrDefault(b => b.Text == Answer) ?? box.Controls.OfType<Button>().First();
                    box.BeginInvoke((Action)button.PerformClick);
                }
            }
        }) { IsBackground = true }.Start();
        using (var profile = new Profile { DeviceType = "Focuser" })
            profile.WriteValue("ASCOM.SytedorFocuser_v1.Focuser", "COM Port", Environment.GetEnvironmentVariable("SYTEDOR002_PORT"));
        try { typeof(PadTests).GetMethod(args[0]).Invoke(new PadTests(), null); Console.WriteLine("passed"); }
        catch (TargetInvocationException e) { Console.WriteLine("failed: " + e.InnerException); }
        Environment.Exit(0);
        return 0;
    }

    // Runs test in a process of its own beside the stand-in drive started with these words (none: no drive at the
    // port), then hands what the drive logged (each command it took, and its reply) to device.
    public static void Run(string drive, Action test, Action<string> device = null, [CallerMemberName] string name = null)
    {
        if (Environment.GetEnvironmentVariable("SYTEDOR002_PORT") != null) { test(); return; }
        // Held open here: the X server resets when its last client leaves, and a child starting then finds no display.
        GC.KeepAlive(Screen.PrimaryScreen);
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        string port = "/tmp/ttySytedor002-" + Process.GetCurrentProcess().Id + name, home = Path.Combine(Path.GetTempPath(), "Sytedor002-" + Guid.NewGuid());
        File.Delete(port);
        Process socat = drive == null ? null : Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + port +
            " EXEC:\"mono " + Path.Combine(root, "bin/Devices.exe") + " sytedor " + drive + "\"") { UseShellExecute = false, RedirectStandardError = true });
        var log = socat?.StandardError.ReadToEndAsync();
        for (int i = 0; socat != null && i < 100 && !File.Exists(port); i++) Thread.Sleep(50);
        var start = new ProcessStartInfo("mono", "\"" + new Uri(typeof(Pad).Assembly.CodeBase).LocalPath + "\" " + name) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
        start.EnvironmentVariables["SYTEDOR002_PORT"] = port;
        start.EnvironmentVariables["ASCOM_PROFILE"] = start.EnvironmentVariables["XDG_DATA_HOME"] = home;
        string output, errors;
        using (Process child = Process.Start(start))
        {
            var read = child.StandardOutput.ReadToEndAsync();
            var error = child.StandardError.ReadToEndAsync();
            if (!child.WaitForExit(60000)) child.Kill();
            output = read.Result.Trim();
            errors = error.Result;
        }
        socat?.Kill();
        log?.Wait(5000);
        File.Delete(port);
        if (Directory.Exists(home)) Directory.Delete(home, true);
        string[] lines = output.Split('\n');
        Assert.True(!output.Contains("failed: ") && (lines.Contains("passed") || lines.Contains("ending")), output + "\n" + errors);
        device?.Invoke(log.Result);
    }

    // Does what ends the program, which must end within 5 s.
    public static void Ends(Action act)
    {
        Console.WriteLine("ending");
        act();
        Thread.Sleep(5000);
        throw new Exception("the program did not end");
    }

    public static CtrlPad Window => Application.OpenForms.OfType<CtrlPad>().Single();

    // A control or menu item of the pad, by its field name.
    public static T Get<T>(string name) => (T)typeof(CtrlPad).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(Window);

    // Raises an event of a control or menu item of the pad (On<event>) on its thread, as its user does; returns once
    // the handler has run, with the message boxes it opens answered.
    public static void Raise(string name, string handler, EventArgs e = null)
    {
        object target = Get<object>(name);
        MethodInfo on = target.GetType().GetMethod("On" + handler, BindingFlags.NonPublic | BindingFlags.Instance);
        Window.Invoke((Action)(() => on.Invoke(target, new object[] { e ?? EventArgs.Empty })));
    }

    public static void Set(Action<CtrlPad> change) => Window.Invoke((Action)(() => change(Window)));

    public static string Text(string name) => (string)Window.Invoke((Func<string>)(() => Get<Control>(name).Text));

    public static void WaitFor(Func<bool> done, string what)
    {
        for (int i = 0; i < 100 && !done(); i++) Thread.Sleep(100);
        Assert.True(done(), what);
    }

    public static string LastBox
    {
        get { lock (Boxes) return Boxes.LastOrDefault(); }
    }
}
