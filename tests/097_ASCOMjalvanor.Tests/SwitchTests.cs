/*
 * Exercises the jalvanor switch driver against an emulated power box, run as a separate process
 * per test with a model number and optional sensor readings. The Switch is created after
 * ASCOM_PROFILE points at a fresh temporary folder. Start waits until the box answers a UDP ping,
 * then connects. The driver polls the box in the background, so tests that set switches call Poll
 * before reading states back. Dispose disconnects, kills the box and deletes the profile.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.Utilities;
using ASCOM.jalvanor;
using Xunit;
using Switch = ASCOM.jalvanor.Switch;

// The driver as a client creates it, talking UDP on 127.0.0.1:45000 to the stand-in box (bin/Devices.exe jalvanor <model>).
public class SwitchTests : IDisposable
{
    const string Id = "ASCOM.jalvanor.Switch";
    /// <summary>
    /// A new Guid each time keeps each test's registrations and saved settings apart.
    /// </summary>
    readonly string root, profile = Path.Combine(Path.GetTempPath(), "jalvanor-test-" + Guid.NewGuid());
    Process device;
    readonly Switch sw;

    public SwitchTests()
    {
        root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        // Set before the Switch is built, so the driver's profile lands in the temporary folder.
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        sw = new Switch();
    }

    public void Dispose()
    {
        sw.Connected = false;
        Stop();
        Directory.Delete(profile, true);
    }

    void Start(int model, string readings = "")
    {
        // The box runs directly under mono with no socat, and any readings follow the model as
        // extra arguments.
        device = Process.Start(new ProcessStartInfo("mono", Path.Combine(root, "bin/Devices.exe") + " jalvanor " + model + " " + readings) { UseShellExecute = false, RedirectStandardError = true });
        // stderr is read and thrown away, so the box cannot block on a full pipe.
        device.ErrorDataReceived += (s, e) => { };
        device.BeginErrorReadLine();
        // Pings for up to about 10 s until the box replies, then connects.
        for (int i = 0; i < 100 && !Answers(); i++) Thread.Sleep(100);
        sw.Connected = true;
    }

    void Stop()
    {
        // Returns quietly when no box is running, so Dispose can call it after tests that never
        // started one or have already stopped it.
        if (device == null) return;
        device.Kill();
        device.WaitForExit();
        device = null;
    }

    /// <summary>
    /// Sends "P#" and reports whether any reply arrives within 200 ms. A timeout or refused port
    /// surfaces as SocketException and counts as no answer.
    /// </summary>
    static bool Answers()
    {
        using (var udp = new UdpClient())
        {
            udp.Client.ReceiveTimeout = 200;
            udp.Connect("127.0.0.1", 45000);
            udp.Send(Encoding.ASCII.GetBytes("P#"), 2);
            var from = new IPEndPoint(IPAddress.Any, 0);
            try { return udp.Receive(ref from).Length > 0; }
            catch (SocketException) { return false; }
        }
    }

    static void Poll() => Thread.Sleep(2300);   // at least one full pass of the 1 s polling thread

    [Fact]
    public void RegistersAndUnregistersAsASwitch()
    {
        // Registration stores the driver's Description as the profile's default value for its ID.
        Switch.RegisterASCOM(typeof(Switch));
        var p = new Profile { DeviceType = "Switch" };
        Assert.True(p.IsRegistered(Id));
        Assert.Equal(sw.Description, p.GetValue(Id, ""));
        Switch.UnregisterASCOM(typeof(Switch));
        Assert.False(p.IsRegistered(Id));
    }

    /// <summary>
    /// The last switch is named Model on every model, so MaxSwitch - 1 finds it: 11 switches for
    /// model 0, 15 for model 1 and 21 for model 3.
    /// </summary>
    [Theory]
    [InlineData(0, 11)]
    [InlineData(1, 15)]
    [InlineData(3, 21)]
    public void ConnectTellsTheModelApart(int model, short switches)
    {
        Start(model);
        Assert.True(sw.Connected);
        Assert.Equal(switches, sw.MaxSwitch);
        Assert.Equal("Model", sw.GetSwitchName((short)(switches - 1)));
    }

    [Fact]
    public void Model0SwitchesOutputsAndDewAndReadsSensors()
    {
        Start(0, "13.1 -2.5 90");         // volts, °C, % humidity
        sw.SetSwitch(1, true);            // adjustable output
        sw.SetSwitch(2, true);            // dew A full
        sw.SetSwitchValue(3, 100);        // dew B
        sw.SetSwitch(4, true);            // auto-dew
        Poll();
        Assert.False(sw.GetSwitch(0));
        Assert.True(sw.GetSwitch(1));
        // Dew A switched on as a boolean reads back at full value 255, while dew B keeps the 100
        // it was given.
        Assert.Equal(255, sw.GetSwitchValue(2));
        Assert.Equal(100, sw.GetSwitchValue(3));
        Assert.True(sw.GetSwitch(4));
        // Switches 5 to 8 report sensor values, with temperature, humidity and volts matching the
        // readings given to Start.
        Assert.Equal(new[] { -2.5, 90, -3.9, 13.1 }, new short[] { 5, 6, 7, 8 }.Select(sw.GetSwitchValue));
        Assert.Equal(3.3, sw.GetSwitchValue(9));   // raw 214 / 65
    }

    [Fact]
    public void Model1SwitchesOutputsHubAndDew()
    {
        Start(1);
        // Model 1 starts with the hub on. Turning it off and back on checks both directions after
        // a poll each.
        Assert.True(sw.GetSwitch(6));     // hub on
        sw.SetSwitch(6, false);
        sw.SetSwitch(2, true);
        sw.SetSwitchValue(5, 200);
        sw.SetSwitch(7, true);
        Poll();
        Assert.False(sw.GetSwitch(6));
        Assert.True(sw.GetSwitch(2));
        Assert.False(sw.GetSwitch(3));
        Assert.Equal(200, sw.GetSwitchValue(5));
        Assert.True(sw.GetSwitch(7));
        Assert.Equal(2.38, sw.GetSwitchValue(12));
        Assert.Equal(29, sw.GetSwitchValue(13));
        sw.SetSwitch(6, true);
        Poll();
        Assert.True(sw.GetSwitch(6));
    }

    [Fact]
    public void Model3SwitchesDewCAndUsbPorts()
    {
        Start(3);
        sw.SetSwitch(0, true);
        sw.SetSwitch(6, true);            // dew C, not the USB ports
        sw.SetSwitch(8, false);           // USB port 2
        sw.SetSwitchValue(4, 128);
        sw.SetSwitch(13, true);
        Poll();
        Assert.True(sw.GetSwitch(0));
        Assert.Equal(255, sw.GetSwitchValue(6));
        Assert.True(sw.GetSwitch(7));
        Assert.False(sw.GetSwitch(8));
        Assert.Equal(128, sw.GetSwitchValue(4));
        Assert.True(sw.GetSwitch(13));
        Assert.Equal(3.45, sw.GetSwitchValue(18));
        Assert.Equal(42, sw.GetSwitchValue(19));
    }

    [Fact]
    public void CommandsGoToTheBoxAsTheyAre()
    {
        Start(3);
        // CommandString sends the text unchanged and returns the box's reply as it is, including
        // ERR.
        Assert.Equal("UPB2_OK", sw.CommandString("P#", false));
        Assert.Equal("ERR", sw.CommandString("P9:1", false));
        // Both throws are expected. For the blind command, the switch state read after Poll shows
        // whether the text reached the box anyway.
        Assert.Throws<MethodNotImplementedException>(() => sw.CommandBlind("P2:1", false));
        Assert.Throws<MethodNotImplementedException>(() => sw.CommandBool("P#", true));
        Poll();
        Assert.True(sw.GetSwitch(1));     // the blind command was sent all the same
    }

    [Fact]
    public void SetupDialogSavesOnOkOnly()
    {
        // The first dialog saves its port and trace on OK. The second, with different values, is
        // cancelled and must leave them unchanged.
        Setup("/tmp/ttyJalvanor", true, "cmdOK");
        Setup("COM7", false, "cmdCancel");
        var p = new Profile { DeviceType = "Switch" };
        Assert.Equal("/tmp/ttyJalvanor", p.GetValue(Id, "COM Port"));
        Assert.Equal("True", p.GetValue(Id, "Trace Level"));
    }

    void Setup(string port, bool trace, string button)
    {
        EventHandler fill = null;
        // Fills the dialog on the first idle event after it becomes visible, then unhooks itself.
        // SetupDialog blocks until the clicked button closes the form.
        fill = (s, e) =>
        {
            Form form = Application.OpenForms.OfType<SetupDialogForm>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            Application.Idle -= fill;
            form.Controls.Find("comboBoxComPort", true)[0].Text = port;
            ((CheckBox)form.Controls.Find("chkTrace", true)[0]).Checked = trace;
            ((Button)form.Controls.Find(button, true)[0]).PerformClick();
        };
        Application.Idle += fill;
        sw.SetupDialog();
    }

    [Fact]
    public void ConnectWithoutTheServiceFails()
    {
        // No box runs in this test, so connect fails and later commands fail for lack of a
        // connection.
        Assert.Throws<NotConnectedException>(() => sw.Connected = true);
        Assert.False(sw.Connected);
        Assert.Throws<NotConnectedException>(() => sw.CommandString("P#", false));
    }

    [Fact]
    public void PollingDropsTheConnectionWhenTheBoxGoesAway()
    {
        // Once the box is killed, the polling thread must notice and clear Connected within about
        // 6 s.
        Start(1);
        Stop();
        for (int i = 0; i < 60 && sw.Connected; i++) Thread.Sleep(100);
        Assert.False(sw.Connected);
    }

    [Fact]
    public void RefusesUnknownIdsBadValuesAndSensors()
    {
        Start(1);
        // IDs run 0 to 14 on model 1, so 15 is refused, and 256 is over 255. Switch 8 takes no
        // boolean and switch 0 takes no value, and the refused write leaves switch 4 at 0.
        Assert.Equal(15, sw.MaxSwitch);
        Assert.Throws<InvalidValueException>(() => sw.GetSwitch(15));
        Assert.Throws<InvalidValueException>(() => sw.SetSwitchValue(4, 256));
        Assert.Throws<MethodNotImplementedException>(() => sw.SetSwitch(8, true));
        Assert.Throws<MethodNotImplementedException>(() => sw.SetSwitchValue(0, 1));
        Poll();
        Assert.Equal(0, sw.GetSwitchValue(4));
    }
}
