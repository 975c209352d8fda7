using System;
using System.Runtime.InteropServices;
using System.Text;

namespace AlvaRa.ASISDK
{
    /// <summary>
    /// The camera library's functions and types, as the driver and its setup dialog call them. Each function is
    /// exported under its own name; the structures match the native ones field for field.
    /// </summary>
    public class ZALDETIACameraDll2
    {
        private const string DLL = "ZALDETIACamera2.dll";

        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern int ZALDETIAGetNumOfConnectedCameras();
        /// <summary>
        /// The camera at this position of the attached ones (0 to the count less 1).
        /// </summary>
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAGetCameraProperty(out ZALDETIA_CAMERA_INFO pCameraInfo, int iCameraIndex);
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAGetCameraPropertyByID(int iCameraID, out ZALDETIA_CAMERA_INFO pCameraInfo);
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAOpenCamera(int iCameraID);
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAInitCamera(int iCameraID);
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIACloseCamera(int iCameraID);
        /// <summary>
        /// Fails with ZALDETIA_ERROR_CAMERA_CLOSED for a camera that is not open.
        /// </summary>
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAGetNumOfControls(int iCameraID, out int piNumberOfControls);
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAGetControlCaps(int iCameraID, int iControlIndex, out ZALDETIA_CONTROL_CAPS pControlCaps);
        /// <summary>
        /// The control's value; 0 where the camera is closed or has no such control.
        /// </summary>
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern int ZALDETIAGetControlValue(int iCameraID, ZALDETIA_CONTROL_TYPE ControlType);
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIASetControlValue(int iCameraID, ZALDETIA_CONTROL_TYPE ControlType, int lValue);
        /// <summary>
        /// The region in binned pixels: a width of a multiple of 8, an even height.
        /// </summary>
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIASetROIFormat(int iCameraID, int iWidth, int iHeight, int iBin, ZALDETIA_IMG_TYPE Img_type);
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAGetROIFormat(int iCameraID, out int piWidth, out int piHeight, out int piBin, out ZALDETIA_IMG_TYPE pImg_type);
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIASetStartPos(int iCameraID, int iStartX, int iStartY);
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAGetStartPos(int iCameraID, out int piStartX, out int piStartY);
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAStartExposure(int iCameraID, ZALDETIA_BOOL bIsDark);
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAStopExposure(int iCameraID);
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAGetExpStatus(int iCameraID, out ZALDETIA_EXPOSURE_STATUS pExpStatus);
        /// <summary>
        /// The snapshot's frame; the size must be the region's width x height x (1, or 2 for RAW16).
        /// </summary>
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAGetDataAfterExp(int iCameraID, IntPtr pBuffer, int lBuffSize);
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAStartVideoCapture(int iCameraID);
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAStopVideoCapture(int iCameraID);
        /// <summary>
        /// The next frame of the capture, waiting up to iWaitms for it (-1: until it comes).
        /// </summary>
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAGetVideoData(int iCameraID, IntPtr pBuffer, int lBuffSize, int iWaitms);
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAPulseGuideOn(int iCameraID, ZALDETIA_GUIDE_DIRECTION direction);
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAPulseGuideOff(int iCameraID, ZALDETIA_GUIDE_DIRECTION direction);
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAGetSerialNumber(int iCameraID, out ZALDETIA_SN pSN);
        /// <summary>
        /// The alias kept in the camera, up to 8 bytes.
        /// </summary>
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAGetID(int iCameraID, out ZALDETIA_ID pID);
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIASetID(int iCameraID, ZALDETIA_ID ID);
        /// <summary>
        /// Offset at the highest dynamic range, offset at unity gain, gain and offset at the lowest read noise.
        /// </summary>
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAGetGainOffset(int iCameraID, out int pOffset_HighestDR, out int pOffset_UnityGain, out int pGain_LowestRN, out int pOffset_LowestRN);
        /// <summary>
        /// Offset at low gain, unity gain, high gain and the offset at high gain.
        /// </summary>
        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ZALDETIAGetLMHGainOffset(int iCameraID, out int pLOffset, out int pMGain, out int pHGain, out int pHOffset);
        /// <summary>
        /// The GPS data stamped on the start and end lines of the last snapshot.
        /// </summary>
        [DllImport(DLL, EntryPoint = "ZALDETIAGPSGetData", CallingConvention = CallingConvention.Cdecl)]
        public static extern ZALDETIA_ERROR_CODE ASIGPSGetData(int iCameraID, out ZALDETIA_GPS_DATA startLineGPSData, out ZALDETIA_GPS_DATA endLineGPSData);

        public enum ZALDETIA_BOOL
        {
            ZALDETIA_FALSE = 0,
            ZALDETIA_TRUE,
        }

        public enum ZALDETIA_BAYER_PATTERN
        {
            ZALDETIA_BAYER_RG = 0,
            ZALDETIA_BAYER_BG,
            ZALDETIA_BAYER_GR,
            ZALDETIA_BAYER_GB,
        }

