using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM.DeviceInterface;
using ASCOM.PriraDex;
using ASCOM.Utilities;
using DLAPIWrapperLib;
using Xunit;

// The driver as a client creates it, over the stand-in SDK (stubs/DLAPIWrapper): USB camera AL08301 (KAF0402
// 765 x 510, 1.4 e-/ADU, guide sensor KAI0340 640 x 480, cooler down to -50, guide port) and network camera AC02020
// (GSENSE2020 2048 x 2048, readout modes with their own gains, no guide port, no overscan).
public class CameraTests : IDisposable
{
    const string Id = "ASCOM.PriraDex.CameraExt";
    readonly string profile = Path.Combine(Path.GetTempPath(), "ascom015-" + Guid.NewGuid());
    CameraExt camera;

    public CameraTests()
    {
        // Set before the driver is constructed, so its Profile reads and writes land in this
        // test's folder.
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        // A null value removes the variable from this process's environment.
        Environment.SetEnvironmentVariable("DLAPI_CAMERAS", null);
        camera = new CameraExt();
    }

    public void Dispose()
    {
        // The camera is disconnected and disposed before its Profile folder is deleted.
        if (camera.Connected) camera.Connected = false;
        camera.Dispose();
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }

    // What the setup dialog stores for a camera, through the driver's own PersistedValues.
    void Select(uint serial, string name, bool extSensor = false)
    {
        // serialIndex is the number the driver opens the camera by, and serialNumber is the model
        // string. Save writes both to the Profile, where the serial later reads back as "2020".
        var config = new PersistedValues { serialIndex = (int)serial, serialNumber = name, useExtSensor = extSensor };
        config.Save();
        camera.Connected = true;
    }

    void Take(double seconds, bool light = true)
    {
        camera.StartExposure(seconds, light);
        // Polls up to 100 times at 20 ms, about 2 s, and asserts nothing; the callers' checks on
        // the image catch a camera that never becomes ready.
        for (int i = 0; i < 100 && !camera.ImageReady; i++) Thread.Sleep(20);
    }

    int[,] Expose(double seconds)
    {
        Take(seconds);
        // The array is indexed [x, y], so GetLength(0) is the width, as the asserts below check.
        return (int[,])camera.ImageArray;
    }

    static T Find<T>(Form f, string name) where T : Control => (T)f.Controls.Find(name, true)[0];

    // The dialog is modal: a timer of this thread fires inside its loop and works it as a user would.
    static void OnDialog(Action<Form> act)
    {
        // Stops on the first tick that finds the visible dialog, so act runs only once.
        var timer = new System.Windows.Forms.Timer { Interval = 100 };
        timer.Tick += (s, e) =>
        {
            Form form = Application.OpenForms.OfType<SetupDialogForm>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            timer.Stop();
            act(form);
        };
        timer.Start();
    }

    [Fact]
    public void SetupDialogChoosesTheCameraAndKeepsItsOptionsUnderItsSerial()
    {
        OnDialog(f =>
        {
            var combo = Find<ComboBox>(f, "comboCamera");
            Assert.Equal(new[] { "AL08301", "AC02020" }, combo.Items.Cast<object>().Select(o => o.ToString()));
            combo.SelectedIndex = 1;
            Find<CheckBox>(f, "chkAutoFan").Checked = false;
            Find<NumericUpDown>(f, "numFanSpeed").Value = 90;
            Find<CheckBox>(f, "chkTrace").Checked = true;
            Find<Button>(f, "cmdOK").PerformClick();
        });
        camera.SetupDialog();
        using (var p = new Profile { DeviceType = "Camera" })
        {
            // The camera is stored by its serial number and the trace checkbox as Trace Level. The
            // fan speed goes under a sub key named after the model.
            Assert.Equal("2020", p.GetValue(Id, "Connection::CameraSerial"));
            Assert.Equal("90", p.GetValue(Id, "Fan::Speed", "AC02020"));
            Assert.Equal("True", p.GetValue(Id, "Trace Level"));
        }
        camera.Connected = true;
        Assert.Equal("GSENSE2020", camera.SensorName);
        // After connecting, GetSetting reports success and returns the stored 90 through its out
        // parameter.
        Assert.True(camera.GetSetting(SensorSetting.SensorSettingFanSpeed, out int speed));
        Assert.Equal(90, speed);
    }

    [Fact]
    public void SetupDialogWhileConnectedKeepsTheCameraGreysWhatTheSensorLacksAndPushesTheOptions()
    {
        Select(2020, "AC02020");
        OnDialog(f =>
        {
            // While connected, the camera choice and options the sensor lacks are disabled. OK
            // sends the new flush count to the camera, which GetSetting then reads back.
            Assert.False(Find<ComboBox>(f, "comboCamera").Enabled);
            Assert.False(Find<CheckBox>(f, "chkOverscan").Enabled);         // no overscan on this sensor
            Assert.True(Find<CheckBox>(f, "chkRBI").Enabled);
            Find<NumericUpDown>(f, "numRBIFlushes").Value = 7;
            Find<Button>(f, "cmdOK").PerformClick();
        });
        camera.SetupDialog();
        camera.GetSetting(SensorSetting.SensorSettingRbiPreflashFlushCount, out int flushes);
        Assert.Equal(7, flushes);
    }

