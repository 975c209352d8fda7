/*
 * Holds a hardware counter that starts at zero, and imports the standard COM IClassFactory
 * interface by its well-known IID so COM class objects can be created and locked.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.Win32;

namespace ASCOM.MBox
{
    public class DeviceHardware
    {
        internal int count { get; set; }

    internal DeviceHardware()
        {
            count = 0;
        }
    }

    #region Migration Code 

    [ComImport]
    [ComVisible(false)]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [Guid("00000001-0000-0000-C000-000000000046")]
    public interface IClassFactory
    {
        /// <summary>
        /// Per COM convention, pUnkOuter is the aggregating outer object, riid names the requested
        /// interface, and ppvObject receives the interface pointer.
        /// </summary>
        void CreateInstance(System.IntPtr pUnkOuter, ref System.Guid riid, out System.IntPtr ppvObject);

        void LockServer(bool fLock);
    }

    #endregion
}
