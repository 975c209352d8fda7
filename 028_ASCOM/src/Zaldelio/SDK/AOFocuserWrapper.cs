/*
 * Exposes the native focuser library to managed code as one instance method per exported function,
 * each taking the device id that Scan reports. Every export is declared twice, from the 32-bit and
 * the 64-bit DLL under the same entry-point name, and the constructor's bitness check stored in
 * x64 picks which declaration each method calls. Most methods hand the native AOReturn code back
 * unchanged. The string getters turn a 33-byte buffer into a string trimmed of trailing NULs and
 * yield an empty string on failure, the name setters check characters and pad into the same buffer
 * size, and GetInfo combines several getters into one record.
 */
using System;
using System.Runtime.InteropServices;

namespace Zaldelio.SDK
{
    public class AOFocuserWrapper
    {
        /// <summary>
        /// GetProductModel returns the model text with trailing NULs trimmed, so its result can be
        /// compared with these strings directly.
        /// </summary>
        public const string PRODUCT_MODEL = "OasisFocuser";
        public const string PRODUCT_MODEL_ROSE = "OasisFocuserRose";
        public const int AO_FOCUSER_API_VERSION = 1;
        /// <summary>
        /// AO_FOCUSER_MAX_NUM sizes the id buffer Scan hands to the native scan, and
        /// AO_FOCUSER_VERSION_LEN sizes the buffer in the parameterless GetSDKVersion.
        /// </summary>
        public const int AO_FOCUSER_MAX_NUM = 32;
        public const int AO_FOCUSER_VERSION_LEN = 32;
        public const int FRAME_NAME_LEN = 32;

        /// <summary>
        /// Single-bit flags, one per AOFocuserConfig field after mask and in the same order, from
        /// maxStep at bit 0 to rhcStepFactor at bit 15; they combine by OR into a value for
        /// AOFocuserConfig.mask, and MASK_ALL, 0xFFFF, is all sixteen set.
        /// </summary>
        public const uint MASK_MAX_STEP = 0x1;
        public const uint MASK_BACKLASH = 0x2;
        public const uint MASK_BACKLASH_DIRECTION = 0x4;
        public const uint MASK_REVERSE_DIRECTION = 0x8;
        public const uint MASK_SPEED = 0x10;
        public const uint MASK_BEEP_ON_MOVE = 0x20;
        public const uint MASK_BEEP_ON_STARTUP = 0x40;
        public const uint MASK_BLUETOOTH = 0x80;
        public const uint MASK_STALL_DETECTION = 0x100;
        public const uint MASK_HEATING_TEMPERATURE = 0x200;
        public const uint MASK_HEATING_ON = 0x400;
        public const uint MASK_USB_POWER_CAPACITY = 0x800;
        public const uint MASK_RHC_STEP1 = 0x1000;
        public const uint MASK_RHC_STEP2 = 0x2000;
        public const uint MASK_RHC_STEP3 = 0x4000;
        public const uint MASK_RHC_STEP_FACTOR = 0x8000;
        public const uint MASK_ALL = 0xFFFF;

        public const uint TEMPERATURE_ERROR = 0x80000000;
		
		/// <summary>
		/// Set once in the constructor and read by every forwarding method; true selects the
		/// OasisFocuser64.dll declarations.
		/// </summary>
		private bool x64;
        
        /// <summary>
        /// Each pair binds the same export from two libraries: the first from OasisFocuser.dll
        /// under its own name, the second from OasisFocuser64.dll with EntryPoint restoring the
        /// export name behind the 64-suffixed method. P/Invoke loads a library only on the first
        /// call into it, so a process touches just the DLL that x64 selects. All use Cdecl, so the
        /// caller cleans the stack.
        /// </summary>
        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserScan(out Int32 number, Int32[] ids);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserScan", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserScan64(out Int32 number, Int32[] ids);

        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserOpen(Int32 id);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserOpen", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserOpen64(Int32 id);

        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserClose(Int32 id);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserClose", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserClose64(Int32 id);

