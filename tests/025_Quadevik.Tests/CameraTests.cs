using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Quadevik;
using ASCOM.Utilities;
using Xunit;

// The driver as a client creates it, over the stand-in camera SDK (bin/libtoupcam.so through the ToupTek wrapper
// stand-in): camera tp-1 is a cooled colour 1024 x 768 with hardware bin 2, tp-2 an uncooled mono 1000 x 750.
public class CameraTests : IDisposable
{
    const string id = "ASCOM.Quadevik.Camera";
    /// <summary>
    /// xUnit makes a new instance for each test, so the GUID gives every test its own Profile
    /// folder.
    /// </summary>
    readonly string profile = Path.Combine(Path.GetTempPath(), "quadevik-" + Guid.NewGuid());
    Camera camera;

    public CameraTests()
    {
        // This is set before any Profile or Camera is made, so everything the test reads or writes
        // goes to this folder.
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        // Setting it to null removes the variable, so the "0" from RefusesToConnectWithoutCamera
        // does not carry into later tests.
        Environment.SetEnvironmentVariable("TOUPCAM_COUNT", null);
    }

    public void Dispose()
    {
        // The null-conditional lets a test that fails before any camera is created still clean up.
        camera?.Dispose();
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }

    Camera Connect(string camid = "")
    {
        // An empty camid is written when none is given: the theory expects the first camera in
        // that case.
        using (var p = new Profile { DeviceType = "Camera" })
            p.WriteValue(id, "Camid", camid);
        // This replaces the field without disposing the old driver, so a test that connects twice
        // disposes the first camera itself.
        camera = new Camera();
        camera.Connected = true;
        return camera;
    }

    object Expose(double seconds)
    {
        camera.StartExposure(seconds, true);
        // This waits at most about 5 s (100 polls of 50 ms). ImageArray is read either way, so a
        // frame that never arrives fails there instead of hanging.
        for (int i = 0; i < 100 && !camera.ImageReady; i++) Thread.Sleep(50);
        return camera.ImageArray;
    }

