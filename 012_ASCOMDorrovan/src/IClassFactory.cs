/*
 * Declares the standard COM IClassFactory interface under its well-known IID, for creating
 * instances and locking the server.
 */
using System;
using System.Runtime.InteropServices;

namespace ASCOM.Dorrovan
{
    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [Guid("00000001-0000-0000-C000-000000000046")]
    [ComVisible(false)]
    public interface IClassFactory
    {
        void CreateInstance(IntPtr pUnkOuter, ref Guid riid, out IntPtr ppvObject);
        void LockServer(bool fLock);
    }
}
