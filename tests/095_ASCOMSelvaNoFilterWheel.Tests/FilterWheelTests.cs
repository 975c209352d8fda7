/*
 * Drives the SelvaNo filter wheel driver as clients would. Each test starts a fresh emulated wheel
 * that socat serves on a pseudo-terminal, then points FilterWheelHardware.comPort at it. The
 * static constructor gives the whole run a clean folder, setting the environment variables for the
 * ASCOM profile and logs before any driver code runs. The device's stderr collects in log, and
 * tests search it for the commands the driver sent. The setup test drives the dialog from a
 * background task while SetupDialog blocks the test thread.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using ASCOM;
using ASCOM.SelvaNo.FilterWheel;
using ASCOM.Utilities;
using Xunit;

// The served driver as a client creates it, over a pseudo-terminal to the stand-in wheel (bin/Devices.exe selvano);
// every instance shares the one static FilterWheelHardware, as the local server's clients do.
public class FilterWheelTests : IDisposable
{
    /// <summary>
    /// This is the fixed path of the pty link socat creates. The setup test expects this exact
    /// string stored as the COM port.
    /// </summary>
    const string Port = "/tmp/ttySelvaNoTest";
    static readonly string root = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "run");
    /// <summary>
    /// Filled from stderr on another thread, hence the lock when appending.
    /// </summary>
    readonly StringBuilder log = new StringBuilder();
    /// <summary>
    /// Set only by Wheel, and Dispose kills it, so every test must start its device through Wheel.
    /// </summary>
    Process device;

    static FilterWheelTests()
    {
        // Deleting the folder first keeps stored settings and logs from an earlier run out of the
        // assertions.
        if (Directory.Exists(root)) Directory.Delete(root, true);
        Directory.CreateDirectory(root);
        Environment.CurrentDirectory = root;    // the hardware's trace file is named without a folder
        // The profile and log locations point inside run once for the whole process, since every
        // test in the class shares them.
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(root, "profile"));
        Environment.SetEnvironmentVariable("ASCOM_LOGS", Path.Combine(root, "logs"));
    }

    // The stand-in wheel with these arguments, and a client's driver on it; the port as the setup dialog stores it.
    FilterWheel Wheel(string args)
    {
        // Walks up from the output folder until Robotics.slnx appears, to reach the folder holding
        // bin/Devices.exe.
        string top = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(top, "Robotics.slnx"))) top = Path.GetDirectoryName(top.TrimEnd('/'));
        // Removes the previous test's link, so the wait below only succeeds on the new one.
        File.Delete(Port);
        // socat makes a raw pty with echo off, links it at Port and runs the device under mono on
        // the other end. The args give the slot count and options such as calibrated.
        device = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Port + " EXEC:\"mono " + Path.Combine(top, "bin/Devices.exe") + " selvano " + args + "\"")
            { UseShellExecute = false, RedirectStandardError = true });
        device.ErrorDataReceived += (s, e) => { lock (log) log.AppendLine(e.Data); };
        device.BeginErrorReadLine();
        // Waits up to about 5 s for socat to create the link.
        for (int i = 0; i < 100 && !File.Exists(Port); i++) Thread.Sleep(50);
        var wheel = new FilterWheel();            // before the hardware class is first touched, as a client does
        // Every connect in the test uses this port until a test changes it, as the missing-port
        // test does.
        FilterWheelHardware.comPort = Port;
        return wheel;
    }

    public void Dispose()
    {
        // Killing and waiting lets the next test recreate the link at the same path.
        device.Kill();
        device.WaitForExit();
    }

    [Fact]
    public void ConnectCalibratesAnUncalibratedWheelThenItMoves()
    {
        // Nine slots, not marked calibrated, so connecting sends a calibrate command. Slots past
        // the seven named ones read as "Filter n".
        FilterWheel wheel = Wheel("9");
        wheel.Connected = true;
        Assert.Contains("<- A5-08-01-10-00-00-FF-FF-FF-FF-BC", log.ToString());     // calibrate
        Assert.Equal(new[] { "Luminance", "Red", "Green", "Blue", "H-a", "O-III", "S-II", "Filter 8", "Filter 9" }, wheel.Names);
        Assert.Equal(new int[9], wheel.FocusOffsets);
        // Positions are counted from 0 here, so 8 is the last of nine slots.
        Assert.Equal(0, wheel.Position);
        wheel.Position = 8;
        Assert.Equal(8, wheel.Position);
        wheel.Connected = false;
        Assert.False(wheel.Connected);
    }

    [Fact]
    public void TwoClientsShareTheLinkAndTheOtherSeesTheWheelTurn()
    {
        // b is made without Wheel, so it gets no device of its own and connects through the link a
        // opened.
        FilterWheel a = Wheel("7 calibrated"), b = new FilterWheel();
        a.Connected = true;
        b.Connected = true;
        // Setting Position blocks until the wheel arrives, so the move runs on a task. After 400
        // ms b still sees -1, which ASCOM uses for a moving wheel.
        Task move = Task.Run(() => a.Position = 4);
        Thread.Sleep(400);
        Assert.Equal(-1, b.Position);                 // busy
        move.Wait();
        Assert.Equal(4, b.Position);
        // After a disconnects, reading its own Position throws even though b still reads through
        // the same link.
        a.Connected = false;
        Assert.Equal(4, b.Position);                  // the link stays for b
        Assert.Throws<NotConnectedException>(() => a.Position);
        b.Connected = false;
        Assert.False(FilterWheelHardware.TryGetState(out _, out _, out _));   // the last one closed it
        // The calibrated argument means neither connect sends a calibration.
        Assert.DoesNotContain("calibrat", log.ToString());
    }

    [Fact]
    public void RefusesSlotsOutsideTheWheelAndAMissingPort()
    {
        FilterWheel wheel = Wheel("7 calibrated");
        // Names needs a connection, so it throws before Connected is set.
        Assert.Throws<NotConnectedException>(() => wheel.Names);
        wheel.Connected = true;
        // With 7 slots the valid range is 0 to 6. Both values are refused with no goto sent, and
        // the wheel stays at 0.
        Assert.Throws<InvalidValueException>(() => wheel.Position = 7);
        Assert.Throws<InvalidValueException>(() => wheel.Position = -1);
        Assert.Equal(0, wheel.Position);
        Assert.DoesNotContain("goto", log.ToString());
        wheel.Connected = false;

        // No device sits behind this path, so connect fails with a message naming the COM port and
        // Connected stays false.
        FilterWheelHardware.comPort = Port + "None";
        Assert.Contains("Cannot open COM port", Assert.Throws<NotConnectedException>(() => wheel.Connected = true).Message);
        Assert.False(wheel.Connected);
    }

    /// <summary>
    /// Looks for an open form by Name or by type name every 100 ms for 100 tries, about 10 s, and
    /// returns null if none appears.
    /// </summary>
    static Form Shown(string name)
    {
        for (int i = 0; i < 100; i++, Thread.Sleep(100))
        {
            Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Name == name || f.GetType().Name == name);
            if (form != null) return form;
        }
        return null;
    }

    [Fact]
    public void SetupDialogWorksTheWheelOnItsPortAndKeepsTheSettings()
    {
        FilterWheel wheel = Wheel("5");
        // SetupDialog shows the form modally on the test thread, so the user's actions come from a
        // task. Each one is marshalled onto the form's thread with Invoke.
        Task<string[]> user = Task.Run(() =>
        {
            Form form = Shown("SetupDialogForm");
            Control Find(string name) => form.Controls.Find(name, true)[0];
            // Sets the position box, clicks the button, and takes OK becoming enabled again as the
            // sign that the operation is done. It then returns the status label's text.
            string Press(string button, int position = 0)
            {
                form.Invoke((Action)(() =>
                {
                    ((NumericUpDown)Find("numericPosition")).Value = position;
                    ((Button)Find(button)).PerformClick();
                }));
                for (int i = 0; i < 100 && !(bool)form.Invoke((Func<bool>)(() => Find("cmdOK").Enabled)); i++) Thread.Sleep(100);
                return (string)form.Invoke((Func<string>)(() => Find("labelStatus").Text));
            }
            // The port is typed in first, so the dialog's buttons talk to this test's device.
            form.Invoke((Action)(() => Find("comboBoxComPort").Text = Port));
            // Moving to 5 on a 5-slot wheel is out of the 0 to 4 range, so the status shows the
            // error and the next move to 3 finds the wheel still there.
            var texts = new[] { Press("buttonRead"), Press("buttonMove", 3), Press("buttonCalibrate"), Press("buttonMove", 5), Press("buttonMove", 3), Press("buttonRead") };
            form.Invoke((Action)(() => { ((CheckBox)Find("chkTrace")).Checked = true; ((Button)Find("cmdOK")).PerformClick(); }));
            return texts;
        });
        wheel.SetupDialog();
        Assert.StartsWith("Not calibrated (taken as ", user.Result[0]);   // the slots cached, else 7
        Assert.Equal(new[] { "Not calibrated", "Calibrated.", "Position - '5' is an invalid value. The valid range is: 0 to 4.",
            "At position 3.", "5 slots; idle at position 3." }, user.Result.Skip(1));
        // OK stored the typed port and the trace checkbox as strings under the driver's ID.
        using (var profile = new Profile { DeviceType = "FilterWheel" })
        {
            Assert.Equal(Port, profile.GetValue("ASCOM.SelvaNo.FilterWheel", "COM Port"));
            Assert.Equal("True", profile.GetValue("ASCOM.SelvaNo.FilterWheel", "Trace Level"));
        }

        wheel.Connected = true;                       // settings are refused while connected
        // While the driver is connected, SetupDialog shows a message box instead of the form. The
        // task closes the box and checks that the setup form never opened.
        Task<bool> box = Task.Run(() =>
        {
            Form shown = Shown("MessageBoxForm");
            shown?.Invoke((Action)shown.Close);
            return shown != null && Application.OpenForms.Cast<Form>().All(f => f.Name != "SetupDialogForm");
        });
        wheel.SetupDialog();
        Assert.True(box.Result);
        // The position the dialog left the wheel at is what the connected driver reads.
        Assert.Equal(3, wheel.Position);
        wheel.Connected = false;
    }
}
