/*
 * Runs the installer's non-public static Main in-process and checks what it writes under
 * HKEY_CLASSES_ROOT. When the telescope ProgID points at a registered class, the class gains an
 * AppId, the AppId key takes the class's name and an AuthenticationLevel of 1, and the server
 * executable's entry points back to it. Clean removes every key a run touches, before and after
 * each test.
 */
using System;
using System.Reflection;
using Microsoft.Win32;
using Xunit;

public class InstallTests
{
    const string AppId = "{6A9332DD-0D01-47C5-A84B-DC1C8D21EC90}";

    /// <summary>
    /// Main is found as a static non-public method and given one empty string array, as a run with
    /// no command-line switches.
    /// </summary>
    static void RunInstaller() =>
        Assembly.Load("AM5Install").GetType("AM5Install.Program").GetMethod("Main", BindingFlags.Static | BindingFlags.NonPublic).Invoke(null, new object[] { new string[0] });

    static void Clean(string clsid)
    {
        // DeleteSubKeyTree with false does not throw for an absent key, so cleaning works on a
        // registry that never had these keys.
        foreach (string key in new[] { "ASCOM.TorlaRio.Telescope", "CLSID\\" + clsid, "APPID\\" + AppId, "AppId\\ASCOM.TorlaRio.Server.exe" })
            Registry.ClassesRoot.DeleteSubKeyTree(key, false);
    }

    [Fact]
    public void CopiesTheRegisteredClassIntoItsAppId()
    {
        // A fresh braced upper-case GUID per run keeps this class key apart from any other.
        string clsid = "{" + Guid.NewGuid().ToString().ToUpperInvariant() + "}";
        Clean(clsid);
        using (var key = Registry.ClassesRoot.CreateSubKey("ASCOM.TorlaRio.Telescope\\CLSID")) key.SetValue("", clsid);
        using (var key = Registry.ClassesRoot.CreateSubKey("CLSID\\" + clsid)) key.SetValue("", "ZALDETIA Mount");
        try
        {
            RunInstaller();
            using (var cls = Registry.ClassesRoot.OpenSubKey("CLSID\\" + clsid)) Assert.Equal(AppId, cls.GetValue("AppId"));
            using (var app = Registry.ClassesRoot.OpenSubKey("APPID\\" + AppId))
            {
                Assert.Equal("ZALDETIA Mount", app.GetValue(""));
                Assert.Equal(1, app.GetValue("AuthenticationLevel"));
            }
            using (var exe = Registry.ClassesRoot.OpenSubKey("AppId\\ASCOM.TorlaRio.Server.exe")) Assert.Equal(AppId, exe.GetValue("AppId"));
        }
        finally { Clean(clsid); }
    }

    [Fact]
    public void WritesNoAppIdWhenTheClassIsNotRegistered()
    {
        // Only the keys are removed here and no ProgID is created, so the installer finds no
        // registered class.
        Clean("{00000000-0000-0000-0000-000000000000}");
        RunInstaller();
        Assert.Null(Registry.ClassesRoot.OpenSubKey("APPID\\" + AppId));
    }
}