    [Fact]
    public void ConnectsToTheStoredCameraOnlyAndDisconnects()
    {
        // An empty Profile has no camera to open. A serial the SDK does not list fails too, and
        // the driver stays disconnected.
        var e = Assert.Throws<ASCOM.DriverException>(() => camera.Connected = true);
        Assert.StartsWith("No camera selected", e.Message);
        new PersistedValues { serialIndex = 4711 }.Save();
        Assert.Throws<ASCOM.DriverException>(() => camera.Connected = true);
        Assert.False(camera.Connected);
        Select(8301, "AL08301");
        Assert.Equal(new object[] { true, "KAF0402", 765, 510, 9.0 },
                     new object[] { camera.Connected, camera.SensorName, camera.CameraXSize, camera.CameraYSize, camera.PixelSizeX });
        camera.Connected = false;
        Assert.Throws<ASCOM.NotConnectedException>(() => camera.CCDTemperature);
    }

    [Fact]
    public void ExposesFullFrameThenABinnedRegionAndAgain()
    {
        Select(8301, "AL08301");
        var full = Expose(0.2);
        Assert.Equal(new[] { 765, 510 }, new[] { full.GetLength(0), full.GetLength(1) });
        Assert.True(full[700, 0] > full[0, 0]);                            // brighter to the right
        Assert.Equal(0.2, camera.LastExposureDuration, 6);
        // Binned start and size count binned pixels. This subframe starts at unbinned (200, 100)
        // and covers 300 × 200 unbinned pixels.
        camera.BinX = 2;
        camera.BinY = 2;
        camera.StartX = 100;
        camera.StartY = 50;
        camera.NumX = 150;
        camera.NumY = 100;
        var binned = Expose(0.2);
        Assert.Equal(new[] { 150, 100 }, new[] { binned.GetLength(0), binned.GetLength(1) });
        // A 2 × 2 bin sums four pixels. After taking 100 off both values, the binned pixel must be
        // 3.9 to 4.1 times the full-frame pixel at the same place.
        Assert.InRange(binned[0, 0] - 100.0, 3.9 * (full[200, 100] - 100), 4.1 * (full[200, 100] - 100));   // four pixels' charge
        Take(0.2, false);
        // ImageArrayVariant boxes each pixel, and unboxing needs the exact boxed type, so the cast
        // is to ushort.
        var dark = (object[,])camera.ImageArrayVariant;
        Assert.Equal(101, (ushort)dark[0, 0]);                             // bias and four pixels of dark current
    }

    [Fact]
    public void RegionOffTheSensorAndBadBinningAreRefused()
    {
        Select(8301, "AL08301");
        // BinX 5 is refused as soon as it is set. A negative StartY is only caught at
        // StartExposure, whose message names the value and the 510-row height.
        Assert.Throws<ASCOM.InvalidValueException>(() => camera.BinX = 5);
        camera.StartY = -5;
        var e = Assert.Throws<ASCOM.InvalidValueException>(() => camera.StartExposure(0.1, true));
        Assert.Contains("'-5'", e.Message);
        Assert.Contains("510", e.Message);
        camera.StartY = 0;
        camera.NumX = 0;                                                    // the sensor refuses the subframe
        Assert.Throws<ASCOM.InvalidValueException>(() => camera.StartExposure(0.1, true));
        // 766 columns is one more than the sensor's 765.
        camera.NumX = 766;
        Assert.Throws<ASCOM.InvalidValueException>(() => camera.StartExposure(0.1, true));
    }

    [Fact]
    public void ExternalSensorExposesAndReportsItsOwnState()
    {
        // useExtSensor switches the camera to the guide sensor, with its own name and a 640 × 480
        // image.
        Select(8301, "AL08301", extSensor: true);
        Assert.Equal("KAI0340", camera.SensorName);
        var image = Expose(0.2);
        Assert.Equal(new[] { 640, 480 }, new[] { image.GetLength(0), image.GetLength(1) });
    }

    [Fact]
    public void StopKeepsTheShorterImageAndAbortDiscardsIt()
    {
        Select(8301, "AL08301");
        camera.StartExposure(5, true);
        Thread.Sleep(300);
        Assert.Equal(CameraStates.cameraExposing, camera.CameraState);
        // Stopping after about 0.3 s still yields an image. 0.3 s × 400 e/s = 120 e, about 86 ADU
        // at 1.4 e-/ADU, and the asserted range leaves room for the offset and timing.
        camera.StopExposure();
        Thread.Sleep(200);
        Assert.True(camera.ImageReady);
        Assert.InRange(((int[,])camera.ImageArray)[0, 0], 150, 300);       // 0.3 s of 400 e/s at 1.4 e-/ADU
        camera.StartExposure(0.1, true);
        // Aborting right after the start discards the exposure: no image is ready and the camera
        // is back to idle.
        camera.AbortExposure();
        Thread.Sleep(300);
        Assert.False(camera.ImageReady);
        Assert.Equal(CameraStates.cameraIdle, camera.CameraState);
    }

