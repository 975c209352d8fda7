/*
 * Drives the SynScan Mobile driver end to end against a separate app process, started with mono
 * and spoken to over UDP port 11881. The constructor points the Profile's Discovery Address at the
 * app and sets short timeouts. StartApp launches the app and waits until it answers, while the
 * app's standard-error lines collect in appLog; Logged and Requests poll that log to check what
 * the app received. Connect starts the app if needed and keeps the driver in a field, so Dispose
 * can disconnect it, kill the app and delete the temporary profile directory, in that order.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.SynScanMobile;
using ASCOM.Utilities;
using Xunit;
using ZenvoLix;
using Settings = ASCOM.SynScanMobile.Properties.Settings;

// The settings and the Profile are the process's, so the tests run one after the other.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The driver as a client creates it, finding the stand-in phone app (bin/Devices.exe synscanapp) on a loopback address
// of its own through the Profile's Discovery Address, with a fresh Profile, a 200 ms read timeout and two retries.
public class TelescopeTests : IDisposable
{
    const string App = "127.0.0.44";
    /// <summary>
    /// A new Guid for each test instance, so every fact starts with a directory of its own, which
    /// Dispose removes.
    /// </summary>
    readonly string profile = Path.Combine(Path.GetTempPath(), "synscanmobile-" + Guid.NewGuid());
    /// <summary>
    /// Written on the process's error-reading thread and read on the test thread, so every access
    /// takes a lock on it.
    /// </summary>
    readonly StringBuilder appLog = new StringBuilder();
    Process app;
    Telescope driver;

    public TelescopeTests()
    {
        // Set before anything reads the Profile, so PointAt below and the driver both use this
        // directory.
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        var s = Settings.Default;
        s.CommTimeoutMs = 200;
        // Two retries means a failing conversation is asked three times in all, as
        // Requests("Park", 3) later confirms.
        s.CommRetries = 2;
        // Settings.Default is shared by the whole process, so each fact starts with the live log
        // and the statistics window off again.
        s.Test_LiveLog = s.Test_ShowStats = false;
        PointAt(App);
    }

    public void Dispose()
    {
        // The driver is disconnected while the app is still up, and only then is the app stopped.
        if (driver != null) driver.Connected = false;
        StopApp();
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }

    /// <summary>
    /// Every call rewrites the address, so a fact can point the next connection elsewhere.
    /// </summary>
    static void PointAt(string address) =>
        new Profile { DeviceType = "Telescope" }.WriteValue("ASCOM.SynScanMobile.Telescope", "Discovery Address", address);

    // Starts the app and waits until it answers.
    void StartApp(params string[] args)
    {
        // Climbs from the test binaries' directory to the one holding Robotics.slnx, from which
        // bin/Devices.exe is found.
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        // args[0] is the address the app serves on and also where the readiness probe goes;
        // further arguments such as drop=3 are passed through to the app.
        app = Process.Start(new ProcessStartInfo("mono", Path.Combine(root, "bin/Devices.exe") + " synscanapp " + string.Join(" ", args))
            { UseShellExecute = false, RedirectStandardError = true });
        // e.Data arrives on another thread, hence the lock.
        app.ErrorDataReceived += (s, e) => { lock (appLog) appLog.AppendLine(e.Data); };
        app.BeginErrorReadLine();
        using (var probe = new UdpClient())
        {
            probe.Client.ReceiveTimeout = 100;
            var from = new IPEndPoint(IPAddress.Any, 0);
            // Up to 100 probes with a 100 ms receive timeout each, about ten seconds; a timeout
            // shows up as SocketException and just means "not ready yet", and if no answer ever
            // comes the loop ends without failing.
            for (int i = 0; i < 100; i++)
                try { probe.Send(new byte[] { (byte)'N' }, 1, args[0], 11881); probe.Receive(ref from); break; }
                catch (SocketException) { }
        }
        // Drops whatever was logged so far, such as the probe, so Requests and Logged see only
        // what the driver sent.
        lock (appLog) appLog.Clear();
    }

    void StopApp()
    {
        // Lets Dispose run after a fact has already stopped the app itself.
        if (app == null) return;
        app.Kill();
        // Waits until the process is gone before the field is cleared.
        app.WaitForExit();
        app = null;
    }

    // The app's log holds part (its lines come in on a thread of their own).
    void Logged(string part)
    {
        // Checks up to 40 times, 50 ms apart (about two seconds); the final Assert then reports
        // the whole log if the text never came.
        for (int i = 0; i < 40; i++, Thread.Sleep(50)) lock (appLog) if (appLog.ToString().Contains(part)) break;
        lock (appLog) Assert.Contains(part, appLog.ToString());
    }

    // The requests for cmd that the app got, once there are expected of them or time is up.
    int Requests(string cmd, int expected)
    {
        int n = 0;
        // Counts lines starting with "<- " + cmd + " ", so the trailing space keeps Park from
        // matching ParkX. It stops as soon as the expected count is reached; otherwise it returns
        // the smaller count after about two seconds, for the caller to assert.
        for (int i = 0; i < 40 && n < expected; i++, Thread.Sleep(50))
            lock (appLog) n = appLog.ToString().Split('\n').Count(l => l.StartsWith("<- " + cmd + " "));
        return n;
    }

    Telescope Connect()
    {
        // One app per fact; a fact that started its own app, with another address or options,
        // keeps it.
        if (app == null) StartApp(App);
        driver = new Telescope { Connected = true };
        return driver;
    }

    /// <summary>
    /// ToArray takes a copy, so later conversations don't change what a fact compares.
    /// </summary>
    static int[] Retries(Telescope t) => t.CM.CommunicationStats.Stat_RetryCounts.ToArray();

    [Fact]
    public void ConnectsToTheAppItFindsAndDisconnectingClearsTheStatistics()
    {
        StartApp(App);
        PointAt("127.0.0.45");          // nobody there
        var t = new Telescope();
        // The failed attempt must leave the driver disconnected.
        Assert.Throws<NotConnectedException>(() => t.Connected = true);
        Assert.False(t.Connected);

        PointAt(App);
        Connect();
        Assert.True(driver.Connected);
        Assert.Equal(App, driver.CM.Host);
        Assert.True(driver.Tracking);
        // A second Connected = true while connected is refused, but the link stays up.
        Assert.Throws<ASCOM.InvalidOperationException>(() => driver.Connected = true);
        Assert.True(driver.Connected);
        // The index is the retry count, as the statistics window prints 0: 1: 2: 3: Failed:; here
        // there is one conversation so far, answered without a retry.
        Assert.Equal(new[] { 1, 0, 0, 0, 0 }, Retries(driver));

        driver.Connected = false;
        Assert.False(driver.Connected);
        // Disconnecting forgets the host and empties both the response-time and the retry counts.
        Assert.Null(driver.CM.Host);
        Assert.Equal(0, driver.CM.CommunicationStats.Stat_RespTimeCounts.Sum());
        Assert.Equal(new[] { 0, 0, 0, 0, 0 }, Retries(driver));
    }

    [Fact]
    public void FindsOnlyTheAppsWhoseReplyToTheQueryIsGood()
    {
        StartApp(App);
        var cm = new Telescope().CM;
        var finder = new UDPDeviceFinder(App, 11881, 200);
        // The predicate is applied to each reply: the app's Name reply passes a string type check
        // but not an int one.
        Assert.Equal(new[] { App }, cm.FindDevices(finder, new Command("Name"), args => args.TypeMatch(typeof(string))));
        Assert.Empty(cm.FindDevices(finder, new Command("Name"), args => args.TypeMatch(typeof(int))));
        Assert.Empty(cm.FindDevices(finder, new Command("FindHome"), null));        // "Unimplemented,FindHome"
        // A finder aimed at an empty address gives an empty list rather than throwing.
        Assert.Empty(cm.FindDevices(new UDPDeviceFinder("127.0.0.45", 11881, 200), new Command("Name"), null));
    }

    [Fact]
    public void TypedConversationsReadAndSetTheMount()
    {
        Connect();
        driver.Tracking = false;
        Assert.False(driver.Tracking);
        driver.Tracking = true;
        driver.TrackingRate = DriveRates.driveSolar;
        Assert.Equal(DriveRates.driveSolar, driver.TrackingRate);
        driver.SiteLatitude = -33.5;
        Assert.Equal(-33.5, driver.SiteLatitude);
        driver.SlewSettleTime = 4;
        Assert.Equal(4, driver.SlewSettleTime);
        Assert.Equal(6, driver.RightAscension);
        driver.SlewToCoordinatesAsync(10.5, 20);
        Assert.True(driver.Slewing);
        // Polls up to 50 × 100 ms, five seconds, for the slew to end.
        for (int i = 0; i < 50 && driver.Slewing; i++) Thread.Sleep(100);
        Assert.Equal(10.5, driver.RightAscension);
        Assert.Equal(20, driver.Declination);
        // The app logs each request after "<- " and its reply after " -> ".
        Logged("<- SlewToCoordinatesAsync,10.5,20  -> Ok,SlewToCoordinatesAsync");
    }

    [Fact]
    public void ErrorRepliesBecomeTheAscomErrorsOfTheCallersKind()
    {
        Connect();
        Assert.Contains("read", Assert.Throws<PropertyNotImplementedException>(() => driver.SiteElevation).Message);
        Assert.Contains("write", Assert.Throws<PropertyNotImplementedException>(() => driver.SiteElevation = 12).Message);
        Assert.Throws<MethodNotImplementedException>(() => driver.FindHome());
        Assert.Throws<InvalidValueException>(() => driver.SiteLatitude = 95);
        Assert.Throws<InvalidValueException>(() => driver.TrackingRate = DriveRates.driveKing);
        driver.Tracking = false;
        Assert.Throws<ASCOM.InvalidOperationException>(() => driver.SlewToCoordinatesAsync(11, 30));
        Assert.Equal(new[] { 7, 0, 0, 0, 0 }, Retries(driver));           // thrown at the first reply, counted

        // A reply that is not Ok, or whose value fails the check, is asked again and in the end fails.
        Assert.Equal("Conversation timeout", Assert.Throws<DriverException>(() => driver.CM.Converse(new Command("Park"))).Message);
        // RightAscension reads 6 on a freshly started app, outside 0 to 1, so every attempt's
        // value fails the check.
        Assert.Throws<DriverException>(() => driver.CM.ConverseGetDouble("RightAscension", 0, 1));
        // Both failures land in the last slot; with CommRetries 2, each of them was asked three
        // times.
        Assert.Equal(new[] { 7, 0, 0, 0, 2 }, Retries(driver));
        Assert.Equal(3, Requests("Park", 3));

        // Unless the caller takes it as it is, or wants it thrown at once.
        var res = driver.CM.Converse(new Command("Park"), null, new ConverseParams(onError: ConverseControl.Return));
        // With Return, the first bad reply comes back as it is: code Unknown, and neither a
        // timeout nor a success.
        Assert.Equal(ResponseCode.Unknown, res.Code);
        Assert.False(res.IsTimeout || res.Successful);
        Assert.Equal("Invalid response", Assert.Throws<DriverException>(() =>
            driver.CM.Converse(new Command("Park"), null, new ConverseParams(onError: ConverseControl.Throw))).Message);
        // Three requests from the first Park, then one each for Return and Throw, since neither of
        // those retries.
        Assert.Equal(5, Requests("Park", 5));
    }

    [Fact]
    public void LostRepliesAreAskedAgainAndCounted()
    {
        StartApp("127.0.0.46", "drop=3");           // every third request lost: the first TrackingRate, then the third
        PointAt("127.0.0.46");
        Connect();
        int updates = 0;
        driver.CM.CommunicationStats.UpdateEvent += (s, e) => updates++;
        Assert.Equal(DriveRates.driveSidereal, driver.TrackingRate);
        Assert.Equal(DriveRates.driveSidereal, driver.TrackingRate);
        // With no retries, the next dropped request fails its conversation at once.
        Settings.Default.CommRetries = 0;
        Assert.Throws<DriverException>(() => driver.TrackingRate);
        Assert.Equal(new[] { 1, 1, 0, 0, 1 }, Retries(driver));
        Assert.Equal(2, driver.CM.CommunicationStats.Stat_RespTimeCounts.Skip(4).Take(2).Sum());   // 200-299 ms: the timeouts
        Assert.Equal(3, updates);
        Logged("<- TrackingRate  (dropped)\n<- TrackingRate  -> Ok,TrackingRate,0\n<- TrackingRate  -> Ok,TrackingRate,0\n<- TrackingRate  (dropped)\n");
    }

    [Fact]
    public void TheCachedReplyStandsInForTenTimeoutsWhileTheAppIsSilent()
    {
        Connect();
        Assert.True(driver.Tracking);
        driver.Connected = false;                   // forgets the cache
        driver.Connected = true;
        // After the reconnect the cache is empty, so with the app gone Tracking fails.
        StopApp();
        Assert.Throws<DriverException>(() => driver.Tracking);

        StartApp(App);
        driver.Tracking = false;
        // This read puts Tracking = false in the cache.
        Assert.False(driver.Tracking);
        StopApp();
        Assert.False(driver.Tracking);              // from the cache
        Assert.Throws<DriverException>(() => driver.RightAscension);     // not cached
        // Ten timeouts of 200 ms make 2000 ms; after 2.1 s the cached value no longer stands in.
        Thread.Sleep(2100);
        Assert.Throws<DriverException>(() => driver.Tracking);
    }

    // Works the advanced setup window on its own thread while the driver shows it.
    static void WithSetup(Telescope t, Action<Form> user)
    {
        // SetupDialog blocks this thread until the window closes, so the form is worked from a
        // task. The task looks up to 100 times, 100 ms apart, for the form named AdvSetupForm,
        // then runs user on the form's own thread through Invoke.
        Task task = Task.Run(() =>
        {
            Form form = null;
            for (int i = 0; i < 100 && form == null; i++, Thread.Sleep(100))
                form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Name == "AdvSetupForm");
            form.Invoke((Action)(() => user(form)));
        });
        // Returns once user has clicked OK or closed the form; task.Wait then rethrows any
        // assertion failure from user, wrapped in an AggregateException.
        t.SetupDialog();
        task.Wait();
    }

    /// <summary>
    /// Only the form's direct controls are searched by name.
    /// </summary>
    static void Check(Form form, string box, bool value) => ((CheckBox)form.Controls[box]).Checked = value;

    [Fact]
    public void AdvancedSetupSavesOnOkAndDiscardsChangesOtherwise()
    {
        var t = new Telescope();
        WithSetup(t, form =>
        {
            Check(form, "cbRealtimeLog", true);
            Check(form, "cbShowCommStats", true);
            ((Button)form.Controls["btnOk"]).PerformClick();
        });
        // Reload throws away the in-memory values and reads the saved ones, so true here means OK
        // saved them.
        Settings.Default.Reload();
        Assert.True(Settings.Default.Test_LiveLog);
        Assert.True(Settings.Default.Test_ShowStats);

        WithSetup(t, form =>
        {
            Check(form, "cbRealtimeLog", false);
            // The form is closed without OK, so the change must be neither saved nor kept.
            form.Close();
        });
        Assert.True(Settings.Default.Test_LiveLog);            // back to the saved value
        Assert.True(Settings.Default.Test_ShowStats);
        Settings.Default.Reset();                              // the defaults saved again
    }

    [Fact]
    public void TheAdvancedSwitchesShowTheLiveLogAndTheStatistics()
    {
        Settings.Default.Test_LiveLog = Settings.Default.Test_ShowStats = true;
        var log = new StringWriter();
        var listener = new TextWriterTraceListener(log);
        // The listener collects the live log that the switch turns on.
        Trace.Listeners.Add(listener);
        try
        {
            Connect();
            Assert.True(driver.Tracking);
            Assert.Throws<MethodNotImplementedException>(() => driver.FindHome());
            Trace.Flush();
            // Each request name is padded to a fixed width, then followed by a tab and the reply.
            Assert.Contains("> Tracking                      \tOk,Tracking,1", log.ToString());
            Assert.Contains("> FindHome                      \tUnimplemented,FindHome", log.ToString());
        }
        finally { Trace.Listeners.Remove(listener); }

        // Single also asserts that exactly one statistics window is open.
        var window = Application.OpenForms.OfType<CommStatsForm>().Single();
        string text = null;
        // The label is read on the window's own thread through Invoke. Polls up to five seconds
        // until the retry line shows two conversations without a retry.
        for (int i = 0; i < 50 && (text == null || !text.Contains("0:2 1:0")); i++, Thread.Sleep(100))
            text = (string)window.Invoke((Func<string>)(() => window.Controls["lblStats"].Text));
        // Both response times are counted in the bucket labelled 50.
        Assert.Contains("Response ms 50:2 100:0", text);
        Assert.Contains("Retries     0:2 1:0 2:0 3:0 Failed:0", text);
        driver.Connected = false;
        // Disconnecting closes the statistics window.
        Assert.Empty(Application.OpenForms.OfType<CommStatsForm>());
    }
}
