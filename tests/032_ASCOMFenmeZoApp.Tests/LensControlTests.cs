/*
 * Runs LensControlForm on its own STA thread with Application.Run, and clicks it from the test
 * thread through Invoke, so each control is touched only on the window's thread. The window drives
 * the FenmeZo driver. Store writes the driver's COM Port into a Profile folder of this process.
 * The driver talks over a socat pseudo-terminal to Devices.exe fenmezo, started with the arguments
 * 2.8 32 1200, which the window reads back as range and position. Dispose closes the window
 * through BeginInvoke, joins its thread, stops socat and restores the test thread's culture, which
 * Open changes.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ASCOM.FenmeZo.App;
using ASCOM.Utilities;
using Xunit;

// The lens control window on a thread of its own, as its start runs it, clicked as a user would; it drives the
// FenmeZo driver (031), which talks over a pseudo-terminal to the stand-in lens controller (Devices.exe fenmezo).
public class LensControlTests : IDisposable
{
    const string Port = "/tmp/ttyFenmeZo032Test";
    readonly Process device;
    /// <summary>
    /// The test thread's culture before Open changes it, so Dispose can put it back for later
    /// tests.
    /// </summary>
    readonly CultureInfo culture = CultureInfo.CurrentCulture;
    LensControlForm form;
    Thread ui;

    static LensControlTests() =>
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Path.GetTempPath(), "FenmeZo032.Tests." + Process.GetCurrentProcess().Id));

    public LensControlTests()
    {
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        // Removes any old link so the wait below sees only the new socat's link.
        File.Delete(Port);
        device = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Port + " EXEC:\"mono " + Path.Combine(root, "bin/Devices.exe") + " fenmezo 2.8 32 1200\"") { UseShellExecute = false });
        for (int i = 0; i < 100 && !File.Exists(Port); i++) Thread.Sleep(50);
        // Each test starts with the driver pointed at this port; a test may overwrite it, as the
        // failed-connect test does.
        Store(Port);
    }

    // No device: the window of a program folder that lacks the driver.
    LensControlTests(Process device) { this.device = device; }

    public void Dispose()
    {
        // The form is closed on its own thread; Join then waits up to five seconds for
        // Application.Run to return. ui is null when Open was never called.
        if (ui?.IsAlive == true) form.BeginInvoke(new Action(form.Close));
        ui?.Join(5000);
        // device is null for the instance built inside the no-driver domain, so the null checks
        // skip it there.
        device?.Kill();
        device?.WaitForExit();
        CultureInfo.CurrentCulture = culture;
    }

    // What the setup dialog stores.
    static void Store(string port) { using (var p = new Profile { DeviceType = "Focuser" }) p.WriteValue("ASCOM.FenmeZo.Focuser", "COM Port", port); }

    // The clicks go through Invoke, which runs them in the test thread's culture: both threads take the user's.
    void Open(bool connectOnStartup, string culture)
    {
        CultureInfo.CurrentCulture = new CultureInfo(culture);
        var shown = new ManualResetEventSlim();
        ui = new Thread(() =>
        {
            // The window thread sets its culture before creating the form, so the form formats
            // numbers in it from the start.
            Thread.CurrentThread.CurrentCulture = new CultureInfo(culture);
            form = new LensControlForm(connectOnStartup);
            form.Shown += (s, e) => shown.Set();
            Application.Run(form);
        });
        // The window thread runs in a single-threaded apartment, as Windows Forms windows need.
        ui.SetApartmentState(ApartmentState.STA);
        ui.Start();
        // Waits up to ten seconds for Shown, so no test clicks before the window is on screen.
        Assert.True(shown.Wait(10000));
    }

    /// <summary>
    /// Depth-first search under parent, or the form, for the first T that match accepts; null when
    /// none does.
    /// </summary>
    T Find<T>(Func<T, bool> match, Control parent = null) where T : Control =>
        (parent ?? form).Controls.Cast<Control>().Select(c => c is T t && match(t) ? t : Find(match, c)).FirstOrDefault(c => c != null);

    /// <summary>
    /// Runs on the window thread and returns null when no control's text starts with start, which
    /// the polling loops use to wait.
    /// </summary>
    string Text(string start) => (string)form.Invoke(new Func<string>(() => Find<Control>(c => c.Text.StartsWith(start))?.Text));

    string Click(string button) => (string)form.Invoke(new Func<string>(() =>
    {
        Find<Button>(b => b.Text == button).PerformClick();
        // The click runs synchronously inside Invoke, so the status label already holds its
        // result; it is the first label whose text ends with a full stop.
        return Find<Label>(l => l.Text.EndsWith(".")).Text;     // the status line
    }));

    // Clicks, and gives the window of the type that the click opens.
    Form ClickFor(string button, string type)
    {
        // BeginInvoke rather than Invoke, because the click opens a modal window and would not
        // return until that window closed; the loop then polls OpenForms for up to ten seconds and
        // returns null on timeout.
        form.BeginInvoke(new Action(() => Find<Button>(b => b.Text == button).PerformClick()));
        for (int i = 0; i < 200; i++, Thread.Sleep(50))
        {
            Form opened = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == type && f.Visible);
            if (opened != null) return opened;
        }
        return null;
    }

    // Clicks, then answers the message box that the click opens and gives its text.
    string ClickForBox(string button)
    {
        Form box = ClickFor(button, "MessageBoxForm");
        string text = (string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box);
        // The box is closed on its own thread, after its private text has been read.
        box.Invoke(new Action(box.Close));
        return text;
    }

    [Fact]
    public void OpensTheDriversSetup()
    {
        Open(false, "en-US");
        Form setup = ClickFor("COM Setup", "SetupDialogForm");
        setup.Invoke(new Action(() => Find<Button>(b => b.Text == "CANCEL", setup).PerformClick()));
        for (int i = 0; i < 100 && Text("COM setup") == null; i++) Thread.Sleep(50);
        Assert.Equal("COM setup closed.", Text("COM setup"));
    }

    [Fact]
    public void ASetupWithoutTheDriverIsReported()
    {
        // The program's folder without the driver, in a domain of its own whose folder holds the rest.
        string dir = Path.Combine(Path.GetTempPath(), "FenmeZo032.NoDriver." + Process.GetCurrentProcess().Id);
        Directory.CreateDirectory(dir);
        // Copies every file of the test folder except those whose names start with
        // ASCOMFenmeZoFocuser, so the driver's assembly cannot be loaded in the new domain.
        foreach (string file in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory).Where(f => !Path.GetFileName(f).StartsWith("ASCOMFenmeZoFocuser")))
            File.Copy(file, Path.Combine(dir, Path.GetFileName(file)), true);
        // The new domain loads its assemblies from dir, which lacks the driver.
        AppDomain domain = AppDomain.CreateDomain("NoDriver", null, new AppDomainSetup { ApplicationBase = dir });
        try
        {
            // The callback runs inside the new domain, so it builds its own instance with no
            // device and passes the box text out with SetData, which GetData reads after it
            // returns.
            domain.DoCallBack(() =>
            {
                var noDriver = new LensControlTests(null);
                noDriver.Open(false, "en-US");
                AppDomain.CurrentDomain.SetData("box", noDriver.ClickForBox("COM Setup"));
                noDriver.Dispose();
            });
            Assert.StartsWith("An error occurred while opening COM setup.", (string)domain.GetData("box"));
        }
        finally
        {
            // The domain is unloaded before its folder is deleted.
            AppDomain.Unload(domain);
            Directory.Delete(dir, true);
        }
    }

    [Fact]
    public void ConnectsReadsTheLensSetsTheApertureCalibratesAndDisconnects()
    {
        Open(false, "en-US");
        Assert.Equal("Connected.", Click("Connect"));
        Assert.Equal("Range: f/2.8 - f/32", Text("Range"));
        Assert.Equal("Position: 1200", Text("Position"));
        Assert.Equal("Aperture set to f/5.6.", Click("Set Aperture"));
        Assert.Equal("Aperture opened to f/2.8.", Click("OPEN"));
        Assert.Equal("Aperture closed to f/32.", Click("CLOSE"));
        Assert.Equal("Calibration completed.", Click("Calibrate"));
        Assert.Equal("Position: 0", Text("Position"));
        Assert.Equal("Disconnected.", Click("Disconnect"));
        Assert.Equal("Range: n/a", Text("Range"));
    }

    [Fact]
    public void SendsAndShowsTheNumbersOfACommaCulture()
    {
        Open(false, "de-DE");
        Click("Connect");
        // In de-DE the window shows 2.8 as 2,8.
        Assert.Equal("Range: f/2,8 - f/32", Text("Range"));
        Assert.Equal("Aperture set to f/5,6.", Click("Set Aperture"));   // "5,60" reaches the driver and the lens
    }

    [Fact]
    public void StartedConnectedItStaysWhileAnotherClientIsConnectedAndThenCloses()
    {
        using (var other = new ASCOM.DriverAccess.Focuser("ASCOM.FenmeZo.Focuser"))
        {
            other.Connected = true;
            Open(true, "en-US");
            // The window was started with connectOnStartup true, so it connects by itself; the
            // loop waits until it shows CONNECTED.
            for (int i = 0; i < 100 && Text("CONNECTED") != "CONNECTED"; i++) Thread.Sleep(50);
            Thread.Sleep(1500);                                   // three polls of the connection count
            Assert.True(ui.IsAlive);
            other.Connected = false;
            // Once the other client disconnects, the window must close itself, and Application.Run
            // returns within five seconds.
            Assert.True(ui.Join(5000));
        }
    }

    [Fact]
    public void AFailedConnectIsReportedAndLeavesItDisconnected()
    {
        // A path with no link behind it, so the connect fails.
        Store("/tmp/ttyFenmeZo032Missing");
        Open(false, "en-US");
        Assert.StartsWith("An error occurred while connecting to the lens controller.", ClickForBox("Connect"));
        Assert.Equal("DISCONNECTED", Text("DISCONNECTED"));
    }
}
