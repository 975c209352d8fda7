/*
 * Declares the managed side of a native camera interface: two callback delegates,
 * sequential-layout structs that mirror native records field by field, and enums for the integer
 * codes those records carry. Nothing here runs logic. Correctness rests on each struct's field
 * order, field widths and fixed array lengths matching the native definitions, because the
 * marshaler copies fields by position. Larger records nest smaller ones by value, as tDevLoadInfo
 * holds tDevEnumInfo, which holds tDevInfo, so a size change in an inner struct shifts every later
 * field of the outer ones. The media type code packs three fields into one 32-bit number, and the
 * mask members take it apart.
 */
using System;
using System.Runtime.InteropServices;

namespace GARVAVO
{
    /// <summary>
    /// Native code calls through this delegate, so whoever passes one must keep a reference to it
    /// alive, for instance in a field, for as long as it stays registered. A collected delegate
    /// leaves the native side holding a dangling function pointer. With no UnmanagedFunctionPointer
    /// attribute, the platform default calling convention applies.
    /// </summary>
    public delegate void CAMERA_DISPLAY_PROC(IntPtr handle, IntPtr hdc, ref DisplayWindow pDisplayWindow, IntPtr lpParam);

    /// <summary>
    /// The same lifetime rule applies here. pFrameBuffer is a raw native address, so pixels must be
    /// copied out with Marshal.Copy or read through unsafe code, and pFrameInfo is the only size
    /// information the signature carries. For example, an 8-bit single-channel 640 by 480 frame
    /// needs 640 × 480 = 307200 bytes. Copy the data before returning if it must outlive the call.
    /// </summary>
    public delegate void CAMERA_SNAP_PROC(IntPtr handle, IntPtr pFrameBuffer, ref stImageInfo pFrameInfo, IntPtr lpParam);

    /// <summary>
    /// Fields are 32-bit int in C#, so this struct is 16 bytes; its size must match the native
    /// layout or every field after WinRect in DisplayWindow is misread.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct RECT
    {
        public int left;
        public int top;
        public int right;
        public int bottom;
    }

    /// <summary>
    /// Both uints take 4 bytes and each RECT takes 16, so WinRect starts at offset 8, ImageRect at
    /// 24, and the struct is 40 bytes. Being made only of 32-bit integers, it is blittable.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct DisplayWindow
    {
        public uint ImageWidth;
        public uint ImageHeight;
        public RECT WinRect;
        public RECT ImageRect;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct FrameStatistic
    {
        public uint iTotal;    //handle开始时到调用此函数时刻总帧数
        public uint iCapture;   //handle开始时到调用此函数时刻抓拍帧数
        /// <summary>
        /// iLost is signed while the two counts above are uint, so combining it with either count
        /// in C# arithmetic yields a long.
        /// </summary>
        public int iLost;    //handle开始时到调用此函数时刻丢帧数
    }

    /// <summary>
    /// With default packing, four uints fill offsets 0 to 15, the doubles land at 16 and 24 without
    /// padding, and Gain sits at 32. The size then rounds up from 36 to 40 to keep the doubles
    /// 8-byte aligned. uiMediaType is uint while emCameraMediaType is int-based, so comparisons
    /// need an explicit cast.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct stImageInfo
    {
        public uint iWidth;
        public uint iHeight;
        public uint TotalBytes;
        public uint uiMediaType;
        public double ExpTime;      //us
        public double ExpLineTime;  //us
        public uint Gain;         //*0.01倍
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct tResolutionRange
    {
        /// <summary>
        /// Order is height max, height min, width max, width min, and the native struct must use
        /// the same order since fields match by position.
        /// </summary>
        public int iHeightMax;
        public int iHeightMin;
        public int iWidthMax;
        public int iWidthMin;
        public uint uSkipModeMask;
        public uint uBinSumModeMask;
        public uint uBinAverageModeMask;
        public uint uResampleMask;
    }

    /// <summary>
    /// Holds three structs by value. tExpose and tResolutionRange contain only 4-byte fields, so no
    /// padding appears between them.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct tSensorCfg
    {
        public tExpose sExposeDesc;
        public tResolutionRange sResolutionRange;
        public tSdkImageResolution sMaxResolution;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct tExpose
    {
        public uint uiTargetMin;
        public uint uiTargetMax;
        public uint uiAnalogGainMin;
        public uint uiAnalogGainMax;
        public uint uiExposeTimeMin;
        public uint uiExposeTimeMax;
    }

    /// <summary>
    /// Each byte array is inline with its SizeConst length: 64 + 3 × 16 = 112 bytes put
    /// isPersistent at 112, three more 16-byte arrays run to 164, and byMac's six bytes end at 170,
    /// padded to 172. A default instance has null arrays, so allocate each with exactly its
    /// SizeConst length before marshalling to native code.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct tGigeNetworkInfo
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 64)]
        public byte[] acLocalNetCardName;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public byte[] acLocalIp;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public byte[] acLocalNetmask;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public byte[] acLocalGateway;
        /// <summary>
        /// A 4-byte uint between the local and camera blocks; its width keeps the following arrays
        /// at their native offsets.
        /// </summary>
        public uint isPersistent;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public byte[] acCameraIp;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public byte[] acCameraNetmask;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public byte[] acCameraGateway;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
        public byte[] byMac;
    }

