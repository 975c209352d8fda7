/*
 * Runs the Beaver Dome driver against the Controller harness, which starts the test board on a
 * pseudo-terminal or on UDP and writes the Profile values the driver reads. Every test creates a
 * Controller before any Dome, and Dispose kills it; xUnit builds a new instance of the class for
 * each test. Slews return at once, so Settle polls Slewing before reading Azimuth. The link stays
 * up while another Dome still uses it. Without a link, the motion members throw
 * NotConnectedException.
 */
using System;
using System.Globalization;
using System.Threading;
using ASCOM;
using ASCOM.Beaver;
using ASCOM.DeviceInterface;
using Xunit;

// The dome as a client creates it (settings from the Profile), talking to the stand-in controller.
public class DomeTests : IDisposable
{
    /// <summary>
    /// Link path for the serial tests; StaysDisconnectedWithoutAController points the Profile at a
    /// different path after creating its Controller.
    /// </summary>
    const string Port = "/tmp/ttyBeaverTest";
    const int UdpPort = 10011;
    /// <summary>
    /// Every test assigns it, either through Connect or directly, which Dispose relies on.
    /// </summary>
    Controller controller;

    public void Dispose() => controller.Dispose();

    /// <summary>
    /// A udpPort of 0 runs the board on the pseudo-terminal, and any other value runs it on UDP at
    /// that port. The Profile is written before the Dome is created and connected.
    /// </summary>
    Dome Connect(int udpPort = 0, string board = "beaver3mp")
    {
        controller = new Controller(Port, udpPort, board);
        var dome = new Dome();
        dome.Connected = true;
        return dome;
    }

    /// <summary>
    /// Polls up to 100 times 100 ms, about 10 s, and returns Azimuth whether or not the slew has
    /// ended, so a timeout shows up as a wrong angle.
    /// </summary>
    static double Settle(Dome dome)
    {
        for (int i = 0; i < 100 && dome.Slewing; i++) Thread.Sleep(100);
        return dome.Azimuth;
    }

    [Fact]
    public void ConnectsReadsTheBoardAndDisconnects()
    {
        var dome = Connect();
        Assert.True(dome.Connected);
        Assert.Equal("113", dome.CommandString("fwVersion", false));
        Assert.True(dome.CommandBool("isBeaver3mp", false));
        Assert.True(dome.CommandBool("isRotatorRole", false));
        Assert.False(dome.CommandBool("isBeaver2.2m", false));
        Assert.True(dome.ShutterEnabled);
        Assert.True(dome.CommandBool("ShutterBattery", false));
        dome.Connected = false;
        Assert.False(dome.Connected);
        Assert.False(dome.CommandBool("isConnected", false));
        Assert.Equal("", dome.CommandString("dome getaz", false));      // no link: no answer
        // After a disconnect, the motion members throw rather than answer.
        Assert.Throws<NotConnectedException>(() => dome.Slewing);
        Assert.Throws<NotConnectedException>(() => dome.SlewToAzimuth(100));
        Assert.Throws<NotConnectedException>(() => dome.AbortSlew());
    }

    [Fact]
    public void KeepsTheLinkWhileAnotherClientIsThere()
    {
        // other is never connected explicitly, yet it reports Connected because the link is
        // already up.
        var dome = Connect();
        var other = new Dome();
        Assert.True(other.Connected);
        // Disconnecting other leaves dome connected, and other still reads Azimuth over the link.
        other.Connected = false;
        Assert.True(dome.Connected);
        Assert.Equal(90, other.Azimuth);
        // Keeps other alive until here, because Controller's constructor forces a collection and
        // waits for finalisers.
        GC.KeepAlive(other);
    }

    [Fact]
    public void SlewsSyncsAndAborts()
    {
        var dome = Connect();
        // The board starts at 90 degrees.
        Assert.Equal(90, dome.Azimuth);
        dome.SlewToAzimuth(100.5);
        Assert.True(dome.Slewing);
        Assert.Equal(100.5, Settle(dome));
        dome.SlewToAzimuth(150);
        // Half a second into the 50 degree slew, so the abort stops it part way; the range
        // excludes both ends.
        Thread.Sleep(500);
        dome.AbortSlew();
        Assert.False(dome.Slewing);
        Assert.InRange(dome.Azimuth, 101, 149);
        dome.SyncToAzimuth(10);
        Assert.Equal(10, dome.Azimuth);
        // Azimuth must be at least 0 and below 360, so 360.5 and -1 are refused, and the position
        // stays at 10.
        Assert.Throws<InvalidValueException>(() => dome.SlewToAzimuth(360.5));
        Assert.Throws<InvalidValueException>(() => dome.SyncToAzimuth(-1));
        Assert.Equal(10, dome.Azimuth);
    }

