/*
 * Connects the rotator driver to the device that Box runs on the primary port, checking positions,
 * moves, sync, reverse and the ways connecting can fail. Position is the synced sky angle and
 * MechanicalPosition the device angle, with an offset set by Sync. The rotator shares one serial
 * port with the focuser driver, so disconnecting or failing on either side closes the port for
 * both. User collects the message boxes and reads the setup window's title.
 */
using System;
using System.Threading;
using ASCOM;
using ASCOM.ArcoEsatto;
using ASCOM.Utilities.Exceptions;
using Xunit;

// 008's Rotator as a client creates it, on the primary device (MOT2) through 006's SharedResources.
public class RotatorTests
{
    static float WaitForStop(Rotator rotator)
    {
        // Polls up to 150 times at 100 ms, about fifteen seconds, then reads the position.
        for (int i = 0; i < 150 && rotator.IsMoving; i++) Thread.Sleep(100);
        return rotator.Position;
    }

    [Fact]
    public void ConnectsMovesSyncsAndReverses()
    {
        using (new Box())
        {
            var rotator = new Rotator();
            // Reading Position before connecting throws.
            Assert.Throws<NotConnectedException>(() => rotator.Position);
            rotator.Connected = true;                          // enables the Arco on the way
            Assert.True(rotator.Connected);
            Assert.Equal(270f, rotator.Position);              // the box's -90
            Assert.Equal(270f, rotator.MechanicalPosition);
            Assert.Equal(0.79369044f, rotator.StepSize);       // arco2
            Assert.True(rotator.CanReverse);

            rotator.MoveAbsolute(300);
            // TargetPosition holds the target as soon as the move starts.
            Assert.Equal(300f, rotator.TargetPosition);
            Assert.True(rotator.IsMoving);
            Assert.Equal(300f, WaitForStop(rotator));
            rotator.Move(90);                                  // 300 + 90 wraps to 30
            Assert.Equal(30f, rotator.TargetPosition);
            Assert.Equal(30f, WaitForStop(rotator));

            // Syncing to 100 at mechanical 30 sets an offset of 70. MoveMechanical(60) then ends
            // at a position of 60 + 70 = 130.
            rotator.Sync(100);
            Assert.Equal(100f, rotator.Position);
            Assert.Equal(30f, rotator.MechanicalPosition);
            rotator.MoveMechanical(60);
            Assert.Equal(130f, WaitForStop(rotator));
            Assert.Equal(60f, rotator.MechanicalPosition);
            // From 130 a move of -120 targets 10. Halting after 300 ms leaves the rotator strictly
            // between 10 and 130.
            rotator.Move(-120);
            Thread.Sleep(300);
            rotator.Halt();
            Assert.False(rotator.IsMoving);
            Assert.InRange(rotator.Position, 10.5f, 129.5f);

            // Reverse reads back each value as it is set.
            rotator.Reverse = true;
            Assert.True(rotator.Reverse);
            rotator.Reverse = false;
            Assert.False(rotator.Reverse);

            rotator.Connected = false;                         // no focuser: the port closes too
            Assert.False(rotator.Connected);
            Assert.False(SharedResources.PrimarySerial.IsOpen);
            // Once disconnected, Halt throws too.
            Assert.Throws<NotConnectedException>(() => rotator.Halt());
        }
    }

    [Fact]
    public void StepSizeFollowsTheModel()
    {
        using (new Box(Box.Primary, "MOT2.CAL_MODEL=arco3"))
        {
            var rotator = new Rotator();
            rotator.Connected = true;
            // The arco3 model gives a smaller step than the default arco2.
            Assert.Equal(0.5659938f, rotator.StepSize);
        }
    }

    [Fact]
    public void ARotatorOutOfRangeIsSentHomeOnConnect()
    {
        using (var user = new User())
        using (new Box(Box.Primary, "MOT2.POSITION_DEG=200"))
        {
            var rotator = new Rotator();
            // Connecting still succeeds: the driver shows two messages and sends the rotator to 1
            // degree.
            rotator.Connected = true;
            Assert.True(rotator.Connected);
            Assert.Equal(2, user.Messages.Count);
            Assert.Equal(1f, WaitForStop(rotator));
        }
    }

    [Fact]
    public void AnUncalibratedRotatorClosesTheSharedPort()
    {
        using (var user = new User())
        using (new Box(Box.Primary, "ARCO_LEDBLINKSTATUS=calrestart_2"))
        {
            // The focuser connects first and opens the port. The rotator's calibration fault then
            // throws and closes the port, so the focuser is disconnected as well.
            var focuser = new Focuser();
            focuser.Connected = true;
            var rotator = new Rotator();
            Assert.Throws<HelperException>(() => rotator.Connected = true);
            Assert.False(rotator.Connected);
            Assert.False(focuser.Connected);                   // the focuser loses the port with it
            Assert.False(SharedResources.PrimarySerial.IsOpen);
            Assert.Equal(new[] { "Rotator need calibration! Please use PLAY or Virtual HandPad" }, user.Messages);
        }
    }

    [Fact]
    public void TheFocuserAndTheRotatorShareThePort()
    {
        using (new Box())
        {
            var rotator = new Rotator();
            // Here the rotator opens the port and the focuser joins it. Both read their own
            // positions over the one connection.
            rotator.Connected = true;
            var focuser = new Focuser();
            focuser.Connected = true;                          // the open port is used as it is
            Assert.Equal(12000, focuser.Position);
            Assert.Equal(270f, rotator.Position);
            focuser.Connected = false;                         // closes the port for both
            Assert.False(rotator.Connected);
            Assert.Throws<NotConnectedException>(() => rotator.Position);
        }
    }

    [Fact]
    public void SetupDialogOpensTheSetupWindowForThePrimaryDevice()
    {
        string title = null;
        using (var user = new User())
        {
            // Only the title is kept. The test passes only if the window opened and the title
            // matches.
            user.On<MultiTab>(f => title = f.Text);
            new Rotator().SetupDialog();
        }
        Assert.Equal("JALLETIX ASCOM Rotator 3.7", title);
    }
}
