/*
 * Exposes a native focuser library to managed code as static methods. Each native export is
 * declared twice, once against the 32-bit DLL and once against the x64 DLL. Each public wrapper
 * picks one of the pair at call time by checking IntPtr.Size, and all wrappers except GetNum
 * return the native status as an EAF_ERROR_CODE. Callers get a device count from GetNum and IDs
 * from GetID, then pass those IDs to every other wrapper. The structs at the end mirror native
 * memory layouts for device properties and 8-byte identifiers, and the class keeps no state
 * between calls.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace AlvaRa.EAFSDK 
{
    /// <summary>
    /// There are no fields, so nothing is cached: every wrapper checks the pointer size again and
    /// crosses into native code on each call.
    /// </summary>
    public class EAFdll
    {
        // For 32bit dll
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFGetNum", CallingConvention = CallingConvention.Cdecl)]
        private static extern int EAFGetNum32();
        /// <summary>
        /// EntryPoint binds a managed name with a 32 suffix to the unsuffixed export. That lets the
        /// 32 and 64 declarations share one class while naming the same native function. The DLL in
        /// the attribute is loaded only when one of its methods is first called, so a process that
        /// only reaches the other block never loads this file.
        /// </summary>
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFGetID", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetID32(int index, out int ID);
        /// <summary>
        /// The native side fills the struct, and on return the marshaler copies the 64 inline name
        /// bytes into a new managed byte array inside pInfo.
        /// </summary>
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFGetProperty", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetProperty32(int ID, out EAF_INFO pInfo);
        /// <summary>
        /// Cdecl means the caller removes the arguments from the stack. It has to match how the
        /// export was built, or the stack goes out of balance in a 32-bit process.
        /// </summary>
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFOpen", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFOpen32(int ID);
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFClose", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFClose32(int ID);
        /// <summary>
        /// UnmanagedType.I1 marshals the flag as a single byte. Without it, a C# bool marshals as a
        /// 4-byte Win32 BOOL and would not match a one-byte native flag.
        /// </summary>
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFIsOpen", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFIsOpen32(int ID, [MarshalAs(UnmanagedType.I1)] out bool pSet);
        /// <summary>
        /// Two separate one-byte flags come back from a single call, so both states are read at the
        /// same moment.
        /// </summary>
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFIsMoving", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFIsMoving32(int ID, [MarshalAs(UnmanagedType.I1)] out bool pSet, [MarshalAs(UnmanagedType.I1)] out bool pHC);
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFStop", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFStop32(int ID);
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFMove", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFMove32(int ID, int iSet);
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFGetPosition", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetPosition32(int ID, out int iStep);
        /// <summary>
        /// Export names are matched exactly, so this string must stay the same as the name the DLL
        /// exports, "EAFResetPostion". If they differ, the first call throws
        /// EntryPointNotFoundException.
        /// </summary>
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFResetPostion", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFResetPostion32(int ID, int iStep);
        /// <summary>
        /// The temperature arrives as a 4-byte float written by the native side and is passed
        /// through without conversion.
        /// </summary>
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFGetTemp", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetTemp32(int ID, out float fTemp);
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFSetBeep", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFSetBeep32(int ID, [MarshalAs(UnmanagedType.I1)] bool bSet);
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFGetBeep", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetBeep32(int ID, [MarshalAs(UnmanagedType.I1)] out bool bSet);
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFSetReverse", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFSetReverse32(int ID, [MarshalAs(UnmanagedType.I1)] bool bSet);
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFGetReverse", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetReverse32(int ID, [MarshalAs(UnmanagedType.I1)] out bool bSet);
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFSetMaxStep", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFSetMaxStep32(int ID, int iSet);
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFGetMaxStep", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetMaxStep32(int ID, out int piSet);
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFSetBacklash", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFSetBacklash32(int ID, int iSet);
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFGetBacklash", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetBacklash32(int ID, out int piSet);
        /// <summary>
        /// The managed name is shorter than the export EAFGetFirmwareVersion; EntryPoint maps one
        /// to the other. The three parts come back as separate bytes.
        /// </summary>
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFGetFirmwareVersion", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetFWVer32(int ID, out byte pbMajor, out byte pbMinor, out byte pbBuild);
        /// <summary>
        /// On return the marshaler builds the EAF_ID, including a new 8-byte array for its id
        /// field.
        /// </summary>
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFGetSerialNumber", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetSerialNumber32(int ID, out EAF_ID sn);
        /// <summary>
        /// The alias is passed by value: its 8 bytes are copied into the argument, so anything the
        /// native side does to them is not seen by the caller.
        /// </summary>
        [DllImport("EAF_focuser_ASCOM.dll", EntryPoint = "EAFSetID", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFSetID32(int ID, EAF_ID alias);


        // For 64bit dll
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFGetNum", CallingConvention = CallingConvention.Cdecl)]
        private static extern int EAFGetNum64();
        /// <summary>
        /// This block matches the 32-bit block entry for entry. A new export needs both
        /// declarations and a wrapper, otherwise it works under only one bitness.
        /// </summary>
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFGetID", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetID64(int index, out int ID);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFGetProperty", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetProperty64(int ID, out EAF_INFO pInfo);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFOpen", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFOpen64(int ID);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFClose", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFClose64(int ID);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFIsOpen", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFIsOpen64(int ID, [MarshalAs(UnmanagedType.I1)] out bool pSet);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFIsMoving", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFIsMoving64(int ID, [MarshalAs(UnmanagedType.I1)] out bool pSet, [MarshalAs(UnmanagedType.I1)] out bool pHC);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFStop", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFStop64(int ID);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFMove", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFMove64(int ID, int iSet);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFGetPosition", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetPosition64(int ID, out int iStep);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFResetPostion", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFResetPostion64(int ID, int iStep);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFGetTemp", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetTemp64(int ID, out float fTemp);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFSetBeep", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFSetBeep64(int ID, [MarshalAs(UnmanagedType.I1)] bool bSet);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFGetBeep", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetBeep64(int ID, [MarshalAs(UnmanagedType.I1)] out bool bSet);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFSetReverse", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFSetReverse64(int ID, [MarshalAs(UnmanagedType.I1)] bool bSet);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFGetReverse", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetReverse64(int ID, [MarshalAs(UnmanagedType.I1)] out bool bSet);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFSetMaxStep", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFSetMaxStep64(int ID, int iSet);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFGetMaxStep", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetMaxStep64(int ID, out int piSet);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFSetBacklash", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFSetBacklash64(int ID, int iSet);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFGetBacklash", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetBacklash64(int ID, out int piSet);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFGetFirmwareVersion", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetFWVer64(int ID, out byte pbMajor, out byte pbMinor, out byte pbBuild);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFGetSerialNumber", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFGetSerialNumber64(int ID, out EAF_ID sn);
        [DllImport("EAF_focuser_ASCOM_x64.dll", EntryPoint = "EAFSetID", CallingConvention = CallingConvention.Cdecl)]
        private static extern EAF_ERROR_CODE EAFSetID64(int ID, EAF_ID alias);

        //common function
        public static int GetNum() //检测电调数量
        {
            // IntPtr.Size is 8 in a 64-bit process and 4 in a 32-bit one. It follows the process,
            // not the OS: a 32-bit process on 64-bit Windows gets 4 and goes to
            // EAF_focuser_ASCOM.dll. Unlike the other wrappers, this one returns a plain int
            // count, not a status code.
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFGetNum32();
            }
            else
            {
                //64位
                return EAFGetNum64();
            }
        }
        /// <summary>
        /// The index picks a device by position, and the ID that comes back is the value every
        /// wrapper below takes. The two are separate numbers, so an index must not be passed where
        /// an ID is expected.
        /// </summary>
        public static EAF_ERROR_CODE GetID(int index, out int ID)// 获取电调ID
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFGetID32(index, out ID);
            }
            else
            {
                //64位
                return EAFGetID64(index, out ID);
            }
        }
        /// <summary>
        /// On success pInfo.Name gives the device name decoded from the raw bytes. MaxStep and
        /// MaxSpeed are plain ints read straight from the native struct.
        /// </summary>
        public static EAF_ERROR_CODE GetProperty(int ID, out EAF_INFO pInfo)  // 获取属性
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFGetProperty32(ID, out pInfo);
            }
            else
            {
                //64位
                return EAFGetProperty64(ID, out pInfo);
            }
        }
        /// <summary>
        /// The returned code is passed through unchanged. This class does not record whether a
        /// device is open, so it has no guard against calling other wrappers on an unopened ID.
        /// </summary>
        public static EAF_ERROR_CODE Open(int ID) // 打开
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFOpen32(ID);
            }
            else
            {
                //64位
                return EAFOpen64(ID);
            }
        }
        /// <summary>
        /// Like Open, the status is returned without any bookkeeping here, so closing an ID twice
        /// reaches the native library both times.
        /// </summary>
        public static EAF_ERROR_CODE Close(int ID) // 关闭
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFClose32(ID);
            }
            else
            {
                //64位
                return EAFClose64(ID);
            }
        }
        /// <summary>
        /// The wrapper does not inspect the returned code. bSet and bHC are handed back exactly as
        /// the native call leaves them, whatever the status.
        /// </summary>
        public static EAF_ERROR_CODE IsMoving(int ID, out bool bSet, out bool bHC)  //获取电调是否忙碌，与HC相关可据此判断HC状态
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFIsMoving32(ID, out bSet, out bHC);
            }
            else
            {
                //64位
                return EAFIsMoving64(ID, out bSet, out bHC);
            }
        }
        /// <summary>
        /// The stop request goes straight to the native export. Any status it reports, such as
        /// EAF_ERROR_MOVING or EAF_ERROR_CLOSED, reaches the caller unchanged.
        /// </summary>
        public static EAF_ERROR_CODE Stop(int ID)// 电调停转
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFStop32(ID);
            }
            else
            {
                //64位
                return EAFStop64(ID);
            }
        }

        /// <summary>
        /// iStep is forwarded unchanged. Nothing here compares it with MaxStep or the current
        /// position, so any range check can only show up in the returned code.
        /// </summary>
        public static EAF_ERROR_CODE Move(int ID, int iStep)// 控制电调移动到指定步数位置
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFMove32(ID, iStep);
            }
            else
            {
                //64位
                return EAFMove64(ID, iStep);
            }
        }

        /// <summary>
        /// The managed name GetPostion calls the export EAFGetPosition through the 32 and 64
        /// declarations.
        /// </summary>
        public static EAF_ERROR_CODE GetPostion(int ID, out int iStep)// 获取现在的位置
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFGetPosition32(ID, out iStep);
            }
            else
            {
                //64位
                return EAFGetPosition64(ID, out iStep);
            }
        }

        /// <summary>
        /// The step value is forwarded to the EAFResetPostion export as is. The wrapper neither
        /// reads the current position first nor checks it afterwards.
        /// </summary>
        public static EAF_ERROR_CODE ResetPostion(int ID, int iStep) // 设置步数位置
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFResetPostion32(ID, iStep);
            }
            else
            {
                //64位
                return EAFResetPostion64(ID, iStep);
            }
        }

        /// <summary>
        /// This wrapper keeps the EAF prefix, unlike its neighbours, so callers use
        /// EAFdll.EAFGetTemp. fTemp is the raw float from the native call.
        /// </summary>
        public static EAF_ERROR_CODE EAFGetTemp(int ID, out float fTemp)//获取温度
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFGetTemp32(ID, out fTemp);
            }
            else
            {
                //64位
                return EAFGetTemp64(ID, out fTemp);
            }
        }
        /// <summary>
        /// bSet is sent as one byte because of the I1 marshaling on both private declarations.
        /// </summary>
        public static EAF_ERROR_CODE SetBeep(int ID, bool bSet) // 设置是否允许蜂鸣
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFSetBeep32(ID, bSet);
            }
            else
            {
                //64位
                return EAFSetBeep64(ID, bSet);
            }
        }
        /// <summary>
        /// Reads back the flag written by SetBeep. pbSet is valid only when the returned code is
        /// EAF_SUCCESS.
        /// </summary>
        public static EAF_ERROR_CODE GetBeep(int ID, out bool pbSet)
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFGetBeep32(ID, out pbSet);
            }
            else
            {
                //64位
                return EAFGetBeep64(ID, out pbSet);
            }
        }
        /// <summary>
        /// Pairs with GetReverse. The value is forwarded as a one-byte flag and nothing is cached
        /// on the managed side.
        /// </summary>
        public static EAF_ERROR_CODE SetReverse(int ID, bool bSet) // 设置是否方向反转
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFSetReverse32(ID, bSet);
            }
            else
            {
                //64位
                return EAFSetReverse64(ID, bSet);
            }
        }

        /// <summary>
        /// pbSet is marshaled as one byte. A later SetReverse call is seen only by calling this
        /// method again.
        /// </summary>
        public static EAF_ERROR_CODE GetReverse(int ID, out bool pbSet)
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFGetReverse32(ID, out pbSet);
            }
            else
            {
                //64位
                return EAFGetReverse64(ID, out pbSet);
            }
        }

        /// <summary>
        /// iSet is forwarded without a bounds check. Whether a value is accepted shows only in the
        /// returned code, for example EAF_ERROR_INVALID_VALUE.
        /// </summary>
        public static EAF_ERROR_CODE SetMaxStep(int ID, int iSet)
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFSetMaxStep32(ID, iSet);
            }
            else
            {
                //64位
                return EAFSetMaxStep64(ID, iSet);
            }
        }

        /// <summary>
        /// piSet holds the limit the device reports. It can be compared with the MaxStep field of
        /// EAF_INFO from GetProperty, which is read through a different export.
        /// </summary>
        public static EAF_ERROR_CODE GetMaxStep(int ID, out int piSet)
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFGetMaxStep32(ID, out piSet);
            }
            else
            {
                //64位
                return EAFGetMaxStep64(ID, out piSet);
            }
        }

        /// <summary>
        /// Like SetMaxStep, the int goes to the native side unchanged and any rejection comes back
        /// as a status code.
        /// </summary>
        public static EAF_ERROR_CODE SetBacklash(int ID, int iSet)
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFSetBacklash32(ID, iSet);
            }
            else
            {
                //64位
                return EAFSetBacklash64(ID, iSet);
            }
        }

        /// <summary>
        /// piSet comes back as a raw int written by the native export, with no scaling.
        /// </summary>
        public static EAF_ERROR_CODE GetBacklash(int ID, out int piSet)
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFGetBacklash32(ID, out piSet);
            }
            else
            {
                //64位
                return EAFGetBacklash64(ID, out piSet);
            }
        }

        /// <summary>
        /// Each part is one byte, so each can only be 0 to 255. The wrapper leaves formatting, for
        /// example joining them with dots, to the caller.
        /// </summary>
        public static EAF_ERROR_CODE GetFWVer(int ID, out byte bMajor, out byte bMinor, out byte bBuild)
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFGetFWVer32(ID, out bMajor, out bMinor, out bBuild);
            }
            else
            {
                //64位
                return EAFGetFWVer64(ID, out bMajor, out bMinor, out bBuild);
            }
        }


        /// <summary>
        /// sn.id is a new 8-byte array filled from the native struct. It is raw bytes, not text, so
        /// any decoding is up to the caller.
        /// </summary>
        public static EAF_ERROR_CODE GetSerialNumber(int ID, out EAF_ID sn)
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFGetSerialNumber32(ID, out sn);
            }
            else
            {
                //64位
                return EAFGetSerialNumber64(ID, out sn);
            }
        }

        /// <summary>
        /// alias.id is laid out as 8 inline bytes, so the struct passed here should carry an 8-byte
        /// array.
        /// </summary>
        public static EAF_ERROR_CODE SetID(int ID, EAF_ID alias)
        {
            if (8 != IntPtr.Size)
            {
                //32位
                return EAFSetID32(ID, alias);
            }
            else
            {
                //64位
                return EAFSetID64(ID, alias);
            }
        }

        /// <summary>
        /// Fields use the default sequential layout, in declaration order: a 4-byte ID, 64 name
        /// bytes, then two ints, 76 bytes in all. Reordering or adding fields would misread what
        /// the native side writes. The Name property adds nothing to the layout.
        /// </summary>
        public struct EAF_INFO
        {
            public int ID;
            /// <summary>
            /// ByValArray stores the 64 bytes inline in the struct, not as a pointer.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 64, ArraySubType = UnmanagedType.U1)]
            public byte[] name;
            public int MaxStep;                           // 最大步数
            public int MaxSpeed;                        // 步数/s
            /// <summary>
            /// Decodes the fixed buffer as ASCII and removes only trailing NULs. For example, "EAF"
            /// followed by 61 zero bytes gives "EAF". Bytes above 127 decode as '?'. A default
            /// EAF_INFO has a null array, and Encoding.GetString throws ArgumentNullException on
            /// null.
            /// </summary>
            public string Name
            {
                get
                {
                    return System.Text.Encoding.ASCII.GetString(name).TrimEnd('\0');
                }
            }
        }

        /// <summary>
        /// Returned by value from every native call except EAFGetNum. The underlying type is int,
        /// so any status the native side returns is carried through, even one with no name here.
        /// </summary>
        public enum EAF_ERROR_CODE {
		    /// <summary>
		    /// Codes after this one count up from 0 in declaration order, so EAF_ERROR_CLOSED is 9.
		    /// </summary>
		    EAF_SUCCESS = 0,
		    EAF_ERROR_INVALID_INDEX,
		    EAF_ERROR_INVALID_ID,
		    EAF_ERROR_INVALID_VALUE,
		    EAF_ERROR_REMOVED,
		    EAF_ERROR_MOVING,
		    EAF_ERROR_ERROR_STATE,
		    EAF_ERROR_GENERAL_ERROR,
		    EAF_ERROR_NOT_SUPPORTED,
		    EAF_ERROR_CLOSED,
		    /// <summary>
		    /// END is set to -1 explicitly, so it does not continue the count.
		    /// </summary>
		    EAF_ERROR_END = -1,
		    /// <summary>
		    /// These two aliases equal EAF_SUCCESS, so comparing with any of the three names tests
		    /// for 0. Enum.ToString on 0 may print any of the three names.
		    /// </summary>
		    EAF_ERROR_SUCCESS = EAF_SUCCESS,
		    EAF_ERROR_NO_ERROR = EAF_SUCCESS,
	    }



       /// <summary>
       /// Carries 8 raw bytes, read by GetSerialNumber and written by SetID.
       /// </summary>
       public struct EAF_ID
        {
            /// <summary>
            /// The array is stored inline as exactly 8 unsigned bytes in the native layout.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8, ArraySubType = UnmanagedType.U1)]
            public  byte[] id ;
        
        }

}
}
