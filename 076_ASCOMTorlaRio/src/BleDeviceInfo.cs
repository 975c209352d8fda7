/*
 * Plain holder for a Bluetooth LE device's MAC address, name and device object.
 */
using ASCOM.Astrometry;
using ASCOM.DeviceInterface;

namespace ASCOM.TorlaRio
{
    public class BleDeviceInfo
    {
        public string Mac { get; set; }
        public string DeviceName { get; set; }
        public Windows.Devices.Bluetooth.BluetoothLEDevice DeviceInfo { get; set; }
    }
}
