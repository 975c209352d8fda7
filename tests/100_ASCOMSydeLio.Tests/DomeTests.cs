/*
 * Tests the dome driver over a serial link made with socat. Connect runs the device program behind
 * a pseudo-terminal whose name carries the process id. Play instead joins two pseudo-terminals and
 * answers the driver from a background thread, recording every line it hears. Both helpers write
 * the link name to the Profile as the COM Port before a Dome is built. The driver reads its state
 * on a one-second polling timer, so tests call Poll or WaitFor before checking state that comes
 * from the status line. Dispose disconnects the driver, stops socat, deletes the link files and
 * removes the per-test Profile folder.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.SydeLio;
using ASCOM.Utilities;
using Xunit;

// The port name and trace flag are static in Dome and the Profile is a process variable: one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The dome as a client creates it, on the stand-in dome (bin/Devices.exe sydelio <version> <battery mV|none>,
// 10 degrees a second from 90, shutter 4 s, home 0, park 180) behind a pseudo-terminal, with a fresh Profile.
public class DomeTests : IDisposable
{
    const string Id = "ASCOM.SydeLio.Dome";
    /// <summary>
    /// The process id in the name keeps the link apart from that of any other test process.
    /// </summary>
    readonly string port = "/tmp/ttySydeLio100Test" + Process.GetCurrentProcess().Id;
    readonly string profile = Path.Combine(Path.GetTempPath(), "sydelio-" + Guid.NewGuid());
    /// <summary>
    /// These fields are set only by the tests that use them, and Dispose checks each one for null.
    /// </summary>
    Process socat;
    SerialPort device;
    Dome dome;

    public DomeTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
    }

    public void Dispose()
    {
        // The driver is released first, then socat. Both link paths are deleted; the second one
        // exists only after Play.
        if (dome != null) { dome.Connected = false; dome.Dispose(); }
        if (socat != null) { socat.Kill(); socat.WaitForExit(); File.Delete(port); File.Delete(port + "-dome"); }
        if (device != null) device.Close();
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }

    /// <summary>
    /// The default is firmware 1.52 with 12600 mV. Other tests pass 10800 for a low battery, or
    /// none.
    /// </summary>
    void Connect(string args = "1.52 12600")
    {
        // Walks up from the test binaries to the folder that holds Robotics.slnx, which is where
        // bin/Devices.exe is found.
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        // A stale link from an earlier run would satisfy the wait below at once, so it is removed
        // first.
        File.Delete(port);
        // Creates a raw pseudo-terminal with echo off, linked at port, with the device program run
        // under mono at its other end.
        socat = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + port + " EXEC:\"mono " + Path.Combine(root, "bin/Devices.exe") + " sydelio " + args + "\"") { UseShellExecute = false });
        // Waits up to five seconds, 100 checks of 50 ms, for socat to create the link.
        for (int i = 0; i < 100 && !File.Exists(port); i++) Thread.Sleep(50);
        // The port is written to the Profile before the Dome is constructed and connected.
        new Profile { DeviceType = "Dome" }.WriteValue(Id, "COM Port", port);
        dome = new Dome();
        dome.Connected = true;
    }

    // A dome that the test plays itself on the other end of a pseudo-terminal pair: it keeps each line the driver
    // sends, in turn, and answers it with reply(line).
    List<string> Play(Func<string, string> reply)
    {
        File.Delete(port);
        // Two linked pseudo-terminals: the driver opens port, and the test opens port-dome.
        socat = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + port + " pty,raw,echo=0,link=" + port + "-dome") { UseShellExecute = false });
        for (int i = 0; i < 100 && !(File.Exists(port) && File.Exists(port + "-dome")); i++) Thread.Sleep(50);
        var heard = new List<string>();
        // A carriage return ends each line read and written, so each command the driver sends
        // becomes one entry in heard.
        device = new SerialPort(port + "-dome", 115200) { NewLine = "\r" };
        device.Open();
        new Thread(() =>
        {
            // Each line is recorded under the lock before reply runs, so tests reading heard from
            // their own thread already see a probe while its delayed answer is pending.
            try { while (true) { string line = device.ReadLine(); lock (heard) heard.Add(line); device.WriteLine(reply(line)); } }
            catch (Exception) { }                      // the link is closed at the end of the test
        }) { IsBackground = true }.Start();
        new Profile { DeviceType = "Dome" }.WriteValue(Id, "COM Port", port);
        return heard;
    }

    static void WaitFor(Func<bool> done, int seconds = 10)
    {
        // Checks every 100 ms, for at most seconds times ten tries. On timeout it returns quietly
        // and the Assert that follows reports the failure.
        for (int i = 0; i < seconds * 10 && !done(); i++) Thread.Sleep(100);
    }

    static void Poll() => Thread.Sleep(1200);   // one pass of the 1 s polling timer

    [Fact]
    public void RegistersAsADome()
    {
        Dome.RegisterASCOM(typeof(Dome));
        var p = new Profile { DeviceType = "Dome" };
        Assert.Equal("SydeLio", p.GetValue(Id, ""));
        Dome.UnregisterASCOM(typeof(Dome));
        Assert.False(p.IsRegistered(Id));
    }

    [Fact]
    public void SetupDialogSavesOnOkOnly()
    {
        // No connection is needed to show the setup dialog.
        dome = new Dome();
        Setup("/tmp/ttySydeLio", true, "cmdOK");
        // Cancel with a different port and trace off must leave the values saved by the first OK.
        Setup("COM7", false, "cmdCancel");
        var p = new Profile { DeviceType = "Dome" };
        Assert.Equal("/tmp/ttySydeLio", p.GetValue(Id, "COM Port"));
        Assert.Equal("True", p.GetValue(Id, "Trace Level"));
    }

    void Setup(string port, bool trace, string button)
    {
        // The handler is declared and assigned in two steps so that it can refer to itself when it
        // unhooks.
        EventHandler fill = null;
        fill = (s, e) =>
        {
            Form form = Application.OpenForms.OfType<SetupDialogForm>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            // It is unhooked at once, so the Idle events raised while it fills the form do not run
            // it again.
            Application.Idle -= fill;
            // Passing true makes Find search nested containers. The first control with the name is
            // used.
            form.Controls.Find("comboBoxComPort", true)[0].Text = port;
            ((CheckBox)form.Controls.Find("chkTrace", true)[0]).Checked = trace;
            ((Button)form.Controls.Find(button, true)[0]).PerformClick();
        };
        // The handler is hooked before SetupDialog, which blocks in the modal loop whose idle time
        // raises the event.
        Application.Idle += fill;
        dome.SetupDialog();
    }

    [Fact]
    public void ConnectReadsTheStateAndDisconnectEndsTheLink()
    {
        Connect();
        Assert.True(dome.Connected);
        // The device program starts at 90 degrees with the shutter closed, and connecting reads
        // that state.
        Assert.Equal(90, dome.Azimuth);
        Assert.False(dome.Slewing);
        Assert.Equal(ShutterState.shutterClosed, dome.ShutterStatus);
        Assert.True(dome.CanSetShutter);
        dome.Connected = false;
        Assert.False(dome.Connected);
        // Once disconnected, even raw commands throw NotConnectedException.
        Assert.Throws<NotConnectedException>(() => dome.CommandString("VER"));
    }

    [Fact]
    public void AFailedOpenLeavesTheDomeDisconnected()
    {
        new Profile { DeviceType = "Dome" }.WriteValue(Id, "COM Port", port + "-missing");
        dome = new Dome();
        // The failed open comes out of the setter as IOException, and the driver stays
        // disconnected.
        Assert.Throws<IOException>(() => dome.Connected = true);
        Assert.False(dome.Connected);
        Assert.Throws<NotConnectedException>(() => dome.SlewToAzimuth(20));
    }

    [Fact]
    public void SlewsSyncsAndAborts()
    {
        Connect();
        // Sync changes the reading at once, without waiting for a poll.
        dome.SyncToAzimuth(100);
        Assert.Equal(100, dome.Azimuth);
        dome.SlewToAzimuth(115.5);
        // Slewing comes from the status line, so one poll must pass before it is checked.
        Poll();
        Assert.True(dome.Slewing);
        // 15.5 degrees at 10 degrees a second takes about 1.6 s.
        WaitFor(() => !dome.Slewing);
        Assert.Equal(115.5, dome.Azimuth);
        dome.SlewToAzimuth(200);
        Poll();
        // The abort comes about 1.2 s into an 84.5-degree move, so the dome stops between 115.5
        // and 200.
        dome.AbortSlew();
        Poll();
        Assert.False(dome.Slewing);
        Assert.InRange(dome.Azimuth, 116, 199);
        Assert.Throws<InvalidValueException>(() => dome.SlewToAzimuth(400));
        Assert.Throws<InvalidValueException>(() => dome.SyncToAzimuth(-5));
    }

    [Fact]
    public void FindsHomeAndParksWhereSet()
    {
        Connect();
        dome.SyncToAzimuth(10);
        // From 10, the home position at 0 is about a second away.
        dome.FindHome();
        // FindHome sets Slewing without waiting for a poll.
        Assert.True(dome.Slewing);
        WaitFor(() => !dome.Slewing);
        Assert.True(dome.AtHome);
        Assert.Equal(0, dome.Azimuth);
        dome.SyncToAzimuth(20);
        // SetPark records 20. The sync to 35 then moves the reading away, so AtPark has to read
        // false.
        dome.SetPark();
        dome.SyncToAzimuth(35);
        Poll();
        Assert.False(dome.AtPark);
        dome.Park();                       // returns once the dome reports it is parked
        Assert.True(dome.AtPark);
        Poll();                            // the status line read just before may lag a step behind
        Assert.Equal(20, dome.Azimuth);
    }

    [Fact]
    public void OpensAndClosesTheShutter()
    {
        Connect();
        dome.OpenShutter();
        // OpenShutter sets the opening state at once, and shutter motion also counts as Slewing.
        Assert.Equal(ShutterState.shutterOpening, dome.ShutterStatus);
        Assert.True(dome.Slewing);
        // The shutter takes about 4 s, well inside the ten-second wait.
        WaitFor(() => dome.ShutterStatus == ShutterState.shutterOpen);
        Assert.Equal(ShutterState.shutterOpen, dome.ShutterStatus);
        dome.CloseShutter();
        // The closing state is only seen after a poll.
        Poll();
        Assert.Equal(ShutterState.shutterClosing, dome.ShutterStatus);
    }

    [Fact]
    public void RefusesTheShutterOnALowBattery()
    {
        Connect("1.52 10800");
        // With 10800 mV, CanSetShutter is false and both shutter commands throw.
        Assert.False(dome.CanSetShutter);
        Assert.Throws<ASCOM.InvalidOperationException>(() => dome.OpenShutter());
        Assert.Throws<ASCOM.InvalidOperationException>(() => dome.CloseShutter());
        Poll();
        // After a poll the shutter still reads closed, so the refused commands moved nothing.
        Assert.Equal(ShutterState.shutterClosed, dome.ShutterStatus);
    }

    [Fact]
    public void OldFirmwareWithoutShutterIsReadFromTheShortStatus()
    {
        Connect("1.40 none");
        Poll();                            // the version is read, then the short "V" status
        dome.SlewToAzimuth(60);
        Poll();
        Assert.True(dome.Slewing);
        // Moving from 90 toward 60 at 10 degrees a second, the reading has to lie between the two
        // after about 1.2 s.
        Assert.InRange(dome.Azimuth, 61, 89);
        // With no shutter data the status reads shutterError, and opening is refused.
        Assert.Equal(ShutterState.shutterError, dome.ShutterStatus);
        Assert.Throws<ASCOM.InvalidOperationException>(() => dome.OpenShutter());
    }

    [Fact]
    public void CommandsGoToTheDomeAsTheyAre()
    {
        Connect();
        // CommandString returns the dome's reply as raw text.
        Assert.StartsWith("90 0 0 90 ", dome.CommandString("V 1"));
        Assert.False(dome.CommandBool("HOME ?"));
        Assert.Equal(1.52, dome.Command<double>("VER"));
        // CommandBool cannot turn VER's reply of 1.52 into a bool, so FormatException is thrown.
        Assert.Throws<FormatException>(() => dome.CommandBool("VER"));
        // CommandBlind sends GO 10 with no reply read, and the next poll shows the dome moving.
        dome.CommandBlind("GO 10");
        Poll();
        Assert.True(dome.Slewing);
    }

    [Fact]
    public void ThePollWaitsForTheConnectHandshake()
    {
        // The dome answers each sync probe late and not with its echo, so the five probes outlast a tick of the timer.
        var heard = Play(line => { if (line.StartsWith(">")) Thread.Sleep(400); return "ERR"; });
        // Each probe is answered ERR after 400 ms, so five of them run past a one-second tick.
        dome = new Dome();
        dome.Connected = true;
        // The first five lines heard must be probes 0 to 4, in order, with no poll command between
        // them.
        lock (heard) Assert.Equal(new[] { "> 0", "> 1", "> 2", "> 3", "> 4" }, heard.Take(5).ToArray());
    }

    [Fact]
    public void OldFirmwareGetsTheShortStatusWhereTheDecimalSeparatorIsAComma()
    {
        // Probes are echoed without their "> " prefix, VER answers 1.40, and every other line gets
        // 0.
        var heard = Play(line => line == "VER" ? "1.40" : line.StartsWith("> ") ? line.Substring(2) : "0");
        CultureInfo.DefaultThreadCurrentCulture = new CultureInfo("de-DE");    // the timer's threads read the version
        try
        {
            dome = new Dome();
            dome.Connected = true;
            WaitFor(() => { lock (heard) return heard.Contains("VER"); });
            Poll();
        }
        finally { CultureInfo.DefaultThreadCurrentCulture = null; }
        // The first line starting with V after VER must be the bare short status V.
        lock (heard) Assert.Equal("V", heard.Skip(heard.IndexOf("VER") + 1).First(line => line.StartsWith("V")));
    }
}
