/*
 * Runs the qfoc focuser driver end to end. Each test gets a fresh instance whose constructor
 * points the Profile and logs at its own temporary folder and stores the pseudo-terminal path as
 * the port. Start then has socat bridge that path to the Devices.exe focuser, or to a line that
 * never answers. Log lines starting "<- " are collected into heard, so tests check both the
 * driver's properties and the exact commands it sent. Dispose disconnects, kills socat and deletes
 * the folder. Alone reruns a single test as a child process in a separate port setup, and Main
 * runs that test by name.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.qfoc;
using ASCOM.Utilities;
using Xunit;
using static Modal;

// The driver keeps its temperature timer in a static field, so the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The driver as a client creates it, over a pseudo-terminal to the stand-in focuser (bin/Devices.exe qfoc 21.46 -3.27),
// with its settings in a Profile folder of the test's own; what the focuser was sent is read from its log. The
// setup dialog's port search runs where the stand-in's ports are the only ones (Alone).
public class FocuserTests : IDisposable
{
    /// <summary>
    /// Resolved once per process, before any test runs, by walking up to the folder holding the
    /// solution file.
    /// </summary>
    static readonly string Root = FindRoot();
    /// <summary>
    /// The process id keeps the link path different for a child run started by Alone.
    /// </summary>
    readonly string port = "/tmp/ttyQfocTest" + Process.GetCurrentProcess().Id;
    /// <summary>
    /// A new GUID folder per test instance keeps settings from leaking between tests, and Dispose
    /// removes it.
    /// </summary>
    readonly string profile = Path.Combine(Path.GetTempPath(), "034_" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// Filled from socat's standard-error reader thread and read by the tests, so both sides lock
    /// it.
    /// </summary>
    readonly List<string> heard = new List<string>();
    Process device;
    Focuser focuser;

    public FocuserTests()
    {
        // This must be set before any Profile is opened, so that Store below already writes into
        // the test's folder.
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        Environment.SetEnvironmentVariable("ASCOM_LOGS", profile);
        Store("COM Port", port);
    }

    public void Dispose()
    {
        // The driver is disconnected only while still connected, and before socat is killed, so it
        // closes its own port first.
        if (focuser != null && focuser.Connected) focuser.Connected = false;
        focuser?.Dispose();
        // WaitForExit makes sure socat has ended before the folder is deleted.
        if (device != null) { device.Kill(); device.WaitForExit(); }
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }

    static string FindRoot()
    {
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        return root;
    }

    // socat links the port to address: the stand-in focuser, or a line on which nothing answers.
    void Start(string address = null)
    {
        // Removes a leftover link so that the wait below ends only once this socat has created its
        // own.
        File.Delete(port);
        address = address ?? "EXEC:\"mono " + Path.Combine(Root, "bin/Devices.exe") + " qfoc 21.46 -3.27\"";
        // Opens a raw pty with echo off, linked at port; the focuser's log reaches this process
        // through socat's redirected standard error.
        device = new Process { StartInfo = new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + port + " " + address) { UseShellExecute = false, RedirectStandardError = true } };
        // Only received commands are kept: for "<- {"cmd_id":5,"cmd_name":"pos"}", the second
        // space-separated field, the JSON, is stored.
        device.ErrorDataReceived += (s, e) => { lock (heard) if (e.Data != null && e.Data.StartsWith("<- ")) heard.Add(e.Data.Split(' ')[1]); };
        device.Start();
        device.BeginErrorReadLine();
        // Waits at most 100 × 50 ms = 5 s for the link; if it never appears, the connect in the
        // test fails instead.
        for (int i = 0; i < 100 && !File.Exists(port); i++) Thread.Sleep(50);
    }

    static void Store(string name, string value)
    {
        // The same device type and key the driver reads, so a value written here is seen by the
        // next new Focuser.
        using (var p = new Profile { DeviceType = "Focuser" }) p.WriteValue("ASCOM.qfoc.Focuser", name, value);
    }

    static string Stored(string name)
    {
        // Reads back what the driver itself wrote, such as init_position being cleared.
        using (var p = new Profile { DeviceType = "Focuser" }) return p.GetValue("ASCOM.qfoc.Focuser", name);
    }

    // Waits (the messages of a shown window going) until done, 8 s at most.
    static bool Until(Func<bool> done)
    {
        // 160 × 50 ms gives the 8 s; DoEvents keeps a shown dialog's controls updating on this
        // thread, and done is checked once more after the last sleep.
        for (int i = 0; i < 160 && !done(); i++) { Application.DoEvents(); Thread.Sleep(50); }
        return done();
    }

    int Sent(string command)
    {
        // Counts exact matches, so 0 means the command never reached the device and 2 would show a
        // duplicate.
        lock (heard) return heard.Count(c => c == command);
    }

    // Opens the driver's setup dialog as a client does, and works it.
    void Setup(Action<Form> act)
    {
        // An exception thrown inside the dialog callback would not reach the test, so it is kept
        // and the form closed to let SetupDialog return.
        Exception failure = null;
        WhenShown(f => f is SetupDialogForm, f =>
        {
            try { act(f); }
            catch (Exception ex) { failure = ex; f.Close(); }
        });
        // act has to close the dialog, by a button or through the catch, for this call to return.
        focuser.SetupDialog();
        if (failure != null) throw failure;
    }

    /// <summary>
    /// Entry point for the child run: args[0] names a test method, which is invoked on a fresh
    /// instance; the exit code is 0 on success or 1 after printing the failure, and Dispose runs
    /// either way.
    /// </summary>
    static int Main(string[] args)
    {
        var test = new FocuserTests();
        // Invoke wraps a test's exception in TargetInvocationException, so the inner one is
        // printed.
        try { typeof(FocuserTests).GetMethod(args[0]).Invoke(test, null); return 0; }
        catch (TargetInvocationException e) { Console.WriteLine(e.InnerException); return 1; }
        finally { test.Dispose(); }
    }

    // Runs test where the serial ports are the stand-in focuser as /dev/ttyUSB0 and a silent line as /dev/ttyS0 alone
    // (stubs/Devices/Qfoc.sh): this assembly starts itself there with the test's name (Main). Then hands what the
    // stand-in logged to device.
    static void Alone(Action test, Action<string> device, [CallerMemberName] string name = null)
    {
        // With QFOC_DEV present, this already is the child, so the test runs directly.
        if (Environment.GetEnvironmentVariable("QFOC_DEV") != null) { test(); return; }
        // The script gets the focuser's arguments, then the command that reruns this assembly
        // under mono; name is the calling test's own name through CallerMemberName.
        var start = new ProcessStartInfo("sh", "stubs/Devices/Qfoc.sh 21.46 -3.27 mono " + new Uri(typeof(FocuserTests).Assembly.CodeBase).LocalPath + " " + name)
            { WorkingDirectory = Root, UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
        using (Process child = Process.Start(start))
        {
            // Standard error is read asynchronously while standard output is read to the end, so
            // neither pipe can fill and stall the child.
            var log = child.StandardError.ReadToEndAsync();
            string output = child.StandardOutput.ReadToEnd() + log.Result;
            child.WaitForExit();
            // On failure the assertion message carries everything the child printed, including its
            // exception.
            Assert.True(child.ExitCode == 0, output);
            device(log.Result);
        }
    }

    [Fact]
    public void ConnectsMovesAndHalts()
    {
        // Stored before the driver is created, since MaxStep is taken from step_limit.
        Store("step_limit", "20000");
        Start();
        focuser = new Focuser();
        focuser.Connected = true;
        Assert.True(focuser.Connected);
        Assert.Equal(20000, focuser.MaxStep);
        Thread.Sleep(300);                                  // the answer to connect's "pos" clears IsMoving too
        focuser.Move(3000);
        Assert.True(focuser.IsMoving);
        Assert.True(Until(() => !focuser.IsMoving));       // once the focuser tells where it stopped
        Assert.Equal(3000, focuser.Position);
        focuser.Move(-6000);
        Thread.Sleep(1000);
        focuser.Halt();
        Assert.False(focuser.IsMoving);
        Assert.True(Until(() => focuser.Position != 3000));
        Assert.InRange(focuser.Position, -500, 2500);      // 2000 steps a second
        focuser.Move(20001);                                // beyond the step limit: dropped
        Assert.False(focuser.IsMoving);
        focuser.Move(-20000);
        Assert.True(focuser.IsMoving);
        focuser.Connected = false;
        Assert.False(focuser.Connected);
        // Connecting must send exactly these five commands, in this order, before any move.
        Assert.Equal(new[] { "{\"cmd_id\":1,\"cmd_name\":\"init\"}", "{\"cmd_id\":13,\"cmd_name\":\"set_speed\",\"speed\":0}",
            "{\"cmd_id\":12,\"cmd_name\":\"keep_force\",\"force\":0}", "{\"cmd_id\":7,\"rev\":0}", "{\"cmd_id\":5,\"cmd_name\":\"pos\"}" }, heard.Take(5));
        // The limit applies at both ends: 20001 is never sent, while -20000 is sent once.
        Assert.Equal(0, Sent("{\"cmd_id\":6,\"cmd_name\":\"runto\",\"tar\":20001}"));
        Assert.Equal(1, Sent("{\"cmd_id\":6,\"cmd_name\":\"runto\",\"tar\":-20000}"));
    }

    [Fact]
    public void TakesThePositionOnConnectAndResetsItOnceWhenAsked()
    {
        Start();
        focuser = new Focuser();
        focuser.Connected = true;
        Thread.Sleep(300);
        focuser.Move(2500);
        Assert.True(Until(() => !focuser.IsMoving));
        focuser.Connected = false;
        focuser = new Focuser();
        focuser.Connected = true;
        // The device keeps its position between connections, and the new driver reads 2500 on
        // connect.
        Assert.True(Until(() => focuser.Position == 2500));
        focuser.Connected = false;
        // Written between connections, so only the next Focuser sees it and resets to 0 while
        // connecting.
        Store("init_position", "True");
        focuser = new Focuser();
        focuser.Connected = true;
        Thread.Sleep(500);
        Assert.Equal(0, focuser.Position);
        Assert.Equal("False", Stored("init_position"));    // cleared at once
        Assert.Equal(1, Sent("{\"cmd_id\":11,\"cmd_name\":\"reset_fmc\"}"));
    }

    [Fact]
    public void ReadsTheOuterSensorWhenChosen()
    {
        Store("out_ntc", "True");
        Start();
        focuser = new Focuser();
        Assert.True(focuser.TempCompAvailable);
        focuser.Connected = true;
        Assert.True(Until(() => focuser.Temperature == -3.3)); // 5 s on: -3.27 °C to a tenth (stored unrounded a moment first)
    }

    [Fact]
    public void RefusesAPortWhereNoFocuserAnswers()
    {
        // cat swallows every command and never answers, so the version check gets no reply.
        Start("SYSTEM:\"cat >/dev/null\"");
        focuser = new Focuser();
        // Moving before a connection throws without touching the port.
        Assert.Throws<NotConnectedException>(() => focuser.Move(100));
        Assert.StartsWith("QFocuser version  check failed []", MessageOf(() => focuser.Connected = true));
        Assert.False(focuser.Connected);
        Assert.StartsWith("QFocuser version  check failed []", MessageOf(() => focuser.Connected = true));   // the port was closed
        Assert.False(focuser.Connected);
    }

    [Fact]
    public void SetupSetsThePositionJogsAndSwitchesSpeedWhileConnected()
    {
        Start();
        focuser = new Focuser();
        focuser.Connected = true;
        Setup(f =>
        {
            Assert.False(Find<Button>(f, "cmdOK").Enabled);         // settings are kept while connected
            Find<NumericUpDown>(f, "numericUpDown_init_position").Value = 1500;
            Find<Button>(f, "button_reset_to_zero").PerformClick();
            Find<NumericUpDown>(f, "numericUpDown_move").Value = 1000;
            Find<Button>(f, "button_out").PerformClick();
            // Reset to 1500, then jogged out by 1000: 1500 + 1000 = 2500.
            Assert.True(Until(() => Find<Label>(f, "label_pos").Text == "2500"));
            Find<CheckBox>(f, "checkBox_high_speed").Checked = true;
            // The in button is used only once it is enabled again after the speed switch.
            Assert.True(Until(() => Find<Button>(f, "button_in").Enabled));
            Find<Button>(f, "button_in").PerformClick();
            // Jogging in by the same 1000 at high speed brings it back: 2500 − 1000 = 1500.
            Assert.True(Until(() => Find<Label>(f, "label_pos").Text == "1500"));
            Find<Button>(f, "cmdCancel").PerformClick();
        });
        Assert.Equal(1500, focuser.Position);
        Assert.Equal(1, Sent("{\"cmd_id\":11,\"cmd_name\":\"reset_fmc\",\"init_val\":1500}"));
        Assert.Equal(1, Sent("{\"cmd_id\":13,\"cmd_name\":\"set_speed\",\"speed\":-2}"));
    }

    [Fact]
    public void AutoFindsTheFocuserAndOkKeepsTheSetup() => Alone(() =>
    {
        focuser = new Focuser();
        Setup(f =>
        {
            Find<Button>(f, "button_test_con").PerformClick();
            string found = Find<Label>(f, "label_auto").Text;
            // The search lists each port with its outcome: the focuser's port with its version
            // reply, the silent line as failed.
            Assert.Contains("[/dev/ttyUSB0]  ok :{\"idx\":1,\"version\":\"2.1.0\"}", found);
            Assert.Contains("[/dev/ttyS0]  failed :", found);
            Find<ComboBox>(f, "comboBoxComPort").SelectedItem = "/dev/ttyUSB0";
            Find<ComboBox>(f, "comboBox_language").SelectedItem = "English";
            Assert.Equal("Auto", Find<Button>(f, "button_test_con").Text);
            Find<NumericUpDown>(f, "numericUpDown_max_step").Value = 30000;
            Find<CheckBox>(f, "checkBox_keep_force").Checked = true;
            Find<Button>(f, "cmdOK").PerformClick();
        });
        Assert.Equal("/dev/ttyUSB0", Stored("COM Port"));
        Assert.Equal("English", Stored("lang_name"));
        focuser = new Focuser();
        Assert.Equal(30000, focuser.MaxStep);
        focuser.Connected = true;
        Assert.True(focuser.Connected);
    }, device => Assert.Contains("<- {\"cmd_id\":12,\"cmd_name\":\"keep_force\",\"force\":1}", device));
}
