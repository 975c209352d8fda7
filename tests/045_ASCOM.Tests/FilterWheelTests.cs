using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.Renbemex;
using ASCOM.Utilities;
using Xunit;

// The SDK stand-in (bin/libtoupcam.so) is the process's own: one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The Renbemex filter wheel as a client creates it, over the SDK stand-in with one wheel ("fw-1", turning 0.3 s a
// slot, forwards unless asked for the shorter way).
public class FilterWheelTests : IDisposable
{
    const string Id = "ASCOM.Renbemex.FilterWheel";
    readonly string profile = Path.Combine(Path.GetTempPath(), "ascom045-" + Guid.NewGuid());
    FilterWheel fw;

    public FilterWheelTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        Environment.SetEnvironmentVariable("TOUPCAM_FILTERWHEELS", "1");
    }

    public void Dispose()
    {
        fw?.Dispose();
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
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

    // Turns the wheel from slot 0 to 6 and tells whether it had arrived after 0.9 s.
    bool ArrivesSoonAtSix()
    {
        fw.Position = 0;
        for (int i = 0; i < 100 && fw.Position != 0; i++) Thread.Sleep(50);
        fw.Position = 6;
        Thread.Sleep(900);
        return fw.Position == 6;
    }

    [Fact]
    public void ConnectsGivesTheWheelItsSlotsAndTurnsTheShorterWay()
    {
        fw = new FilterWheel();
        fw.Connected = true;
        Assert.Equal(7, fw.Names.Length);
        Assert.Throws<InvalidValueException>(() => fw.Position = 7);     // the wheel now has 7 slots
        Assert.True(ArrivesSoonAtSix());                                 // one slot back
        fw.Connected = false;
        Assert.Throws<NotConnectedException>(() => fw.Position);
    }

    [Fact]
    public void SetupKeepsDirectionSlotsNamesAndOffsets()
    {
        fw = new FilterWheel();
        OnDialog<SetupDialogFilterWheel>(f =>
        {
            Assert.True(All(f).OfType<CheckBox>().Single().Checked);     // on by default
            All(f).OfType<CheckBox>().Single().Checked = false;
            OnDialog<DefineFilterWheelDialog>(d =>
            {
                All(d).OfType<ComboBox>().Single().SelectedIndex = 2;      // 8 slots
                var grid = All(d).OfType<DataGridView>().Single();
                grid[1, 0].Value = "Lum";
                grid[1, 7].Value = "OIII";
                grid[2, 7].Value = "-40";
                Click(d, "OK");
            });
            Click(f, "Define...");
            Click(f, "OK");
        });
        fw.SetupDialog();
        fw.Dispose();
        fw = new FilterWheel();                                          // a new instance reads them back
        Assert.Equal(new[] { "Lum", "", "", "", "", "", "", "OIII" }, fw.Names);
        Assert.Equal(-40, fw.FocusOffsets[7]);
        fw.Connected = true;
        Assert.False(ArrivesSoonAtSix());                                // six slots forwards: 1.8 s
    }

    [Fact]
    public void FailsWithoutAWheel()
    {
        Environment.SetEnvironmentVariable("TOUPCAM_FILTERWHEELS", "0");
        fw = new FilterWheel();
        Assert.Throws<DriverException>(() => fw.Connected = true);
        Assert.False(fw.Connected);
    }

    [Fact]
    public void TakesAnUnknownSlotCountAsSeven()
    {
        using (var p = new Profile { DeviceType = "FilterWheel" })
            p.WriteValue(Id, "Slot", "6");
        Assert.Equal(7, new FilterWheel().Names.Length);
    }
}
