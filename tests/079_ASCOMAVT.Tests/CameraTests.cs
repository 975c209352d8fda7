/*
 * Tests the camera driver through the ASCOM Camera interface over a camera library whose camera
 * list is set by the AVT_CAMERAS variable; leaving it unset gives the default camera. Each test
 * has its own profile folder and connects through Connect, which sets the variable before the
 * Camera is made; Dispose disconnects and clears the variable. Exposures are started and then
 * polled for ImageReady for up to five seconds. Setup dialogs are modal, so a Windows Forms timer
 * started before the call finds the visible form and works it from inside the dialog's loop.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ASCOM.AVT;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using Xunit;

// The driver as a client creates it, over the stand-in object model (stubs/AVTUniversal): by default one Camera Link
// camera GT1290M, 1280 x 960, gain 0..30 dB, free modes decimating by 1, 2 and 4. No licence file lies beside the
// driver: the code sets its licence flag itself and never reads one.
public class CameraTests : IDisposable
{
    /// <summary>
    /// A folder for each test, removed in Dispose only if the driver created it.
    /// </summary>
    readonly string profile = Path.Combine(Path.GetTempPath(), "ascom079-" + Guid.NewGuid());
    Camera camera;

    public CameraTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        // Cleared so that a camera list left by another test does not carry over.
        Environment.SetEnvironmentVariable("AVT_CAMERAS", null);
    }

    public void Dispose()
    {
        // Only a connected camera is disconnected, so a test that never connected still disposes
        // without error.
        if (camera != null && camera.Connected) camera.Connected = false;
        Environment.SetEnvironmentVariable("AVT_CAMERAS", null);
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }

    Camera Connect(string cameras = null)
    {
        // Set before the Camera is created, so the library sees this test's camera list when
        // connecting.
        Environment.SetEnvironmentVariable("AVT_CAMERAS", cameras);
        camera = new Camera();
        camera.Connected = true;
        return camera;
    }

    int[,] Expose(double seconds)
    {
        // true asks for a light frame; ImageReady must be false right after the start.
        camera.StartExposure(seconds, true);
        Assert.False(camera.ImageReady);
        // Polls up to 100 times at 50 ms; if no image arrives, reading ImageArray is left to fail
        // the test.
        for (int i = 0; i < 100 && !camera.ImageReady; i++) Thread.Sleep(50);
        return (int[,])camera.ImageArray;
    }

    /// <summary>
    /// Flattens the control tree depth first, each control before its children, so nested labels
    /// and buttons are found.
    /// </summary>
    static IEnumerable<Control> All(Control c) => c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(All(x)));

    // The dialog is modal: a timer of this thread fires inside its loop and works it as a user would.
    static void OnDialog<T>(Action<T> act) where T : Form
    {
        // A Windows Forms timer ticks on this thread's message loop, which the modal dialog keeps
        // pumping while SetupDialog blocks.
        var timer = new System.Windows.Forms.Timer { Interval = 100 };
        timer.Tick += (s, e) =>
        {
            T form = Application.OpenForms.OfType<T>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            // Stopped before acting, so a second tick cannot work the same form again.
            timer.Stop();
            act(form);
        };
        timer.Start();
    }

    [Fact]
    public void SetupDialogShowsTheDriverFolderThenWhileConnectedSetsTheGain()
    {
        camera = new Camera();
        string shown = null;
        OnDialog<SetupDialogForm>(f =>
        {
            // The first label in tree order holds the folder shown.
            shown = All(f).OfType<Label>().First().Text;
            All(f).OfType<Button>().Single(b => b.Text == "OK").PerformClick();
        });
        camera.SetupDialog();
        Assert.Equal(Path.GetDirectoryName(typeof(Camera).Assembly.Location), shown);

        camera.Connected = true;
        OnDialog<Camera_settings_Form>(f =>
        {
            var bar = All(f).OfType<TrackBar>().Single();
            // The gain range is 0 to 30, and the bar starts at 15, half way.
            Assert.Equal(new[] { 0, 30, 15 }, new[] { bar.Minimum, bar.Maximum, bar.Value });
            bar.Value = 24;                                                 // dragged: the bar raises Scroll
            // Setting Value does not raise Scroll, so the protected OnScroll is called by
            // reflection, as a drag would call it.
            typeof(TrackBar).GetMethod("OnScroll", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(bar, new object[] { EventArgs.Empty });
            All(f).OfType<Button>().Single(b => b.Text == "Apply").PerformClick();
        });
        camera.SetupDialog();
        Assert.Equal(24, camera.Gain);
    }

    [Fact]
    public void ConnectsAtFullFrameAndHalfGainAndDisconnects()
    {
        Connect();
        Assert.True(camera.Connected);
        Assert.Equal("AVT", camera.Name);
        // Full frame: the region equals the 1280 by 960 sensor and starts at 0,0.
        Assert.Equal(new[] { 1280, 960, 1280, 960, 0, 0 },
                     new[] { camera.CameraXSize, camera.CameraYSize, camera.NumX, camera.NumY, camera.StartX, camera.StartY });
        Assert.Equal(15, camera.Gain);
        Assert.Equal(3.75, camera.PixelSizeX);
        Assert.Equal(2.5e-5, camera.ExposureMin);
        Assert.Equal(60, camera.ExposureMax);
        camera.Connected = false;
        Assert.False(camera.Connected);
        Assert.Throws<ASCOM.NotConnectedException>(() => camera.CommandString("x", false));
        // The camera is taken straight from the library, not through the driver.
        var unit = AlliedVisionTech.UniControlNet.UniControl.GetCameras()[0];    // closed in the camera's library too
        Assert.Throws<System.InvalidOperationException>(() => unit.GetFeatureValue(AlliedVisionTech.UniControlNet.enUniFeature.UniFeatureGain));
        camera.Connected = true;                                            // and opened again
        camera.Gain = 20;
        Assert.Equal(20, camera.Gain);
    }

    [Fact]
    public void ExposesTheRegionForTheDurationWithoutALicenceFile()
    {
        Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(typeof(Camera).Assembly.Location), "genie.bin")));
        Connect();
        // Before any exposure there is no duration to report, so the property throws.
        Assert.Throws<ASCOM.ValueNotSetException>(() => camera.LastExposureDuration);
        var full = Expose(0.2);
        Assert.Equal(new[] { 1280, 960 }, new[] { full.GetLength(0), full.GetLength(1) });
        Assert.Equal(CameraStates.cameraIdle, camera.CameraState);
        Assert.True(full[1279, 0] > full[0, 0]);                            // brighter to the right
        camera.StartX = 640;
        camera.StartY = 100;
        camera.NumX = 200;
        camera.NumY = 50;
        var region = Expose(0.6);                                           // a new image, not the last one
        Assert.Equal(new[] { 200, 50 }, new[] { region.GetLength(0), region.GetLength(1) });
        Assert.Equal(0.6, camera.LastExposureDuration, 6);
        Assert.True(region[0, 0] > full[640, 100] * 2);                     // three times the light, less the black level
    }

    [Fact]
    public void RegionOffTheSensorFailsTheExposureWithNoImage()
    {
        Connect();
        // A local function, so the same failing setup is checked both before and after a good
        // grab.
        void Fails()
        {
            camera.StartX = 1200;                                           // 200 wide from 1200: off the 1280-wide sensor
            camera.StartExposure(0.2, true);
            Thread.Sleep(500);
            Assert.False(camera.ImageReady);
            Assert.Equal(CameraStates.cameraError, camera.CameraState);
        }
        camera.NumX = 200;
        Fails();                                                            // no grab prepared yet
        camera.StartX = 1000;
        // 1000 plus 200 stays within 1280, so this exposure succeeds with a 200-pixel width.
        Assert.Equal(200, Expose(0.2).GetLength(0));
        Fails();                                                            // the last grab's setup is not reused
    }

    [Fact]
    public void CameraLeftInMono12GivesSixteenBitSamples()
    {
        // The library is initialised directly so that its free mode can be switched to 12-bit
        // before the driver connects.
        AlliedVisionTech.UniControlNet.UniControl.Init();
        var mode = AlliedVisionTech.UniControlNet.UniControl.GetCameras()[0].CurFreeMode;
        mode.ColorCode = AlliedVisionTech.UniFoundationNet.enUniColorCode.UniColorMONO_12;
        try
        {
            Connect();
            var image = Expose(0.2);
            Assert.True(camera.ImageReady);
            Assert.Equal(new[] { 1280, 960 }, new[] { image.GetLength(0), image.GetLength(1) });
            Assert.True(image[1279, 959] > image[0, 0] && image[0, 0] > 255);   // whole samples, left aligned
            // Samples fill 16 bits, so the full scale is 65535.
            Assert.Equal(65535, camera.MaxADU);
        }
        finally
        {
            // Restored in finally because the mode is held by the library, and later tests expect
            // 8-bit mono.
            mode.ColorCode = AlliedVisionTech.UniFoundationNet.enUniColorCode.UniColorMONO_08;
        }
    }

    [Fact]
    public void BinsBothAxesThroughTheDecimatingModes()
    {
        Connect();
        var unbinned = Expose(0.3);
        camera.BinX = 2;
        camera.BinY = 2;
        // Binning by 2 halves the region: 1280 / 2 = 640 and 960 / 2 = 480.
        Assert.Equal(new[] { 2, 2, 640, 480 }, new[] { camera.BinX, camera.BinY, camera.NumX, camera.NumY });
        var binned = Expose(0.3);
        Assert.Equal(new[] { 640, 480 }, new[] { binned.GetLength(0), binned.GetLength(1) });
        Assert.True(binned[300, 200] > unbinned[600, 400] * 2);             // four pixels' charge
        camera.BinX = 5;                                                    // beyond the modes: logged, no change
        Assert.Equal(2, camera.BinX);
        camera.BinX = 3;                                                    // taken as 4
        // 3 becomes the next mode up, 4, giving 1280 / 4 = 320.
        Assert.Equal(new[] { 4, 320 }, new[] { camera.BinX, camera.NumX });
        camera.Connected = false;
        camera.Connected = true;                                            // connecting starts again unbinned
        Assert.Equal(new[] { 1, 1280 }, new[] { camera.BinX, camera.NumX });
    }

    [Fact]
    public void ContinuousShotStartsAgainAfterAFinishedGrab()
    {
        Connect();
        var first = Expose(0.2);
        // The private Cameras field holds the driver's camera layer; its methods are reached by
        // reflection.
        object cameras = typeof(Camera).GetField("Cameras", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(camera);
        cameras.GetType().GetMethod("ContinuousShot").Invoke(cameras, null);      // the camera layer's own call
        // Waits up to five seconds for ImageArray to return a different array from the last
        // grab's.
        for (int i = 0; i < 100 && camera.ImageArray == first; i++) Thread.Sleep(50);
        Assert.NotSame(first, camera.ImageArray);
        // Stopped so that the continuous grab does not outlive the test.
        cameras.GetType().GetMethod("Stop").Invoke(cameras, null);
    }

    [Fact]
    public void GainWithinItsRangeBrightensTheImage()
    {
        Connect();
        camera.Gain = 5;
        var low = Expose(0.4);
        camera.Gain = 40;                                                   // beyond GainMax: ignored
        Assert.Equal(5, camera.Gain);
        camera.Gain = 25;
        // Twenty units more gain must give more than five times the value at the same pixel for
        // the same exposure.
        Assert.True(Expose(0.4)[600, 400] > low[600, 400] * 5);
    }

    [Fact]
    public void AbortsOnlyWhenIdle()
    {
        Connect();
        // Aborting while idle is allowed and throws nothing.
        camera.AbortExposure();
        camera.StartExposure(0.5, true);
        Thread.Sleep(100);
        Assert.Equal(CameraStates.cameraExposing, camera.CameraState);
        // While an exposure is under way, the driver refuses to abort.
        Assert.Throws<ASCOM.InvalidOperationException>(() => camera.AbortExposure());
        for (int i = 0; i < 100 && !camera.ImageReady; i++) Thread.Sleep(50);
        // Once the image is ready the camera is idle again, and abort is accepted.
        camera.AbortExposure();
    }

    [Fact]
    public void GigECameraDoesNotBinAndModelGivesSensorAndWell()
    {
        // A camera entry that gives a model and a GigE link.
        Connect("acA640-100gm/GigE");
        // The model sets the sensor name, full-well capacity and pixel size.
        Assert.Equal(new object[] { "ICX618", 8000.0, 9.0 }, new object[] { camera.SensorName, camera.FullWellCapacity, camera.PixelSizeX });
        camera.BinX = 2;
        // Binning is not applied to a GigE camera, so BinX stays 1 and the width stays full.
        Assert.Equal(new[] { 1, 1280 }, new[] { camera.BinX, camera.NumX });
    }

    [Fact]
    public void RegistersUnderCamera()
    {
        // Registration writes the description as the default value under the driver's id;
        // unregistering removes it while the same Profile is still open.
        Camera.RegisterASCOM(typeof(Camera));
        using (var p = new Profile { DeviceType = "Camera" })
        {
            Assert.Equal("ASCOM Camera Driver for AVT.", p.GetValue("ASCOM.AVT.Camera", ""));
            Camera.UnregisterASCOM(typeof(Camera));
            Assert.False(p.IsRegistered("ASCOM.AVT.Camera"));
        }
    }
}
