/*
 * Runs the OnStep focuser driver end to end against a Devices.exe onstepfocuser process, reached
 * either over TCP on loopback or through socat on a pseudo-terminal. Each test first writes the
 * settings into a Profile with Driver and creates the driver. It then uses the driver as a client
 * would, or opens its setup dialog through Setup, which relies on Modal's WhenShown to work the
 * form from inside the dialog's own message loop. Every started process is recorded in devices, so
 * Dispose can disconnect the driver first and then kill each process. The static constructor
 * points ASCOM_PROFILE and ASCOM_LOGS at the fresh run folder before any test creates a Profile.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.OnStep;
using ASCOM.Utilities;
using Xunit;
using static Modal;

// The driver as a client creates it, and its setup dialog as the driver opens it, talking to the stand-in OnStep
// controller (bin/Devices.exe onstepfocuser) on a free port of 127.0.0.1 or, behind socat, on a pseudo-terminal.
// Its settings are entered in a Profile of the test run's own.
public class FocuserTests : IDisposable
{
    /// <summary>
    /// Shared by every test in the class: the static constructor empties it once per AppDomain, and
    /// the Profile, the logs and the pseudo-terminal links all live beneath it.
    /// </summary>
    static readonly string run = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "run");
    /// <summary>
    /// Every process that Start launches, so Dispose can kill each one even when a test fails
    /// partway.
    /// </summary>
    readonly List<Process> devices = new List<Process>();
    /// <summary>
    /// Set by each test; Dispose disconnects it while its controller is still running, because the
    /// processes are killed only after that.
    /// </summary>
    Focuser focuser;

    static FocuserTests()
    {
        // Deleting and recreating the folder drops any Profile values and logs left by an earlier
        // run, so each run starts from empty settings.
        if (Directory.Exists(run)) Directory.Delete(run, true);
        Directory.CreateDirectory(run);
        // Set in the static constructor so that both variables are in place before any test
        // creates a Profile or a Focuser.
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", run + "/profile");
        Environment.SetEnvironmentVariable("ASCOM_LOGS", run + "/logs");
    }

    static string Repo
    {
        get
        {
            // Walks up from the test binary's folder until it finds Robotics.slnx, the folder that
            // holds bin/Devices.exe; TrimEnd('/') stops a trailing slash from making
            // GetDirectoryName return the same folder.
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(dir, "Robotics.slnx"))) dir = Path.GetDirectoryName(dir.TrimEnd('/'));
            return dir;
        }
    }

    public void Dispose()
    {
        // Disconnecting first lets the driver close its link while the controller process is still
        // alive.
        if (focuser != null) focuser.Connected = false;
        // WaitForExit after Kill makes sure each process is gone before the next test starts one
        // on a new port or tty.
        foreach (Process p in devices) { p.Kill(); p.WaitForExit(); }
    }

    Process Start(string file, string args)
    {
        // Standard error is redirected and drained asynchronously into an empty handler, so the
        // child's diagnostics are discarded and the child never blocks on a full pipe.
        var p = new Process { StartInfo = new ProcessStartInfo(file, args) { UseShellExecute = false, RedirectStandardError = true } };
        p.ErrorDataReceived += (s, e) => { };
        p.Start();
        p.BeginErrorReadLine();
        devices.Add(p);
        return p;
    }

    // The stand-in on the network: returns its address as the dialog's "IP Address" takes it.
    string Network(string args)
    {
        // Port 0 makes the OS pick a free port; the listener is stopped again so that Devices.exe
        // can bind to that port.
        var free = new TcpListener(IPAddress.Loopback, 0);
        free.Start();
        int port = ((IPEndPoint)free.LocalEndpoint).Port;
        free.Stop();
        Start("mono", Repo + "/bin/Devices.exe onstepfocuser tcp=" + port + " " + args);
        // Polls up to 100 times at 50 ms, about five seconds, until a connection succeeds; if none
        // does, the address is still returned and the driver's own connect fails.
        for (int i = 0; i < 100; i++)
        {
            try { new TcpClient("127.0.0.1", port).Close(); break; }
            catch (SocketException) { Thread.Sleep(50); }
        }
        return "127.0.0.1:" + port;
    }

    // The stand-in on a pseudo-terminal: returns its port name.
    string Serial(string args)
    {
        string tty = run + "/tty" + Guid.NewGuid().ToString("N");
        // socat creates a raw pseudo-terminal with echo off, links it at tty and pipes it to
        // Devices.exe's standard input and output, so the driver sees a serial port at that path.
        Start("socat", "pty,raw,echo=0,link=" + tty + " EXEC:\"mono " + Repo + "/bin/Devices.exe onstepfocuser " + args + "\"");
        // The link appears only once socat is ready, and waiting for it keeps the driver from
        // opening a path that does not exist yet.
        for (int i = 0; i < 100 && !File.Exists(tty); i++) Thread.Sleep(50);
        return tty;
    }

    // The settings as the setup dialog leaves them, and the driver that reads them.
    static Focuser Driver(string comPort, string ip = "", int startupMode = 0, bool ecp = false)
    {
        using (var p = new Profile { DeviceType = "Focuser" })
        {
            // Writes the four values the driver reads, in the dialog's string forms: startupMode
            // as a number and ecp as True or False. For network cases the COM Port value is the
            // literal text IP Address.
            p.WriteValue(Focuser.driverID, "COM Port", comPort);
            p.WriteValue(Focuser.driverID, "IP Address", ip);
            p.WriteValue(Focuser.driverID, "Startup Mode", startupMode.ToString());
            p.WriteValue(Focuser.driverID, "Error Correction", ecp.ToString());
        }
        // Created after the using block has disposed the Profile, so the written values are
        // already stored.
        return new Focuser();
    }

    static void Until(Func<bool> done)
    {
        // Polls up to 200 times at 50 ms, about ten seconds, and returns silently on timeout,
        // leaving the caller's next Assert to report the failure; DoEvents keeps the dialog
        // responsive, because Until runs inside that dialog's Idle handler.
        for (int i = 0; i < 200 && !done(); i++)
        {
            Application.DoEvents();
            Thread.Sleep(50);
        }
    }

    // Opens the driver's setup dialog as a client does, waits for it to connect to the saved port, and works it.
    void Setup(Action<Form> act)
    {
        // An exception thrown inside the Idle handler would surface within SetupDialog's message
        // loop. Instead it is captured, the dialog is cancelled so SetupDialog returns, and the
        // exception is rethrown here.
        Exception failure = null;
        WhenShown(f => f is SetupDialogForm, f =>
        {
            try
            {
                // The dialog connects to the saved port only after it opens; until then
                // connectedDevice reads None.
                Until(() => Find<TextBox>(f, "connectedDevice").Text != "None");
                act(f);
            }
            catch (Exception ex) { failure = ex; Find<Button>(f, "cmdCancel").PerformClick(); }
        });
        // WhenShown is registered before this modal call, since its handler only fires from the
        // dialog's message loop once the form is visible.
        focuser.SetupDialog();
        if (failure != null) throw failure;
    }

    [Fact]
    public void ClientMovesReadsAndHaltsTheChosenFocuserOverTheNetwork()
    {
        // startupMode 2 makes the driver pick focuser 2 on connect, and the controller is started
        // with a temperature of 8.5, which Temperature reads back.
        focuser = Driver("IP Address", Network("temperature=8.5"), startupMode: 2);
        focuser.Connected = true;
        Assert.Equal(25000, focuser.MaxStep);                  // focuser 2, selected on connect
        Assert.Equal(1.0, focuser.StepSize);
        Assert.Equal(8333, focuser.Position);
        Assert.Equal(8.5, focuser.Temperature);
        // Move returns before the motion ends: IsMoving is true straight after, and Until waits
        // for the target of 9333.
        focuser.Move(9333);
        Assert.True(focuser.IsMoving);
        Until(() => !focuser.IsMoving);
        Assert.Equal(9333, focuser.Position);
        // A move towards 20000 that is halted after 300 ms must stop strictly between the start
        // and the target, that is 9334 to 19999.
        focuser.Move(20000);
        Thread.Sleep(300);
        focuser.Halt();
        Assert.False(focuser.IsMoving);
        Assert.InRange(focuser.Position, 9334, 19999);
        // 25001 is one step past MaxStep of 25000, so the driver rejects it as an invalid value.
        Assert.Throws<InvalidValueException>(() => focuser.Move(25001));
        Assert.True(focuser.TempCompAvailable);
        focuser.TempComp = true;
        Assert.True(focuser.TempComp);
        focuser.Connected = false;
        Assert.Throws<NotConnectedException>(() => focuser.Position);
    }

    [Fact]
    public void ClientTalksOverSerialWithErrorCorrectionToOldFirmware()
    {
        focuser = Driver(Serial("version=4.16g focusers=1 dc=1 temperature=-3.25"), ecp: true);
        focuser.Connected = true;
        Assert.Equal(16666, focuser.Position);
        Assert.Equal(-3.25, focuser.Temperature);
        // CommandString sends a raw command, and the reply is the version that the controller was
        // started with.
        Assert.Equal("4.16g", focuser.CommandString("GVN"));
        Assert.False(focuser.TempCompAvailable);               // firmware 4.16 with a DC motor
        Assert.Throws<PropertyNotImplementedException>(() => focuser.TempComp = true);
    }

    [Fact]
    public void ConnectRefusesAMissingControllerOrFocuser()
    {
        string none = Network("focusers=0");
        focuser = Driver("IP Address", "127.0.0.1:1");
        // No answer gives NotConnectedException; a controller without focusers gives
        // DriverException with the message checked below.
        Assert.Throws<NotConnectedException>(() => focuser.Connected = true);
        focuser = Driver("IP Address", none);
        Assert.Equal("This driver requires a FOCUSER (Config.h)", Assert.Throws<DriverException>(() => focuser.Connected = true).Message);
        Assert.False(focuser.Connected);
        // A raw :GVN# sent through SharedResources to the same address also throws
        // NotConnectedException after the refused connect.
        Assert.Throws<NotConnectedException>(() => SharedResources.SendMessage(none, ":GVN#", true, SharedResources.responding.FixedLong, false));
    }

    [Fact]
    public void SetupShowsTheDeviceMovesItAndUploadsOnOk()
    {
        string ip = Network("temperature=8.5");
        focuser = Driver("IP Address", ip);
        Setup(f =>
        {
            Assert.Equal("OnStep 10.22c", Find<TextBox>(f, "connectedDevice").Text);
            Assert.Equal("50000", Find<Label>(f, "LimitMax").Text);
            Assert.Equal("0.5", Find<Label>(f, "MicronsPerStep").Text);
            Assert.Equal("Default (1)", Find<RadioButton>(f, "DefaultFocuser").Text);
            Assert.True(Find<RadioButton>(f, "AlwaysFocuser2").Enabled);
            // The controller offers focuser 2 but no third focuser, so only the option for focuser
            // 3 is disabled.
            Assert.False(Find<RadioButton>(f, "AlwaysFocuser3").Enabled);
            Find<Button>(f, "AtZero").PerformClick();
            // The position label changes some time after the click, so Until waits for it to read
            // 0.
            Until(() => Find<Label>(f, "CurrentPosition").Text == "0");
            Assert.Equal("0", Find<Label>(f, "CurrentPosition").Text);

            // Checking the radio button switches the dialog to focuser 2 at once, as the new
            // LimitMax of 25000 shows.
            Find<RadioButton>(f, "AlwaysFocuser2").Checked = true;  // reconnects to focuser 2
            Assert.Equal("25000", Find<Label>(f, "LimitMax").Text);
            Find<TextBox>(f, "BacklashAmount").Text = "12x";
            // 12x does not parse, so OK shows a message box and the dialog stays open; MessageOf
            // closes the box and returns its text.
            Assert.Equal("Backlash is invalid, use a value between 0 and 32767 (steps)", MessageOf(() => Find<Button>(f, "cmdOK").PerformClick()));
            Assert.True(f.Visible);
            Find<TextBox>(f, "BacklashAmount").Text = "120";
            Find<TextBox>(f, "DeadbandAmount").Text = "8";
            Find<CheckBox>(f, "TcfEnable").Checked = true;
            Find<TextBox>(f, "TcfCoef").Text = "2.5";
            Find<Button>(f, "cmdOK").PerformClick();
        });
        using (var p = new Profile { DeviceType = "Focuser" })
            Assert.Equal("2", p.GetValue(Focuser.driverID, "Startup Mode"));
        // A fresh driver reads Startup Mode 2 from the Profile and connects to focuser 2, where
        // the raw Fb, Fd and FC replies show the uploaded values.
        focuser = new Focuser { Connected = true };
        Assert.Equal("120", focuser.CommandString("Fb"));
        Assert.Equal("8", focuser.CommandString("Fd"));
        Assert.Equal("2.5", focuser.CommandString("FC"));
        Assert.True(focuser.TempComp);
    }

    [Fact]
    public void SetupOffersDcPowerAndNoFocuserChoiceOnOldFirmware()
    {
        // On firmware 4.16g with two focusers and a DC motor, a stored startup mode of 2 is shown
        // as Default and saved back as 0 on OK.
        focuser = Driver("IP Address", Network("version=4.16g focusers=2 dc=1"), startupMode: 2);
        Setup(f =>
        {
            Assert.Equal("OnStep 4.16g", Find<TextBox>(f, "connectedDevice").Text);
            Assert.True(Find<RadioButton>(f, "DefaultFocuser").Checked);
            Assert.False(Find<RadioButton>(f, "AlwaysFocuser2").Enabled);
            // DC power is offered, while motion and temperature compensation are disabled.
            Assert.True(Find<GroupBox>(f, "DcPowerGroupBox").Enabled);
            Assert.Equal("50%", Find<Label>(f, "DcPowerLabel").Text);
            Assert.False(Find<GroupBox>(f, "MotionGroupBox").Enabled);
            Assert.False(Find<GroupBox>(f, "TcfGroupBox").Enabled);
            Find<Button>(f, "cmdOK").PerformClick();
        });
        using (var p = new Profile { DeviceType = "Focuser" })
            Assert.Equal("0", p.GetValue(Focuser.driverID, "Startup Mode"));
    }
}
