using System;

namespace HidLibrary
{
    internal delegate void ReadCallback(HidDeviceData data);
    internal delegate void ReadReportCallback(HidReport report);
    internal delegate void WriteCallback(bool success);

    internal enum DeviceMode
    {
        NonOverlapped = 0,
        Overlapped = 1
    }

    /// <summary>
    /// Exclusive is 0, so it means no sharing; ShareRead | ShareWrite gives 3.
    /// </summary>
    [Flags]
    internal enum ShareMode
    {
        Exclusive = 0,
        ShareRead = 1,
        ShareWrite = 2
    }

    /// <summary>
    /// A HID device's handle and descriptive data, opening and closing with a chosen device and
    /// share mode, and reads and writes of raw data and reports. The reads and writes come in
    /// blocking, timeout-bounded and callback-based forms, along with feature, input and output
    /// report calls. The callback delegates above deliver read data, a read report or a write
    /// success flag.
    /// </summary>
    internal interface IHidDevice : IDisposable
    {
        IntPtr Handle { get; }
        bool IsOpen { get; }
        string Description { get; }
        HidDeviceCapabilities Capabilities { get; }
        HidDeviceAttributes Attributes { get; }
        string DevicePath { get; }

        void OpenDevice();
        void OpenDevice(DeviceMode deviceMode, ShareMode shareMode);
        void CloseDevice();

        HidDeviceData Read();
        void Read(ReadCallback callback);
        HidDeviceData Read(int timeout);
        void ReadReport(ReadReportCallback callback);
        HidReport ReadReport(int timeout);
        HidReport ReadReport();
        /// <summary>
        /// The result tells success, and the report id defaults to 0 when not given.
        /// </summary>
        Boolean ReadFeatureData(out byte[] data, byte reportId = 0);
        Boolean SetOutputReport(byte[] data);
        HidDeviceData GetInputReport(byte reportID);


        void Write(byte[] data, WriteCallback callback);
        bool Write(byte[] data);
        bool Write(byte[] data, int timeout);
        void WriteReport(HidReport report, WriteCallback callback);
        bool WriteReport(HidReport report);
        bool WriteReport(HidReport report, int timeout);
        HidReport CreateReport();
        bool WriteFeatureData(byte[] data);
    }
}
