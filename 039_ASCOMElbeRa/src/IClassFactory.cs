/*
 * Declares the standard COM IClassFactory interface under its fixed IID, so the server's class
 * factories can be registered with and called by COM.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.Remoting.Proxies;

namespace ASCOM.ElbeRa
{
    [ComVisible(false)]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [ComImport, Guid("00000001-0000-0000-C000-000000000046")]
    public interface IClassFactory
    {
        void CreateInstance(
            IntPtr pUnkOuter,
            ref Guid riid,
            out IntPtr ppvObject);

        void LockServer(bool fLock);
    }
}
