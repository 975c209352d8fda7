/*
 * Runs the Sesto Senso focuser drivers end to end against the device program reached through
 * socat. Each test stores settings in its own ASCOM_PROFILE folder, then calls Start to launch the
 * device with an initial state. It then drives Focuser or SecondaryFocuser as a client would and
 * checks both the driver's answers and the commands in heard, which the stderr handler fills from
 * the device's "<- " lines. User answers the setup dialog and message boxes that the driver opens
 * on the test's thread, and collects their texts for the assertions.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.SestoSenso;
using ASCOM.Utilities;
using Xunit;

// The drivers share the one stand-in focuser of a test, so the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The driver as a client creates it, over a pseudo-terminal to the stand-in focuser (bin/Devices.exe sestosenso),
// with its settings in a Profile folder of the test's own; what the focuser was sent is read from its log.
public class FocuserTests : IDisposable
{
    /// <summary>
    /// Path of the pseudo-terminal link that socat creates and that the COMPort setting names.
    /// </summary>
    const string Port = "/dev/ttyACM38";
    /// <summary>
    /// xUnit builds a new instance for each test, so every test gets a fresh, empty Profile folder
    /// under a new Guid.
    /// </summary>
    readonly string profile = Path.Combine(Path.GetTempPath(), "038_" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// Filled from the device's stderr thread and read by the tests; each entry is one command the
    /// device received, such as "#PS!".
    /// </summary>
    readonly List<string> heard = new List<string>();
    Process device;

    public FocuserTests()
    {
        // Set before any Profile is opened, so both Store and the driver read and write this
        // test's folder and not the machine's.
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        // The primary driver's port; a test that needs another port overwrites it before
        // connecting.
        Store("COMPort", Port);
    }

    void Start(params string[] state)
    {
        // Walks up from the test binaries until the folder holding Robotics.slnx, where
        // bin/Devices.exe is found.
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        // Removes a link left by an earlier run, so the wait below sees only the link of this
        // device.
        File.Delete(Port);
        // The state words are passed on as arguments, e.g. Start("pos=20000", "max=40000") becomes
        // "sestosenso pos=20000 max=40000".
        device = new Process { StartInfo = new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Port + " EXEC:\"mono " +
            Path.Combine(root, "bin/Devices.exe") + " sestosenso " + string.Join(" ", state) + "\"") { UseShellExecute = false, RedirectStandardError = true } };
        // Runs on a reader thread, hence the lock; a line "<- #PS! ..." is split at spaces and its
        // second word, "#PS!", is kept.
        device.ErrorDataReceived += (s, e) => { lock (heard) if (e.Data != null && e.Data.StartsWith("<- ")) heard.Add(e.Data.Split(' ')[1]); };
        device.Start();
        device.BeginErrorReadLine();
        // Waits at most 100 × 50 ms = 5 s for the link; if it never appears, the test fails later
        // when the driver connects.
        for (int i = 0; i < 100 && !File.Exists(Port); i++) Thread.Sleep(50);
    }

    public void Dispose()
    {
        // Killing socat also ends the device behind it; the Profile folder is removed after that.
        if (device != null) { device.Kill(); device.WaitForExit(); }
        Directory.Delete(profile, true);
    }

    /// <summary>
    /// The driver id defaults to the primary focuser, so only the secondary's settings need it
    /// passed.
    /// </summary>
    static void Store(string name, string value, string driver = "ASCOM.SestoSenso.Focuser")
    {
        using (var p = new Profile { DeviceType = "Focuser" }) p.WriteValue(driver, name, value);
    }

    static string Stored(string name)
    {
        using (var p = new Profile { DeviceType = "Focuser" }) return p.GetValue("ASCOM.SestoSenso.Focuser", name);
    }

    static int WaitForStop(Focuser focuser)
    {
        // Gives a move time to begin, so a move that has not started yet is not read as finished.
        Thread.Sleep(300);
        // Polls for at most 100 × 100 ms = 10 s and returns the position whether or not the motor
        // stopped; the caller's assertion catches a move that is still running.
        for (int i = 0; i < 100 && focuser.IsMoving; i++) Thread.Sleep(100);
        return focuser.Position;
    }

    [Fact]
    public void ConnectsMovesHaltsAndDisconnects()
    {
        Start("pos=20000", "max=40000", "temp=14.25");
        var focuser = new Focuser();
        // Before Connected is set, reading the position throws instead of returning a value.
        Assert.Throws<NotConnectedException>(() => focuser.Position);
        focuser.Connected = true;
        Assert.Equal(40000, focuser.MaxStep);           // read from the focuser
        Assert.Equal(20000, focuser.Position);
        Assert.Equal(14.25, focuser.Temperature);

        focuser.Move(30000);
        Assert.Equal(30000, WaitForStop(focuser));
        focuser.Move(9999999);                         // beyond MaxStep: goes to MaxStep
        // One second into the 10000-step move from 30000 to 40000, so the focuser must still be on
        // its way.
        Thread.Sleep(1000);
        Assert.True(focuser.IsMoving);
        Assert.InRange(focuser.Position, 30001, 39999);  // as the focuser reports it on the way
        focuser.Halt();
        // Halt stops at once: IsMoving is already false and the position stays short of 40000.
        Assert.False(focuser.IsMoving);
        Assert.InRange(focuser.Position, 30001, 39999);
        focuser.Move(9999999);
        Assert.Equal(40000, WaitForStop(focuser));

        focuser.Connected = false;
        Assert.False(focuser.Connected);
        Assert.Equal(new[] { "#PS!", "#MA!" }, heard.Skip(heard.Count - 2));   // parameters saved, motor kept locked
        focuser.Dispose();
    }

    [Fact]
    public void TheSecondaryFocuserKeepsItsOwnSettings()
    {
        // The primary focuser's port points nowhere, so the connection can only succeed if the
        // secondary reads the port stored under its own id.
        Store("COMPort", "/dev/ttyACM38-none");
        Store("COMPort", Port, "ASCOM.SestoSenso.SecondaryFocuser");
        Start("pos=777");
        var focuser = new SecondaryFocuser();
        focuser.Connected = true;
        Assert.Equal(777, focuser.Position);
        Assert.Equal("ASCOM Sesto Senso Driver (Secondary)", focuser.Description);
        focuser.Connected = false;
        focuser.Dispose();
    }

    [Fact]
    public void CompensatesTheTemperatureUntilSwitchedOff()
    {
        // At 100 steps per degree with a check every interval, the device's falling temperature
        // (drift=-1) should pull the focuser inward.
        Store("TempCompParameter", "100");
        Store("TempCompCheckInterval", "1");
        Start("pos=20000", "temp=14", "drift=-1");
        var focuser = new Focuser();
        focuser.Connected = true;
        Assert.True(focuser.TempCompAvailable);
        focuser.TempComp = true;
        Assert.True(focuser.TempComp);
        // While compensation is on, a manual move is refused.
        Assert.Throws<ASCOM.InvalidOperationException>(() => focuser.Move(100));
        Thread.Sleep(3500);
        focuser.TempComp = false;
        Assert.False(focuser.TempComp);
        int position = focuser.Position;
        // From 20000 this allows 150 to 500 steps in, that is 1.5 to 5 degrees of cooling at 100
        // steps per degree during the 3.5 s.
        Assert.InRange(position, 19500, 19850);        // about 100 steps in for each degree that it cooled
        Thread.Sleep(1500);
        // Once TempComp is off, the position no longer follows the temperature.
        Assert.Equal(position, focuser.Position);
        focuser.Connected = false;
        focuser.Dispose();
    }

    [Fact]
    public void SetupSendsBacklashAndPositionAndKeepsTheSettings()
    {
        Start("pos=20000");
        var focuser = new Focuser();
        focuser.Connected = true;
        using (var user = new User())
        {
            // Runs once, when the setup form shows; it sets the position through its own button,
            // changes three settings and presses OK.
            user.On<SetupDialogForm>(form =>
            {
                User.Find<NumericUpDown>(form, "numericUpDownPosition").Value = 12345;
                User.Find<Button>(form, "buttonSetPosition").PerformClick();
                User.Find<NumericUpDown>(form, "numericUpDownBacklash").Value = 42;
                User.Find<CheckBox>(form, "chkLock").Checked = false;
                User.Find<NumericUpDown>(form, "numericUpDownHysteresis").Value = 1.5M;
                User.Find<Button>(form, "cmdOK").PerformClick();
            });
            focuser.SetupDialog();
            // The dialog was opened while connected, so the driver shows this message box first,
            // which User closes.
            Assert.Equal(new[] { "Already connected, just press OK" }, user.Messages);
        }
        Assert.Equal(12345, focuser.Position);
        // The backlash of 42 reaches the focuser zero-padded to three digits.
        Assert.Contains("#SB042!", heard);
        Assert.Equal("42", Stored("StepperBacklash"));
        Assert.Equal("False", Stored("StepperLock"));
        Assert.Equal(1.5M, decimal.Parse(Stored("TempCompHysteresis")));
        focuser.Connected = false;
        focuser.Dispose();

        // StepperLock was stored as False above, so this driver sends #MF! on disconnect where the
        // first test's default sent #MA!.
        focuser = new Focuser();                       // the next one frees the motor when it disconnects
        focuser.Connected = true;
        focuser.Connected = false;
        Assert.Equal(new[] { "#PS!", "#MF!" }, heard.Skip(heard.Count - 2));
        focuser.Dispose();
    }

    [Fact]
    public void RefusesAnUnknownFirmwareAndAMissingPort()
    {
        Start("fw=2.x");
        var focuser = new Focuser();
        // An unrecognised firmware reply makes the connect fail, and Connected stays false.
        var e = Assert.Throws<DriverException>(() => focuser.Connected = true);
        Assert.Contains("Unknown FW version: \"2.x\"", e.Message);
        Assert.False(focuser.Connected);
        focuser.Dispose();

        Store("COMPort", "/dev/ttyACM38-none");
        focuser = new Focuser();
        using (var user = new User())
        {
            // A missing port is reported in a message box rather than thrown; the connect is
            // simply not made.
            focuser.Connected = true;
            Assert.Equal(new[] { "Port /dev/ttyACM38-none does not exist. Please configure the driver." }, user.Messages);
        }
        Assert.False(focuser.Connected);
        focuser.Dispose();
    }
}

// Answers the windows that the driver opens on the test's thread: each message box is closed and its text kept;
// a window of type T, once shown, gets what the test does with it.
sealed class User : IDisposable
{
    /// <summary>
    /// Text of every message box closed so far, in the order they were closed.
    /// </summary>
    public readonly List<string> Messages = new List<string>();
    /// <summary>
    /// Kept so that Dispose can remove each handler from Application.Idle.
    /// </summary>
    readonly List<EventHandler> handlers = new List<EventHandler>();
    /// <summary>
    /// An exception in act would be thrown inside the message loop, away from the test, so it is
    /// kept here and thrown again by Dispose.
    /// </summary>
    Exception failure;

    public User()
    {
        Add((s, e) =>
        {
            // Finds the box by the type name and private field that Mono's Windows Forms uses;
            // ToList copies the list first because closing a box changes Application.OpenForms.
            foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm" && f.Visible).ToList())
            {
                Messages.Add((string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box));
                box.Close();
            }
        });
    }

    /// <summary>
    /// The done flag runs act on the first visible form of type T only; the finally closes the form
    /// if act left it open, so the driver's call that showed it returns.
    /// </summary>
    public void On<T>(Action<T> act) where T : Form
    {
        bool done = false;
        Add((s, e) =>
        {
            T form = Application.OpenForms.OfType<T>().FirstOrDefault(f => f.Visible);
            if (done || form == null) return;
            done = true;
            try { act(form); }
            catch (Exception ex) { failure = ex; }
            finally { if (!form.IsDisposed && form.Visible) form.Close(); }
        });
    }

    /// <summary>
    /// Application.Idle is raised on the thread that subscribed, so these handlers run when a modal
    /// dialog or box opened on the test's thread waits for input.
    /// </summary>
    void Add(EventHandler handler)
    {
        handlers.Add(handler);
        Application.Idle += handler;
    }

    public void Dispose()
    {
        foreach (EventHandler handler in handlers) Application.Idle -= handler;
        // Handlers are removed first, so a failure in the window is rethrown with no handler left
        // attached.
        if (failure != null) throw new Exception("in the window: " + failure.Message, failure);
    }

    /// <summary>
    /// Searches nested controls and takes the first match; a missing name throws
    /// IndexOutOfRangeException.
    /// </summary>
    public static T Find<T>(Form form, string name) where T : Control => (T)form.Controls.Find(name, true)[0];
}
