/*
 * Runs the ASCOM Telescope driver end to end against a mount process that Mount starts for each
 * test, either behind a pseudo-terminal named COM76 or on a TCP port, and waits until it answers a
 * version query. The static constructor moves the working directory, configuration, registry,
 * Profile and logs into a per-process folder under temp, which ServerTests shares through Work and
 * Bin. Connected records every Telescope it connects, so Dispose can disconnect each one, kill the
 * mount and wait for the hardware poller to finish before the next test. Helpers reach the main
 * window's private controls by reflection and act on them on its thread; message boxes are found
 * among the open forms by type name.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.TorlaRio;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The served Telescope as a client creates it (its first object starts the server's window in this process), against
// the stand-in mount (bin/Devices.exe torlario): over a pseudo-terminal linked as COM76 in the test's folder, or on
// 127.0.0.1:4030, as the settings file says. The mount starts at RA 6 h, Dec +30 on a site at N 52.5, E 13.4.
public class TelescopeTests : IDisposable
{
    /// <summary>
    /// Named after the process ID, so each run gets its own folder; static, so every test of the
    /// run and ServerTests share it.
    /// </summary>
    internal static readonly string Work = Path.Combine(Path.GetTempPath(), "TorlaRio.Tests." + Process.GetCurrentProcess().Id);
    internal static readonly string Bin = FindBin();
    Process device;
    Telescope[] telescopes = new Telescope[0];

    static string FindBin()
    {
        // Walks up from the base directory to the folder holding Robotics.slnx; trimming the
        // trailing slash stops GetDirectoryName from returning the same folder again.
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        return Path.Combine(root, "bin");
    }

    static TelescopeTests()
    {
        Directory.CreateDirectory(Path.Combine(Work, "config", "TorlaRio"));
        // Work also becomes the current directory, so files written relative to it stay in the
        // test folder.
        Environment.CurrentDirectory = Work;
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Work, "config"));
        // Mono keeps its registry in this folder, so registry writes stay under Work.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Work, "registry"));
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Work, "profile"));
        Environment.SetEnvironmentVariable("ASCOM_LOGS", Path.Combine(Work, "logs"));
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:1");   // the firmware window's web look-up fails here
        // What Windows holds and the main window logs.
        using (RegistryKey windows = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion"))
            windows.SetValue("ProductName", "Linux");
    }

    void Mount(bool network, string version = "1.4.4")
    {
        // Rewritten for every test: IsUseSerialPort is the opposite of network, the port is COM76
        // and the address 127.0.0.1.
        File.WriteAllText(Path.Combine(Work, "config", "TorlaRio", "TorlaRioSettings.xml"), "<?xml version=\"1.0\" encoding=\"utf-8\"?>\n<TorlaRio>\n" +
            "<ComPort>COM76</ComPort>\n<SaveLog>true</SaveLog>\n<IsUseSerialPort>" + !network + "</IsUseSerialPort>\n<IPAddr>127.0.0.1</IPAddr>\n</TorlaRio>");
        string devices = Path.Combine(Bin, "Devices.exe") + " torlario " + version;
        // The old link is removed first so the wait below sees only the new one.
        File.Delete(Path.Combine(Work, "COM76"));
        device = Process.Start(network ? new ProcessStartInfo("mono", devices + " 127.0.0.1") { UseShellExecute = false }
            : new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Path.Combine(Work, "COM76") + " EXEC:\"mono " + devices + "\"") { UseShellExecute = false });
        WaitUntil(() => network ? Listening() : File.Exists(Path.Combine(Work, "COM76")));
        // Over serial, one exchange on the link confirms the mount answers before the driver opens
        // it.
        if (!network) using (var port = new FileStream(Path.Combine(Work, "COM76"), FileMode.Open, FileAccess.ReadWrite)) Answers(port);
    }

    static bool Listening()
    {
        // A refused connection means the mount is not listening yet, so WaitUntil tries again.
        try { using (var client = new TcpClient("127.0.0.1", 4030)) Answers(client.GetStream()); return true; }
        catch (SocketException) { return false; }
    }

    // The mount has started and answers: the driver takes whatever comes within 2 s of a command as its reply.
    static void Answers(Stream link)
    {
        // Sends one command and reads up to the first '#', which ends the mount's reply.
        link.Write(new byte[] { (byte)':', (byte)'G', (byte)'V', (byte)'#' }, 0, 4);
        link.Flush();
        while (link.ReadByte() != '#') { }
    }

    Telescope Connected()
    {
        var t = new Telescope();
        // Recorded before connecting, so Dispose still disconnects it if connecting throws.
        telescopes = telescopes.Append(t).ToArray();
        t.Connected = true;
        return t;
    }

    public void Dispose()
    {
        // The finally kills the mount even when a disconnect throws.
        try { foreach (Telescope t in telescopes) t.Connected = false; }
        finally
        {
            device.Kill();
            device.WaitForExit();
            // The poller ends after its pass: a client that connects before then finds it running and starts none.
            Task.Run(() => TelescopeHardware.s_telescopeHardwareThread.WaitForFreshDataThreadFinish()).Wait(5000);
        }
    }

    static void WaitUntil(Func<bool> condition)
    {
        // Checks at most 200 times 100 ms apart, about 20 s; the assertion runs the condition once
        // more, so a late success still passes.
        for (int i = 0; i < 200 && !condition(); i++) Thread.Sleep(100);
        Assert.True(condition());
    }

    /// <summary>
    /// Positions match to within 0.02 hours or degrees.
    /// </summary>
    static bool Near(double a, double b) => Math.Abs(a - b) < 0.02;

    [Theory]
    [InlineData("")]
    [InlineData("<!-- the mount on the desk -->\n")]              // a note the user keeps in the settings file
    public void ConnectsOverSerialFirstClientOpensTheLinkLastClosesIt(string note)
    {
        Mount(false);
        string settings = Path.Combine(Work, "config", "TorlaRio", "TorlaRioSettings.xml");
        // The note goes in front of ComPort; the end of the test checks the file still names
        // COM76.
        File.WriteAllText(settings, File.ReadAllText(settings).Replace("<ComPort>", note + "<ComPort>"));
        Telescope a = Connected(), b = Connected();
        WaitUntil(() => Near(a.RightAscension, 6) && Near(a.Declination, 30));
        Assert.Equal(AlignmentModes.algGermanPolar, a.AlignmentMode);
        Assert.Equal(52.5, a.SiteLatitude, 3);
        Assert.False(a.AtHome || a.AtPark || a.Slewing);
        a.Connected = false;
        // With one client still connected the link stays open; only the last disconnect closes it.
        Assert.True(b.Connected && TelescopeHardware.GetConnectionStatus());
        b.Connected = false;
        Assert.False(b.Connected || TelescopeHardware.GetConnectionStatus());
        Assert.Contains("<ComPort>COM76</ComPort>", File.ReadAllText(settings));
    }

    [Fact]
    public void SetupDialogShowsItsNoteAndLeavesTheConnectedServerRunning()
    {
        Mount(false);
        Telescope t = Connected();
        new Thread(() =>
        {
            Form note = null;
            // SetupDialog blocks until the note form closes, so another thread waits for it to
            // become visible and closes it on the form's own thread.
            WaitUntil(() => (note = Application.OpenForms.OfType<SetupDialogFormDriver>().FirstOrDefault(f => f.Visible)) != null);
            note.BeginInvoke(new Action(note.Close));
        }).Start();
        t.SetupDialog();
        // Closing the note neither disconnects the client nor hides the server window.
        Assert.True(t.Connected && Server.s_MainForm.Visible);
    }

    [Fact]
    public void SlewsSyncsParksAndFindsHome()
    {
        Mount(false);
        Telescope t = Connected();
        t.SlewToCoordinates(7, 60);                                // north of +37.5: above the horizon at any hour
        WaitUntil(() => Near(t.RightAscension, 7) && Near(t.Declination, 60));
        t.SyncToCoordinates(7.5, 61);
        WaitUntil(() => Near(t.RightAscension, 7.5) && Near(t.Declination, 61));
        t.TargetRightAscension = 10;
        t.TargetDeclination = 50;
        t.SyncToTarget();                      // the mount takes the target as where it points; it does not slew there
        // There is no condition to wait on, so a fixed 800 ms lets several position polls pass.
        Thread.Sleep(800);
        Assert.True(Near(t.RightAscension, 10) && Near(t.Declination, 50));
        t.SlewToCoordinates(20, -80);          // below the horizon: the mount refuses, the window shows why
        Thread.Sleep(800);
        // Dec stays at 50: the refused slew left the position unchanged.
        Assert.True(Near(t.Declination, 50));
        t.Park();
        WaitUntil(() => t.AtPark);
        // While parked, moving an axis throws.
        Assert.Throws<DriverException>(() => t.MoveAxis(TelescopeAxes.axisPrimary, 1));
        Assert.Throws<MethodNotImplementedException>(() => t.SetPark());
        t.Unpark();
        Assert.False(t.AtPark);
        t.FindHome();
        WaitUntil(() => t.AtHome);
    }

    [Fact]
    public void MovesGuidesSetsRatesSiteAndTime()
    {
        Mount(false);
        Telescope t = Connected();
        WaitUntil(() => Near(t.Declination, 30));
        // Moves the secondary axis at rate 2 for 2 s; rate 0 stops it.
        t.MoveAxis(TelescopeAxes.axisSecondary, 2);
        Thread.Sleep(2000);
        t.MoveAxis(TelescopeAxes.axisSecondary, 0);
        Thread.Sleep(700);                                        // the position is polled every 0.3 s
        double dec = t.Declination;
        Assert.True(dec > 31.5);
        // Rate 7 is refused as out of range.
        Assert.Throws<InvalidValueException>(() => t.MoveAxis(TelescopeAxes.axisPrimary, 7));
        Assert.Throws<MethodNotImplementedException>(() => t.MoveAxis(TelescopeAxes.axisTertiary, 1));
        t.GuideRateRightAscension = 0.003;                        // 0.72 x sidereal
        Assert.Equal(0.003, t.GuideRateDeclination, 4);          // one rate for both axes
        t.PulseGuide(GuideDirections.guideSouth, 3000);
        // At 0.003 degrees a second a 3 s pulse moves about 0.009 degrees, so Dec must fall by
        // more than 0.005.
        WaitUntil(() => t.Declination < dec - 0.005);
        t.TrackingRate = DriveRates.driveLunar;
        Assert.Equal(DriveRates.driveLunar, t.TrackingRate);
        t.Tracking = true;
        // Tracking turns true only once the mount reports it.
        WaitUntil(() => t.Tracking);
        t.SiteLatitude = -33.5;
        t.SiteLongitude = -70.25;
        Assert.Equal(-33.5, t.SiteLatitude, 3);
        Assert.Equal(-70.25, t.SiteLongitude, 3);
        // The date is read back from the mount in month/day/two-digit-year form, ending with '#'.
        t.UTCDate = new DateTime(2025, 6, 1, 12, 0, 0);
        Assert.Equal("06/01/25#", TelescopeHardware.GetDate_FromMountDirectly());
        // Action and CommandString are not implemented and throw.
        Assert.Throws<ActionNotImplementedException>(() => t.Action("x", ""));
        Assert.Throws<MethodNotImplementedException>(() => t.CommandString(":GV#", false));
    }

    [Fact]
    public void KeepsTheWholeSecondsOfTheSite()
    {
        Mount(false);
        Telescope t = Connected();
        t.SiteLatitude = 10.1;                                    // 10*06:00, not 10*05:59
        t.SiteLongitude = 13.2;
        // Both values must read back to 4 decimal places.
        Assert.Equal(10.1, t.SiteLatitude, 4);
        Assert.Equal(13.2, t.SiteLongitude, 4);
    }

    [Fact]
    public void SettingsSavedWhileAnotherSaveIsUnderWayLeaveTheOthersAsTheyAre()
    {
        Mount(false);
        Telescope t = Connected();
        string settings = Path.Combine(Work, "config", "TorlaRio", "TorlaRioSettings.xml");
        // The window saves whether it stays on top as it closes, while a client sets the elevation.
        Task window = Task.Run(() => { for (int i = 0; i < 100; i++) TelescopeHardware.SaveTopMastState(i % 2 == 0); });
        for (int i = 1; i <= 100; i++) t.SiteElevation = i;
        window.Wait();
        string saved = File.ReadAllText(settings);
        Assert.Contains("<ComPort>COM76</ComPort>", saved);
        Assert.Contains("<Site_Elevation>100</Site_Elevation>", saved);
        // The window's last save is i = 99, which is odd, so the stored value is False.
        Assert.Contains("<IsTopMast>False</IsTopMast>", saved);
        // FileShare.None holds the file open; saving 120 then leaves it untouched and the setter
        // does not throw.
        using (File.Open(settings, FileMode.Open, FileAccess.Read, FileShare.None))   // another save holds the file
            t.SiteElevation = 120;
        Assert.Equal(saved, File.ReadAllText(settings));
    }

    [Fact]
    public void DisconnectsAfterANetworkConnectThatFoundNoMount()
    {
        Mount(true);
        string settings = Path.Combine(Work, "config", "TorlaRio", "TorlaRioSettings.xml");
        File.WriteAllText(settings, File.ReadAllText(settings).Replace("127.0.0.1", "127.0.0.2"));   // no mount there
        Telescope t = Connected();
        // The failed connect leaves Connected false without throwing.
        Assert.False(t.Connected);
        // Disconnecting after a failed connect must still leave the hardware disconnected.
        t.Connected = false;
        Assert.False(TelescopeHardware.GetConnectionStatus());
    }

    [Fact]
    public void ConnectsOverTheNetworkAndUpdatesTheFirmwareFromAFile()
    {
        Mount(true, "1.3.9");
        Telescope t = Connected();
        // The mount's version reply ends with '#', which is trimmed.
        Assert.Equal("1.3.9", TelescopeHardware.GetFirmwareVer().TrimEnd('#'));
        byte[] image = new byte[3000];
        image[0] = 0xE9;                                        // an ESP32 app image: version at 48, project at 80
        "1.4.6".Select((c, i) => image[48 + i] = (byte)c).ToArray();
        "AM5".Select((c, i) => image[80 + i] = (byte)c).ToArray();
        string file = Path.Combine(Work, "AM5_1.4.6.bin");
        File.WriteAllBytes(file, image);
        TelescopeHardware.s_bIsUpdatingFirmware = true;           // as the window's button does: the polls pause
        Thread.Sleep(2500);                                       // behind the window's dialog: a poll under way ends (within 2 s)
        // The update returns true, then reports full progress and the version taken from the
        // image.
        Assert.True(TelescopeHardware.UpdateFirmware(file, DataProc.FIRMWARE_TYPE.AM5Mount));
        TelescopeHardware.s_bIsUpdatingFirmware = false;
        Assert.Equal(100, TelescopeHardware.GetUpdateFirmwareProgress());
        Assert.Equal("1.4.6", TelescopeHardware.GetFirmwareVer().TrimEnd('#'));
    }

    /// <summary>
    /// Reads a private field of the main window by its name.
    /// </summary>
    static T Control<T>(string name) => (T)typeof(frmMain).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(Server.s_MainForm);

    /// <summary>
    /// Invoke runs the action on the window's thread and waits for it.
    /// </summary>
    static void OnWindow(Action action) => Server.s_MainForm.Invoke(action);

    /// <summary>Raises a control's event as the mouse would (a click also turns a check box over).</summary>
    static void Raise(string control, string on, EventArgs e) =>
        typeof(Control).GetMethod(on, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(Control<Control>(control), new object[] { e });

    static void Click(string control) => OnWindow(() => Raise(control, "OnClick", EventArgs.Empty));

    /// <summary>Clicks a control of the window and gives back the text of the message box that it shows.</summary>
    static string MessageBoxOf(string control)
    {
        // BeginInvoke, because the message box the click opens is modal and Invoke would not
        // return until it closed.
        Server.s_MainForm.BeginInvoke(new Action(() => Raise(control, "OnClick", EventArgs.Empty)));
        Form box = null;
        // OpenForms is searched on the window's thread; the box is matched by type name.
        WaitUntil(() => (box = (Form)Server.s_MainForm.Invoke(new Func<Form>(() => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == "MessageBoxForm")))) != null);
        // The box's text is read from its private msgbox_text field.
        string text = (string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box);
        box.Invoke(new Action(box.Close));
        return text;
    }

    /// <summary>Waits for the message box that says this text and presses its button of that name.</summary>
    static void Answer(string text, string button)
    {
        Form box = null;
        // Both the type name and the text must match, so a box asking something else is left open.
        WaitUntil(() => (box = (Form)Server.s_MainForm.Invoke(new Func<Form>(() => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == "MessageBoxForm"
            && (string)f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f) == text)))) != null);
        box.Invoke(new Action(() => box.Controls.OfType<Button>().First(b => b.Text == button).PerformClick()));
    }

    [Fact]
    public void TheAdvancedSettingsDeleteOnlyOldDailyLogsAndKeepTheGuidingRateOnClosing()
    {
        Mount(true);
        // Only starts the window; this Telescope never connects and is not recorded for Dispose.
        new Telescope();
        OnWindow(() => { Control<RadioButton>("rbSocket").Checked = true; Control<TextBox>("tbIPAddr").Text = "127.0.0.1"; });
        Click("btnConnect");
        Click("chbAdvanced");
        SetupDialogForm advanced = null;
        WaitUntil(() => (advanced = (SetupDialogForm)Server.s_MainForm.Invoke(new Func<SetupDialogForm>(() => Application.OpenForms.OfType<SetupDialogForm>().FirstOrDefault(f => f.Visible)))) != null);
        var guidingRate = (ComboBox)typeof(SetupDialogForm).GetField("cbGuidingRate", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(advanced);
        // Waits until the advanced dialog's rate box shows 0.5.
        WaitUntil(() => (string)advanced.Invoke(new Func<string>(() => guidingRate.Text)) == "0.5");

        // An old dated folder of this driver, an undated folder of its own and a dated folder
        // outside it; only the first may be deleted.
        string logs = Path.Combine(Work, "logs"), oldDay = Path.Combine(logs, "TorlaRio", "Logs 2020-01-01"), notes = Path.Combine(logs, "TorlaRio", "notes"),
            otherDriver = Path.Combine(logs, "Logs 2020-01-01");
        foreach (string folder in new[] { oldDay, notes, otherDriver })
        {
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "a.txt"), "a");
        }
        Button delete = (Button)typeof(SetupDialogForm).GetField("btnDelLog", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(advanced);
        // BeginInvoke, because the confirmation box blocks the click until it is answered.
        advanced.BeginInvoke(new Action(delete.PerformClick));
        Answer("Are you sure you want to delete the log ?", "Yes");
        Answer("Succeeded in deleting logs", "OK");
        Assert.False(Directory.Exists(oldDay));
        Assert.True(File.Exists(Path.Combine(notes, "a.txt")) && File.Exists(Path.Combine(otherDriver, "a.txt")));

        string settings = Path.Combine(Work, "config", "TorlaRio", "TorlaRioSettings.xml");
        CultureInfo culture = Thread.CurrentThread.CurrentCulture;
        Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");   // a comma for decimals, a dot between thousands
        try
        {
            Server.s_MainForm.StopToFreshUI();                            // as the server does when it closes
            // The rate is saved with a dot even under a culture that uses a comma for decimals.
            Assert.Contains("<GuidingRate>0.5</GuidingRate>", File.ReadAllText(settings));
            Assert.Equal(0.5, TelescopeHardware.userSettings_Driver.GuidingRate);
        }
        finally { Thread.CurrentThread.CurrentCulture = culture; }
        OnWindow(() => { using (var beforeTheMountAnswers = new SetupDialogForm()) beforeTheMountAnswers.CloseSetupDialogForm(); });   // no rate in its box
        // A dialog closed before its rate box is filled must not overwrite the saved 0.5.
        Assert.Contains("<GuidingRate>0.5</GuidingRate>", File.ReadAllText(settings));

        // Closes the advanced dialog, then clicks Connect again, which disconnects.
        Click("chbAdvanced");
        Click("btnConnect");
        Assert.False(TelescopeHardware.GetConnectionStatus());
    }

    [Fact]
    public void TheWindowConnectsJogsTracksHomesParksAndOpensTheAdvancedSettings()
    {
        Mount(true);                                             // the window's port list holds no COM port here
        new Telescope();                                          // a client, which starts the window
        OnWindow(() => Control<RadioButton>("rbbluetooth").Checked = true);
        // Bluetooth is picked first, so its search button shows the message for a missing adapter.
        Assert.Equal("Bluetooth is not turned on, please turn on Bluetooth first", MessageBoxOf("btnseBt"));   // no adapter here
        OnWindow(() => { Control<RadioButton>("rbSocket").Checked = true; Control<TextBox>("tbIPAddr").Text = "127.0.0"; });
        // An address with three parts is refused before any connect is tried.
        Assert.Equal("Invalid IP Address", MessageBoxOf("btnConnect"));
        OnWindow(() => Control<TextBox>("tbIPAddr").Text = "127.0.0.1");
        Click("btnConnect");
        Assert.True(TelescopeHardware.GetConnectionStatus());
        WaitUntil(() => Near(TelescopeHardware.Declination, 30));
        var left = new MouseEventArgs(MouseButtons.Left, 1, 20, 20, 0);
        // Holding Up for 1 s between mouse down and mouse up jogs the mount, and Dec rises above
        // 30.01.
        OnWindow(() => Raise("btnUp", "OnMouseDown", left));
        Thread.Sleep(1000);
        OnWindow(() => Raise("btnUp", "OnMouseUp", left));
        WaitUntil(() => TelescopeHardware.Declination > 30.01);
        Click("chbTracking");
        WaitUntil(() => TelescopeHardware.Tracking);
        Click("btnGoHome");
        WaitUntil(() => TelescopeHardware.AtHome);
        Click("btnPark");
        // Parking sets both the window's flag and AtPark.
        WaitUntil(() => TelescopeHardware.isPark && TelescopeHardware.AtPark);
        Click("chbAdvanced");
        // OpenForms is read on the window's thread.
        Func<bool> advancedShown = () => (bool)Server.s_MainForm.Invoke(new Func<bool>(() => Application.OpenForms.OfType<SetupDialogForm>().Any(f => f.Visible)));
        WaitUntil(advancedShown);
        Click("chbAdvanced");
        WaitUntil(() => !advancedShown());
        // A second click on Connect disconnects.
        Click("btnConnect");
        Assert.False(TelescopeHardware.GetConnectionStatus());
    }
}
