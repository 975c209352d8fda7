/*
 * Finds the native camera library, opens cameras through Tcam with a chosen way of reporting
 * errors, keeps filter-wheel slot counts within a fixed set, and registers or removes ASCOM
 * drivers together with their COM class keys. OpenFilterWheel builds on Open. Both turn a failed
 * open into an exception, a message box or a silent null, depending on the sign of bThrow.
 * RegUnregASCOM updates the ASCOM profile first, then prunes or deletes the CLSID keys named by
 * the type's Guid attribute.
 */
using System;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Reflection;

using Microsoft.Win32;
using ASCOM.Utilities;

internal static class DllUtil
{
    /// <summary>
    /// GUtil uses this to build the ASCOM.AlveRel. prefix for localized strings and embedded
    /// resource names.
    /// </summary>
    internal const string tname   = "AlveRel";
    internal const string dllname = "toupcam.dll";
    internal const string axname  = "toupcamastro.ax";

    internal const string guidAssembly       = "f721045e-8aba-45fb-92ee-e01fc7bc089c";
    internal const string guidCamera         = "1906632e-f2f2-4732-9045-101344438c78";
    internal const string guidST4            = "a78bd7cc-810b-40f9-a0bc-fe195dc37c5f";
    internal const string guidST4Rate        = "a78bd7cc-810b-40f9-b0bc-fe195dc37c5f";
    internal const string guidST4AxisRates   = "a78bd7cc-810b-40f9-c0bc-fe195dc37c5f";
    internal const string guidST4TrackingRates = "a78bd7cc-810b-40f9-d0bc-fe195dc37c5f";
    internal const string guidFilterWheel    = "c6638ba8-728c-42aa-abe9-c259b3f0575a";
    internal const string guidAAF            = "8cd4d829-cd10-4493-a2e0-9265336dc7b1";
    internal const string guidMount          = "21ddd22d-fd06-4a16-ad0d-ed349ee37716";
    internal const string guidMountRate       = "21ddd22d-fd06-4a16-bd0d-ed349ee37716";
    internal const string guidMountAxisRates    = "21ddd22d-fd06-4a16-cd0d-ed349ee37716";
    internal const string guidMountTrackingRates = "21ddd22d-fd06-4a16-dd0d-ed349ee37716";

    /// <summary>
    /// ValidateSlot accepts only these slot counts. defSlot is itself one of them, so a validated
    /// slot is always in this list.
    /// </summary>
    internal static readonly int[] arrSlot = { 5, 7, 8 };
    internal const int defSlot = 7;

    [DllImport("kernel32.dll", EntryPoint = "LoadLibraryW", CallingConvention = CallingConvention.StdCall, ExactSpelling = true)]
    private static extern IntPtr LoadLibraryW([MarshalAs(UnmanagedType.LPWStr)]string dllToLoad);
    [DllImport("kernel32.dll", EntryPoint = "GetModuleHandleW", CallingConvention = CallingConvention.StdCall, ExactSpelling = true)]
    private static extern IntPtr GetModuleHandleW([MarshalAs(UnmanagedType.LPWStr)]string strModuleName);
    [DllImport("kernel32.dll", EntryPoint = "OutputDebugStringW", CallingConvention = CallingConvention.StdCall, ExactSpelling = true)]
    public static extern void OutputDebugStringW([MarshalAs(UnmanagedType.LPWStr)]string str);
    [DllImport("kernel32.dll", EntryPoint = "GetTickCount", CallingConvention = CallingConvention.StdCall, ExactSpelling = true)]
    public static extern UInt32 GetTickCount();

    /// <summary>
    /// Only looks up a module already loaded in the process and never loads one. A non-zero handle
    /// passed in is left unchanged.
    /// </summary>
    public static void TrytoGetDll(ref IntPtr camdll)
    {
        if (camdll == IntPtr.Zero)
            camdll = GetModuleHandleW(dllname);
    }

    /// <summary>
    /// Tries three places in order: a module already in the process, then the file in an x86 or x64
    /// folder beside this assembly (IntPtr.Size 4 means a 32-bit process), then the file directly
    /// beside the assembly. If all three fail, camdll stays IntPtr.Zero.
    /// </summary>
    public static void TrytoLoadDll(ref IntPtr camdll)
    {
		if (camdll == IntPtr.Zero)
            camdll = GetModuleHandleW(dllname);
        if (camdll == IntPtr.Zero)
        {
            string strDll;
            string dir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            if (IntPtr.Size == 4)
                strDll = Path.Combine(dir, "x86");
            else
                strDll = Path.Combine(dir, "x64");
            strDll = Path.Combine(strDll, dllname);
            camdll = LoadLibraryW(strDll);
            if (camdll == IntPtr.Zero) 
            {
                strDll = Path.Combine(dir, dllname);
		        camdll = LoadLibraryW(strDll);
            }
        }
    }

    /// <summary>
    /// Gives one error code its own localized text and hands every other code to
    /// Tcam.HResult2String.
    /// </summary>
    private static String HResult2String(int hResult)
    {
        switch (hResult)
        {
            case -2147024726: return GUtil.fromid("inuse");//0x800700AA
            default: return Tcam.HResult2String(hResult);
        }
    }