    /// <summary>
    /// Values combine a high part with a low bit: 0x1200 | 0x1 is 0x1201, USB30 is 0x1301 and GIGE
    /// is 0x2001. They share bit 0, so test whole values rather than single flags.
    /// </summary>
    public enum emDeviceType
    {
        DEVICE_TYPE_UNKNOW = 0,
        DEVICE_TYPE_USB20 = (0x1200 | 0x1),
        DEVICE_TYPE_USB30 = (0x1300 | 0x1),
        DEVICE_TYPE_GIGE = (0x2000 | 0x1),
    }

    public enum emExtTrigSignal
    {
        EXT_TRIG_LEADING_EDGE = 0,      //上升沿触发
        EXT_TRIG_TRAILING_EDGE = 1,      //下降沿触发(默认)
        EXT_TRIG_HIGH_LEVEL = 2,      //高电平触发
        EXT_TRIG_LOW_LEVEL = 3,      //低电平触发
        EXT_TRIG_DOUBLE_EDGE = 4,      //双边沿触发,暂不支持
    }

    /// <summary>
    /// Each member is a distinct single bit from 0x01 to 0x40, so values can be ORed without
    /// colliding. The 8-bit and 16-bit variants are separate bits, not modifiers of the base types.
    /// </summary>
    public enum emFileType
    {
        FILE_JPG = 0x01,
        FILE_BMP = 0x02,
        FILE_RAW = 0x04,
        FILE_PNG = 0x08,
        FILE_BMP_8BIT = 0x10,
        FILE_PNG_8BIT = 0x20,
        FILE_RAW_16BIT = 0x40,
    }

    public enum emFlickerMode
    {
        FREQ_FLICKER_MODE_NULL = 0,
        FREQ_FLICKER_MODE_50HZ = 1,
        FREQ_FLICKER_MODE_60HZ = 2,
    }

    /// <summary>
    /// Horizontal is 0, so a zero-initialised value selects the horizontal mode.
    /// </summary>
    public enum emMirrorMode
    {
        MIRROR_MODE_H = (0),
        MIRROR_MODE_V = (1),
    }

    public enum emSdkDisplayMode
    {
        DISPLAYMODE_SCALE = 0,
        DISPLAYMODE_REAL = 1,
    }

    public enum emSdkLutChannel
    {
        LUT_CHANNEL_ALL = (0),
        LUT_CHANNEL_RED = (1),
        LUT_CHANNEL_GREEN = (2),
        LUT_CHANNEL_BLUE = (3),
    }

