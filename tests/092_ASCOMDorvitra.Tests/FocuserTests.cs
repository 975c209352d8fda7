using System;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.Dorvitra;
using Xunit;

// The focuser as a client creates it, on the stand-in motor selected in its Profile.
public class FocuserTests : IDisposable
{
    /// <summary>
    /// This is the Profile entry that the tests write the port to and read settings back from.
    /// </summary>
    const string Id = "ASCOM.BeltaRa.Focuser";
    readonly Motor motor = new Motor();
    Focuser focuser;

    Focuser Connect(string settings = "")
    {
        motor.Start(settings);
        Motor.Select("Focuser", Id, motor.Port);
        focuser = new Focuser { Connected = true };
        return focuser;
    }

    public void Dispose()
    {
        focuser?.Dispose();
        motor.Dispose();
    }

    [Fact]
    public void SetupDialogSelectsTheMotorThatConnects()
    {
        motor.Start("");
        // The -none suffix names a path with no pseudo-terminal behind it.
        Motor.Select("Focuser", Id, motor.Port + "-none");
        focuser = new Focuser();
        Assert.ThrowsAny<System.IO.IOException>(() => focuser.Connected = true);   // no motor at that port
        // The dialog is armed before SetupDialog, because the modal dialog blocks this thread
        // until it closes.
        Motor.OnDialog(f =>
        {
            Motor.Find<ComboBox>(f, "comboBoxKey").Text = motor.Port;
            Motor.Find<CheckBox>(f, "chkTrace").Checked = true;
            Motor.Find<Button>(f, "cmdOK").PerformClick();
        });
        focuser.SetupDialog();
        Assert.Equal(motor.Port, Motor.Read("Focuser", Id, "SelectedKey"));
        // The trace setting is stored as the text True.
        Assert.Equal("True", Motor.Read("Focuser", Id, "Trace Level"));
        focuser.Connected = true;
        Assert.Equal("DorviTra Focuser DRO-F", focuser.Name);
    }

    [Fact]
    public void MovesHaltsAndSyncs()
    {
        Connect();
        Assert.Equal(25000, focuser.Position);
        Assert.Equal(50000, focuser.MaxStep);
        Assert.Equal(2.5, focuser.StepSize);
        Assert.Equal(10.5, focuser.Temperature);
        focuser.Move(30000);
        Assert.True(focuser.IsMoving);
        // This polls for about 10 s at most while the focuser moves.
        Motor.Wait(() => focuser.IsMoving);
        Assert.Equal(30000, focuser.Position);
        focuser.Move(0);
        Thread.Sleep(300);
        focuser.Halt();
        Assert.False(focuser.IsMoving);
        // Halted 300 ms into the move toward 0, the focuser stops strictly between its two ends.
        Assert.InRange(focuser.Position, 1, 29999);

        // SYNC sets the count without moving. The name is matched in upper and mixed case, as Sync
        // below shows.
        Assert.Equal("", focuser.Action("SYNC", "12345"));
        Assert.Equal(12345, focuser.Position);
        focuser.Connected = false;
        Assert.False(focuser.Connected);
        focuser.Connected = true;                   // the same instance connects again
        Assert.Equal(12345, focuser.Position);
    }

    [Fact]
    public void FullCompensationOffsetsMovesAndPosition()
    {
        // The offset is 40 x -3.5 = -140, so raw 20000 reads as 19860.
        Connect("full=1 temp=-3.5 coef=40 pos=20000");   // offset -140 steps
        Assert.Equal(19860, focuser.Position);
        focuser.Move(5000);
        Motor.Wait(() => focuser.IsMoving);
        Assert.Equal(5000, focuser.Position);
        focuser.Action("Sync", "5000");             // raw, no offset
        // The raw sync value of 5000 reads back minus 140, as 4860.
        Assert.Equal(4860, focuser.Position);
    }

    [Fact]
    public void RefusesBadValuesAndMovesUnderCompensation()
    {
        focuser = new Focuser();
        Assert.Throws<NotConnectedException>(() => focuser.Position);
        // Connecting with no port selected throws NotConnectedException, where the rotator throws
        // DriverException.
        Assert.Throws<NotConnectedException>(() => focuser.Connected = true);     // no motor selected
        Connect();
        Assert.Throws<InvalidValueException>(() => focuser.Move(50001));
        // Moves must fall in 0..MaxStep: 50000 is the top, and 50001 and -1 are outside.
        Assert.Throws<InvalidValueException>(() => focuser.Move(-1));
        // Sync values must be whole numbers within 0..50000.
        Assert.Throws<InvalidValueException>(() => focuser.Action("Sync", "1.5"));
        Assert.Throws<InvalidValueException>(() => focuser.Action("Sync", "50001"));
        Assert.Throws<ActionNotImplementedException>(() => focuser.Action("Park", ""));
        focuser.TempComp = true;
        Assert.True(focuser.TempComp);
        // While compensation is on, Move is refused and the position stays at 25000.
        Assert.Throws<ASCOM.InvalidOperationException>(() => focuser.Move(100));
        Assert.False(focuser.IsMoving);
        Assert.Equal(25000, focuser.Position);
    }
}