    /// <summary>
    /// bThrow above zero throws DriverException, below zero shows a message box, and zero stays
    /// silent. Every failure returns null. A camera that opens but reports a negative open error
    /// code is closed before null is returned. If that option cannot be read, the camera is kept.
    /// </summary>
    public static Tcam Open(string id, int bThrow)
    {
        Tcam cam = Tcam.Open(id);
        if (cam == null)
        {
            if (bThrow > 0)
                throw new ASCOM.DriverException(GUtil.fromid("ofail"));
            else if (bThrow < 0)
                MessageBox.Show(GUtil.fromid("ofail"), GUtil.fromid("err"));
        }
        else
        {
            int iOpenCode = 0;
            if (cam.get_Option(Tcam.eOPTION.OPTION_OPEN_ERRORCODE, out iOpenCode) && iOpenCode < 0)
            {
                cam.Close();
                cam = null;
                if (bThrow > 0)
                    throw new ASCOM.DriverException(HResult2String(iOpenCode));
                else if (bThrow < 0)
                    MessageBox.Show(HResult2String(iOpenCode), GUtil.fromid("err"));
            }
        }
        return cam;
    }

    /// <summary>
    /// If the wheel reports a valid slot count, slot receives it. Otherwise the caller's slot is
    /// written to the device. For example, a reported count of 6 fails ValidateSlot, iCorrupt stays
    /// 1, and an incoming slot of 8 is put into OPTION_FILTERWHEEL_SLOT.
    /// </summary>
    public static Tcam OpenFilterWheel(string id, int bThrow, ref int slot)
    {
        Tcam cam = Open(id, bThrow);
        if (cam != null)
        {
            int iEFW = 0;
            int iSlot = 0;
            int iCorrupt = 1;
            if (cam.get_Option(Tcam.eOPTION.OPTION_FILTERWHEEL, out iEFW) && 0 != iEFW &&
                cam.get_Option(Tcam.eOPTION.OPTION_FILTERWHEEL_SLOT, out iSlot) && ValidateSlot(ref iSlot))
            {
                iCorrupt = 0;
                slot = iSlot;
            }
            if (0 != iCorrupt)
                cam.put_Option(Tcam.eOPTION.OPTION_FILTERWHEEL_SLOT, slot);
        }
        return cam;
    }

    /// <summary>
    /// Returns true if slot is in arrSlot. Otherwise it overwrites slot with defSlot and returns
    /// false, so the value is usable either way.
    /// </summary>
    public static bool ValidateSlot(ref int slot)
    {
        for (int i = 0; i < arrSlot.Length; i++)
        {
            if (arrSlot[i] == slot)
                return true;
        }
        slot = defSlot;
        return false;
    }

    public static int GetSlot(Profile profile, string driverId)
    {
        int slot = defSlot;
        // If parsing fails, TryParse leaves slot at 0, which ValidateSlot then turns into 7. Any
        // stored value other than 5, 7 or 8 is also turned into 7.
        int.TryParse(profile.GetValue(driverId, "Slot", "", defSlot.ToString()), out slot);
        ValidateSlot(ref slot);
        return slot;
    }

    private static void DeleteSubKey(string subKey, string guidValue)
    {
        // The doubled braces around {0} yield literal braces, e.g.
        // Software\Classes\CLSID\{guid}\InprocServer32.
        string s = string.Format(subKey, guidValue);
        using (RegistryKey k = Registry.LocalMachine.OpenSubKey(s))
        {
            if (k != null)
            {
                // Child keys named after any version other than the running assembly's are
                // deleted, and the current one is kept. Deletion errors are ignored so the
                // remaining keys are still tried.
                String curver = Assembly.GetExecutingAssembly().GetName().Version.ToString();
                String[] sks = k.GetSubKeyNames();
                for (int i = 0; i < sks.Length; ++i)
                {
                    if (!sks[i].Equals(curver))
                    {
                        try { Registry.LocalMachine.DeleteSubKeyTree(s + "\\" + sks[i]); }
                        catch (Exception) { }
                    }
                }
            }
        }
    }

    /// <summary>
    /// Registering only prunes stale version subkeys under InprocServer32, while unregistering
    /// removes the whole CLSID key. A 64-bit process also does the same under WOW6432Node.
    /// </summary>
    private static void DeleteReg(Type t, bool bRegister)
    {
        object[] attributes = t.GetCustomAttributes(false);
        for (int j = 0; j < attributes.Length; j++)
        {
            GuidAttribute g = attributes[j] as GuidAttribute;
            if (g != null)
            {
                if (bRegister)
                {
                    DeleteSubKey("Software\\Classes\\CLSID\\{{{0}}}\\InprocServer32", g.Value);
                    if (IntPtr.Size == 8)
                        DeleteSubKey("Software\\WOW6432Node\\Classes\\CLSID\\{{{0}}}\\InprocServer32", g.Value);
                }
                else
                {
                    try { Registry.LocalMachine.DeleteSubKeyTree(string.Format("Software\\Classes\\CLSID\\{{{0}}}", g.Value)); }
                    catch (Exception) { }
                    if (IntPtr.Size == 8)
                    {
                        try { Registry.LocalMachine.DeleteSubKeyTree(string.Format("Software\\WOW6432Node\\Classes\\CLSID\\{{{0}}}", g.Value)); }
                        catch (Exception) { }
                    }
                }
            }
        }
    }

    public static void RegUnregASCOM(bool bRegister, string deviceType, string driverId, string driverDesc, Type t)
    {
        using (Profile P = new Profile())
        {
            // DeviceType must be set before Register or Unregister. Unregistering a driver that is
            // not registered is tolerated, so removal can run more than once.
            P.DeviceType = deviceType;
            if (bRegister)
                P.Register(driverId, driverDesc);
            else
            {
                try { P.Unregister(driverId); }
                catch (ASCOM.Utilities.Exceptions.DriverNotRegisteredException) { }
            }
            DeleteReg(t, bRegister);
        }
    }
}
