/*
 * Tests the RPI camera driver against the Devices.exe camera server on a free loopback port, with
 * a Profile in a temporary folder. The constructor starts the server and waits until it accepts
 * TCP connections. Driver sets the driver's static settings, saves them with WriteProfile and
 * constructs a Camera, which reads them back; because those fields are static, they stay shared
 * between instances until the next read. Expose starts a light frame and polls until exposing
 * ends. Setup fills the setup dialog from a WinForms timer, since SetupDialog blocks until the
 * dialog closes.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.RPI_Camera_V3;
using Xunit;
using Timer = System.Windows.Forms.Timer;

// The driver as a client creates it (new Camera(), as CreateObject does for ASCOM.RPI_Camera_V3.Camera), its setup
// dialog and debug console, against the stand-in camera server (bin/Devices.exe rpicamera) on 127.0.0.1, with a
// Profile in a temporary folder.
public class CameraTests : IDisposable
{
    readonly string profile = Path.Combine(Path.GetTempPath(), "rpicamera-tests-" + Guid.NewGuid().ToString("N"));
    readonly Process server;
    readonly int port;

    public CameraTests()
    {
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        // Port 0 has the OS assign a free port, which is released again so the server can bind it.
        port = FreePort();
        server = Process.Start(new ProcessStartInfo("mono", Path.Combine(root, "bin/Devices.exe") + " rpicamera " + port) { UseShellExecute = false, RedirectStandardError = true });
        server.BeginErrorReadLine();                          // its log of requests, read and dropped
        // Tries up to 100 times, 50 ms apart (5 s); a SocketException means the server is not
        // listening yet, and break ends the loop at the first success.
        for (int i = 0; i < 100; i++, Thread.Sleep(50))
            try { using (new TcpClient("127.0.0.1", port)) break; } catch (SocketException) { }
    }

    public void Dispose()
    {
        server.Kill();
        server.WaitForExit();
        Directory.Delete(profile, true);
    }

    static int FreePort()
    {
        var free = new TcpListener(IPAddress.Loopback, 0);
        free.Start();
        int port = ((IPEndPoint)free.LocalEndpoint).Port;
        free.Stop();
        return port;
    }

    // The settings as the setup dialog leaves them, saved; then the driver as a client creates it.
    Camera Driver(string mode = "off", UInt16 format = 1, bool fits = false, bool debug = false)
    {
        // Every setting is assigned on each call because the statics keep values from earlier
        // tests and dialogs.
        Camera.cameraIP = "127.0.0.1";
        Camera.cameraPort = (UInt16)port;
        Camera.cameraBinning = 2;
        Camera.cameraExposure = mode;
        Camera.cameraAnalogGain = 2;
        Camera.cameraAWB = "off";
        Camera.cameraType = format;
        Camera.cameraConvertFits = fits;
        Camera.cameraDebug = debug;
        Camera.WriteProfile();
        return new Camera();
    }

    static int[,,] Expose(Camera driver, double duration)
    {
        driver.StartExposure(duration, true);
        // ImageReady must be false right after the start.
        Assert.False(driver.ImageReady);
        // Polls at most 200 × 50 ms = 10 s.
        for (int i = 0; i < 200 && driver.CameraState == CameraStates.cameraExposing; i++) Thread.Sleep(50);
        Assert.True(driver.ImageReady);
        return (int[,,])driver.ImageArray;
    }

    static void Set(Form form, string name, string text) => form.Controls.Find(name, true)[0].Text = text;

    // Runs SetupDialog, filling the dialog and pressing OK (or Cancel) once it shows.
    static void Setup(Camera driver, Action<SetupDialogForm> fill, string button = "cmdOK")
    {
        // The timer ticks on the UI thread and is served by the dialog's own message loop, and it
        // stops at the first tick that finds the form, so fill runs once.
        using (var timer = new Timer { Interval = 100 })
        {
            timer.Tick += (s, e) =>
            {
                var form = Application.OpenForms.OfType<SetupDialogForm>().FirstOrDefault();
                if (form == null) return;
                timer.Stop();
                fill(form);
                ((Button)form.Controls.Find(button, true)[0]).PerformClick();
            };
            timer.Start();
            // This blocks until the pressed button closes the dialog.
            driver.SetupDialog();
        }
    }

    [Fact]
    public void SetupDialogValidatesAndSavesTheSettings()
    {
        var driver = Driver();
        // Each entry is corrected on OK: port 70000 becomes 65535, binning index 2 becomes 3,
        // "Night" and "Sun" are lowercased, and gain 20 becomes 16.
        Setup(driver, form =>
        {
            Set(form, "textboxIPAddress", "127.0.0.1");
            Set(form, "textboxPort", "70000");
            ((ComboBox)form.Controls.Find("comboboxBinning", true)[0]).SelectedIndex = 2;
            Set(form, "comboboxExposure", "Night");
            Set(form, "textboxAnalogGain", "20");
            Set(form, "comboboxWhiteBalance", "Sun");
            ((CheckBox)form.Controls.Find("checkBoxDebugConsole", true)[0]).Checked = true;
        });
        new Camera();                                         // reads the Profile afresh
        Assert.Equal(("127.0.0.1", 65535, 3, "night", 16f, "sun", true),
            (Camera.cameraIP, (int)Camera.cameraPort, Camera.cameraBinning, Camera.cameraExposure, Camera.cameraAnalogGain, Camera.cameraAWB, Camera.cameraDebug));
        // At binning 2 the width is 2028, so the full width is 4056 and 4056 / 3 = 1352.
        Assert.Equal(1352, driver.NumX);                       // the region follows the new binning

        Setup(driver, form => { Set(form, "textboxIPAddress", "10.0.0.256"); Set(form, "textboxAnalogGain", "0.5"); });
        new Camera();
        Assert.Equal(("0.0.0.0", 1f), (Camera.cameraIP, Camera.cameraAnalogGain));
        Assert.Throws<NotConnectedException>(() => new Camera().Connected = true);

        // Cancel discards the address typed in, so the Profile still holds 0.0.0.0.
        Setup(driver, form => Set(form, "textboxIPAddress", "127.0.0.1"), "cmdCancel");
        new Camera();
        Assert.Equal("0.0.0.0", Camera.cameraIP);
    }

    [Fact]
    public void ExposesAtTwoBinningsAndGains()
    {
        var driver = Driver();
        driver.Connected = true;
        Assert.Equal(CameraStates.cameraIdle, driver.CameraState);
        int[,,] image = Expose(driver, 0.2);                  // binning 2, gain 2: brightest level 160
        Assert.Equal(new[] { 2028, 1520, 3 }, new[] { image.GetLength(0), image.GetLength(1), image.GetLength(2) });
        Assert.Equal(new[] { 71, 79, 48 }, new[] { image[1000, 760, 0], image[1000, 760, 1], image[1000, 760, 2] });

        // A 10 × 5 region at (500, 300) at binning 4.
        driver.BinX = 4;
        driver.Gain = 1;
        driver.StartX = 500;
        driver.StartY = 300;
        driver.NumX = 10;
        driver.NumY = 5;
        image = Expose(driver, 0.05);                         // binning 4, gain 1: brightest level 80
        Assert.Equal(new[] { 10, 5, 3 }, new[] { image.GetLength(0), image.GetLength(1), image.GetLength(2) });
        Assert.Equal(new[] { 33, 36, 22 }, new[] { image[0, 0, 0], image[0, 0, 1], image[0, 0, 2] });
        Assert.Equal(0.05, driver.LastExposureDuration);
        driver.Connected = false;
    }

    [Fact]
    public void FitsFromThePiGivesTheSamePictureTheRightWayUp()
    {
        Func<bool, int[,,]> take = fits =>
        {
            // Each call saves its own settings and makes a new driver, so both frames cover the
            // same 100 × 50 region at binning 4.
            var driver = Driver(mode: "auto", format: 0, fits: fits);
            driver.Connected = true;
            driver.BinX = 4;
            driver.StartX = 900;
            driver.StartY = 600;
            driver.NumX = 100;
            driver.NumY = 50;
            return Expose(driver, 0);
        };
        int[,,] bmp = take(false), fromFits = take(true);
        // Compared pixel by pixel in flattened order, so a flipped FITS frame would fail here.
        Assert.Equal(bmp.Cast<int>(), fromFits.Cast<int>());
        Assert.True(bmp[99, 49, 1] > bmp[0, 0, 1]);              // brighter toward the bottom right
    }

    [Fact]
    public void DebugConsoleShowsTheRequestsWhileConnected()
    {
        // With debug on, connecting opens the console window.
        var driver = Driver(debug: true);
        driver.Connected = true;
        debugForm console = Application.OpenForms.OfType<debugForm>().Single();
        string text = "";
        // Invoke reads the text on the console's own thread; polls up to 40 × 50 ms = 2 s for a
        // completed request.
        for (int i = 0; i < 40 && !text.Contains("200 text/plain"); i++, Thread.Sleep(50))
            text = (string)console.Invoke((Func<string>)(() => console.textBoxDebug.Text));
        Assert.Contains("Get: http://127.0.0.1:" + port + "/", text);
        driver.Connected = false;
        // Disconnecting disposes the console.
        Assert.True(console.IsDisposed);
    }

    [Fact]
    public void RefusalsOfThePiAndOfTheDriverReachTheClient()
    {
        var driver = Driver(mode: "moonlight");               // typed into the dialog's exposure box
        // Exposing before a connection throws.
        Assert.Throws<NotConnectedException>(() => driver.StartExposure(1, true));
        driver.Connected = true;
        driver.StartExposure(0.1, true);
        // The server's refusal ends the exposure in the error state, and its message comes back
        // from ImageArray.
        for (int i = 0; i < 100 && driver.CameraState == CameraStates.cameraExposing; i++) Thread.Sleep(50);
        Assert.Equal(CameraStates.cameraError, driver.CameraState);
        Assert.Contains("unknown exposure mode: moonlight", Assert.Throws<DriverException>(() => driver.ImageArray).Message);

        // BinX 5 and Gain 17 are refused when set, so binning stays 2.
        Assert.Throws<InvalidValueException>(() => driver.BinX = 5);
        Assert.Throws<InvalidValueException>(() => driver.Gain = 17);
        // 2029 is accepted as set, but exceeds the 2028 columns at binning 2, so StartExposure
        // refuses it.
        driver.NumX = 2029;
        Assert.Throws<InvalidValueException>(() => driver.StartExposure(1, true));

        // A port freshly released by FreePort, on which the server does not listen.
        Camera.cameraPort = (UInt16)FreePort();              // nothing listens there
        Camera.WriteProfile();
        Assert.Throws<NotConnectedException>(() => new Camera().Connected = true);
    }
}
