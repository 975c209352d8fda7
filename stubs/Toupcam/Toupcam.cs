// Stand-in for the camera SDK's managed wrapper, newer naming (class Toupcam): the members that the parts call,
// each handed to the native SDK stand-in (stubs/native/toupcam.c, loaded as libtoupcam.so). Results are the
// native HRESULTs: a call succeeds when it is not negative. A callback given to StartPullModeWithCallback gets
// EVENT_IMAGE, on a thread of its own, once for each triggered frame when it is ready to pull.
using System;
using System.Runtime.InteropServices;
using Microsoft.Win32.SafeHandles;

public class Toupcam
{
    public const ulong FLAG_FILTERWHEEL = 0x20000000000;
    public const ulong FLAG_AAF = 0x40000000000;

    public enum eOPTION : uint
    {
        OPTION_TRIGGER = 1, OPTION_BINNING, OPTION_BITDEPTH, OPTION_CG, OPTION_RAW, OPTION_TEC, OPTION_TECTARGET,
        OPTION_TEC_VOLTAGE, OPTION_TEC_VOLTAGE_MAX, OPTION_FAN, OPTION_HEAT, OPTION_HEAT_MAX, OPTION_LOW_NOISE,
        OPTION_BLACKLEVEL = 0x80000015,
        OPTION_FILTERWHEEL_SLOT = 0x16, OPTION_FILTERWHEEL_POSITION, OPTION_FILTERWHEEL, OPTION_OPEN_ERRORCODE, OPTION_TAILLIGHT,
        OPTION_CALLBACK_THREAD
    }

    public enum eEVENT : uint { EVENT_IMAGE = 0x0004, EVENT_DISCONNECTED = 0x0080 }

    // A guide pulse's direction, as the native ST4 call numbers them.
    public enum eDirection { DIRECTION_NORTH, DIRECTION_SOUTH, DIRECTION_EAST, DIRECTION_WEST }

    // The AAF focuser's actions: Set/GetPosition in steps, IsMoving 0 or 1, GetTemp in 0.1 C.
    public enum eAAF
    {
        AAF_SETPOSITION, AAF_GETPOSITION, AAF_ISMOVING, AAF_HALT, AAF_GETMAXINCREMENT, AAF_GETMAXSTEP, AAF_GETFINE, AAF_GETTEMP
    }

    public struct Resolution
    {
        public uint width;
        public uint height;
    }

    public struct ModelV2
    {
        public string name;
        public ulong flag;
        public uint maxspeed;
        public uint preview;        // number of resolutions; res[0] is the full size
        public float xpixsz;
        public float ypixsz;
        public Resolution[] res;
    }

    public struct DeviceV2
    {
        public string id;
        public ModelV2 model;
    }

    public struct FrameInfoV3
    {
        public uint width;
        public uint height;
    }

    public struct FrameInfoV4
    {
        public FrameInfoV3 v3;
    }

    public delegate void DelegateEventCallback(eEVENT nEvent);

    public class SafeCamHandle : SafeHandleZeroOrMinusOneIsInvalid
    {
        public SafeCamHandle() : base(true) { }

        protected override bool ReleaseHandle()
        {
            Toupcam_Close(handle);
            return true;
        }
    }

