/*
 * Exercises the cover-calibrator driver, created through DriverLoader by its ProgId, with
 * ASCOM_PROFILE pointed at a temporary folder and the settings filled in before creation. Tests
 * that need the panel call Start with a model argument. Start runs socat with the panel process
 * and gathers everything the panel writes to standard error into received, and Received reads that
 * log to check which commands the driver sent. WithWindows lets a test answer the message boxes
 * and setup dialog that the driver opens modally on this thread. Dispose disconnects, and kills
 * the panel only when one was started.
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
using ASCOM.GeminiAutoCover2;
using ASCOM.GeminiAutoCover2.Properties;
using ASCOM.Utilities;
using Xunit;

// The driver as a client creates it (by its ProgId), talking over a pseudo-terminal to the stand-in panel
// (bin/Devices.exe geminipanel <model>). Connect uses the port in Settings: auto search would probe every port
// of the machine, so it is left off here.
public class CoverCalibratorTests : IDisposable
{
    const string Port = "/tmp/ttyGeminiTest", ProgId = "ASCOM.GeminiAutoCover2.CoverCalibrator";
    readonly StringBuilder received = new StringBuilder();   // what the panel was sent
    /// <summary>
    /// Not readonly because Start assigns it; it stays null in tests that never start a panel,
    /// which Dispose checks.
    /// </summary>
    Process device;
    readonly CoverCalibrator panel;

    public CoverCalibratorTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Path.GetTempPath(), "GeminiAutoCover2Tests"));
        Settings.Default.isAutoSerch = false;
        Settings.Default.MyComPort = Port;
        // Presets are strings; the connect log expects each padded to three digits, so "5" goes
        // out as 005 and "50" as 050.
        Settings.Default.PresetA = "5";
        Settings.Default.PresetB = "50";
        Settings.Default.PresetC = "100";
        Settings.Default.PresetD = "150";
        Settings.Default.PresetE = "255";
        Settings.Default.BeepOff = true;
        Settings.Default.isHighBriMode = false;
        panel = (CoverCalibrator)DriverLoader.Create(ProgId);
    }

    void Start(string model)
    {
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        File.Delete(Port);
        device = new Process { StartInfo = new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Port + " EXEC:\"mono " + Path.Combine(root, "bin/Devices.exe") + " geminipanel " + model + "\"") { UseShellExecute = false, RedirectStandardError = true } };
        // The handler runs on another thread, hence the lock. Each line loses its "<-" marker and
        // is trimmed before it is appended with no separator, which is why expected logs run
        // together as ">T0#>Y0#...".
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
        // FindType still resolves the type afterwards without any profile entry.
        CoverCalibrator.RegisterASCOM(typeof(CoverCalibrator));
        using (var profile = new Profile { DeviceType = "CoverCalibrator" })
        {
            Assert.Equal("Gemini Motorized FlatPanel Device 2", profile.GetValue(ProgId, ""));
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
            f.Controls.Find("comboBoxComPort", true)[0].Text = "/tmp/ttyGeminiOther";
            ((NumericUpDown)f.Controls.Find("numPresetC", true)[0]).Value = 77;
            ((CheckBox)f.Controls.Find("chkBeepOff", true)[0]).Checked = false;
            ((Button)f.AcceptButton).PerformClick();
        }, panel.SetupDialog);
        using (var profile = new Profile { DeviceType = "CoverCalibrator" })
            Assert.Equal("/tmp/ttyGeminiOther", profile.GetValue(ProgId, "COM Port"));
        Assert.Equal("/tmp/ttyGeminiOther", Settings.Default.MyComPort);
        Assert.Equal("77", Settings.Default.PresetC);
        Assert.False(Settings.Default.BeepOff);
    }

    [Fact]
    public void ConnectsSetsUpThePanelAndMovesTheCover()
    {
        Start("std");
        panel.Connected = true;
        Assert.True(panel.Connected);
        Assert.Equal(CoverStatus.Closed, panel.CoverState);
        Assert.Equal(128, panel.Brightness);
        Assert.Contains(">T0#>Y0#>X005050100150255#", Received());   // beep off, normal mode, presets padded
        panel.OpenCover();
        Assert.Equal(CoverStatus.Open, panel.CoverState);
        Assert.True(panel.ReadAdcRaw());
        panel.Connected = false;
        Assert.False(panel.Connected);
        panel.Connected = true;                    // the port is opened again; the cover is read from the panel
        Assert.Equal(CoverStatus.Open, panel.CoverState);
        panel.CloseCover();
        Assert.Equal(CoverStatus.Closed, panel.CoverState);
    }

    [Fact]
    public void ReadsTheProPanelInItsOwnForm()
    {
        Start("pro");
        panel.Connected = true;
        panel.OpenCover();
        panel.CalibratorOn(10);
        panel.Connected = false;
        panel.Connected = true;
        Assert.Equal(CoverStatus.Open, panel.CoverState);   // status "0M1L2C"
        Assert.Equal(10, panel.Brightness);
        Assert.DoesNotContain(">A#", Received());           // no ready check on the Pro
    }

    [Fact]
    public void LeavesTheCoverAloneWhileItsPositionIsNotSet()
    {
        Start("std 402 unset");
        panel.Connected = true;
        // The handler closes every window the driver shows, so OpenCover can return with its
        // DriverException instead of waiting on a modal box.
        WithWindows(f => f.Close(), () => Assert.Throws<DriverException>(() => panel.OpenCover()));
        Assert.Equal(CoverStatus.Closed, panel.CoverState);   // not Moving for ever
        // Sends the open command straight to the panel with a 65000 ms timeout, bypassing
        // OpenCover; after reconnecting, CoverState reads the panel's new state.
        panel.GetResponse(">O#", 65000);                      // opened at the panel
        panel.Connected = false;
        panel.Connected = true;
        WithWindows(f => f.Close(), () => Assert.Throws<DriverException>(() => panel.CloseCover()));
        Assert.Equal(CoverStatus.Open, panel.CoverState);     // not Closed while it is open
        // The close command never reached the panel while the position was unset.
        Assert.DoesNotContain(">C#", Received());
    }

    [Fact]
    public void CalibratorSetsBrightnessAndTurnsOffOutOfRange()
    {
        Start("std");
        panel.Connected = true;
        panel.CalibratorOn(200);
        Assert.Equal(200, panel.Brightness);
        Assert.Equal("200", panel.GetResponse(">J#", 2000));
        // 256 is past the top of the range, so the calibrator switches off: both Brightness and
        // the panel's own reply read 0.
        panel.CalibratorOn(256);
        Assert.Equal(0, panel.Brightness);
        Assert.Equal("0", panel.GetResponse(">J#", 2000));
        panel.CalibratorOn(1);
        panel.CalibratorOff();
        Assert.Equal(0, panel.Brightness);
        // The log ends with the commands from the brightness query, CalibratorOn(1) and
        // CalibratorOff, in that order.
        Assert.EndsWith(">L#>B1#>D#>B0#", Received());
        Assert.Equal(CalibratorStatus.Ready, panel.CalibratorState);
    }

    [Fact]
    public void HaltActionsAndCommandsAreNotImplemented()
    {
        // No panel is started here: HaltCover and Action throw not-implemented without a
        // connection, while CommandString reports NotConnected.
        Assert.Throws<MethodNotImplementedException>(() => panel.HaltCover());
        Assert.Throws<ActionNotImplementedException>(() => panel.Action("open", ""));
        Assert.Throws<NotConnectedException>(() => panel.CommandString("x", true));
    }

    [Fact]
    public void LeavesAnotherDeviceAloneAndItsPortClosed()
    {
        Start("lite");
        // The "lite" model answers the identity query with a different name, so connecting throws
        // and the port is closed again.
        WithWindows(f => f.Close(), () => Assert.Throws<DriverException>(() => panel.Connected = true));
        Assert.False(panel.Connected);
        Assert.False(CoverCalibrator.trySerialPort.IsOpen);
        // The whole log is the identity query and its reply, so nothing else was sent to the other
        // device.
        Assert.Equal(">H#  -> *HGeminiFlatPanelLite#", Received());
    }

    [Fact]
    public void RefusesAPortThatDoesNotOpen()
    {
        Settings.Default.MyComPort = "/tmp/ttyGeminiNone";
        Assert.Throws<DriverException>(() => panel.Connected = true);
        Assert.False(panel.Connected);
    }

    [Fact]
    public void RefusesOldFirmware()
    {
        Start("std 401");
        var shown = new StringBuilder();
        // Records each window's title in the order shown, then closes it, so the connect attempt
        // can finish with its exception.
        WithWindows(f => { shown.Append(f.Text + ";"); f.Close(); },
            () => Assert.Equal("ERROR 01 Old firmware", Assert.Throws<DriverException>(() => panel.Connected = true).Message));
        Assert.Equal("Caution;Gemini flat panel;", shown.ToString());
        Assert.False(panel.Connected);
        // The refused connection also leaves the port closed.
        Assert.False(CoverCalibrator.trySerialPort.IsOpen);
    }
}