        /// <summary>
        /// The setup dialog indexes a four-slot table by these values.
        /// </summary>
        public enum ZALDETIA_IMG_TYPE
        {
            ZALDETIA_IMG_RAW8 = 0,
            ZALDETIA_IMG_RAW16,
            ZALDETIA_IMG_Y8,
            ZALDETIA_IMG_END = -1,
        }

        public enum ZALDETIA_GUIDE_DIRECTION
        {
            ZALDETIA_GUIDE_NORTH = 0,
            ZALDETIA_GUIDE_SOUTH,
            ZALDETIA_GUIDE_EAST,
            ZALDETIA_GUIDE_WEST,
        }

        public enum ZALDETIA_EXPOSURE_STATUS
        {
            ZALDETIA_EXP_IDLE = 0,
            ZALDETIA_EXP_WORKING,
            ZALDETIA_EXP_SUCCESS,
            ZALDETIA_EXP_FAILED,
        }

        public enum ZALDETIA_ERROR_CODE
        {
            ZALDETIA_SUCCESS = 0,
            ZALDETIA_ERROR_NO_CAMERA,
            ZALDETIA_ERROR_CAMERA_CLOSED,
            ZALDETIA_ERROR_NOT_SUPPORTED,
            ZALDETIA_ERROR_OUT_OF_RANGE,
            ZALDETIA_ERROR_BUSY,
            ZALDETIA_ERROR_TIMEOUT,
            ZALDETIA_ERROR_BUFFER_SIZE,
        }

        /// <summary>
        /// Stored in a byte by the setup dialog. Temperature is in tenths of a degree, the target temperature in
        /// degrees, exposure in microseconds, the rolling interval in microseconds a line.
        /// </summary>
        public enum ZALDETIA_CONTROL_TYPE
        {
            ZALDETIA_GAIN = 0,
            ZALDETIA_EXPOSURE,
            ZALDETIA_GAMMA,
            ZALDETIA_WB_R,
            ZALDETIA_WB_B,
            ZALDETIA_BRIGHTNESS,
            ZALDETIA_BANDWIDTHOVERLOAD,
            ZALDETIA_OVERCLOCK,
            ZALDETIA_TEMPERATURE,
            ZALDETIA_FLIP,
            ZALDETIA_HIGH_SPEED_MODE,
            ZALDETIA_COOLER_POWER_PERC,
            ZALDETIA_TARGET_TEMP,
            ZALDETIA_COOLER_ON,
            ZALDETIA_MONO_BIN,
            ZALDETIA_FAN_ADJUST,
            ZALDETIA_PATTERN_ADJUST,
            ZALDETIA_ANTI_DEW_HEATER,
            ZALDETIA_HARDWARE_BIN,
            ZALDETIA_PWRLED_BRIGNT,
            ZALDETIA_GPS_SUPPORT,
            ZALDETIA_GPS_START_LINE,
            ZALDETIA_GPS_END_LINE,
            ZALDETIA_ROLLING_INTERVAL,
        }

        /// <summary>
        /// SupportedBins ends with a 0; a nonzero slot after it marks binning done in hardware.
        /// SupportedVideoFormat ends with ZALDETIA_IMG_END.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
        public struct ZALDETIA_CAMERA_INFO
        {
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
            public string Name;
            public double PixelSize;
            public int CameraID;
            public int MaxWidth;
            public int MaxHeight;
            public ZALDETIA_BOOL IsColorCam;
            public ZALDETIA_BAYER_PATTERN BayerPattern;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public int[] SupportedBins;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public ZALDETIA_IMG_TYPE[] SupportedVideoFormat;
            public ZALDETIA_BOOL IsCoolerCam;
            public ZALDETIA_BOOL IsUSB3Camera;
            public ZALDETIA_BOOL IsUSB3Host;
            public float ElecPerADU;
        }

        public struct ZALDETIA_CONTROL_CAPS
        {
            public ZALDETIA_CONTROL_TYPE ControlType;
            public int MinValue;
            public int MaxValue;
        }

        /// <summary>
        /// Eight bytes: a serial number, or an alias as text padded with zeros.
        /// </summary>
        public struct ZALDETIA_ID
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8, ArraySubType = UnmanagedType.U1)]
            public byte[] id;

            public string ID
            {
                get
                {
                    return Encoding.ASCII.GetString(id ?? new byte[0]).TrimEnd('\0');
                }
            }
        }

        public struct ZALDETIA_SN
        {
            public ZALDETIA_ID value;
        }

        /// <summary>
        /// Unused holds the same time as FITS text, "yyyy-MM-ddTHH:mm:ss.fff".
        /// </summary>
        public struct ZALDETIA_DATE_TIME
        {
            public int Year;
            public int Month;
            public int Day;
            public int Hour;
            public int Minute;
            public int Second;
            public int Msecond;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 23, ArraySubType = UnmanagedType.U1)]
            public byte[] Unused;
        }

        /// <summary>
        /// Altitude in tenths of a metre; Unused holds the position as text, "longitude,latitude" in degrees.
        /// </summary>
        public struct ZALDETIA_GPS_DATA
        {
            public ZALDETIA_DATE_TIME Datetime;
            public int Altitude;
            public int SatelliteNum;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 18, ArraySubType = UnmanagedType.U1)]
            public byte[] Unused;
        }
    }
}
