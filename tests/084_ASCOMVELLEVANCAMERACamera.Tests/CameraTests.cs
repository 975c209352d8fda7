/*
 * Tests drive the camera driver as a client does, over two capture devices, and check it against
 * its calibration file. The static constructor runs once for the class, so the Profile, logs and
 * data folders and the calibration file exist before any Camera is created, and every test shares
 * them. Each test disconnects before it ends so the next starts with the hardware released.
 * CameraExposure reads the exposure through a second capture device, and Shown polls for the
 * driver's window from a background task while SetupDialog blocks the test's thread.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using AForge.Video.DirectShow;
using ASCOM;
using ASCOM.Utilities;
using ASCOM.VELLEVAN_CAMERA.Camera;
using Xunit;

// The served driver as a client creates it, over the stand-in DirectShow devices (stubs/AForgeVideo): a generic
// webcam listed first and a SOLSATEC Nova200, which the brand keyword prefers. Every instance shares the one static
// CameraHardware, as the local server's clients do. The Nova200's calibration file is written before the first
// connection: 0.05 s asks the camera for 2^-7 s, 0.5 s for 2^-1 s.
public class CameraTests
{
    const string id = "ASCOM.VELLEVAN_CAMERA.Camera";
    /// <summary>
    /// Static, so every test in the class shares one folder; the GUID keeps runs apart.
    /// </summary>
    static readonly string root = Path.Combine(Path.GetTempPath(), "vellevan-" + Guid.NewGuid());
    /// <summary>
    /// Under XDG_DATA_HOME; the driver reads its calibration here and writes camera_selection.json
    /// here.
    /// </summary>
    static readonly string config = Path.Combine(root, "data", "SOLSATEC", "UvcAscomCameraBridge");

    static CameraTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(root, "profile"));
        Environment.SetEnvironmentVariable("ASCOM_LOGS", Path.Combine(root, "logs"));
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(root, "data"));
        Environment.SetEnvironmentVariable("UVC_CAMERAS", "webcam,nova200");
        Directory.CreateDirectory(config);
        File.WriteAllText(Path.Combine(config, "exposure_calibration_SOLSATEC_Nova200.json"),
            "{ \"ExposureCalibrationMap\": [ { \"RequestedSeconds\": 0.05, \"HardwareSeconds\": 0.0078125 }, { \"RequestedSeconds\": 0.5, \"HardwareSeconds\": 0.5 } ] }");
    }

    // The exposure value the camera holds, as another capture device on it reads it.
    static int CameraExposure()
    {
        // Single throws if no device, or more than one, has this name.
        FilterInfo nova = new FilterInfoCollection(FilterCategory.VideoInputDevice).Cast<FilterInfo>().Single(f => f.Name == "SOLSATEC Nova200");
        new VideoCaptureDevice(nova.MonikerString).GetCameraProperty(CameraControlProperty.Exposure, out int value, out _);
        return value;
    }

    // The window that the driver opens, as the user sees it.
    static Form Shown()
    {
        // Up to 100 checks 100 ms apart, about 10 s; the sleep runs after each check, so the first
        // check is immediate, and null comes back if no form opens.
        for (int i = 0; i < 100; i++, Thread.Sleep(100))
        {
            Form form = Application.OpenForms.Cast<Form>().FirstOrDefault();
            if (form != null) return form;
        }
        return null;
    }

    [Fact]
    public void ConnectsToTheBrandCameraAndExposesThroughItsCalibration()
    {
        var camera = new Camera();
        camera.Connected = true;
        // Object arrays let all five values be checked at once; each boxed value must match in
        // type as well as value, so 2.8 and 30.0 are doubles.
        Assert.Equal(new object[] { 1920, 1080, "Nova200 UVC Sensor", 2.8, 30.0 },
            new object[] { camera.NumX, camera.NumY, camera.SensorName, camera.PixelSizeX, camera.ExposureMax });
        Assert.Contains("\"PreferredCameraName\": \"SOLSATEC Nova200\"", File.ReadAllText(Path.Combine(config, "camera_selection.json")));

        camera.StartExposure(0.05, true);
        Assert.Equal(-7, CameraExposure());
        var dim = (int[,])camera.ImageArray;
        camera.StartExposure(0.5, true);
        Assert.Equal(-1, CameraExposure());
        var bright = (int[,])camera.ImageArray;
        Assert.True(camera.ImageReady);
        Assert.InRange(camera.LastExposureDuration, 0.5, 0.7);
        // The pixel at [1919, 1079] is brighter than the one at [0, 0] in both frames, and the 0.5
        // s frame is brighter than the 0.05 s frame throughout.
        Assert.True(bright[1919, 1079] > bright[0, 0] && bright[0, 0] > dim[1919, 1079] && dim[1919, 1079] > dim[0, 0]);
        Assert.InRange(bright.Cast<int>().Max(), 60000, camera.MaxADU);
        // The variant array holds the same values as ImageArray in the same order, boxed.
        Assert.Equal(bright.Cast<int>().Select(v => (object)v), ((Array)camera.ImageArrayVariant).Cast<object>());
        camera.Connected = false;
    }

    [Fact]
    public void TwoClientsShareTheCameraUntilTheLastDisconnects()
    {
        Camera a = new Camera(), b = new Camera();
        Assert.Throws<NotConnectedException>(() => a.CommandString("X", false));
        a.Connected = true;
        b.Connected = true;
        a.Connected = false;
        Assert.Throws<NotConnectedException>(() => a.ImageReady);
        // a is disconnected, yet CommandString throws MethodNotImplementedException instead of
        // NotConnectedException, because b keeps the shared hardware connected.
        Assert.Throws<MethodNotImplementedException>(() => a.CommandString("X", false));   // the hardware is still connected
        b.StartExposure(0.05, true);
        Assert.Equal(1920, ((int[,])b.ImageArray).GetLength(0));
        b.Connected = false;
        // Once the last client disconnects, the hardware is released too.
        Assert.Throws<NotConnectedException>(() => b.CommandString("X", false));
    }

    [Fact]
    public void RefusesWhatTheCameraCannotDoAndKeepsNoImageFromARefusedExposure()
    {
        var camera = new Camera();
        camera.Connected = true;
        Assert.Equal(new short[] { 0, 64 }, new[] { camera.GainMin, camera.GainMax });
        camera.Gain = 40;
        Assert.Equal(40, camera.Gain);
        Assert.Throws<InvalidValueException>(() => camera.Gain = 65);
        Assert.Throws<InvalidValueException>(() => camera.BinX = 2);
        Assert.Throws<InvalidValueException>(() => camera.Offset = 3);
        Assert.Throws<InvalidValueException>(() => camera.StartExposure(-1, true));
        // The refused exposure left no image ready and nothing to read.
        Assert.False(camera.ImageReady);
        Assert.Throws<ASCOM.InvalidOperationException>(() => camera.ImageArray);
        // A start column of 1500 on a 1920-pixel-wide sensor with the default width goes past the
        // edge, so the exposure is refused.
        camera.StartX = 1500;
        Assert.Throws<InvalidValueException>(() => camera.StartExposure(0.05, true));
        camera.StartX = 0;
        camera.Connected = false;
    }

    [Fact]
    public void SetupDialogKeepsTheSettingsAndIsRefusedWhileConnected()
    {
        var camera = new Camera();
        // SetupDialog blocks this thread, so a task finds the form and works it through Invoke on
        // the thread that owns it.
        Task user = Task.Run(() =>
        {
            Form form = Shown();
            form.Invoke((Action)(() =>
            {
                form.Controls.Find("comboBoxComPort", true)[0].Text = "COM7";
                ((CheckBox)form.Controls.Find("chkTrace", true)[0]).Checked = false;
                ((Button)form.Controls.Find("cmdOK", true)[0]).PerformClick();
            }));
        });
        camera.SetupDialog();
        // Wait rethrows any failure from the task.
        user.Wait();
        using (var profile = new Profile { DeviceType = "Camera" })
        {
            Assert.Equal("COM7", profile.GetValue(id, "COM Port"));
            Assert.Equal("False", profile.GetValue(id, "Trace Level"));
        }

        camera.Connected = true;
        // While connected, SetupDialog shows a message box in place of the dialog; the task closes
        // whatever form opens and reports its type.
        Task<string> box = Task.Run(() =>
        {
            Form shown = Shown();
            shown?.Invoke((Action)shown.Close);
            return shown?.GetType().Name;
        });
        camera.SetupDialog();
        Assert.Equal("MessageBoxForm", box.Result);
        camera.Connected = false;
        // Puts Trace Level back, since every test in the class shares this Profile.
        using (var profile = new Profile { DeviceType = "Camera" }) profile.WriteValue(id, "Trace Level", "true");
    }
}