    [Fact]
    public void SendsTheAzimuthWithAPointInAnyCulture()
    {
        var dome = Connect();
        CultureInfo culture = Thread.CurrentThread.CurrentCulture;
        // German culture writes 20.5 as 20,5; the slew reaches 22.5 only if the value is formatted
        // with a point.
        Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
        try
        {
            dome.SyncToAzimuth(20.5);
            dome.SlewToAzimuth(22.5);
            Assert.Equal(22.5, Settle(dome));
        }
        finally { Thread.CurrentThread.CurrentCulture = culture; }
    }

    [Fact]
    public void FindsHomeParksAndTellsWhere()
    {
        var dome = Connect();
        // Synced away from 0 so that AtHome starts false.
        dome.SyncToAzimuth(10);
        Assert.False(dome.AtHome);
        dome.FindHome();
        Assert.Equal(0, Settle(dome));
        Assert.True(dome.AtHome);
        Assert.Contains("!domerot calibrate#", controller.Log);          // a 3MP board calibrates
        dome.SyncToAzimuth(30);
        // Stores the current 30 degrees as the park position.
        dome.SetPark();
        dome.SlewToAzimuth(25);
        Settle(dome);
        Assert.False(dome.AtPark);
        // Park goes back to 30, where AtPark is true and AtHome, which needs 0, is false.
        dome.Park();
        Assert.Equal(30, Settle(dome));
        Assert.True(dome.AtPark);
        Assert.False(dome.AtHome);
    }

    [Fact]
    public void HomesA22MOverUdp()
    {
        // The 2.2M board is reached over UDP and homes with dome gohome, not the 3MP's calibrate.
        var dome = Connect(UdpPort, "beaver2.2m");
        Assert.True(dome.CommandBool("isBeaver2.2m", false));
        Assert.True(dome.CommandBool("isRotatorRole", false));
        Assert.Equal("113", dome.CommandString("fwVersion", false));
        dome.SyncToAzimuth(5);
        dome.FindHome();
        Assert.Equal(0, Settle(dome));
        Assert.Contains("!dome gohome#", controller.Log);
    }

    [Fact]
    public void OpensAndClosesTheShutter()
    {
        var dome = Connect();
        Assert.Equal(ShutterState.shutterClosed, dome.ShutterStatus);
        dome.OpenShutter();
        Assert.Equal(ShutterState.shutterOpening, dome.ShutterStatus);
        // After 3.2 s the board reports the shutter open.
        Thread.Sleep(3200);
        Assert.Equal(ShutterState.shutterOpen, dome.ShutterStatus);
        dome.CloseShutter();
        Assert.Equal(ShutterState.shutterClosing, dome.ShutterStatus);
    }

    [Fact]
    public void AnswersCommandsFromStateOrFromTheDevice()
    {
        var dome = Connect();
        // The firmware-in-progress flag is kept by the driver: set returns true, get then reads it
        // back, and it is cleared afterwards.
        Assert.False(dome.CommandBool("getFwInProgress", false));
        Assert.True(dome.CommandBool("setFwInProgress", true));
        Assert.True(dome.CommandBool("getFwInProgress", false));
        dome.CommandBool("setFwInProgress", false);
        // A board query the driver does not know throws rather than answering false.
        Assert.Throws<MethodNotImplementedException>(() => dome.CommandBool("isStarling", false));
        dome.SlewToAzimuth(120);
        Assert.Equal("1", dome.CommandString("completeStatus", false));    // turning clockwise
        // With raw set to true, the string is sent as given, including the ! and # framing that
        // appears in the Controller log.
        Assert.Equal("0", dome.CommandString("!dome atpark#", true));
        // An unknown device command comes back as the board's ERR reply, not as an exception.
        Assert.Equal("ERR", dome.CommandString("dome fly", false));
        Assert.Throws<ActionNotImplementedException>(() => dome.Action("fly", ""));
        Assert.Throws<MethodNotImplementedException>(() => dome.CommandBlind("dome abort", false));
    }

    [Fact]
    public void StaysDisconnectedWithoutAController()
    {
        // The Controller exists only so Dispose has something to tear down; Settings then points
        // the Profile at a path with no device.
        controller = new Controller(Port);
        Controller.Settings(1, "/tmp/ttyBeaverNone", "");
        var dome = new Dome();
        dome.Connected = true;
        Assert.False(dome.Connected);
        Assert.False(dome.ShutterEnabled);
        // Azimuth reads 0 with no link, while Slewing throws.
        Assert.Equal(0, dome.Azimuth);
        Assert.Throws<NotConnectedException>(() => dome.Slewing);                  // no reply: not "stopped"
        Assert.Throws<NotConnectedException>(() => dome.SlewToAzimuth(100));
        Assert.Throws<NotConnectedException>(() => dome.AbortSlew());
        Assert.Throws<NotConnectedException>(() => dome.CloseShutter());
        // Park throws InvalidValueException here, not NotConnectedException.
        Assert.Throws<InvalidValueException>(() => dome.Park());
    }
}
