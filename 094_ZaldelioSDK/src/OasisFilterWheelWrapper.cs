/*
 * Wraps the native filter wheel library so managed code can call it. Each export is imported twice
 * under one entry point name, once from the 32-bit library and once from the 64-bit one. Every
 * public instance method forwards to one of the pair, chosen by the process bitness recorded in
 * the constructor. Scan yields the integer ids that every per-device method takes. Text crosses
 * the boundary as fixed-size, zero-padded byte buffers: getters allocate one byte more than the
 * name length and trim trailing zeros, while setters first reject characters outside a printable
 * ASCII range and then truncate to fit. Most results come back as AOReturn codes, which
 * ErrorCodeToString turns into messages, and GetInfo and the parameterless GetSDKVersion combine
 * several calls into one summary value.
 */
using System;

namespace Zaldelio.SDK
{
    public class OasisFilterWheelWrapper
    {
        public const int OFW_API_VERSION = 1;   // API version
        /// <summary>
        /// Sizes the id buffer that Scan hands to the native scan, so one call can receive at most
        /// this many ids.
        /// </summary>
        public const int OFW_MAX_NUM = 32;      // supported maximum OFW number in one application
        public const int OFW_VERSION_LEN = 32;  // OFWVerson structure version buffer length
        /// <summary>
        /// Name getters allocate OFW_NAME_LEN + 1 bytes, which is 33, so even a full 32-character
        /// name is followed by a zero byte. Name setters copy at most 32 bytes into such a buffer.
        /// </summary>
        public const int OFW_NAME_LEN = 32;     // OFWInfo, OFWConfig structures friendly name and Bluetooth device name buffer length
        /// <summary>
        /// Slot names use buffers of 16 + 1 = 17 bytes in GetSlotName and SetSlotName, following
        /// the same termination rule as the longer names.
        /// </summary>
        public const int OFW_SLOT_NAME_LEN = 16; // slot name buffer length
        /// <summary>
        /// The mask bits combine to select several fields at once. For example, MASK_SPEED |
        /// MASK_TURBO is 1 | 8 = 9, which marks speed and turbo and leaves autorun and Bluetooth
        /// unmarked. MASK_ALL sets every bit.
        /// </summary>
        public const uint MASK_SPEED = 1U << 0; // OFWConfig maks value for speed field
        public const uint MASK_AUTORUN = 1U << 1; // OFWConfig maks value for autorun field
        public const uint MASK_BLUETOOTH = 1U << 2; // OFWConfig maks value for autorun blutooth on field
        public const uint MASK_TURBO = 1U << 3; // OFWConfig maks value for turbo field
        public const uint MASK_ALL = 0xffffffff;

        /// <summary>
        /// These are compared with OFWStatus.filterStatus, which is an int. C# promotes both sides
        /// of an int-to-uint comparison to long, so the comparison works without a cast.
        /// </summary>
        public const uint STATUS_IDLE = 0;  // OFWStatus maks value for filterStatus field
        public const uint STATUS_MOVING = 1;  // OFWStatus maks value for filterStatus field
        public const uint STATUS_CALIBRATING = 2; // OFWStatus maks value for filterStatus field
        public const uint STATUS_BENCHMARKING = 3;  // OFWStatus maks value for filterStatus field

        /// <summary>
        /// Calibrate takes its mode as an int, and C# has no implicit constant conversion from uint
        /// to int, so these need an explicit cast, as in Calibrate(id, (int)CALIBRATE_MODE_QUICK).
        /// </summary>
        public const uint CALIBRATE_MODE_QUICK = 0; // OFWCalibrate() calibration mode, quick calibration
        public const uint CALIBRATE_MODE_COMPLETE = 1;  // OFWCalibrate() calibration mode, complete calibration
        public const uint CALIBRATE_MODE_BENCHMARK = 2; // OFWCalibrate() calibration mode, complete calibration, also measeure filter focus offset

