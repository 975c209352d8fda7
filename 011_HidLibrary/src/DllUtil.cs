/*
 * Loads the native camera library and cleans up COM registry entries around ASCOM driver
 * registration. TrytoLoadDll reuses a module already in the process, and otherwise loads it from
 * an x86 or x64 folder beside the executing assembly, chosen by pointer size. RegUnregASCOM first
 * registers or unregisters the driver id in the ASCOM Profile for the given device type. It then
 * deletes registry keys for each GUID attribute on the type. On register it removes only
 * InprocServer32 subkeys that are not named after the current assembly version. On unregister it
 * removes the whole CLSID key. Registry errors are ignored.
 */
using System.Runtime.InteropServices;
using Microsoft.Win32;
using System;
using System.Reflection;
using System.IO;

using ASCOM.DeviceInterface;
using ASCOM.Utilities.Exceptions;
using ASCOM.Utilities;

internal static class DllUtil
{
    internal const string tname = "Lorrinor";
    internal const string dllname = "lorrinorcam.dll";
    internal const string axname = "lorrinorcamastro.ax";
    internal const string guidAssembly = "a4867241-54fc-4e25-a51c-4ec8466e1c6c";
    internal const string guidCamera = "617ffb35-dacc-44fd-8d4b-f92269695e9f";
    internal const string guidST4 = "a91502be-22fb-423c-a13e-8348bef9d865";
    internal const string guidFilterWheel = "d3316cff-8d3a-49ea-83eb-531d5beb2546";

    [DllImport("kernel32.dll", CharSet = CharSet.Unicode)]
    public static extern IntPtr LoadLibraryW([MarshalAs(UnmanagedType.LPWStr)]string dllToLoad);

    [DllImport("kernel32.dll", CharSet = CharSet.Unicode)]
    public static extern IntPtr GetModuleHandleW([MarshalAs(UnmanagedType.LPWStr)]string strModuleName);

    /// <summary>
    /// A nonzero camdll is left untouched; if both lookup and load fail it stays zero, so callers
    /// must check it.
    /// </summary>
    public static void TrytoLoadDll(ref IntPtr camdll)
    {
        if (IntPtr.Zero == camdll)
        {
            camdll = GetModuleHandleW(dllname);
            if (IntPtr.Zero == camdll) // Attempt to load it if not already loaded
            {
                string dir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                string camloadpath;
                // A 4-byte pointer means a 32-bit process, and the native library loaded must
                // match that bitness.
                if (IntPtr.Size == 4)
                    camloadpath = Path.Combine(dir, "x86");
                else
                    camloadpath = Path.Combine(dir, "x64");
                camloadpath = Path.Combine(camloadpath, dllname);
                camdll = LoadLibraryW(camloadpath);
            }
        }
    }

    /// <summary>
    /// subKey is a format string whose doubled braces produce literal braces around the GUID.
    /// </summary>
    private static void DeleteReg(string subKey, string guidValue)
    {
        string repre = string.Format(subKey, guidValue);
        using (RegistryKey regkey = Registry.LocalMachine.OpenSubKey(repre))
        {
            if (regkey != null)
            {
                string version = Assembly.GetExecutingAssembly().GetName().Version.ToString();
                string[] ids = regkey.GetSubKeyNames();
                foreach (string id in ids)
                {
                    // The subkey named after this assembly's version is kept, and every other
                    // version subkey is removed.
                    if (!id.Equals(version))
                    {
                        try
                        {
                            // Any exception is swallowed so that one undeletable key does not stop
                            // the remaining ones.
                            Registry.LocalMachine.DeleteSubKeyTree(repre + "\\" + id.ToString());
                        }
                        catch { }
                    }
                }
            }
        }
    }

    /// <summary>
    /// Only GuidAttribute instances on the type are used; other attributes are skipped.
    /// </summary>
    private static void DeleteReg(Type t, bool bRegister)
    {
        foreach (object attr in t.GetCustomAttributes(false))
        {
            GuidAttribute gd = attr as GuidAttribute;
            if (gd != null)
            {
                if (bRegister)
                {
                    DeleteReg(@"Software\Classes\CLSID\{{{0}}}\InprocServer32", gd.Value);
                    // A 64-bit process also cleans the WOW6432Node view used by 32-bit COM
                    // registrations.
                    if (IntPtr.Size == 8)
                        DeleteReg(@"Software\WOW6432Node\Classes\CLSID\{{{0}}}\InprocServer32", gd.Value);
                }
                else
                {
                    try
                    {
                        Registry.LocalMachine.DeleteSubKeyTree(string.Format(@"Software\Classes\CLSID\{{{0}}}", gd.Value));
                    }
                    catch { }
                    if (IntPtr.Size == 8)
                    {
                        try
                        {
                            Registry.LocalMachine.DeleteSubKeyTree(string.Format(@"Software\WOW6432Node\Classes\CLSID\{{{0}}}", gd.Value));
                        }
                        catch { }
                    }
                }
            }
        }
    }

    public static void RegUnregASCOM(bool bRegister, string deviceType, string driverId, string driverDesc, Type t)
    {
        using (Profile profile = new Profile())
        {
            profile.DeviceType = deviceType;
            if (bRegister)
                profile.Register(driverId, driverDesc);
            else
            {
                try
                {
                    profile.Unregister(driverId);
                }
                catch (DriverNotRegisteredException)
                {
                }
            }
            // Runs after the Profile step in both directions, even when the driver was not
            // registered.
            DeleteReg(t, bRegister);
        }
    }
}
