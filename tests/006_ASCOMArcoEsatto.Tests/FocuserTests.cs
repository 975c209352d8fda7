/*
 * Connects the focuser driver to the device that Box runs on the primary port and checks its
 * readings, moves, halts and reconnects. The state arguments given to Box change what the device
 * reports. The tests then check how the driver refuses an uncalibrated device, old firmware or a
 * missing probe. User, where present, collects the message boxes the driver shows and works its
 * setup window. Disposing the Box closes a port the test left open and clears the shared connected
 * flags.
 */
using System;
using System.Threading;
using ASCOM;
using ASCOM.ArcoEsatto;
using ASCOM.Utilities.Exceptions;
using Xunit;

// 007's Focuser as a client creates it, on the primary device through 006's SharedResources.
public class FocuserTests
{
    static int WaitForStop(Focuser focuser)
    {
        // Polls up to 100 times at 100 ms, about ten seconds, then reads the position whether or
        // not motion ended.
        for (int i = 0; i < 100 && focuser.IsMoving; i++) Thread.Sleep(100);
        return focuser.Position;
    }

    [Fact]
    public void ConnectsMovesHaltsAndReconnects()
    {
        using (new Box())
        {
            var focuser = new Focuser();
            focuser.Connected = true;
            Assert.True(focuser.Connected);
            Assert.Equal(12000, focuser.Position);
            Assert.Equal(60000, focuser.MaxStep);
            Assert.Equal(0.03417, focuser.StepSize, 5);
            Assert.Equal(18.5, focuser.Temperature);

            focuser.Move(20000);
            // IsMoving is already true when Move returns.
            Assert.True(focuser.IsMoving);
            Assert.Equal(20000, WaitForStop(focuser));
            // Moving back toward 5000 and halting after 300 ms leaves the focuser strictly between
            // the two positions. IsMoving is false as soon as Halt returns.
            focuser.Move(5000);
            Thread.Sleep(300);
            focuser.Halt();
            Assert.False(focuser.IsMoving);
            int halted = focuser.Position;
            Assert.InRange(halted, 5001, 19999);

            // Disconnecting closes the shared port, and Position then throws.
            focuser.Connected = false;
            Assert.False(focuser.Connected);
            Assert.False(SharedResources.PrimarySerial.IsOpen);
            Assert.Throws<NotConnectedException>(() => focuser.Position);
            // Link reconnects, and the device still reports the halted position.
            focuser.Link = true;
            Assert.Equal(halted, focuser.Position);
        }
    }

    [Fact]
    public void AnUncalibratedFocuserWarnsAndStaysDisconnected()
    {
        using (var user = new User())
        using (new Box(Box.Primary, "LEDBLINKSTATUS=calrestart_1"))
        {
            var focuser = new Focuser();
            // Unlike the firmware check below, a calibration fault does not throw. The driver
            // shows one message and stays disconnected with the port closed.
            focuser.Connected = true;
            Assert.False(focuser.Connected);
            Assert.False(SharedResources.PrimarySerial.IsOpen);
            Assert.Equal(new[] { "Focuser need calibration! Please use PLAY or Virtual HandPad" }, user.Messages);
        }
    }

    [Fact]
    public void AnOutdatedFirmwareIsRefused()
    {
        using (var user = new User())
        using (new Box(Box.Primary, "SWVERS.SWAPP=3.5.20"))
        {
            var focuser = new Focuser();
            // Old firmware throws HelperException after the driver has shown its own message.
            var e = Assert.Throws<HelperException>(() => focuser.Connected = true);
            Assert.Contains("Firmware is outdated", e.Message);
            Assert.False(focuser.Connected);
            Assert.False(SharedResources.PrimarySerial.IsOpen);
            Assert.StartsWith("Firmware is not updated!", user.Messages[0]);
        }
    }

    [Fact]
    public void AMissingProbeAndTheAbsentFeaturesAreNotImplemented()
    {
        using (new Box(Box.Primary, "EXT_T=NC"))
        {
            var focuser = new Focuser();
            focuser.Connected = true;
            // A probe reported as "NC" makes Temperature not implemented. TempComp reads false and
            // cannot be set.
            Assert.Throws<PropertyNotImplementedException>(() => focuser.Temperature);
            Assert.False(focuser.TempComp);
            Assert.Throws<PropertyNotImplementedException>(() => focuser.TempComp = false);
            Assert.Empty(focuser.SupportedActions);
            Assert.Throws<ActionNotImplementedException>(() => focuser.Action("x", ""));
            Assert.Throws<MethodNotImplementedException>(() => focuser.CommandString("x", true));
        }
        // A reading of -127.5 is treated the same way as no probe.
        using (new Box(Box.Primary, "EXT_T=-127.5"))
        {
            var focuser = new Focuser();
            focuser.Connected = true;
            Assert.Throws<PropertyNotImplementedException>(() => focuser.Temperature);
        }
    }

    [Fact]
    public void SetupDialogOpensTheSetupWindowForThePrimaryDevice()
    {
        string title = null;
        // Nullable so that Assert.False fails if the setup window never opened.
        bool? secondary = null;
        using (var user = new User())
        {
            user.On<MultiTab>(f => { title = f.Text; secondary = f.IsSecondaryFocuser; });
            // No Box is open, and only the window's title and its secondary flag are checked.
            new Focuser().SetupDialog();
        }
        Assert.Equal("JALLETIX ASCOM Focuser v3.7", title);
        Assert.False(secondary);
    }
}
