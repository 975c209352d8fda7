using System;
using System.Runtime.InteropServices;
using Microsoft.Win32.SafeHandles;

namespace ASCOM.PerfectStar
{
    /// <summary>
    /// The HID class driver's calls (hid.dll) that PSUSB makes: a device's attributes, serial number,
    /// capabilities, input buffers and queue, and one report written or read through its file handles.
    /// </summary>
    internal class Hid
    {
        private const int HIDP_STATUS_SUCCESS = 0x110000;

        [StructLayout(LayoutKind.Sequential)]
        internal struct HIDD_ATTRIBUTES
        {
            internal int    Size;
            internal ushort VendorID;
            internal ushort ProductID;
            internal ushort VersionNumber;
        }

        /// <summary>
        /// HIDP_CAPS: the members read here; the reserved words and counts that follow them fill its 64 bytes.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Size = 64)]
        internal struct HIDP_CAPS
        {
            internal ushort Usage;
            internal ushort UsagePage;
            internal ushort InputReportByteLength;
            internal ushort OutputReportByteLength;
            internal ushort FeatureReportByteLength;
        }

        internal HIDD_ATTRIBUTES    DeviceAttributes;
        internal HIDP_CAPS          Capabilities;

        [DllImport("hid.dll")]
        internal static extern void HidD_GetHidGuid(ref Guid HidGuid);

        [DllImport("hid.dll")]
        [return: MarshalAs(UnmanagedType.U1)]
        internal static extern bool HidD_GetAttributes(SafeFileHandle HidDeviceObject, ref HIDD_ATTRIBUTES Attributes);

        [DllImport("hid.dll")]
        [return: MarshalAs(UnmanagedType.U1)]
        private static extern bool HidD_SetNumInputBuffers(SafeFileHandle HidDeviceObject, int NumberBuffers);

        [DllImport("hid.dll")]
        [return: MarshalAs(UnmanagedType.U1)]
        private static extern bool HidD_GetSerialNumberString(SafeFileHandle HidDeviceObject, byte[] Buffer, int BufferLength);

        [DllImport("hid.dll")]
        [return: MarshalAs(UnmanagedType.U1)]
        private static extern bool HidD_GetPreparsedData(SafeFileHandle HidDeviceObject, ref IntPtr PreparsedData);

        [DllImport("hid.dll")]
        private static extern int HidP_GetCaps(IntPtr PreparsedData, ref HIDP_CAPS Capabilities);

        [DllImport("hid.dll")]
        [return: MarshalAs(UnmanagedType.U1)]
        private static extern bool HidD_FreePreparsedData(IntPtr PreparsedData);

        [DllImport("hid.dll")]
        [return: MarshalAs(UnmanagedType.U1)]
        private static extern bool HidD_FlushQueue(SafeFileHandle HidDeviceObject);

        /// <summary>How many input reports the driver keeps for the device until they are read.</summary>
        internal bool SetNumberOfInputBuffers(SafeFileHandle hidHandle, int numberBuffers)
        {
            return HidD_SetNumInputBuffers(hidHandle, numberBuffers);
        }

        /// <summary>The device's serial number string, empty when it has none.</summary>
        internal string GetDeviceSerialNumber(SafeFileHandle hidHandle)
        {
            byte[] buffer = new byte[256];
            if (!HidD_GetSerialNumberString(hidHandle, buffer, buffer.Length))
                return string.Empty;
            return System.Text.Encoding.Unicode.GetString(buffer).Split('\0')[0];
        }

        /// <summary>The report lengths and top-level usage that the device's report descriptor gives.</summary>
        internal HIDP_CAPS GetDeviceCapabilities(SafeFileHandle hidHandle)
        {
            IntPtr preparsedData = IntPtr.Zero;
            HIDP_CAPS capabilities = new HIDP_CAPS();
            if (HidD_GetPreparsedData(hidHandle, ref preparsedData))
            {
                if (HidP_GetCaps(preparsedData, ref capabilities) != HIDP_STATUS_SUCCESS)
                    capabilities = new HIDP_CAPS();
                HidD_FreePreparsedData(preparsedData);
            }
            return capabilities;
        }

        /// <summary>The top-level collection's usage page and usage, as text.</summary>
        internal string GetHidUsage(HIDP_CAPS capabilities)
        {
            return string.Format("usage page {0:X4}, usage {1:X4}", capabilities.UsagePage, capabilities.Usage);
        }

        /// <summary>Drops the input reports that wait unread.</summary>
        internal bool FlushQueue(SafeFileHandle hidHandle)
        {
            return HidD_FlushQueue(hidHandle);
        }

        /// <summary>Writes one output report, report ID first.</summary>
        internal class OutputReportViaInterruptTransfer
        {
            internal bool Write(byte[] outputReportBuffer, SafeFileHandle writeHandle)
            {
                int numberOfBytesWritten = 0;
                return FileIO.WriteFile(writeHandle, outputReportBuffer, outputReportBuffer.Length, ref numberOfBytesWritten, IntPtr.Zero)
                    && numberOfBytesWritten == outputReportBuffer.Length;
            }
        }

        /// <summary>
        /// Reads one input report, report ID first, waiting until it is whole. A device that can no longer be read
        /// is no longer detected.
        /// </summary>
        internal class InputReportViaInterruptTransfer
        {
            internal void Read(SafeFileHandle hidHandle, SafeFileHandle readHandle, SafeFileHandle writeHandle, ref bool myDeviceDetected, ref byte[] inputReportBuffer, ref bool success)
            {
                byte[] part = new byte[inputReportBuffer.Length];
                int got = 0, numberOfBytesRead = 0;
                while (got < inputReportBuffer.Length
                    && FileIO.ReadFile(readHandle, part, inputReportBuffer.Length - got, ref numberOfBytesRead, IntPtr.Zero)
                    && numberOfBytesRead > 0)
                {
                    Array.Copy(part, 0, inputReportBuffer, got, numberOfBytesRead);
                    got += numberOfBytesRead;
                }
                success = got == inputReportBuffer.Length;
                if (!success)
                    myDeviceDetected = false;
            }
        }
    }
}
