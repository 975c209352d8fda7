/*
 * Drives the dome's firmware update window end to end through a scripted User. Each test builds a
 * Controller, writes a random firmware file and calls Update. Update opens the setup dialog,
 * clicks through to the update window, picks the file, and reads the status label once a readiness
 * check has held for a second. The tests then check the status text, whether the setup dialog's
 * update button is enabled again, the user's message boxes and the Controller's log. Dispose
 * releases the controller and deletes the firmware folder. LineEndInFront relays UDP between the
 * driver and a controller port, putting CR LF before each reply.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ASCOM.Beaver;
using ASCOM.GarviTia;
using Xunit;

// The firmware update window, opened from the dome's setup dialog as its user opens it, updating the stand-in.
public class FirmwareUpdateTests : IDisposable
{
    const string Port = "/tmp/ttyGarviTiaTest";
    /// <summary>
    /// A GUID keeps each test instance's firmware files in their own folder; Firmware creates it on
    /// first use and Dispose removes it with everything inside.
    /// </summary>
    readonly string folder = Path.Combine(Path.GetTempPath(), "garvitia-fw-" + Guid.NewGuid().ToString("N"));
    Controller controller;

    public void Dispose()
    {
        controller.Dispose();
        if (Directory.Exists(folder)) Directory.Delete(folder, true);
    }

    string Firmware(string name, int size)
    {
        Directory.CreateDirectory(folder);
        string path = Path.Combine(folder, name);
        var bytes = new byte[size];
        // Seeding Random with the size makes the contents depend only on the size, so two files of
        // 700 bytes hold the same bytes.
        new Random(size).NextBytes(bytes);
        File.WriteAllBytes(path, bytes);
        return path;
    }

    // Setup dialog, Firmware update, Open, the file; then the window is closed 1 s after ready says so.
    (string status, bool reenabled) Update(User user, string file, Func<FormFirmwareUpdate, bool> ready, Action<FormFirmwareUpdate> first = null)
    {
        string status = null;
        bool reenabled = false;
        DateTime? since = null;
        // since latches the time at which ready first returns true; until then since is null, a
        // null compared with a DateTime is false, and the handler does not fire. If ready turns
        // true at time t, the window is closed on the first check after t + 1 s.
        Func<FormFirmwareUpdate, bool> settled = f => (since = since ?? (ready(f) ? DateTime.Now : (DateTime?)null)) < DateTime.Now.AddSeconds(-1);
        var dome = new Dome();
        // The handlers follow the order in which the user meets the windows: the setup dialog
        // opens the update window, the file dialog gets the file, and the setup dialog is met
        // again after the update window closes.
        using (user.On<SetupDialogForm>(f => User.Find<Button>(f, "cmdFWUpdate").PerformClick())
            .On<FormFirmwareUpdate>(f =>
            {
                first?.Invoke(f);
                User.Find<Button>(f, "cmdOpen").PerformClick();
            })
            .On<Form>(f => User.PickFile(f, file), User.IsFileDialog)
            .On<FormFirmwareUpdate>(f =>
            {
                status = User.Find<Label>(f, "lblStatus").Text;
                User.Find<Button>(f, "btnClose").PerformClick();
            }, settled)
            .On<SetupDialogForm>(f =>
            {
                // This is read after the update window has closed, so it tells whether the update
                // button was given back.
                reenabled = User.Find<Button>(f, "cmdFWUpdate").Enabled;
                User.Find<Button>(f, "cmdCancel").PerformClick();
            }))
            dome.SetupDialog();
        // Whatever the outcome, the device must no longer report an update in progress once the
        // dialog has returned.
        Assert.False(dome.CommandBool("getFwInProgress", false));
        return (status, reenabled);
    }

    /// <summary>
    /// The status counts as final when it shows success ("!!!") or contains "failed".
    /// </summary>
    static bool Ended(FormFirmwareUpdate form) => User.Find<Label>(form, "lblStatus").Text.Contains("!!!") ||
        User.Find<Label>(form, "lblStatus").Text.Contains("failed");

    [Fact]
    public void SendsTheImageChunkByChunk()
    {
        controller = new Controller(Port);
        string file = Firmware("beaver3mp.bin", 5000);
        var (status, reenabled) = Update(new User(), file, Ended);
        Assert.Equal("Firmware updated successfully !!!", status);
        Assert.True(reenabled);
        // The CRC covers all 5000 bytes and is written as four upper-case hex digits, as the
        // controller logs it.
        ushort crc = Crc16.ComputeChecksum(File.ReadAllBytes(file), 5000);
        Assert.Contains("firmware received: 5000 bytes, CRC " + crc.ToString("X4"), controller.Log);
        Assert.DoesNotContain("CRC bad", controller.Log);
        // The 5000 bytes must arrive as exactly 20 chunks acknowledged as good.
        Assert.Equal(20, controller.Log.Split('\n').Count(l => l.Contains("CRC good")));
    }

    [Fact]
    public void NotesTheShutterUpdateOfA22MRotatorOverUdp()
    {
        // This controller also listens on UDP port 10012 and reports the model "beaver2.2m", which
        // should make the driver warn about the rotation unit.
        controller = new Controller(Port, 10012, "beaver2.2m");
        var user = new User();
        var (status, _) = Update(user, Firmware("beaver.bin", 700), Ended);
        Assert.Equal("Firmware updated successfully !!!", status);
        Assert.Contains(user.Messages, m => m.StartsWith("The rotation unit will automatically update"));
    }

    [Fact]
    public void TakesChunkRequestsWithALineEndInFront()
    {
        controller = new Controller(Port, 10013);
        // The relay takes the driver's datagrams on 10014 and passes them to the controller on
        // 10013.
        using (new LineEndInFront(10014, 10013))
        {
            // This points the driver's settings at the relay's port instead of the controller.
            Controller.Settings(2, Port, "10014");
            // The 20 s deadline closes the window even if the transfer never ends; the status
            // assertion then fails instead of the test hanging.
            DateTime until = DateTime.Now.AddSeconds(20);
            var (status, _) = Update(new User(), Firmware("beaver3mp.bin", 700), f => Ended(f) || DateTime.Now > until);
            Assert.Equal("Firmware updated successfully !!!", status);
        }
        Assert.Contains("firmware received: 700 bytes", controller.Log);
    }

    [Fact]
    public void AsksBeforeAFileOfAnotherProductAndStopsOnNo()
    {
        controller = new Controller(Port);
        var user = new User { Answer = "No" };
        // With ready always true, the window closes a second after the file is picked, so the
        // status still reads "waiting..." unless an update has started.
        var (status, _) = Update(user, Firmware("caterpillarssr.bin", 300), f => true);
        Assert.Equal("waiting...", status);
        Assert.Contains(user.Messages, m => m.StartsWith("The selected file does not seem to be a valid firmware file"));
        Assert.DoesNotContain("usbnetotaupdate", controller.Log);
    }

    [Fact]
    public void RefusesToUpdateAStarling()
    {
        controller = new Controller(Port, 0, "starling");
        var user = new User();
        var (status, _) = Update(user, Firmware("starling.bin", 300), f => true, f =>
        {
            // OnLinkClicked is protected, so reflection raises the click. Together with opening
            // the file, this must show the Starling message twice.
            var link = User.Find<LinkLabel>(f, "linkCyderia");      // the download link first
            typeof(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(link, new object[] { new LinkLabelLinkClickedEventArgs(link.Links[0]) });
        });
        Assert.Equal("waiting...", status);
        Assert.Equal(2, user.Messages.Count(m => m == "Starling updates are managed by the observatory administrator."));
        Assert.DoesNotContain("usbnetotaupdate", controller.Log);
    }

    [Fact]
    public void GivesTheButtonBackWhenTheDeviceDoesNotAnswer()
    {
        controller = new Controller(Port);
        // The driver is pointed at a path with no device, so the connection fails before any
        // update window can stay open.
        Controller.Settings(1, "/tmp/ttyGarviTiaNone", "");
        var user = new User();
        bool reenabled = false;
        using (user.On<SetupDialogForm>(f =>
        {
            User.Find<Button>(f, "cmdFWUpdate").PerformClick();
            reenabled = User.Find<Button>(f, "cmdFWUpdate").Enabled;
            User.Find<Button>(f, "cmdCancel").PerformClick();
        }))
            new Dome().SetupDialog();
        Assert.True(reenabled);
        Assert.Equal(new[] { "Can't connect with your device - please check the connection settings" }, user.Messages);
        Assert.False(Application.OpenForms.OfType<FormFirmwareUpdate>().Any());
    }
}

// Between the driver and the stand-in on UDP: each message of the device reaches the driver with "\r\n" in front.
sealed class LineEndInFront : IDisposable
{
    /// <summary>
    /// near is bound to the local port the driver sends to; far is connected to the device's port.
    /// </summary>
    readonly UdpClient near, far = new UdpClient();

    public LineEndInFront(int port, int devicePort)
    {
        near = new UdpClient(new IPEndPoint(IPAddress.Loopback, port));
        far.Connect("127.0.0.1", devicePort);
        // The driver's endpoint is filled in by the first datagram received and is used for every
        // reply after that.
        IPEndPoint driver = null;
        Pass(() => { byte[] data = near.Receive(ref driver); far.Send(data, data.Length); });
        Pass(() =>
        {
            IPEndPoint from = null;
            // The bytes 13 and 10 are CR and LF, put before each datagram that comes from the
            // device.
            byte[] data = new byte[] { 13, 10 }.Concat(far.Receive(ref from)).ToArray();
            near.Send(data, data.Length, driver);
        });
    }

    /// <summary>
    /// Each Pass loops on its own background thread until Dispose closes the sockets and the
    /// blocked Receive throws; being background threads, they cannot keep the process alive.
    /// </summary>
    static void Pass(Action one) => new Thread(() =>
    {
        try { while (true) one(); }
        catch (Exception) { }                   // closed
    }) { IsBackground = true }.Start();

    public void Dispose()
    {
        near.Close();
        far.Close();
    }
}
