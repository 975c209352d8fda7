using System;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.Dorvitra;
using Xunit;

// The rotator as a client creates it, on a stand-in motor of 0.01 degree steps with 32767 at 0 degrees.
public class RotatorTests : IDisposable
{
    const string Id = "ASCOM.ZenvoNix.Rotator";
    readonly Motor motor = new Motor();
    Rotator rotator;

    public RotatorTests()
    {
        motor.Start("name=DRO-R max=65535 step=0.01 pos=32767");
    }

    void Connect()
    {
        Motor.Select("Rotator", Id, motor.Port);
        rotator = new Rotator { Connected = true };
    }

    float WaitForStop()
    {
        // This polls for about 10 s at most while the rotator moves.
        Motor.Wait(() => rotator.IsMoving);
        return rotator.Position;
    }

    public void Dispose()
    {
        rotator?.Dispose();
        motor.Dispose();
    }

    [Fact]
    public void SetupDialogShowsTheSelectedMotorAndStoresTheTrace()
    {
        Motor.Select("Rotator", Id, motor.Port);
        rotator = new Rotator();
        string shown = null;
        Motor.OnDialog(f =>
        {
            shown = Motor.Find<ComboBox>(f, "comboBoxKey").Text;
            Motor.Find<CheckBox>(f, "chkTrace").Checked = true;
            Motor.Find<Button>(f, "cmdOK").PerformClick();
        });
        rotator.SetupDialog();
        // The dialog opened showing the port already stored under SelectedKey.
        Assert.Equal(motor.Port, shown);
        Assert.Equal("True", Motor.Read("Rotator", Id, "Trace Level"));
        Assert.Equal(motor.Port, Motor.Read("Rotator", Id, "SelectedKey"));
    }

    [Fact]
    public void SetupDialogAfterAFailedConnectSelectsTheMotorThatConnects()
    {
        Motor.Select("Rotator", Id, motor.Port + "-none");
        rotator = new Rotator();
        Assert.ThrowsAny<System.IO.IOException>(() => rotator.Connected = true);   // no motor at that port
        Motor.OnDialog(f =>
        {
            Motor.Find<ComboBox>(f, "comboBoxKey").Text = motor.Port;
            Motor.Find<Button>(f, "cmdOK").PerformClick();
        });
        rotator.SetupDialog();
        rotator.Connected = true;
        // The raw start of 32767 reads as 0 degrees.
        Assert.Equal(0f, rotator.Position);
    }

    [Fact]
    public void MovesAbsoluteAndRelative()
    {
        Connect();
        Assert.Equal(0f, rotator.Position);
        Assert.Equal(0.01f, rotator.StepSize);
        rotator.MoveAbsolute(90);
        Assert.True(rotator.IsMoving);
        Assert.Equal(90f, WaitForStop(), 2);
        Assert.Equal(90f, rotator.TargetPosition);
        rotator.Move(-120);
        // 90 - 120 = -30 wraps to a target of 330.
        Assert.Equal(330f, rotator.TargetPosition);
        Assert.Equal(330f, WaitForStop(), 2);
        // 330 + 60 = 390 wraps to 30.
        rotator.Move(60);                           // past 360 to 30
        Assert.Equal(30f, WaitForStop(), 2);
    }

    [Fact]
    public void TakesTheShorterWayBetween160And200()
    {
        Connect();
        // 330 degrees is raw 32767 - 3000.
        rotator.MoveAbsolute(330);                  // at -30 degrees
        WaitForStop();
        rotator.MoveAbsolute(190);                  // down to -170, not up through 0
        Thread.Sleep(300);
        rotator.Halt();
        // A stop strictly between 190 and 330 shows the rotator went down through decreasing
        // angles. Passing through 0 would have left it above 330 or below 190.
        Assert.InRange(rotator.Position, 190.01f, 329.99f);
        rotator.MoveAbsolute(190);
        Assert.Equal(190f, WaitForStop(), 2);
        // -195 degrees is raw 32767 - 19500 = 13267. The raw range spans about ±327.67 degrees, so
        // it fits.
        rotator.MoveAbsolute(165);                  // on down to -195
        Thread.Sleep(300);
        Assert.InRange(rotator.Position, 165.01f, 189.99f);
        Assert.Equal(165f, WaitForStop(), 2);
    }

    [Fact]
    public void ReverseMirrorsTheAngleAndIsKeptByTheMotor()
    {
        Connect();
        rotator.MoveAbsolute(90);
        WaitForStop();
        rotator.Reverse = true;
        // Reversing mirrors the reading: 360 - 90 = 270.
        Assert.Equal(270f, rotator.Position, 2);
        rotator.MoveAbsolute(45);
        // After reversing, targets are given and read in the mirrored frame.
        Assert.Equal(45f, WaitForStop(), 2);
        rotator.Connected = false;
        rotator.Connected = true;
        // Reverse is still set after reconnecting.
        Assert.True(rotator.Reverse);
        rotator.Reverse = false;
        // Undoing Reverse mirrors 45 back to 315.
        Assert.Equal(315f, rotator.Position, 2);
    }

    [Fact]
    public void RefusesWithoutMotorOrOutOfRange()
    {
        rotator = new Rotator();
        // Connecting with no port selected throws DriverException.
        Assert.Throws<DriverException>(() => rotator.Connected = true);   // no motor selected
        Assert.Throws<NotConnectedException>(() => rotator.MoveAbsolute(10));
        // Sync is refused as not implemented, even before any connection.
        Assert.Throws<ActionNotImplementedException>(() => rotator.Action("Sync", "10"));
        Connect();
        Assert.Throws<InvalidValueException>(() => rotator.MoveAbsolute(360.5f));
        // Targets must lie in 0..360, so 360.5 and -1 are refused without starting any motion.
        Assert.Throws<InvalidValueException>(() => rotator.MoveAbsolute(-1));
        Assert.False(rotator.IsMoving);
    }
}
