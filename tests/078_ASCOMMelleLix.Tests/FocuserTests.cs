/*
 * Runs the focuser driver end to end against a device process that socat exposes as a
 * pseudo-terminal at a fixed path. Each test gets a fresh profile folder through ASCOM_PROFILE,
 * with the port already written under the driver's id, so connecting needs no dialog. The
 * constructor starts the device and waits for its link before the Focuser is created. Dispose
 * disconnects before killing the process. What the device heard is gathered from its standard
 * error into a shared buffer that is read and written under a lock.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using ASCOM;
using ASCOM.MelleLix;
using ASCOM.Utilities;
using Xunit;

// The driver as a client creates it, over a pseudo-terminal to the stand-in focuser (bin/Devices.exe mellelix -2.15),
// with its settings in a Profile folder of the test's own; what the focuser was sent is read from its log.
public class FocuserTests : IDisposable
{
    const string Port = "/tmp/ttyMelleLixTest", Id = "ASCOM.MelleLix.Focuser";
    /// <summary>
    /// A unique folder for each test instance keeps the profiles of separate tests apart; Dispose
    /// deletes it recursively.
    /// </summary>
    readonly string profile = Path.Combine(Path.GetTempPath(), "078_" + Guid.NewGuid().ToString("N"));
    readonly StringBuilder heard = new StringBuilder();
    readonly Process device;
    readonly Focuser focuser;

    public FocuserTests()
    {
        // Set before any Profile or Focuser is made, so both read and write settings under this
        // test's folder.
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        using (var p = new Profile { DeviceType = "Focuser" }) p.WriteValue(Id, "COM Port", Port);
        // Removes a link left from an earlier run, so the wait below ends only once this run's
        // socat has created it.
        File.Delete(Port);
        // raw and echo=0 keep the pseudo-terminal from altering or echoing the driver's bytes;
        // standard error is redirected so the device's log can be captured.
        device = new Process { StartInfo = new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Port + " EXEC:\"mono " +
            Path.Combine(Alone.Root, "bin/Devices.exe") + " mellelix -2.15\"") { UseShellExecute = false, RedirectStandardError = true } };
        // Output lines arrive on another thread, so appends and the read in Heard both take the
        // lock.
        device.ErrorDataReceived += (s, e) => { lock (heard) heard.AppendLine(e.Data); };
        device.Start();
        device.BeginErrorReadLine();
        // Polls up to 100 times at 50 ms, five seconds in all; if the link never appears, the test
        // goes on and fails when it connects.
        for (int i = 0; i < 100 && !File.Exists(Port); i++) Thread.Sleep(50);
        focuser = new Focuser();
    }

    public void Dispose()
    {
        focuser.Connected = false;
        device.Kill();
        device.WaitForExit();
        Directory.Delete(profile, true);
    }

    /// <summary>
    /// Sends a named signal through the kill command: STOP freezes the device process and CONT
    /// resumes it.
    /// </summary>
    void Signal(string name) => Process.Start("kill", "-" + name + " " + device.Id).WaitForExit();

    /// <summary>
    /// The 300 ms pause lets the device's last lines reach the buffer before it is copied.
    /// </summary>
    string Heard() { Thread.Sleep(300); lock (heard) return heard.ToString(); }

    // Position is read from the focuser at most once a second.
    int WaitForStop()
    {
        // Waits up to 50 times 100 ms for the move to end, then a further full second so the
        // driver's next reading reflects the stop.
        for (int i = 0; i < 50 && focuser.IsMoving; i++) Thread.Sleep(100);
        Thread.Sleep(1000);
        return focuser.Position;
    }

    [Fact]
    public void ConnectsMovesAndHalts()
    {
        new Focuser().Dispose();                        // another client's driver comes and goes
        focuser.Connected = true;
        Assert.True(focuser.Connected);
        Assert.Equal(32000, focuser.Position);
        Assert.Equal(-2.15, focuser.Temperature);       // hundredths of a degree, read on connect
        Assert.Equal("001.03", Focuser.firmwareVer);
        focuser.Move(34000);
        Assert.True(focuser.IsMoving);
        Assert.Equal(34000, WaitForStop());
        focuser.Move(20000);
        focuser.Halt();
        Assert.False(focuser.IsMoving);
        // A halted move ends strictly between its start, 34000, and its target, 20000, which shows
        // that it was cut short.
        Assert.InRange(WaitForStop(), 20001, 33999);
        focuser.Connected = false;
        Assert.False(focuser.Connected);
        // Lets any reading already under way finish before checking that a disconnected driver
        // refuses Position.
        Thread.Sleep(1000);
        Assert.Throws<NotConnectedException>(() => focuser.Position);
    }

    [Fact]
    public void AMissedReplyLeavesTheFocuserToOtherThreads()
    {
        Assert.Throws<NotConnectedException>(() => focuser.Move(100));
        focuser.Connected = true;
        Signal("STOP");                                 // the focuser stops answering for a while
        // With the device frozen, both calls get no reply and throw; the test only needs them to
        // fail.
        Assert.ThrowsAny<Exception>(() => focuser.IsMoving);
        Assert.ThrowsAny<Exception>(() => focuser.Halt());
        Signal("CONT");
        Thread.Sleep(1000);
        // Runs on a task with a five-second limit, so a driver still stuck after the missed
        // replies shows up as a failed wait rather than a hang.
        Task<int> position = Task.Run(() => focuser.Position);
        Assert.True(position.Wait(5000));
        Assert.Equal(32000, position.Result);
    }

    [Fact]
    public void KeepsMovesWithinTheTravel()
    {
        focuser.Connected = true;
        focuser.Move(70000);
        focuser.Move(-5);
        // Targets outside 0 to 65535 are clamped: 70000 goes out as G065535 and -5 as G000000, in
        // that order. Carriage returns are removed before matching.
        Assert.Contains("<- :G065535#\n<- :G000000#", Heard().Replace("\r", ""));
    }

    [Fact]
    public void PassesFramesThrough()
    {
        Assert.Throws<NotConnectedException>(() => focuser.CommandString(":Z000000#", true));
        focuser.Connected = true;
        Assert.Equal("000004", focuser.CommandString(":Z000000#", true));
        Assert.False(focuser.CommandBool(":W000000#", true));
        focuser.CommandBlind(":G040000#", true);        // no reply is read for a move
        Assert.True(focuser.IsMoving);
    }

    [Fact]
    public void FailsToConnectToAPortThatIsNotThere()
    {
        // comPort is static; this points the next connect at a path that does not exist, and the
        // open error is kept as InnerException.
        Focuser.comPort = "/tmp/ttyMelleLixNone";
        var e = Assert.Throws<NotConnectedException>(() => focuser.Connected = true);
        Assert.NotNull(e.InnerException);
        Assert.False(focuser.Connected);
    }

    [Fact]
    public void RegistersInTheProfile()
    {
        // Registering writes the driver's description as the default value under its id;
        // unregistering removes the id.
        Focuser.RegisterASCOM(typeof(Focuser));
        using (var p = new Profile { DeviceType = "Focuser" }) Assert.Equal("ASCOM for Hercules Focuser", p.GetValue(Id, ""));
        Focuser.UnregisterASCOM(typeof(Focuser));
        using (var p = new Profile { DeviceType = "Focuser" }) Assert.False(p.IsRegistered(Id));
    }
}
