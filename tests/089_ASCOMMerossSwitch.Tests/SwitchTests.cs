using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.Meross.Switch;
using ASCOM.Utilities;
using Xunit;
using Switch = ASCOM.Meross.Switch.Switch;
using Timer = System.Windows.Forms.Timer;

// The driver as a client creates it (new Switch(), as CreateObject does for ASCOM.Meross.Switch) and its setup
// dialog, against the stand-in plug (bin/Devices.exe meross) on 127.0.0.1, with a Profile in a temporary folder.
public class SwitchTests : IDisposable
{
    /// <summary>
    /// The default plug listens on Port. LegacyPort is used only by tests that start a second plug
    /// in legacy mode.
    /// </summary>
    const int Port = 18189, LegacyPort = 18190;
    readonly string root = AppDomain.CurrentDomain.BaseDirectory;
    /// <summary>
    /// xUnit builds a new instance for each test, so every test gets a new Profile folder.
    /// </summary>
    readonly string profile = Path.Combine(Path.GetTempPath(), "meross-tests-" + Guid.NewGuid().ToString("N"));
    readonly List<Process> plugs = new List<Process>();

    public SwitchTests()
    {
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        // Mono's file dialog falls back to ~/Desktop when the folder it last used is gone, and stops on a message
        // box where that is missing too (a new machine has none).
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory));
        // A plug with key k1 and four channels. Switch 0 maps to channel 0, and switch 1 maps to
        // channel 2.
        StartPlug(Port, "k1", "4");
        Configure(Port, "k1", 0, 2);
    }

    public void Dispose()
    {
        // Plugs a test has already killed are skipped.
        foreach (Process plug in plugs.Where(p => !p.HasExited)) { plug.Kill(); plug.WaitForExit(); }
        Directory.Delete(profile, true);
    }

    void StartPlug(int port, string key, string channels, string mode = "")
    {
        // Standard error is redirected and read asynchronously, so a full pipe cannot block the
        // plug.
        Process plug = Process.Start(new ProcessStartInfo("mono", Path.Combine(root, "bin/Devices.exe") + " meross " + port + " \"" + key + "\" " + channels + " " + mode) { UseShellExecute = false, RedirectStandardError = true });
        plug.BeginErrorReadLine();                            // its log of requests, read and dropped
        plugs.Add(plug);
        // Tries to connect every 50 ms for up to 5 s, and returns on the first connection that
        // succeeds.
        for (int i = 0; i < 100; i++, Thread.Sleep(50))
            try { using (new TcpClient("127.0.0.1", port)) return; } catch (SocketException) { }
    }

    // What the setup dialog stores: one host, the key and a channel for each switch.
    static DriverSettings Configure(int port, string key, params short[] channels)
    {
        DriverSettings settings = DriverSettings.Load();
        settings.Host = "127.0.0.1";
        // Clearing the host map leaves the single host above for every switch.
        settings.HostMap = null;
        settings.Port = port;
        settings.DeviceKey = key;
        settings.MaxSwitchCount = (short)channels.Length;
        settings.ChannelMap = channels;
        // A 1 s timeout keeps tests that expect failure short.
        settings.TimeoutMilliseconds = 1000;
        settings.Save();
        return settings;
    }

    /// <summary>
    /// A depth-first search that returns the first matching control, or null.
    /// </summary>
    static T Find<T>(Control parent, Func<T, bool> match) where T : Control =>
        parent.Controls.Cast<Control>().Select(c => c is T t && match(t) ? t : Find(c, match)).FirstOrDefault(c => c != null);

    // Runs an action that opens modal windows: a message box is closed and its caption kept, a file dialog gets
    // the path and is accepted, the setup dialog is handed to onSetup.
    static List<string> Modal(Action action, string path = null, Action<SetupDialogForm> onSetup = null)
    {
        var captions = new List<string>();
        // A Forms timer ticks on the UI thread, and a modal dialog's own loop keeps pumping it, so
        // the handler runs while action() blocks.
        using (var timer = new Timer { Interval = 100 })
        {
            timer.Tick += (s, e) =>
            {
                // The last modal form open is taken as the one on top.
                Form top = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal);
                // onSetup is cleared before it runs, so the setup form is handed over once.
                if (top is SetupDialogForm setup && onSetup != null) { Action<SetupDialogForm> run = onSetup; onSetup = null; run(setup); }
                else if (top != null && top.GetType().Name == "MessageBoxForm") { captions.Add(top.Text); top.Close(); }
                else if (top != null && !(top is SetupDialogForm))
                {
                    // Any other modal form is treated as a file dialog. The path is typed into its
                    // editable combo box, and Save or Open is clicked.
                    Find<ComboBox>(top, c => c.GetType() == typeof(ComboBox) && c.DropDownStyle == ComboBoxStyle.DropDown).Text = path;
                    Find<Button>(top, b => b.Text == "Save" || b.Text == "Open").PerformClick();
                }
            };
            timer.Start();
            action();
        }
        return captions;
    }

    static List<string> Click(SetupDialogForm form, string button, string path = null)
    {
        // Shown without a modal loop, so Modal only deals with the boxes the button opens.
        form.Show();
        return Modal(() => Find<Button>(form, b => b.Text == button).PerformClick(), path);
    }

    [Fact]
    public void ConnectsReadsAndSetsTheOutlets()
    {
        var driver = new Switch();
        // Two switches, from the two channels Configure stored.
        Assert.Equal(2, driver.MaxSwitch);
        driver.Connected = true;
        Assert.False(driver.GetSwitch(0));
        driver.SetSwitch(0, true);
        driver.SetSwitchValue(1, 1);
        Assert.Equal(1.0, driver.GetSwitchValue(1));

        // A second instance reads the plug's current state.
        var other = new Switch { Connected = true };          // reads the plug afresh
        Assert.True(other.GetSwitch(0));
        Assert.True(other.GetSwitch(1));
        driver.SetSwitchValue(1, 0);
        driver.Connected = false;
        Assert.Throws<NotConnectedException>(() => driver.GetSwitch(0));
    }

    [Fact]
    public void KeepsAReadTenSecondsAndReadsAgainOnConnect()
    {
        var driver = new Switch { Connected = true };
        Assert.False(driver.GetSwitch(1));
        new Switch { Connected = true }.SetSwitch(1, true);
        // The first instance still returns its earlier read, kept for ten seconds.
        Assert.False(driver.GetSwitch(1));                    // from the cache
        driver.Connected = false;
        // Reconnecting drops the cached state.
        driver.Connected = true;
        Assert.True(driver.GetSwitch(1));
    }

    [Fact]
    public void FallsBackToARecentStateWhenAReadFails()
    {
        var driver = new Switch { Connected = true };
        new Switch { Connected = true }.SetSwitch(0, true);
        Assert.True(driver.GetSwitch(0));
        plugs[0].Kill();
        Thread.Sleep(10500);                                  // past the cache, within the 30 s fallback
        Assert.True(driver.GetSwitch(0));
        // Switch 1 was never read, so there is no recent state to use.
        Assert.Throws<DriverException>(() => driver.GetSwitch(1));   // never read: nothing to fall back to
    }

    [Fact]
    public void RenamesPersistAndDescriptionsNameHostAndChannel()
    {
        // The name is stored in the Profile, and a new instance reads it.
        new Switch().SetSwitchName(1, "Dew heater");          // no connection needed
        var driver = new Switch();
        Assert.Equal("Dew heater", driver.GetSwitchName(1));
        Assert.Equal("Meross Outlet", driver.GetSwitchName(0));
        Assert.Contains("channel 2 at 127.0.0.1", driver.GetSwitchDescription(1));
        // Index 2 is past the two switches.
        Assert.Throws<ASCOM.InvalidValueException>(() => driver.GetSwitchName(2));
    }

    [Fact]
    public void SetupDialogSavesTheEditedMatrixOnApply()
    {
        var driver = new Switch();
        // Applying the edits opens no message box.
        Assert.Empty(Modal(driver.SetupDialog, onSetup: form =>
        {
            DataGridView grid = Find<DataGridView>(form, g => true);
            grid.Rows[0].Cells["Name"].Value = "Flat panel";
            grid.Rows[1].Cells["Channel"].Value = "3";
            Find<Button>(form, b => b.Text == "APPLY").PerformClick();
        }));
        Assert.Equal("Flat panel", driver.GetSwitchName(0));
        Assert.Contains("channel 3", new Switch().GetSwitchDescription(1));
    }

    [Fact]
    public void TestLinkAndKeyCheckReadEveryMappedOutlet()
    {
        Assert.Equal(new[] { "Meross Switch" }, Click(new SetupDialogForm(DriverSettings.Load()), "TEST LINK"));
        Assert.Equal(new[] { "Meross Key" }, Click(new SetupDialogForm(DriverSettings.Load()), "TEST"));
        // A wrong key fails the key check, and channel 9, beyond the plug's four, fails the link
        // test.
        Assert.Equal(new[] { "Meross Key Check Failed" }, Click(new SetupDialogForm(Configure(Port, "wrong", 0, 2)), "TEST"));
        Assert.Equal(new[] { "Meross Switch Test Failed" }, Click(new SetupDialogForm(Configure(Port, "k1", 0, 9)), "TEST LINK"));
    }

    [Fact]
    public void FindKeyTakesTheEmptyKeyOnlyWhereThePlugAcceptsIt()
    {
        StartPlug(LegacyPort, "", "1", "legacy");
        // The plug on Port requires k1, so the empty key is not found there. The legacy plug
        // accepts it.
        Assert.Equal(new[] { "Meross Key Not Found" }, Click(new SetupDialogForm(Configure(Port, "", 0)), "TEST"));
        var form = new SetupDialogForm(Configure(LegacyPort, "", 0));
        Assert.Equal(new[] { "Meross Key" }, Click(form, "TEST"));
        Assert.Equal("", form.Settings.DeviceKey);
    }

    [Fact]
    public void ExportsAndImportsTheSettingsFile()
    {
        string file = Path.Combine(profile, "MerossSwitchSettings.json"), other = Path.Combine(profile, "other.json");
        var form = new SetupDialogForm(DriverSettings.Load());
        Assert.Equal(new[] { "Meross Switch Settings" }, Click(form, "EXPORT", file));
        string json = File.ReadAllText(file);
        Assert.Contains("\"DeviceKey\":\"k1\"", json);
        // The exported file is edited to move switch 1 to channel 3 and rename it, then imported
        // back.
        File.WriteAllText(file, json.Replace("\"Channel\":2", "\"Channel\":3").Replace("Meross Outlet 2", "Dew heater"));
        // A copy with its type marker replaced is refused on import.
        File.WriteAllText(other, json.Replace("ASCOM.Meross.Switch.Settings", "Other"));

        Assert.Equal(new[] { "Meross Switch Import Failed" }, Click(form, "IMPORT", other));
        // A failed import leaves the dialog's settings as they were.
        Assert.Equal(2, form.Settings.GetChannelForSwitch(1));
        Assert.Equal(new[] { "Meross Switch Settings" }, Click(form, "IMPORT", file));
        Assert.Equal(3, form.Settings.GetChannelForSwitch(1));
        Assert.Equal("Dew heater", form.Settings.GetSwitchName(1));
    }

    [Fact]
    public void ALegacyPlugIsReadThroughSystemAllAndSetThroughToggle()
    {
        StartPlug(LegacyPort, "k2", "1", "legacy");
        Configure(LegacyPort, "k2", 0);
        var driver = new Switch { Connected = true };
        Assert.False(driver.GetSwitch(0));
        driver.SetSwitch(0, true);
        Assert.True(new Switch { Connected = true }.GetSwitch(0));
    }

    [Fact]
    public void RefusesAWrongKeyAMissingPlugAndBadValues()
    {
        var driver = new Switch();
        // 0.5 is not a valid value for an on/off outlet.
        Assert.Throws<ASCOM.InvalidValueException>(() => driver.SetSwitchValue(0, 0.5));
        Assert.Throws<ASCOM.InvalidValueException>(() => driver.GetSwitch(2));
        Configure(Port, "wrong", 0);
        driver.Connected = true;
        // A wrong key makes both reads and writes fail.
        Assert.Throws<DriverException>(() => driver.GetSwitch(0));
        Assert.Throws<DriverException>(() => driver.SetSwitch(0, true));
        // Nothing listens on port 18239.
        Configure(Port + 50, "k1", 0);                        // nothing listens: connecting sends nothing
        driver.Connected = false;
        driver.Connected = true;
        Assert.Throws<DriverException>(() => driver.GetSwitch(0));
    }

    [Fact]
    public void HostAndChannelMapsRaiseTheSwitchCount()
    {
        using (var p = new Profile { DeviceType = "Switch" })
        {
            p.WriteValue("ASCOM.Meross.Switch", "MaxSwitch", "1");
            // plugA*2 counts two switches and plugB one, three in all, above the stored MaxSwitch
            // of 1. The channels are expected to be 1, 4 and 5.
            p.WriteValue("ASCOM.Meross.Switch", "HostMap", "plugA*2, plugB");
            p.WriteValue("ASCOM.Meross.Switch", "ChannelMap", "1;4");
        }
        var driver = new Switch();
        Assert.Equal(3, driver.MaxSwitch);
        Assert.Contains("channel 1 at plugA", driver.GetSwitchDescription(0));
        Assert.Contains("channel 4 at plugA", driver.GetSwitchDescription(1));
        Assert.Contains("channel 5 at plugB", driver.GetSwitchDescription(2));
    }

    [Fact]
    public void RegistersAndUnregistersInTheProfile()
    {
        // Registration writes the driver's description under its id, and unregistering removes the
        // entry.
        Switch.RegisterASCOM(typeof(Switch));
        var p = new Profile { DeviceType = "Switch" };
        Assert.Equal("ASCOM Meross Switch Driver", p.GetValue("ASCOM.Meross.Switch", ""));
        Switch.UnregisterASCOM(typeof(Switch));
        Assert.False(p.IsRegistered("ASCOM.Meross.Switch"));
    }
}
