/*
 * Tests the Pelvedex Camera driver as a client uses it. Each instance points ASCOM_PROFILE at a
 * fresh temporary folder and clears TOUPCAM_COUNT. Connect stores the chosen camera id in the
 * profile and then connects, and Expose starts a light frame and waits up to 5 s for it. OnDialog
 * works the modal setup dialog from a WinForms timer on the test thread. Dispose disposes the
 * camera and removes the profile folder, so no stored setting carries over into the next test.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Pelvedex;
using ASCOM.Utilities;
using Xunit;

// The driver as a client creates it, over the stand-in camera SDK (bin/libtoupcam.so through the ToupTek wrapper
// stand-in): camera tp-1 is a cooled colour 1024 x 768 with hardware bin 2, tp-2 an uncooled mono 1000 x 750.
public class CameraTests : IDisposable
{
    const string id = "ASCOM.Pelvedex.Camera";
    readonly string profile = Path.Combine(Path.GetTempPath(), "pelvedex-" + Guid.NewGuid());
    Camera camera;

    public CameraTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        // Setting the variable to null removes it, so the default camera count applies unless a
        // test sets it, as RefusesToConnectWithoutCamera does with "0".
        Environment.SetEnvironmentVariable("TOUPCAM_COUNT", null);
    }

    public void Dispose()
    {
        camera?.Dispose();
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }

    Camera Connect(string camid = "")
    {
        // The id is written before the Camera is created and connected, because connecting picks
        // the camera stored under "Camid".
        using (var p = new Profile { DeviceType = "Camera" })
            p.WriteValue(id, "Camid", camid);
        camera = new Camera();
        camera.Connected = true;
        return camera;
    }

    int[,] Expose(double seconds)
    {
        camera.StartExposure(seconds, true);
        // The loop polls 100 times at 50 ms; if the image is still not ready after 5 s, ImageArray
        // is read anyway and its failure fails the test.
        for (int i = 0; i < 100 && !camera.ImageReady; i++) Thread.Sleep(50);
        return (int[,])camera.ImageArray;
    }

    /// <summary>
    /// All flattens the control tree depth first, each parent before its children, and First and
    /// Last in the tests refer to that order.
    /// </summary>
    static IEnumerable<Control> All(Control c) => c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(All(x)));

    // The dialog is modal: a timer of this thread fires inside its loop and works it as a user would.
    static void OnDialog(Action<Form> act)
    {
        // A WinForms timer ticks through the thread's message loop, which the modal dialog keeps
        // running, so the action runs while SetupDialog is still blocked.
        var timer = new System.Windows.Forms.Timer { Interval = 100 };
        timer.Tick += (s, e) =>
        {
            Form form = Application.OpenForms.OfType<SetupDialogForm>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            // The timer stops before the action runs, so a later tick cannot work the same dialog
            // a second time.
            timer.Stop();
            act(form);
        };
        timer.Start();
    }

    [Fact]
    public void SetupDialogChoosesTheCameraAndStoresItsSettings()
    {
        camera = new Camera();
        OnDialog(f =>
        {
            All(f).OfType<ComboBox>().First().SelectedIndex = 1;            // the mono camera
            All(f).OfType<NumericUpDown>().Last().Value = 50;               // analog gain, %
            All(f).OfType<Button>().First(b => b.Text == "OK").PerformClick();
        });
        camera.SetupDialog();
        using (var p = new Profile { DeviceType = "Camera" })
        {
            Assert.Equal("tp-2", p.GetValue(id, "Camid"));
            // The gain is stored per camera model, under the subkey "Mono 1000".
            Assert.Equal("50", p.GetValue(id, "Again", "Mono 1000"));
        }
        camera.Connected = true;
        Assert.Equal(SensorType.Monochrome, camera.SensorType);
        // The width of 1000 rounds down to 984 = 41 × 24.
        Assert.Equal(984, camera.CameraXSize);                              // no hardware bin: cut to 24s
        // 100 + 0.5 × (3000 − 100) = 1550.
        Assert.Equal(1550, camera.Gain);                                    // 50 % of 100..3000
        OnDialog(f =>
        {
            Assert.False(All(f).OfType<ComboBox>().First().Enabled);        // connected: the camera stays
            All(f).OfType<Button>().First(b => b.Text == "Cancel").PerformClick();
        });
        camera.SetupDialog();
    }

    [Theory]
    [InlineData("tp-2", 984)]
    [InlineData("tp-9", 1024)]      // not attached: the first camera
    public void ConnectsToTheStoredCameraOrTheFirst(string camid, int width)
    {
        // tp-9 falls back to the colour camera, whose full 1024-pixel width is kept.
        Assert.Equal(width, Connect(camid).CameraXSize);
    }

    [Fact]
    public void RefusesToConnectWithoutCamera()
    {
        Environment.SetEnvironmentVariable("TOUPCAM_COUNT", "0");
        Assert.Throws<DriverException>(() => Connect());
        // camera is assigned before Connected is set, so it is not null here even though
        // connecting threw.
        Assert.False(camera.Connected);
        Assert.Throws<NotConnectedException>(() => camera.StartExposure(1, true));
    }

    [Fact]
    public void ExposesAFrameThatGrowsWithTheExposureTime()
    {
        Connect();
        camera.StartExposure(0.3, true);
        Assert.Equal(CameraStates.cameraExposing, camera.CameraState);
        Assert.False(camera.ImageReady);
        // 450 ms leaves 150 ms after the 0.3 s exposure for the frame to be read.
        Thread.Sleep(450);
        Assert.True(camera.ImageReady);
        var image = (int[,])camera.ImageArray;
        Assert.Equal(new[] { 1024, 768 }, new[] { image.GetLength(0), image.GetLength(1) });
        // Values rise towards the last corner and are above zero even at the first pixel.
        Assert.True(image[1023, 767] > image[0, 0] && image[0, 0] > 0);
        Assert.Equal(0.3, camera.LastExposureDuration);
        Assert.True(Expose(0.6)[0, 0] > image[0, 0]);
    }

    [Fact]
    public void CutsTheRegionOutOfAnEvenAlignedWindow()
    {
        Connect();
        var full = Expose(0.2);
        // The region is set in sensor pixels, so part[x, y] must equal full[x + 11, y + 7], as the
        // two checks below trace at both corners.
        camera.StartX = 11;
        camera.StartY = 7;
        camera.NumX = 101;
        camera.NumY = 51;
        var part = Expose(0.2);
        Assert.Equal(new[] { 101, 51 }, new[] { part.GetLength(0), part.GetLength(1) });
        Assert.Equal(full[11, 7], part[0, 0]);
        Assert.Equal(full[111, 57], part[100, 50]);
        camera.NumX = 1100;                                                 // past the sensor: the camera refuses it
        Assert.Throws<InvalidValueException>(() => camera.StartExposure(0.2, true));
    }

    [Fact]
    public void BinsInHardwareOrDigitally()
    {
        Connect();
        var full = Expose(0.2);
        Assert.Equal(2, camera.MaxBinX);
        // NumX and NumY count binned pixels: 512 × 384 is half of 1024 × 768.
        camera.BinX = 2;
        camera.NumX = 512;
        camera.NumY = 384;
        var binned = Expose(0.2);
        Assert.Equal(512, binned.GetLength(0));
        Assert.True(binned[0, 0] > 3 * full[0, 0]);                         // four pixels summed
        camera.Dispose();
        Connect("tp-2");
        // tp-2 has no hardware bin, so any binning there is done digitally.
        Assert.Equal(4, camera.MaxBinY);
        full = Expose(0.2);
        camera.BinY = 2;
        // 492 is half of the 984-pixel cut width.
        camera.NumX = 492;
        camera.NumY = 372;
        binned = Expose(0.2);
        Assert.Equal(new[] { 492, 372 }, new[] { binned.GetLength(0), binned.GetLength(1) });
        // Binned pixel 100 covers full pixels 200 and 201, so its average must lie between those
        // neighbours, with a margin of 2.
        Assert.InRange(binned[100, 100], full[200, 200] - 2, full[202, 202] + 2);   // averaged
    }

    [Fact]
    public void StopExposureDropsTheFrame()
    {
        Connect();
        camera.StartExposure(0.2, true);
        camera.StopExposure();
        // 300 ms is past the end of the 0.2 s exposure, so a frame would be ready by now had it
        // not been dropped.
        Thread.Sleep(300);
        Assert.False(camera.ImageReady);
        Assert.Equal(CameraStates.cameraIdle, camera.CameraState);
        Assert.Throws<System.InvalidOperationException>(() => camera.ImageArray);
    }

    [Fact]
    public void CoolsWhereTheCameraHasACoolerAndGuides()
    {
        Connect();
        Assert.True(camera.CanSetCCDTemperature);
        Assert.Equal(20.0, camera.CCDTemperature);
        camera.CoolerOn = true;
        camera.SetCCDTemperature = -10.24;
        // The set point keeps one decimal: −10.24 is read back as −10.2.
        Assert.Equal(-10.2, camera.SetCCDTemperature);
        Thread.Sleep(1100);
        // After 1.1 s the sensor has cooled from 20 but is not yet down to 10.
        Assert.InRange(camera.CCDTemperature, 10.0, 19.0);
        Assert.Equal(75.5, camera.CoolerPower);
        camera.CoolerOn = false;
        Assert.Equal(0.0, camera.CoolerPower);
        camera.PulseGuide(GuideDirections.guideWest, 300);
        // PulseGuide returns at once; the guiding flag stays up for the 300 ms pulse and has
        // cleared after 400 ms.
        Assert.True(camera.IsPulseGuiding);
        Thread.Sleep(400);
        Assert.False(camera.IsPulseGuiding);
        camera.Dispose();
        Connect("tp-2");
        Assert.False(camera.CanGetCoolerPower);
        Assert.Throws<PropertyNotImplementedException>(() => camera.CoolerOn = true);
        // Without a sensor temperature, reading it throws instead of returning a value.
        Assert.Throws<InvalidValueException>(() => camera.CCDTemperature);
    }

    [Fact]
    public void RegistersUnderCamera()
    {
        Camera.RegisterASCOM(typeof(Camera));
        using (var p = new Profile { DeviceType = "Camera" })
        {
            // Registration stores the description as the default value of the driver's key, and
            // unregistering removes the key.
            Assert.Equal("ASCOM Pelvedex Driver", p.GetValue(id, ""));
            Camera.UnregisterASCOM(typeof(Camera));
            Assert.False(p.IsRegistered(id));
        }
    }
}
