using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.Utilities;
using ASCOM.ZenlaRia;
using Xunit;

// The SDK stand-in (bin/libtoupcam.so) and the drivers' last choice of device are the process's own: one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The drivers as a client creates them, over the SDK stand-in with two AAFs ("aaf-1": 10000 steps, fine 5, 21.5 C;
// "aaf-2": 5000 steps, no fine value) and two filter wheels ("fw-1" of 8 slots, "fw-2" whose count is unset).
public class ZenlaRiaTests : IDisposable
{
    readonly string profile = Path.Combine(Path.GetTempPath(), "ascom029-" + Guid.NewGuid());
    /// <summary>
    /// Storing Dispose delegates lets drivers of both types be disposed from one list.
    /// </summary>
    readonly List<Action> drivers = new List<Action>();

    public ZenlaRiaTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        // Two of each by default; FocuserWithoutAafFailsToConnect lowers the AAF count to 0.
        Environment.SetEnvironmentVariable("TOUPCAM_AAFS", "2");
        Environment.SetEnvironmentVariable("TOUPCAM_FILTERWHEELS", "2");
        // No device chosen in an earlier test.
        typeof(AAF).GetField("sid_", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, null);
        // The filter wheel's sid_ is reset the same way; the field is non-public and static, so
        // the target is null.
        typeof(FilterWheel).GetField("sid_", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, null);
    }

    public void Dispose()
    {
        drivers.ForEach(dispose => dispose());
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }

    AAF NewAAF()
    {
        var d = new AAF();
        drivers.Add(d.Dispose);
        return d;
    }

    FilterWheel NewWheel()
    {
        var d = new FilterWheel();
        drivers.Add(d.Dispose);
        return d;
    }

    static IEnumerable<Control> All(Control c) => c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(All(x)));

    // The dialog is modal: a timer of this thread fires inside its loop and works it as a user would.
    static void OnDialog<F>(Action<F> act) where F : Form
    {
        var timer = new System.Windows.Forms.Timer { Interval = 100 };
        timer.Tick += (s, e) =>
        {
            F form = Application.OpenForms.OfType<F>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            timer.Stop();
            act(form);
        };
        timer.Start();
    }

    static void Click(Form f, string text) => All(f).OfType<Button>().First(b => b.Text == text).PerformClick();

    /// <summary>
    /// This waits at most about 5 s: 100 polls of 50 ms.
    /// </summary>
    static void Until(Func<bool> done) { for (int i = 0; i < 100 && !done(); i++) Thread.Sleep(50); }

    [Fact]
    public void FocuserConnectsToTheFirstAafMovesAndHalts()
    {
        var aaf = NewAAF();
        aaf.Connected = true;
        Assert.Equal(10000, aaf.MaxStep);
        Assert.Equal(10000, aaf.MaxIncrement);
        // aaf-1's fine value of 5 is reported as StepSize.
        Assert.Equal(5.0, aaf.StepSize);
        Assert.Equal(21.5, aaf.Temperature);
        aaf.Move(3000);
        Until(() => !aaf.IsMoving);
        Assert.Equal(3000, aaf.Position);
        aaf.Move(9000);                                  // 2000 steps a second
        Thread.Sleep(500);
        Assert.True(aaf.IsMoving);
        aaf.Halt();
        Assert.False(aaf.IsMoving);
        // 500 ms at 2000 steps a second from 3000 gives about 4000. The range allows for timing
        // slack.
        Assert.InRange(aaf.Position, 3500, 5500);
        aaf.Connected = false;
        Assert.Throws<NotConnectedException>(() => aaf.Position);
    }

    [Fact]
    public void FocuserSetupChoosesTheAafWhileDisconnected()
    {
        var aaf = NewAAF();
        OnDialog<SetupDialogAAF>(f =>
        {
            All(f).OfType<ComboBox>().Single().SelectedIndex = 1;      // "AAF Lite"
            Click(f, "OK");
        });
        aaf.SetupDialog();
        aaf.Connected = true;
        Assert.Equal(5000, aaf.MaxStep);
        // aaf-2 has no fine value, so StepSize is not implemented.
        Assert.Throws<PropertyNotImplementedException>(() => aaf.StepSize);
        OnDialog<SetupDialogAAF>(f =>
        {
            // While connected, the device list is disabled, so the choice cannot change under a
            // live connection.
            Assert.False(All(f).OfType<ComboBox>().Single().Enabled);
            Click(f, "OK");
        });
        aaf.SetupDialog();
        aaf.Connected = false;
        var next = NewAAF();                             // a new instance starts on the choice
        next.Connected = true;
        Assert.Equal(5000, next.MaxStep);
    }

    [Fact]
    public void FocuserWithoutAafFailsToConnect()
    {
        Environment.SetEnvironmentVariable("TOUPCAM_AAFS", "0");
        var aaf = NewAAF();
        // The failure comes with a fixed message.
        Assert.Equal("No AAF found.", Assert.Throws<DriverException>(() => aaf.Connected = true).Message);
        Assert.False(aaf.Connected);
    }

    [Fact]
    public void FilterWheelTakesTheWheelsSlotCountAndTurns()
    {
        var fw = NewWheel();
        Assert.Equal(7, fw.Names.Length);                // the Profile's default
        fw.Connected = true;
        Assert.Equal(8, fw.Names.Length);                // what fw-1 reports
        Assert.Equal(8, fw.FocusOffsets.Length);
        fw.Position = 0;
        // This waits until the wheel reports slot 0.
        Until(() => fw.Position == 0);
        fw.Position = 3;                                 // one way round: 0.9 s
        // Position reads -1 while the wheel is turning.
        Assert.Equal(-1, fw.Position);
        Until(() => fw.Position != -1);
        Assert.Equal(3, fw.Position);
        // An 8-slot wheel takes 0 to 7, so 8 is out of range.
        Assert.Throws<InvalidValueException>(() => fw.Position = 8);
        fw.Connected = false;
        // Range is checked before connection: -1 fails as a value, while 1 passes that check and
        // fails for lack of a connection.
        Assert.Throws<InvalidValueException>(() => fw.Position = -1);
        Assert.Throws<NotConnectedException>(() => fw.Position = 1);
    }

    [Fact]
    public void FilterWheelSetupChoosesTheWheelAndDefinesItsSlots()
    {
        var fw = NewWheel();
        OnDialog<SetupDialogFilterWheel>(f =>
        {
            All(f).OfType<ComboBox>().Single().SelectedIndex = 1;      // fw-2
            All(f).OfType<CheckBox>().Single().Checked = true;        // either way round
            // The nested timer is started inside the first action, before the click that opens the
            // second modal dialog.
            OnDialog<DefineFilterWheelDialog>(d =>
            {
                All(d).OfType<ComboBox>().Single().SelectedIndex = 0;  // 5 slots
                var grid = All(d).OfType<DataGridView>().Single();
                grid[1, 0].Value = "Red";
                grid[2, 0].Value = "120";
                grid[1, 4].Value = "Ha";
                Click(d, "OK");
            });
            // The click blocks until the define dialog closes, so the outer OK comes after the
            // slots are set.
            Click(f, "Define...");
            Click(f, "OK");
        });
        fw.SetupDialog();
        using (var p = new Profile { DeviceType = "FilterWheel" })
        {
            // The flag is stored as lowercase "true".
            Assert.Equal("true", p.GetValue("ASCOM.ZenlaRia.FilterWheel", "Bidir"));
            Assert.Equal("5", p.GetValue("ASCOM.ZenlaRia.FilterWheel", "Slot"));
            // Each slot has its own zero-based subkey, so the fifth row is under "4".
            Assert.Equal("Ha", p.GetValue("ASCOM.ZenlaRia.FilterWheel", "Name", "4"));
        }
        fw.Connected = true;                             // fw-2 has no count: it is given 5
        // Unset rows get empty names and zero offsets.
        Assert.Equal(new[] { "Red", "", "", "", "Ha" }, fw.Names);
        Assert.Equal(new[] { 120, 0, 0, 0, 0 }, fw.FocusOffsets);
        fw.Position = 4;                                 // the shorter way: one slot back, 0.3 s
        // 600 ms is twice the 0.3 s one-slot move.
        Thread.Sleep(600);
        Assert.Equal(4, fw.Position);
    }

    [Fact]
    public void FilterWheelTakesAnUnknownSlotCountAsSeven()
    {
        using (var p = new Profile { DeviceType = "FilterWheel" })
            p.WriteValue("ASCOM.ZenlaRia.FilterWheel", "Slot", "6");
        Assert.Equal(7, NewWheel().Names.Length);
    }
}
