// Stand-in for the Windows Runtime types (Windows SDK contracts) that 076 names: a Bluetooth LE device as the device
// watcher reports it, and the buffer type a search window field is declared with. The other namespaces are imported
// by 076's files without a type of theirs being used; a namespace exists only through a type in it.
namespace Windows.Devices.Bluetooth
{
    /// <summary>A Bluetooth LE device found by the watcher: its id (the address 076 connects to) and its name.</summary>
    public class BluetoothLEDevice
    {
        public string DeviceId { get; }
        public string Name { get; }
    }
}

namespace Windows.Storage.Streams
{
    public interface IBuffer { }
}

namespace Windows.Devices.Bluetooth.Advertisement { internal static class NamespaceMarker { } }
namespace Windows.Devices.Bluetooth.GenericAttributeProfile { internal static class NamespaceMarker { } }
namespace Windows.Devices.Enumeration { internal static class NamespaceMarker { } }
namespace Windows.Devices.Radios { internal static class NamespaceMarker { } }
namespace Windows.Security.Cryptography { internal static class NamespaceMarker { } }
namespace Windows.UI.Notifications { internal static class NamespaceMarker { } }
