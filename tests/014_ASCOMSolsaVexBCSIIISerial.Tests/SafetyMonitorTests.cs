using System;
using System.Diagnostics;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.SolsaVex.BCSIIISerial;
using ASCOM.Utilities;
using Xunit;

// The driver as a client creates it, talking over a pseudo-terminal to the stand-in sensor (bin/Devices.exe bcsiii),
// which starts with thresholds clear/cloudy -25, cloudy/very cloudy -15, calm/windy 20, rain 5, humidity 20..90,
// voltage 11.5..14.5 (close roof on cloudy, very cloudy, very windy, humidity high, voltage low) and a clear, calm,
// dry night. The dialog lists the ports Mono finds, so its test links the sensor under /dev.
public class SafetyMonitorTests : IDisposable
{
    const string Port = "/tmp/ttyBcsiiiTest", ListedPort = "/dev/ttyUSB14";
    readonly string root = Path.Combine(Path.GetTempPath(), "014_" + Guid.NewGuid().ToString("N"));
    Process device;
    string link;

    public SafetyMonitorTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", root);
        Environment.SetEnvironmentVariable("ASCOM_LOGS", root);
    }

    public void Dispose()
    {
        MeasurementManager.getInstance().disconnect();
        Stop();
        if (Directory.Exists(root)) Directory.Delete(root, true);
    }

    // Starts the sensor on the link with the weather given as name=value, and keeps the port in the Profile.
    void Start(string port, string weather = "")
    {
        Stop();
        string bin = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(bin, "Robotics.slnx"))) bin = Path.GetDirectoryName(bin.TrimEnd('/'));
        File.Delete(link = port);
        device = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + port + " EXEC:\"mono " + Path.Combine(bin, "bin/Devices.exe") + " bcsiii BCS3-0417 " + weather + "\"") { UseShellExecute = false });
        for (int i = 0; i < 100 && !File.Exists(port); i++) Thread.Sleep(50);
        using (var p = new Profile { DeviceType = "SafetyMonitor" }) p.WriteValue(SafetyMonitor.driverID, SafetyMonitor.comPortProfileName, port);
    }

    void Stop()
    {
        if (device == null) return;
        device.Kill();
        device.WaitForExit();
        File.Delete(link);
        device = null;
    }

    // Opens the driver's setup dialog and works it on its own thread once it shows.
    static void Setup(SafetyMonitor driver, Action<Form> act)
    {
        Exception failure = null;
        EventHandler idle = null;
        idle = (s, e) =>
        {
            Form form = Application.OpenForms.OfType<SetupDialogForm>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            Application.Idle -= idle;
            try { act(form); }
            catch (Exception ex) { failure = ex; form.Close(); }
        };
        Application.Idle += idle;
        driver.SetupDialog();
        if (failure != null) throw failure;
    }

    static T Find<T>(Form form, string name) where T : Control => (T)form.Controls.Find(name, true)[0];

    static string Click(Form form, string button)
    {
        Find<Button>(form, button).PerformClick();
        return Find<TextBox>(form, "log").Text;
    }

    [Fact]
    public void SetupConnectsPollsSavesCheckedThresholdsAndKeepsThePort()
    {
        Start(ListedPort);
        File.Delete(root + "/SafetyMonitor Drivers/" + SafetyMonitor.driverID + ".xml");
        var driver = new SafetyMonitor();
        Setup(driver, f =>
        {
            var ports = Find<ComboBox>(f, "comboBoxComPort");
            Assert.Contains(ListedPort, ports.Items.Cast<string>());   // the ports Mono lists (other tests add theirs meanwhile)
            ports.SelectedItem = ListedPort;
            Assert.Equal("Connected to: BCS3-0417", Click(f, "connectBtn"));
            Assert.Equal(-25m, Find<NumericUpDown>(f, "cloudyUpDown").Value);
            Assert.StartsWith("fw 3.2, heater ", Click(f, "btnPollState"));

            Find<NumericUpDown>(f, "cloudyUpDown").Value = -10;          // not below very cloudy: refused, nothing sent
            Assert.Equal("Error validating thresholds", Click(f, "saveBtn"));
            Assert.Equal("Retrieved thresholds successfully", Click(f, "fetchBtn"));
            Assert.Equal(-25m, Find<NumericUpDown>(f, "cloudyUpDown").Value);

            Find<NumericUpDown>(f, "cloudyUpDown").Value = -28;
            Find<NumericUpDown>(f, "humidityHighUpDown").Value = 60;
            Assert.Equal("Saved thresholds successfully", Click(f, "saveBtn"));
            Click(f, "cmdOK");
        });
        Assert.False(driver.Connected);                                  // the dialog closed the link it opened
        using (var p = new Profile { DeviceType = "SafetyMonitor" })
            Assert.Equal(ListedPort, p.GetValue(SafetyMonitor.driverID, SafetyMonitor.comPortProfileName));

        driver = new SafetyMonitor { Connected = true };                  // the sensor kept the new thresholds
        Assert.False(driver.IsSafe);                                      // humidity 71.5 % over 60 %
        Assert.Equal(-28, MeasurementManager.getInstance().clearCloudy);
    }

    [Fact]
    public void SetupOverAnOpenConnectionLocksThePortAndLeavesItOpen()
    {
        Start(Port);
        var driver = new SafetyMonitor { Connected = true };
        Setup(driver, f =>
        {
            Assert.False(Find<Button>(f, "connectBtn").Enabled || Find<Button>(f, "disconnectBtn").Enabled || Find<ComboBox>(f, "comboBoxComPort").Enabled);
            Assert.Equal(90m, Find<NumericUpDown>(f, "humidityHighUpDown").Value);
            Click(f, "cmdCancel");
        });
        Assert.True(driver.Connected);
        Assert.True(driver.IsSafe);
    }

    [Fact]
    public void IsSafeClosesOnFlaggedCrossingsAndRainOnly()
    {
        foreach (var (weather, safe) in new[] { ("", true), ("wind=30", true), ("rain=8", false), ("voltage=11.2", false) })
        {
            Start(Port, weather);
            var driver = new SafetyMonitor();
            Assert.False(driver.IsSafe);                                  // not connected yet
            driver.Connected = true;
            Assert.True(safe == driver.IsSafe, weather);
            driver.Connected = false;
            Assert.False(driver.IsSafe);
        }
    }

    [Fact]
    public void ConnectFailsOnAPortWithoutSensor()
    {
        using (var p = new Profile { DeviceType = "SafetyMonitor" }) p.WriteValue(SafetyMonitor.driverID, SafetyMonitor.comPortProfileName, Port + "None");
        var driver = new SafetyMonitor();
        Assert.Throws<NotConnectedException>(() => driver.Connected = true);
        Assert.False(driver.Connected);
        Assert.Equal("Not connected", MeasurementManager.getInstance().pollEng());
    }
}
