using System.Collections.Generic;

namespace HidLibrary
{
    /// <summary>
    /// Finds HID devices by path, by vendor id or by vendor and product ids, and tells whether a
    /// path is connected.
    /// </summary>
    internal interface IHidEnumerator
    {
        bool IsConnected(string devicePath);
        IHidDevice GetDevice(string devicePath);
        IEnumerable<IHidDevice> Enumerate();
        IEnumerable<IHidDevice> Enumerate(string devicePath);
        IEnumerable<IHidDevice> Enumerate(int vendorId, params int[] productIds);
        IEnumerable<IHidDevice> Enumerate(int vendorId);
    }
}
