/*
 * Imports the native COM class-factory interface by its fixed IID; because it derives from
 * IUnknown, the declared method order must match the native vtable.
 */
using System;
using System.Security;
using System.Runtime.InteropServices;

namespace ASCOM.PyxisAG
{
    // IID_IClassFactory = {00000001-0000-0000-C000-000000000046}
    [ComImportAttribute()]
    [GuidAttribute("00000001-0000-0000-C000-000000000046")]
    [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]
    [ComVisible(false)]
    public interface IClassFactory
    {
        /// <summary>
        /// Under COM rules, ppvObject receives the new object's pointer for the interface riid, and
        /// pUnkOuter is used for aggregation.
        /// </summary>
        void CreateInstance(IntPtr pUnkOuter, ref Guid riid, out IntPtr ppvObject);

        /// <summary>
        /// Under COM rules, true keeps the server loaded and false releases that lock.
        /// </summary>
        void LockServer(bool fLock);
    }
} // end namespace