        // API Return value.
        public enum AOReturn
        {
            /// <summary>
            /// Values 0 to 13 run consecutively and match the first fourteen entries of errString
            /// in order, which is what lets ErrorCodeToString use the numeric code directly as an
            /// index.
            /// </summary>
            AO_SUCCESS = 0,  // Performed Successfully.
            AO_ERROR_INVALID_ID,  // Invalid ID used as a parameter.
            AO_ERROR_INVALID_PARAMETER,  // Invalid parameter passed to API Function.
            AO_ERROR_INVALID_STATE,  // Static object is in an invalid state to perform request.
            AO_ERROR_BUFFER_TOO_SMALL,  // Buffer provided is not large enough.
            AO_ERROR_COMMUNICATION,  // Communication failed
            AO_ERROR_TIMEOUT, // Device timeout
            AO_ERROR_BUSY, // Device is busy
            AO_ERROR_NULL_POINTER, // The pointer is null, used as a parameter
            AO_ERROR_OUT_OF_RESOURCE, // Out of resource
            AO_ERROR_NOT_IMPLEMENTED, // Function not implemented
            AO_ERROR_FAULT,  // internal error
            AO_ERROR_INVALID_SIZE,  // size error
            AO_ERROR_INVALID_VERSION,  // version error
            /// <summary>
            /// At 0x40, or 64, this value lies past the end of errString, so ErrorCodeToString
            /// reaches its message only by clamping to the last entry.
            /// </summary>
            AO_ERROR_UNKNOWN = 0x40 // Unknown error.,
        }

        // Boolean value.
        public enum AOBool
        {
            // To return Boolean values; FALSE.
            AO_FALSE = 0,
            AO_TRUE = 1,
        }

        // OFW protocal, hardware and firmware version
        public struct OFWVersion
        {
            /// <summary>
            /// The struct keeps the default sequential layout, so in marshalled form these three
            /// 32-bit fields come first, in declaration order, followed by the build bytes.
            /// </summary>
            public UInt32 protocal;
            public UInt32 hardware;
            public UInt32 firmware;
            /// <summary>
            /// Marshalled as 24 bytes stored inline in the structure rather than as a pointer. When
            /// GetVersion returns, the marshaller creates a 24-element array from those bytes.
            /// </summary>
            [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst = 24,
                ArraySubType = System.Runtime.InteropServices.UnmanagedType.U1)]
            public byte[] built;
        }

        // OFW product model, serail number, friendly Bluetooth device name, version. This data is constant after device is fabricated.
        public struct OFWInfo
        {
            /// <summary>
            /// OFWInfo is never passed to native code here. GetInfo fills it field by field, so its
            /// managed strings need no marshalling attributes, and id is simply the value passed to
            /// GetInfo.
            /// </summary>
            public int id;
            public string productModel;
            public string serialNumber;
            public string friendlyName;
            public OFWVersion version;
            public int slotNum;
        };

        // OFW configuration, modify when using OFWSetConfig().
        public struct OFWConfig
        {
            public UInt32 mask;     // indicate which member value needs to change
            public int speed;       // low high
            public int autorun;     // on or off
            public int bluetoothOn;         // on or off
            public int turbo;               // on or off
        };

        // OFW status
        public struct OFWStatus
        {
            public int temperature;      // unit Celsius
            /// <summary>
            /// Besides 0 and 1, the STATUS_ constants above also define 2 and 3 for this field.
            /// </summary>
            public int filterStatus;     // 1: Moving, 0: Idle
            public int filterPosition;   // current position
        };

