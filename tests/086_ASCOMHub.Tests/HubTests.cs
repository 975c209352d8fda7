using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.Hub;
using ASCOM.Utilities;
using Xunit;
using static Modal;

// The hub as a client creates it, in front of two real SafetyMonitor drivers of the project that it finds by their
// ProgIDs: 001's ELVERIX, reading a copy of stubs/Devices/ELVERIX/clear.dat, and 014's cloud sensor, talking to the
// stand-in bcsiii over a pseudo-terminal. The hub lists the drivers the Profile knows when it is first used, so
// both are entered in one Profile for the whole run; each test enters the hub's rows as its setup dialog leaves them.
public class HubTests : IDisposable
{
    const string Elverix = "ASCOM.ELVERIX.SafetyMonitor", Bcsiii = "ASCOM.SolsaVex.BCSIIISerial.SafetyMonitor";
    static readonly string root = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "run");
    readonly string port = Path.Combine(root, "tty" + Guid.NewGuid().ToString("N"));
    SafetyMonitor hub;
    Process sensor;

    static HubTests()
    {
        if (Directory.Exists(root)) Directory.Delete(root, true);               // an earlier run's Profile
        Directory.CreateDirectory(root);
        File.Copy(Path.Combine(Repo, "stubs/Devices/ELVERIX/clear.dat"), root + "/clear.dat");
        File.SetLastWriteTime(root + "/clear.dat", DateTime.Now);
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", root + "/profile");
        Environment.SetEnvironmentVariable("ASCOM_LOGS", root + "/logs");
        using (var p = new Profile { DeviceType = "SafetyMonitor" })
        {
            p.WriteValue(Elverix, "SLD File", root + "/clear.dat");
            p.WriteValue(Elverix, "Max Diff Secs", "3600");
            p.WriteValue(Bcsiii, "COM Port", "");
        }
    }

    static string Repo
    {
        get
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(dir, "Robotics.slnx"))) dir = Path.GetDirectoryName(dir.TrimEnd('/'));
            return dir;
        }
    }

    public void Dispose()
    {
        if (hub != null) hub.Connected = false;
        Stop();
    }

    // Enters the hub's rows (ProgID, state, ...) in the Profile and creates the hub, which reads them.
    static SafetyMonitor Hub(params string[] rows)
    {
        using (var p = new Profile { DeviceType = "SafetyMonitor" })
        {
            p.Unregister(SafetyMonitor.driverID);
            p.WriteValue(SafetyMonitor.driverID, SafetyMonitor.numActiveProfileName, (rows.Length / 2).ToString());
            for (int i = 0; i < rows.Length / 2; i++)
            {
                p.WriteValue(SafetyMonitor.driverID, "ProgID", rows[2 * i], i.ToString());
                p.WriteValue(SafetyMonitor.driverID, "State", rows[2 * i + 1], i.ToString());
            }
        }
        return new SafetyMonitor();
    }

    // Starts the cloud sensor with the weather given as name=value, at the port that 014's driver reads.
    void Start(string weather)
    {
        Stop();
        sensor = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + port + " EXEC:\"mono " + Repo + "/bin/Devices.exe bcsiii BCS3-0086 " + weather + "\"") { UseShellExecute = false });
        for (int i = 0; i < 100 && !File.Exists(port); i++) Thread.Sleep(50);
        using (var p = new Profile { DeviceType = "SafetyMonitor" }) p.WriteValue(Bcsiii, "COM Port", port);
    }

    void Stop()
    {
        if (sensor == null) return;
        sensor.Kill();
        sensor.WaitForExit();
        File.Delete(port);
        sensor = null;
    }

    // Opens the hub's setup dialog as a client does, and works it.
    void Setup(Action<Form> act)
    {
        Exception failure = null;
        WhenShown(f => f is SetupDialogForm, f =>
        {
            try { act(f); }
            catch (Exception ex) { failure = ex; f.Close(); }
        });
        hub.SetupDialog();
        if (failure != null) throw failure;
    }

    // Waits, with the dialog's messages going, until the status timer has painted the colour.
    static Color Painted(Form f, string name, Color color)
    {
        Control c = Find<Control>(f, name);
        for (int i = 0; i < 100 && c.BackColor != color; i++)
        {
            Application.DoEvents();
            Thread.Sleep(50);
        }
        return c.BackColor;
    }

    [Fact]
    public void SetupChoosesSetsUpAndConnectsRowsAndOkHandsThemToTheHub()
    {
        hub = Hub();
        Setup(f =>
        {
            Find<ComboBox>(f, "comBox0").SelectedIndex = 1;
            Find<Button>(f, "cmdCancel").PerformClick();
        });
        Assert.Equal(0, SafetyMonitor.numActiveComboBoxes);             // Cancel keeps the hub as it was
        Setup(f =>
        {
            Assert.Empty(f.Controls.Find("comBox2", true));                 // one row for each other monitor
            Assert.Equal(new[] { "", Elverix, Bcsiii }, Find<ComboBox>(f, "comBox1").Items.Cast<string>());
            Find<ComboBox>(f, "comBox0").SelectedIndex = 1;
            Assert.False(Find<Button>(f, "conBut0").Enabled);               // not before its setup
            Assert.Equal("This driver is already selected!", MessageOf(() => Find<ComboBox>(f, "comBox1").SelectedIndex = 1));
            Assert.Equal(0, Find<ComboBox>(f, "comBox1").SelectedIndex);
            WhenShown(d => d.Name == "SetupDialogForm" && !(d is SetupDialogForm), d => Find<Button>(d, "OK_Button").PerformClick());
            Find<Button>(f, "setBut0").PerformClick();
            Assert.NotEqual(Color.Black, Painted(f, "isSafePanel", Color.Black));   // set up, not connected: not counted
            Find<Button>(f, "conBut0").PerformClick();
            Assert.False(Find<ComboBox>(f, "comBox0").Enabled);
            Assert.Equal(Color.Lime, Painted(f, "isSafeLED0", Color.Lime));
            Assert.Equal(Color.Lime, Painted(f, "isSafePanel", Color.Lime));
            Find<Button>(f, "okBut").PerformClick();
        });
        using (var p = new Profile { DeviceType = "SafetyMonitor" })
        {
            Assert.Equal("2", p.GetValue(SafetyMonitor.driverID, SafetyMonitor.numActiveProfileName));
            Assert.Equal(Elverix, p.GetValue(SafetyMonitor.driverID, "ProgID", "0"));
            Assert.Equal("Connected", p.GetValue(SafetyMonitor.driverID, "State", "0"));
            Assert.Equal("", p.GetValue(SafetyMonitor.driverID, "ProgID", "1"));
        }
        hub = new SafetyMonitor { Connected = true };
        Assert.True(hub.IsSafe);
    }

    [Fact]
    public void IsSafeWhileEachConnectedRowIsSafe()
    {
        Start("");
        hub = Hub(Elverix, "Connected", Bcsiii, "Connected");
        Assert.False(hub.IsSafe);                                           // not connected yet
        hub.Connected = true;
        Assert.True(hub.IsSafe);
        hub.Connected = false;
        Assert.False(hub.IsSafe);

        Start("rain=8");
        hub.Connected = true;
        Assert.False(hub.IsSafe);
        hub.Connected = false;
        hub = Hub(Elverix, "Connected", Bcsiii, "Idle");                    // a row set up but not connected is left out
        hub.Connected = true;
        Assert.True(hub.IsSafe);
        hub.Connected = false;
        hub = Hub(Elverix, "Idle");                                         // nothing connected: not safe
        hub.Connected = true;
        Assert.False(hub.IsSafe);
    }

    [Fact]
    public void SetupWhileConnectedShowsTheHubsOwnDriversAndChangesNothing()
    {
        hub = Hub(Elverix, "Connected");
        hub.Connected = true;
        var live = SafetyMonitor.subSafetyMonitors[0];
        Setup(f =>
        {
            Assert.False(Find<ComboBox>(f, "comBox0").Enabled || Find<Button>(f, "conBut0").Enabled || Find<CheckBox>(f, "chkTrace").Enabled);
            Assert.Equal(Color.Lime, Painted(f, "isSafeLED0", Color.Lime));
            Find<Button>(f, "okBut").PerformClick();
        });
        Assert.Same(live, SafetyMonitor.subSafetyMonitors[0]);
        Assert.Equal("Connected", SafetyMonitor.selectedSubSafetyMonitors[0, 2]);
        Assert.True(live.Connected);
        Assert.True(hub.IsSafe);
    }

    [Fact]
    public void ARowThatFailsToConnectLeavesTheHubDisconnected()
    {
        using (var p = new Profile { DeviceType = "SafetyMonitor" }) p.WriteValue(Bcsiii, "COM Port", port);   // no sensor there
        hub = Hub(Elverix, "Connected", Bcsiii, "Connected");
        Assert.Throws<NotConnectedException>(() => hub.Connected = true);
        Assert.False(hub.Connected);
        Assert.All(SafetyMonitor.subSafetyMonitors, Assert.Null);
    }
}
