/*
 * Runs the camera driver against a camera library whose number of cameras comes from the
 * AOCAMERA_COUNT variable, which is cleared for each test. ASCOM_PROFILE points every test at its
 * own profile directory. Create writes the camera name, friendly name and pixel format there
 * before building the Camera, which reads them when it connects. Expose starts a light frame and
 * polls ImageReady before reading the image. Dispose disconnects a camera left connected and
 * deletes the profile directory, so no test sees another test's settings or connection.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.AOCamera;
using ASCOM.Utilities;
using Xunit;

// The driver as a client creates it, over the stand-in camera library (bin/libAOCamera64.so): camera 11 is
// a cooled monochrome 640 x 480 (bins to 4), camera 12 an uncooled colour 320 x 240 (bins to 2).
public class CameraTests : IDisposable
{
    /// <summary>
    /// xUnit builds a new instance for each test, so each test gets a fresh GUID-named profile
    /// directory.
    /// </summary>
    readonly string profile = Path.Combine(Path.GetTempPath(), "ascom005-" + Guid.NewGuid());
    Camera camera;

    public CameraTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        // Cleared so a count of 0 set by one test does not carry over to the next.
        Environment.SetEnvironmentVariable("AOCAMERA_COUNT", null);
    }

    public void Dispose()
    {
        // Disconnects before the profile is deleted, including after a test that failed partway.
        if (camera != null && camera.Connected) camera.Connected = false;
        Directory.Delete(profile, true);
    }

    /// <summary>
    /// Create stores the Camera in the field before the caller connects it, so Dispose and the
    /// tests can use it even when connecting throws. Pixel format "1" is RAW16 by default, "0" is
    /// RAW8.
    /// </summary>
    Camera Create(string cameraName = "", string friendlyName = "", string pixelFormat = "1")
    {
        using (var p = new Profile { DeviceType = "Camera" })
        {
            p.WriteValue("ASCOM.AOCamera.Camera", "CameraName", cameraName);
            p.WriteValue("ASCOM.AOCamera.Camera", "FriendlyName", friendlyName);
            p.WriteValue("ASCOM.AOCamera.Camera", "PixelFormat", pixelFormat);
        }
        return camera = new Camera();
    }

    int[,] Expose(double seconds)
    {
        camera.StartExposure(seconds, true);
        // Polls up to 100 times at 50 ms, about five seconds. ImageArray is read even if the image
        // never became ready.
        for (int i = 0; i < 100 && !camera.ImageReady; i++) Thread.Sleep(50);
        return (int[,])camera.ImageArray;
    }

    /// <summary>
    /// Flattens the control tree depth-first, so controls nested in panels or tabs are found too.
    /// </summary>
    static IEnumerable<Control> All(Control c) => c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(All(x)));

    // The dialog is modal: a timer of this thread fires inside its loop and works it as a user would.
    static void OnDialog(Action<Form> act)
    {
        var timer = new System.Windows.Forms.Timer { Interval = 100 };
        timer.Tick += (s, e) =>
        {
            Form form = Application.OpenForms.OfType<SetupDialogForm>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            // The timer stops before the action runs, so one dialog is handled once even if the
            // action is slow.
            timer.Stop();
            act(form);
        };
        timer.Start();
    }

    [Fact]
    public void SetupDialogChoosesTheCameraAndItsPixelFormat()
    {
        Create("AOCAM-M", "Main");
        OnDialog(f =>
        {
            var combos = All(f).OfType<ComboBox>().ToList();
            // The combos are taken in tree order: camera, then pixel format, then flip.
            combos[0].SelectedIndex = 1;                                    // the colour camera
            combos[1].SelectedIndex = 0;                                    // RAW8
            All(f).OfType<CheckBox>().First(c => c.Text == "Mono bin").Checked = true;
            All(f).OfType<Button>().First(b => b.Text == "OK").PerformClick();
        });
        // SetupDialog returns once the timer's action has pressed OK, and the profile then holds
        // the choices.
        camera.SetupDialog();
        using (var p = new Profile { DeviceType = "Camera" })
        {
            Assert.Equal("AOCAM-C", p.GetValue("ASCOM.AOCamera.Camera", "CameraName"));
            // The pixel format is saved under a subkey named after the chosen camera, so each
            // camera keeps its own format.
            Assert.Equal("0", p.GetValue("ASCOM.AOCamera.Camera", "PixelFormat", "AOCAM-C"));
            Assert.Equal("True", p.GetValue("ASCOM.AOCamera.Camera", "MonoBin"));
        }
        // Connecting uses the saved choice: the colour camera is 320 wide, and RAW8 gives a MaxADU
        // of 255.
        camera.Connected = true;
        Assert.Equal(320, camera.CameraXSize);
        Assert.Equal(255, camera.MaxADU);
        OnDialog(f =>                                                       // connected: applied at once
        {
            var combos = All(f).OfType<ComboBox>().ToList();
            // The camera combo is disabled while connected, but the format and flip still change.
            Assert.False(combos[0].Enabled);
            combos[1].SelectedIndex = 1;                                    // RAW16
            combos[2].SelectedIndex = 3;                                    // flipped both ways
            All(f).OfType<Button>().First(b => b.Text == "OK").PerformClick();
        });
        camera.SetupDialog();
        // RAW16 raises MaxADU to 65535. Flipping both ways moves the bright bottom-right corner to
        // [0,0].
        Assert.Equal(65535, camera.MaxADU);
        var image = Expose(0.5);
        Assert.True(image[0, 0] > image[319, 239]);                         // the bright corner is now top left
    }

    [Fact]
    public void ConnectsToTheCameraOfTheProfileAndDisconnects()
    {
        // Connects by name and friendly name together. The RGGB sensor type and a zero
        // BayerOffsetX come from the camera's pattern.
        Create("AOCAM-C", "Guide").Connected = true;
        Assert.True(camera.Connected);
        Assert.Equal(320, camera.CameraXSize);
        Assert.Equal("COLOUR-B", camera.SensorName);
        Assert.Equal(ASCOM.DeviceInterface.SensorType.RGGB, camera.SensorType);
        Assert.Equal(0, camera.BayerOffsetX);                               // GBRG: red in the first column
        camera.Connected = false;
        // Once disconnected, even ImageReady throws NotConnectedException.
        Assert.Throws<NotConnectedException>(() => camera.ImageReady);
    }

    [Theory]
    [InlineData("AOCAM-C", "Renamed", 320)]     // the name alone, when the friendly name differs
    [InlineData("Unknown", "Guide", 640)]       // no name matches: the first camera
    public void FallsBackFromNameAndFriendlyNameToNameToTheFirst(string name, string friendly, int width)
    {
        Create(name, friendly).Connected = true;
        Assert.Equal(width, camera.CameraXSize);
    }

    [Fact]
    public void RefusesToConnectWithoutCamera()
    {
        // With no camera, connecting throws and Connected stays false.
        Environment.SetEnvironmentVariable("AOCAMERA_COUNT", "0");
        Assert.Throws<NotConnectedException>(() => Create().Connected = true);
        Assert.False(camera.Connected);
    }

    [Fact]
    public void ExposesAnImageThatGrowsWithTheExposureTime()
    {
        Create().Connected = true;
        // Right after starting a 0.4 s exposure no image is ready and the state is exposing. After
        // 600 ms the image is ready.
        camera.StartExposure(0.4, true);
        Assert.False(camera.ImageReady);
        Assert.Equal(ASCOM.DeviceInterface.CameraStates.cameraExposing, camera.CameraState);
        Thread.Sleep(600);
        Assert.True(camera.ImageReady);
        var image = (int[,])camera.ImageArray;
        // The array is indexed [x, y], so its first length is the width, 640.
        Assert.Equal(new[] { 640, 480 }, new[] { image.GetLength(0), image.GetLength(1) });
        // (100 e/s x 0.4 s / 2 e/ADU + offset 10) x 16 from 12 bits: RAW16 little-endian comes back whole
        Assert.Equal(480, image[0, 0]);
        Assert.True(image[639, 479] > image[0, 0]);
        Assert.Equal(image, (int[,])camera.ImageArray);                     // read again until the next exposure
        // Doubling the exposure to 0.8 s gives a larger value in the same pixel.
        Assert.True(Expose(0.8)[0, 0] > image[0, 0]);
        // StopExposure leaves the camera idle.
        camera.StopExposure();
        Assert.Equal(ASCOM.DeviceInterface.CameraStates.cameraIdle, camera.CameraState);
    }

    [Fact]
    public void TheFrameEndsTheExposureAndItsTimesStayReadable()
    {
        Create().Connected = true;
        // After the frame the state is back to idle and the requested duration is kept.
        Expose(0.2);
        Assert.Equal(ASCOM.DeviceInterface.CameraStates.cameraIdle, camera.CameraState);
        Assert.Equal(0.2, camera.LastExposureDuration);
        // Parsed and compared with UtcNow, the start time must fall within the last five seconds.
        Assert.InRange(DateTime.Parse(camera.LastExposureStartTime), DateTime.UtcNow.AddSeconds(-5), DateTime.UtcNow);
        camera.StartExposure(0.2, true);
        // An abort straight after starting also leaves the camera idle.
        camera.AbortExposure();
        Assert.Equal(ASCOM.DeviceInterface.CameraStates.cameraIdle, camera.CameraState);
    }

    [Fact]
    public void RoundsTheRegionAndReadsRaw8AsHighByte()
    {
        Create(pixelFormat: "0").Connected = true;
        // A region starting at x 8, 101 wide and 51 high comes back as 96 by 50, and NumX then
        // reports 96.
        camera.StartX = 8;
        camera.NumX = 101;
        camera.NumY = 51;
        var image = Expose(1.0);
        Assert.Equal(new[] { 96, 50 }, new[] { image.GetLength(0), image.GetLength(1) });
        Assert.Equal(96, camera.NumX);
        // RAW8 is placed in the high byte, so the low byte is 0 while the value is still non-zero.
        Assert.Equal(0, image[5, 5] & 0xff);
        Assert.True(image[5, 5] > 0);
        // A width of 641 is larger than the 640 sensor, and a negative duration is refused, both
        // when StartExposure is called.
        camera.NumX = 641;
        Assert.Throws<InvalidValueException>(() => camera.StartExposure(0.1, true));
        Assert.Throws<InvalidValueException>(() => camera.StartExposure(-1, true));
    }

    [Fact]
    public void AbortedExposureGivesNoImage()
    {
        Create().Connected = true;
        // After an abort, no image appears even once the exposure time has passed, and reading
        // ImageArray throws.
        camera.StartExposure(0.2, true);
        camera.AbortExposure();
        Thread.Sleep(300);
        Assert.False(camera.ImageReady);
        Assert.Throws<ASCOM.InvalidOperationException>(() => camera.ImageArray);
    }

    [Fact]
    public void BinsBothAxesUpToTheBinningsTable()
    {
        Create().Connected = true;
        Assert.Equal(4, camera.MaxBinX);
        // Setting BinX to 2 sets BinY to the same value, and the image width halves to 320.
        camera.BinX = 2;
        Assert.Equal(2, camera.BinY);
        var image = Expose(0.1);
        Assert.Equal(320, image.GetLength(0));           // the camera cuts the full-size region to the binned sensor
        // 5 is past the largest binning of 4. The colour camera bins only to 2.
        Assert.Throws<InvalidValueException>(() => camera.BinY = 5);
        camera.Connected = false;
        Create("AOCAM-C").Connected = true;
        Assert.Equal(2, camera.MaxBinY);
    }

    [Fact]
    public void GainSetsTheElectronsPerAduAndTheFullWell()
    {
        Create().Connected = true;
        Assert.Equal(0, camera.GainMin);
        Assert.Equal(400, camera.GainMax);
        // At gain 300 each ADU holds one electron.
        camera.Gain = 300;
        Assert.Equal(300, camera.Gain);
        Assert.Equal(1.0, camera.ElectronsPerADU);
        Assert.Equal(4096, camera.FullWellCapacity);     // 12 bits at 1 e-/ADU
        // The offset reads back as set, with a maximum of 255. The shortest exposure and the two
        // readout modes come from the camera.
        camera.Offset = 20;
        Assert.Equal(20, camera.Offset);
        Assert.Equal(255, camera.OffsetMax);
        Assert.Equal(3.2e-5, camera.ExposureMin);
        Assert.Equal(new[] { "Normal", "Low noise" }, camera.ReadoutModes.Cast<string>());
        camera.ReadoutMode = 1;
        Assert.Equal(1, camera.ReadoutMode);
    }

    [Fact]
    public void CoolsTowardsTheTargetWhereTheCameraHasACooler()
    {
        Create().Connected = true;
        Assert.True(camera.CanSetCCDTemperature);
        Assert.Equal(20.0, camera.CCDTemperature);
        // A target of -10.56 is stored as -10.5.
        camera.SetCCDTemperature = -10.56;
        Assert.Equal(-10.5, camera.SetCCDTemperature);
        // With the cooler on, 1.2 s takes the sensor from 20 to somewhere between 8 and 19, with
        // cooler power above zero.
        camera.CoolerOn = true;
        Thread.Sleep(1200);
        Assert.InRange(camera.CCDTemperature, 8.0, 19.0);
        Assert.True(camera.CoolerPower > 0);
        camera.Connected = false;
        Create("AOCAM-C").Connected = true;
        // The uncooled camera reports no cooling, and switching the cooler on throws.
        Assert.False(camera.CanSetCCDTemperature);
        Assert.False(camera.CanGetCoolerPower);
        Assert.Throws<PropertyNotImplementedException>(() => camera.CoolerOn = true);
    }

    [Fact]
    public void RegistersUnderCamera()
    {
        // Registering writes the driver's description as the default value of its profile key.
        // Unregistering removes the key.
        Camera.RegisterASCOM(typeof(Camera));
        using (var p = new Profile { DeviceType = "Camera" })
        {
            Assert.Equal("Zaldelio Oasis Camera", p.GetValue("ASCOM.AOCamera.Camera", ""));
            Camera.UnregisterASCOM(typeof(Camera));
            Assert.False(p.IsRegistered("ASCOM.AOCamera.Camera"));
        }
    }
}
