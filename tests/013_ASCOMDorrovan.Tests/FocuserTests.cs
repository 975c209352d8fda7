using System;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.Dorrovan;
using Xunit;

// The Focuser as a client creates it, reaching the stand-in mount's focuser (address 18) through the mount's aux
// pass-through.
public class FocuserTests : IDisposable
{
    Process device;
    readonly Focuser focuser = Mount.Create<Focuser>(Mount.FocuserId);

    public FocuserTests()
    {
        device = Mount.Start();
    }

    public void Dispose()
    {
        try { if (focuser.Connected) focuser.Connected = false; }
        finally { Mount.Stop(device); }
    }

    /// <summary>Moves and waits until the focuser rests at the target; returns the lowest position seen on the way.</summary>
    int MoveAndWait(int position)
    {
        int target = Math.Max(0, Math.Min(position, focuser.MaxStep)), lowest = int.MaxValue;
        focuser.Move(position);
        Assert.True(focuser.IsMoving);
        for (int i = 0; i < 200 && (focuser.IsMoving || focuser.Position != target); i++)
        {
            lowest = Math.Min(lowest, focuser.Position);
            Thread.Sleep(100);
        }
        Assert.Equal(target, focuser.Position);
        return lowest;
    }

    [Fact]
    public void ReadsItsLimitsOnConnectingAndMovesWithinThem()
    {
        Assert.Throws<ASCOM.InvalidOperationException>(() => focuser.Move(1000));   // limits not read yet
        focuser.Connected = true;
        Assert.Equal(59000, focuser.MaxStep);
        using (var p = new ASCOM.Utilities.Profile { DeviceType = "Focuser" }) Assert.Equal("500", p.GetValue(Mount.FocuserId, "MinStep"));
        Assert.Equal(20000, focuser.Position);
        MoveAndWait(30000);
        MoveAndWait(70000);
    }

    /// <summary>Sets the backlash in the setup dialog, as its user would.</summary>
    void SetBacklash(int backlash)
    {
        var timer = new System.Windows.Forms.Timer { Interval = 200 };
        timer.Tick += (s, e) =>
        {
            Form form = Application.OpenForms.OfType<SetupFocuserDialog>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            timer.Stop();
            ((NumericUpDown)form.Controls["backlash"]).Value = backlash;
            form.AcceptButton.PerformClick();
        };
        timer.Start();
        focuser.SetupDialog();
        using (var p = new ASCOM.Utilities.Profile { DeviceType = "Focuser" }) Assert.Equal(backlash.ToString(), p.GetValue(Mount.FocuserId, "Backlash"));
    }

    [Fact]
    public void EndsEveryMoveInTheBacklashDirection()
    {
        SetBacklash(300);
        focuser.Connected = true;
        // The focuser runs 10000 steps a second and the driver looks once a second whether a leg has ended: each
        // overshoot ends 0.2 s into a second, so that it rests there long enough to be seen.
        Assert.Equal(20000, MoveAndWait(24000));                   // upwards: straight there
        Assert.Equal(1700, MoveAndWait(2000));                     // downwards: past it and back up
        Assert.Equal(0, MoveAndWait(200));                         // the overshoot stops at 0
    }

    [Theory]
    [InlineData(55000, 25000, 50000)]                           // upwards: straight there
    [InlineData(2000, 3000, 12000)]                             // downwards: halted on the way past it, not taken back up
    public void HaltStopsAMove(int target, int low, int high)
    {
        SetBacklash(300);
        focuser.Connected = true;
        focuser.Move(target);
        Thread.Sleep(1500);
        focuser.Halt();
        Thread.Sleep(600);
        int position = focuser.Position;
        Assert.False(focuser.IsMoving);
        Thread.Sleep(600);
        Assert.Equal(position, focuser.Position);
        Assert.InRange(position, low, high);
    }

    [Fact]
    public void RefusesAMountWithoutFocuser()
    {
        Mount.Stop(device);
        device = Mount.Start("5.28 23 nofocuser");
        var ex = Assert.Throws<DriverException>(() => focuser.Connected = true);
        Assert.Equal("Focuser not found", ex.Message);
        Assert.False(focuser.Connected);                            // the mount's link is dropped too
        Mount.Stop(device);
        device = Mount.Start();                                     // the focuser plugged in, then connected again
        focuser.Connected = true;
        MoveAndWait(30000);
    }

    [Fact]
    public void ConnectsAfterAFirstDisconnect()
    {
        focuser.Connected = false;
        focuser.Connected = true;
        MoveAndWait(30000);
    }
}