    public enum emSdkLutMode
    {
        GAMMA_DYNAMIC_MODE = (0),
        GAMMA_PRESET_MODE = (1),
        GAMMA_USER_MODE = (2),
    }

    public enum emSdkParameterMode
    {
        PARAM_MODE_BY_MODEL = 0,/**< 同一型号camera共享一组参数*/
        PARAM_MODE_BY_NAME = 1,/**< 相同名称camera共享一组参数*/
        PARAM_MODE_BY_SN = 2,/**< 相同SN的camera共享一组参数 */
        PARAM_MODE_IN_DEVICE = 3,/**< 保存在device里的*/
    };

    public enum emSdkParameterTeam
    {
        /// <summary>
        /// The default team is 0xff (255), outside the 0 to 3 range of teams A to D, so range
        /// checks on a team value must allow it separately.
        /// </summary>
        PARAMETER_TEAM_DEFAULT = 0xff, // 缺省参数组
        PARAMETER_TEAM_A = 0,    // 参数组A
        PARAMETER_TEAM_B = 1,    // 参数组B
        PARAMETER_TEAM_C = 2,    // 参数组C
        PARAMETER_TEAM_D = 3,    // 参数组D
    }

    /// <summary>
    /// Each page is one bit from bit 0 to bit 8, so pages combine with |. SETTING_PAGE_ALL is (1
    /// &lt;&lt; 24) - 1 = 0xFFFFFF, setting bits 0 through 23, which covers all nine defined pages
    /// plus fifteen unassigned bits.
    /// </summary>
    public enum emSettingPage
    {
        SETTING_PAGE_DEVINFO = (1 << 0),
        SETTING_PAGE_IMG_SETTING = (1 << 1),
        SETTING_PAGE_EXP_SETTING = (1 << 2),
        SETTING_PAGE_AWB_SETTING = (1 << 3),
        SETTING_PAGE_CROSS_LINE = (1 << 4),
        SETTING_PAGE_OUT_SETTING = (1 << 5),
        SETTING_PAGE_REL_SETTING = (1 << 6),
        SETTING_PAGE_GAMMA_SETTING = (1 << 7),
        SETTING_PAGE_GIGE_SETTING = (1 << 8),
        SETTING_PAGE_ALL = ((1 << 24) - 1)
    }

    public enum emStatisticsMode
    {
        STATISTICS_AVG = 0,/**< 采用全局平均值进行自动曝光/自动白平衡等。 该模式下性能较好 */
        STATISTICS_HIST = 1,/**< 采用直方图统计量进行自动曝光/自动白平衡等。 该模式下性能较差 */
        STATISTICS_WINDOW = 2,/**< 开窗统计模式 */
        STATISTICS_REFER_WINDOW = 3,/**< 参考窗口模式 */
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct tContrastRange
    {
        public int iMin;
        public int iMax;
    }

    /// <summary>
    /// tDevInfo is 596 bytes with 4-byte alignment, so bDevOpen lands at offset 596 and this struct
    /// is 600 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct tDevEnumInfo
    {
        public tDevInfo DevAttribute;
        public uint bDevOpen;
    }

