/*
 * Copies the server executable and the assemblies it loads into a folder under the shared work
 * folder, runs it under mono with /register, and checks the class registration and the ASCOM
 * Profile entry it writes. It then runs the same executable inside a new AppDomain on an STA
 * thread. ServerProbe, created in that domain, waits for the main window and closes it, and the
 * thread must end once the window has closed.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using ASCOM.TorlaRio;
using Microsoft.Win32;
using Xunit;

// ASCOM.TorlaRio.Server.exe installed in a folder of its own with what it serves: run as a process to register, and
// in an application domain whose base is that folder to look at its window (the probe runs there).
public class ServerTests
{
    static string Install()
    {
        string dir = Path.Combine(TelescopeTests.Work, "server");   // and the tests' settings, registry and Profile
        Directory.CreateDirectory(dir);
        foreach (string file in new[] { "ASCOM.TorlaRio.Server.exe", "ElbeRaServer.exe", "ElbeRaServer.exe.config", "ASCOMTorlaRio.dll",
            "ASCOM.Platform.dll", "WindowsBluetooth.dll", "Newtonsoft.Json.dll", "System.Resources.Extensions.dll", "System.Memory.dll",
            "System.Buffers.dll", "System.Numerics.Vectors.dll", "System.Runtime.CompilerServices.Unsafe.dll" })
            File.Copy(Path.Combine(TelescopeTests.Bin, file), Path.Combine(dir, file));
        return dir;
    }

    [Fact]
    public void RegistersTheTelescopeToStartItAndShowsTheMountWindow()
    {
        string dir = Install(), exe = Path.Combine(dir, "ASCOM.TorlaRio.Server.exe");
        // Registration runs as its own process and is given up to 30 s to exit.
        using (Process register = Process.Start(new ProcessStartInfo("mono", exe + " /register") { UseShellExecute = false }))
            Assert.True(register.WaitForExit(30000));
        using (RegistryKey cls = Registry.ClassesRoot.OpenSubKey("CLSID\\{452ffb3e-b625-4f1b-abb9-f99408ee0596}"))
            Assert.Equal(exe, cls.OpenSubKey("LocalServer32").GetValue(""));
        Assert.Equal("ZALDETIA Mount", new ASCOM.Utilities.Profile { DeviceType = "Telescope" }.GetValue("ASCOM.TorlaRio.Telescope", ""));

        // The test assembly is copied beside the exe so the new domain can load ServerProbe from
        // its own base folder.
        File.Copy(typeof(ServerTests).Assembly.Location, Path.Combine(dir, Path.GetFileName(typeof(ServerTests).Assembly.Location)));
        AppDomain domain = AppDomain.CreateDomain(dir, null, new AppDomainSetup { ApplicationBase = dir });
        var server = new Thread(() => domain.ExecuteAssembly(exe, new string[0])) { IsBackground = true };
        // The window's thread needs a single-threaded apartment, which must be set before Start.
        server.SetApartmentState(ApartmentState.STA);
        server.Start();
        // ServerProbe derives from MarshalByRefObject, so this returns a proxy and its members run
        // in the server's domain, reading that domain's static s_MainForm.
        var probe = (ServerProbe)domain.CreateInstanceFromAndUnwrap(Path.Combine(dir, Path.GetFileName(typeof(ServerProbe).Assembly.Location)), typeof(ServerProbe).FullName);
        // Polls at most 200 times 50 ms apart, about 10 s.
        for (int i = 0; i < 200 && !probe.Shown; i++) Thread.Sleep(50);
        Assert.True(probe.Shown);
        probe.Close();
        // ExecuteAssembly returns once the window has closed, ending the thread.
        Assert.True(server.Join(20000));
    }
}

/// <summary>
/// Reads and closes the server's window from inside the domain it runs in.
/// </summary>
public class ServerProbe : MarshalByRefObject
{
    public bool Shown => Server.s_MainForm != null && Server.s_MainForm.IsHandleCreated && Server.s_MainForm.Visible;

    /// <summary>
    /// BeginInvoke posts Close to the window's own thread, since the probe is called from another
    /// thread.
    /// </summary>
    public void Close() => Server.s_MainForm.BeginInvoke(new Action(Server.s_MainForm.Close));
}
