/*
 * Tests for the TelvoNo camera driver, covering exposures, binning and regions, gain limits, pulse
 * guiding, the setup dialog and refused calls. The static constructor runs before any instance and
 * points the ASCOM profile and log folders at a new temp directory named with a GUID. Each test
 * then builds a Camera and resets the static CameraHardware model and output mode, which a
 * previous test may have changed. Dispose disconnects after each test. Expose starts a light frame
 * and polls ImageReady, and Shape turns the returned array into its dimension lengths for
 * comparison.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.TelvoNo.Camera;
using ASCOM.TelvoNo.CameraSDK;
using ASCOM.Utilities;
using Xunit;

// The served driver as a client creates it, over the stand-in camera SDK (bin/libtoupcam.so through the Toupcam
// wrapper stand-in) with its two guide cameras: va-1 a VA225C 1280 x 960, va-2 a VA662C 1920 x 1080. Every
// instance shares the one static CameraHardware, as the local server's clients do.
public class CameraTests : IDisposable
{
    /// <summary>
    /// This is the profile key under which the setup dialog's choices are read back.
    /// </summary>
    const string id = "ASCOM.TelvoNo.Camera";
    readonly Camera camera;

    static CameraTests()
    {
        string root = Path.Combine(Path.GetTempPath(), "telvono-" + Guid.NewGuid());
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(root, "profile"));
        Environment.SetEnvironmentVariable("ASCOM_LOGS", Path.Combine(root, "logs"));
    }

    public CameraTests()
    {
        // The guider count is set before the camera is made. The refusal test changes it again
        // before its own connects.
        Environment.SetEnvironmentVariable("TOUPCAM_GUIDERS", "2");
        camera = new Camera();
        // CameraHardware is static and shared, and the setup dialog test leaves it on VA662C in
        // RGB24, so every test resets it.
        CameraHardware.cameraModelName = "VA225C";
        CameraHardware.cameraOutputMode = CameraOutputMode.RAW8;
    }

    public void Dispose() => camera.Connected = false;

    object Expose(double seconds)
    {
        camera.StartExposure(seconds, true);
        Assert.Equal(CameraStates.cameraExposing, camera.CameraState);
        // The poll runs up to 100 × 50 ms, about 5 s, and returns ImageArray whether or not the
        // image became ready.
        for (int i = 0; i < 100 && !camera.ImageReady; i++) Thread.Sleep(50);
        return camera.ImageArray;
    }

    /// <summary>
    /// For example, a mono frame gives [1280, 960] and an RGB24 frame gives [width, height, 3].
    /// </summary>
    static int[] Shape(object image) => Enumerable.Range(0, ((Array)image).Rank).Select(((Array)image).GetLength).ToArray();

    [Fact]
    public void ExposesTheFullFrameThenABinnedRegion()
    {
        camera.Connected = true;
        Assert.Equal("IMX225", camera.SensorName);
        var full = (int[,])Expose(0.5);
        Assert.Equal(new[] { 1280, 960 }, Shape(full));
        // The frame is indexed [x, y]. The far corner must be brighter than the origin, and the
        // origin above zero.
        Assert.True(full[1279, 959] > full[0, 0] && full[0, 0] > 0);
        Assert.Equal(0.5, camera.LastExposureDuration);

        // After 2 × 2 binning, a region of 200 × 100 starting at (100, 50) is taken.
        camera.BinX = camera.BinY = 2;
        camera.StartX = 100;
        camera.StartY = 50;
        camera.NumX = 200;
        camera.NumY = 100;
        var part = (int[,])Expose(0.5);
        Assert.Equal(new[] { 200, 100 }, Shape(part));
        // ImageArrayVariant must carry the same pixels in the same order, each boxed as an object.
        Assert.Equal(part.Cast<int>().Select(v => (object)v), ((Array)camera.ImageArrayVariant).Cast<object>());
    }

    [Fact]
    public void GainIsHeldToItsRangeAndBrightensTheImage()
    {
        camera.Connected = true;
        camera.Gain = 50;
        // A gain of 50 is below the range and is raised to GainMin.
        Assert.Equal(camera.GainMin, camera.Gain);
        int dim = ((int[,])Expose(0.2))[0, 0];
        camera.Gain = 1000;
        Assert.Equal(1000, camera.Gain);
        Assert.True(((int[,])Expose(0.2))[0, 0] > dim);
        camera.Gain = 32000;
        // A gain of 32000 is lowered to the top of the range, 3000.
        Assert.Equal(3000, camera.Gain);
    }

    [Fact]
    public void PulseGuidesForTheGivenTime()
    {
        camera.Connected = true;
        Assert.True(camera.CanPulseGuide);
        camera.PulseGuide(GuideDirections.guideEast, 300);
        Assert.True(camera.IsPulseGuiding);
        Thread.Sleep(500);
        // The 300 ms pulse has ended by 500 ms.
        Assert.False(camera.IsPulseGuiding);
        Assert.Throws<InvalidValueException>(() => camera.PulseGuide(GuideDirections.guideNorth, -1));
    }

    /// <summary>
    /// Lists every control under c, depth first, each before its own children.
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
            // The timer stops once a visible setup form is found, so act runs only once.
            timer.Stop();
            act(form);
        };
        timer.Start();
    }

    [Fact]
    public void SetupDialogChoosesCameraAndModeThenReconnects()
    {
        camera.Connected = true;
        int listed = 0;
        OnDialog(f =>
        {
            var boxes = All(f).OfType<ComboBox>().ToArray();
            listed = boxes[0].Items.Count;                                  // the supported cameras only
            boxes[0].SelectedItem = boxes[0].Items.Cast<CameraDeviceInfo>().First(c => c.ModelName == "VA662C");
            // The second and third boxes hold the output mode and the conversion gain mode.
            boxes[1].SelectedItem = "RGB24";
            boxes[2].SelectedItem = "LCG";
            All(f).OfType<Button>().First(b => b.Text == "OK").PerformClick();
        });
        camera.SetupDialog();
        Assert.Equal(2, listed);
        using (var p = new Profile { DeviceType = "Camera" })
        {
            // va-2 is the id of the VA662C, the second guide camera.
            Assert.Equal("va-2", p.GetValue(id, "Camera Device ID"));
            Assert.Equal("VA662C", p.GetValue(id, "Camera Model Name"));
            Assert.Equal("RGB24", p.GetValue(id, "Camera Output Mode"));
            Assert.Equal("LCG", p.GetValue(id, "Conversion Gain Mode"));
        }
        // Pressing OK while connected leaves the camera connected on the new choice.
        Assert.True(camera.Connected);
        Assert.Equal(SensorType.Color, camera.SensorType);
        // RGB24 adds a third dimension of 3 colour planes.
        Assert.Equal(new[] { 1920, 1080, 3 }, Shape(Expose(0.1)));
        camera.NumX = 962;                                                  // rows of 2886 bytes
        // At 962 pixels × 3 bytes, each 2886-byte row is 2 bytes short of a multiple of 4, yet
        // both arrays keep the width of 962.
        Assert.Equal(new[] { 962, 1080, 3 }, Shape(Expose(0.1)));
        Assert.Equal(new[] { 962, 1080, 3 }, Shape(camera.ImageArrayVariant));
    }

    [Fact]
    public void RefusesCallsWithoutCameraAndRegionsOffTheSensor()
    {
        Assert.Throws<NotConnectedException>(() => camera.StartExposure(0.1, true));
        Environment.SetEnvironmentVariable("TOUPCAM_GUIDERS", "0");
        // With no guide cameras attached, connecting does not throw; Connected simply stays false.
        camera.Connected = true;
        Assert.False(camera.Connected);

        Environment.SetEnvironmentVariable("TOUPCAM_GUIDERS", "1");
        CameraHardware.cameraModelName = "VA662C";                          // not attached: the first supported
        camera.Connected = true;
        // The connect falls back to the VA225C, which is 1280 wide.
        Assert.Equal(1280, camera.CameraXSize);
        // No exposure has run yet, so there is no image to return.
        Assert.Throws<ASCOM.InvalidOperationException>(() => camera.ImageArray);
        Assert.Throws<InvalidValueException>(() => camera.StartX = 101);   // odd offset
        Assert.Throws<InvalidValueException>(() => camera.NumX = 8);       // under 16 pixels
        camera.BinX = 2;
        // Unequal binning is accepted when set and refused only when the exposure starts.
        Assert.Throws<InvalidValueException>(() => camera.StartExposure(0.1, true));   // 2 x 1
        camera.BinY = 2;
        // NumX is still the full-frame 1280, which runs off the sensor once it is binned by 2.
        Assert.Throws<InvalidValueException>(() => camera.StartExposure(0.1, true));   // 1280 binned columns
        // A negative duration is refused.
        Assert.Throws<InvalidValueException>(() => camera.StartExposure(-1, true));
    }
}
