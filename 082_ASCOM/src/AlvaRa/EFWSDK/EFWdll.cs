using System;
using System.Linq;
using System.Runtime.InteropServices;

namespace AlvaRa.EFWSDK
{
    /// <summary>
    /// The filter wheel library, in the shape of the focuser's EAFdll: each public method forwards to one of two
    /// identical sets of P/Invoke declarations, one per native library, chosen by process bitness.
    /// </summary>
    public class EFWdll
    {
        // For 32bit dll
        [DllImport("EFW_filter_ASCOM.dll", EntryPoint = "EFWGetNum", CallingConvention = CallingConvention.Cdecl)]
        private static extern int EFWGetNum32();
        [DllImport("EFW_filter_ASCOM.dll", EntryPoint = "EFWGetID", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWGetID32(int index, out int ID);
        [DllImport("EFW_filter_ASCOM.dll", EntryPoint = "EFWGetProperty", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWGetProperty32(int ID, out EFW_INFO pInfo);
        [DllImport("EFW_filter_ASCOM.dll", EntryPoint = "EFWOpen", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWOpen32(int ID);
        [DllImport("EFW_filter_ASCOM.dll", EntryPoint = "EFWClose", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWClose32(int ID);
        [DllImport("EFW_filter_ASCOM.dll", EntryPoint = "EFWGetPosition", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWGetPosition32(int ID, out int pPosition);
        [DllImport("EFW_filter_ASCOM.dll", EntryPoint = "EFWSetPosition", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWSetPosition32(int ID, int iPosition);
        [DllImport("EFW_filter_ASCOM.dll", EntryPoint = "EFWSetDirection", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWSetDirection32(int ID, [MarshalAs(UnmanagedType.I1)] bool bUnidirectional);
        [DllImport("EFW_filter_ASCOM.dll", EntryPoint = "EFWCalibrate", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWCalibrate32(int ID);
        [DllImport("EFW_filter_ASCOM.dll", EntryPoint = "EFWGetHWErrorCode", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWGetHWErrorCode32(int ID, out int pErrCode);
        [DllImport("EFW_filter_ASCOM.dll", EntryPoint = "EFWGetFirmwareVersion", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWGetFirmwareVersion32(int ID, out byte bMajor, out byte bMinor, out byte bBuild);
        [DllImport("EFW_filter_ASCOM.dll", EntryPoint = "EFWGetSerialNumber", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWGetSerialNumber32(int ID, out EFW_ID sn);
        [DllImport("EFW_filter_ASCOM.dll", EntryPoint = "EFWSetID", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWSetID32(int ID, EFW_ID alias);

        // For 64bit dll
        [DllImport("EFW_filter_ASCOM_x64.dll", EntryPoint = "EFWGetNum", CallingConvention = CallingConvention.Cdecl)]
        private static extern int EFWGetNum64();
        [DllImport("EFW_filter_ASCOM_x64.dll", EntryPoint = "EFWGetID", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWGetID64(int index, out int ID);
        [DllImport("EFW_filter_ASCOM_x64.dll", EntryPoint = "EFWGetProperty", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWGetProperty64(int ID, out EFW_INFO pInfo);
        [DllImport("EFW_filter_ASCOM_x64.dll", EntryPoint = "EFWOpen", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWOpen64(int ID);
        [DllImport("EFW_filter_ASCOM_x64.dll", EntryPoint = "EFWClose", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWClose64(int ID);
        [DllImport("EFW_filter_ASCOM_x64.dll", EntryPoint = "EFWGetPosition", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWGetPosition64(int ID, out int pPosition);
        [DllImport("EFW_filter_ASCOM_x64.dll", EntryPoint = "EFWSetPosition", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWSetPosition64(int ID, int iPosition);
        [DllImport("EFW_filter_ASCOM_x64.dll", EntryPoint = "EFWSetDirection", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWSetDirection64(int ID, [MarshalAs(UnmanagedType.I1)] bool bUnidirectional);
        [DllImport("EFW_filter_ASCOM_x64.dll", EntryPoint = "EFWCalibrate", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWCalibrate64(int ID);
        [DllImport("EFW_filter_ASCOM_x64.dll", EntryPoint = "EFWGetHWErrorCode", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWGetHWErrorCode64(int ID, out int pErrCode);
        [DllImport("EFW_filter_ASCOM_x64.dll", EntryPoint = "EFWGetFirmwareVersion", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWGetFirmwareVersion64(int ID, out byte bMajor, out byte bMinor, out byte bBuild);
        [DllImport("EFW_filter_ASCOM_x64.dll", EntryPoint = "EFWGetSerialNumber", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWGetSerialNumber64(int ID, out EFW_ID sn);
        [DllImport("EFW_filter_ASCOM_x64.dll", EntryPoint = "EFWSetID", CallingConvention = CallingConvention.Cdecl)]
        private static extern EFW_ERROR_CODE EFWSetID64(int ID, EFW_ID alias);

        //common function
        public static int GetNum()
        {
            if (8 != IntPtr.Size)
            {
                return EFWGetNum32();
            }
            else
            {
                return EFWGetNum64();
            }
        }

        /// <summary>
        /// index is a position from 0 to GetNum() minus one, not the wheel's ID. Every other call takes the ID
        /// returned here.
        /// </summary>
        public static EFW_ERROR_CODE GetID(int index, out int ID)
        {
            if (8 != IntPtr.Size)
            {
                return EFWGetID32(index, out ID);
            }
            else
            {
                return EFWGetID64(index, out ID);
            }
        }

        public static EFW_ERROR_CODE GetProperty(int ID, out EFW_INFO pInfo)
        {
            if (8 != IntPtr.Size)
            {
                return EFWGetProperty32(ID, out pInfo);
            }
            else
            {
                return EFWGetProperty64(ID, out pInfo);
            }
        }

        public static EFW_ERROR_CODE Open(int ID)
        {
            if (8 != IntPtr.Size)
            {
                return EFWOpen32(ID);
            }
            else
            {
                return EFWOpen64(ID);
            }
        }

        public static EFW_ERROR_CODE Close(int ID)
        {
            if (8 != IntPtr.Size)
            {
                return EFWClose32(ID);
            }
            else
            {
                return EFWClose64(ID);
            }
        }

        /// <summary>
        /// The slot the wheel stands at, from 0. It reads -1 while the wheel turns.
        /// </summary>
        public static EFW_ERROR_CODE GetPosition(int ID, out int pPosition)
        {
            if (8 != IntPtr.Size)
            {
                return EFWGetPosition32(ID, out pPosition);
            }
            else
            {
                return EFWGetPosition64(ID, out pPosition);
            }
        }

        /// <summary>
        /// Starts a turn to the slot iPosition, from 0, and returns at once.
        /// </summary>
        public static EFW_ERROR_CODE SetPosition(int ID, int iPosition)
        {
            if (8 != IntPtr.Size)
            {
                return EFWSetPosition32(ID, iPosition);
            }
            else
            {
                return EFWSetPosition64(ID, iPosition);
            }
        }

        /// <summary>
        /// true: the wheel turns one way only; false: it takes the shorter way.
        /// </summary>
        public static EFW_ERROR_CODE SetDirection(int ID, bool bUnidirectional)
        {
            if (8 != IntPtr.Size)
            {
                return EFWSetDirection32(ID, bUnidirectional);
            }
            else
            {
                return EFWSetDirection64(ID, bUnidirectional);
            }
        }

        public static EFW_ERROR_CODE Calibrate(int ID)
        {
            if (8 != IntPtr.Size)
            {
                return EFWCalibrate32(ID);
            }
            else
            {
                return EFWCalibrate64(ID);
            }
        }

        /// <summary>
        /// The fault that left the wheel in EFW_ERROR_ERROR_STATE (3, 4 or 5), or 0.
        /// </summary>
        public static EFW_ERROR_CODE GetHWErrorCode(int ID, out int pErrCode)
        {
            if (8 != IntPtr.Size)
            {
                return EFWGetHWErrorCode32(ID, out pErrCode);
            }
            else
            {
                return EFWGetHWErrorCode64(ID, out pErrCode);
            }
        }

        /// <summary>
        /// The firmware version comes back as three bytes: major, minor and build.
        /// </summary>
        public static EFW_ERROR_CODE GetFWVer(int ID, out byte bMajor, out byte bMinor, out byte bBuild)
        {
            if (8 != IntPtr.Size)
            {
                return EFWGetFirmwareVersion32(ID, out bMajor, out bMinor, out bBuild);
            }
            else
            {
                return EFWGetFirmwareVersion64(ID, out bMajor, out bMinor, out bBuild);
            }
        }

        public static EFW_ERROR_CODE GetSerialNumber(int ID, out EFW_ID sn)
        {
            if (8 != IntPtr.Size)
            {
                return EFWGetSerialNumber32(ID, out sn);
            }
            else
            {
                return EFWGetSerialNumber64(ID, out sn);
            }
        }

        /// <summary>
        /// alias is passed by value as the fixed 8-byte EFW_ID layout. Its id array must hold exactly 8 bytes to
        /// marshal.
        /// </summary>
        public static EFW_ERROR_CODE SetID(int ID, EFW_ID alias)
        {
            if (8 != IntPtr.Size)
            {
                return EFWSetID32(ID, alias);
            }
            else
            {
                return EFWSetID64(ID, alias);
            }
        }
        /// <summary>
        /// The slot names saved as "a;b;c;", one a slot. A slot with no saved name is named by its number from 1.
        /// </summary>
        public static string[] getSlotName(int slotNum, string saved)
        {
            string[] names = (saved ?? "").Split(';');
            return Enumerable.Range(0, slotNum).Select(i => i < names.Length && names[i] != "" ? names[i] : (i + 1).ToString()).ToArray();
        }

        /// <summary>
        /// The focus offsets saved as "0;12;-5;", one a slot. A slot whose offset is missing or no whole number gets 0.
        /// </summary>
        public static string[] getFocusOffset(int slotNum, string saved)
        {
            string[] offsets = (saved ?? "").Split(';');
            return Enumerable.Range(0, slotNum).Select(i => i < offsets.Length && int.TryParse(offsets[i], out _) ? offsets[i] : "0").ToArray();
        }

        /// <summary>
        /// The field order and sizes match the native struct byte for byte: an int, 64 inline bytes, an int.
        /// </summary>
        public struct EFW_INFO
        {
            public int ID;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 64, ArraySubType = UnmanagedType.U1)]
            public byte[] name;
            /// <summary>
            /// Number of slots.
            /// </summary>
            public int slotNum;
            public string Name
            {
                get
                {
                    return System.Text.Encoding.ASCII.GetString(name).TrimEnd('\0');
                }
            }
        }

        /// <summary>
        /// Numbered in the order the native library returns them, as the focuser's codes are.
        /// </summary>
        public enum EFW_ERROR_CODE
        {
            EFW_SUCCESS = 0,
            EFW_ERROR_INVALID_INDEX,
            EFW_ERROR_INVALID_ID,
            EFW_ERROR_INVALID_VALUE,
            EFW_ERROR_REMOVED,
            EFW_ERROR_MOVING,
            EFW_ERROR_ERROR_STATE,
            EFW_ERROR_GENERAL_ERROR,
            EFW_ERROR_NOT_SUPPORTED,
            EFW_ERROR_CLOSED,
        }

        /// <summary>
        /// Serial number and alias share this layout of 8 inline bytes.
        /// </summary>
        public struct EFW_ID
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8, ArraySubType = UnmanagedType.U1)]
            public byte[] id;
        }
    }
}