    private const string dll = "toupcam";
    [DllImport(dll)] static extern int Toupcam_Count();
    [DllImport(dll)] static extern int Toupcam_Info(int i, out IntPtr id, out IntPtr name, out ulong flag, out uint maxspeed, out uint preview, out float xpix, out float ypix);
    [DllImport(dll)] static extern int Toupcam_Res(int i, uint r, out uint w, out uint h);
    [DllImport(dll)] static extern SafeCamHandle Toupcam_Open(string id);
    [DllImport(dll)] static extern void Toupcam_Close(IntPtr h);
    [DllImport(dll)] static extern int Toupcam_put_Option(SafeCamHandle h, eOPTION o, int v);
    [DllImport(dll)] static extern int Toupcam_get_Option(SafeCamHandle h, eOPTION o, out int v);
    [DllImport(dll)] static extern int Toupcam_put_eSize(SafeCamHandle h, uint r);
    [DllImport(dll)] static extern int Toupcam_get_eSize(SafeCamHandle h, out uint r);
    [DllImport(dll)] static extern int Toupcam_get_Resolution(SafeCamHandle h, uint r, out int w, out int hh);
    [DllImport(dll)] static extern int Toupcam_get_Size(SafeCamHandle h, out int w, out int hh);
    [DllImport(dll)] static extern int Toupcam_get_ExpTimeRange(SafeCamHandle h, out uint min, out uint max, out uint def);
    [DllImport(dll)] static extern int Toupcam_put_ExpoTime(SafeCamHandle h, uint us);
    [DllImport(dll)] static extern int Toupcam_get_ExpoAGain(SafeCamHandle h, out ushort g);
    [DllImport(dll)] static extern int Toupcam_put_ExpoAGain(SafeCamHandle h, ushort g);
    [DllImport(dll)] static extern int Toupcam_get_ExpoAGainRange(SafeCamHandle h, out ushort min, out ushort max, out ushort def);
    [DllImport(dll)] static extern int Toupcam_put_Speed(SafeCamHandle h, ushort v);
    [DllImport(dll)] static extern int Toupcam_put_HZ(SafeCamHandle h, int v);
    [DllImport(dll)] static extern int Toupcam_put_Mode(SafeCamHandle h, int skip);
    [DllImport(dll)] static extern int Toupcam_put_Negative(SafeCamHandle h, int v);
    [DllImport(dll)] static extern int Toupcam_put_VignetEnable(SafeCamHandle h, int v);
    [DllImport(dll)] static extern int Toupcam_put_AutoExpoEnable(SafeCamHandle h, int v);
    [DllImport(dll)] static extern int Toupcam_put_LevelRange(SafeCamHandle h, ushort[] lo, ushort[] hi);
    [DllImport(dll)] static extern int Toupcam_put_Roi(SafeCamHandle h, uint x, uint y, uint w, uint hh);
    [DllImport(dll)] static extern int Toupcam_get_RawFormat(SafeCamHandle h, out uint fourcc, out uint bits);
    [DllImport(dll)] static extern int Toupcam_get_Temperature(SafeCamHandle h, out short t);
    [DllImport(dll)] static extern int Toupcam_StartPullMode(SafeCamHandle h);
    [DllImport(dll)] static extern int Toupcam_PullImage(SafeCamHandle h, IntPtr buf, int bits, out uint w, out uint hh);
    [DllImport(dll)] static extern int Toupcam_PullImageWithRowPitch(SafeCamHandle h, byte[] buf, int len, int still, int bits, int rowPitch, out uint w, out uint hh);
    [DllImport(dll)] static extern int Toupcam_get_FinalSize(SafeCamHandle h, out int w, out int hh);
    [DllImport(dll)] static extern int Toupcam_get_PixelSize(SafeCamHandle h, uint r, out float x, out float y);
    [DllImport(dll)] static extern int Toupcam_ST4PlusGuide(SafeCamHandle h, int dir, int ms);
    [DllImport(dll)] static extern int Toupcam_Trigger(SafeCamHandle h, ushort n);
    [DllImport(dll)] static extern int Toupcam_Flush(SafeCamHandle h);
    [DllImport(dll)] static extern int Toupcam_Stop(SafeCamHandle h);
    [DllImport(dll)] static extern int Toupcam_get_MonoMode(SafeCamHandle h);
    [DllImport(dll)] static extern int Toupcam_get_MaxBitDepth(SafeCamHandle h);
    [DllImport(dll)] static extern int Toupcam_get_FanMaxSpeed(SafeCamHandle h);
    [DllImport(dll)] static extern int Toupcam_AAF(SafeCamHandle h, eAAF a, int v, out int o);

