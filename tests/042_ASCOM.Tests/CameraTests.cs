/*
 * Tests the StarShootG camera driver through its Camera class, with settings in an ASCOM Profile
 * kept in a temporary folder per test. Connect writes the chosen camera id to the Profile, then
 * creates and connects a driver, and keeps it in the camera field so Dispose releases it; tests
 * that switch camera dispose the first one themselves. Expose starts a light frame and polls for
 * the image. OnDialog lets a test work the modal setup dialog from the UI thread.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.StarShootG;
using ASCOM.Utilities;
using Xunit;

// The driver as a client creates it, over the stand-in camera SDK (bin/libtoupcam.so through the Toupcam wrapper
// stand-in): camera tp-1 is a cooled colour 1024 x 768 with hardware bin 2, tp-2 an uncooled mono 1000 x 750.
public class CameraTests : IDisposable
{
    const string id = "ASCOM.StarShootG.Camera";
    readonly string profile = Path.Combine(Path.GetTempPath(), "starshootg-" + Guid.NewGuid());
    Camera camera;

    public CameraTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        // Environment variables are process-wide, so a camera count set by an earlier test is
        // removed here.
        Environment.SetEnvironmentVariable("TOUPCAM_COUNT", null);
    }

    public void Dispose()
    {
        camera?.Dispose();
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }

    Camera Connect(string camid = "")
    {
        using (var p = new Profile { DeviceType = "Camera" })
            p.WriteValue(id, "Camid", camid);
        // The field is set before connecting, so a test can still reach the driver when setting
        // Connected throws.
        camera = new Camera();
        camera.Connected = true;
        return camera;
    }

    int[,] Expose(double seconds)
    {
        camera.StartExposure(seconds, true);
        // Polls up to 100 × 50 ms, about 5 s; the cast gives null when no frame is ready.
        for (int i = 0; i < 100 && !camera.ImageReady; i++) Thread.Sleep(50);
        return (int[,])camera.ImageArray;
    }

    /// <summary>
    /// Flattens the control tree, placing each control before its descendants.
    /// </summary>
    static IEnumerable<Control> All(Control c) => c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(All(x)));

    // The dialog is modal: a timer of this thread fires inside its loop and works it as a user would.
    static void OnDialog(Action<Form> act)
    {
        var timer = new System.Windows.Forms.Timer { Interval = 100 };
        timer.Tick += (s, e) =>
        {
            // Only a visible form counts, and the timer stops on the first tick that finds one, so
            // act runs once; OnDialog must be called before the dialog is shown.
            Form form = Application.OpenForms.OfType<SetupDialogForm>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            timer.Stop();
            act(form);
        };
        timer.Start();
    }

    [Fact]
    public void SetupDialogStoresTheCameraSettingsInItsTexts()
    {
        camera = new Camera();
        OnDialog(f =>
        {
            All(f).OfType<CheckBox>().First(c => c.Text == "Low noise").Checked = false;
            All(f).OfType<CheckBox>().First(c => c.Text == "High bit depth").Checked = true;
            All(f).OfType<NumericUpDown>().Last().Value = 1;                // heating
            All(f).OfType<Button>().First(b => b.Text == "OK").PerformClick();
        });
        camera.SetupDialog();
        using (var p = new Profile { DeviceType = "Camera" })
        {
            // The camera was not connected, yet the dialog stored tp-1 as the id; the other
            // settings are stored as text under the model's name.
            Assert.Equal("tp-1", p.GetValue(id, "Camid"));
            Assert.Equal("false", p.GetValue(id, "LowNoise", "Colour 1024 TEC"));
            Assert.Equal("1", p.GetValue(id, "Heating", "Colour 1024 TEC"));
        }
        camera.Connected = true;
        Assert.Equal(65535, camera.MaxADU);                                 // 12 bits widened to 16
        // Widening 12 bits to 16 is why the corner pixel must be a multiple of 16.
        Assert.True(Expose(0.1)[0, 0] % 16 == 0);
    }

    [Theory]
    [InlineData("tp-2", 984, SensorType.Monochrome)]    // no hardware bin: cut to 24s
    [InlineData("tp-9", 1024, SensorType.RGGB)]         // not attached: the first camera
    public void ConnectsToTheStoredCameraOrTheFirst(string camid, int width, SensorType type)
    {
        // For tp-2, 1000 / 24 is 41.67, so the width is cut to 41 × 24 = 984. NumX starts at that
        // full width after connecting.
        Connect(camid);
        Assert.Equal(width, camera.CameraXSize);
        Assert.Equal(width, camera.NumX);
        Assert.Equal(type, camera.SensorType);
    }

    [Fact]
    public void RefusesToConnectWithoutCamera()
    {
        Environment.SetEnvironmentVariable("TOUPCAM_COUNT", "0");
        // With the count at 0 no camera is found, so the connect fails.
        Assert.Throws<DriverException>(() => Connect());
        Assert.Throws<NotConnectedException>(() => camera.StartExposure(1, true));
    }

    [Fact]
    public void ExposesAFrameThatGrowsWithTheExposureTimeAndKeepsIt()
    {
        Connect();
        camera.StartExposure(0.3, true);
        Assert.Equal(CameraStates.cameraExposing, camera.CameraState);
        Thread.Sleep(450);
        Assert.True(camera.ImageReady);
        var image = (int[,])camera.ImageArray;
        Assert.Equal(new[] { 1024, 768 }, new[] { image.GetLength(0), image.GetLength(1) });
        Assert.True(image[1023, 767] > image[0, 0] && image[0, 0] > 0);
        Assert.Same(image, camera.ImageArray);                              // read again: the same frame
        Assert.True(Expose(0.6)[0, 0] > image[0, 0]);
        Assert.Throws<InvalidValueException>(() => camera.StartExposure(-1, true));
    }

    [Fact]
    public void CutsTheRegionOutOfAnEvenAlignedWindow()
    {
        Connect();
        var full = Expose(0.2);
        camera.StartX = 11;
        camera.StartY = 8;
        camera.NumX = 101;
        camera.NumY = 51;
        var part = Expose(0.2);
        Assert.Equal(new[] { 101, 51 }, new[] { part.GetLength(0), part.GetLength(1) });
        // The region maps pixel for pixel: part[i, j] is full[11 + i, 8 + j], so part[100, 50] is
        // full[111, 58].
        Assert.Equal(full[11, 8], part[0, 0]);
        Assert.Equal(full[111, 58], part[100, 50]);
        // 11 + 1020 = 1031 exceeds the 1024 width. The value is accepted here and refused only
        // when the exposure starts, while a negative StartX is refused at once.
        camera.NumX = 1020;                                                 // past the sensor
        Assert.Throws<InvalidValueException>(() => camera.StartExposure(0.2, true));
        Assert.Throws<InvalidValueException>(() => camera.StartX = -1);
    }

    [Fact]
    public void BinsUpToTheModelsBin()
    {
        Connect();
        var full = Expose(0.2);
        Assert.Throws<InvalidValueException>(() => camera.BinX = 3);
        camera.BinX = 2;
        // NumX and NumY count binned pixels: 1024 / 2 and 768 / 2.
        camera.NumX = 512;
        camera.NumY = 384;
        var binned = Expose(0.2);
        Assert.Equal(new[] { 512, 384 }, new[] { binned.GetLength(0), binned.GetLength(1) });
        Assert.True(binned[0, 0] > 3 * full[0, 0]);                         // four pixels summed
        camera.Dispose();
        Connect("tp-2");
        // 246 is tp-2's cut width 984 divided by 4. NumY is read back from the driver, not from
        // the image.
        Assert.Equal(4, camera.MaxBinX);
        camera.BinY = 4;
        camera.NumX = 246;
        camera.NumY = 186;
        Assert.Equal(new[] { 246, 186 }, new[] { Expose(0.2).GetLength(0), camera.NumY });
    }

    [Fact]
    public void AbortExposureDropsTheFrame()
    {
        Connect();
        camera.StartExposure(0.2, true);
        camera.AbortExposure();
        Thread.Sleep(300);
        Assert.False(camera.ImageReady);
        Assert.Null(camera.ImageArray);
    }

    [Fact]
    public void CoolsWhereTheCameraHasACoolerAndGuides()
    {
        Connect();
        camera.CoolerOn = true;
        camera.SetCCDTemperature = -10.24;
        Assert.Equal(-10.2, camera.SetCCDTemperature);
        Thread.Sleep(1100);
        // After 1.1 s the reading is still between 10 and 19, far above the set point.
        Assert.InRange(camera.CCDTemperature, 10.0, 19.0);
        Assert.Equal(75.5, camera.CoolerPower);
        camera.PulseGuide(GuideDirections.guideSouth, 300);
        Assert.True(camera.IsPulseGuiding);
        Thread.Sleep(400);
        Assert.False(camera.IsPulseGuiding);
        camera.Dispose();
        Connect("tp-2");
        // tp-2 has no cooler and is mono, so the cooler and Bayer properties throw.
        Assert.Throws<PropertyNotImplementedException>(() => camera.CoolerOn = true);
        Assert.Throws<PropertyNotImplementedException>(() => camera.BayerOffsetX);
    }

    [Fact]
    public void RegistersUnderCamera()
    {
        Camera.RegisterASCOM(typeof(Camera));
        using (var p = new Profile { DeviceType = "Camera" })
        {
            // The driver's description is the key's default value, and the same Profile then sees
            // the id unregistered.
            Assert.Equal("ASCOM StarShootG Camera Driver", p.GetValue(id, ""));
            Camera.UnregisterASCOM(typeof(Camera));
            Assert.False(p.IsRegistered(id));
        }
    }
}