    /// <summary>
    /// Flattens depth-first: each child, then its own descendants. c itself is left out.
    /// </summary>
    static IEnumerable<Control> All(Control c) => c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(All(x)));

    // The dialog is modal: a timer of this thread fires inside its loop and works it as a user would.
    static void OnDialog(Action<Form> act)
    {
        // A Windows Forms timer ticks on this thread's message loop, which ShowDialog pumps, so
        // Tick still runs while SetupDialog blocks.
        var timer = new System.Windows.Forms.Timer { Interval = 100 };
        timer.Tick += (s, e) =>
        {
            // Ticks before the dialog is shown find no form and wait for the next tick.
            Form form = Application.OpenForms.OfType<SetupDialogForm>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            // The timer is stopped before act runs, so the action runs once even if act pumps
            // messages itself.
            timer.Stop();
            act(form);
        };
        timer.Start();
    }

    [Fact]
    public void SetupDialogSetsTheBinAndRawFrames()
    {
        // No Connect here, so the dialog runs with no camid stored.
        camera = new Camera();
        OnDialog(f =>
        {
            All(f).OfType<CheckBox>().First(c => c.Text == "Raw").Checked = true;
            // This relies on the bin control being the last NumericUpDown in the form's control
            // order.
            All(f).OfType<NumericUpDown>().Last().Value = 2;                 // bin
            All(f).OfType<Button>().First(b => b.Text == "OK").PerformClick();
        });
        camera.SetupDialog();
        using (var p = new Profile { DeviceType = "Camera" })
            Assert.Equal("2", p.GetValue(id, "Bin", "Colour 1024 TEC"));
        camera.Connected = true;
        Assert.Equal(2, camera.BinX);
        Assert.Equal(SensorType.RGGB, camera.SensorType);
        Assert.Equal(0, camera.BayerOffsetX);                            // RGGB: red at the origin
        Assert.Equal(0, camera.BayerOffsetY);
        Assert.Equal(3.75, camera.PixelSizeX, 2);                        // the sensor's own, whatever the bin
        var image = (int[,])Expose(0.1);
        // 1024 x 768 at bin 2 gives 512 x 384. A raw frame is a 2-D array with one value per
        // pixel, unlike the 3-D colour array below.
        Assert.Equal(new[] { 512, 384 }, new[] { image.GetLength(0), image.GetLength(1) });
    }

    [Theory]
    [InlineData("tp-2", 1000)]      // full width: no cut to 24s here
    [InlineData("", 1024)]          // none stored: the first camera
    public void ConnectsToTheStoredCameraOrTheFirst(string camid, int width)
    {
        Assert.Equal(width, Connect(camid).CameraXSize);
    }

    [Fact]
    public void RefusesToConnectWithoutCamera()
    {
        Environment.SetEnvironmentVariable("TOUPCAM_COUNT", "0");
        Assert.Throws<DriverException>(() => Connect());
        // Connect assigns the field before setting Connected throws, so camera is not null here.
        Assert.Throws<NotConnectedException>(() => camera.StartExposure(1, true));
    }

    [Fact]
    public void ExposesColourFramesThatGrowWithTheExposureTime()
    {
        Connect();
        camera.StartExposure(0.3, true);
        Assert.Equal(CameraStates.cameraExposing, camera.CameraState);
        // 450 ms allows 150 ms beyond the 0.3 s exposure.
        Thread.Sleep(450);
        Assert.True(camera.ImageReady);
        var image = (int[,,])camera.ImageArray;
        Assert.Equal(new[] { 1024, 768, 3 }, new[] { image.GetLength(0), image.GetLength(1), image.GetLength(2) });
        // At the origin pixel, red is above blue and blue is above zero.
        Assert.True(image[0, 0, 0] > image[0, 0, 2] && image[0, 0, 2] > 0);
        Assert.Throws<ASCOM.InvalidOperationException>(() => camera.ImageArray);    // pulled once
        camera.StartExposure(0.6, true);
        Thread.Sleep(750);
        Assert.True(camera.ImageReady);
        // The variant form holds boxed ints. Doubling the exposure gives a brighter pixel than the
        // first frame.
        Assert.True((int)((object[,,])camera.ImageArrayVariant)[0, 0, 0] > image[0, 0, 0]);
    }

    [Fact]
    public void TakesTheRegionAsSet()
    {
        Connect();
        // StartX 11 plus NumX 101 reaches column 112, well inside the 1024 columns.
        camera.StartX = 11;
        camera.NumX = 101;
        camera.NumY = 51;
        var part = (int[,,])Expose(0.2);
        Assert.Equal(new[] { 101, 51 }, new[] { part.GetLength(0), part.GetLength(1) });
        // The setter accepts 1100, but 11 + 1100 exceeds 1024, so StartExposure rejects it.
        camera.NumX = 1100;                                                 // past the sensor: the camera refuses it
        Assert.Throws<InvalidValueException>(() => camera.StartExposure(0.2, true));
    }

    [Fact]
    public void BinsOnlyWhereTheSensorDividesEvenly()
    {
        Assert.Equal(2, Connect().MaxBinX);
        // The first driver is disposed because Connect overwrites the field.
        camera.Dispose();
        Assert.Equal(1, Connect("tp-2").MaxBinX);                           // 750 is no multiple of 4
    }

    [Fact]
    public void StopExposureDropsTheFrame()
    {
        Connect();
        camera.StartExposure(0.2, true);
        camera.StopExposure();
        Thread.Sleep(300);
        Assert.False(camera.ImageReady);
        Assert.Throws<ASCOM.InvalidOperationException>(() => camera.ImageArray);
    }

    [Fact]
    public void CoolsWhereTheCameraHasACoolerAndGuides()
    {
        Connect();
        camera.CoolerOn = true;
        camera.SetCCDTemperature = -10.24;
        // -10.24 reads back as -10.2: the set point is kept to tenths.
        Assert.Equal(-10.2, camera.SetCCDTemperature);
        Thread.Sleep(1100);
        // After 1.1 s the sensor is still between 10 and 19 degrees, well above the set point.
        Assert.InRange(camera.CCDTemperature, 10.0, 19.0);
        Assert.Equal(75.5, camera.CoolerPower);
        // A 300 ms pulse is checked at once and again 400 ms later, after it has ended.
        camera.PulseGuide(GuideDirections.guideNorth, 300);
        Assert.True(camera.IsPulseGuiding);
        Thread.Sleep(400);
        Assert.False(camera.IsPulseGuiding);
        camera.Dispose();
        Connect("tp-2");
        // tp-2 has no cooler, so even writing CoolerOn throws.
        Assert.Throws<PropertyNotImplementedException>(() => camera.CoolerOn = true);
    }

    [Fact]
    public void RegistersUnderCamera()
    {
        // Registration writes into the temporary Profile set up by the constructor.
        Camera.RegisterASCOM(typeof(Camera));
        using (var p = new Profile { DeviceType = "Camera" })
        {
            // The driver's empty-named default value holds its description.
            Assert.Equal("ASCOM Quadevik Driver", p.GetValue(id, ""));
            Camera.UnregisterASCOM(typeof(Camera));
            Assert.False(p.IsRegistered(id));
        }
    }
}