        /// <summary>
        /// Filled by GetCalibrateData. Every member is a 32-bit int or a fixed four-element int
        /// array, so the marshalled form is eleven consecutive 32-bit integers with no padding.
        /// </summary>
        public struct OFWCalibrateData
        {
            public int index;    // calibration filter index
            public int active;   // 1: active, 0: inactive
            public int temperature; // unit Celsius
            /// <summary>
            /// low and high are each stored inline as four 32-bit ints, and the marshaller
            /// allocates a four-element array for each when the call returns.
            /// </summary>
            [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst = 4,
                ArraySubType = System.Runtime.InteropServices.UnmanagedType.I4)]
            public int[] low;
            [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst = 4,
                ArraySubType = System.Runtime.InteropServices.UnmanagedType.I4)]
            public int[] high;
        };

        /// <summary>
        /// Each native export is declared twice: this one binds the 32-bit library by its own name,
        /// and the next binds the 64-bit library through EntryPoint under a managed name ending in
        /// 64. P/Invoke loads a library only when one of its functions is first called, so routing
        /// every call through the x64 flag keeps a process on the library that matches its bitness.
        /// All imports use Cdecl.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWScan(out int number, int[] ids);
        /// <summary>
        /// The caller allocates ids. Scan treats number as the count of leading entries in ids that
        /// are valid.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWScan", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWScan64(out int number, int[] ids);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWOpen(int id);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWOpen", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWOpen64(int id);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWClose(int id);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWClose", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWClose64(int id);

        /// <summary>
        /// The text functions take a raw byte array. Because byte is blittable, the array is pinned
        /// and the native side reads or writes it in place, which is how the getters receive their
        /// text.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetProductModel(int id, byte[] model);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWGetProductModel", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetProductModel64(int id, byte[] model);

        /// <summary>
        /// Declaring version as out lets the marshaller build the struct, including its inline
        /// build array, from whatever the native call writes.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetVersion(int id, out OFWVersion version);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWGetVersion", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetVersion64(int id, out OFWVersion version);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetSerialNumber(int id, byte[] sn);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWGetSerialNumber", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetSerialNumber64(int id, byte[] sn);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetFriendlyName(int id, byte[] name);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWGetFriendlyName", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetFriendlyName64(int id, byte[] name);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWSetFriendlyName(int id, byte[] name);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWSetFriendlyName", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWSetFriendlyName64(int id, byte[] name);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetBluetoothName(int id, byte[] name);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWGetBluetoothName", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetBluetoothName64(int id, byte[] name);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWSetBluetoothName(int id, byte[] name);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWSetBluetoothName", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWSetBluetoothName64(int id, byte[] name);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetConfig(int id, out OFWConfig config);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWGetConfig", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetConfig64(int id, out OFWConfig config);

        /// <summary>
        /// SetConfig passes config by ref, whereas GetConfig uses out. The native call therefore
        /// receives the caller's current field values, including mask.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWSetConfig(int id, ref OFWConfig config);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWSetConfig", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWSetConfig64(int id, ref OFWConfig config);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetStatus(int id, out OFWStatus status);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWGetStatus", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetStatus64(int id, out OFWStatus status);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWFactoryReset(int id);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWFactoryReset", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWFactoryReset64(int id);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetSlotNum(int id, out int num);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWGetSlotNum", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetSlotNum64(int id, out int num);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetSlotName(int id, int slot, byte[] name);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWGetSlotName", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetSlotName64(int id, int slot, byte[] name);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWSetSlotName(int id, int slot, byte[] name);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWSetSlotName", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWSetSlotName64(int id, int slot, byte[] name);

        /// <summary>
        /// These take a count plus a caller-supplied int array. The public wrappers below pass both
        /// through unchanged.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetFocusOffset(int id, int num, int[] offset);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWGetFocusOffset", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetFocusOffset64(int id, int num, int[] offset);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWSetFocusOffset(int id, int num, int[] offset);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWSetFocusOffset", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWSetFocusOffset64(int id, int num, int[] offset);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetColor(int id, int num, int[] color);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWGetColor", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetColor64(int id, int num, int[] color);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWSetColor(int id, int num, int[] color);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWSetColor", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWSetColor64(int id, int num, int[] color);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWSetPosition(int id, int position);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWSetPosition", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWSetPosition64(int id, int position);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWCalibrate(int id, int mode);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWCalibrate", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWCalibrate64(int id, int mode);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetCalibrateData(int id, out OFWCalibrateData calibrate);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWGetCalibrateData", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetCalibrateData64(int id, out OFWCalibrateData calibrate);

        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWUpgrade(int id);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWUpgrade", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWUpgrade64(int id);

        /// <summary>
        /// The image bytes travel with an explicit length, because a native function that receives
        /// only a pointer has no other way to learn the array size.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWFirmwareUpgrade(int id, byte[] buf, int len);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWFirmwareUpgrade", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWFirmwareUpgrade64(int id, byte[] buf, int len);

        /// <summary>
        /// Writes the SDK version text into the caller's buffer. The parameterless GetSDKVersion
        /// gives it OFW_VERSION_LEN bytes.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetSDKVersion(byte[] version);
        [System.Runtime.InteropServices.DllImport("OasisFilterWheel64.dll", EntryPoint = "OFWGetSDKVersion", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
        private static extern OasisFilterWheelWrapper.AOReturn OFWGetSDKVersion64(byte[] version);

        //########################################################################################################
        // The error code strings.
        //
        // Put here instead of the form's resource file.
        public static String[] errString = { "Success",
                                              "Invalid ID",
                                              "Invalid parameter",
                                              "Invalid state",
                                              "Buffer too small",
                                              "Communication failed",
                                              "Timeout",
                                              "Device is busy",
                                              "Null pointer",
                                              "Out of resource",
                                              "Not implemented",
                                              "Fault error",
                                              "Invalid size",
                                              "Invalid version",
                                              "Unknown error"
                                           };

        //########################################################################################################
        // Convert the error code to a string.
        public static String ErrorCodeToString(AOReturn ret)
        {
            // Casting the enum yields its numeric code, which doubles as the index into errString.
            // For example, AO_ERROR_TIMEOUT is 6 and maps to "Timeout".
            int index = (int)ret;
            // Codes outside the table, including negative values and AO_ERROR_UNKNOWN at 64, clamp
            // to the last entry. So 64 returns "Unknown error" instead of throwing
            // IndexOutOfRangeException.
            if (index < 0 || index >= errString.Length)
                index = errString.Length - 1;
            return errString[index];
        }

        // remember what bit we are
        private bool x64;

        //########################################################################################################
        // Class constructor: Deal with 32 bit /64 bit issue.
        public OasisFilterWheelWrapper()
        {
            // IntPtr.Size is 8 in a 64-bit process and 4 in a 32-bit one. The flag is set once
            // here, and every forwarding method reads it to pick the import ending in 64 when it
            // is true.
            x64 = IntPtr.Size == 8; // According to Microsoft, IntPtr is guaranteed to produce the right number in all cases.
        }

        /// <summary>
        /// Returns the ids of the devices found, in an array exactly as long as the count the
        /// native scan reports.
        /// </summary>
        public int[] Scan()
        {
            int num;
            // The native call writes into this fixed buffer of OFW_MAX_NUM entries, because it
            // cannot allocate a managed array of the right size itself.
            int[] ids = new int[OFW_MAX_NUM];
            var ret = x64 ? OFWScan64(out num, ids) : OFWScan(out num, ids);
            // On any failure the count is forced to zero, so callers get an empty array rather
            // than null or leftover entries.
            if (ret != AOReturn.AO_SUCCESS)
                num = 0;

            // Copying only the first num entries drops the unused tail. With 3 devices found, ids
            // holds 32 slots and ids2 receives slots 0 to 2.
            int [] ids2 = new int[num];
            System.Array.Copy(ids, ids2, num);
            return ids2;
        }

        /// <summary>
        /// Builds an OFWInfo from several per-device calls on the same id. Every field is assigned,
        /// because C# requires an out parameter to be definitely assigned before the method
        /// returns.
        /// </summary>
        public AOReturn GetInfo(int id, out OFWInfo info)
        {
            AOReturn ret;

            info.id = id;
            // The string getters signal failure by returning an empty string, so an empty field
            // here means that particular query did not succeed.
            info.productModel = GetProductModel(id);
            info.serialNumber = GetSerialNumber(id);
            info.friendlyName = GetFriendlyName(id);

            // C# allows a field of an out struct variable to be passed as an out argument, so the
            // version and slot count are written straight into the struct's fields.
            ret = GetVersion(id, out info.version);
            ret = GetSlotNum(id, out info.slotNum);

            return AOReturn.AO_SUCCESS;
        }

        /// <summary>
        /// Forwards to the import that matches the process bitness. Open and Close take an id of
        /// the kind that Scan returns.
        /// </summary>
        public AOReturn Open(int id)
        {
            if (!x64)
                return OFWOpen(id);
            else
                return OFWOpen64(id);
        }

        public AOReturn Close(int id)
        {
            if (!x64)
                return OFWClose(id);
            else
                return OFWClose64(id);
        }

        /// <summary>
        /// Reads the model text into a zero-filled 33-byte buffer and converts it using the
        /// process's default encoding.
        /// </summary>
        public string GetProductModel(int id)
        {
            AOReturn ret;

            byte[] model = new byte[OFW_NAME_LEN + 1];
            if (!x64)
                ret = OFWGetProductModel(id, model);
            else
                ret = OFWGetProductModel64(id, model);
            // A failed call gives the caller an empty string but no error code. To learn the
            // reason, a caller must use a method that returns AOReturn.
            if (ret != AOReturn.AO_SUCCESS)
                return "";

            // TrimEnd strips the zero padding after the text, so a 10-character model comes back
            // as a 10-character string rather than 33 characters ending in nulls.
            return System.Text.Encoding.Default.GetString(model).TrimEnd('\0');
        }

        /// <summary>
        /// Unlike the string getters, this returns the status code and leaves the caller to decide
        /// whether the filled version can be used.
        /// </summary>
        public AOReturn GetVersion(int id, out OFWVersion version)
        {
            if (!x64)
                return OFWGetVersion(id, out version);
            else
                return OFWGetVersion64(id, out version);
        }

        /// <summary>
        /// Applies the same buffer size, empty-on-failure rule and trimming as GetProductModel,
        /// here for the serial number.
        /// </summary>
        public string GetSerialNumber(int id)
        {
            AOReturn ret;

            byte[] sn = new byte[OFW_NAME_LEN + 1];
            if (!x64)
                ret = OFWGetSerialNumber(id, sn);
            else
                ret = OFWGetSerialNumber64(id, sn);
            if (ret != AOReturn.AO_SUCCESS)
                return "";

            return System.Text.Encoding.Default.GetString(sn).TrimEnd('\0');
        }

        /// <summary>
        /// Follows the same pattern for the friendly name. An empty result can mean either a failed
        /// call or a name that is actually empty.
        /// </summary>
        public string GetFriendlyName(int id)
        {
            AOReturn ret;

            byte[] name = new byte[OFW_NAME_LEN + 1];
            if (!x64)
                ret = OFWGetFriendlyName(id, name);
            else
                ret = OFWGetFriendlyName64(id, name);
            if (ret != AOReturn.AO_SUCCESS)
                return "";

            return System.Text.Encoding.Default.GetString(name).TrimEnd('\0');
        }

        /// <summary>
        /// Validates the name before any native call. Every character must lie in 32..126, the
        /// printable ASCII range including space. So "Scope Wheel" is accepted, while a name
        /// containing a tab or an accented letter returns AO_ERROR_INVALID_PARAMETER. A null name
        /// throws at name.Length.
        /// </summary>
        public AOReturn SetFriendlyName(int id, string name)
        {
            for (int i=0; i<name.Length; ++i)
            {
                if (name[i] < 32 || name[i] > 126 )
                {
                    return AOReturn.AO_ERROR_INVALID_PARAMETER;
                }
            }

            byte[] nameBuf = new byte[OFW_NAME_LEN + 1];
            // Validation has already limited the text to ASCII, so this encoding produces exactly
            // one byte per character.
            var bytes = System.Text.Encoding.ASCII.GetBytes(name);

            System.Array.Clear(nameBuf, 0, nameBuf.Length);
            // At most 32 bytes are copied, so byte 32 of the 33-byte buffer stays zero as a
            // terminator. A 40-character name is cut to its first 32 characters without any error.
            System.Array.Copy(bytes, nameBuf, bytes.Length > OFW_NAME_LEN ? OFW_NAME_LEN : bytes.Length);

            if (!x64)
                return OFWSetFriendlyName(id, nameBuf);
            else
                return OFWSetFriendlyName64(id, nameBuf);
        }

        /// <summary>
        /// Reads the Bluetooth name using the same 33-byte buffer and empty-on-failure rule as the
        /// other name getters.
        /// </summary>
        public String GetBluetoothName(int id)
        {
            AOReturn ret;

            byte[] name = new byte[OFW_NAME_LEN + 1];
            if (!x64)
                ret = OFWGetBluetoothName(id, name);
            else
                ret = OFWGetBluetoothName64(id, name);
            if (ret != AOReturn.AO_SUCCESS)
                return "";

            return System.Text.Encoding.Default.GetString(name).TrimEnd('\0');
        }

        /// <summary>
        /// Stricter than SetFriendlyName: the allowed range starts at 33, so space is rejected, and
        /// commas are rejected as well. "Scope Wheel" fails here, while "Scope_Wheel" passes.
        /// </summary>
        public AOReturn SetBluetoothName(int id, String name)
        {
            for (int i = 0; i < name.Length; ++i)
            {
                if (name[i] < 33 || name[i] > 126 || name[i] == ',')
                {
                    return AOReturn.AO_ERROR_INVALID_PARAMETER;
                }
            }

            byte[] nameBuf = new byte[OFW_NAME_LEN + 1];

            var bytes = System.Text.Encoding.ASCII.GetBytes(name);

            System.Array.Clear(nameBuf, 0, nameBuf.Length);
            // Truncation and termination work as in SetFriendlyName: up to 32 bytes are copied,
            // and the final byte stays zero.
            System.Array.Copy(bytes, nameBuf, bytes.Length > OFW_NAME_LEN ? OFW_NAME_LEN : bytes.Length);

            if (!x64)
                return OFWSetBluetoothName(id, nameBuf);
            else
                return OFWSetBluetoothName64(id, nameBuf);
        }

        /// <summary>
        /// Forwards to the import matching the process bitness, and the marshaller fills config
        /// when the call returns.
        /// </summary>
        public AOReturn GetConfig(int id, out OFWConfig config)
        {
            if (!x64)
                return OFWGetConfig(id, out config);
            else
                return OFWGetConfig64(id, out config);
        }

        /// <summary>
        /// config is passed by reference, so the native call reads the caller's mask and values
        /// directly. mask selects which fields apply, as the OFWConfig.mask comment describes; for
        /// example, MASK_SPEED alone targets only speed.
        /// </summary>
        public AOReturn SetConfig(int id, ref OFWConfig config)
        {
            if (!x64)
                return OFWSetConfig(id, ref config);
            else
                return OFWSetConfig64(id, ref config);
        }

        /// <summary>
        /// Returns temperature, filter state and position together. Compare filterStatus with the
        /// STATUS_ constants to interpret it.
        /// </summary>
        public AOReturn GetStatus(int id, out OFWStatus status)
        {
            if (!x64)
                return OFWGetStatus(id, out status);
            else
                return OFWGetStatus64(id, out status);
        }

        /// <summary>
        /// The class keeps no per-device state, only the bitness flag, so nothing on the managed
        /// side needs resetting along with the device.
        /// </summary>
        public AOReturn FactoryReset(int id)
        {
            if (!x64)
                return OFWFactoryReset(id);
            else
                return OFWFactoryReset64(id);
        }

        /// <summary>
        /// Forwards the slot-count query. GetInfo also calls this to fill OFWInfo.slotNum.
        /// </summary>
        public AOReturn GetSlotNum(int id, out int num)
        {
            if (!x64)
                return OFWGetSlotNum(id, out num);
            else
                return OFWGetSlotNum64(id, out num);
        }

        /// <summary>
        /// Unlike the other name getters, this returns the status code and delivers the text
        /// through slotName. slotName is assigned on every path: empty on failure, trimmed text on
        /// success.
        /// </summary>
        public AOReturn GetSlotName(int id, int slot, out string slotName)
        {
            AOReturn ret;
            // 17 bytes, which holds up to 16 characters plus a terminating zero.
            byte[] name = new byte[OFW_SLOT_NAME_LEN + 1];

            if (!x64)
                ret = OFWGetSlotName(id, slot, name);
            else
                ret = OFWGetSlotName64(id, slot, name);

            if (ret != AOReturn.AO_SUCCESS)
                slotName = "";
            else
                slotName = System.Text.Encoding.Default.GetString(name).TrimEnd('\0');

            return ret;
        }

        /// <summary>
        /// Uses the Bluetooth character rule (33..126, no comma) but a 16-byte limit. A
        /// 20-character name keeps its first 16 characters, and the 17th byte stays zero.
        /// </summary>
        public AOReturn SetSlotName(int id, int slot, string name)
        {
            for (int i=0; i<name.Length; ++i)
            {
                if (name[i] < 33 || name[i] > 126 || name[i] == ',')
                {
                    return AOReturn.AO_ERROR_INVALID_PARAMETER;
                }
            }

            byte[] nameBuf = new byte[OFW_SLOT_NAME_LEN + 1];
            var bytes = System.Text.Encoding.ASCII.GetBytes(name);

            System.Array.Clear(nameBuf, 0, nameBuf.Length);
            System.Array.Copy(bytes, nameBuf, bytes.Length > OFW_SLOT_NAME_LEN ? OFW_SLOT_NAME_LEN : bytes.Length);

            if (!x64)
                return OFWSetSlotName(id, slot, nameBuf);
            else
                return OFWSetSlotName64(id, slot, nameBuf);
        }

        /// <summary>
        /// Passes num and the caller's array through unchanged. The caller allocates offset with
        /// room for the values the native call writes.
        /// </summary>
        public AOReturn GetFocusOffset(int id, int num, int[] offset)
        {
            if (!x64)
                return OFWGetFocusOffset(id, num, offset);
            else
                return OFWGetFocusOffset64(id, num, offset);
        }

        /// <summary>
        /// Sends num and the offset array exactly as the caller supplied them, with no managed-side
        /// conversion.
        /// </summary>
        public AOReturn SetFocusOffset(int id, int num, int[] offset)
        {
            if (!x64)
                return OFWSetFocusOffset(id, num, offset);
            else
                return OFWSetFocusOffset64(id, num, offset);
        }

        /// <summary>
        /// Color values travel the same way as focus offsets: a caller-allocated int array with an
        /// explicit count.
        /// </summary>
        public AOReturn GetColor(int id, int num, int[] color)
        {
            if (!x64)
                return OFWGetColor(id, num, color);
            else
                return OFWGetColor64(id, num, color);
        }

        /// <summary>
        /// Passes the caller's color array and count unchanged to the import matching the process
        /// bitness.
        /// </summary>
        public AOReturn SetColor(int id, int num, int[] color)
        {
            if (!x64)
                return OFWSetColor(id, num, color);
            else
                return OFWSetColor64(id, num, color);
        }

        /// <summary>
        /// Forwards the position request. GetStatus exposes filterStatus and filterPosition for
        /// watching the wheel afterwards.
        /// </summary>
        public AOReturn SetPosition(int id, int position)
        {
            if (!x64)
                return OFWSetPosition(id, position);
            else
                return OFWSetPosition64(id, position);
        }

        /// <summary>
        /// mode is one of the CALIBRATE_MODE_ values cast to int. GetCalibrateData reads back a
        /// calibration record for the same id.
        /// </summary>
        public AOReturn Calibrate(int id, int mode)
        {
            if (!x64)
                return OFWCalibrate(id, mode);
            else
                return OFWCalibrate64(id, mode);
        }

        public AOReturn GetCalibrateData(int id, out OFWCalibrateData calibrate)
        {
            if (!x64)
                return OFWGetCalibrateData(id, out calibrate);
            else
                return OFWGetCalibrateData64(id, out calibrate);
        }

        /// <summary>
        /// Takes only an id. FirmwareUpgrade below is the variant that also supplies image bytes.
        /// </summary>
        public AOReturn Upgrade(int id)
        {
            if (!x64)
                return OFWUpgrade(id);
            else
                return OFWUpgrade64(id);
        }

        /// <summary>
        /// Forwards data and len unchanged to the import matching the process bitness.
        /// </summary>
        public AOReturn FirmwareUpgrade(int id, byte[] data, int len)
        {
            if (!x64)
                return OFWFirmwareUpgrade(id, data, len);
            else
                return OFWFirmwareUpgrade64(id, data, len);
        }

        /// <summary>
        /// The caller supplies the buffer. The parameterless overload below allocates
        /// OFW_VERSION_LEN bytes for it.
        /// </summary>
        public AOReturn GetSDKVersion(byte[] version)
        {
            if (!x64)
                return OFWGetSDKVersion(version);
            else
                return OFWGetSDKVersion64(version);
        }

        /// <summary>
        /// Turns the dotted SDK version text into one number: major in the top byte, minor in the
        /// next, patch in the third, and zero in the lowest.
        /// </summary>
        public uint GetSDKVersion()
        {
            AOReturn ret;
            byte[] version = new byte[OFW_VERSION_LEN];

            ret = GetSDKVersion(version);

            // Trailing zero bytes are trimmed before parsing, leaving only the dotted text.
            string v1 = System.Text.Encoding.Default.GetString(version).TrimEnd('\0');
            var versionNum = v1.Split('.');
            // Convert.ToUInt32 throws FormatException when a part is not a decimal number, so
            // unexpected text surfaces as an exception rather than as an AOReturn.
            UInt32 major = Convert.ToUInt32(versionNum[0]);
            // Missing parts default to zero, so "2.5" parses as major 2, minor 5 and patch 0.
            UInt32 minor = versionNum.Length > 1 ? Convert.ToUInt32(versionNum[1]) : 0;
            UInt32 patch = versionNum.Length > 2 ? Convert.ToUInt32(versionNum[2]) : 0;
            // Worked example: "1.2.3" gives (1 << 24) | (2 << 16) | (3 << 8) = 0x01020300, which
            // is 16908032.
            return (major << 24) | (minor << 16) | (patch << 8);
        }
    };
};
