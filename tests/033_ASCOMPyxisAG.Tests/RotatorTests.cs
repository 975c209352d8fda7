/*
 * Exercises the PyxisAG rotator driver against Devices.exe pyxisag behind socat. The constructor
 * points ASCOM_PROFILE at a new Guid folder for each test. Connect stores the port and the
 * low-power setting before creating the driver and connecting it. Reconnect drops and reopens the
 * link so that Position reflects what the device reports. Dispose disconnects, stops socat and
 * deletes the Profile folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.PyxisAG;
using ASCOM.Utilities;
using Xunit;

// Every Rotator shares one link and the Profile is a process variable, so the tests run one after the other.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The rotator as a client creates it, on the stand-in rotator (bin/Devices.exe pyxisag, 200 degrees a second,
// starting at 45) behind a pseudo-terminal, with a fresh Profile.
public class RotatorTests : IDisposable
{
    const string Id = "ASCOM.PyxisAG.Rotator";
    /// <summary>
    /// The process id keeps concurrent test processes on distinct links; within one process the
    /// tests run one after another.
    /// </summary>
    readonly string port = "/tmp/ttyPyxisAG033Test" + Process.GetCurrentProcess().Id;
    /// <summary>
    /// A Guid folder per test instance, so no test sees values that another one stored.
    /// </summary>
    readonly string profile = Path.Combine(Path.GetTempPath(), "pyxisag-" + Guid.NewGuid());
    readonly Process socat;
    Rotator rotator;

    public RotatorTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        File.Delete(port);
        socat = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + port + " EXEC:\"mono " + Path.Combine(root, "bin/Devices.exe") + " pyxisag 200 45\"") { UseShellExecute = false });
        for (int i = 0; i < 100 && !File.Exists(port); i++) Thread.Sleep(50);
    }

    public void Dispose()
    {
        // A rotator is disconnected only if it was created and is connected.
        if (rotator != null && rotator.Connected) rotator.Connected = false;
        socat.Kill();
        socat.WaitForExit();
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }

    static void Store(string name, string value) => new Profile { DeviceType = "Rotator" }.WriteValue(Id, name, value);

    Rotator Connect(bool lowPower = false)
    {
        Store("COM Port", port);
        // Stored as True or False through bool.ToString.
        Store("Low Power Mode", lowPower.ToString());
        rotator = new Rotator { Connected = true };
        return rotator;
    }

    // What the rotator itself reports: a new link reads its position.
    float Reconnect()
    {
        rotator.Connected = false;
        rotator.Connected = true;
        return rotator.Position;
    }

    [Fact]
    public void SetupDialogStoresPortAndLowPowerMode()
    {
        Store("COM Port", "COM7");
        rotator = new Rotator();
        string shown = null;
        // A Windows Forms timer ticks on this thread's message loop, which the modal SetupDialog
        // runs, so the handler can work the dialog directly; it stops at the first visible form.
        var timer = new System.Windows.Forms.Timer { Interval = 100 };
        timer.Tick += (s, e) =>
        {
            Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            timer.Stop();
            var box = (ComboBox)form.Controls.Find("comboBoxComPort", true)[0];
            // The dialog shows the stored COM7, and its text is then replaced with the live port.
            shown = box.Text;
            box.Text = port;
            ((CheckBox)form.Controls.Find("chkLowPower", true)[0]).Checked = true;
            ((Button)form.Controls.Find("cmdOK", true)[0]).PerformClick();
        };
        timer.Start();
        rotator.SetupDialog();
        Assert.Equal("COM7", shown);
        var stored = new Profile { DeviceType = "Rotator" };
        Assert.Equal(port, stored.GetValue(Id, "COM Port"));
        Assert.Equal("True", stored.GetValue(Id, "Low Power Mode"));
        rotator.Connected = true;                       // the stored port links
        Assert.Equal(45f, rotator.Position);
    }

    [Fact]
    public void ConnectReadsThePositionAndDisconnectEndsTheLink()
    {
        Connect();
        Assert.True(rotator.Connected);
        Assert.Equal(45f, rotator.Position);
        Assert.Equal(45f, rotator.TargetPosition);
        rotator.Connected = false;
        Assert.False(rotator.Connected);
        Assert.Throws<NotConnectedException>(() => rotator.Position);
    }

    [Fact]
    public void MoveIsRelativeAndWrapsPast360()
    {
        Connect();
        rotator.Move(-60);
        // 45 - 60 = -15 wraps to 345, and 345 + 30 = 375 wraps to 15.
        Assert.Equal(345f, rotator.Position);
        rotator.Move(30);
        Assert.Equal(15f, rotator.Position);
        Assert.Equal(15f, Reconnect());
    }

    [Fact]
    public void MoveAbsoluteTakesAnyAngleAndSendsWholeDegrees()
    {
        Connect();
        rotator.MoveAbsolute(-20.4f);
        // -20.4 plus 360 gives 339.6. Position keeps the exact angle, while the device receives
        // the whole degree 340; 339.9 rounds to the same 340, so the reconnect reads 340.
        Assert.Equal(339.6f, rotator.Position, 3);
        Assert.Equal(339.6f, rotator.TargetPosition, 3);
        rotator.MoveAbsolute(339.9f);                   // the same whole degree: nothing sent
        Assert.Equal(339.9f, rotator.Position, 3);
        Assert.Equal(340f, Reconnect());
    }

    [Fact]
    public void IsMovingWhileAMoveRuns()
    {
        Connect();
        // From 45 to 225 is 180 degrees at 200 degrees a second, 0.9 s, so the move is still
        // running at 300 ms.
        var move = new Thread(() => rotator.MoveAbsolute(225));   // 180 degrees: 0.9 s
        move.Start();
        Thread.Sleep(300);
        Assert.True(rotator.IsMoving);
        Assert.Equal(225f, rotator.Position);           // waits for the move
        move.Join();
        Assert.False(rotator.IsMoving);
    }

    [Fact]
    public void LowPowerModeWakesTheSleepingRotatorForEachMove()
    {
        Connect(lowPower: true);
        // Two relative moves of 10 from 45 leave the rotator at 65, which a later link reads back.
        rotator.Move(10);
        rotator.Move(10);
        rotator.Connected = false;
        Connect();                                      // left asleep: the link wakes it first
        Assert.Equal(65f, rotator.Position);
    }

    [Fact]
    public void AWrongPortFailsAsDriverException()
    {
        // A path with no link behind it: the connect throws DriverException and the rotator stays
        // disconnected, so Move then throws NotConnectedException.
        Store("COM Port", port + "x");
        rotator = new Rotator();
        Assert.Throws<DriverException>(() => rotator.Connected = true);
        Assert.False(rotator.Connected);
        Assert.Throws<NotConnectedException>(() => rotator.Move(10));
    }
}
