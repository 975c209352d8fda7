using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using ASCOM;
using ASCOM.MBox;
using ASCOM.Utilities;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The served driver as a client creates it, on the box's shared link to the stand-in (bin/Devices.exe mbox), which
// measures 8.5 °C, 1005.2 hPa and 64 %. The link takes only port names that start with "COM": the stand-in's
// pseudo-terminal is linked under such a name in the working folder, where that name is opened.
public class ObservingConditionsTests : IDisposable
{
    /// <summary>
    /// The name is a relative path, so socat's link is created in the working folder. The process
    /// id keeps concurrent runs apart.
    /// </summary>
    static readonly string Port = "COM088Test" + Process.GetCurrentProcess().Id;
    readonly Process device;

    public ObservingConditionsTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Path.GetTempPath(), "MBox.Tests." + Process.GetCurrentProcess().Id));
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        // A link left over from an earlier test would otherwise be mistaken for the new one by the
        // wait below.
        File.Delete(Port);
        device = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Port + " EXEC:\"mono " + Path.Combine(root, "bin/Devices.exe") + " mbox 8.5 1005.2 64\"") { UseShellExecute = false });
        // Waits up to 5 s (100 × 50 ms) for socat to create the link.
        for (int i = 0; i < 100 && !File.Exists(Port); i++) Thread.Sleep(50);
        SetPort(Port);
        // Resets the shared readings, so the waits on them below see values from this device.
        SharedResources.InvalidateTicket();
    }

    public void Dispose()
    {
        while (SharedResources.connections > 0) SharedResources.Connected = false;
        device.Kill();
        device.WaitForExit();
        File.Delete(Port);
    }

    static void SetPort(string port)
    {
        using (var p = new Profile { DeviceType = "ObservingConditions" }) p.WriteValue(ObservingConditions.driverID, ObservingConditions.comPortProfileName, port);
    }

    static void WaitUntil(Func<bool> condition)
    {
        for (int i = 0; i < 100 && !condition(); i++) Thread.Sleep(100);
        Assert.True(condition());
    }

    static ObservingConditions Connect()
    {
        var driver = new ObservingConditions { Connected = true };
        // The first temperature reading shows that the link is open and being read.
        WaitUntil(() => SharedResources.SensorTemp != SharedResources.invalid_temperature);
        return driver;
    }

    [Fact]
    public void ConnectsReadsTheWeatherAndDisconnects()
    {
        var driver = new ObservingConditions();
        Assert.Throws<NotConnectedException>(() => driver.Temperature);
        driver.Connected = true;
        Assert.True(driver.Connected);
        WaitUntil(() => SharedResources.SensorTemp != SharedResources.invalid_temperature);
        Assert.Equal(8.5, driver.Temperature);
        Assert.Equal(1005.2, driver.Pressure, 6);
        Assert.Equal(64, driver.Humidity);
        // The dew point reported for 8.5 °C and 64 %.
        Assert.Equal(2.1, driver.DewPoint);
        Assert.EndsWith("firmware 1.4", driver.DriverInfo);
        // The reading was taken under a second ago.
        Assert.InRange(driver.TimeSinceLastUpdate("Temperature"), 0, 1);
        driver.Connected = false;
        Assert.False(driver.Connected);
        Assert.False(SharedResources.Connected);
        Assert.Throws<NotConnectedException>(() => driver.Pressure);
    }

    [Fact]
    public void CalibrationOffsetsGoToTheBoxInTenths()
    {
        ObservingConditions driver = Connect();
        WaitUntil(() => SharedResources.LastCalibrationUpdate > DateTime.Now.AddSeconds(-2));   // asked for on open
        Assert.Equal("0,0,0", driver.Action("GetCalibrationData", ""));
        // Offsets are truncated to tenths: 1.57 becomes 1.5 and -0.35 becomes -0.3. So 8.5 becomes
        // 10, 1005.2 becomes 1004.9, and humidity 64 becomes 66.
        driver.Action("SetTempOffset", "1.57");
        driver.Action("SetPressOffset", "-0.35");
        driver.Action("SetHumidityOffset", "2");
        WaitUntil(() => SharedResources.SensorHumidity == 66);
        Assert.Equal("1.5,-0.3,2", driver.Action("GetCalibrationData", ""));
        Assert.Equal(10, driver.Temperature);
        Assert.Equal(1004.9, driver.Pressure, 6);
        // A comma decimal separator is not parsed and is refused.
        Assert.Throws<InvalidValueException>(() => driver.Action("SetTempOffset", "1,5"));
        // Action names the driver does not know throw ActionNotImplementedException.
        Assert.Throws<ActionNotImplementedException>(() => driver.Action("Reset", ""));
    }

    [Fact]
    public void ASecondClientSharesThePortUntilBothDisconnect()
    {
        ObservingConditions first = Connect(), second = new ObservingConditions { Connected = true };
        Assert.Equal(2, SharedResources.connections);
        first.Connected = false;
        first.Connected = false;                    // a second disconnect of one client changes nothing
        Assert.Equal(1, SharedResources.connections);
        // Forces fresh readings while only the second client remains connected, proving the link
        // stayed open for it.
        SharedResources.InvalidateTicket();
        WaitUntil(() => SharedResources.SensorPress != SharedResources.invalid_pressure);
        Assert.Equal(64, second.Humidity);
        second.Connected = false;
        Assert.Equal(0, SharedResources.connections);
        Assert.False(SharedResources.Connected);
    }

    [Fact]
    public void APortNameThatIsNoComPortOrOpensNothingFailsAndCountsNoUse()
    {
        // A full path does not start with "COM", and COM088Missing starts with it but has no file,
        // so both fail without counting a connection.
        foreach (string port in new[] { Path.GetFullPath(Port), "COM088Missing" })
        {
            SetPort(port);
            var driver = new ObservingConditions();
            Assert.Equal("Failed to connect to com port " + port, Assert.Throws<DriverException>(() => driver.Connected = true).Message);
            Assert.False(driver.Connected);
            Assert.Equal(0, SharedResources.connections);
        }
    }

    [Fact]
    public void ABadChecksumDropsEveryReadingAndBannersAreSkipped()
    {
        // Pressure comes in pascals, so 101325 is stored as 1013.25 hPa.
        Assert.True(SharedResources.ProcessTicket("$PXDR,P,101325,P,0,C,21.5,C,1,H,55.0,P,2,C,12.1,C,3,1.4*1F\r"));
        Assert.Equal(1013.25, SharedResources.SensorPress, 6);
        Assert.Equal(12.1, SharedResources.SensorDewpoint);
        // A line without the leading '$' counts as handled and leaves the last readings in place.
        Assert.True(SharedResources.ProcessTicket("MBox weather station\r"));
        Assert.Equal(21.5, SharedResources.SensorTemp);
        // The same sentence with a different checksum is rejected, and all readings reset to their
        // invalid markers.
        Assert.False(SharedResources.ProcessTicket("$PXDR,P,101325,P,0,C,21.5,C,1,H,55.0,P,2,C,12.1,C,3,1.4*1E\r"));
        Assert.Equal(SharedResources.invalid_temperature, SharedResources.SensorTemp);
        Assert.Equal(SharedResources.invalid_pressure, SharedResources.SensorPress);
    }
}
