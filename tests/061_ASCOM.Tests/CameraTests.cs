/*
 * Drives the camera driver the way a client does. A modal setup dialog is worked by a UI-thread
 * timer, and settings are read back from a profile directory that belongs to one test instance.
 * Create picks a camera and saves the choice; a later new Camera reads that choice when it
 * connects. Expose starts an exposure, waits, and returns the image, which the tests use to check
 * region, binning, gain, shutter and time. Other tests cover cooling, guiding, the offset
 * commands, the filter-wheel shared memory and the buffer log window.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.PELSAVEL;
using ASCOM.Utilities;
using Xunit;

// The driver as a client creates it, over the stand-in camera library (bin/libnorretiaccd.so): camera 0 is
// NORRETIA268M-5f2e81 (cooled mono 1040 x 780, bins 1 to 4, DDR buffer), camera 1 MINICAM5F-0b77d4 (cooled
// colour 656 x 488 with a shutter, bins 1 and 2, a filter wheel that reports its slot); a POLEMASTER is skipped.
public class CameraTests : IDisposable
{
    const string Id = "ASCOM.PELSAVEL.Camera";
    /// <summary>
    /// A new Guid gives every test instance its own profile directory, and Dispose deletes it with
    /// all its contents.
    /// </summary>
    readonly string profile = Path.Combine(Path.GetTempPath(), "ascom061-" + Guid.NewGuid());
    Camera camera;

    public CameraTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
    }

    public void Dispose()
    {
        // The camera is disconnected only if it is still connected, so tests that end
        // disconnected, or never connect, pass through.
        if (camera != null && camera.Connected) camera.Connected = false;
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }

    /// <summary>
    /// The search includes nested controls, and indexing the first match throws if no control has
    /// that name.
    /// </summary>
    static T Find<T>(Control form, string name) where T : Control => (T)form.Controls.Find(name, true)[0];

    // A modal dialog: a timer of this thread fires inside its loop and works it as a user would.
    static void OnDialog<F>(Action<F> act) where F : Form
    {
        var timer = new System.Windows.Forms.Timer { Interval = 100 };
        timer.Tick += (s, e) =>
        {
            F form = Application.OpenForms.OfType<F>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            // The timer stops before act runs, so act runs once; act may open a nested modal
            // dialog whose own timer would then drive it.
            timer.Stop();
            act(form);
        };
        timer.Start();
    }

    // The setup dialog, as a user picks the camera and presses OK.
    Camera Create(int index, Action<SetupDialogForm> more = null)
    {
        camera = new Camera();
        OnDialog<SetupDialogForm>(f =>
        {
            Find<ComboBox>(f, "coboCamereName").SelectedIndex = index;
            // Overscan removal is switched off first, and more runs after it, so a caller can
            // still switch it back on before OK is pressed.
            Find<CheckBox>(f, "chkBox_removeOverscan").Checked = false;
            more?.Invoke(f);
            Find<Button>(f, "cmdOK").PerformClick();
        });
        camera.SetupDialog();
        return camera;
    }

    string Saved(string name, string subKey)
    {
        // Per-camera settings sit under a subkey named after the camera, and LastCamId sits under
        // the empty subkey.
        using (var p = new Profile { DeviceType = "Camera" }) return p.GetValue(Id, name, subKey);
    }

    int[,] Expose(double seconds, bool light = true)
    {
        camera.StartExposure(seconds, light);
        Thread.Sleep((int)(seconds * 1000));
        // After the exposure time the loop polls ImageReady for up to a further 100 × 20 ms = 2 s,
        // then reads ImageArray whether or not the image is ready.
        for (int i = 0; i < 100 && !camera.ImageReady; i++) Thread.Sleep(20);
        return (int[,])camera.ImageArray;
    }

    [Fact]
    public void SetupDialogChoosesTheCameraAndSavesItsSettings()
    {
        Create(1, f =>
        {
            Assert.Equal(new[] { "NORRETIA268M-5f2e81", "MINICAM5F-0b77d4" }, Find<ComboBox>(f, "coboCamereName").Items.Cast<string>());
            // Camera 1 offers only bins 1 and 2, so the 3 × 3 choice is hidden.
            Assert.False(Find<RadioButton>(f, "raBtn_3x3").Visible);
            Find<RadioButton>(f, "raBtn_2x2").Checked = true;
            Find<NumericUpDown>(f, "numUpDwGain").Value = 42;
        });
        Assert.Equal(2, camera.BinX);
        Assert.Equal("MINICAM5F-0b77d4", Saved("LastCamId", ""));
        Assert.Equal("42", Saved("Gain", "MINICAM5F-0b77d4"));
        Assert.Equal("True", Saved("HasShutter", "MINICAM5F-0b77d4"));
        // A fresh instance finds the camera through the saved LastCamId and takes its gain and
        // binning limit from that camera's subkey.
        camera = new Camera();                                              // as the next client finds it
        camera.Connected = true;
        Assert.Equal("MINICAM5F-0b77d4", camera.Name);
        Assert.Equal(42, camera.Gain);
        Assert.Equal(SensorType.RGGB, camera.SensorType);
        Assert.Equal(2, camera.MaxBinX);
    }

    [Fact]
    public void PresetsEditorChangesWhatThePresetsOffer()
    {
        Create(0, f =>
        {
            OnDialog<PresetsSettingForm>(p =>
            {
                var grid = p.Controls.OfType<DataGridView>().Single();
                grid.Rows[2].Cells[0].Value = "Lunar";
                // The comma in this keyword is stored as a space, because the keywords are saved
                // as one comma-separated list.
                grid.Rows[3].Cells[0].Value = "a,b";
                grid.Rows[2].Cells[1].Value = 150m;                         // above the camera's 100
                grid.CurrentCell = grid.Rows[2].Cells[1];
                grid.BeginEdit(true);
                var spin = (NumericUpDownEditingControlGain)grid.EditingControl;
                Assert.Equal(100, spin.Maximum);
                // Opening the editor clamps the 150 typed into the cell to the camera's maximum of
                // 100 before the edit sets 55.
                Assert.Equal(100, spin.Value);                              // opened within the limits
                spin.Value = 55;
                grid.EndEdit();
                p.Controls.OfType<Button>().First(b => b.Text == "OK").PerformClick();
            });
            Find<Button>(f, "btnEditPresets").PerformClick();
            var presets = Find<ComboBox>(f, "comboBox_presets");
            Assert.Equal("Lunar", presets.Items[2]);
            // Choosing the renamed preset moves the gain slider to the 55 that was saved for it.
            presets.SelectedIndex = 2;
            Assert.Equal(55, Find<TrackBar>(f, "trkBarGain").Value);
        });
        // Only the first five keywords are compared; rows 0 and 1 keep their gain of 30, and the
        // chosen preset index 2 is saved.
        Assert.Equal("DSO,Planetary,Lunar,a b,-Undefined-", string.Join(",", Saved("PresetKeywords", "NORRETIA268M-5f2e81").Split(',').Take(5)));
        Assert.StartsWith("30,30,55,", Saved("PresetGains", "NORRETIA268M-5f2e81"));
        Assert.Equal("2", Saved("PresetIndex", "NORRETIA268M-5f2e81"));
    }

    [Fact]
    public void SetupDialogKeepsTheSavedGainWhileAnUndefinedPresetIsChosen()
    {
        using (var p = new Profile { DeviceType = "Camera" })
        {
            // Preset index 9 is one of the undefined presets, so the dialog must show the saved
            // gain of 42 and keep it on OK.
            p.WriteValue(Id, "PresetIndex", "9", "NORRETIA268M-5f2e81");
            p.WriteValue(Id, "Gain", "42", "NORRETIA268M-5f2e81");
        }
        decimal shown = 0;
        Create(0, f => shown = Find<NumericUpDown>(f, "numUpDwGain").Value);
        Assert.Equal(42, shown);
        Assert.Equal("42", Saved("Gain", "NORRETIA268M-5f2e81"));
    }

    [Fact]
    public void ConnectsToTheSavedCameraOnlyWhenItIsThere()
    {
        Create(0).Connected = true;
        Assert.Equal(1040, camera.CameraXSize);
        Assert.Equal(3.76, camera.PixelSizeX);
        Assert.Equal(SensorType.Monochrome, camera.SensorType);
        camera.Connected = false;
        Assert.Throws<NotConnectedException>(() => camera.CameraState);
        // Pointing LastCamId at a camera that is not present makes the connect fail with
        // DriverException and leaves the camera disconnected.
        using (var p = new Profile { DeviceType = "Camera" }) p.WriteValue(Id, "LastCamId", "NORRETIA999-000000");
        camera = new Camera();
        Assert.Throws<DriverException>(() => camera.Connected = true);
        Assert.False(camera.Connected);
    }

    [Fact]
    public void ExposesTheRegionWithBinningGainAndTime()
    {
        Create(0).Connected = true;
        // With no region set, the image covers the full 1040 × 780 sensor.
        Assert.Equal(new[] { 1040, 780 }, new[] { Expose(0.1).GetLength(0), Expose(0.1).GetLength(1) });
        camera.StartX = 100;
        camera.StartY = 50;
        camera.NumX = 200;
        camera.NumY = 100;
        int shortFrame = Expose(0.2)[0, 0], longFrame = Expose(0.6)[0, 0];
        Assert.True(longFrame > shortFrame);
        camera.Gain = 90;
        Assert.True(Expose(0.6)[0, 0] > longFrame);
        camera.BinX = 2;
        camera.BinY = 2;
        var binned = Expose(0.6);
        // NumX and NumY count binned pixels, so a 2 × 2 bin still returns 200 × 100.
        Assert.Equal(new[] { 200, 100 }, new[] { binned.GetLength(0), binned.GetLength(1) });
        Assert.True(binned[50, 50] > 0);
        // In unbinned pixels the region ends at (100 + 600) × 2 = 1400, beyond the 1040 width, so
        // StartExposure refuses it; a bin of 5 is above the maximum of 4.
        camera.NumX = 600;                                                  // (100 + 600) x 2 > 1040
        Assert.Throws<InvalidValueException>(() => camera.StartExposure(0.1, true));
        Assert.Throws<InvalidValueException>(() => camera.BinX = 5);
    }

    [Fact]
    public void ExposesTheEffectiveAreaWithoutOverscan()
    {
        Create(0, f => Find<CheckBox>(f, "chkBox_removeOverscan").Checked = true).Connected = true;
        // Without overscan the region shrinks to the 1024 × 768 effective area.
        Assert.Equal(new[] { 1024, 768 }, new[] { camera.NumX, camera.NumY });
        var frame = Expose(0.1);
        Assert.Equal(new[] { 1024, 768 }, new[] { frame.GetLength(0), frame.GetLength(1) });
    }

    [Fact]
    public void RefusesAFrameLargerThanTheRegion()
    {
        Create(0);
        // The setting is written under the camera's subkey before the next instance connects,
        // which is where that instance reads it.
        using (var p = new Profile { DeviceType = "Camera" }) p.WriteValue(Id, "CanAsymmetricBin", "true", "NORRETIA268M-5f2e81");
        camera = new Camera();
        camera.Connected = true;
        camera.BinX = camera.BinY = 2;
        camera.NumX = 520;
        camera.NumY = 390;
        Expose(0.1);
        camera.BinX = 1;                                                    // refused: the camera keeps 2 x 2, 520 x 390
        camera.NumX = 600;
        camera.NumY = 100;
        // The 600 × 100 request is larger than the 520 × 390 region that the camera kept, so
        // getting the frame throws and no image is left ready.
        Assert.Throws<ASCOM.InvalidOperationException>(() => Expose(0.1));
        Assert.False(camera.ImageReady);
    }

    [Fact]
    public void KeepsTheStartOfTheLastExposureAndAborts()
    {
        Create(0).Connected = true;
        DateTime start = DateTime.UtcNow;
        Expose(2.0);
        Thread.Sleep(600);
        var reported = DateTime.ParseExact(camera.LastExposureStartTime, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
        // The reported time has whole seconds, so start is cut down to its second first; for
        // example a start at 12:00:00.700 becomes 12:00:00, and the report must fall within one
        // second after it.
        Assert.InRange((reported - start.AddTicks(-(start.Ticks % TimeSpan.TicksPerSecond))).TotalSeconds, 0, 1);
        Assert.Equal(2.0, camera.LastExposureDuration);
        camera.StartExposure(5, true);
        camera.AbortExposure();
        Thread.Sleep(300);
        // An aborted exposure leaves the camera idle with no image ready.
        Assert.Equal(CameraStates.cameraIdle, camera.CameraState);
        Assert.False(camera.ImageReady);
        camera.StartExposure(20, true);
        Thread.Sleep(300);
        var watch = Stopwatch.StartNew();
        // Disconnecting during a 20 s exposure must return within 5 s.
        camera.Connected = false;                                           // ends the exposure too
        Assert.InRange(watch.ElapsedMilliseconds, 0, 5000);
    }

    [Fact]
    public void DarkFramesCloseTheShutter()
    {
        Create(1).Connected = true;
        camera.StartX = 100;
        camera.StartY = 100;
        camera.NumX = 100;
        camera.NumY = 100;
        int[,] light = Expose(0.3), dark = Expose(0.3, false);
        Assert.True(light[90, 10] > light[10, 10]);                        // the light's gradient
        // Camera 1 has a shutter, so a dark frame holds only the offset and is flat across the
        // row, while a light frame rises with x.
        Assert.Equal(dark[10, 10], dark[90, 10]);                           // the offset alone
        Assert.True(dark[10, 10] < light[10, 10]);
        // Repeating the same light exposure gives the same pixel value, so the frames are
        // repeatable.
        Assert.Equal(light[10, 10], Expose(0.3)[10, 10]);
        Expose(0.3, false);
        camera.Connected = false;
        camera.Connected = true;                                            // the camera opens afresh
        camera.StartX = camera.StartY = 0;                                  // full frame
        // With the region start at (100, 100), region pixel (10, 10) is full-frame pixel (110,
        // 110); the dark frame is flat, so any pixel shows the offset.
        Assert.Equal(dark[10, 10], Expose(0.3, false)[190, 110]);          // shutter closed, same offset
        Assert.Equal(light[10, 10], Expose(0.3)[110, 110]);                // same time and gain
    }

    [Fact]
    public void GainOffsetAndTheOffsetCommands()
    {
        Create(0).Connected = true;
        // A gain of 500 and an offset of 300 are both out of range and refused.
        Assert.Throws<InvalidValueException>(() => camera.Gain = 500);
        Assert.Throws<InvalidValueException>(() => camera.Offset = 300);
        Assert.Equal("Setup OFFSET Success", camera.CommandString("set_offset 40", false));
        Assert.Equal("40", camera.CommandString("get_offset", false));
        Assert.Equal(40, camera.Offset);
        // An offset set through the text command is also saved under the camera's subkey.
        Assert.Equal("40", Saved("Offset", "NORRETIA268M-5f2e81"));
    }

    [Fact]
    public void CoolsTowardsTheTargetWhileTheTemperatureIsRead()
    {
        Create(0).Connected = true;
        camera.CoolerOn = true;
        camera.SetCCDTemperature = -10;
        double first = camera.CCDTemperature;
        Thread.Sleep(1500);
        Assert.True(camera.CCDTemperature < first - 1);
        Assert.True(camera.CoolerPower > 0);
        // A target of -60 is outside the cooler's range and is refused.
        Assert.Throws<InvalidValueException>(() => camera.SetCCDTemperature = -60);
        camera.CoolerOn = false;
        Assert.Equal(0, camera.CoolerPower);
        // When the cooler is off, the power reads 0 and the temperature reads back at once as
        // 25.0.
        Assert.Equal(25.0, camera.CCDTemperature);
    }

    [Fact]
    public void PulseGuidesThroughTheCameraPort()
    {
        Create(0).Connected = true;
        var watch = Stopwatch.StartNew();
        camera.PulseGuide(GuideDirections.guideEast, 300);
        // PulseGuide blocks for the pulse; 290 leaves 10 ms of slack under the 300 ms asked for.
        Assert.True(watch.ElapsedMilliseconds >= 290);
        Assert.False(camera.IsPulseGuiding);
    }

    [Fact]
    public void HandsFilterWheelOrdersOnThroughSharedMemory()
    {
        Create(1).Connected = true;
        // The file is opened with shared read and write, so it can be used while the connected
        // camera holds it.
        using (var shared = new FileStream("/dev/shm/GlobalSetColorWheelMappingObject2", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))
        {
            // Slot reads the four bytes at offset i × 4 as one Int32.
            int Slot(int i) { var b = new byte[4]; shared.Position = i * 4; shared.Read(b, 0, 4); return BitConverter.ToInt32(b, 0); }
            Assert.Equal(1, Slot(5));                                       // this model reports its slot
            var watch = Stopwatch.StartNew();
            long asked = -2000;
            while (Slot(4) != 3 && watch.ElapsedMilliseconds < 6000)
            {
                if (Slot(0) == 0 && watch.ElapsedMilliseconds - asked > 2000)   // as the wheel's driver asks
                {
                    shared.Position = 0;
                    // These bytes set Int32 0 to 1 and Int32 1 to 3; the loop writes them again
                    // every 2 s while Int32 0 reads 0, and stops when Int32 4 reads 3 or after 6
                    // s.
                    shared.Write(new byte[] { 1, 0, 0, 0, 3, 0, 0, 0 }, 0, 8);
                    asked = watch.ElapsedMilliseconds;
                }
                Thread.Sleep(50);
            }
            Assert.Equal(3, Slot(4));
            Assert.Equal(0, Slot(0));
        }
    }

    [Fact]
    public void DdrLoggerFollowsEachFrameThroughTheBuffer()
    {
        // With the debug log checked, connecting opens the buffer status window, and disconnecting
        // hides it.
        Create(0, f => Find<CheckBox>(f, "checkBox_debugLog").Checked = true).Connected = true;
        var window = Application.OpenForms.OfType<DDRStatusInfo>().Single();
        Assert.True(window.Visible);
        Expose(0.2);
        Thread.Sleep(200);
        string log = window.Controls.OfType<TextBox>().Single().Text;
        Assert.StartsWith("Begin Capture the 0 frame", log);
        Assert.Contains("Current DDR buffer capacity - 0, wait for data to enter.", log);
        Assert.Contains("Current DDR buffer capacity - 2048, start transferring data.", log);
        Assert.EndsWith("End Capture.", log);
        camera.Connected = false;
        Assert.False(window.Visible);
    }
}
