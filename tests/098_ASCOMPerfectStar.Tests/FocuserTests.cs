/*
 * Tests the PerfectStar focuser driver on an emulated controller, which socat links into a fresh
 * folder that HID_DEVICES points at. The link is named by the vendor and product IDs the driver
 * looks for. The constructor clears that folder and resets setPosition, which an earlier setup
 * dialog may have left set. Start launches the device with its options and creates the Focuser.
 * The device logs what it receives on stderr, and Logged waits for the text a test expects.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.PerfectStar;
using ASCOM.Utilities;
using Xunit;

// The driver as a client creates it, on the stand-in controller (bin/Devices.exe perfectstar) that socat links as the
// device file where the hid and setupapi stand-ins look ($HID_DEVICES).
public class FocuserTests : IDisposable
{
    /// <summary>
    /// Shared by every test in the process, so the constructor deletes it first.
    /// </summary>
    static readonly string Folder = Path.Combine(Path.GetTempPath(), "hid098tests" + Process.GetCurrentProcess().Id);
    static readonly string Link = Path.Combine(Folder, "04d8_f812");
    readonly List<string> log = new List<string>();
    Process device;
    Focuser focuser;

    public FocuserTests()
    {
        if (Directory.Exists(Folder)) Directory.Delete(Folder, true);
        Directory.CreateDirectory(Folder);
        Environment.SetEnvironmentVariable("HID_DEVICES", Folder);
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Folder, "profile"));
        Focuser.setPosition = false;    // the driver's fields are shared by the process, as the dialog leaves them
    }

    public void Dispose()
    {
        // Disconnecting before the kill lets the driver send its position while the device is
        // still there.
        focuser.Connected = false;
        // The device may have exited already, and it is null in the test that never starts one.
        if (device != null && !device.HasExited) device.Kill();
        device?.WaitForExit();
        Directory.Delete(Folder, true);
    }

    void Start(string args)
    {
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        device = new Process { StartInfo = new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Link + " EXEC:\"mono " + Path.Combine(root, "bin/Devices.exe") + " perfectstar " + args + "\"") { UseShellExecute = false, RedirectStandardError = true } };
        device.ErrorDataReceived += (s, e) => { lock (log) if (e.Data != null) log.Add(e.Data); };
        device.Start();
        device.BeginErrorReadLine();
        // Waits up to about 5 s for the link, since the Focuser looks in the folder when it
        // connects.
        for (int i = 0; i < 100 && !File.Exists(Link); i++) Thread.Sleep(50);
        focuser = new Focuser();
    }

    /// <summary>The device's last log line, once it holds the text.</summary>
    string Logged(string text)
    {
        // Tries 40 times 50 ms apart, about 2 s. If the text never shows, it returns the last line
        // anyway, so the failure shows what was logged.
        for (int i = 0; i < 40; i++, Thread.Sleep(50))
            lock (log) if (log.Count > 0 && log.Last().Contains(text)) return log.Last();
        lock (log) return log.LastOrDefault();
    }

    int WaitForStop()
    {
        // Polls every 50 ms for up to about 5 s, then reads the position whether or not the
        // focuser has stopped.
        for (int i = 0; i < 100 && focuser.IsMoving; i++) Thread.Sleep(50);
        return focuser.Position;
    }

    [Fact]
    public void ConnectsSendsSettingsMovesHaltsAndStoresThePosition()
    {
        Start("pos=4000");
        focuser.Connected = true;
        Assert.True(focuser.Connected);
        Assert.Contains("Controller version 2.6", focuser.DriverInfo);
        // These are the settings the driver sends on connect, as the device logs them.
        Assert.Contains("max 100000, period 40, backlash 1, coefficient 10, hysteresis 0.2, polarity False", Logged("max 100000"));
        Assert.Equal(4000, focuser.Position);

        focuser.Move(5000);
        Assert.True(focuser.IsMoving);
        Assert.Equal(5000, WaitForStop());
        // The move back to 0 is halted after 200 ms, so the position lands between 0 and 5000,
        // excluding both.
        focuser.Move(0);
        Thread.Sleep(200);
        focuser.Halt();
        Assert.False(focuser.IsMoving);
        int halted = focuser.Position;
        Assert.InRange(halted, 1, 4999);
        // 100001 is one past the max of 100000 the driver sent.
        Assert.Throws<InvalidValueException>(() => focuser.Move(100001));

        focuser.Connected = false;
        // Disconnecting stores the halted position in the controller.
        Assert.Contains("stored " + halted, Logged("stored " + halted));
    }

    [Fact]
    public void ReadsTemperatureBelowZeroAndSwitchesCompensation()
    {
        Start("temp=-5.5");
        focuser.Connected = true;
        Assert.Equal(-5.5, focuser.Temperature);
        // tempCompAvailable is static, so once set true here it stays true for later tests in the
        // same process.
        Assert.Throws<PropertyNotImplementedException>(() => focuser.TempComp = true);   // not available by default
        Focuser.tempCompAvailable = true;
        focuser.TempComp = true;
        Assert.True(focuser.TempComp);
        Assert.Contains("compensation True", Logged("compensation True"));
    }

    [Fact]
    public void RefusesMovesWhenLockedAndHasNoTemperatureWithoutSensor()
    {
        // temp=none gives a device without a sensor, and locked makes it refuse moves.
        Start("temp=none locked");
        focuser.Connected = true;
        Assert.Throws<ASCOM.InvalidOperationException>(() => focuser.Move(100));
        Assert.Throws<PropertyNotImplementedException>(() => focuser.Temperature);
        focuser.Connected = false;
        lock (log) Assert.DoesNotContain(log, l => l.StartsWith("<- 70"));   // a locked unit keeps its stored position
    }

    [Fact]
    public void SetupDialogSavesAndSendsTheSettings()
    {
        Start("");
        focuser.Connected = true;
        // A WinForms timer ticks on the message loop that the modal dialog runs, so the controls
        // are changed on their own thread.
        var timer = new System.Windows.Forms.Timer { Interval = 100 };
        timer.Tick += (s, e) =>
        {
            Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            timer.Stop();
            var numbers = form.Controls.OfType<NumericUpDown>().ToArray();   // max, step size, period, backlash, coefficient, hysteresis, position
            numbers[0].Value = 60000; numbers[3].Value = -12; numbers[4].Value = -3.5m; numbers[6].Value = 12345;
            // Checking Set position sends the position box's value as well, so Position reads
            // 12345 afterwards.
            form.Controls.OfType<CheckBox>().First(c => c.Text == "Set position").Checked = true;
            form.AcceptButton.PerformClick();
        };
        timer.Start();
        focuser.SetupDialog();
        Assert.Equal(12345, focuser.Position);
        // OK sends the new settings to the connected device and saves MaxPosition in the profile.
        Assert.Contains("max 60000, period 40, backlash -12, coefficient -3.5", Logged("max 60000"));
        using (var profile = new Profile { DeviceType = "Focuser" })
            Assert.Equal("60000", profile.GetValue("ASCOM.PerfectStar.Focuser", "MaxPosition", string.Empty, ""));
    }

    [Fact]
    public void StaysDisconnectedWithoutItsDevice()
    {
        // Only the vendor part of this name matches, so the driver must not take it for its
        // device. Connecting then leaves Connected false without throwing.
        File.WriteAllText(Path.Combine(Folder, "04d8_0001"), "");   // another device of the vendor
        focuser = new Focuser();
        focuser.Connected = true;
        Assert.False(focuser.Connected);
        Assert.Throws<NotConnectedException>(() => focuser.Position);
    }
}
