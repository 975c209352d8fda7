/*
 * Starts the server executable inside a second application domain whose base is a new folder
 * holding copies of the server, its host, the host's config, the driver and the platform library.
 * A proxy object loaded into that domain then checks that the main window appears, and that the
 * driver's static reference points at that same window. Finally the window is closed and the
 * server thread must end within 20 seconds.
 */
using System;
using System.IO;
using System.Threading;
using ASCOM.HUBOI;
using Xunit;

// HUBOIServer.exe installed in a folder of its own with what it serves, run in an application domain whose base is
// that folder (the probe runs there).
public class ServerTests
{
    [Fact]
    public void TheServerRunsTheHuboiWindowThatTheDriverReachesUntilItIsClosed()
    {
        string dir = Path.Combine(MountTest.Work, "server");
        Directory.CreateDirectory(dir);
        foreach (string file in new[] { "HUBOIServer.exe", "ElbeRaServer.exe", "ElbeRaServer.exe.config", "ASCOMHUBOI.dll", "ASCOM.Platform.dll" })
            File.Copy(Path.Combine(MountTest.Bin, file), Path.Combine(dir, file), true);
        string probeFile = Path.Combine(dir, Path.GetFileName(typeof(ServerProbe).Assembly.Location));
        File.Copy(typeof(ServerProbe).Assembly.Location, probeFile, true);
        // The application base is the copied folder, so the server's assemblies and the probe
        // resolve from there.
        AppDomain domain = AppDomain.CreateDomain(dir, null, new AppDomainSetup { ApplicationBase = dir });
        var server = new Thread(() => domain.ExecuteAssembly(Path.Combine(dir, "HUBOIServer.exe"), new string[0])) { IsBackground = true };
        // A Windows Forms message loop needs a single-threaded apartment.
        server.SetApartmentState(ApartmentState.STA);
        server.Start();
        // The probe is created in the server's domain and returned as a proxy, so its members read
        // that domain's statics, not this one's.
        var probe = (ServerProbe)domain.CreateInstanceFromAndUnwrap(probeFile, typeof(ServerProbe).FullName);
        for (int i = 0; i < 200 && !probe.Shown; i++) Thread.Sleep(50);
        Assert.True(probe.Shown);
        Assert.True(probe.DriverReachesIt);
        probe.Close();
        Assert.True(server.Join(20000));
    }
}

public class ServerProbe : MarshalByRefObject
{
    public bool Shown => ASCOM.ElbeRa.Server.MainForm is frmMain form && form.IsHandleCreated && form.Visible;

    public bool DriverReachesIt => Server.s_MainForm == ASCOM.ElbeRa.Server.MainForm;

    /// <summary>
    /// The close is queued onto the window's own thread, and the server thread's Join then shows
    /// that the message loop ended.
    /// </summary>
    public void Close() => Server.s_MainForm.BeginInvoke(new Action(Server.s_MainForm.Close));
}
