/*
 * Declares the standard COM IClassFactory interface so a local server can create objects for COM
 * clients and keep itself loaded.
 */
namespace ASCOM.LocalServer
{
    using System;
    using System.Runtime.InteropServices;

    [ComImport]
    [ComVisible(false)]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [Guid("00000001-0000-0000-C000-000000000046")]
    public interface IClassFactory
    {
        void CreateInstance(IntPtr pUnkOuter, ref Guid riid, out IntPtr ppvObject);

        void LockServer(bool fLock);
    }
}
