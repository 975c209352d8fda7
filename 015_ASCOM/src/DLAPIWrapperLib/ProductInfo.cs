/*
 * Declares the managed shapes through which the wrapper library's COM camera object is reached:
 * the IDLCam interface plus the structs and enums its members pass and return. Callers hold an
 * IDLCam, read Info and status as value snapshots, and reach the sensor, TEC and FW objects
 * through it. Enums travel inside the structs as 4-byte integers. Every struct is marshaled
 * sequentially with 4-byte packing and each type carries a fixed Guid, so field order, field types
 * and Guids must stay in step with the native library.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace DLAPIWrapperLib
{
    /// <summary>
    /// COM interop type of the wrapper library: the Guid is the library's own, so it may not be
    /// changed independently of the library.
    /// </summary>
    [Guid("284a9207-84aa-400b-959a-c3be1b0dfbda")]
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct CameraInfo
    {
        /// <summary>
        /// Model is an int-backed enum and takes four bytes, like the uint fields after it, so the
        /// struct is five 4-byte fields, 20 bytes, with no padding.
        /// </summary>
        public CameraModel Model;
        public uint serialNumber;
        public uint firmwareRevision;
        public uint wifiFirmwareRevision;
        public uint numberOfSensors;
    }

    [Guid("3e36ba56-35e1-443a-abd3-3fc7294aa576")]
    public enum CameraModel
    {
        CameraModelAluma = 0,
        CameraModelReserved1 = 1,
        CameraModelReserved2 = 2,
        CameraModelAlumaCMOS = 3,
        CameraModelStarChaser = 4,
        CameraModelSTC = 5,
        CameraModelAC2020 = 6,
        CameraModelStarChaserE = 7,
        /// <summary>
        /// Invalid sits at 255, apart from the sequential values 0 to 7, so a check against the
        /// range 0 to 7 does not accept it.
        /// </summary>
        CameraModelInvalid = 255
    }

    [Guid("2FD89BBE-EFB0-4FF7-8613-E9BF3D35E167")]
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct CameraStatus
    {
        /// <summary>
        /// Both sensor states and ShutterStatus are int-backed enums, so every field here is four
        /// bytes and the struct is nine fields, 36 bytes, with no padding.
        /// </summary>
        public SensorStatus mainSensorState;
        public SensorStatus extSensorState;
        public float SensorTemperature;
        public float CoolerPower;
        public float HeatSinkTemperature;
        public float inputVoltage;
        public uint pulseGuideStatus;
        public uint flag;
        public ShutterStatus ShutterStatus;
    }

    [Guid("666F98F5-ACCF-4754-9371-402C0E3EF6F3")]
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct ExposureOptions
    {
        /// <summary>
        /// With Pack = 4 the layout is duration at offset 0, binX at 4, binY at 5, readoutMode at
        /// 6, and the three shorts at 8, 10 and 12, for 14 bytes rounded up to 16. Widening binX or
        /// binY would shift every later field.
        /// </summary>
        public float duration;
        public byte binX;
        public byte binY;
        public ushort readoutMode;
        /// <summary>
        /// These flags are declared as 2-byte shorts. A bool would marshal as a 4-byte value by
        /// default and break the layout.
        /// </summary>
        public short isLightFrame;
        public short useRbiPreflash;
        public short useExtTrigger;
    }

    [Guid("4141928F-9CAB-40D3-B31A-E2F5849BA815")]
    public enum FilterType
    {
        FilterTypeMonochrome = 0,
        FilterTypeColor = 1,
        FilterTypeSparseColor = 2,
        FilterTypeInvalid = 255
    }

    [Guid("004FC4E3-8576-44C7-86F1-80301EA7151A")]
    public enum FrameType
    {
        FrameTypeProgressive = 0,
        FrameTypeInterline = 1,
        FrameTypeBayerInterline = 2,
        FrameTypeInvalid = 255
    }

    /// <summary>
    /// ComImport with no InterfaceType attribute is treated as a dual interface, so the order of
    /// these members fixes the vtable slots and must not change. The DispIds set the dispatch
    /// numbers for late-bound callers.
    /// </summary>
    [ComImport]
    [Guid("CFFB31BD-D1C7-496A-AF6A-76E8878C8678")]
    public interface IDLCam
    {
        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Initialize();
        [DispId(2)]
        CameraInfo Info
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(2)]
            get;
        }
        /// <summary>
        /// Each get is a separate COM call that returns a copy of the struct. Changing fields on
        /// that copy never reaches the camera.
        /// </summary>
        [DispId(3)]
        CameraStatus status
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(3)]
            get;
        }
        /// <summary>
        /// abort is marshaled as a VARIANT and is optional, so callers may leave it out.
        /// </summary>
        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void PulseGuide([In] PulseGuideDirection direction, [In] uint duration, [In][Optional][MarshalAs(UnmanagedType.Struct)] object abort);
        /// <summary>
        /// The BSTR returned by the COM side is converted to a managed string by the marshaler.
        /// </summary>
        [DispId(6)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetSerial();
        [DispId(7)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        DLSensor GetSensor([In] uint index);
        [DispId(8)]
        DLTEC TEC
        {
            [DispId(8)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
        [DispId(10)]
        DLFW FW
        {
            [DispId(10)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
        /// <summary>
        /// This is declared as int, not bool, so callers receive the raw integer value.
        /// </summary>
        [DispId(11)]
        int CanPulseGuide
        {
            [DispId(11)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }
        [DispId(13)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Reset();
        [DispId(14)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int hasShutter();
    }

    [Guid("A145CF11-50E0-404E-9D7D-B981912A88D2")]
    public enum PulseGuideDirection
    {
        PulseGuideDirectionNorth = 0,
        PulseGuideDirectionSouth = 1,
        PulseGuideDirectionEast = 2,
        PulseGuideDirectionWest = 3
    }

    [Guid("421EF9E2-FDBC-4026-A079-D490D230CC5A")]
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct SensorCalibration
    {
        public uint substrateVoltage;
        public uint channelsInUse;
        /// <summary>
        /// ByValArray embeds exactly four elements inline. The struct is 4 + 4 + 16 + 16 + 4 = 44
        /// bytes.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4, ArraySubType = (UnmanagedType)80)]
        public uint[] adcGains;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4, ArraySubType = (UnmanagedType)80)]
        public int[] adcOffsets;
        public float eGain;
    }

    [Guid("253A305D-9132-4427-809F-2F2DAABE5689")]
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct SensorInfo
    {
        public uint Id;
        public SensorModel Model;
        public uint pixelsX;
        public uint pixelsY;
        public uint numberOfChannelsAvailable;
        public FilterType FilterType;
        public FrameType FrameType;
        public float pixelSizeX;
        public float pixelSizeY;
        /// <summary>
        /// flag is one byte at offset 36. Pack = 4 lets hasRbiPreflash align to 2, so one padding
        /// byte follows and hasRbiPreflash sits at 38, with minCoolerSetpoint at 40.
        /// </summary>
        public byte flag;
        public short hasRbiPreflash;
        public int minCoolerSetpoint;
        public int maxCoolerSetpoint;
        public uint maxBinX;
        public uint maxBinY;
        public float minExposureDuration;
        public float exposurePrecision;
    }

    [Guid("2C38FB86-9BD6-4DC2-944C-D067A4E57ADC")]
    public enum SensorModel
    {
        SensorModelKAI0340 = 0,
        SensorModelSONY_RESERVED = 1,
        SensorModelICX694 = 2,
        SensorModelICX814 = 3,
        SensorModelCCD4710 = 4,
        SensorModelCCD7700 = 5,
        SensorModelE2V_RESERVED1 = 6,
        SensorModelE2V_RESERVED2 = 7,
        /// <summary>
        /// The values are explicit, so declaring 9 before 8 does not change either number. Only the
        /// numeric values must match the native side.
        /// </summary>
        SensorModelKAF1603 = 9,
        SensorModelKAF0402 = 8,
        SensorModelKAF3200 = 10,
        SensorModelKAF8300 = 11,
        SensorModelKAI08050 = 16,
        SensorModelKAI04070 = 17,
        SensorModelRESERVEDB1 = 256,
        SensorModelRESERVEDC1 = 512,
        SensorModelGSENSE4040 = 768,
        SensorModelGSENSE4040BSI = 769,
        SensorModelGSENSE2020 = 1536,
        SensorModelP1300 = 1024,
        SensorModelIMX428 = 1280,
        SensorModelIMX428_7 = 1281,
        SensorModelInvalid = 255
    }

    [Guid("EC97D24B-EC9C-400E-A10F-773A34CF874D")]
    public enum SensorSetting
    {
        /// <summary>
        /// SensorSettingFirst and SensorSettingUseOverscan share 0, so converting 0 to text may
        /// give either name.
        /// </summary>
        SensorSettingFirst = 0,
        SensorSettingUseOverscan = 0,
        SensorSettingRbiPreflashDuration = 1,
        SensorSettingRbiPreflashFlushCount = 2,
        SensorSettingUseWindowHeater = 3,
        SensorSettingFanSpeed = 4,
        SensorSettingToggleIRLEDs = 5,
        SensorSettingUseOnChipBinning = 6,
        SensorSettingUseExtTrigger = 7,
        SensorSettingAutoFanMode = 8,
        SensorSettingShutterPolarity = 9,
        SensorSettingEnableStatusLED = 10,
        SensorSettingPartialExposureLength = 11,
        SensorSettingUseFWAsShutter = 12,
        SensorSettingAnalogGain0 = 13,
        SensorSettingAnalogGain1 = 14,
        /// <summary>
        /// Count equals the number of settings 0 to 14, so looping from First up to Count - 1
        /// visits each one. Adding a setting means raising Count and moving Invalid only if it
        /// would collide.
        /// </summary>
        SensorSettingCount = 15,
        SensorSettingInvalid = 255
    }

    [Guid("0D04E036-B700-4C90-B06B-C81F9AD31869")]
    public enum SensorStatus
    {
        SensorStatusIdle = 0,
        SensorStatusTrigger = 1,
        SensorStatusPreShutter = 2,
        SensorStatusDoShutterOpen = 3,
        SensorStatusStarting = 4,
        SensorStatusExposing = 5,
        SensorStatusDoShutterClose = 6,
        SensorStatusReading = 7,
        SensorStatusReadyToDownload = 8,
        SensorStatusHomingShutter = 9,
        SensorStatusInvalid = 255
    }

    [Guid("73605760-369F-45AA-A686-59DDA0CA48DF")]
    public enum ShutterStatus
    {
        ShutterClosed = 0,
        ShutterOpen = 1,
        ShutterClosing = 2,
        ShutterOpening = 3,
        ShutterRolling = 4,
        ShutterExcercising = 5,
        ShutterError = 6,
        /// <summary>
        /// Uninitialized uses 255, like the Invalid members of the other enums, and is not part of
        /// the 0 to 6 sequence.
        /// </summary>
        ShutterUninitialized = 255
    }

    [Guid("41B8139F-2BBC-49AB-B630-BAE388E175E4")]
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct Subframe
    {
        /// <summary>
        /// Six 4-byte ints make 24 bytes with no padding. binX and binY are int here but byte in
        /// ExposureOptions, so copying them between the two needs a narrowing cast.
        /// </summary>
        public int top;
        public int left;
        public int width;
        public int height;
        public int binX;
        public int binY;
    }
}
