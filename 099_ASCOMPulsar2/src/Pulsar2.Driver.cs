/*
 * Declares the native entry points of one unmanaged library for controlling a telescope mount,
 * plus the numeric codes those entry points take. Enumerate reports device ids through a callback,
 * Create turns an id into a handle, and every function from Initialize on takes that handle first,
 * with Release taking it back. Most getters hand values back through out parameters and return a
 * byte status, while text crosses as ANSI through caller-sized StringBuilder buffers. The
 * constants give the indexes for GetBoolean, GetInteger and GetString, the codes for speed,
 * direction, tracking, pier side and hemisphere, and factors for converting between radians,
 * degrees and hours.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace ASCOM.Pulsar2
{
    /// <summary>
    /// Carries no state: every member is a static extern or a constant, so an instance from the
    /// empty constructor adds nothing. A delegate passed to Enumerate is marshalled to a function
    /// pointer that stays valid only while the delegate is reachable, so the caller must keep a
    /// reference if the library calls back after Enumerate returns.
    /// </summary>
    public class Driver
    {
        //
        // Handling of callback functions like Enumerate()
        // 
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void EnumCallBack(uint Id);

        /// <summary>
        /// Every import resolves against this library name at its first call; if the library cannot
        /// be loaded, that call throws DllNotFoundException rather than anything failing at
        /// startup.
        /// </summary>
        private const string CameraDriverDllName = "meade.dll";

        public Driver() {}

        //
        // Library functions independent from particular driver instance
        //

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern void Enumerate(Driver.EnumCallBack e);

        /// <summary>
        /// Id has the same uint type that EnumCallBack receives; the uint returned is the Handle
        /// passed first to every instance function below and finally to Release.
        /// </summary>
        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern uint Create(uint Id);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern void Release(uint Handle);

        //
        // Instance functions
        //

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern void Initialize(uint Handle);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern void InitializeSync(uint Handle);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern void UnInitialize(uint Handle);

        /// <summary>
        /// With CharSet.Ansi the StringBuilder is marshalled as an ANSI character buffer;
        /// PortNameHigh is a separate uint argument, not taken from the builder.
        /// </summary>
        [DllImport(CameraDriverDllName, CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
        public static extern void SetPort(uint Handle, uint PortNameHigh,
                                          System.Text.StringBuilder PortName);

        /// <summary>
        /// dt shares its uint type and prefix with the dt* codes below, 0 through 5.
        /// </summary>
        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern void SetDeviceType(uint Handle, uint dt);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern void RegisterNotifyHWND(uint Handle, IntPtr HWND);

        /// <summary>
        /// Value comes back as a one-byte out byte, whereas a C# bool would be marshalled as a
        /// four-byte Win32 BOOL by default. The returned byte is a status separate from Value, and
        /// Index takes the gb* codes.
        /// </summary>
        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte GetBoolean(uint Handle, uint Index, out byte Value);

        /// <summary>
        /// Index takes the gi* codes, which jump from 1 to 128 for the four version entries.
        /// </summary>
        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte GetInteger(uint Handle, uint Index, out int Value);

        /// <summary>
        /// The marshaller sizes the native buffer from the StringBuilder's Capacity, so the caller
        /// sets Capacity before the call and passes a matching String_HIGH; the gs* codes select
        /// the text.
        /// </summary>
        [DllImport(CameraDriverDllName, CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte GetString(uint Handle, uint Index, Int32 String_HIGH,
                                            System.Text.StringBuilder String);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte GetFloat(uint Handle, uint Index, out Single Value);

        [DllImport(CameraDriverDllName, CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte EnumerateSpeed(uint Handle, uint Index, Int32 BufLen,
                                                 System.Text.StringBuilder Buf);

        /// <summary>
        /// Fetches the error text; its own entry point, as native exports have no overloads.
        /// </summary>
        [DllImport(CameraDriverDllName, CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte GetErrorString(uint Handle, Int32 ErrorStringHigh,
                                                 System.Text.StringBuilder ErrorString);

        /// <summary>
        /// Speed takes the ms* codes, from 0 for msGuide up to 3 for msSlew.
        /// </summary>
        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte SetSpeed(uint Handle, uint Speed);

        /// <summary>
        /// Direction takes the md* codes, and StopMove below takes the same set.
        /// </summary>
        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte StartMove(uint Handle, uint Direction);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte StopMove(uint Handle, uint Direction);

        /// <summary>
        /// GoTo and Synchronize take only the Handle; SetEQ is the shown call that hands RA and Dec
        /// to the library.
        /// </summary>
        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte GoTo(uint Handle);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte Synchronize(uint Handle);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte SetEQ(uint Handle, Double RA, Double Dec);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte SetJD(uint Handle, Double JD);

        /// <summary>
        /// The UTC date and time cross as seven separate Int32 fields rather than a structure, from
        /// Year down to MilliSecond.
        /// </summary>
        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte SetDateTimeUTC(uint Handle,
                                                 Int32 Year,
                                                 Int32 Month,
                                                 Int32 Day,
                                                 Int32 Hour,
                                                 Int32 Minute,
                                                 Int32 Second,
                                                 Int32 MilliSecond);

        /// <summary>
        /// Longitude comes before latitude here and in GetLonLat, while GetAltAz returns altitude
        /// before azimuth.
        /// </summary>
        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte SetCoordinates(uint Handle, Double Lon, Double Lat);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte InitGetState(uint Handle);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte GetRADec(uint Handle, out double RA, out double Dec);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte GetTargetRADec(uint Handle, out double RA, out double Dec);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte GetAltAz(uint Handle, out double Alt, out double Az);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte GetLonLat(uint Handle, out double Lon, out double Lat);

        /// <summary>
        /// ps is an Int32 that compares with the int ps* codes, just as GetTracking's value
        /// compares with the tr* codes.
        /// </summary>
        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte GetPierSide(uint Handle, out Int32 ps);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte GetTracking(uint Handle, out Int32 tracking);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte GetHAST(uint Handle, out double HA, out double ST);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte InitGetTracking(uint Handle);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte SetTracking(uint Handle, int Tracking);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte InitGetPierSide(uint Handle);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte SetPierSide(uint Handle, Int32 PierSide);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte InitGetHemisphere(uint Handle);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte SetHemisphere(uint Handle, int Hemisphere);

        /// <summary>
        /// RA and Dec pulses are sent together in one call, each as a duration in milliseconds.
        /// </summary>
        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte PulseGuide(uint Handle, Int32 RADurationMs, Int32 DecDurationMs);

        /// <summary>
        /// Like the parking and homing calls after it, this takes only the Handle; gbCanSetPark,
        /// gbCanPark, gbCanUnPark and gbCanFindHome are the GetBoolean indexes with matching names.
        /// </summary>
        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte SetPark(uint Handle);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte Park(uint Handle);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte Unpark(uint Handle);

        [DllImport(CameraDriverDllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte Home(uint Handle);

        public const uint dtUnknown = 0;
        public const uint dtLX200 = 1;
        public const uint dtLX200_16 = 2;
        public const uint dtAutostar = 3;
        public const uint dtAutostarII = 4;
        public const uint dtPulsar2 = 5;

        /// <summary>
        /// gb* codes are the Index values for GetBoolean and run without gaps from 0 to 14.
        /// </summary>
        public const uint gbConnected = 0;
        public const uint gbAtHome = 1;
        public const uint gbAtPark = 2;
        public const uint gbCanFindHome = 3;
        public const uint gbCanPark = 4;
        public const uint gbCanSetPark = 5;
        public const uint gbCanUnPark = 6;
        public const uint gbCanPulseGuide = 7;
        public const uint gbCanSetTracking = 8;
        public const uint gbCanSetHemisphere = 9;
        public const uint gbCanSetPierSide = 10;

        public const uint gbCanSlew = 11;
        public const uint gbCanSync = 12;
        public const uint gbSlewing = 13;
        public const uint gbGuideSlewing = 14;

        /// <summary>
        /// gi* codes index GetInteger; the version entries start at 128, so these constants leave 2
        /// to 127 unused.
        /// </summary>
        public const uint giAlignment = 0;
        public const uint giMaxPulseGuideTime = 1;
        public const uint giVersion1 = 128;
        public const uint giVersion2 = 129;
        public const uint giVersion3 = 130;
        public const uint giVersion4 = 131;

        /// <summary>
        /// al* codes are int, unlike the uint index codes, so they compare directly with the int
        /// Value that GetInteger returns.
        /// </summary>
        public const int alUnknown = 0;
        public const int alAltAz = 1;
        public const int alFork = 2;
        public const int alGEM = 3;

        public const uint gsTelescopeDescription = 0;
        public const uint gsManufacturer = 1;
        public const uint gsSerialNumber = 2;

        public const uint msGuide = 0;
        public const uint msCenter = 1;
        public const uint msFind = 2;
        public const uint msSlew = 3;
        
        /// <summary>
        /// md* codes are uint to match the Direction parameter of StartMove and StopMove; mdGoto
        /// (5) belongs to that same set.
        /// </summary>
        public const uint mdNone = 0;
        public const uint mdNorth = 1;
        public const uint mdSouth = 2;
        public const uint mdEast = 3;
        public const uint mdWest = 4;
        public const uint mdGoto = 5;
        
        /// <summary>
        /// tr*, ps* and hs* codes are int, matching the int or Int32 parameters of the tracking,
        /// pier-side and hemisphere calls.
        /// </summary>
        public const int trUnknown = 0;
        public const int trOff = 1;
        public const int trSideral = 2;
        public const int trLunar = 3;
        public const int trSolar = 4;
        public const int trCustom = 5;

        public const int psUnknown = 0;
        public const int psFork = 1;
        public const int psEast = 2;
        public const int psWest = 3;

        public const int hsUnknown = 0;
        public const int hsNorth = 1;
        public const int hsSouth = 2;

        /// <summary>
        /// Multiply by these factors to convert: 1 radian times RD gives about 57.2958 degrees, 90
        /// degrees times DR about 1.5708 radians, and 6 hours times HR about 1.5708 radians, while
        /// RH is about 3.8197. The integer 360 is divided by a double, so each result keeps its
        /// fraction.
        /// </summary>
        private const double TwoPi = Math.PI * 2;
        public const double RD = 360 / TwoPi; // Rad  -> Deg = 180/Pi
        public const double DR = TwoPi / 360; // Deg  -> Rad = Pi/180
        public const double RH = 24 / TwoPi; // Rad  -> Hours = 12/Pi
        public const double HR = TwoPi / 24; // Hours-> Rad = Pi/12
    }
}
