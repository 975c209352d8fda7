/*
 * Tests the FenmeZo focuser driver's setup dialog and its shared serial link against Devices.exe
 * fenmezo, which runs behind socat at a fixed pseudo-terminal path. The Profile folder is set once
 * per process by the static constructor, so Stored reads whatever earlier dialogs in the same run
 * saved. Dialogs are worked by When, which polls Application.OpenForms from a background thread
 * and hands the action to the form's own thread with BeginInvoke. When is therefore called before
 * the modal call that shows the form. The constructor starts a fresh socat for each test, and
 * Dispose kills it.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.FenmeZo.Focuser;
using ASCOM.Utilities;
using Xunit;

// The setup dialog as the driver's SetupDialog opens it, and the driver as a client creates it, talking over a
// pseudo-terminal to the stand-in lens controller (bin/Devices.exe fenmezo). The Profile is a folder of this run.
public class FocuserTests : IDisposable
{
    /// <summary>
    /// Fixed paths, so the constructor deletes any stale link before socat recreates it.
    /// </summary>
    const string Port = "/tmp/ttyFenmeZo031Test", Id = "ASCOM.FenmeZo.Focuser";
    readonly Process device;

    /// <summary>
    /// The process id keeps separate runs apart, but all tests in this class share one Profile
    /// folder.
    /// </summary>
    static FocuserTests() =>
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Path.GetTempPath(), "FenmeZo031.Tests." + Process.GetCurrentProcess().Id));

    public FocuserTests()
    {
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        // Removing the old link first means the wait below sees only the new socat's link.
        File.Delete(Port);
        device = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Port + " EXEC:\"mono " + Path.Combine(root, "bin/Devices.exe") + " fenmezo\"") { UseShellExecute = false });
        // Waits up to five seconds for socat's link; the tests carry on even if it never appears.
        for (int i = 0; i < 100 && !File.Exists(Port); i++) Thread.Sleep(50);
    }

    public void Dispose()
    {
        device.Kill();
        device.WaitForExit();
    }

    static string Stored(string name) { using (var p = new Profile { DeviceType = "Focuser" }) return p.GetValue(Id, name, "", null); }

    // Runs act on the dialog's own thread once a form that matches shows (watched from a thread of its own).
    static void When(Func<Form, bool> match, Action<Form> act)
    {
        // Checks up to 200 times at 50 ms, about ten seconds. A form counts only once its handle
        // exists and it is visible, because BeginInvoke needs the handle; if none appears, act
        // never runs.
        new Thread(() =>
        {
            for (int i = 0; i < 200; i++, Thread.Sleep(50))
            {
                Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => match(f) && f.IsHandleCreated && f.Visible);
                if (form != null) { form.BeginInvoke(new Action(() => act(form))); return; }
            }
        }) { IsBackground = true }.Start();
    }

    /// <summary>
    /// Depth-first search for the first control of type T, optionally with exactly that Text; with
    /// no text it returns the first T it finds, which is how the tests reach the ComboBox and the
    /// CheckBox.
    /// </summary>
    static T Find<T>(Control parent, string text = null) where T : Control =>
        parent.Controls.Cast<Control>().Select(c => c as T != null && (text == null || c.Text == text) ? (T)c : Find<T>(c, text)).FirstOrDefault(c => c != null);

    /// <summary>
    /// Reads the message box's text by reflection from its private msgbox_text field.
    /// </summary>
    static string BoxText(Form box) => (string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box);

    [Fact]
    public void SetupKeepsTheTypedPortAndTraceOnlyOnApplyAndAsksForAPort()
    {
        string asked = null;
        When(f => f is SetupDialogForm, f =>
        {
            Find<ComboBox>(f).Text = "";
            // Registered before the click, because the click opens the box modally and does not
            // return until the box is closed.
            When(b => b.GetType().Name == "MessageBoxForm", b => { asked = BoxText(b); b.Close(); });
            Find<Button>(f, "APPLY").PerformClick();             // no port: asked for one, the dialog stays
            // Typed with spaces and in lower case; the stored value COM32 shows that the dialog
            // trims and upper-cases it.
            Find<ComboBox>(f).Text = " com32 ";
            Find<CheckBox>(f).Checked = true;
            Find<Button>(f, "APPLY").PerformClick();
        });
        new Focuser().SetupDialog();
        Assert.Equal("Please select or enter a COM port before pressing OK.", asked);
        Assert.Equal("COM32", Stored("COM Port"));
        Assert.Equal("True", Stored("Trace Level"));

        object first = null;
        string shown = null;
        string[] offered = null;
        When(f => f is SetupDialogForm, f =>
        {
            first = Find<ComboBox>(f).Items[0];                   // a stored port that is not there is offered first
            offered = Find<ComboBox>(f).Items.Cast<string>().ToArray();
            shown = Find<ComboBox>(f).Text + " " + Find<CheckBox>(f).Checked;
            Find<ComboBox>(f).Text = "COM7";
            Find<CheckBox>(f).Checked = false;
            Find<Button>(f, "CANCEL").PerformClick();
        });
        // Ports are sampled before and after the dialog. Assert.Subset then requires that every
        // port present both times appears among the offered items; ports that came or went
        // meanwhile are not required.
        var ports = new HashSet<string>(SerialPort.GetPortNames().Select(p => p.ToUpperInvariant()));
        new Focuser().SetupDialog();
        Assert.Equal("COM32", first);
        ports.IntersectWith(SerialPort.GetPortNames().Select(p => p.ToUpperInvariant()));   // those there all along
        Assert.Subset(new HashSet<string>(offered), ports);
        // The dialog showed the saved port and trace flag, and CANCEL left both stored values
        // unchanged despite the edits.
        Assert.Equal("COM32 True", shown);
        Assert.Equal("COM32", Stored("COM Port"));
        Assert.Equal("True", Stored("Trace Level"));
    }

    [Fact]
    public void AsItsOwnProcessItEndsWithZeroOnlyWhenApplied()
    {
        // RunSetupDialogApplication reports through Environment.ExitCode: 1 after CANCEL and 0
        // after APPLY.
        When(f => f is SetupDialogForm, f => Find<Button>(f, "CANCEL").PerformClick());
        SetupDialogForm.RunSetupDialogApplication(null);
        Assert.Equal(1, Environment.ExitCode);
        When(f => f is SetupDialogForm, f => { Find<ComboBox>(f).Text = "COM4"; Find<Button>(f, "APPLY").PerformClick(); });
        SetupDialogForm.RunSetupDialogApplication(null);
        Assert.Equal(0, Environment.ExitCode);
    }

    [Fact]
    public void ClientsShareOneLinkAndTheControllerRefusalsReachThem()
    {
        using (var p = new Profile { DeviceType = "Focuser" }) p.WriteValue(Id, "COM Port", Port);
        Focuser a = new Focuser(), b = new Focuser();
        a.Connected = true;
        b.Connected = true;
        // GetConnectionCount counts the clients on the one shared link: 2 after both connect and 1
        // after a disconnects.
        Assert.Equal("2", b.Action("GetConnectionCount", ""));
        a.Connected = false;
        Assert.Equal("1", b.Action("GetConnectionCount", ""));
        Assert.Equal(2500, b.Position);                            // the link stays for the other client
        Assert.Equal("1.8-22", b.Action("GetApertureRange", ""));
        Assert.Equal("", b.Action("SetAperture", "4"));
        // 40 lies outside the 1.8-22 range and comes back as DriverException, while text that is
        // not a number is rejected as InvalidValueException.
        Assert.Contains("outside", Assert.Throws<DriverException>(() => b.Action("SetAperture", "40")).Message);
        Assert.Throws<InvalidValueException>(() => b.Action("SetAperture", "f/4"));
        Assert.Throws<ActionNotImplementedException>(() => b.Action("Zoom", ""));
        Assert.Throws<NotConnectedException>(() => a.Position);
        b.Action("Calibrate", "");
        Assert.Equal(0, b.Position);
        // Disposing b drops its connection, and the count of 0, read through the disconnected a,
        // shows the link has no clients left.
        b.Dispose();
        Assert.Equal("0", a.Action("GetConnectionCount", ""));
        Assert.Throws<NotConnectedException>(() => b.Position);
    }
}
