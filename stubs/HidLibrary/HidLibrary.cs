// Stand-in for HidLibrary (USB HID devices on Windows): the members that the Visual Basic focusers call, written
// from those callers. A device is a hidraw-like file in the folder $HID_DEVICES (else /tmp/hid), named by its
// vendor and product ids in hex, "04d8_f976" (a suffix tells several apart: "04d8_f976_2"): each write hands the
// device one output report, each read takes one input report, as written by the device. A stand-in device is
// linked there by socat, e.g.  socat pty,raw,echo=0,link=/tmp/hid/04d8_f976 EXEC:"mono bin/Devices.exe landatec 2"
using System;
using System.IO;
using System.Linq;

namespace HidLibrary
{
    public static class HidDevices
    {
        static string Folder => Environment.GetEnvironmentVariable("HID_DEVICES") is string f && f != "" ? f : "/tmp/hid";

        /// <summary>The devices present with these ids, in the order of their names.</summary>
        public static HidDevice[] Enumerate(int vendorId, int productId)
        {
            if (!Directory.Exists(Folder)) return new HidDevice[0];
            return Directory.GetFiles(Folder, $"{vendorId:x4}_{productId:x4}*").Where(File.Exists)
                .OrderBy(p => p, StringComparer.Ordinal).Select(p => new HidDevice(p)).ToArray();
        }
    }

    public class HidDevice
    {
        readonly string path;
        FileStream stream;

        internal HidDevice(string devicePath) { path = devicePath; }

        /// <summary>The device is still attached.</summary>
        public bool IsConnected => File.Exists(path);

        public void Open()
        {
            stream?.Dispose();
            stream = new FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1);
        }

        /// <summary>Sends one output report; throws IOException when the device has gone.</summary>
        public bool Write(byte[] data)
        {
            stream.Write(data, 0, data.Length);
            stream.Flush();
            return true;
        }

        /// <summary>Waits for the device's next input report.</summary>
        public HidDeviceData Read()
        {
            var buffer = new byte[64];
            int n = stream.Read(buffer, 0, buffer.Length);
            if (n <= 0) throw new IOException("The device " + path + " has gone.");
            return new HidDeviceData(buffer.Take(n).ToArray());
        }
    }

    public class HidDeviceData
    {
        public HidDeviceData(byte[] data) { Data = data; }

        public byte[] Data { get; }
    }
}
