/*
 * Calls SharedResources directly, passing true for the secondary device and false for the primary,
 * and also checks its static helpers for firmware comparison, JSON reply lookup and serial
 * commands. A device's focuser and rotator share its serial port, so the order of calls matters.
 * Disconnecting the focuser also drops the rotator and closes the port. A rotator connected alone
 * closes the port on its own disconnect. A failed connect throws HelperException and shows one
 * message box, which User answers.
 */
using System.Diagnostics;
using System.IO;
using System.Threading;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.ArcoEsatto;
using ASCOM.Utilities.Exceptions;
using Xunit;

// 006's SharedResources: its dual-device API (no driver of the project calls it for the secondary device: it is
// driven here as such a driver would), and the rules that every call rests on.
public class SharedResourcesTests
{
    /// <summary>
    /// The strings given to Box set the model name and calibration model that the device reports;
    /// the step size, range and temperature checks below depend on them.
    /// </summary>
    [Fact]
    public void TheSecondaryDeviceWorksOnItsOwnPort()
    {
        using (new Box(Box.Secondary, "MODNAME=ESATTO35LP", "MOT2.CAL_MODEL=arco3"))
        {
            // Connects the secondary focuser only; the primary one reports disconnected.
            SharedResources.ConnectFocuser(true, true);
            Assert.True(SharedResources.isSecondaryFocuserConnected);
            Assert.True(SharedResources.Focuser_GetConnected(true));
            Assert.False(SharedResources.Focuser_GetConnected(false));
            // Compared to six decimal places because the step size is a computed double.
            Assert.Equal(0.010547, SharedResources.FocuserStepSize(true), 6);
            Assert.Equal(60000, SharedResources.FocuserMaxStep(true));
            Assert.Equal(18.5, SharedResources.FocuserGetExtTemperature(true));
            Assert.True(SharedResources.IsTempCompAvaiable(true));          // CAL_K1 is not 0
            SharedResources.Set_TempCompEnabled(true, true);
            Assert.True(SharedResources.Get_TempCompEnabled(true));
            // FocuserMove returns before the move ends, so IsFocuserMoving is true at once. The
            // loop then polls up to 50 times 100 ms, about 5 s, before reading the position.
            SharedResources.FocuserMove(13000, true);
            Assert.True(SharedResources.IsFocuserMoving(true));
            for (int i = 0; i < 50 && SharedResources.IsFocuserMoving(true); i++) Thread.Sleep(100);
            Assert.Equal(13000, SharedResources.FocuserGetPosition(true));

            // Passed by ref to the rotator calls that take an angle.
            var astroUtils = new AstroUtils();
            SharedResources.ConnectRotator(true, true);
            Assert.True(SharedResources.Rotator_GetConnected(true));
            Assert.Equal(0.5659938f, SharedResources.Rotator_StepSize(true));
            SharedResources.Rotator_moveAbs(200, ref astroUtils, true);
            // Polled up to 80 times 100 ms, about 8 s, because the rotator move also returns
            // early.
            for (int i = 0; i < 80 && SharedResources.Rotator_GetIsMoving(true); i++) Thread.Sleep(100);
            Assert.Equal(200f, SharedResources.Rotator_getPosition(true));
            // Sync sets the reported angle without moving, so the position reads 10 at once.
            SharedResources.Rotator_sync(10, ref astroUtils, true);
            Assert.Equal(10f, SharedResources.Rotator_getPosition(true));

            SharedResources.ConnectFocuser(false, true);                     // the port goes for both
            Assert.False(SharedResources.Rotator_GetConnected(true));
            Assert.False(SharedResources.SecondarySerial.IsOpen);

            SharedResources.ConnectRotator(true, true);                      // the rotator alone
            SharedResources.ConnectRotator(false, true);
            Assert.False(SharedResources.SecondarySerial.IsOpen);
        }
    }

    /// <summary>
    /// With an empty secondary port setting, the connect throws, stays disconnected and shows
    /// exactly one message box, which User answers with OK.
    /// </summary>
    [Fact]
    public void ConnectingWithoutAPortFails()
    {
        using (var user = new User())
        {
            ASCOM.ArcoEsatto.Properties.Settings.Default.COMportSecondary = "";
            Assert.Throws<HelperException>(() => SharedResources.ConnectFocuser(true, true));
            Assert.False(SharedResources.isSecondaryFocuserConnected);
            Assert.Single(user.Messages);
        }
    }

    [Fact]
    public void ADeviceThatDoesNotAnswerIsLeftClosed()
    {
        // Removes any link left from an earlier run, so the wait below sees only the new one.
        File.Delete(Box.Secondary);
        // socat creates a pseudo-terminal at Box.Secondary whose far end discards everything
        // written to it, so no reply ever comes back.
        var silent = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Box.Secondary + " SYSTEM:\"cat >/dev/null\"") { UseShellExecute = false });
        // Waits up to 100 times 50 ms for socat to create the link.
        for (int i = 0; i < 100 && !File.Exists(Box.Secondary); i++) Thread.Sleep(50);
        try
        {
            using (new User())
            {
                ASCOM.ArcoEsatto.Properties.Settings.Default.COMportSecondary = Box.Secondary;
                Assert.Throws<HelperException>(() => SharedResources.ConnectFocuser(true, true));   // the model query times out
                Assert.False(SharedResources.SecondarySerial.IsOpen);
            }
        }
        finally
        {
            // The port is released even if an assert failed, before socat is killed and its link
            // removed.
            SharedResources.De_initSerial(true);
            silent.Kill();
            silent.WaitForExit();
            File.Delete(Box.Secondary);
        }
    }

    /// <summary>
    /// IsSwOld compares the three dot-separated parts as numbers, and a missing part counts as 0.
    /// </summary>
    [Fact]
    public void TheFirmwareGateComparesThreeNumbers()
    {
        // 3.5.21 is not old and 3.5.20 is, so the MIN_VER threshold lies between them.
        Assert.False(SharedResources.IsSwOld("3.5.21", SharedResources.MIN_VER));
        Assert.True(SharedResources.IsSwOld("3.5.20", SharedResources.MIN_VER));
        Assert.True(SharedResources.IsSwOld("3.5", SharedResources.MIN_VER));       // 3.5.0
        Assert.False(SharedResources.IsSwOld("1.9.50", SharedResources.MIN_VER));   // a prototype is never old
        Assert.False(SharedResources.IsSwOld("1.2.3", SharedResources.MIN_VER_SS3));
    }

    /// <summary>
    /// ParseJData skips the text before the JSON, reads the dotted path with its leading req taken
    /// as res, upper-cases the value it finds (stop gives STOP), and returns "err" for a missing
    /// key.
    /// </summary>
    [Fact]
    public void ARequestPathFindsItsReply()
    {
        Assert.Equal("STOP", SharedResources.ParseJData("#GS!{\"res\":{\"get\":{\"MOT1\":{\"STATUS\":{\"MST\":\"stop\"}}}}}", "req.get.MOT1.STATUS.MST"));
        Assert.Equal("err", SharedResources.ParseJData("{\"res\":{\"get\":{\"EXT_T\":20}}}", "req.get.MOT1.BKLASH"));
        Assert.Equal("", SharedResources.CmdSerial("", false));                     // nothing to send
        Assert.Equal("err", SharedResources.CmdSerial("get*MODNAME", true, true));   // a closed port
    }
}
