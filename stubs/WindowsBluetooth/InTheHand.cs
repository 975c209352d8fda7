// Stand-in for 32feet.NET (InTheHand.Net.Personal), which no registry here serves: the primary Bluetooth radio that
// 076 asks for before it searches or connects. The Windows Bluetooth stack that it reports on isn't on this machine.
namespace InTheHand.Net.Bluetooth
{
    public class BluetoothRadio
    {
        /// <summary>The machine's first Bluetooth radio, or null when it has none: here, none.</summary>
        public static BluetoothRadio PrimaryRadio => null;
    }
}

namespace InTheHand.Net { internal static class NamespaceMarker { } }
namespace InTheHand.Net.Sockets { internal static class NamespaceMarker { } }
namespace InTheHand.Net.Bluetooth.AttributeIds { internal static class NamespaceMarker { } }