    private readonly SafeCamHandle handle_;
    private readonly object events_ = new object();
    private DelegateEventCallback callback_;
    private System.Threading.Timer poll_;
    private bool signalled_;   // EVENT_IMAGE was raised for the frame of the last trigger

    private Toupcam(SafeCamHandle h) { handle_ = h; }

    public SafeCamHandle Handle => handle_;

    /// <summary>The HRESULT of the last option or AAF call.</summary>
    public int HResult { get; private set; }

    public static string HResult2String(int hr)
    {
        string text = Marshal.GetExceptionForHR(hr)?.Message;
        return string.IsNullOrEmpty(text) ? "Error 0x" + hr.ToString("X8") : text;
    }

    public static uint MAKEFOURCC(char a, char b, char c, char d) => (uint)a | (uint)b << 8 | (uint)c << 16 | (uint)d << 24;

    /// <summary>The attached devices, each with its model and resolutions.</summary>
    public static DeviceV2[] EnumV2()
    {
        var arr = new DeviceV2[Toupcam_Count()];
        for (int i = 0; i < arr.Length; i++)
        {
            ModelV2 m = new ModelV2();
            Toupcam_Info(i, out IntPtr id, out IntPtr name, out m.flag, out m.maxspeed, out m.preview, out m.xpixsz, out m.ypixsz);
            m.name = Marshal.PtrToStringAnsi(name);
            m.res = new Resolution[m.preview];
            for (uint r = 0; r < m.preview; r++)
                Toupcam_Res(i, r, out m.res[r].width, out m.res[r].height);
            arr[i] = new DeviceV2 { id = Marshal.PtrToStringAnsi(id), model = m };
        }
        return arr;
    }

    /// <summary>"@id" opens that device, null or "" the first; null when it can't be opened.</summary>
    public static Toupcam Open(string id)
    {
        SafeCamHandle h = Toupcam_Open(id);
        return h.IsInvalid ? null : new Toupcam(h);
    }

    public void Close()
    {
        lock (events_)
        {
            poll_?.Dispose();
            poll_ = null;
            handle_.Dispose();
        }
    }

    // Raises EVENT_IMAGE once the frame of the last trigger can be pulled (a null buffer only asks for its size).
    private void Poll()
    {
        lock (events_)
        {
            // Once signalled_ is set, only Trigger clears it. Frames that arrive with no Trigger
            // call between them raise no further event, whereas the SDK raises EVENT_IMAGE for
            // every frame, in video mode as well as when triggered.
            if (handle_.IsClosed || signalled_ || Toupcam_PullImage(handle_, IntPtr.Zero, 0, out _, out _) < 0) return;
            signalled_ = true;
            callback_(eEVENT.EVENT_IMAGE);
        }
    }

