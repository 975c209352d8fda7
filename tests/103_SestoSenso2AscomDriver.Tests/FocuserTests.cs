using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.Utilities;
using SestoSenso2AscomDriver;
using Xunit;

// The driver keeps its port and settings in static fields, so the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The driver as a client creates it, over a pseudo-terminal to the stand-in JSON focuser (bin/Devices.exe
// arcoesatto), with its settings in a Profile folder of the test's own. The driver takes "COMn" names only:
// COM103 opens /dev/ttyUSB102.
public class FocuserTests : IDisposable
{
    const string Link = "/dev/ttyUSB102", Port = "COM103";
    readonly string profile = Path.Combine(Path.GetTempPath(), "103_" + Guid.NewGuid().ToString("N"));
    Process device;
    Focuser focuser;

    public FocuserTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        Store("COM Port", Port);
    }

    void Start(params string[] state)
    {
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        File.Delete(Link);
        device = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Link + " EXEC:\"mono " +
            Path.Combine(root, "bin/Devices.exe") + " arcoesatto " + string.Join(" ", state) + "\"") { UseShellExecute = false, RedirectStandardError = true });
        for (int i = 0; i < 100 && !File.Exists(Link); i++) Thread.Sleep(50);
    }

    public void Dispose()
    {
        // Released as a client does, connected or not: Dispose closes the port and stops the reader.
        if (focuser != null) focuser.Dispose();
        if (device != null) { device.Kill(); device.WaitForExit(); }
        File.Delete(Link);
        Directory.Delete(profile, true);
    }

    static void Store(string name, string value)
    {
        using (var p = new Profile { DeviceType = "Focuser" }) p.WriteValue("SestoSenso2AscomDriver.Focuser", name, value);
    }

    static string Stored(string name)
    {
        using (var p = new Profile { DeviceType = "Focuser" }) return p.GetValue("SestoSenso2AscomDriver.Focuser", name);
    }

    // The driver learns the position and the motion from its poll, once a second.
    static void WaitFor(Func<bool> done)
    {
        for (int i = 0; i < 100 && !done(); i++) Thread.Sleep(100);
    }

    [Fact]
    public void ConnectsMovesHaltsAndDisconnects()
    {
        Start("MOT1.ABS_POS_STEP=20000", "EXT_T=14.25");
        focuser = new Focuser();
        Assert.Throws<NotConnectedException>(() => focuser.CommandString("x", true));
        focuser.Connected = true;
        Assert.True(focuser.Connected);
        Assert.Equal(60000, focuser.MaxStep);           // the calibrated travel, CAL_MAXPOS - CAL_MINPOS
        Assert.Equal(14.25, focuser.Temperature);
        Assert.Equal(20000, focuser.Position);
        var second = new Focuser();                     // another client's driver leaves this one its port and log

        focuser.Move(30000);
        WaitFor(() => focuser.IsMoving);                // a status polled before the move may still say stopped
        Assert.True(focuser.IsMoving);
        WaitFor(() => focuser.Position == 30000 && !focuser.IsMoving);
        Assert.Equal(30000, focuser.Position);
        Assert.False(focuser.IsMoving);

        focuser.Move(50000);
        WaitFor(() => focuser.Position > 32000);
        focuser.Halt();
        Thread.Sleep(1500);
        WaitFor(() => !focuser.IsMoving);
        int halted = focuser.Position;
        Assert.InRange(halted, 32001, 49999);
        Thread.Sleep(1500);
        Assert.Equal(halted, focuser.Position);

        second.Dispose();
        focuser.Connected = false;
        Assert.False(focuser.Connected);
    }

    [Fact]
    public void APortThatDoesNotOpenLeavesItDisconnected()
    {
        File.Delete(Link);
        focuser = new Focuser();
        focuser.Connected = true;                      // nothing on the port: three tries fail
        Assert.False(focuser.Connected);
        Start("MOT1.ABS_POS_STEP=777");
        focuser.Connected = true;
        WaitFor(() => focuser.Position == 777);
        Assert.Equal(777, focuser.Position);
    }

    [Fact]
    public void SetupPicksThePortThatTheNextConnectOpens()
    {
        Store("COM Port", "COM1");
        Start("MOT1.ABS_POS_STEP=4321");
        focuser = new Focuser();
        string[] listed = null;
        On<SetupDialogForm>(form =>
        {
            var ports = Find<ComboBox>(form, "ComPortCombo");
            listed = ports.Items.Cast<string>().ToArray();
            ports.SelectedItem = Port;
            Find<CheckBox>(form, "LogCheck").Checked = true;
            Find<Button>(form, "OkButton").PerformClick();
        });
        focuser.SetupDialog();
        Assert.Contains(Port, listed);
        Assert.Equal(Port, Stored("COM Port"));
        Assert.Equal("True", Stored("Log Enabled"));

        On<SetupDialogForm>(form =>
        {
            Find<CheckBox>(form, "LogCheck").Checked = false;
            Find<Button>(form, "CancelCmdButton").PerformClick();
        });
        focuser.SetupDialog();
        Assert.Equal("True", Stored("Log Enabled"));

        focuser.Connected = true;                      // the same driver, on the port chosen
        WaitFor(() => focuser.Position == 4321);
        Assert.Equal(4321, focuser.Position);
    }

    [Fact]
    public void ReportsAnUncalibratedTravelAndWhatItDoesNotDo()
    {
        Store("Log Enabled", "sometimes");            // not a flag: no log
        Start("MOT1.CAL_MAXPOS=0");
        focuser = new Focuser();
        Assert.False(Focuser.traceEnabled);
        focuser.Connected = true;
        Assert.Equal(0, focuser.MaxStep);
        Assert.False(focuser.TempCompAvailable);
        Assert.Throws<PropertyNotImplementedException>(() => focuser.TempComp = true);
        Assert.Throws<MethodNotImplementedException>(() => focuser.CommandString("x", true));
        focuser.Connected = false;

        Store("COM Port", Link);                       // the driver takes COM names only
        Assert.Throws<FormatException>(() => new Focuser());
    }

    // Runs what the test does with the window of type T once it shows, on the window's own thread.
    static void On<T>(Action<T> act) where T : Form
    {
        EventHandler idle = null;
        idle = (s, e) =>
        {
            T form = Application.OpenForms.OfType<T>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            Application.Idle -= idle;
            try { act(form); }
            finally { if (!form.IsDisposed && form.Visible) form.Close(); }
        };
        Application.Idle += idle;
    }

    static T Find<T>(Form form, string name) where T : Control => (T)form.Controls.Find(name, true)[0];
}
