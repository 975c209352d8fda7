/*
 * Tests the ElbeRa local COM server by installing it into a fresh folder beside the fixture
 * classes. It runs with redirected Mono registry and Profile locations. The run, ownership and
 * lifetime tests start it in an AppDomain on an STA thread. A ServerProbe created in that domain
 * then reads the server's private state and performs COM's calls on the factories. The
 * registration test runs the exe as a separate process with /register and /unregister, then
 * inspects the registry and Profile. Each test ends by closing the server, or waiting for it to
 * end itself, and Join checks that its thread finished.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using ASCOM.ServerTest;
using Microsoft.Win32;
using Xunit;

// The server runs as its own program: its exe, the ASCOM stand-in and the served test classes copied into a
// folder of their own, started with its arguments in an application domain whose base is that folder (in-process,
// so that the test can do COM's part through ServerProbe) or as a process (/register, /unregister).
public class ServerTests : IDisposable
{
    /// <summary>
    /// Keyed by process id, so concurrent test runs on one machine use separate folders.
    /// </summary>
    static readonly string Work = Path.Combine(Path.GetTempPath(), "ElbeRaServer.Tests." + Process.GetCurrentProcess().Id);

    static ServerTests()
    {
        // Set in the static constructor, before any test touches the registry or a Profile; child
        // processes started by Run inherit both.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Work, "registry"));
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Work, "profile"));
    }

    public void Dispose()
    {
        // Removes every install of the test; an IOException from files still held is ignored.
        try { Directory.Delete(Work, true); } catch (IOException) { }
    }

    static string Install()
    {
        string dir = Path.Combine(Work, Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        // The server exe, its config, the platform assembly and the fixture assembly, whose served
        // classes the server is meant to find beside it.
        foreach (string file in new[] { "ElbeRaServer.exe", "ElbeRaServer.exe.config", "ASCOM.Platform.dll", Path.GetFileName(typeof(Focuser).Assembly.Location) })
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file), Path.Combine(dir, file));
        // A file with a .dll name that is not an assembly, which the server must pass over while
        // scanning its folder.
        File.WriteAllText(Path.Combine(dir, "native.dll"), "not an assembly");
        return dir;
    }

    static Thread Start(out ServerProbe probe, params string[] args)
    {
        string dir = Install();
        // ApplicationBase is the install folder, so the server's scan and assembly loading see the
        // copied files.
        AppDomain domain = AppDomain.CreateDomain(dir, null, new AppDomainSetup { ApplicationBase = dir });
        // Background, so a server that never ends does not keep the test process alive; Start then
        // applies STA for the server's window.
        var server = new Thread(() => domain.ExecuteAssembly(Path.Combine(dir, "ElbeRaServer.exe"), args)) { IsBackground = true };
        server.SetApartmentState(ApartmentState.STA);
        server.Start();
        // ServerProbe derives from MarshalByRefObject, so the returned proxy runs each call inside
        // the server's domain.
        probe = (ServerProbe)domain.CreateInstanceFromAndUnwrap(Path.Combine(dir, Path.GetFileName(typeof(Focuser).Assembly.Location)), typeof(ServerProbe).FullName);
        return server;
    }

    static void WaitFor(Func<bool> condition)
    {
        bool met = false;                           // asked once a turn: taking the message box closes it
        for (int i = 0; i < 200 && !(met = condition()); i++) Thread.Sleep(50);
        Assert.True(met);
    }

    /// <summary>
    /// Runs the exe out of process, for switches that register and exit rather than stay running.
    /// </summary>
    static int Run(string dir, string arg)
    {
        var start = new ProcessStartInfo("mono", "\"" + Path.Combine(dir, "ElbeRaServer.exe") + "\" " + arg) { UseShellExecute = false };
        using (Process process = Process.Start(start))
        {
            bool ended = process.WaitForExit(30000);
            // A process still running after 30 s is killed, so the assertion reports it instead of
            // hanging the run.
            if (!ended) process.Kill();
            Assert.True(ended, arg + " did not end (a message box?)");
            return process.ExitCode;
        }
    }

    [Fact]
    public void ServesTheClassesBesideItShowsItsWindowAndRunsUntilClosed()
    {
        Thread server = Start(out ServerProbe probe);   // with a native DLL beside it, which it skips
        WaitFor(() => probe.Shown);
        // Both fixture classes are served, Focuser before Switch, and native.dll is not among
        // them.
        Assert.Equal(new[] { typeof(Focuser).FullName, typeof(ASCOM.ServerTest.Switch).FullName }, probe.Served);
        Assert.Equal(2, probe.Factories);
        Assert.False(probe.StartedByCOM);
        Assert.True(server.IsAlive);
        probe.Close();
        // Closing the window ends ExecuteAssembly, which lets the thread finish.
        Assert.True(server.Join(10000));
    }

    [Fact]
    public void StartedByComItCountsObjectsAndLocksAndEndsWhenTheLastIsReleased()
    {
        Thread server = Start(out ServerProbe probe, "-embedding");
        WaitFor(() => probe.Shown);
        Assert.True(probe.StartedByCOM);   // its window is minimised (under Xvfb, with no window manager, it stays in view)

        // One server lock plus one object, created and released through the Focuser's class
        // factory.
        probe.LockServer(true);
        probe.CreateAndRelease();
        Assert.Equal(1, probe.Objects);
        Assert.Equal(1, probe.Locks);
        // The released object is only dropped from the count once its finalizer runs, so the count
        // goes 1 to 0 here.
        probe.Collect();
        Assert.Equal(0, probe.Objects);
        Assert.False(server.Join(1500));   // a lock keeps it running

        // With no objects and no locks left, a server started by COM ends by itself.
        probe.LockServer(false);
        Assert.Equal(0, probe.Locks);
        Assert.True(server.Join(10000));
    }

    [Fact]
    public void StartedByTheUserItStaysOpenWithNoObjects()
    {
        Thread server = Start(out ServerProbe probe);
        WaitFor(() => probe.Shown);
        // An object comes and goes, but a server the user started keeps running until its window
        // is closed.
        probe.CreateAndRelease();
        probe.Collect();
        Assert.Equal(0, probe.Objects);
        Assert.False(server.Join(1500));
        probe.Close();
        Assert.True(server.Join(10000));
    }

    [Fact]
    public void AnUnknownArgumentIsShownAndTheServerRunsOn()
    {
        Thread server = Start(out ServerProbe probe, "/bogus");
        string[] box = null;
        // The box is taken as soon as it appears, so the later WaitFor for the window is not held
        // up by it.
        WaitFor(() => (box = probe.TakeMessageBox()) != null);
        Assert.Equal("ElbeRaServer", box[0]);
        Assert.Equal("Unknown argument: /bogus\nValid are : -register, -unregister and -embedding", box[1]);
        WaitFor(() => probe.Shown);
        probe.Close();
        Assert.True(server.Join(10000));
    }

    [Fact]
    public void RegistersEachServedClassAndUnregistersIt()
    {
        string dir = Install(), exe = Path.Combine(dir, "ElbeRaServer.exe");
        // The CLSID is the Guid that the fixture Focuser class declares.
        const string appId = "{0f62a5d9-3213-44f5-9719-f8708d9b870a}", clsid = "{3b0f4a52-8d4e-4c6e-9b1c-0d3f4b5a6e71}";
        var focusers = new ASCOM.Utilities.Profile { DeviceType = "Focuser" };
        var switches = new ASCOM.Utilities.Profile { DeviceType = "Switch" };

        Assert.Equal(0, Run(dir, "/register"));
        using (RegistryKey app = Registry.ClassesRoot.OpenSubKey("APPID\\" + appId))
        {
            Assert.Equal("ElbeRa ASCOM local server", app.GetValue(""));
            Assert.Equal(appId, app.GetValue("AppID"));
            Assert.Equal(1, app.GetValue("AuthenticationLevel"));
        }
        using (RegistryKey cls = Registry.ClassesRoot.OpenSubKey("CLSID\\" + clsid))
        {
            Assert.Equal("ASCOM.ServerTest.Focuser", cls.GetValue(""));
            Assert.Equal(appId, cls.GetValue("AppId"));
            Assert.Equal(exe, cls.OpenSubKey("LocalServer32").GetValue(""));
            Assert.Equal("ASCOM.ServerTest.Focuser", cls.OpenSubKey("ProgId").GetValue(""));
            Assert.NotNull(cls.OpenSubKey("Implemented Categories\\{62C8FE65-4EBB-45e7-B440-6E39B2CDBF29}"));
            Assert.NotNull(cls.OpenSubKey("Programmable"));
        }
        using (RegistryKey prog = Registry.ClassesRoot.OpenSubKey("ASCOM.ServerTest.Focuser"))
        {
            Assert.Equal("ElbeRaServer", prog.GetValue(""));
            Assert.Equal(clsid, prog.OpenSubKey("CLSID").GetValue(""));
        }
        Assert.Equal("Test Focuser", focusers.GetValue("ASCOM.ServerTest.Focuser", ""));
        // Switch declares no served class name, and the registration stores "MultiServer" as its
        // Profile description instead.
        Assert.Equal("MultiServer", switches.GetValue("ASCOM.ServerTest.Switch", ""));

        Assert.Equal(0, Run(dir, "/unregister"));
        Assert.Null(Registry.ClassesRoot.OpenSubKey("APPID\\" + appId));
        Assert.Null(Registry.ClassesRoot.OpenSubKey("CLSID\\" + clsid));
        Assert.Null(Registry.ClassesRoot.OpenSubKey("ASCOM.ServerTest.Focuser"));
        Assert.False(focusers.IsRegistered("ASCOM.ServerTest.Focuser"));
        Assert.False(switches.IsRegistered("ASCOM.ServerTest.Switch"));
        // A second /unregister still exits with 0.
        Assert.Equal(0, Run(dir, "/unregister"));   // missing keys are ignored
    }
}
