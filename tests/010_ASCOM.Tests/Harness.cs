using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ASCOM.Beaver;
using ASCOM.Utilities;
using Xunit;

// The driver's link and settings are static: the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The stand-in dome (bin/Devices.exe beaver <board>), on a pseudo-terminal or on UDP at 127.0.0.1, with the
// driver's settings for it in a Profile folder of this test run. What the device logs is kept in Log.
sealed class Controller : IDisposable
{
    readonly Process process;
    readonly StringBuilder log = new StringBuilder();

    public Controller(string link, int udpPort = 0, string board = "beaver3mp")
    {
        // Domes of earlier tests go first: the last one to go drops the link.
        GC.Collect();
        GC.WaitForPendingFinalizers();
        BeaverHelper.Disconnect();
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        string device = Path.Combine(root, "bin/Devices.exe") + " beaver " + board;
        File.Delete(link);
        process = Process.Start(new ProcessStartInfo(udpPort == 0 ? "socat" : "mono", udpPort == 0
            ? "pty,raw,echo=0,link=" + link + " EXEC:\"mono " + device + "\"" : device + " udp " + udpPort)
            { UseShellExecute = false, RedirectStandardError = true });
        process.ErrorDataReceived += (s, e) => { lock (log) log.AppendLine(e.Data); };
        process.BeginErrorReadLine();
        if (udpPort == 0)
            for (int i = 0; i < 100 && !File.Exists(link); i++) Thread.Sleep(50);
        else
            using (var udp = new UdpClient("127.0.0.1", udpPort))
            {
                udp.Client.ReceiveTimeout = 200;
                for (int i = 0; i < 50 && !Answers(udp); i++) Thread.Sleep(100);
            }
        Settings(udpPort == 0 ? 1 : 2, link, udpPort.ToString());
    }

    static bool Answers(UdpClient udp)
    {
        byte[] ping = Encoding.ASCII.GetBytes("!seletek tversion#");
        udp.Send(ping, ping.Length);
        try { IPEndPoint from = null; udp.Receive(ref from); return true; }
        catch (SocketException) { return false; }
    }

    public string Log { get { lock (log) return log.ToString(); } }

    // What the setup dialog stores for the driver. The status window stays off: it is started beside the entry
    // program, which a test run lacks.
    public static void Settings(int connType, string port, string udpPort)
    {
        string folder = Path.Combine(Path.GetTempPath(), "beaver-profile-" + Process.GetCurrentProcess().Id);
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", folder);
        using (var profile = new Profile { DeviceType = "Dome" })
        {
            profile.WriteValue("ASCOM.Beaver.Dome", "Conn type", connType.ToString());
            profile.WriteValue("ASCOM.Beaver.Dome", "COM Port", port);
            profile.WriteValue("ASCOM.Beaver.Dome", "IP address", "127.0.0.1");
            profile.WriteValue("ASCOM.Beaver.Dome", "UDP port", udpPort);
            profile.WriteValue("ASCOM.Beaver.Dome", "Use status window", "false");
        }
    }

    public void Dispose()
    {
        BeaverHelper.Disconnect();
        process.Kill();
        process.WaitForExit();
    }
}

// Does what the user does in the windows that the code opens, from a timer of the window loop: each step
// waits for its window (and for ready) and then acts on it once, in turn; a message box gets the button named Answer,
// and its text is kept.
sealed class User : IDisposable
{
    public readonly List<string> Messages = new List<string>();
    public string Answer = "OK";
    readonly System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 50 };
    readonly List<Func<Action>> steps = new List<Func<Action>>();
    readonly HashSet<Form> answered = new HashSet<Form>();
    readonly Control invoker = new Control();
    int next;
    Exception failure;

    public User()
    {
        invoker.CreateControl();
        timer.Tick += Tick;
        timer.Start();
    }

    public User On<T>(Action<T> act, Func<T, bool> ready = null) where T : Form
    {
        steps.Add(() =>
        {
            T form = Application.OpenForms.OfType<T>().LastOrDefault(f => f.Visible && !answered.Contains(f));
            return form == null || ready != null && !ready(form) ? null : (Action)(() => act(form));
        });
        return this;
    }

    void Tick(object sender, EventArgs e)
    {
        foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm" && f.Visible && answered.Add(f)).ToList())
        {
            Messages.Add((string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box));
            box.Controls.OfType<Button>().First(b => b.Text == Answer).PerformClick();
        }
        Action act = next < steps.Count ? steps[next]() : null;
        if (act == null) return;
        next++;
        // Acted on after this tick: a window that it opens runs its own loop, where the timer goes on.
        invoker.BeginInvoke((Action)(() =>
        {
            try { act(); }
            catch (Exception ex) { failure = ex; }
        }));
    }

    public static T Find<T>(Control form, string name) where T : Control => (T)form.Controls.Find(name, true)[0];

    // Mono's open-file window: the name typed in, then its Open button.
    public static bool IsFileDialog(Form form) => form.GetType().Name == "DialogForm";

    public static void PickFile(Form dialog, string path)
    {
        object owner = dialog.GetType().GetField("owner", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(dialog);
        Func<string, Control> field = name => (Control)typeof(FileDialog).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(owner);
        field("fileNameComboBox").Text = path;
        ((Button)field("openSaveButton")).PerformClick();
    }

    public void Dispose()
    {
        timer.Dispose();
        invoker.Dispose();
        if (failure != null) throw new Exception("in the window: " + failure.Message, failure);
    }
}
