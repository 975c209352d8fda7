/*
 * Exercises the cover-calibrator driver, created through DriverLoader by its ProgId, with
 * ASCOM_PROFILE pointed at a temporary folder and the settings filled in before creation. Tests
 * that need the panel call Start with a model argument. Start runs socat with the panel process
 * and gathers its standard error into received, and Received reads that log to check the commands
 * sent. WithWindows answers the modal windows the driver opens on this thread. Dispose
 * disconnects, and kills the panel only when one was started.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.DriverAccess;
using ASCOM.Utilities;
using ASCOM.ZaldeDex;
using ASCOM.ZaldeDex.Properties;
using Xunit;

// The driver as a client creates it (by its ProgId), talking over a pseudo-terminal to the stand-in panel
// (bin/Devices.exe geminipanel lite).
public class CoverCalibratorTests : IDisposable
{
    const string Port = "/tmp/ttyZaldeDexTest", ProgId = "ASCOM.ZaldeDex.CoverCalibrator";
    readonly StringBuilder received = new StringBuilder();   // what the panel was sent
    /// <summary>
    /// Not readonly because Start assigns it; it stays null in tests that never start a panel,
    /// which Dispose checks.
    /// </summary>
    Process device;
    readonly CoverCalibrator panel;

    public CoverCalibratorTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Path.GetTempPath(), "ZaldeDexTests"));
        Settings.Default.MyComPort = Port;
        // These presets reach the panel padded to three digits, "1" as 001 and "20" as 020, as the
        // connect test expects.
        Settings.Default.PresetA = "1";
        Settings.Default.PresetB = "20";
        Settings.Default.PresetC = "40";
        Settings.Default.PresetD = "80";
        Settings.Default.PresetE = "160";
        // Beep on and high mode are the opposite of the other panel tests, giving ">T1#>Y1#" in
        // the connect log.
        Settings.Default.BeepOff = false;
        Settings.Default.isHighBriMode = true;
        panel = (CoverCalibrator)DriverLoader.Create(ProgId);
    }

    void Start(string model)
    {
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        File.Delete(Port);
        device = new Process { StartInfo = new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Port + " EXEC:\"mono " + Path.Combine(root, "bin/Devices.exe") + " geminipanel " + model + "\"") { UseShellExecute = false, RedirectStandardError = true } };
        // The handler runs on another thread, hence the lock. Each line loses its "<-" marker and
        // is trimmed before it is appended with no separator, so expected logs run commands
        // together.
        device.ErrorDataReceived += (s, e) => { lock (received) received.Append(e.Data?.Replace("<-", "").Trim()); };
        device.Start();
        // Without this call ErrorDataReceived never fires and received stays empty.
        device.BeginErrorReadLine();
        for (int i = 0; i < 100 && !File.Exists(Port); i++) Thread.Sleep(50);
    }

    string Received() { Thread.Sleep(300); lock (received) return received.ToString(); }   // the log comes a little later

    public void Dispose()
    {
        panel.Connected = false;
        // Tests that never called Start have no process to kill.
        if (device == null) return;
        device.Kill();
        device.WaitForExit();
    }

    // Runs the action while a timer on this thread hands each window that opens to handle (a modal window runs its loop here).
    static void WithWindows(Action<Form> handle, Action action)
    {
        using (var timer = new System.Windows.Forms.Timer { Interval = 300 })
        {
            // Copies OpenForms to a list first, because handle may close a form and so change the
            // collection while it is walked.
            timer.Tick += (s, e) => { foreach (Form f in Application.OpenForms.Cast<Form>().ToList()) handle(f); };
            timer.Start();
            // The timer keeps ticking while action blocks in a modal loop; disposing it once
            // action returns stops any further handling.
            action();
        }
    }

    [Fact]
    public void RegistersAndIsCreatedByItsProgId()
    {
        // Registration writes the description under the ProgId and unregistering removes it, while
        // FindType still resolves the type afterwards.
        CoverCalibrator.RegisterASCOM(typeof(CoverCalibrator));
        using (var profile = new Profile { DeviceType = "CoverCalibrator" })
        {
            Assert.Equal("Stellar Works FlatPanel Lite SP1", profile.GetValue(ProgId, ""));
            CoverCalibrator.UnregisterASCOM(typeof(CoverCalibrator));
            Assert.False(profile.IsRegistered(ProgId));
        }
        Assert.Equal(typeof(CoverCalibrator), DriverLoader.FindType(ProgId));
    }

    [Fact]
    public void SetupDialogStoresThePortAndPresets()
    {
        WithWindows(f =>
        {
            if (!(f is SetupDialogForm)) return;
            // Controls are found by name, searching nested containers, so renaming one in the
            // dialog breaks this test.
            f.Controls.Find("comboBoxComPort", true)[0].Text = "/tmp/ttyZaldeDexOther";
            ((NumericUpDown)f.Controls.Find("numPresetE", true)[0]).Value = 200;
            ((CheckBox)f.Controls.Find("chkHighBri", true)[0]).Checked = false;
            ((Button)f.AcceptButton).PerformClick();
        }, panel.SetupDialog);
        using (var profile = new Profile { DeviceType = "CoverCalibrator" })
            Assert.Equal("/tmp/ttyZaldeDexOther", profile.GetValue(ProgId, "COM Port"));
        Assert.Equal("/tmp/ttyZaldeDexOther", Settings.Default.MyComPort);
        Assert.Equal("200", Settings.Default.PresetE);
        Assert.False(Settings.Default.isHighBriMode);
    }

    [Fact]
    public void ConnectsSetsUpThePanelAndConnectsAgain()
    {
        Start("lite");
        panel.Connected = true;
        Assert.True(panel.Connected);
        Assert.Equal(128, panel.Brightness);
        // EndsWith checks that this setup sequence is the last thing the panel received during
        // connect.
        Assert.EndsWith(">T1#>Y1#>X001020040080160#", Received());   // beep on, high mode, presets padded
        panel.CalibratorOn(60);
        panel.Connected = false;
        Assert.False(panel.Connected);
        // The brightness of 60 set before the disconnect is what Brightness shows after
        // reconnecting.
        panel.Connected = true;                    // the port is opened again; the brightness is read from the panel
        Assert.True(panel.Connected);
        Assert.Equal(60, panel.Brightness);
    }

    [Fact]
    public void CalibratorSetsBrightnessAndTurnsOffOutOfRange()
    {
        Start("lite");
        panel.Connected = true;
        panel.CalibratorOn(255);
        Assert.Equal(255, panel.Brightness);
        Assert.Equal("255", panel.GetResponse(">J#", 2000));
        Assert.Equal("1", panel.GetResponse(">S#", 2000));
        // A negative level is out of range as well, so the calibrator switches off and the panel
        // reports 0.
        panel.CalibratorOn(-3);
        Assert.Equal(0, panel.Brightness);
        Assert.Equal("0", panel.GetResponse(">S#", 2000));
        panel.CalibratorOn(1);
        panel.CalibratorOff();
        Assert.Equal(0, panel.Brightness);
        // The log ends with the commands from the brightness query, CalibratorOn(1) and
        // CalibratorOff, in that order.
        Assert.EndsWith(">L#>B1#>D#>B0#", Received());
        Assert.Equal(CalibratorStatus.Ready, panel.CalibratorState);
    }

    [Fact]
    public void HasNoCoverActionsOrCommands()
    {
        // No panel is started: CoverState answers NotPresent even unconnected, while the cover
        // methods and Action throw, and CommandBlind reports NotConnected.
        Assert.Equal(CoverStatus.NotPresent, panel.CoverState);
        Assert.Throws<MethodNotImplementedException>(() => panel.OpenCover());
        Assert.Throws<MethodNotImplementedException>(() => panel.CloseCover());
        Assert.Throws<MethodNotImplementedException>(() => panel.HaltCover());
        Assert.Throws<ActionNotImplementedException>(() => panel.Action("on", ""));
        Assert.Throws<NotConnectedException>(() => panel.CommandBlind("x", true));
    }

    [Fact]
    public void LeavesAnotherDeviceAloneAndItsPortClosed()
    {
        Start("std");
        // The other model answers the identity query with a different name; here connecting
        // returns without an exception, yet leaves Connected false and the port closed.
        WithWindows(f => f.Close(), () => panel.Connected = true);
        Assert.False(panel.Connected);
        Assert.False(CoverCalibrator.mySerialPort.IsOpen);
        // The whole log is the identity query and its reply, so nothing else was sent to the other
        // device.
        Assert.Equal(">H#  -> *HGeminiFlatPanel#", Received());
    }

    [Fact]
    public void StaysDisconnectedWhenThePortDoesNotOpen()
    {
        Settings.Default.MyComPort = "/tmp/ttyZaldeDexNone";
        // No exception when the port fails to open; Connected just stays false.
        panel.Connected = true;
        Assert.False(panel.Connected);
        Assert.Throws<NotConnectedException>(() => panel.CalibratorOn(100));   // not sent, so not reported done
    }

    [Fact]
    public void RefusesOldFirmware()
    {
        Start("lite 202");
        var shown = new StringBuilder();
        // Records each window's title, then closes it, so the connect attempt can finish with its
        // exception.
        WithWindows(f => { shown.Append(f.Text + ";"); f.Close(); },
            () => Assert.Equal("ERROR 03 Old firmware", Assert.Throws<DriverException>(() => panel.Connected = true).Message));
        // Only one window appears before the refusal.
        Assert.Equal("Caution;", shown.ToString());
        Assert.False(panel.Connected);
        // The refused connection also leaves the port closed.
        Assert.False(CoverCalibrator.mySerialPort.IsOpen);
    }
}