        /// <summary>
        /// A byte[] argument is passed as a pointer to the array's first element, so the native
        /// side writes into buffers this wrapper allocates, 33 bytes for model, serial number and
        /// names.
        /// </summary>
        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserGetProductModel(Int32 id, byte[] model);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserGetProductModel", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserGetProductModel64(Int32 id, byte[] model);

        /// <summary>
        /// The out struct is marshalled back using AOFocuserVersion's sequential layout, including
        /// its 24-byte inline built array.
        /// </summary>
        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserGetVersion(Int32 id, out AOFocuserVersion version);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserGetVersion", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserGetVersion64(Int32 id, out AOFocuserVersion version);

        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserGetSerialNumber(Int32 id, byte[] sn);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserGetSerialNumber", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserGetSerialNumber64(Int32 id, byte[] sn);
        
        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserGetFriendlyName(Int32 id, byte[] name);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserGetFriendlyName", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserGetFriendlyName64(Int32 id, byte[] name);

        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserSetFriendlyName(Int32 id, byte[] name);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserSetFriendlyName", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserSetFriendlyName64(Int32 id, byte[] name);

        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserGetBluetoothName(Int32 id, byte[] name);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserGetBluetoothName", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserGetBluetoothName64(Int32 id, byte[] name);

        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserSetBluetoothName(Int32 id, byte[] name);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserSetBluetoothName", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserSetBluetoothName64(Int32 id, byte[] name);

        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserGetConfig(Int32 id, out AOFocuserConfig config);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserGetConfig", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserGetConfig64(Int32 id, out AOFocuserConfig config);

        /// <summary>
        /// SetConfig passes the struct by ref, so the native side receives a pointer to the
        /// caller's AOFocuserConfig.
        /// </summary>
        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserSetConfig(Int32 id, ref AOFocuserConfig config);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserSetConfig", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserSetConfig64(Int32 id, ref AOFocuserConfig config);

        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserGetStatus(Int32 id, out AOFocuserStatus status);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserGetStatus", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserGetStatus64(Int32 id, out AOFocuserStatus status);

        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserFactoryReset(Int32 id);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserFactoryReset", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserFactoryReset64(Int32 id);

        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserSetZeroPosition(Int32 id);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserSetZeroPosition", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserSetZeroPosition64(Int32 id);

        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserSyncPosition(Int32 id, Int32 position);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserSyncPosition", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserSyncPosition64(Int32 id, Int32 position);

        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserMove(Int32 id, Int32 step);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserMove", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserMove64(Int32 id, Int32 step);

        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserMoveTo(Int32 id, Int32 position);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserMoveTo", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserMoveTo64(Int32 id, Int32 position);

        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserStopMove(Int32 id);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserStopMove", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserStopMove64(Int32 id);

        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserClearStall(Int32 id);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserClearStall", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserClearStall64(Int32 id);

        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserUpgrade(Int32 id);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserUpgrade", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserUpgrade64(Int32 id);

        /// <summary>
        /// buf is passed as a pointer with len sent alongside, so the native side relies on len for
        /// how much of buf to read.
        /// </summary>
        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserFirmwareUpgrade(Int32 id, byte[] buf, Int32 len);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserFirmwareUpgrade", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserFirmwareUpgrade64(Int32 id, byte[] buf, Int32 len);

