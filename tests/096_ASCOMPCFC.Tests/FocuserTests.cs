/*
 * Runs the PCFC focuser driver against an emulated controller, which socat exposes as a file in a
 * per-test folder that HID_DEVICES points at. Each test writes settings with Store before creating
 * the Focuser. It then checks either what the driver wrote back to the profile or the reports the
 * controller logged on stderr. Setup hooks Application.Idle so the test's actions run once the
 * dialog is visible, and rethrows any failure after SetupDialog returns. Dispose disconnects,
 * kills the device and removes the folder.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.PCFC;
using ASCOM.Utilities;
using Xunit;

// The driver as a client creates it, on the stand-in controller (bin/Devices.exe pcfc) that socat links as the PCFC's
// hidraw-like device file where the HidLibrary stand-in looks ($HID_DEVICES); the setup dialog as SetupDialog opens
// it, the user's choices going in on the dialog's own thread. Each test has a Profile of its own.
public class FocuserTests : IDisposable
{
    /// <summary>
    /// Numbers each instance so folders of tests in one process never collide. The process ID keeps
    /// separate runs apart as well.
    /// </summary>
    static int count;
    readonly string folder = Path.Combine(Path.GetTempPath(), "pcfc096tests" + Process.GetCurrentProcess().Id + "_" + ++count);
    readonly Process device;
    readonly List<string> log = new List<string>();
    readonly Profile profile = new Profile { DeviceType = "Focuser" };
    Focuser focuser;

    public FocuserTests()
    {
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        Directory.CreateDirectory(folder);
        // The driver's device lookup sees only this folder, so only this test's controller can be
        // found.
        Environment.SetEnvironmentVariable("HID_DEVICES", folder);
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(folder, "profile"));
        // The file name joins the vendor and product IDs with an underscore, the form the driver
        // searches for.
        string link = Path.Combine(folder, "1209_0001");
        device = new Process { StartInfo = new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + link + " EXEC:\"mono " + Path.Combine(root, "bin/Devices.exe") + " pcfc\"") { UseShellExecute = false, RedirectStandardError = true } };
        // A null Data marks the end of the stream and is skipped.
        device.ErrorDataReceived += (s, e) => { lock (log) if (e.Data != null) log.Add(e.Data); };
        device.Start();
        device.BeginErrorReadLine();
        // Waits up to about 5 s for socat's link before any driver code looks for it.
        for (int i = 0; i < 100 && !File.Exists(link); i++) Thread.Sleep(50);
    }

    public void Dispose()
    {
        // Disconnecting before the device is killed lets the driver write its last position back
        // to the profile.
        if (focuser != null) focuser.Connected = false;
        device.Kill();
        device.WaitForExit();
        Directory.Delete(folder, true);
    }

    /// <summary>
    /// Writes name/value pairs into one subkey. The empty subkey holds Interface Type, and each
    /// interface (PCFC, PCFC2) keeps its own values under its name.
    /// </summary>
    void Store(string subKey, params string[] nameValues)
    {
        for (int i = 0; i < nameValues.Length; i += 2) profile.WriteValue(Focuser.driverID, nameValues[i], nameValues[i + 1], subKey);
    }

    string Stored(string name, string subKey) => profile.GetValue(Focuser.driverID, name, subKey);

    // The reports that the controller got, as "<- 00-4F-...", with what it then held.
    string[] Reports()
    {
        // Gives the device time to log what it received before the list is copied.
        Thread.Sleep(200);
        lock (log) return log.ToArray();
    }

    int WaitForStop()
    {
        // Polls every 100 ms for up to about 10 s and returns the position even if the focuser is
        // still moving, so a stuck move fails on the value.
        for (int i = 0; i < 100 && focuser.IsMoving; i++) Thread.Sleep(100);
        return focuser.Position;
    }

    void Setup(Action<Form> act)
    {
        Exception failure = null;
        EventHandler idle = null;
        // Runs once: on the first idle event that finds a visible dialog, it unhooks itself so
        // later idle events do nothing.
        idle = (s, e) =>
        {
            Form form = Application.OpenForms.OfType<SetupDialogForm>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            Application.Idle -= idle;
            try { act(form); }
            catch (Exception ex) { failure = ex; form.Close(); }
        };
        Application.Idle += idle;
        focuser.SetupDialog();
        if (failure != null) throw failure;
    }

    /// <summary>
    /// Searches nested controls too, and throws if no control has the name.
    /// </summary>
    static T Find<T>(Form form, string name) where T : Control => (T)form.Controls.Find(name, true)[0];

    [Fact]
    public void SetupSwitchesTheInterfaceAndKeepsEachVariantsValues()
    {
        // These values exist only under PCFC2. The dialog opens on PCFC and must load them when
        // the interface is switched.
        Store("PCFC2", "Motor Speed", "40", "Relative", "False", "Position", "700");
        focuser = new Focuser();
        decimal shown = 0;
        Setup(f =>
        {
            // Read before the switch, so this comes from PCFC, which has nothing stored.
            shown = Find<NumericUpDown>(f, "numericMotorSpeed").Value;            // PCFC's default
            Find<RadioButton>(f, "radioButtonFCUSB2").Checked = true;
            Assert.Equal(40, Find<NumericUpDown>(f, "numericMotorSpeed").Value);
            Assert.True(Find<RadioButton>(f, "radioButtonAbsolute").Checked);
            Assert.Equal(700, Find<NumericUpDown>(f, "numericPosition").Value);
            Find<NumericUpDown>(f, "numericMaxStep").Value = 20000;
            // Max Increment is capped at Max Step, so the 30000 shows as 20000.
            Find<NumericUpDown>(f, "numericMaxIncrement").Value = 30000;            // more than Max Step
            Assert.Equal(20000, Find<NumericUpDown>(f, "numericMaxIncrement").Value);
            Find<RadioButton>(f, "radioButtonPWM1x").Checked = true;
            Find<Button>(f, "cmdOK").PerformClick();
        });
        Assert.Equal(255, shown);
        // OK saved the interface at the top level and every PCFC2 value under PCFC2, while PCFC
        // kept its 255.
        Assert.Equal("PCFC2", Stored("Interface Type", ""));
        Assert.Equal(new[] { "40", "20000", "20000", "1", "700" }, new[] { "Motor Speed", "Max Step", "Max Increment", "PWM Frequency", "Position" }.Select(n => Stored(n, "PCFC2")));
        Assert.Equal("255", Stored("Motor Speed", "PCFC"));

        // Cancel must drop both the interface switch and the speed edit, so nothing is written and
        // the driver keeps PCFC2's speed of 40.
        Setup(f =>
        {
            Find<RadioButton>(f, "radioButtonFCUSB").Checked = true;
            Find<NumericUpDown>(f, "numericMotorSpeed").Value = 90;
            Find<Button>(f, "cmdCancel").PerformClick();
        });
        Assert.Equal("PCFC2", Stored("Interface Type", ""));
        Assert.Equal("255", Stored("Motor Speed", "PCFC"));
        Assert.Equal(40, Focuser.speed);                                           // the dialog's edits dropped
        Assert.True(focuser.Absolute);
    }

    [Fact]
    public void ConnectsAndMovesAnAbsoluteFocuserKeepingItsPosition()
    {
        // Absolute at 1000, reversed, speed 200 and LED off. These settings appear in the first
        // reports sent on connect.
        Store("PCFC", "Relative", "False", "Position", "1000", "Reversed", "True", "Motor Speed", "200", "LED Enabled", "False");
        focuser = new Focuser();
        focuser.Connected = true;
        Assert.Equal(1000, focuser.Position);
        // Move returns at once, and IsMoving stays true until the focuser arrives.
        focuser.Move(3000);
        Assert.True(focuser.IsMoving);
        Assert.Equal(3000, WaitForStop());
        focuser.Move(500);
        Assert.Equal(500, WaitForStop());
        focuser.Connected = false;
        // Disconnecting wrote the last position back under PCFC.
        Assert.Equal("500", Stored("Position", "PCFC"));
        // Settings come first, then each move as a step count from where the focuser stood: 3000 -
        // 1000 = 2000 and 3000 - 500 = 2500.
        string[] reports = Reports();
        Assert.StartsWith("<- 00-46-03-", reports[0]);                             // PWM 16x, speed 200, LED off
        Assert.StartsWith("<- 00-53-C8-", reports[1]);
        Assert.StartsWith("<- 00-4C-00-", reports[2]);
        Assert.StartsWith("<- 00-49-00-00-07-D0", reports[3]);                      // out 2000, reversed: in
        Assert.Contains(reports, r => r.StartsWith("<- 00-4F-00-00-09-C4"));       // in 2500: out
    }

    [Fact]
    public void HaltKeepsWhereTheMotorStopped()
    {
        Store("PCFC", "Relative", "False", "Position", "0", "Motor Speed", "50");   // 2000 steps a second
        focuser = new Focuser();
        focuser.Connected = true;
        // 90000 steps at 2000 a second takes 45 s, so Halt lands mid-move. Position keeps where
        // the motor stopped, strictly between start and target.
        focuser.Move(90000);
        Thread.Sleep(500);
        focuser.Halt();
        Assert.False(focuser.IsMoving);
        Assert.InRange(focuser.Position, 1, 89999);
    }

    [Fact]
    public void RelativeMovesAndTheLimitsOfAMove()
    {
        // No Relative value is stored, so the focuser comes up relative, and Position and StepSize
        // are not implemented.
        Store("PCFC", "Max Increment", "5000", "Max Step", "8000");
        focuser = new Focuser();
        focuser.Connected = true;
        Assert.False(focuser.Absolute);
        Assert.Throws<PropertyNotImplementedException>(() => focuser.Position);
        Assert.Throws<PropertyNotImplementedException>(() => focuser.StepSize);
        // A negative relative move goes in 1200 steps, within Max Increment 5000. 5001 is one over
        // that limit and is refused.
        focuser.Move(-1200);
        Assert.Throws<InvalidValueException>(() => focuser.Move(5001));
        Assert.Contains(Reports(), r => r.StartsWith("<- 00-49-00-00-04-B0"));       // in 1200
        focuser.Connected = false;

        Store("PCFC", "Relative", "False", "Position", "1000");
        focuser = new Focuser();
        focuser.Connected = true;
        // In absolute mode Move takes a target position, and neither refused move changes the
        // 1000.
        Assert.Throws<InvalidValueException>(() => focuser.Move(8001));            // beyond Max Step
        Assert.Throws<InvalidValueException>(() => focuser.Move(7000));            // 6000 out, more than Max Increment
        Assert.Equal(1000, focuser.Position);
    }

    [Fact]
    public void ConnectFindsOnlyTheChosenInterface()
    {
        // Only PCFC2 is chosen but a PCFC controller is attached, so connect finds nothing and
        // throws. Later calls then fail for lack of a connection.
        Store("", "Interface Type", "PCFC2");
        focuser = new Focuser();
        Assert.Throws<NotConnectedException>(() => focuser.Connected = true);
        Assert.False(focuser.Connected);
        Assert.Throws<NotConnectedException>(() => focuser.Move(10));
    }
}