    /// <summary>
    /// Offsets trace as follows. Eight arrays total 352 bytes, uInstance sits at 352, and acSn runs
    /// to 388. The three ushorts sit at 388, 390 and 392, and two padding bytes align DeviceID at
    /// 396. SymbolicName runs to 528, Name to 592, and SensorID at 592 ends the struct at 596
    /// bytes. Changing any SizeConst shifts everything after it. The text fields are raw bytes left
    /// for the caller to decode.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct tDevInfo
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = (32))]
        public byte[] acProductSeries;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = (32))]
        public byte[] acProductName;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = (32))]
        public byte[] acFriendlyName;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = (32))]
        public byte[] acLinkName;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = (128))]
        public byte[] acDriverName;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = (32))]
        public byte[] acDriverVersion;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = (32))]
        public byte[] acSensorType;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = (32))]
        public byte[] acPortType;
        public uint uInstance;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = (32))]
        public byte[] acSn;
        public ushort VendorID;
        public ushort DeviceDrvID;
        public ushort DeviceDrvVersionID;
        public uint DeviceID;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = (128))]
        public byte[] SymbolicName;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = (64))]
        public byte[] Name;
        public uint SensorID;
    }

    public enum emTriggerMode
    {
        TRIGGER_MODE_CONTINUOUS = 0,//连续模式
        TRIGGER_MODE_SOFT = 1,//软件触发
        TRIGGER_MODE_HARD = 2, //硬件触发
    }

    public enum emFrameMode
    {
        FRAME_SPEED_LOW = 0,//低速模式
        FRAME_SPEED_MIDDLE = 1,//中速模式
        FRAME_SPEED_HIGH = 2,//高速模式
    }

    /// <summary>
    /// Index order does not follow image size: 8 is 320X240 and 12 is 752X480, so a larger value
    /// does not mean a larger image.
    /// </summary>
    public enum emResolutionMode
    {
        IMAGEOUT_MODE_512X384 = 0, //512X384
        IMAGEOUT_MODE_640X480 = 1, //640X480
        IMAGEOUT_MODE_800X600 = 2, //800X600
        IMAGEOUT_MODE_1024X768 = 3, //1024X768
        IMAGEOUT_MODE_1280X720 = 4, //1280X720
        IMAGEOUT_MODE_1280X960 = 5, //1280X960
        IMAGEOUT_MODE_1920X1280 = 6, //1920X1280
        IMAGEOUT_MODE_2048X1536 = 7, //2048X1536
        IMAGEOUT_MODE_320X240 = 8, //320X240
        IMAGEOUT_MODE_1280X1024 = 9,//1280X1024
        IMAGEOUT_MODE_1600X1200 = 10,//1600X1200
        IMAGEOUT_MODE_2592X1944 = 11,//2592X1944
        IMAGEOUT_MODE_752X480 = 12,//752X480 BMP 27fps
        IMAGEOUT_MODE_768X576 = 13,//768X576
        IMAGEOUT_MODE_3664X2748 = 14,//3664X2748
        IMAGEOUT_MODE_1920X1080 = 15,//1920X1080
        /// <summary>
        /// Implicitly takes the value after 15, so it equals 16, the count of preset modes, and
        /// changes if a preset is inserted before it.
        /// </summary>
        IMAGEOUT_MODE_NUM,
        /// <summary>
        /// 0xff (255) sits apart from the presets, so loops bounded by IMAGEOUT_MODE_NUM never
        /// reach it.
        /// </summary>
        IMAGEOUT_MODE_CUSTOM = 0xff,//自定义分辨率
    }

    //相机色媒体格式定义
    public enum emCameraMediaType
    {
        /* Indication of gray or color sensor */
        CAMERA_MEDIA_TYPE_MONO = (0x01000000),
        /// <summary>
        /// A media type packs three fields: the top byte marks mono (0x01) or colour (0x02), the
        /// next byte is the OCCUPY size code, and the low 16 bits are a format ID.
        /// </summary>
        CAMERA_MEDIA_TYPE_RGB = (0x02000000),
        /// <summary>
        /// Shares 0x02000000 with CAMERA_MEDIA_TYPE_RGB, so Enum.ToString may report either name,
        /// and a switch cannot list both as separate cases.
        /// </summary>
        CAMERA_MEDIA_TYPE_COLOR = (0x02000000),
        /// <summary>
        /// Size codes occupy bits 16 to 23, and their hex byte equals the number in the name: 0x0A
        /// is 10, 0x18 is 24, 0x20 is 32.
        /// </summary>
        CAMERA_MEDIA_TYPE_OCCUPY1BIT = (0x00010000),
        CAMERA_MEDIA_TYPE_OCCUPY2BIT = (0x00020000),
        CAMERA_MEDIA_TYPE_OCCUPY4BIT = (0x00040000),
        CAMERA_MEDIA_TYPE_OCCUPY8BIT = (0x00080000),
        CAMERA_MEDIA_TYPE_OCCUPY10BIT = (0x000A0000),
        CAMERA_MEDIA_TYPE_OCCUPY12BIT = (0x000C0000),
        CAMERA_MEDIA_TYPE_OCCUPY16BIT = (0x00100000),
        CAMERA_MEDIA_TYPE_OCCUPY24BIT = (0x00180000),
        CAMERA_MEDIA_TYPE_OCCUPY32BIT = (0x00200000),

        /// <summary>
        /// These small values are low-bit format IDs, not complete media types; used alone, they
        /// lack the colour and size bytes. CAMERA_FORMAT_MONO is 0, the ID MONO8 uses.
        /// </summary>
        CAMERA_FORMAT_BAYGR8 = 8,
        CAMERA_FORMAT_BAYGR12 = 16,
        CAMERA_FORMAT_RGB = 20,
        CAMERA_FORMAT_BGR = 21,
        CAMERA_FORMAT_MONO = 0,

        /// <summary>
        /// 0xFF000000 exceeds int.MaxValue, so the constant needs unchecked((int)...) to fit the
        /// int-based enum and becomes -16777216. Converting it back to uint gives 0xFF000000 again.
        /// </summary>
        CAMERA_MEDIA_TYPE_COLOR_MASK = (unchecked((int)0xFF000000)),
        /// <summary>
        /// Worked example: MONO8 is 0x01000000 | 0x00080000 | 0 = 0x01080000. Masking with
        /// 0x00FF0000 gives 0x00080000, and shifting right by 16 gives 8.
        /// </summary>
        CAMERA_MEDIA_TYPE_EFFECTIVE_PIXEL_SIZE_MASK = (0x00FF0000),
        /// <summary>
        /// Keeps the low 16 bits; for BAYGR8 (0x01080008) it yields 8, matching
        /// CAMERA_FORMAT_BAYGR8.
        /// </summary>
        CAMERA_MEDIA_TYPE_ID_MASK = (0x0000FFFF),
        /// <summary>
        /// Keeps only the low 8 bits. Every ID listed here is under 256, so this mask and the ID
        /// mask give the same result for them.
        /// </summary>
        CAMERA_MEDIA_TYPE_MEDIA_FORMAT = (0x000000FF),

        /* Composition of pixels format */
        CAMERA_MEDIA_TYPE_BAYGR8 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY8BIT | CAMERA_FORMAT_BAYGR8),
        CAMERA_MEDIA_TYPE_BAYRG8 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY8BIT | 9), //Not used
        CAMERA_MEDIA_TYPE_BAYGB8 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY8BIT | 10),    //Not used
        CAMERA_MEDIA_TYPE_BAYBG8 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY8BIT | 11),    //Not used

        /// <summary>
        /// The unpacked 10-bit Bayer members carry the 16-bit size code, while the PACKED members
        /// below carry the 12-bit code.
        /// </summary>
        CAMERA_MEDIA_TYPE_BAYGR10 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY16BIT | 12),    //Not used
        CAMERA_MEDIA_TYPE_BAYRG10 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY16BIT | 13),    //Not used
        CAMERA_MEDIA_TYPE_BAYGB10 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY16BIT | 14),   //Not used
        CAMERA_MEDIA_TYPE_BAYBG10 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY16BIT | 15),   //Not used

        CAMERA_MEDIA_TYPE_BAYGR12 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY16BIT | CAMERA_FORMAT_BAYGR12),    //Not used
        CAMERA_MEDIA_TYPE_BAYRG12 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY16BIT | 17),    //Not used
        CAMERA_MEDIA_TYPE_BAYGB12 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY16BIT | 18),   //Not used
        CAMERA_MEDIA_TYPE_BAYBG12 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY16BIT | 19),   //Not used

        //GigE 相机支持的位深, 格式8, 10, 12, 14, 16 和Mono, RGB格式
        CAMERA_MEDIA_TYPE_BAYGR10_PACKED = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY12BIT | 38),//BGGR PACKED
        CAMERA_MEDIA_TYPE_BAYRG10_PACKED = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY12BIT | 39),//RGGB PACKED
        CAMERA_MEDIA_TYPE_BAYGB10_PACKED = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY12BIT | 40),//GRBG PACKED
        CAMERA_MEDIA_TYPE_BAYBG10_PACKED = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY12BIT | 41),//GBRG PACKED

        /// <summary>
        /// IDs 38 to 45 run on across the 10-bit and 12-bit packed groups. Both groups share the
        /// 12-bit size code, so only the ID separates them.
        /// </summary>
        CAMERA_MEDIA_TYPE_BAYGR12_PACKED = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY12BIT | 42),//BGGR PACKED
        CAMERA_MEDIA_TYPE_BAYRG12_PACKED = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY12BIT | 43),//RGGB PACKED
        CAMERA_MEDIA_TYPE_BAYGB12_PACKED = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY12BIT | 44),//GRBG PACKED
        CAMERA_MEDIA_TYPE_BAYBG12_PACKED = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY12BIT | 45),//GBRG PACKED

        /// <summary>
        /// IDs 46 to 49 continue directly after the packed group.
        /// </summary>
        CAMERA_MEDIA_TYPE_BAYGR16 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY16BIT | 46),//BGGR
        CAMERA_MEDIA_TYPE_BAYRG16 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY16BIT | 47),//RGGB
        CAMERA_MEDIA_TYPE_BAYGB16 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY16BIT | 48),//GRBG
        CAMERA_MEDIA_TYPE_BAYBG16 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY16BIT | 49),//GBRG

        /// <summary>
        /// RGB8 is 0x02000000 | 0x00180000 | 20 = 0x02180014.
        /// </summary>
        CAMERA_MEDIA_TYPE_RGB8 = (CAMERA_MEDIA_TYPE_RGB | CAMERA_MEDIA_TYPE_OCCUPY24BIT | CAMERA_FORMAT_RGB),
        CAMERA_MEDIA_TYPE_BGR8 = (CAMERA_MEDIA_TYPE_RGB | CAMERA_MEDIA_TYPE_OCCUPY24BIT | CAMERA_FORMAT_BGR),

        /// <summary>
        /// RGBA8 reuses ID 20 from RGB8, and BGRA8 reuses 21 from BGR8. Only the size byte (0x20
        /// against 0x18) tells them apart, so comparing IDs alone confuses the 24 and 32 variants.
        /// </summary>
        CAMERA_MEDIA_TYPE_RGBA8 = (CAMERA_MEDIA_TYPE_RGB | CAMERA_MEDIA_TYPE_OCCUPY32BIT | CAMERA_FORMAT_RGB),
        CAMERA_MEDIA_TYPE_BGRA8 = (CAMERA_MEDIA_TYPE_RGB | CAMERA_MEDIA_TYPE_OCCUPY32BIT | CAMERA_FORMAT_BGR),

        CAMERA_MEDIA_TYPE_MONO8 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY8BIT | 0),
        CAMERA_MEDIA_TYPE_MONO8_SIGNED = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY8BIT | 2),    //Not used
        CAMERA_MEDIA_TYPE_MONO10 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY16BIT | 3),    
        CAMERA_MEDIA_TYPE_MONO10_PACKED = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY12BIT | 4), //Not used
        CAMERA_MEDIA_TYPE_MONO12 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY16BIT | 5),  
        CAMERA_MEDIA_TYPE_MONO12_PACKED = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY12BIT | 6),   //Not used
        /// <summary>
        /// Takes ID 37, out of sequence with the other mono IDs 0 to 7, so code assuming mono IDs
        /// stay below 8 would miss it.
        /// </summary>
        CAMERA_MEDIA_TYPE_MONO14 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY16BIT | 37),
        CAMERA_MEDIA_TYPE_MONO16 = (CAMERA_MEDIA_TYPE_MONO | CAMERA_MEDIA_TYPE_OCCUPY16BIT | 7),
    }

    /// <summary>
    /// bAutoExposure takes offsets 0 to 3, then four padding bytes put ExposureTime at 8 so the
    /// double is aligned. fMinExposureTime likewise moves from 28 to 32, and the struct ends at 80
    /// bytes. Reordering fields moves these gaps and breaks the match with native code.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct tIspAe
    {
        public uint bAutoExposure;//自动曝光启动标志
        public double ExposureTime;     // Exposure time,0.01 to 5000.00ms
        public uint AnalogGain;       // 模拟gain= Value/100 xn,n=(0~4);Value=(0~399)
        public uint AeTarget;

        public int AeMode;
        public double fMinExposureTime;
        public double fMaxExposureTime;
        public int iMinAnalogGain;
        public int iMaxAnalogGain;
        public uint bAntiFlick;//启用走缸功能
        public uint FrequencySel;//走缸频率选择
        /// <summary>
        /// These four fields give a region as origin plus size, unlike RECT, which stores right and
        /// bottom edges.
        /// </summary>
        public int Left;
        public int Top;
        public int Width;
        public int Height;
    }

    //Gamma值设定
    [StructLayout(LayoutKind.Sequential)]
    public struct tIspGamma
    {
        public uint Mode;
        public uint Gamma;
        public uint GammaContrast;
        public uint PresetSel;
        /// <summary>
        /// Five ints held inline, 20 bytes, bringing the struct to 36 bytes. A new instance needs
        /// exactly five elements before it is sent to native code.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 5)]
        public int[] rev;
    }

    //相机白平衡相关参数
    [StructLayout(LayoutKind.Sequential)]
    public struct tIspWb
    {
        public uint bAutoWb;
        public uint DGainR;
        public uint DGainG;
        public uint DGainB;
        /// <summary>
        /// Origin plus size again, as in tIspAe, not the edge form of RECT.
        /// </summary>
        public int Left;
        public int Top;
        public int Width;
        public int Height;

        /// <summary>
        /// Nine ints held inline, 36 bytes after 32 bytes of scalar fields, for 68 in all. Allocate
        /// exactly nine elements before marshalling a new instance.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 9)]
        public int[] CCM;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct tDevLoadInfo
    {
        public tDevEnumInfo DevEnumInfo;
        public tDevLoadMode DevLoadMode;
    }

    /// <summary>
    /// Nests tIspAe, tIspWb and tIspGamma by value, so their arrays must be allocated before this
    /// struct goes to native code. The mode fields are plain uint: storing an enum value needs an
    /// explicit cast, and a value read back may lie outside the named members.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct tDevLoadMode
    {
        public tIspAe sIspAe;
        public tIspWb sIspWb;
        public uint TriggerMode;
        public uint ResolutionMode;
        public uint MediaTypeMode;
        public uint FrameSpeedMode;
        public uint Sharpness;
        public uint Saturation;
        public uint Contrast;
        public tIspGamma sIspGamma;
        public uint ParameterMode;
        public uint ParameterTeam;
        public uint MirrorHEn;
        public uint MirrorVEn;
        public uint ColorToGrayEn;
        public uint BlackLevel;
    }

    /// <summary>
    /// IntPtr fields are 4 bytes in a 32-bit process and 8 in a 64-bit one, so this struct's size
    /// and offsets depend on process bitness. The marshaler copies only the addresses. The
    /// pointed-to data stays in native memory and is read with Marshal.PtrToStructure per element,
    /// stepping by Marshal.SizeOf of the element type.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct tDeviceCfg
    {
        public tRgbGainRange sRgbGainRange;
        public tSaturationRange sSaturationRange;
        public tGammaRange sGammaRange;
        public tGammaContrastRange sGammaContrastRange;
        public tContrastRange sContrastRange;
        public tSharpnessRange sSharpnessRange;
        public tSdkIspCapacity sIspCapacity;
        public System.IntPtr pTriggerDesc;
        public int iTriggerDesc;
        public System.IntPtr pImageSizeDesc;
        public int iImageSizeDesc;
        public System.IntPtr pClrTempDesc;
        public int iClrTempDesc;
        public System.IntPtr pBayerTypeDesc;
        public int iBayerTypeDesc;
        public System.IntPtr pMediaTypeDesc;
        public int iMediaTypeDesc;
        public System.IntPtr pFrameSpeedDesc;
        public int iFrameSpeedDesc;
        public System.IntPtr pPackLenDesc;
        public int iPackLenDesc;
        public int iOutputIoCounts;
        public int iInputIoCounts;
        public System.IntPtr pPresetLutDesc;
        public int iPresetLut;
        public int iUserDataMaxLen;
        public uint bParamInDevice;
        public System.IntPtr pAeAlmSwDesc;
        public int iAeAlmSwDesc;
        public System.IntPtr pAeAlmHdDesc;
        public int iAeAlmHdDesc;
        public System.IntPtr pBayerDecAlmSwDesc;
        public int iBayerDecAlmSwDesc;
        public System.IntPtr pBayerDecAlmHdDesc;
        public int iBayerDecAlmHdDesc;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct tGammaContrastRange
    {
        public int iMin;
        public int iMax;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct tGammaRange
    {
        public int iMin;
        public int iMax;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct tRgbGainRange
    {
        public int iRGainMin;
        public int iRGainMax;
        public int iGGainMin;
        public int iGGainMax;
        public int iBGainMin;
        public int iBGainMax;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct tSaturationRange
    {
        public int iMin;
        public int iMax;
    }

    /// <summary>
    /// An int index followed by a 32-byte inline description, 36 bytes. tSdkBayerType,
    /// tSdkMediaType and tSdkPackLength append a uint, making them 40 bytes, so step through arrays
    /// of these types by their own size.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct tSdkAeAlgorithm
    {
        public int iIndex;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public byte[] acDescription;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct tSdkBayerDecodeAlgorithm
    {
        public int iIndex;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public byte[] acDescription;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct tSdkBayerType
    {
        public int iIndex;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public byte[] acDescription;
        /// <summary>
        /// This uint follows the 32-byte array at offset 36; compare it with emCameraMediaType
        /// values through a cast.
        /// </summary>
        public uint iMediaType;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct tSdkCameraCapbility
    {
        public tDeviceCfg tDeviceCapbility;
        public tSensorCfg tSensorCapbility;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct tSdkColorTemperatureDes
    {
        public int iIndex;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public byte[] acDescription;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct tSdkFrameSpeed
    {
        public int iIndex;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public byte[] acDescription;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct tSdkMediaType
    {
        public int iIndex;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public byte[] acDescription;
        public uint iMediaType;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct tSdkPackLength
    {
        public int iIndex;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public byte[] acDescription;
        public uint iPackSize;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct tSdkPresetLut
    {
        public int iIndex;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public byte[] acDescription;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct tSdkTrigger
    {
        public int iIndex;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public byte[] acDescription;
    }

    public enum emSdkInputIOMode
    {
        IOMODE_TRIG_INPUT = 0,
        IOMODE_GP_INPUT = 1,
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct tSharpnessRange
    {
        public int iMin;
        public int iMax;
    }

    public enum emSdkOutputIOMode
    {
        IOMODE_STROBE_OUTPUT = 0,
        IOMODE_GP_OUTPUT = 1,
        IOMODE_PWM_OUTPUT = 2,
    }

    public enum emStrobeControl
    {
        STROBE_SYNC_WITH_TRIG_AUTO = 0, //频闪灯开启，并和触发信号的上升沿同步，关闭动作软件自动控制
        STROBE_SYNC_WITH_TRIG_MANUAL = 1, //手动模式
    }

    public enum emAeExpMode
    {
        AE_EXP_MODE = 0,
        AE_FRAME_MODE = 1,
    }
}
