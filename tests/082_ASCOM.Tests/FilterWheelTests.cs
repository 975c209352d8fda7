/*
 * Tests drive the filter wheel driver through Connected, Position, Names, FocusOffsets and
 * SetupDialog, each test with its own Profile and data folders under a fresh temp folder and with
 * EFW_COUNT and EFW_HWERR cleared. Connect saves the wheel ID before creating and connecting a
 * driver, then waits through WaitForStop, which polls Position because it reads -1 while the wheel
 * turns. Dialog tests register User handlers before calling SetupDialog, because that call blocks
 * the test's thread until the dialog closes. Tests that change the wheel library's own state, such
 * as an alias or a blocked wheel, reset it before they end.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using AlvaRa.EFWSDK;
using ASCOM;
using ASCOM.EFW2;
using ASCOM.EFW2.Properties;
using ASCOM.EFW_MSGBOX;
using ASCOM.Utilities;
using Xunit;

// The driver as a client creates it, over the stand-in wheel library (bin/libEFW_filter_ASCOM_x64.so): wheel ID 3
// (5 slots, serial 1a2b3c4d5e6f7081, firmware 3.1.0) and ID 7 (7 slots, no serial, firmware 3.0.8), turning a slot
// in 0.25 s; EFW_COUNT says how many are plugged in, EFW_HWERR blocks them. The settings live in a Profile folder
// of the test's own, the ini file under a data folder of its own.
public class FilterWheelTests : IDisposable
{
    /// <summary>
    /// xUnit creates a new instance for each test, so each test gets its own folder; "N" formats
    /// the GUID as 32 hex digits without dashes.
    /// </summary>
    readonly string root = Path.Combine(Path.GetTempPath(), "082_" + Guid.NewGuid().ToString("N"));
    FilterWheel wheel;

    public FilterWheelTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(root, "profile"));
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(root, "data"));
        Environment.SetEnvironmentVariable("EFW_COUNT", null);
        Environment.SetEnvironmentVariable("EFW_HWERR", null);
        // Settings.Default is a shared instance, so without Reload it would keep values set by an
        // earlier test instead of reading the new profile folder.
        Settings.Default.Reload();
    }

    public void Dispose()
    {
        Environment.SetEnvironmentVariable("EFW_COUNT", null);
        Environment.SetEnvironmentVariable("EFW_HWERR", null);
        // wheel stays null in a test that never creates a driver, and disconnecting is done only
        // when a connection is open.
        if (wheel != null && wheel.Connected) wheel.Connected = false;
        if (Directory.Exists(root)) Directory.Delete(root, true);
    }

    FilterWheel Connect(int id)
    {
        Settings.Default.EFWID = id;
        // The ID is saved before the driver is created so that connecting reads it; if connecting
        // throws inside the object initializer, wheel is not reassigned and keeps the previous
        // instance.
        wheel = new FilterWheel { Connected = true };
        WaitForStop();
        return wheel;
    }

    short WaitForStop()
    {
        // At most 100 polls of 50 ms, about 5 s; if the wheel is still turning then, -1 is
        // returned.
        for (int i = 0; i < 100 && wheel.Position == -1; i++) Thread.Sleep(50);
        return wheel.Position;
    }

    // Turns the wheel by four slots forward, one back; answers whether it takes the long way round.
    bool TurnsOneWay()
    {
        // On the 5-slot wheel, from slot 0 the target is 4 and from slot 2 it is 1, so each target
        // is one slot back or four forward.
        wheel.Position = (short)((WaitForStop() + 4) % 5);
        // A one-slot move takes 0.25 s and is done by now, while four slots take 1 s, so -1 here
        // means the wheel went the long way.
        Thread.Sleep(500);
        bool oneWay = wheel.Position == -1;
        WaitForStop();
        return oneWay;
    }

    static string Stored(string name)
    {
        // Reads the raw string stored under the driver's ProgID, so the assertions see exactly
        // what the dialog saved.
        using (var p = new Profile { DeviceType = "FilterWheel" }) return p.GetValue("ASCOM.EFW2.FilterWheel", name);
    }

    [Fact]
    public void ConnectsToTheSavedWheelElseTheFirstAndDisconnects()
    {
        Assert.Equal(7, Connect(7).Names.Length);
        wheel.Connected = false;
        Assert.Throws<NotConnectedException>(() => wheel.Position);
        // Index 0 is wheel ID 3, which has 5 slots.
        Assert.Equal(5, Connect(99).Names.Length);                    // no such wheel: the one at index 0
        Environment.SetEnvironmentVariable("EFW_COUNT", "0");
        wheel.Connected = false;
        // With no wheel reported, connecting fails; wheel still refers to the instance
        // disconnected just above, which is what the next assertion checks.
        var e = Assert.Throws<DriverException>(() => Connect(3));
        Assert.Equal("Communication Failure", e.Message);
        Assert.False(wheel.Connected);
    }

    [Fact]
    public void MovesToASlotOfTheWheel()
    {
        Connect(3).Position = 2;
        // Setting Position starts the move and returns at once, so the wheel reads -1 until it
        // stops.
        Assert.Equal(-1, wheel.Position);
        Assert.Equal(2, WaitForStop());
        wheel.Position = 4;
        Assert.Equal(4, WaitForStop());
        // Slots are numbered 0 to 4, so both 5 and -1 are out of range.
        Assert.Throws<InvalidValueException>(() => wheel.Position = 5);
        Assert.Throws<InvalidValueException>(() => wheel.Position = -1);
    }

    [Fact]
    public void NamesAndOffsetsComeFromTheSavedStrings()
    {
        // Split on ';', the names are L, R and two empties; empty or missing entries fall back to
        // the 1-based slot number, so slot index 2 becomes "3".
        Settings.Default.SlotName = "L;R;;";
        // "x" does not parse and the last two slots have no entry, so all three read 0.
        Settings.Default.FocusOffsets = "5;x;-3";
        Connect(3);
        Assert.Equal(new[] { "L", "R", "3", "4", "5" }, wheel.Names);
        Assert.Equal(new[] { 5, 0, -3, 0, 0 }, wheel.FocusOffsets);
        wheel.Connected = false;
        Assert.Null(wheel.Names);
    }

    [Fact]
    public void SetupDialogListsTheWheelsAndSavesWhatIsChosen()
    {
        // The driver is not connected, so the dialog opens with the wheel list enabled.
        wheel = new FilterWheel();
        using (var user = new User())
        {
            // Opened by button_setName below; it renames slot 0 and gives slot 1 an offset of 12.
            user.On<SetNameForm>(f =>
            {
                var grid = User.Find<DataGridView>(f, "dataGridView_slotName");
                grid.Rows[0].Cells["name"].Value = "Red";
                grid.Rows[1].Cells["FocusOffsets"].Value = "12";
                User.Find<Button>(f, "button_OK").PerformClick();
            });
            // Opened by button_set_alias below; the alias then shows in the list as EFW(Blue).
            user.On<RWIDForm>(f =>
            {
                User.Find<TextBox>(f, "textBox_ID").Text = "Blue";
                User.Find<Button>(f, "button_ok").PerformClick();
            });
            user.On<SetupDialogForm>(f =>
            {
                var wheels = User.Find<ComboBox>(f, "comboBox_filters");
                Assert.Equal(new[] { "EFW(ID3)", "EFW(ID7)" }, wheels.Items.Cast<string>());
                wheels.SelectedIndex = 1;                                   // no serial number, firmware 3.0.8
                Assert.False(User.Find<Label>(f, "labelSNNum").Visible);
                Assert.False(User.Find<Button>(f, "button_set_alias").Visible);
                Assert.Equal(7, User.Find<ComboBox>(f, "comboBox_slots").Items.Count);
                wheels.SelectedIndex = 0;
                Assert.Equal("1a2b3c4d5e6f7081", User.Find<Label>(f, "labelSNNum").Text);
                Assert.Contains("(FW: 3.1.0)", f.Text);
                var slots = User.Find<ComboBox>(f, "comboBox_slots");
                slots.Focus();
                // Adding 2 modulo 5 always picks a different slot, for example 4 becomes 1, so the
                // library must report a move at once.
                slots.SelectedIndex = (slots.SelectedIndex + 2) % 5;
                EFWdll.GetPosition(3, out int moving);
                Assert.Equal(-1, moving);
                var oneWay = User.Find<CheckBox>(f, "checkBox_unidirection");
                oneWay.Focus();
                oneWay.Checked = true;
                User.Find<Button>(f, "button_setName").PerformClick();
                Assert.Equal("Red", slots.Items[0]);
                User.Find<Button>(f, "button_set_alias").PerformClick();
                Assert.Equal("EFW(Blue)", wheels.Text);
                User.Find<Button>(f, "cmdOK").PerformClick();
            });
            // Blocks until cmdOK closes the dialog; the User handlers run from Application.Idle
            // while it is open.
            wheel.SetupDialog();
        }
        // Index 0, wheel ID 3, was the last one chosen.
        Assert.Equal("3", Stored("EFWID"));
        Assert.Equal("True", Stored("Unidirectional"));
        // Slots without a set name are stored as their numbers, each entry followed by ';'.
        Assert.Equal("Red;2;3;4;5;", Stored("SlotName"));
        Assert.Equal("0;12;0;0;0;", Stored("FocusOffsets"));
        // The direction is also kept in the ini file, under the wheel's serial number.
        Assert.Equal("True", new IniFile().readValue("1a2b3c4d5e6f7081", "Unidirectional"));
        Connect(3);
        // A new connection applies the saved direction.
        Assert.True(TurnsOneWay());
        EFWdll.SetID(3, new EFWdll.EFW_ID { id = new byte[8] });            // no alias, for the other tests
    }

    [Fact]
    public void ConnectedDialogSendsTheWheelsDirectionAtOnce()
    {
        Connect(3);
        // The default direction takes the short way.
        Assert.False(TurnsOneWay());
        using (var user = new User())
        {
            user.On<SetupDialogForm>(f =>
            {
                // While connected, the wheel cannot be changed in the dialog.
                Assert.False(User.Find<ComboBox>(f, "comboBox_filters").Enabled);
                var oneWay = User.Find<CheckBox>(f, "checkBox_unidirection");
                oneWay.Focus();
                oneWay.Checked = true;
                f.Close();                                                  // not OK: the settings are reloaded
            });
            wheel.SetupDialog();
        }
        // The direction reached the wheel when the box was checked, even though the dialog was
        // closed without OK.
        Assert.True(TurnsOneWay());
    }

    [Fact]
    public void CalibratingAsksFirstAndEndsAtTheFirstSlot()
    {
        // The wheel is moved to slot 3 first, so that ending at 0 shows the calibration moved it.
        Connect(3).Position = 3;
        WaitForStop();
        wheel.Connected = false;
        // A fresh driver that is not connected, so the dialog opens for a wheel not held by a
        // connection.
        wheel = new FilterWheel();
        using (var user = new User())
        {
            user.On<SetupDialogForm>(f =>
            {
                var calibrate = User.Find<Button>(f, "button_calibrate");
                calibrate.PerformClick();                                   // answered Yes
                // Checked while the calibration is still running.
                Assert.False(calibrate.Enabled);
                Assert.Equal("calibrating", User.Find<Label>(f, "StatusLabel").Text);
            });
            wheel.SetupDialog();
            Assert.Equal("Don't need to calibrate if wheel is able to rotate normally. Do you still want to calibrate?", user.Messages.Single());
        }
        // Once the calibration is done, the wheel stands at the first slot.
        Assert.Equal(0, Connect(3).Position);
    }

    [Fact]
    public void ShowsTheFaultOfABlockedWheel()
    {
        Environment.SetEnvironmentVariable("EFW_HWERR", "4");
        string status = null;
        // Not in a using block, so user.Messages can still be read after the try; Dispose is
        // called inside it so a failure in the window is thrown before the library is reset.
        var user = new User();
        try
        {
            Connect(3).Position = 1;
            // Gives the move time to end in the wheel's error.
            Thread.Sleep(1500);
            Assert.Throws<InvalidValueException>(() => wheel.Position);
            Assert.Equal("Communication Failure", Assert.Throws<DriverException>(() => wheel.Position = 2).Message);
            wheel.Connected = false;
            user.On<SetupDialogForm>(f =>
            {
                status = User.Find<Label>(f, "StatusLabel").Text;
                var slots = User.Find<ComboBox>(f, "comboBox_slots");
                slots.Focus();
                // Choosing a slot on the blocked wheel fails; User answers the message box and
                // keeps its text.
                slots.SelectedIndex = 2;
            });
            wheel.SetupDialog();
            user.Dispose();
        }
        finally
        {
            Environment.SetEnvironmentVariable("EFW_HWERR", null);
            // In finally, so the wheel is freed even when an assertion above fails.
            EFWdll.Open(3);
            EFWdll.Calibrate(3);                                            // frees the wheel for the other tests
        }
        Assert.StartsWith("It is detected that the carousel is slipping or blocked.", status);
        Assert.Equal("Fail to set position! Please check if the wheel is stuck", user.Messages.Single());
        Assert.Equal(0, Connect(3).Position);
    }

    [Fact]
    public void SetupDialogNeedsAWheelThatIsThere()
    {
        // ID 7 is the wheel at index 1.
        Connect(7);
        Environment.SetEnvironmentVariable("EFW_COUNT", "1");               // the wheel at index 1 is unplugged
        using (var user = new User())
        {
            // No On handler is registered, so each call must return after its message box, which
            // User answers Yes.
            wheel.SetupDialog();
            wheel.Connected = false;
            Environment.SetEnvironmentVariable("EFW_COUNT", "0");
            wheel.SetupDialog();
            Assert.Equal(new[] { "This EFW is removed", "No EFW detected" }, user.Messages);
        }
    }
}
