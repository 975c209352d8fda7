/*
 * Exercises the static Helper link through a Dome built with the other-tools constructor, which
 * stores the link settings: true with a serial path, or false with a host and a UDP port. Because
 * Helper's state is static, Dispose disconnects it before releasing the controller. The file also
 * checks the daily log file, the removal of logs older than SLP.limitDays, and the Crc16 check
 * value.
 */
using System;
using System.IO;
using ASCOM.Beaver;
using ASCOM.GarviTia;
using Xunit;

// The shared link of 022's Helper, on the settings that the dome's other-tools constructor sets.
public class HelperTests : IDisposable
{
    const string Port = "/tmp/ttyGarviTiaHelper";
    Controller controller;

    public void Dispose()
    {
        Helper.Disconnect();
        controller?.Dispose();
    }

    [Fact]
    public void SendsRoofAndGenericCommandsOverSerialAndUdp()
    {
        controller = new Controller(Port);
        // The Dome object is thrown away; only the settings it stores for Helper matter here.
        new Dome(true, Port, "");
        Assert.True(Helper.Connect());
        Assert.True(Helper.ConnStatus);
        Assert.Equal("", Helper.SendRoofCommand("openshutter"));
        Assert.Equal("2", Helper.SendRoofCommand("shutterstatus", ""));
        Assert.Equal("0:1.1.3 Beaver3mp LOCo3mp 1.0 None Mode=Rot", Helper.SendGenericCommand("seletek tversion", false));
        Assert.Equal("90.0", Helper.SendGenericCommand("!dome getaz#", true));
        Assert.True(Helper.IsCommandSupported("!shutter getshutterbattery#"));
        Assert.False(Helper.IsCommandSupported("!shutter fly#"));
        Helper.Disconnect();
        // Disconnect clears both the link and the user's wish to be connected, so later commands
        // return "" without sending anything.
        Assert.False(Helper.ConnStatus || Helper.UserWantsConnected);
        Assert.Equal("", Helper.SendRoofCommand("shutterstatus"));      // not wanted: nothing sent
        Assert.False(Helper.IsCommandSupported("!shutter getshutterbattery#"));  // no link: none
        controller.Dispose();

        controller = new Controller(Port, 10013);
        // With false, the second and third arguments are taken as host and port.
        new Dome(false, "127.0.0.1", "10013");
        Assert.True(Helper.Connect());
        Assert.Equal("1", Helper.SendRoofCommand("getshutterenable"));
    }

    [Fact]
    public void ConnectsOnTheNextCommandOnceTheDeviceIsThere()
    {
        new Dome(true, Port, "");
        // Deleting the serial path makes Connect fail while UserWantsConnected stays true, so the
        // next command retries once the controller has recreated the path.
        File.Delete(Port);
        Assert.False(Helper.Connect());
        Assert.True(Helper.UserWantsConnected);
        Assert.False(Helper.ConnStatus);
        controller = new Controller(Port);
        Assert.Equal("0", Helper.SendGenericCommand("dome athome", false));
        Assert.True(Helper.ConnStatus);
    }

    [Fact]
    public void LogsByDayAndDropsOldLogs()
    {
        string folder = Helper.LogGetFolder();
        Directory.CreateDirectory(folder);
        string old = Path.Combine(folder, "garvitia-test-old.log"), recent = Path.Combine(folder, "garvitia-test-recent.log");
        File.WriteAllText(old, "");
        File.WriteAllText(recent, "");
        // old is one day past the limit and recent one day inside it; LogWrite removes only the
        // first.
        File.SetLastWriteTime(old, DateTime.Now.AddDays(-SLP.limitDays - 1));
        File.SetLastWriteTime(recent, DateTime.Now.AddDays(-SLP.limitDays + 1));
        string mark = Guid.NewGuid().ToString();
        Helper.LogWrite(mark);
        Assert.False(File.Exists(old));
        Assert.True(File.Exists(recent));
        File.Delete(recent);
        // Log lines go to a file named after today's date as yyyyMMdd followed by
        // "_ASCOM.Beaver.log".
        Assert.Contains(mark, File.ReadAllText(Path.Combine(folder, DateTime.Now.ToString("yyyyMMdd") + "_ASCOM.Beaver.log")));
    }

    [Fact]
    public void ChecksumsAsCcittFalse()
    {
        byte[] data = System.Text.Encoding.ASCII.GetBytes("123456789xx");
        Assert.Equal(0x29B1, Crc16.ComputeChecksum(data, 9));       // the standard check value; only len bytes count
        // With zero bytes, the checksum is just the initial value 0xFFFF.
        Assert.Equal(0xFFFF, Crc16.ComputeChecksum(data, 0));
    }
}
