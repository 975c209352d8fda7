/*
 * Exercises the MelreLia Camera driver through its ASCOM members, with its PlayerOne SDK calls
 * answered by the linked library; some tests also query PlayerOneCameraDLL with the connected
 * camera's ID to see what reached the SDK. xUnit makes a new instance per test, so the constructor
 * points the Profile and logs at a fresh temporary folder, clears the environment variables that
 * change the SDK's camera count and frame drops, and blanks the saved camera name and serial
 * before creating the driver. Setup-dialog tests queue a timer with OnForm before calling
 * SetupDialog, which blocks until the dialog closes.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.MelreLia;
using ASCOM.MelreLia.Properties;
using ASCOM.Utilities;
using POA.PlayerOneSDK;
using Xunit;

// The driver as a client creates it, over the stand-in SDK wrapper (stubs/PlayerOne): camera 0 is a cooled colour
// 1304 x 976 (bins 1, 2, 4; gain 0-600 capped at 450; 4 e/ADU at gain 0), camera 1 an uncooled mono 640 x 480.
public class CameraTests : IDisposable
{
    const string Id = "ASCOM.MelreLia.Camera";
    /// <summary>
    /// A new GUID per instance keeps each test's Profile and logs apart; Dispose deletes the
    /// folder.
    /// </summary>
    readonly string folder = Path.Combine(Path.GetTempPath(), "ascom072-" + Guid.NewGuid());
    readonly Camera camera;

    public CameraTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", folder);
        Environment.SetEnvironmentVariable("ASCOM_LOGS", folder);
        // Setting null removes the variable, undoing a camera count or frame-drop value left by an
        // earlier test in this process.
        Environment.SetEnvironmentVariable("POA_CAMERA_COUNT", null);
        Environment.SetEnvironmentVariable("POA_DROP_FRAMES", null);
        // Settings.Default lives for the whole process, so an empty serial makes connect start
        // from no saved camera and take camera 0.
        Settings.Default.CameraName = Settings.Default.SN = "";
        camera = new Camera();
    }

    public void Dispose()
    {
        // Guarded because several tests end with the camera already disconnected.
        if (camera.Connected) camera.Connected = false;
        Directory.Delete(folder, true);
    }

    void Reconnect(string sn)
    {
        // The serial takes effect at connect, so switching cameras needs a disconnect first; an
        // empty or unknown serial gives the first camera.
        camera.Connected = false;
        Settings.Default.SN = sn;
        camera.Connected = true;
    }

    int[,] Expose(double seconds)
    {
        camera.StartExposure(seconds, true);
        // Polls ImageReady every 20 ms for at most 100 tries (2 s), then reads the image as an
        // int[x, y] array.
        for (int i = 0; i < 100 && !camera.ImageReady; i++) Thread.Sleep(20);
        return (int[,])camera.ImageArray;
    }

    /// <summary>
    /// Searches child controls recursively and takes the first match, so a wrong name throws
    /// IndexOutOfRangeException.
    /// </summary>
    static T Find<T>(Form f, string name) where T : Control => (T)f.Controls.Find(name, true)[0];

    // A modal window is worked from a timer of this thread, which fires inside its loop.
    static void OnForm(Func<Form, bool> which, Action<Form> act)
    {
        var timer = new System.Windows.Forms.Timer { Interval = 100 };
        timer.Tick += (s, e) =>
        {
            // Looked for on every 100 ms tick until a visible form passes the which test.
            Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && which(f));
            if (form == null) return;
            // Stopped before act, since act may open a nested modal window whose message loop
            // would fire this timer again on the same form.
            timer.Stop();
            act(form);
        };
        timer.Start();
    }

    /// <summary>
    /// Matches only the driver's setup form, leaving other windows such as the custom-ID input box
    /// to other handlers.
    /// </summary>
    static void OnDialog(Action<Form> act) => OnForm(f => f is SetupDialogForm, act);

    [Fact]
    public void SetupDialogSavesTheChosenCameraAndItsSettingsForTheNextConnect()
    {
        // Queued before SetupDialog, which blocks until cmdOK closes the dialog.
        OnDialog(f =>
        {
            Find<ComboBox>(f, "comboBox_Cameras").SelectedIndex = 1;           // the mono camera
            Find<ComboBox>(f, "comboBox_PreSettings").SelectedIndex = 2;       // its unity gain 60, offset 8
            Find<ComboBox>(f, "comboBox_imgFormat").SelectedIndex = 0;         // RAW8
            Find<Button>(f, "cmdOK").PerformClick();
        });
        camera.SetupDialog();
        Assert.Equal("M640000022", Settings.Default.SN);
        using (var p = new Profile { DeviceType = "Camera" })
            Assert.Equal("60", p.GetValue(Id, "Gain", "STAR-M640"));
        camera.Connected = true;
        Assert.Equal("STAR-M640", camera.Name);
        Assert.Equal(60, camera.Gain);
        Assert.Equal(8, camera.Offset);
        // RAW8 gives 8-bit pixels, so MaxADU is 255.
        Assert.Equal(255, camera.MaxADU);
        Assert.Equal(3, Expose(1.0)[0, 0]);                                   // (8 + 1000 e / 1.0024 e/ADU) >> 8
    }

    [Fact]
    public void SetupDialogWhileConnectedSendsChangesToTheCameraAtOnce()
    {
        camera.Connected = true;
        OnDialog(f =>
        {
            // The camera choice is locked while connected.
            Assert.False(Find<ComboBox>(f, "comboBox_Cameras").Enabled);
            Find<ComboBox>(f, "comboBox_PreSettings").SelectedIndex = 3;       // highest analog gain 450, offset 40
            Find<ComboBox>(f, "comboBox_SenMode").SelectedIndex = 1;
            Find<Button>(f, "cmdCancel").PerformClick();
        });
        camera.SetupDialog();
        // Cancel still leaves gain, offset and sensor mode changed, since each was sent when
        // chosen.
        Assert.Equal(450, camera.Gain);
        Assert.Equal(40, camera.Offset);
        // Asked of the SDK directly, with the connected camera's ID, to see the mode reached the
        // camera.
        PlayerOneCameraDLL.POAGetSensorMode(camera.CameraProp.cameraID, out int mode);
        Assert.Equal(1, mode);
    }

    [Fact]
    public void CustomIdRenamesTheCameraAndALongOneIsRefused()
    {
        var names = new List<string>();
        OnDialog(f =>
        {
            var combo = Find<ComboBox>(f, "comboBox_Cameras");
            // The 17-character ID leaves the name unchanged, Guide1 is appended in parentheses,
            // and the empty ID clears it again, as the expected names show.
            foreach (string id in new[] { "seventeen-chars-1", "Guide1", "" })
            {
                // Queued before each click, since the click opens the input window modally and
                // blocks until its AcceptButton closes it.
                OnForm(i => !(i is SetupDialogForm), i =>
                {
                    i.Controls.OfType<TextBox>().Single().Text = id;
                    i.AcceptButton.PerformClick();
                });
                Find<Button>(f, "button_customID").PerformClick();
                // Item 0 is the first camera, whose listed name shows the ID applied.
                names.Add((string)combo.Items[0]);
            }
            Find<Button>(f, "cmdCancel").PerformClick();
        });
        camera.SetupDialog();
        Assert.Equal(new[] { "STAR-C1304", "STAR-C1304(Guide1)", "STAR-C1304" }, names);
    }

    [Fact]
    public void ConnectsToTheSavedCameraElseTheFirstAndDisconnects()
    {
        camera.Connected = true;
        Assert.Equal("STAR-C1304", camera.Name);
        Assert.Equal(SensorType.RGGB, camera.SensorType);
        Assert.Equal(new short[] { 1, 0 }, new[] { camera.BayerOffsetX, camera.BayerOffsetY });   // GRBG
        Assert.Equal(new[] { 1304, 976 }, new[] { camera.NumX, camera.NumY });
        Reconnect("M640000022");
        Assert.Equal(SensorType.Monochrome, camera.SensorType);
        // An unknown serial falls back to the first camera, as its 1304-pixel width shows.
        Reconnect("no-such-serial");
        Assert.Equal(1304, camera.CameraXSize);
        camera.Connected = false;
        Assert.False(camera.Connected);
        // Members that need the camera throw NotConnectedException once disconnected.
        Assert.Throws<NotConnectedException>(() => camera.ImageReady);
        Environment.SetEnvironmentVariable("POA_CAMERA_COUNT", "0");
        // With no cameras reported, connect throws DriverException and Connected stays false.
        Assert.Throws<DriverException>(() => camera.Connected = true);
        Assert.False(camera.Connected);
    }

    [Fact]
    public void ExposesAnImageFromTimeGainAndOffset()
    {
        camera.Connected = true;
        camera.Gain = 120;                                                    // 4 x 10^-0.6 = 1.0048 e/ADU
        camera.Offset = 40;
        camera.StartExposure(0.4, true);
        // StartExposure returns at once; the image is ready only after the 0.4 s, hence the 500 ms
        // sleep.
        Assert.False(camera.ImageReady);
        Assert.Equal(CameraStates.cameraExposing, camera.CameraState);
        Thread.Sleep(500);
        Assert.True(camera.ImageReady);
        var image = (int[,])camera.ImageArray;
        Assert.Equal(new[] { 1304, 976 }, new[] { image.GetLength(0), image.GetLength(1) });
        Assert.Equal(438, image[0, 0]);                                       // 1000 e/s x 0.4 s / 1.0048 + 40
        // The bottom-right pixel reads higher than the top-left, so the frame is not flat.
        Assert.True(image[1303, 975] > image[0, 0]);
        Assert.Equal(0.4, camera.LastExposureDuration);
        // Twice the time roughly doubles the signal: 800 e / 1.0048 + 40 ≈ 836.
        Assert.True(Expose(0.8)[0, 0] > 800);
        camera.StartExposure(0.3, true);
        camera.AbortExposure();                                               // stopped by hand: not restarted
        Thread.Sleep(400);
        Assert.False(camera.ImageReady);
        Assert.Equal(CameraStates.cameraIdle, camera.CameraState);
    }

    [Fact]
    public void RefusesTheImageBeforeOneIsTaken()
    {
        camera.Connected = true;
        // No exposure has run since connect, so both image properties throw.
        Assert.Throws<ASCOM.InvalidOperationException>(() => camera.ImageArray);
        Assert.Throws<ASCOM.InvalidOperationException>(() => camera.ImageArrayVariant);
    }

    [Fact]
    public void SendsTheExposureTimeToACameraSwitchedTo()
    {
        camera.Connected = true;
        Expose(0.4);
        Reconnect("M640000022");
        Expose(0.4);
        PlayerOneCameraDLL.POAGetConfig(camera.CameraProp.cameraID, PlayerOneCameraDLL.POAConfig.POA_EXP, out double exposure, out bool _);
        // The 0.4 s was set while camera 0 was connected; reading the SDK's exposure for camera 1
        // after its own exposure checks the time reached the switched-to camera.
        Assert.Equal(0.4, exposure);
    }

    [Fact]
    public void ReadsRegionsAtEachBinningAndFillsColumnsTheCameraCannotGive()
    {
        camera.Connected = true;
        camera.Gain = 0;
        camera.Offset = 10;
        camera.BinX = camera.BinY = 2;
        // Start and size are in binned pixels: StartX 100 at bin 2 is sensor column 200.
        camera.StartX = 100;
        camera.StartY = 50;
        camera.NumX = 201;                                                    // read from a 204 x 102 frame
        camera.NumY = 101;
        var image = Expose(0.1);
        Assert.Equal(new[] { 201, 101 }, new[] { image.GetLength(0), image.GetLength(1) });
        Assert.Equal(97, image[0, 0]);                                        // mean of sensor 200-201 x 100-101
        camera.BinX = camera.BinY = 4;
        camera.StartX = camera.StartY = 0;
        camera.NumX = 325;                                                    // no multiple of 4 fits 326: 324
        camera.NumY = 244;
        image = Expose(0.1);
        Assert.Equal(325, image.GetLength(0));
        // The filled column 324 equals column 322, two to its left, while the read column 323
        // between them is brighter.
        Assert.Equal(image[322, 7], image[324, 7]);
        Assert.True(image[323, 7] > image[322, 7]);
    }

    [Fact]
    public void RefusesRegionsAndBinningsTheCameraCannotTake()
    {
        camera.Connected = true;
        // Bin 5 exceeds MaxBinX 4 and is refused when set.
        Assert.Throws<InvalidValueException>(() => camera.BinX = 5);
        camera.NumX = 400;
        camera.NumY = 300;
        camera.BinX = camera.BinY = 3;                                        // below MaxBinX 4, but no bin of the camera
        // Bin 3 is accepted when set but refused at exposure start, with a message containing "set
        // failed".
        Assert.Contains("set failed", Assert.Throws<InvalidValueException>(() => camera.StartExposure(0.1, true)).Message);
        camera.BinY = 1;
        // Unequal bins are refused at exposure start.
        Assert.Contains("BinX != BinY", Assert.Throws<InvalidValueException>(() => camera.StartExposure(0.1, true)).Message);
        camera.BinX = 1;
        camera.StartX = 1000;
        // StartX 1000 plus NumX 400 is 1400, past the 1304-pixel width.
        Assert.Contains("too big", Assert.Throws<InvalidValueException>(() => camera.StartExposure(0.1, true)).Message);
        camera.StartX = 0;
        Assert.Throws<InvalidValueException>(() => camera.StartExposure(-1, true));
        // None of the refused starts leaves the camera out of idle.
        Assert.Equal(CameraStates.cameraIdle, camera.CameraState);
    }

    [Fact]
    public void ImageReadyRestartsALostFrameUpToThreeTimes()
    {
        // Three lost frames are recovered, four are not.
        foreach (int lost in new[] { 3, 4 })
        {
            Environment.SetEnvironmentVariable("POA_DROP_FRAMES", lost.ToString());
            // Reconnected for each drop count, with an empty serial so camera 0 is used.
            Reconnect("");
            camera.NumX = camera.NumY = 64;
            camera.StartExposure(0.1, true);
            bool ready = false;
            // ImageReady is what restarts a lost frame, so it is read every 150 ms for up to 1.2
            // s.
            for (int i = 0; i < 8 && !ready; i++)
            {
                Thread.Sleep(150);
                ready = camera.ImageReady;
            }
            Assert.Equal(lost == 3, ready);
        }
        // After the fourth loss the driver gives up and is idle again.
        Assert.Equal(CameraStates.cameraIdle, camera.CameraState);
    }

    [Fact]
    public void GainAndOffsetStayWithinTheCamerasRanges()
    {
        camera.Connected = true;
        Assert.Equal(450, camera.GainMax);                                    // the highest analog gain caps 600
        camera.Gain = 200;
        Assert.Equal(200, camera.Gain);
        // Gain scales e/ADU by 10^(-gain/200): 4 x 10^-1 = 0.4 at gain 200.
        Assert.Equal(0.4, camera.ElectronsPerADU, 6);
        // 0.4 e/ADU x 65536 levels = 26214.4 e.
        Assert.Equal(26214.4, camera.FullWellCapacity, 3);
        Assert.Throws<InvalidValueException>(() => camera.Gain = 451);
        camera.Offset = 60;
        Assert.Equal(60, camera.Offset);
        // 251 is past camera 0's offset range.
        Assert.Throws<InvalidValueException>(() => camera.Offset = 251);
        Assert.Equal(2000, camera.ExposureMax);
        Reconnect("M640000022");
        // The mono camera has its own lower limit.
        Assert.Equal(300, camera.GainMax);
    }

    [Fact]
    public void CoolsTowardsTheClampedTargetWhereTheCameraHasACooler()
    {
        camera.Connected = true;
        Assert.True(camera.CanSetCCDTemperature);
        camera.SetCCDTemperature = -10.7;
        // -10.7 is stored as -10, and -80 is clamped to -50.
        Assert.Equal(-10, camera.SetCCDTemperature);
        camera.SetCCDTemperature = -80;
        Assert.Equal(-50, camera.SetCCDTemperature);
        double before = camera.CCDTemperature;
        camera.CoolerOn = true;
        Assert.True(camera.CoolerOn);
        Thread.Sleep(1000);
        // One second of cooling must lower the sensor by more than a degree.
        Assert.True(camera.CCDTemperature < before - 1);
        Assert.True(camera.CoolerPower > 0);
        camera.CoolerOn = false;
        Assert.Equal(0, camera.CoolerPower);
        Reconnect("M640000022");
        Assert.False(camera.CanSetCCDTemperature);
        // The uncooled camera refuses any target.
        Assert.Throws<InvalidValueException>(() => camera.SetCCDTemperature = -10);
    }

    [Fact]
    public void PulseGuideHoldsTheLineForItsDuration()
    {
        camera.Connected = true;
        Assert.True(camera.CanPulseGuide);
        var watch = Stopwatch.StartNew();
        camera.PulseGuide(GuideDirections.guideWest, 300);
        // PulseGuide returns only after the pulse: at least about 300 ms (290 allows timer slack)
        // and under 2 s.
        Assert.InRange(watch.ElapsedMilliseconds, 290, 2000);
        Assert.False(camera.IsPulseGuiding);
        // The SDK's west guide line reads false once the pulse ends.
        PlayerOneCameraDLL.POAGetConfig(camera.CameraProp.cameraID, PlayerOneCameraDLL.POAConfig.POA_GUIDE_WEST, out bool line);
        Assert.False(line);
        Reconnect("M640000022");
        Assert.False(camera.CanPulseGuide);
    }

    [Fact]
    public void RegistersUnderCamera()
    {
        Camera.RegisterASCOM(typeof(Camera));
        using (var p = new Profile { DeviceType = "Camera" })
        {
            // Registration stores the driver's Description as the default value of its ID.
            Assert.Equal(camera.Description, p.GetValue(Id, ""));
            Camera.UnregisterASCOM(typeof(Camera));
            Assert.False(p.IsRegistered(Id));
        }
    }
}