        /// <summary>
        /// Takes no device id; the version text is written into a caller-supplied byte buffer.
        /// </summary>
        [DllImport("OasisFocuser.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserGetSDKVersion(byte[] version);
        [DllImport("OasisFocuser64.dll", EntryPoint = "AOFocuserGetSDKVersion", CallingConvention = CallingConvention.Cdecl)]
        private static extern AOReturn AOFocuserGetSDKVersion64(byte[] version);

        public enum AOBool
        {
            /// <summary>
            /// AO_TRUE gets the value 1 by implicit increment.
            /// </summary>
            AO_FALSE = 0,
            AO_TRUE,
        }

        /// <summary>
        /// Values 0x0 through 0xD are consecutive and line up with errString indexes;
        /// AO_ERROR_UNKNOWN jumps to 0x40.
        /// </summary>
        public enum AOReturn
        {
            AO_SUCCESS               = 0x0,
            AO_ERROR_INVALID_ID      = 0x1,
            AO_ERROR_INVALID_PARAMETER      = 0x2,
            AO_ERROR_INVALID_STATE      = 0x3,
            AO_ERROR_BUFFER_TOO_SMALL      = 0x4,
            AO_ERROR_COMMUNICATION   = 0x5,
            AO_ERROR_TIMEOUT         = 0x6,
            AO_ERROR_BUSY            = 0x7,
            AO_ERROR_NULL_POINTER    = 0x8,
            AO_ERROR_OUT_OF_RESOURCE = 0x9,
            AO_ERROR_NOT_IMPLEMENTED      = 0xA,
            AO_ERROR_FAULT      = 0xB,
            AO_ERROR_INVALID_SIZE      = 0xC,
            AO_ERROR_INVALID_VERSION      = 0xD,
            AO_ERROR_UNKNOWN         = 0x40,
        }

        /// <summary>
        /// Index i holds the text for code i from 0x0 to 0xD; the fifteenth entry, "Unknown error",
        /// is reached only through ErrorCodeToString's clamp.
        /// </summary>
        public static string[] errString = {
                    "Success",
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
                    "Unknown error",
        };

        /// <summary>
        /// Codes past the table map to the last entry: AO_ERROR_UNKNOWN is 64, which is not below
        /// the length 15, so index 14, "Unknown error", is used, while AO_ERROR_TIMEOUT, 6, indexes
        /// "Timeout" directly.
        /// </summary>
        public static string ErrorCodeToString(AOReturn ret)
        {
            return errString[(int)ret < errString.Length ? (int)ret : errString.Length - 1];
        }

        /// <summary>
        /// Sequential layout keeps field order equal to the native struct: three 32-bit values then
        /// a 24-byte inline array, 36 bytes in all.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct AOFocuserVersion
        {
            public UInt32 protocal;
            public UInt32 hardware;
            public UInt32 firmware;
            /// <summary>
            /// ByValArray embeds the 24 bytes inside the struct instead of passing a pointer.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, ArraySubType = UnmanagedType.U1, SizeConst = 24)]
            public byte[] built;
        }

        /// <summary>
        /// Not passed to native code in this class; GetInfo fills it from separate calls, so its
        /// strings are managed strings rather than fixed buffers.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct AOFocuserInfo
        {
            public Int32 id;
            public string productModel;
            public string serialNumber;
            public string friendlyName;
            public AOFocuserVersion version;
        }

        /// <summary>
        /// Sequential layout must match the native config: mask followed by sixteen Int32 settings,
        /// 68 bytes.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct AOFocuserConfig
        {
            public UInt32 mask;
            public Int32 maxStep;
            public Int32 backlash;
            public Int32 backlashDirection;
            public Int32 reverseDirection;
            public Int32 speed;
            public Int32 beepOnMove;
            public Int32 beepOnStartup;
            public Int32 bluetoothOn;
            public Int32 stallDetection;
            public Int32 heatingTemperature;
            public Int32 heatingOn;
            public Int32 usbPowerCapacity;
            public Int32 rhcStep1;
            public Int32 rhcStep2;
            public Int32 rhcStep3;
            public Int32 rhcStepFactor;
        }

        /// <summary>
        /// Nine Int32 readings followed by 20 reserved Int32 values inline, all filled in one
        /// GetStatus call.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct AOFocuserStatus
        {
            public Int32 temperatureInt;
            public Int32 temperatureExt;
            public Int32 temperatureDetection;
            public Int32 position;
            public Int32 moving;
            public Int32 stallDetection;
            public Int32 heatingOn;
            public Int32 heatingPower;
            public Int32 dcPower;
            /// <summary>
            /// U4 elements with SizeConst 20 embed 80 bytes inline, keeping the marshalled size at
            /// 116 bytes.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, ArraySubType = UnmanagedType.U4, SizeConst = 20)]
            public Int32[] reserved;
        }
        
    	/// <summary>
    	/// IntPtr.Size is 8 in a 64-bit process and 4 in a 32-bit one, so x64 follows the process,
    	/// not the operating system.
    	/// </summary>
    	public AOFocuserWrapper()
        {
            x64 = IntPtr.Size == 8;
        }
		
        public Int32[] Scan()
        {
            Int32 count;
            Int32[] idsTemp = new Int32[AO_FOCUSER_MAX_NUM];
            AOReturn ret = x64 ? AOFocuserScan64(out count, idsTemp) : AOFocuserScan(out count, idsTemp);
            // Any failure code is folded into an empty result, so callers cannot tell a failed
            // scan from one that found no device.
            if (ret != AOReturn.AO_SUCCESS)
            {
                count = 0;
            }
            // The scan fills a buffer sized for AO_FOCUSER_MAX_NUM ids, and only the first count
            // entries are copied out. A failed scan therefore returns an empty array, never null.
            Int32[] ids = new Int32[count];
            Array.Copy(idsTemp, ids, count);
            return ids;
        }

        /// <summary>
        /// Always returns AO_SUCCESS: the string getters report failure only as an empty string and
        /// GetVersion's return code is not checked, so an unknown id yields empty strings rather
        /// than an error code. info.id is set to the id passed in either way.
        /// </summary>
        public AOReturn GetInfo(Int32 id, out AOFocuserInfo info)
        {
            info.id = id;
            info.productModel = GetProductModel(id);
            info.serialNumber = GetSerialNumber(id);
            info.friendlyName = GetFriendlyName(id);
            // Passing info.version as out lets the native call write straight into the struct's
            // field.
            GetVersion(id, out info.version);
            return AOReturn.AO_SUCCESS;
        }

        /// <summary>
        /// Open and Close forward the native code unchanged and keep no record of which ids are
        /// open.
        /// </summary>
        public AOReturn Open(Int32 id)
        {
            return x64 ? AOFocuserOpen64(id) : AOFocuserOpen(id);
        }

        public AOReturn Close(Int32 id)
        {
            return x64 ? AOFocuserClose64(id) : AOFocuserClose(id);
        }

        public string GetProductModel(Int32 id)
        {
            // Bytes the native call does not write stay zero from allocation, which the trim below
            // relies on.
            byte[] model = new byte[32 + 1];
            AOReturn ret = x64 ? AOFocuserGetProductModel64(id, model) : AOFocuserGetProductModel(id, model);
            // Any non-success code gives "", which callers cannot tell apart from an empty model
            // text.
            if (!AOReturn.AO_SUCCESS.Equals(ret))
            {
                return "";
            }
            else
            {
                // TrimEnd strips only trailing NULs: a model written as 12 characters followed by
                // 21 zero bytes becomes a 12-character string. Decoding uses Encoding.Default, the
                // process's default encoding.
                return System.Text.Encoding.Default.GetString(model).TrimEnd('\0');
            }
        }

        public AOReturn GetVersion(Int32 id, out AOFocuserVersion version)
        {
            return x64 ? AOFocuserGetVersion64(id, out version) : AOFocuserGetVersion(id, out version);
        }

        /// <summary>
        /// Same buffer-and-trim pattern as GetProductModel, with "" on any failure.
        /// </summary>
        public string GetSerialNumber(Int32 id)
        {
        	byte[] sn = new byte[32 + 1];
            AOReturn ret = x64 ? AOFocuserGetSerialNumber64(id, sn) : AOFocuserGetSerialNumber(id, sn);
            
            if (!AOReturn.AO_SUCCESS.Equals(ret))
            {
                return "";
            }
            else
            {
                return System.Text.Encoding.Default.GetString(sn).TrimEnd('\0');
            }
        }

        public string GetFriendlyName(Int32 id)
        {
        	byte[] name = new byte[32 + 1];
            AOReturn ret = x64 ? AOFocuserGetFriendlyName64(id, name) : AOFocuserGetFriendlyName(id, name);
            
            if (!AOReturn.AO_SUCCESS.Equals(ret))
            {
                return "";
            }
            else
            {
                return System.Text.Encoding.Default.GetString(name).TrimEnd('\0');
            }
        }

        /// <summary>
        /// Each character must be printable ASCII, 0x20 space through 0x7E tilde; the first other
        /// character returns AO_ERROR_INVALID_PARAMETER without calling the native library. An
        /// empty name passes and sends 33 zero bytes.
        /// </summary>
        public AOReturn SetFriendlyName(Int32 id, string name)
        {
            for(int i = 0; i < name.Length; i ++)
            {
                if((name[i] < 0x20) || (name[i] > 0x7e))
                    return AOReturn.AO_ERROR_INVALID_PARAMETER;
            }

            byte[] tmpName = new byte[32 + 1];
            // Every character passed the check, so ASCII encoding yields one byte per character.
            byte[] newName = System.Text.Encoding.ASCII.GetBytes(name);
            Array.Clear(tmpName, 0, tmpName.Length);
            // At most 32 bytes are copied, so the last of the 33 bytes stays zero and the sent
            // buffer always ends in NUL; a 40-character name is cut to its first 32.
            Array.Copy(newName, tmpName, newName.Length > 32 ? 32 : newName.Length);

            return x64 ? AOFocuserSetFriendlyName64(id, tmpName) : AOFocuserSetFriendlyName(id, tmpName);
        }

        public string GetBluetoothName(Int32 id)
        {
        	byte[] name = new byte[32 + 1];
            AOReturn ret = x64 ? AOFocuserGetBluetoothName64(id, name) : AOFocuserGetBluetoothName(id, name);
            
            if (!AOReturn.AO_SUCCESS.Equals(ret))
            {
                return "";
            }
            else
            {
                return System.Text.Encoding.Default.GetString(name).TrimEnd('\0');
            }
        }

        /// <summary>
        /// Stricter than SetFriendlyName: the range starts at 0x21 so space is refused, and a comma
        /// is refused too; "Focuser 1" and "Focuser,1" both return AO_ERROR_INVALID_PARAMETER while
        /// "Focuser-1" passes.
        /// </summary>
        public AOReturn SetBluetoothName(Int32 id, string name)
        {
            for(int i = 0; i < name.Length; i ++)
            {
                if((name[i] < 0x21) || (name[i] > 0x7e) || (name[i] == ','))
                    return AOReturn.AO_ERROR_INVALID_PARAMETER;
            }

            byte[] tmpName = new byte[32 + 1];
            byte[] newName = System.Text.Encoding.ASCII.GetBytes(name);
            Array.Clear(tmpName, 0, tmpName.Length);
            // Same 32-byte cap and trailing zero byte as SetFriendlyName.
            Array.Copy(newName, tmpName, newName.Length > 32 ? 32 : newName.Length);

            return x64 ? AOFocuserSetBluetoothName64(id, tmpName) : AOFocuserSetBluetoothName(id, tmpName);
        }

        /// <summary>
        /// The whole config struct, mask included, is read in one call.
        /// </summary>
        public AOReturn GetConfig(Int32 id, out AOFocuserConfig config)
        {
        	return x64 ? AOFocuserGetConfig64(id, out config) : AOFocuserGetConfig(id, out config);
        }

        /// <summary>
        /// The MASK_ constants give the bit values for the mask field of the struct passed here.
        /// </summary>
        public AOReturn SetConfig(Int32 id, ref AOFocuserConfig config)
        {
        	return x64 ? AOFocuserSetConfig64(id, ref config) : AOFocuserSetConfig(id, ref config);
        }

        /// <summary>
        /// One call fills every status field, so position, moving and the temperatures come from
        /// the same read.
        /// </summary>
        public AOReturn GetStatus(Int32 id, out AOFocuserStatus status)
        {
        	return x64 ? AOFocuserGetStatus64(id, out status) : AOFocuserGetStatus(id, out status);
        }

        public AOReturn FactoryReset(Int32 id)
        {
        	return x64 ? AOFocuserFactoryReset64(id) : AOFocuserFactoryReset(id);
        }

        public AOReturn SetZeroPosition(Int32 id)
        {
        	return x64 ? AOFocuserSetZeroPosition64(id) : AOFocuserSetZeroPosition(id);
        }

        /// <summary>
        /// SyncPosition sends a position value with the id, while SetZeroPosition sends only the
        /// id.
        /// </summary>
        public AOReturn SyncPosition(Int32 id, Int32 position)
        {
        	return x64 ? AOFocuserSyncPosition64(id, position) : AOFocuserSyncPosition(id, position);
        }

        /// <summary>
        /// Move forwards a step argument and MoveTo a position argument; the wrapper itself neither
        /// waits nor polls GetStatus after either call.
        /// </summary>
        public AOReturn Move(Int32 id, Int32 step)
        {
        	return x64 ? AOFocuserMove64(id, step) : AOFocuserMove(id, step);
        }

        public AOReturn MoveTo(Int32 id, Int32 position)
        {
        	return x64 ? AOFocuserMoveTo64(id, position) : AOFocuserMoveTo(id, position);
        }

        public AOReturn StopMove(Int32 id)
        {
        	return x64 ? AOFocuserStopMove64(id) : AOFocuserStopMove(id);
        }

        public AOReturn ClearStall(Int32 id)
        {
        	return x64 ? AOFocuserClearStall64(id) : AOFocuserClearStall(id);
        }

        /// <summary>
        /// FocuserUpgrade sends only the id; FocuserFirmwareUpgrade also sends a data buffer and
        /// its length.
        /// </summary>
        public AOReturn FocuserUpgrade(Int32 id)
        {
        	return x64 ? AOFocuserUpgrade64(id) : AOFocuserUpgrade(id);
        }

        /// <summary>
        /// data goes as a pointer and len as given, so len must not exceed data.Length.
        /// </summary>
        public AOReturn FocuserFirmwareUpgrade(Int32 id, byte[] data, Int32 len)
        {
            return x64 ? AOFocuserFirmwareUpgrade64(id, data, len) : AOFocuserFirmwareUpgrade(id, data, len);
        }

        /// <summary>
        /// The caller sizes the buffer; the parameterless overload uses AO_FOCUSER_VERSION_LEN
        /// bytes.
        /// </summary>
        public AOReturn GetSDKVersion(byte[] version)
        {
        	return x64 ? AOFocuserGetSDKVersion64(version) : AOFocuserGetSDKVersion(version);
        }

        public UInt32 GetSDKVersion()
        {
            byte[] version = new byte[AO_FOCUSER_VERSION_LEN];
            // The return code is not checked; if the buffer stays zeroed, versionText is empty and
            // Convert.ToUInt32 throws FormatException on parts[0].
            GetSDKVersion(version);
            string versionText = System.Text.Encoding.Default.GetString(version).TrimEnd('\0');
            string[] parts = versionText.Split('.');
            // Absent minor or patch parts default to "0", so "3" parses as 3.0.0.
            string minor = parts.Length > 1 ? parts[1] : "0";
            string patch = parts.Length > 2 ? parts[2] : "0";
            // Packs major, minor and patch into the top three bytes and leaves the low byte zero:
            // "1.2.3" gives 0x01020300, and "2.5" gives 0x02050000. Each part has to stay below
            // 256 to keep to its own byte. Shift binds tighter than OR, so no parentheses are
            // needed.
            return Convert.ToUInt32(parts[0]) << 24 | Convert.ToUInt32(minor) << 16 | Convert.ToUInt32(patch) << 8;
        }
    }
}