    [Fact]
    public void CoolerCoolsTowardsTheSetpointWithinItsLimits()
    {
        Select(8301, "AL08301");
        // The setpoint is set before the cooler starts. Within 0.6 s the temperature must fall by
        // more than 0.8° with some cooler power drawn.
        camera.SetCCDTemperature = -10;
        camera.CoolerOn = true;
        double before = camera.CCDTemperature;
        Thread.Sleep(600);
        Assert.True(camera.CCDTemperature < before - 0.8);
        Assert.True(camera.CoolerPower > 0);
        Assert.Equal(-10, camera.SetCCDTemperature);
        Assert.Throws<ASCOM.InvalidValueException>(() => camera.SetCCDTemperature = -60);   // below the sensor's minimum
        Assert.Throws<ASCOM.InvalidValueException>(() => camera.SetCCDTemperature = 30);    // the cooler refuses it
        // Once the cooler is off, the reported power is zero.
        camera.CoolerOn = false;
        Assert.False(camera.CoolerOn);
        Assert.Equal(0, camera.CoolerPower);
    }

    [Fact]
    public void ReadoutModeIndexesMapToTheModelsModesAndTheirGain()
    {
        Select(2020, "AC02020");
        // Index i stands for the model's mode i + 1, each with its own gain: index 0 gives 0.6
        // e-/ADU and index 2 gives 1.8.
        Assert.Equal(5, camera.ReadoutModes.Count);
        Assert.StartsWith("High gain", (string)camera.ReadoutModes[0]);     // mode 1: mode 0 is left out
        Assert.Equal(0, camera.ReadoutMode);
        Assert.Equal(0.6, camera.ElectronsPerADU, 4);
        camera.ReadoutMode = 2;                                              // mode 3
        Assert.Equal(1.8, camera.ElectronsPerADU, 4);
        // An index past the list is not refused; the driver falls back to index 0.
        camera.ReadoutMode = 9;                                              // out of range: the default mode
        Assert.Equal(0, camera.ReadoutMode);
        Assert.Throws<ASCOM.PropertyNotImplementedException>(() => camera.BayerOffsetX);
    }

    [Fact]
    public void PulseGuidesThroughTheCameraWhereItHasAGuidePort()
    {
        Select(8301, "AL08301");
        // A 300 ms pulse through the camera's guide port is already running when IsPulseGuiding is
        // read.
        camera.PulseGuide(GuideDirections.guideEast, 300);
        Assert.True(camera.IsPulseGuiding);
        camera.PulseGuide(GuideDirections.guideEast, 0);                    // 0 ends the pulse
        Assert.False(camera.IsPulseGuiding);
        camera.Connected = false;
        Select(2020, "AC02020");
        // AC02020 has no guide port, so pulse guiding fails with DriverException.
        Assert.Throws<ASCOM.DriverException>(() => camera.PulseGuide(GuideDirections.guideNorth, 100));
    }

    [Fact]
    public void SettingsTheSensorLacksOrOutOfRangeFailOnlyThroughThePublicCall()
    {
        // Without a connected camera, SetSetting returns false instead of throwing.
        Assert.False(camera.SetSetting(SensorSetting.SensorSettingFanSpeed, 10));   // no sensor yet
        // rbiDuration is stored although this camera lacks RBI, and connecting must still succeed.
        // The same setting through SetSetting throws, and so does a fan speed of 300.
        new PersistedValues { serialIndex = 8301, serialNumber = "AL08301", rbiDuration = 2000 }.Save();
        camera.Connected = true;                                             // the unsupported RBI setting is skipped
        Assert.True(camera.SetSetting(SensorSetting.SensorSettingFanSpeed, 10));
        Assert.ThrowsAny<Exception>(() => camera.SetSetting(SensorSetting.SensorSettingRbiPreflashDuration, 2000));
        Assert.ThrowsAny<Exception>(() => camera.SetSetting(SensorSetting.SensorSettingFanSpeed, 300));
    }

    [Fact]
    public void RegistersUnderCamera()
    {
        // Registration writes the description into this test's temporary Profile, and
        // unregistering removes the entry again.
        CameraExt.RegisterASCOM(typeof(CameraExt));
        using (var p = new Profile { DeviceType = "Camera" })
        {
            Assert.Equal("PriraDex (Camera 2)", p.GetValue(Id, ""));
            CameraExt.UnregisterASCOM(typeof(CameraExt));
            Assert.False(p.IsRegistered(Id));
        }
    }
}