    public bool put_Option(eOPTION o, int v) => (HResult = Toupcam_put_Option(handle_, o, v)) >= 0;
    public bool get_Option(eOPTION o, out int v) => (HResult = Toupcam_get_Option(handle_, o, out v)) >= 0;
    public bool AAF(eAAF a, int v, out int o) => (HResult = Toupcam_AAF(handle_, a, v, out o)) >= 0;
    public bool AAF(eAAF a, int v) => AAF(a, v, out _);
    public bool put_eSize(uint r) => Toupcam_put_eSize(handle_, r) >= 0;
    public bool get_eSize(out uint r) => Toupcam_get_eSize(handle_, out r) >= 0;
    public bool get_Resolution(uint r, out int w, out int h) => Toupcam_get_Resolution(handle_, r, out w, out h) >= 0;
    public bool get_Size(out int w, out int h) => Toupcam_get_Size(handle_, out w, out h) >= 0;
    public bool get_ExpTimeRange(out uint min, out uint max, out uint def) => Toupcam_get_ExpTimeRange(handle_, out min, out max, out def) >= 0;
    public bool put_ExpoTime(uint us) => Toupcam_put_ExpoTime(handle_, us) >= 0;
    public bool get_ExpoAGain(out ushort g) => Toupcam_get_ExpoAGain(handle_, out g) >= 0;
    public bool put_ExpoAGain(ushort g) => Toupcam_put_ExpoAGain(handle_, g) >= 0;
    public bool get_ExpoAGainRange(out ushort min, out ushort max, out ushort def) => Toupcam_get_ExpoAGainRange(handle_, out min, out max, out def) >= 0;
    public bool put_Speed(ushort v) => Toupcam_put_Speed(handle_, v) >= 0;
    public bool put_HZ(int v) => Toupcam_put_HZ(handle_, v) >= 0;
    public bool put_Mode(bool skip) => Toupcam_put_Mode(handle_, skip ? 1 : 0) >= 0;
    public bool put_Negative(bool v) => Toupcam_put_Negative(handle_, v ? 1 : 0) >= 0;
    public bool put_VignetEnable(bool v) => Toupcam_put_VignetEnable(handle_, v ? 1 : 0) >= 0;
    public bool put_AutoExpoEnable(bool v) => Toupcam_put_AutoExpoEnable(handle_, v ? 1 : 0) >= 0;
    public bool put_LevelRange(ushort[] lo, ushort[] hi) => Toupcam_put_LevelRange(handle_, lo, hi) >= 0;
    public bool put_Roi(uint x, uint y, uint w, uint h) => Toupcam_put_Roi(handle_, x, y, w, h) >= 0;
    public bool get_RawFormat(out uint fourcc, out uint bits) => Toupcam_get_RawFormat(handle_, out fourcc, out bits) >= 0;
    public bool get_Temperature(out short t) => Toupcam_get_Temperature(handle_, out t) >= 0;
    public bool StartPullModeWithCallback(DelegateEventCallback callback)
    {
        lock (events_)
        {
            callback_ = callback;
            // Events here come from a timer that asks every 10 ms whether a frame can be pulled,
            // not from the native library as in the SDK's wrapper. Setting a new callback while
            // the timer runs only swaps callback_; the timer stays until Close.
            if (callback != null && poll_ == null) poll_ = new System.Threading.Timer(_ => Poll(), null, 10, 10);
        }
        return Toupcam_StartPullMode(handle_) >= 0;
    }
    // A null buffer only asks for the size of a frame that is ready.
    public bool PullImage(IntPtr buf, int bits, out uint w, out uint h) => Toupcam_PullImage(handle_, buf, bits, out w, out h) >= 0;
    // rowPitch 0: rows padded as the bits call for, -1: not padded. Fails when the frame doesn't fit the buffer.
    public bool PullImage(byte[] buf, int bStill, int bits, int rowPitch, out FrameInfoV4 info)
    {
        info = new FrameInfoV4();
        // Only the frame's width and height are filled in. The SDK's FrameInfoV3 also reports
        // other values, such as the frame's flag, sequence number and timestamp, which this struct
        // lacks.
        return Toupcam_PullImageWithRowPitch(handle_, buf, buf.Length, bStill, bits, rowPitch, out info.v3.width, out info.v3.height) >= 0;
    }
    public bool Trigger(ushort n)
    {
        lock (events_)
        {
            signalled_ = false;
            return Toupcam_Trigger(handle_, n) >= 0;
        }
    }
    public bool get_FinalSize(out int w, out int h) => Toupcam_get_FinalSize(handle_, out w, out h) >= 0;
    public bool get_PixelSize(uint r, out float x, out float y) => Toupcam_get_PixelSize(handle_, r, out x, out y) >= 0;
    public bool ST4PulseGuide(eDirection dir, uint ms) => Toupcam_ST4PlusGuide(handle_, (int)dir, (int)ms) >= 0;
    public bool Flush() => Toupcam_Flush(handle_) >= 0;
    public bool Stop() => Toupcam_Stop(handle_) >= 0;
    public bool MonoMode => Toupcam_get_MonoMode(handle_) == 0;
    public uint MaxBitDepth => (uint)Toupcam_get_MaxBitDepth(handle_);
    public uint FanMaxSpeed => (uint)Toupcam_get_FanMaxSpeed(handle_);
}
