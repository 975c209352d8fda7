// Stand-in for the Bluetooth LE helper of 076 (TorlaRio), which runs on the Windows Runtime's Bluetooth LE API and
// can't run here: the members that DataProc calls, written from it. On Windows a device watcher reports the devices
// it finds, and the chosen device's GATT service takes the writes and sends its notifications as dashed hex
// ("4F-4B"). Windows Bluetooth LE isn't on this machine: the watcher finds no device, and none is connected.
using System.Threading.Tasks;
using Windows.Devices.Bluetooth;

namespace ASCOM.TorlaRio
{
    public enum MsgType
    {
        BLEData,
    }

    public class BluetoothLECode
    {
        public delegate void eventRun(MsgType type, string str, byte[] data = null);
        public delegate void DeviceWatcher_AddedChangedEvent(string mac, BluetoothLEDevice device);

#pragma warning disable CS0067 // raised by the Windows Bluetooth LE API only
        /// <summary>A notification of the connected device's characteristic.</summary>
        public event eventRun ValueChanged;
        /// <summary>A device that the watcher found.</summary>
        public event DeviceWatcher_AddedChangedEvent DeviceWatcher_AddedChanged;
#pragma warning restore CS0067

        public BluetoothLECode(string serviceUuid, string writeCharUuid, string notifyCharUuid) { }

        public void StartBleDeviceWatcher() { }

        public void StopBleDeviceWatcher() { }

        /// <summary>Connects the device with this id; no device is found here.</summary>
        public Task SelectDeviceFromIdAsync(string id) => Task.CompletedTask;

        /// <summary>Writes to the connected device; there is none.</summary>
        public void Write(byte[] data) { }
    }
}
