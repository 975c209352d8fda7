/*
 * Tests an ASCOM camera driver as a client would use it, with every folder it writes to
 * redirected. The constructor points the profile, log and data folders at a fresh temporary root
 * through environment variables and reloads the settings; Dispose disconnects, closes both library
 * cameras and deletes that root. Connect stores a camera name and ID in Settings before
 * connecting, while Create only builds a camera and sets its private userPath for the setup-dialog
 * tests. Expose starts a light exposure and polls ImageReady. The dialog tests hand their steps
 * for each form to User.On, then call SetupDialog.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using AlvaRa.ASISDK;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.ZALDETIACamera;
using ASCOM.ZALDETIACamera2;
using ASCOM.ZALDETIACamera2.Properties;
using Xunit;

// The driver as a client creates it, over the stand-in camera library (bin/libZALDETIACamera2.so): index 0 is camera
// ID 2, a USB3 colour cooled 1936 x 1096 with GPS that takes snapshots; index 1 camera ID 5, a USB2 mono 1280 x 960
// that delivers video frames. The settings live in a Profile folder of the test's own, the ini file and the preset
// XML under data and home folders of its own.
public class CameraTests : IDisposable
{
    /// <summary>
    /// Each test instance gets its own folder under the temp path, so no settings carry over to the
    /// next test.
    /// </summary>
    readonly string root = Path.Combine(Path.GetTempPath(), "075_" + Guid.NewGuid().ToString("N"));
    Camera camera;

    public CameraTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(root, "profile"));
        Environment.SetEnvironmentVariable("ASCOM_LOGS", Path.Combine(root, "logs"));
        // CreateDirectory returns the nested vendor folder; its Parent, root/data, becomes
        // XDG_DATA_HOME, so the ini file lands under the test's root.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Directory.CreateDirectory(Path.Combine(root, "data", "GARRINIX")).Parent.FullName);
        // Cleared so each test sees both cameras; tests that set it to 0 see none.
        Environment.SetEnvironmentVariable("ZALDETIA_CAMERA_COUNT", null);
        // Reload makes Settings.Default read again from the new profile folder, dropping values a
        // previous test left in memory.
        Settings.Default.Reload();
    }

    public void Dispose()
    {
        Environment.SetEnvironmentVariable("ZALDETIA_CAMERA_COUNT", null);
        // Only a connected camera is disconnected, since setting Connected on a new or failed
        // camera is not needed.
        if (camera != null && camera.Connected) camera.Connected = false;
        // Both IDs are closed at the library level too, covering a camera opened directly through
        // the library rather than through the driver.
        ZALDETIACameraDll2.ZALDETIACloseCamera(2);
        ZALDETIACameraDll2.ZALDETIACloseCamera(5);
        if (Directory.Exists(root)) Directory.Delete(root, true);
    }

    Camera Connect(string name = "", int id = 0)
    {
        // The name and ID are saved before the driver connects, because connecting reads them; an
        // empty name with ID 0 makes the driver take the first camera.
        Settings.Default.CamName = name;
        Settings.Default.SelectedCamID = id;
        camera = new Camera { Connected = true };
        return camera;
    }

    // Mono reads the home folder once a process: the driver's documents folder (the preset XML's) is pointed at
    // the test's own.
    Camera Create()
    {
        camera = new Camera();
        // userPath is private, so it is set by reflection on the fresh instance before any dialog
        // reads the preset file.
        typeof(Camera).GetField("userPath", BindingFlags.NonPublic | BindingFlags.Instance)
            .SetValue(camera, Directory.CreateDirectory(Path.Combine(root, "home")).FullName);
        return camera;
    }

    int[,] Expose(double seconds)
    {
        camera.StartExposure(seconds, true);
        // Polls ImageReady at most 200 times 25 ms apart, about 5 s, then reads ImageArray whether
        // or not it became ready.
        for (int i = 0; i < 200 && !camera.ImageReady; i++) Thread.Sleep(25);
        return (int[,])camera.ImageArray;
    }

    /// <summary>
    /// Find with true searches nested containers too; indexing [0] throws when no control has the
    /// name.
    /// </summary>
    static T Find<T>(Form form, string name) where T : Control => (T)form.Controls.Find(name, true)[0];

    static void Pick(ComboBox box, int index)
    {
        // The box is focused before the index changes, as it would be when a user picks an entry.
        box.Focus();
        box.SelectedIndex = index;
    }

    [Fact]
    public void ConnectsToTheSavedCameraElseTheFirstAndDisconnects()
    {
        // With no saved name and ID 0, the driver connects to index 0, camera ID 2.
        Assert.Equal("GARRINIX ZALDETIA410MC Cool", Connect().Name);
        Assert.Equal(1936, camera.CameraXSize);
        Assert.Equal(SensorType.RGGB, camera.SensorType);
        Assert.Equal(65535, camera.MaxADU);                                 // RAW16 where the camera has it
        camera.Connected = false;
        // Once disconnected, size queries throw NotConnectedException rather than returning the
        // last values.
        Assert.Throws<NotConnectedException>(() => camera.CameraXSize);
        var ini = new IniFile();
        // The second camera's ini section is written before it connects, so gain 42 and the zeroed
        // flags are what connecting applies.
        ini.writeValue("GARRINIX ZALDETIA120MM", "Gain", "42");
        foreach (string key in new[] { "Offset", "USBLimit", "Mono", "AntiDew" }) ini.writeValue("GARRINIX ZALDETIA120MM", key, "0");
        Assert.Equal(1280, Connect("GARRINIX ZALDETIA120MM", 5).CameraXSize);
        Assert.Equal(42, camera.Gain);                                      // the saved camera's values applied
        Assert.Equal(255, camera.MaxADU);                                   // the saved type, RAW8
        camera.Connected = false;
        // A camera count of 0 leaves the library with no cameras, so connecting fails with this
        // DriverException message.
        Environment.SetEnvironmentVariable("ZALDETIA_CAMERA_COUNT", "0");
        Assert.Equal("Communication Failure", Assert.Throws<DriverException>(() => Connect()).Message);
        Assert.False(camera.Connected);
    }

    [Fact]
    public void SnapshotMakesTheImageOfTheRegionAndBinning()
    {
        // Stopping straight after starting a 2 s exposure returns the camera to idle with no
        // image.
        Connect().StartExposure(2, true);
        camera.StopExposure();
        Assert.Equal(CameraStates.cameraIdle, camera.CameraState);
        Assert.False(camera.ImageReady);
        camera.StartExposure(0.4, true);
        // Right after the start no image is ready yet; Expose then begins its own 0.4 s exposure.
        Assert.False(camera.ImageReady);
        var full = Expose(0.4);
        Assert.Equal(new[] { 1936, 1096 }, new[] { full.GetLength(0), full.GetLength(1) });
        // The far corner is brighter than the near one, and doubling the time brightens the same
        // pixel, so pixel values follow both position and exposure.
        Assert.True(full[1935, 1095] > full[1, 1]);
        Assert.True(Expose(0.8)[1, 1] > full[1, 1]);
        camera.BinX = camera.BinY = 2;
        // NumX and NumY count binned pixels: 400 x 300 at bin 2 covers 800 x 600 sensor pixels.
        camera.NumX = 400; camera.NumY = 300;
        camera.StartX = 102; camera.StartY = 51;                            // the camera starts at 100, 50
        var binned = Expose(0.4);
        Assert.Equal(new[] { 400, 300 }, new[] { binned.GetLength(0), binned.GetLength(1) });
        // StartX reads back 100, the start the camera took, not the 102 requested.
        Assert.Equal(100, camera.StartX);
        // the requested pixel (204, 102) of the sensor is at [0, 0], four pixels summed: about 4 x the unbinned one
        Assert.InRange(binned[0, 0], 4 * full[204, 102] - 640, 4 * full[204, 102]);
        camera.BinX = camera.BinY = 1;
        // Binning 5 is rejected as soon as it is set.
        Assert.Throws<InvalidValueException>(() => camera.BinX = 5);
        Assert.Throws<InvalidValueException>(() => camera.StartExposure(-1, true));
        camera.NumX = 2000;
        // NumX 2000 at bin 1 exceeds the 1936-pixel width; the check happens at StartExposure, not
        // when NumX is set.
        Assert.Throws<InvalidValueException>(() => camera.StartExposure(0.1, true));
    }

    [Fact]
    public void VideoCameraIsReadyAfterTheFirstFrameItDrops()
    {
        var ini = new IniFile();
        foreach (string key in new[] { "Gain", "Offset", "USBLimit", "Mono", "AntiDew" }) ini.writeValue("GARRINIX ZALDETIA120MM", key, "0");
        // The image type is saved before Connect so that connecting reads it.
        Settings.Default.ImageType = 1;
        Connect("GARRINIX ZALDETIA120MM", 5);
        var watch = System.Diagnostics.Stopwatch.StartNew();
        camera.StartExposure(0.2, true);
        // In video mode the state is exposing straight after the start.
        Assert.Equal(CameraStates.cameraExposing, camera.CameraState);
        // Polls at most 100 times 20 ms apart, about 2 s.
        for (int i = 0; i < 100 && !camera.ImageReady; i++) Thread.Sleep(20);
        Assert.True(watch.ElapsedMilliseconds >= 390);                      // the first frame, at 0.2 s, is dropped
        var image = (int[,])camera.ImageArray;
        Assert.Equal(new[] { 1280, 960 }, new[] { image.GetLength(0), image.GetLength(1) });
        Assert.True(image[1279, 959] > image[0, 0]);
        // This camera reports that it cannot stop an exposure.
        Assert.False(camera.CanStopExposure);
    }

    [Fact]
    public void GainOffsetCoolerAndGuiding()
    {
        Connect();
        Assert.Equal(313, camera.GainMax);                                  // capped at the lowest-read-noise gain
        camera.Gain = 200;
        Assert.Equal(200, camera.Gain);
        // 400 is above GainMax 313, so it is refused.
        Assert.Throws<InvalidValueException>(() => camera.Gain = 400);
        Assert.Equal(50, camera.Offset);                                    // no saved offset: the camera's
        camera.Offset = 20;
        // A new offset is written to Settings.Default at once.
        Assert.Equal(20, Settings.Default.Offset);
        // The linkage key is written to the connected camera's own section before the cooler is
        // switched on, so CoolerOn finds it.
        new IniFile().writeValue(camera.Name, "AntiDewAndCoolerLinkage", "1");
        camera.CoolerOn = true;
        Assert.Equal("1", new IniFile().readValue(camera.Name, "AntiDew"));   // the heater follows the cooler
        camera.SetCCDTemperature = -10.7;
        // -10.7 is kept as -10: the set point holds whole degrees, cut toward zero.
        Assert.Equal(-10, camera.SetCCDTemperature);
        Thread.Sleep(1600);
        Assert.InRange(camera.CCDTemperature, 15.0, 18.7);                  // a degree a second towards -10
        Assert.True(camera.CoolerPower > 0);
        // -45 lies outside the set points the driver accepts.
        Assert.Throws<InvalidValueException>(() => camera.SetCCDTemperature = -45);
        var watch = System.Diagnostics.Stopwatch.StartNew();
        // PulseGuide returns only after the full 200 ms, so IsPulseGuiding is already false
        // afterwards.
        camera.PulseGuide(GuideDirections.guideWest, 200);
        Assert.True(watch.ElapsedMilliseconds >= 200);
        Assert.False(camera.IsPulseGuiding);
    }

    [Fact]
    public void GpsLinesAndCommandsFollowTheSnapshot()
    {
        Connect();
        // Before any snapshot there is no GPS data to report.
        Assert.Equal("GPS data not ready", camera.CommandString("GetLatitude", false));
        // The parameter must be two comma-separated numbers with the start line below the end
        // line; otherwise the action returns one of these two texts instead of throwing.
        Assert.Equal("SetGPSStartEndLine startLine should < endLine", camera.Action("SetGPSStartEndLine", "500,100"));
        Assert.Equal("SetGPSStartEndLine actionParameters error", camera.Action("SetGPSStartEndLine", "5"));
        Assert.Equal("Set GPS Start Line: ZALDETIA_SUCCESS  Set GPS End Line: ZALDETIA_SUCCESS",
            camera.Action("SetGPSStartEndLine", "0,1000"));
        Expose(0.5);
        Assert.Equal(0.52, camera.LastExposureDuration, 3);                 // 1000 lines of 20 us after the exposure
        Assert.Equal("+50.1109", camera.CommandString("GetLatitude", false));
        Assert.Equal("112.5", camera.CommandString("GetAltitude", false));
        // The exposure's start time is the same string as the GPS time of the start line.
        Assert.Equal(camera.LastExposureStartTime, camera.CommandString("GetStartLineGPSTime", false));
        Assert.Equal(DateTime.UtcNow.ToString("yyyy-MM-dd"), camera.LastExposureStartTime.Substring(0, 10));
        // Unknown commands answer with text rather than an exception.
        Assert.Equal("command not found", camera.CommandString("GetSpeed", false));
    }

    [Fact]
    public void SetupDialogSavesTheChosenCameraAndItsValues()
    {
        // The dialog runs while the camera is not connected, so the camera list is open.
        Create();
        using (var user = new User())
        {
            user.On<SetupDialogForm>(f =>
            {
                var cameras = Find<ComboBox>(f, "comboBox_Cameras");
                // Each entry is the camera name followed by its ID in brackets.
                Assert.Equal(new[] { "GARRINIX ZALDETIA410MC Cool(ID2)", "GARRINIX ZALDETIA120MM(ID5)" }, cameras.Items.Cast<string>());
                var advanced = Find<CheckBox>(f, "checkBox_advance");
                advanced.Focus();
                advanced.Checked = true;
                // The fan half-speed box shows for the cooled first camera and hides once the
                // second is picked.
                Assert.True(Find<CheckBox>(f, "checkBoxFanHalfSpeed").Visible);
                cameras.SelectedIndex = 1;
                Assert.False(Find<CheckBox>(f, "checkBoxFanHalfSpeed").Visible);
                Pick(Find<ComboBox>(f, "comboBox_ImageType"), 0);           // RAW8
                var gain = Find<MB.Controls.ColorSlider>(f, "trackBarGain");
                Assert.Equal(60, gain.MarkerPosition);                      // unity gain at 2 e/ADU
                gain.Focus();
                for (int i = 0; i < 3; i++)                                 // the right arrow key, three times
                    typeof(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic | BindingFlags.Instance)
                        .Invoke(gain, new object[] { new KeyEventArgs(Keys.Right) });
                // OK saves the picked camera, image type and gain.
                Find<Button>(f, "cmdOK").PerformClick();
            });
            camera.SetupDialog();
        }
        // Reload reads back what the dialog saved to disk rather than the values held in memory.
        Settings.Default.Reload();
        Assert.Equal("GARRINIX ZALDETIA120MM", Settings.Default.CamName);
        Assert.Equal(5, Settings.Default.SelectedCamID);
        // The gain is saved as text in the chosen camera's ini section.
        Assert.Equal("3", new IniFile().readValue("GARRINIX ZALDETIA120MM", "Gain"));
        // Connecting now uses the saved camera, its gain of 3 and the RAW8 type.
        camera.Connected = true;
        Assert.Equal(1280, camera.CameraXSize);
        Assert.Equal(3, camera.Gain);
        Assert.Equal(255, camera.MaxADU);
        using (var user = new User())                                       // connected: applied at once
        {
            user.On<SetupDialogForm>(f =>
            {
                // While connected the camera list is disabled.
                Assert.False(Find<ComboBox>(f, "comboBox_Cameras").Enabled);
                Pick(Find<ComboBox>(f, "comboBox_ImageType"), 1);           // RAW16
                Find<Button>(f, "cmdOK").PerformClick();
            });
            camera.SetupDialog();
        }
        Assert.Equal(65535, camera.MaxADU);
        // The new type applies to the next exposure without reconnecting.
        Assert.Equal(1280, Expose(0.1).GetLength(0));
    }

    [Fact]
    public void EachFixedPresetTakesItsOwnOffset()
    {
        Create();
        // Each pick writes its preset's offset into Settings.Default, read before the next pick
        // overwrites it.
        var offsets = new int[3];
        using (var user = new User())
        {
            user.On<SetupDialogForm>(f =>
            {
                for (int i = 0; i < 3; i++)
                {
                    Pick(Find<ComboBox>(f, "comboBox_PreSetting"), i);
                    offsets[i] = Settings.Default.Offset;
                }
                // Cancel closes the dialog; only the offsets read during the picks are checked.
                Find<Button>(f, "cmdCancel").PerformClick();
            });
            camera.SetupDialog();
        }
        Assert.Equal(new[] { 10, 30, 50 }, offsets);                      // highest dynamic range, unity gain, lowest read noise
    }

    [Fact]
    public void SetupDialogPresetsAliasAndNoCamera()
    {
        // The preset file sits in a subfolder of the home folder that Create gives the driver.
        string xml = Path.Combine(Directory.CreateDirectory(Path.Combine(root, "home", "ZWO")).FullName, "ZALDETIACameraConfig.xml");
        // One user preset for the camera model, named Moon with gain 100; it is listed after the
        // three fixed presets and manual.
        File.WriteAllText(xml, "<preSetting><ZALDETIA410><item><Comment>Moon</Comment><Gain>100</Gain></item></ZALDETIA410></preSetting>");
        Create();
        using (var user = new User())
        {
            user.On<SetPreSettingForm>(f =>
            {
                var grid = Find<DataGridView>(f, "dataGridView1");
                Assert.False(grid.Columns["xmlOffset"].Visible);            // no offset outside the advanced settings
                grid.Focus();
                // The non-numeric gain x1 raises the one message checked after the dialog, and the
                // following numeric 150 is then accepted.
                foreach (var (column, text) in new[] { ("xmlComment", "Deep sky"), ("xmlGain", "x1"), ("xmlGain", "150") })
                {
                    grid.CurrentCell = grid.Rows[0].Cells[column];
                    // BeginEdit must succeed for each cell; a failure names the column and text.
                    Assert.True(grid.BeginEdit(true), column + " " + text);
                    grid.EditingControl.Text = text;
                    grid.EndEdit();
                }
                Find<Button>(f, "button_OK").PerformClick();
            });
            user.On<RWIDForm>(f =>
            {
                Find<TextBox>(f, "textBox_ID").Text = "Guide1";
                Find<Button>(f, "button_ok").PerformClick();
            });
            user.On<SetupDialogForm>(f =>
            {
                var presets = Find<ComboBox>(f, "comboBox_PreSetting");
                Assert.Equal(new[] { "Low Gain", "Middle Gain", "High Gain", "manual", "Moon" }, presets.Items.Cast<string>());
                Pick(presets, 2);                                           // lowest read noise
                // The third fixed preset sets gain 313, the same as GainMax when connected.
                Assert.Equal("313", Find<Label>(f, "labelValGain").Text);
                Find<Button>(f, "button_presetting_more").PerformClick();
                // After the editor closes, the fifth entry shows the edited comment.
                Assert.Equal("Deep sky", presets.Items[4]);
                Pick(presets, 4);
                Assert.Equal("150", Find<Label>(f, "labelValGain").Text);
                Find<Button>(f, "button_cameraID").PerformClick();
                // The ID typed in the ID dialog replaces the number in the camera's entry.
                Assert.Equal("GARRINIX ZALDETIA410MC Cool(Guide1)", Find<ComboBox>(f, "comboBox_Cameras").Text);
                Find<Button>(f, "cmdOK").PerformClick();
            });
            camera.SetupDialog();
            Assert.Equal(new[] { "Input must be numeric" }, user.Messages);
        }
        // Lines are trimmed and joined so the check does not depend on how the XML is indented.
        Assert.Contains("<item><Comment>Deep sky</Comment><Gain>150</Gain></item>",
            string.Concat(File.ReadAllLines(xml).Select(line => line.Trim())));
        // OK with the edited preset chosen saves its gain 150 for this camera.
        Assert.Equal("150", new IniFile().readValue("GARRINIX ZALDETIA410MC Cool", "Gain"));
        // The dialog wrote the typed ID into camera 2 itself; opening it directly and writing over
        // that ID gives later tests the listing they expect.
        ZALDETIACameraDll2.ZALDETIAOpenCamera(2);
        ZALDETIACameraDll2.ZALDETIASetID(2, new ZALDETIACameraDll2.ZALDETIA_ID { id = new byte[8] });   // for the other tests
        Environment.SetEnvironmentVariable("ZALDETIA_CAMERA_COUNT", "0");
        using (var user = new User())
        {
            // With the count at 0 the dialog reports that no camera was found.
            camera.SetupDialog();
            Assert.Equal(new[] { "No ZALDETIA camera detected" }, user.Messages);
        }
    }
}
