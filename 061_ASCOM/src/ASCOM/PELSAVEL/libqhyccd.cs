using System;
using System.Runtime.InteropServices;
using System.Text;
using static ASCOM.PELSAVEL.StructModel;

namespace ASCOM.PELSAVEL
{
    /// <summary>
    /// The camera library's functions. Unless said otherwise a function returns 0 on success and
    /// uint.MaxValue on failure; GetNORRETIAParam returns the value, or uint.MaxValue when the
    /// control can't be read.
    /// </summary>
    internal static class libqhyccd
    {
        const string DLL = "norretiaccd.dll";

        [DllImport(DLL)] public static extern uint InitNORRETIAResource();
        /// <summary>Returns how many cameras are attached.</summary>
        [DllImport(DLL)] public static extern uint ScanNORRETIA();
        [DllImport(DLL)] public static extern uint GetNORRETIAId(int index, StringBuilder id);
        /// <summary>Returns the camera's handle, IntPtr.Zero when no camera has the id.</summary>
        [DllImport(DLL)] public static extern IntPtr OpenNORRETIA(StringBuilder id);
        [DllImport(DLL)] public static extern uint InitNORRETIA(IntPtr handle);
        [DllImport(DLL)] public static extern uint CloseNORRETIA(IntPtr handle);
        [DllImport(DLL)] public static extern uint GetNORRETIANumberOfReadModes(IntPtr handle, ref uint count);
        [DllImport(DLL)] public static extern uint GetNORRETIAReadModeName(IntPtr handle, uint mode, StringBuilder name);
        [DllImport(DLL)] public static extern uint SetNORRETIAReadMode(IntPtr handle, uint mode);
        [DllImport(DLL)] public static extern uint SetNORRETIAStreamMode(IntPtr handle, byte mode);
        /// <summary>Chip size in mm, image size in pixels, pixel size in µm, bits per pixel.</summary>
        [DllImport(DLL)] public static extern uint GetNORRETIAChipInfo(IntPtr handle, ref double chipWidth, ref double chipHeight,
            ref uint imageWidth, ref uint imageHeight, ref double pixelWidth, ref double pixelHeight, ref uint bpp);
        [DllImport(DLL)] public static extern uint GetNORRETIAEffectiveArea(IntPtr handle, ref uint startX, ref uint startY,
            ref uint sizeX, ref uint sizeY);
        /// <summary>Returns 0 when the camera has the control.</summary>
        [DllImport(DLL)] public static extern uint IsNORRETIAControlAvailable(IntPtr handle, CONTROL_ID id);
        [DllImport(DLL)] public static extern uint GetNORRETIAParamMinMaxStep(IntPtr handle, CONTROL_ID id, ref double min,
            ref double max, ref double step);
        [DllImport(DLL)] public static extern double GetNORRETIAParam(IntPtr handle, CONTROL_ID id);
        [DllImport(DLL)] public static extern uint SetNORRETIAParam(IntPtr handle, CONTROL_ID id, double value);
        [DllImport(DLL)] public static extern uint ControlNORRETIATemp(IntPtr handle, double target);
        [DllImport(DLL)] public static extern uint SetNORRETIABinMode(IntPtr handle, uint binX, uint binY);
        /// <summary>The region in binned pixels.</summary>
        [DllImport(DLL)] public static extern uint SetNORRETIAResolution(IntPtr handle, uint startX, uint startY, uint sizeX, uint sizeY);
        /// <summary>Shutter 0 open, 1 closed.</summary>
        [DllImport(DLL)] public static extern uint ControlNORRETIAShutter(IntPtr handle, int status);
        [DllImport(DLL)] public static extern uint ExpNORRETIASingleFrame(IntPtr handle);
        [DllImport(DLL)] public static extern uint CancelNORRETIAExposingAndReadout(IntPtr handle);
        /// <summary>Waits for the exposure to end and reads the frame into data, row by row.</summary>
        [DllImport(DLL)] public static extern uint C_GetNORRETIASingleFrame(IntPtr handle, ref uint width, ref uint height,
            ref uint bpp, ref uint channels, byte[] data);
        /// <summary>Direction 0 west, 1 south, 2 north, 3 east; returns when the pulse has ended.</summary>
        [DllImport(DLL)] public static extern uint ControlNORRETIAGuide(IntPtr handle, uint direction, ushort duration);
        [DllImport(DLL)] public static extern uint C_GetQHYCCDFWVersion(IntPtr handle, byte[] buffer);
        [DllImport(DLL)] public static extern uint GetQHYCCDSDKVersion(ref uint year, ref uint month, ref uint day, ref uint subday);
        /// <summary>The order is the target slot as a digit.</summary>
        [DllImport(DLL)] public static extern uint SendOrder2QHYCCDCFW(IntPtr handle, string order, int length);
        /// <summary>The slot the wheel is at, as a digit.</summary>
        [DllImport(DLL)] public static extern uint GetQHYCCDCFWStatus(IntPtr handle, StringBuilder status);
    }
}
