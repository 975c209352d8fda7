/*
 * Tests the DigitalLoggers1 Switch driver against a switch process started by each test's
 * constructor, which writes one line to standard error for every HTTP request it answers. The
 * constructor picks a free loopback port, launches bin/Devices.exe on it, waits until it accepts
 * TCP connections, and stores the address and passcode in a fresh Profile; Dispose kills the
 * process and deletes the Profile. The collected lines let tests check which requests went out and
 * with what HTTP status, while Setup works the modal setup dialog from a timer.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DigitalLoggers1;
using ASCOM.Utilities;
using Xunit;
using Switch = ASCOM.DigitalLoggers1.Switch;
using Timer = System.Windows.Forms.Timer;

// Every driver shares one results file and the Profile is a process variable, so the tests run one after the other.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The switch as a client creates it (new Switch(), as CreateObject does for ASCOM.DigitalLoggers1.Switch), running
// curl for each call against the stand-in web switch (bin/Devices.exe digitalloggers, user admin, passcode
// "pa ss", outlets 2 and 8 on) on a free port of 127.0.0.1, with a fresh Profile.
public class SwitchTests : IDisposable
{
    const string Id = "ASCOM.DigitalLoggers1.Switch";
    readonly string profile = Path.Combine(Path.GetTempPath(), "digitalloggers-" + Guid.NewGuid());
    /// <summary>
    /// Filled on the process's stderr-reading thread, so every access takes lock(requests).
    /// </summary>
    readonly List<string> requests = new List<string>();
    readonly Process device;
    readonly string address;

    public SwitchTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        Environment.SetEnvironmentVariable("ASCOM_LOGS", Path.Combine(profile, "logs"));
        Directory.CreateDirectory(Switch.cURLResultsFolder);           // curl writes its replies there
        // Walks up from the test output folder to the one holding Robotics.slnx, where
        // bin/Devices.exe is found.
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        // Binding port 0 makes the system pick a free port; the listener stops at once so the
        // switch process can take it.
        var free = new TcpListener(IPAddress.Loopback, 0);
        free.Start();
        int port = ((IPEndPoint)free.LocalEndpoint).Port;
        free.Stop();
        address = "127.0.0.1:" + port;
        // Arguments are port, user, passcode and the starting outlet states, which GetSwitch reads
        // as on for outlets 1 and 7.
        device = Process.Start(new ProcessStartInfo("mono", Path.Combine(root, "bin/Devices.exe") + " digitalloggers " + port + " admin \"pa ss\" 01000001") { UseShellExecute = false, RedirectStandardError = true });
        device.ErrorDataReceived += (s, e) => { lock (requests) if (e.Data != null) requests.Add(e.Data); };
        device.BeginErrorReadLine();
        // Tries to connect every 50 ms, up to 100 times (5 s), and stops at the first success.
        for (int i = 0; i < 100; i++, Thread.Sleep(50))
            try { using (new TcpClient("127.0.0.1", port)) break; } catch (SocketException) { }
        // The driver takes address and passcode from the Profile, so both are stored before any
        // Switch is made.
        Store("IP Address", address);
        Store("Passcode", "pa ss");
    }

    public void Dispose()
    {
        device.Kill();
        device.WaitForExit();
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }

    /// <summary>
    /// Both helpers open the Profile for the Switch device type in the folder ASCOM_PROFILE names.
    /// </summary>
    static void Store(string name, string value) => new Profile { DeviceType = "Switch" }.WriteValue(Id, name, value);
    static string Stored(string name) => new Profile { DeviceType = "Switch" }.GetValue(Id, name);

    // Runs the setup dialog of a driver; the first modal window that opens is handed to onWindow.
    static void Setup(Switch driver, Action<Form> onWindow)
    {
        // Disposed after SetupDialog returns, so the timer cannot outlive the dialog.
        using (var timer = new Timer { Interval = 100 })
        {
            timer.Tick += (s, e) =>
            {
                // Takes the last opened visible modal form, such as a message box shown in place
                // of the dialog.
                Form top = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal && f.Visible);
                if (top == null) return;
                // Stopped first so a later tick cannot hand the same window on twice.
                timer.Stop();
                onWindow(top);
            };
            timer.Start();
            driver.SetupDialog();
        }
    }

    static TextBox Box(Form form, string name) => (TextBox)form.Controls.Find(name, true)[0];

    [Fact]
    public void SetupDialogShowsTheProfileAndStoresItOnOkOnly()
    {
        string shown = null;
        Setup(new Switch(), form =>
        {
            // Read before any edit, to check the dialog loads the Profile.
            shown = Box(form, "textBoxIPAddress").Text + "|" + Box(form, "textBoxUser").Text + "|" + Box(form, "textBoxOutlet3").Text;
            // The padding checks that the stored address is trimmed.
            Box(form, "textBoxIPAddress").Text = " 127.0.0.2:81 ";
            Box(form, "textBoxUser").Text = "observer";
            Box(form, "textBoxOutlet3").Text = "Dew heater";
            ((CheckBox)form.Controls.Find("chkTrace", true)[0]).Checked = true;
            ((Button)form.Controls.Find("cmdOK", true)[0]).PerformClick();
        });
        // Outlet 3 has no saved name, so its default shows.
        Assert.Equal(address + "|admin|Outlet#3", shown);
        Assert.Equal("127.0.0.2:81", Stored("IP Address"));
        Assert.Equal("observer", Stored("User"));
        Assert.Equal("pa ss", Stored("Passcode"));
        // The checked trace box is stored as the string True.
        Assert.Equal("True", Stored("Trace Level"));
        // Outlet 3 is ID 2, as IDs start at 0.
        Assert.Equal("Dew heater", new Switch().GetSwitchName(2));

        Setup(new Switch(), form =>
        {
            shown = Box(form, "textBoxOutlet3").Text;
            Box(form, "textBoxUser").Text = "nobody";
            ((Button)form.Controls.Find("cmdCancel", true)[0]).PerformClick();
        });
        Assert.Equal("Dew heater", shown);
        // Cancel left the Profile as it was: the user is still observer.
        Assert.Equal("observer", Stored("User"));
    }

    [Fact]
    public void SetupDialogIsRefusedWhileConnected()
    {
        // Connected before Setup runs, so the dialog is refused.
        var driver = new Switch { Connected = true };
        string shown = null;
        Setup(driver, window => { shown = window.GetType().Name; window.Close(); });
        Assert.Equal("MessageBoxForm", shown);                          // "Already connected, just press OK"
    }

    [Fact]
    public void ConnectListsTheOutletsAndReadsEachStateAndDisconnectSendsNothing()
    {
        var driver = new Switch { Connected = true };
        Assert.True(driver.Connected);
        // The switch logs on another thread, so its lines need time to arrive.
        Thread.Sleep(200);
        lock (requests)
        {
            Assert.StartsWith("GET /restapi/relay/outlets/all;/name/ -> 200", requests[1]);
            Assert.Equal(Enumerable.Range(0, 8).Select(i => "GET /restapi/relay/outlets/" + i + "/state/ -> 200"), requests.Skip(2).Select(r => r.Substring(0, 42)));
        }
        driver.Connected = false;
        Assert.False(driver.Connected);
        Thread.Sleep(200);
        // Still 10 lines, so disconnecting sent no request.
        lock (requests) Assert.Equal(10, requests.Count);
    }

    [Fact]
    public void SetSwitchSwitchesTheOutletAndGetSwitchReadsItLive()
    {
        var driver = new Switch { Connected = true };
        var other = new Switch { Connected = true };
        // These states are the switch's starting settings.
        Assert.True(driver.GetSwitch(1));
        Assert.False(driver.GetSwitch(6));
        Assert.True(driver.GetSwitch(7));
        driver.SetSwitch(6, true);
        driver.SetSwitch(1, false);
        // A second client sees both changes, so GetSwitch asks the switch each time.
        Assert.True(other.GetSwitch(6));
        Assert.False(other.GetSwitch(1));
    }

    [Fact]
    public void NamesAreKeptPerOutletAndIdsOutsideTheEightAreRefused()
    {
        var driver = new Switch();
        // Names need no connection and are kept in the Profile, so a new Switch reads them back.
        driver.SetSwitchName(7, "Flat panel");
        var next = new Switch();
        Assert.Equal("Flat panel", next.GetSwitchName(7));
        Assert.Equal("Flat panel", next.GetSwitchDescription(7));
        // An unnamed outlet defaults to Outlet# and its 1-based number: ID 6 shows Outlet#7.
        Assert.Equal("Outlet#7", next.GetSwitchName(6));
        Assert.Equal(8, next.MaxSwitch);
        Assert.True(next.CanWrite(0));
        // IDs outside 0-7 are refused; GetSwitchValue throws even for ID 0.
        Assert.Throws<MethodNotImplementedException>(() => next.GetSwitchName(8));
        Assert.Throws<MethodNotImplementedException>(() => next.SetSwitchName(-1, "x"));
        Assert.Throws<MethodNotImplementedException>(() => next.GetSwitch(8));
        Assert.Throws<MethodNotImplementedException>(() => next.SetSwitch(-1, true));
        Assert.Throws<MethodNotImplementedException>(() => next.GetSwitchValue(0));
        Assert.Throws<PropertyNotImplementedException>(() => next.MaxSwitchValue(8));
    }

    [Fact]
    public void WrongCredentialsSwitchNothing()
    {
        var good = new Switch { Connected = true };
        // Stored after good connected, so only wrong uses it.
        Store("Passcode", "wrong");
        var wrong = new Switch { Connected = true };                   // refused, as the switch answers 401
        wrong.SetSwitch(6, true);
        // Read through good, outlet 6 is still off, so wrong's request switched nothing.
        Assert.False(good.GetSwitch(6));
        Thread.Sleep(200);
        lock (requests) Assert.Contains("PUT /restapi/relay/outlets/6/state/ value=true -> 401 Unauthorized", requests);
    }

    [Fact]
    public void ConnectFailsWhereTheSwitchRefusesOrIsNotThere()
    {
        Store("Passcode", "wrong");
        var refused = new Switch { Connected = true };
        // The 401 reply leaves the driver disconnected.
        Assert.False(refused.Connected);
        Assert.False(refused.GetSwitch(0));                            // the 401 page is no state
        Store("Passcode", "pa ss");
        // A port freed at once has no listener, so connecting there fails too.
        var free = new TcpListener(IPAddress.Loopback, 0);
        free.Start();
        Store("IP Address", "127.0.0.1:" + ((IPEndPoint)free.LocalEndpoint).Port);
        free.Stop();
        Assert.False(new Switch { Connected = true }.Connected);
    }

    [Fact]
    public void RegistersAndUnregistersInTheProfile()
    {
        Switch.RegisterASCOM(typeof(Switch));
        var p = new Profile { DeviceType = "Switch" };
        // Registration stores the driver's description as the default value of its ID.
        Assert.Equal("Digital Loggers Switch Driver 1", p.GetValue(Id, ""));
        Switch.UnregisterASCOM(typeof(Switch));
        Assert.False(p.IsRegistered(Id));
    }
}
