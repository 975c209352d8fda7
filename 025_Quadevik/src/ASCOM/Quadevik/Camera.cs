/*
 * Exposes a ToupTek-SDK camera, reached through the native quadevik.dll, to ASCOM clients as a COM
 * ICameraV2 driver. The Connected setter does the main setup. It loads the native library and
 * picks a device along with its per-model settings, either from the ASCOM profile or from values
 * left by SetupDialog. It then opens and configures the camera and sizes one reusable frame
 * buffer. StartExposure applies binning, exposure time and ROI, starts pull mode once and triggers
 * a single frame. CameraState and ImageReady poll for that frame with a timeout, and ImageArray
 * pulls it into the buffer and converts it to ASCOM arrays. Almost every member calls
 * CheckConnected, so Connected must succeed first, and under SharpCap SetupDialog must be opened
 * before connecting.
 */
using System;
using System.Diagnostics;
using System.Collections;
using System.Runtime.InteropServices;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;

namespace ASCOM.Quadevik
{
    //
    // Your driver's ID is ASCOM.Quadevik.Camera
    //
    // The Guid attribute sets the CLSID for ASCOM.Quadevik.Camera
    // The ClassInterface/None attribute prevents an empty interface called
    // _Quadevik from being created and used as the [default] interface
    //
    [Guid("86859f3d-7254-4a26-b6dc-723936e0857a")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class Camera : ICameraV2
    {
        internal static string tname = "Quadevik";
        /// <summary>
        /// Used both as the ASCOM registration ID and as the profile key under which Camid and the
        /// per-model settings are read in Connected.
        /// </summary>
        internal static string driverID = "ASCOM.Quadevik.Camera";
        private static string driverDescription = "ASCOM Quadevik Driver";

        /// <summary>
        /// File name that TrytoLoadDll looks for first among modules already in the process, and
        /// otherwise loads from the x86 or x64 subfolder beside this assembly.
        /// </summary>
        internal static string dllname = "quadevik.dll";
        /// <summary>
        /// Module handle for the native SDK. Zero means not loaded yet: TrytoLoadDll then tries
        /// again, and Connected treats it as a missing DLL.
        /// </summary>
        private IntPtr _camdll = new IntPtr(0);

        //
        // PUBLIC COM INTERFACE ICameraV2 IMPLEMENTATION
        //

        #region Private properties and methods

        #region Windows API
        [DllImport("kernel32.dll", SetLastError = false)]
        static extern void OutputDebugStringW([MarshalAs(UnmanagedType.LPWStr)]string str);

        /// <summary>
        /// Millisecond tick counter used for exposure timeouts. The unsigned subtraction in
        /// CameraState and ImageReady still gives the right elapsed time when the counter wraps.
        /// </summary>
        [DllImport("kernel32.dll", SetLastError = false)]
        static extern UInt32 GetTickCount();

        [DllImport("kernel32.dll", SetLastError = false)]
        static public extern IntPtr LoadLibraryW([MarshalAs(UnmanagedType.LPWStr)]string dllToLoad);

        [DllImport("kernel32.dll", SetLastError = false)]
        static public extern IntPtr GetModuleHandleW([MarshalAs(UnmanagedType.LPWStr)] string strModuleName);
        #endregion

        #region Camera dll
        /// <summary>
        /// Starts an ST4 guide pulse on the open camera's handle. PulseGuide passes the ASCOM
        /// direction value and the duration to it unchanged.
        /// </summary>
        [DllImport("quadevik.dll", SetLastError = false)]
        static extern int Toupcam_ST4PlusGuide(ToupTek.SafeCamHandle h, int nDirect, int nDuration);

        /// <summary>
        /// Guide state query. IsPulseGuiding reports true exactly when this returns 0.
        /// </summary>
        [DllImport("quadevik.dll", SetLastError = false)]
        static extern int Toupcam_ST4PlusGuideState(ToupTek.SafeCamHandle h);

        #endregion
        #endregion

        #region ASCOM Registration

        // Register or unregister driver for ASCOM. This is harmless if already
        // registered or unregistered. 
        // 
        private static void RegUnregASCOM(bool bRegister)
        {
            // The profile object is disposed when registration finishes. DeviceType is set before
            // Register or Unregister so the entry is made under the Camera device type.
            using (var P = new ASCOM.Utilities.Profile())
            {
                P.DeviceType = "Camera";					//  Requires Helper 5.0.3 or later
                if (bRegister)
                    P.Register(driverID, driverDescription);
                else
                    P.Unregister(driverID);
            }
        }

        /// <summary>
        /// Called during COM registration. The Type argument is ignored and the fixed driverID is
        /// registered.
        /// </summary>
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            RegUnregASCOM(true);
        }

        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            RegUnregASCOM(false);
        }

        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="Camera"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public Camera()
        {
            // The host process name is checked once here. These four flags decide which settings
            // the setup dialog offers and, for SharpCap, the extra rules in SetupDialog and
            // Connected.
            sharpcap_ = System.Diagnostics.Process.GetCurrentProcess().ProcessName.Contains("SharpCap");
            maximdl_ = System.Diagnostics.Process.GetCurrentProcess().ProcessName.Contains("MaxIm_DL");
            astrolive_ = System.Diagnostics.Process.GetCurrentProcess().ProcessName.Contains("AstroLive");
            nebulosity3_ = System.Diagnostics.Process.GetCurrentProcess().ProcessName.Contains("Nebulosity3");

            // hasres_ is false under any of the four named hosts, and then SetupDialog never takes
            // a bin value from the dialog. hasrgb_ is false only under AstroLive.
            hasres_ = !sharpcap_ && !maximdl_ && !astrolive_ && !nebulosity3_;
            hasrgb_ = !astrolive_;

            // Loading early lets the quadevik.dll imports bind. A failure here is not reported;
            // Connected tries again and throws there if the module is still missing.
            TrytoLoadDll();
        }

        public void SetupDialog()
        {
            // Under SharpCap the dialog is refused while connected. In other hosts it opens, but
            // only the settings copied below are kept.
            if (connectedState_ && sharpcap_)
                throw new InvalidOperationException("Cannot show the setup dialog while the camera is connected.");

            using (SetupDialogForm F = new SetupDialogForm(driverID, camid_, cam_, connectedState_, hasres_, hasrgb_))
            {
                // Cleared before showing, whatever the dialog result. Under SharpCap, Connected
                // refuses to connect while this is still true, so the dialog must be opened at
                // least once per driver instance.
                setupdialog_ = false;
                var result = F.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    // Device choice, bin, bit depth and raw mode shape the open in Connected, so
                    // they are taken only while disconnected. The values after this block are
                    // stored in every case but reach the camera only on the next connect.
                    if (!connectedState_)
                    {
                        tinst_ = F.tinst;
                        camid_ = F.camid;
                        if (hasres_)
                            bin_ = F.bin;
                        bitdepth_ = F.bitdepth;
                        raw_ = F.raw;
                    }
                    speed_ = F.speed;
                    blacklevel_ = F.blacklevel;
                    again_ = F.again;
                    skip_ = F.skip;
                    islcg_ = F.islcg;
                }
            }
        }

        /// <summary>
        /// Always an empty list, so clients see no custom actions; Action throws for every name.
        /// </summary>
        public ArrayList SupportedActions
        {
            get
            {
                return new ArrayList();
            }
        }


        public string Action(string actionName, string actionParameters)
        {
            throw new ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        public void CommandBlind(string command, bool raw)
        {
            throw new MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            throw new MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw)
        {
            throw new MethodNotImplementedException("CommandString");
        }

        /// <summary>
        /// Does the same as the disconnect branch of Connected: closes the SDK camera and clears
        /// the exposure, connection and streaming flags. A second call finds cam_ null and only
        /// clears the flags.
        /// </summary>
        public void Dispose()
        {
            if (cam_ != null)
            {
                cam_.Close();
                cam_ = null;
            }
            exposuring_ = connectedState_ = started_ = false;
        }

        /// <summary>
        /// Ensures the native SDK module is in the process. A module already loaded by name is
        /// reused; otherwise the copy for the process bitness is loaded from beside this assembly.
        /// The handle stays zero if neither works.
        /// </summary>
        private void TrytoLoadDll()
        {
            if (_camdll == new IntPtr(0))
            {
                _camdll = GetModuleHandleW(dllname);
                if (_camdll == new IntPtr(0))
                {
                    var codebase = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
                    string plat;
                    // A 4-byte IntPtr means a 32-bit process, so the x86 subfolder is used;
                    // otherwise x64.
                    if (IntPtr.Size == 4)
                    {
                        plat = System.IO.Path.Combine(codebase, "x86");
                    }
                    else
                    {
                        plat = System.IO.Path.Combine(codebase, "x64");
                    }

                    plat = System.IO.Path.Combine(plat, dllname);
                    // If this load fails, _camdll stays zero and the next call tries again.
                    _camdll = LoadLibraryW(plat);
                }
            }
        }

        public bool Connected
        {
            get
            {
                return connectedState_;
            }
            set
            {
                // Setting the current value again does nothing, so a repeated connect does not
                // reopen the camera.
                if (value != connectedState_)
                {
                    if (value)
                    {
                        // Loading the SDK from the platform folder first lets the quadevik.dll
                        // imports bind to that already loaded module.
                        TrytoLoadDll();
                        if (_camdll == new IntPtr(0))
                        {
                            throw new ASCOM.DriverException("Connected failed, " + dllname + " is missing.");
                        }
                        // Under SharpCap, connecting before SetupDialog has been opened in this
                        // instance fails here.
                        if (sharpcap_ && setupdialog_)
                        {
                            throw new ASCOM.DriverException("Connected failed.");
                        }
                        // An empty camid_ means no device was chosen through SetupDialog, so the
                        // device and every per-model setting are read from the profile. A
                        // non-empty camid_ skips this block and uses the values the dialog left.
                        if (camid_ == null || camid_.Length <= 0)
                        {
                            // With no devices attached this block is skipped. camid_ then stays
                            // empty and the connect fails with the exception below.
                            var devices = ToupTek.ToupCam.EnumV2();
                            if (devices.Length > 0)
                            {
                                bool found = false;

                                Profile P = new Profile();
                                P.DeviceType = "Camera";					//  Requires Helper 5.0.3 or later					
                                // The saved Camid is compared with each enumerated id. If it is
                                // empty or no longer attached, the first device is used.
                                camid_ = P.GetValue(driverID, "Camid", "");

                                for (int i = 0; i < devices.Length; i++)
                                {
                                    if (camid_ == devices[i].id)
                                    {
                                        tinst_ = devices[i];
                                        found = true;
                                        break;
                                    }
                                }
                                if (!found || camid_ == null || camid_.Length <= 0)
                                {
                                    tinst_ = devices[0];
                                    camid_ = devices[0].id;
                                }
                                // Default speed, replaced below by the saved Speed for this model.
                                speed_ = (ushort)tinst_.model.maxspeed;

                                // Each optional setting is read from a subkey named after the
                                // model, so different models keep separate values. The current
                                // field value is the default for the lookup. This mask is the same
                                // one that later gates writing OPTION_BITDEPTH.
                                if (0 != (tinst_.model.flag & 0x20000F000UL))
                                {
                                    if (P.GetValue(driverID, "BitDepth", tinst_.model.name, bitdepth_ ? "true" : "false") == "true")
                                    {
                                        bitdepth_ = true;
                                    }
                                    else
                                    {
                                        bitdepth_ = false;
                                    }
                                }

                                if (0 != (tinst_.model.flag & 0x20UL))
                                {
                                    if (P.GetValue(driverID, "Skip", tinst_.model.name, skip_ ? "true" : "false") == "true")
                                    {
                                        skip_ = true;
                                    }
                                    else
                                    {
                                        skip_ = false;
                                    }
                                }

                                if (0 != (tinst_.model.flag & 0x4000000UL))
                                {
                                    if (P.GetValue(driverID, "Lcg", tinst_.model.name, islcg_ ? "true" : "false") == "true")
                                    {
                                        islcg_ = true;
                                    }
                                    else
                                    {
                                        islcg_ = false;
                                    }
                                }

                                // ushort.TryParse writes 0 when parsing fails, so an unparsable
                                // saved Speed gives speed 0 rather than the model maximum.
                                ushort.TryParse(P.GetValue(driverID, "Speed", tinst_.model.name, tinst_.model.maxspeed.ToString()), out speed_);

                                if (P.GetValue(driverID, "Raw", tinst_.model.name, raw_ ? "true" : "false") == "true")
                                {
                                    raw_ = true;
                                }
                                else
                                {
                                    raw_ = false;
                                }
                                // The black-level limit is 31 scaled by the first flag bit that
                                // matches, checked in order. For example, bit 0x1000 gives 124,
                                // 0x200002000 gives 496, 0x4000 gives 1984 and 0x8000 gives 7936.
                                // With none of them set it stays 31.
                                if (0 != (tinst_.model.flag & 0x400000UL))
                                {
                                    ushort maxbl = 31;
                                    if ((tinst_.model.flag & 0x1000UL) != 0)
                                        maxbl = (ushort)(maxbl * 4);
                                    else if ((tinst_.model.flag & 0x200002000UL) != 0)
                                        maxbl = (ushort)(maxbl * 16);
                                    else if ((tinst_.model.flag & 0x4000UL) != 0)
                                        maxbl = (ushort)(maxbl * 64);
                                    else if ((tinst_.model.flag & 0x8000UL) != 0)
                                        maxbl = (ushort)(maxbl * 256);

                                    // A missing saved level defaults to 0. A saved value above the
                                    // limit is clamped, so 5000 with a limit of 496 becomes 496.
                                    ushort.TryParse(P.GetValue(driverID, "BlackLevel", tinst_.model.name, "0"), out blacklevel_);

                                    if (blacklevel_ > maxbl)
                                        blacklevel_ = maxbl;

                                }
                                // again_ is a percentage of the analog gain range. It defaults to
                                // 100, is capped at 100, and is converted to SDK units after the
                                // camera opens.
                                ushort.TryParse(P.GetValue(driverID, "Again", tinst_.model.name, "100"), out again_);
                                if (again_ > 100)
                                    again_ = 100;

                                // The saved bin is clamped to 1..maxbin for the model. For
                                // example, a saved 4 on a model whose maxbin is 2 becomes 2. A
                                // failed parse gives 0, which is raised to 1.
                                short.TryParse(P.GetValue(driverID, "Bin", tinst_.model.name, bin_.ToString()), out bin_);
                                if (bin_ < 1)
                                    bin_ = 1;
                                else if (bin_ > BinUtil.maxbin(tinst_.model))
                                    bin_ = BinUtil.maxbin(tinst_.model);
                            }
                        }
                        // Reached both after the profile lookup and when SetupDialog supplied
                        // camid_. tinst_ must then describe this same device, because its model
                        // flags gate every option below.
                        if (camid_ != null && camid_.Length > 0)
                        {
                            cam_ = new ToupTek.ToupCam();
                            // If the open fails, connectedState_ stays false and the exception
                            // below is thrown.
                            if (cam_.Open("@" + camid_))
                            {
                                {
                                    UInt32 puiDef;
                                    // Exposure limits are in microseconds; the default value is
                                    // not used. Under Nebulosity3 the minimum is raised to 1000
                                    // µs.
                                    cam_.get_ExpTimeRange(out nMinExp_, out nMaxExp_, out puiDef);
                                    if (nMinExp_ < 1000 && Process.GetCurrentProcess().ProcessName.Contains("Nebulosity3"))
                                        nMinExp_ = 1000;

                                }
                                // Setting the trigger option to 1 pairs with the Trigger(1) in
                                // ExposureInternal and the Trigger(0) in StopExposure, which
                                // request and cancel frames.
                                cam_.put_Option(ToupTek.ToupCam.eOPTION.OPTION_TRIGGER, 1);

                                // set binning
                                int binning = 1;
                                UInt32 resolution;
                                // Bin2Res maps the bin onto a resolution index and a binning
                                // factor. StartExposure repeats this mapping and reapplies both
                                // when the camera's current values differ.
                                BinUtil.Bin2Res(tinst_.model, bin_, out resolution, out binning);
                                cam_.put_eSize(resolution);
                                if (binning > 1)
                                {
                                    // The factor is written with bit 0x80 added. StartExposure
                                    // compares the camera's value against this same combined
                                    // value.
                                    cam_.put_Option(ToupTek.ToupCam.eOPTION.OPTION_BINNING, binning | 0x80);
                                }

                                // set exposure settings
                                cam_.put_AutoExpoEnable(false);
                                cam_.put_VignetEnable(false);
                                cam_.put_Negative(false);
                                cam_.put_HZ(2);

                                cam_.put_Speed(speed_);

                                if (0 != (tinst_.model.flag & 0x400000UL))
                                {
                                    // Black level is written through a numeric option code, only
                                    // when the same flag bit that gated reading it from the
                                    // profile is set.
                                    cam_.put_Option((ToupTek.ToupCam.eOPTION)0x80000015u, blacklevel_);
                                }

                                ushort gain_min = 0;
                                ushort gain_max = 0;
                                ushort gain_def = 0;
                                if (cam_.get_ExpoAGainRange(out gain_min, out gain_max, out gain_def))
                                {
                                    // Integer division happens before the multiply. For example, a
                                    // range of 100..5000 with again_ 50 gives 4900/100 = 49, then
                                    // 49*50 = 2450, then plus 100 = 2550.
                                    ushort gain = (ushort)(((gain_max - gain_min) / 100) * again_ + gain_min);
                                    cam_.put_ExpoAGain(gain);
                                }

                                if (0 != (tinst_.model.flag & 0x20000F000UL))
                                {
                                    cam_.put_Option(ToupTek.ToupCam.eOPTION.OPTION_BITDEPTH, bitdepth_ ? 1 : 0);
                                }
                                if (0 != (tinst_.model.flag & 0x20UL))
                                {
                                    cam_.put_Mode(skip_);
                                }

                                if (0 != (tinst_.model.flag & 0x4000000UL))
                                {
                                    cam_.put_Option(ToupTek.ToupCam.eOPTION.OPTION_CG, islcg_ ? 0 : 1);
                                }

                                // Colour cameras always get put_Mode(false) here, so the skip
                                // setting applied just above survives only on mono cameras.
                                mono_ = cam_.MonoMode;
                                if (!mono_)
                                    cam_.put_Mode(false);

                                // Raw mode decides both the pixel format PullImage delivers and
                                // the buffer layout chosen below.
                                cam_.put_Option(ToupTek.ToupCam.eOPTION.OPTION_RAW, raw_ ? 1 : 0);

                                ushort[] levelRangeLow = { 0, 0, 0, 0 };
                                ushort[] levelRangeHigh = { 255, 255, 255, 255 };
                                // Output levels are set to the full 0..255 span on each of the
                                // four channels.
                                cam_.put_LevelRange(levelRangeLow, levelRangeHigh);

                                int ww = 0;
                                int hh = 0;
                                // Query the resolution of image
                                cam_.get_Resolution(0, out ww, out hh);
                                // Processed rows are padded to a multiple of 4 bytes. For example,
                                // a width of 1001 gives (8008+31)/32*4 = 1004 bytes per row in
                                // mono and (24024+31)/32*4 = 3004 bytes per row in RGB.
                                int bufsize = (ww * (mono_ ? 8 : 24) + 31) / 32 * 4 * hh;
                                if (raw_)
                                {
                                    // Raw frames have no row padding: one byte per pixel, or two
                                    // when bitdepth_ is set. getImage indexes them the same way.
                                    bufsize = ww * hh * (bitdepth_ ? 2 : 1);
                                }

                                // Sized once per connect for the frame at resolution index 0 and
                                // reused by every getImage call.
                                buf_ = new byte[bufsize];

                                // NumX/NumY start as that frame divided by the bin, and the ROI
                                // starts at the origin. For example, 4144x2822 at bin 2 gives
                                // 2072x1411.
                                xWidth_ = ww / (int)bin_;
                                yHeight_ = hh / (int)bin_;
                                xOffset_ = yOffset_ = 0;
                                // The connection counts only when both binned dimensions are
                                // positive; otherwise the exception below is raised.
                                if (xWidth_ > 0 && yHeight_ > 0)
                                {
                                    connectedState_ = true;
                                }
                            }
                        }
                        if (!connectedState_)
                        {
                            throw new ASCOM.DriverException("Connected failed.");
                        }
                    }
                    else
                    {
                        // Closing releases the SDK camera. The flags are cleared so the next
                        // connect and StartExposure start streaming again from scratch.
                        if (cam_ != null)
                        {
                            cam_.Close();
                            cam_ = null;
                        }
                        exposuring_ = connectedState_ = started_ = false;
                    }
                }
            }
        }

        public string Description
        {
            get { return driverDescription; }
        }

        public string DriverInfo
        {
            get
            {
                // Major and minor version only. The info string appends them directly after the
                // description.
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverInfo = driverDescription + String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverVersion = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                return driverVersion;
            }
        }

        public short InterfaceVersion
        {
            // set by the driver wizard
            get { return 2; }
        }

        public string Name
        {
            get
            {
                return tname;
            }
        }

        /// <summary>
        /// Clears only the local flag. Unlike StopExposure, no trigger cancel or flush is sent to
        /// the camera.
        /// </summary>
        public void AbortExposure()
        {
            CheckConnected("AbortExposure");
            exposuring_ = false;
        }

        /// <summary>
        /// Has no CheckConnected. It returns 0 instead of throwing when disconnected, when not in
        /// raw mode, or when the raw format cannot be read.
        /// </summary>
        public short BayerOffsetX
        {
            get
            {
                if (raw_ && connectedState_ && cam_ != null)
                {
                    UInt32 bformat;
                    UInt32 pixelDepth;
                    if (cam_.get_RawFormat(out bformat, out pixelDepth))
                    {
                        // Bayer offsets per raw pattern, paired with BayerOffsetY: GBRG gives
                        // (0,1), BGGR (1,1), GRBG (1,0), and any other format (0,0). Outside raw
                        // mode both are 0.
                        if (bformat == ToupTek.ToupCam.MAKEFOURCC('G', 'B', 'R', 'G'))
                        {
                            return 0;
                        }
                        if (bformat == ToupTek.ToupCam.MAKEFOURCC('B', 'G', 'G', 'R'))
                        {
                            return 1;
                        }
                        if (bformat == ToupTek.ToupCam.MAKEFOURCC('G', 'R', 'B', 'G'))
                        {
                            return 1;
                        }
                        return 0;
                    }
                }

                return 0;
            }
        }

        /// <summary>
        /// The Y half of the table described in BayerOffsetX, with the same fallbacks to 0.
        /// </summary>
        public short BayerOffsetY
        {
            get
            {
                if (raw_ && connectedState_ && cam_ != null)
                {
                    UInt32 bformat;
                    UInt32 pixelDepth;
                    if (cam_.get_RawFormat(out bformat, out pixelDepth))
                    {
                        if (bformat == ToupTek.ToupCam.MAKEFOURCC('G', 'B', 'R', 'G'))
                        {
                            return 1;
                        }
                        if (bformat == ToupTek.ToupCam.MAKEFOURCC('B', 'G', 'G', 'R'))
                        {
                            return 1;
                        }
                        if (bformat == ToupTek.ToupCam.MAKEFOURCC('G', 'R', 'B', 'G'))
                        {
                            return 0;
                        }
                        return 0;
                    }
                }

                return 0;
            }
        }

        /// <summary>
        /// BinX and BinY share bin_, so setting either changes both. The value is not range-checked
        /// here and only takes effect through Bin2Res at the next StartExposure. NumX and NumY are
        /// not recomputed when it changes.
        /// </summary>
        public short BinX
        {
            get
            {
                CheckConnected("BinX");
                return bin_;
            }
            set
            {
                CheckConnected("BinX");
                bin_ = value;
            }
        }

        public short BinY
        {
            get
            {
                CheckConnected("BinY");
                return bin_;
            }
            set
            {
                CheckConnected("BinY");
                bin_ = value;
            }
        }

        /// <summary>
        /// Has no CheckConnected. The SDK reports tenths of a degree, so 235 becomes 23.5. Any
        /// missing camera, unset flag bit or failed read ends in InvalidValueException.
        /// </summary>
        public double CCDTemperature
        {
            get
            {
                if (cam_ != null)
                {
                    if (0 != (tinst_.model.flag & 0x400UL))
                    {
                        Int16 temperature = 0;
                        if (cam_.get_Temperature(out temperature))
                        {
                            return temperature / 10.0;
                        }
                    }
                }
                throw new ASCOM.InvalidValueException("CCDTemperature");
            }
        }

        /// <summary>
        /// Idle until pull mode has started. While an exposure is flagged it turns idle once a
        /// frame is ready or once the timeout passes.
        /// </summary>
        public CameraStates CameraState
        {
            get
            {
                CheckConnected("CameraState");
                if (!started_)
                {
                    return CameraStates.cameraIdle;
                }
                if (exposuring_)
                {
                    // ImageReady is consulted first and may itself restart a stalled exposure and
                    // reset expotick_, so the timeout below is then measured from that restart.
                    if (ImageReady)
                    {
                        return CameraStates.cameraIdle;
                    }
                    // expotime_ is in milliseconds. For example, a 2.5 s exposure gives expotime_
                    // 2500, so the state falls back to idle 5500 ms after the trigger.
                    if (GetTickCount() - expotick_ > expotime_ + 3000)
                    {
                        exposuring_ = false;
                        return CameraStates.cameraIdle;
                    }

                    return CameraStates.cameraExposing;
                }
                return CameraStates.cameraIdle;
            }
        }

        /// <summary>
        /// Reads resolution index 0 on every call and does not use bin_, unlike NumX, which holds
        /// the binned width.
        /// </summary>
        public Int32 CameraXSize
        {
            get
            {
                CheckConnected("CameraXSize");
                int ww = 0;
                int hh = 0;
                cam_.get_Resolution(0, out ww, out hh);
                return ww;
            }
        }

        public int CameraYSize
        {
            get
            {
                CheckConnected("CameraYSize");
                int ww = 0;
                int hh = 0;
                cam_.get_Resolution(0, out ww, out hh);
                return hh;
            }
        }

        public bool CanAbortExposure
        {
            get
            {
                CheckConnected("CanAbortExposure");
                return true;
            }
        }

        public bool CanAsymmetricBin
        {
            get
            {
                CheckConnected("CanAsymmetricBin");
                return false;
            }
        }

        public bool CanFastReadout
        {
            get
            {
                CheckConnected("CanFastReadout");
                return false;
            }
        }

        /// <summary>
        /// Any of the bits in 0x30080 makes power reportable. CoolerPower derives it from the TEC
        /// voltage when bit 0x20000 is set, and reports on/off values for the 0x10080 bits.
        /// </summary>
        public bool CanGetCoolerPower
        {
            get
            {
                CheckConnected("CanGetCoolerPower");
                if (0 != (tinst_.model.flag & 0x30080UL))
                {
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Depends only on bit 0x200 of the model flags.
        /// </summary>
        public bool CanPulseGuide
        {
            get
            {
                CheckConnected("CanPulseGuide");
                if (0 != (tinst_.model.flag & 0x200UL))
                {
                    return true;
                }
                return false;
            }
        }

        public bool CanSetCCDTemperature
        {
            get
            {
                CheckConnected("CanSetCCDTemperature");
                if (0 != (tinst_.model.flag & 0x30000UL))
                {
                    return true;
                }
                return false;
            }
        }

        public bool CanStopExposure
        {
            get
            {
                CheckConnected("CanStopExposure");
                return true;
            }
        }

        /// <summary>
        /// Reports off when the TEC bit is set and the TEC option reads 0, or when the fan bit is
        /// set and the fan option reads 0. Otherwise it reports on for any 0x30080 bit, and throws
        /// when none is set. A failed option read leaves the default 1, which counts as on.
        /// </summary>
        public bool CoolerOn
        {
            get
            {
                CheckConnected("CoolerOn");
                if (0 != (tinst_.model.flag & 0x20000UL))
                {
                    int onoffParam = 1;
                    if (cam_.get_Option(ToupTek.ToupCam.eOPTION.OPTION_TEC, out onoffParam))
                    {
                        if (onoffParam == 0)
                            return false;
                    }
                }
                if (0 != (tinst_.model.flag & 0x10000UL))
                {
                    int onoffParam = 1;
                    if (cam_.get_Option(ToupTek.ToupCam.eOPTION.OPTION_FAN, out onoffParam))
                    {
                        if (onoffParam == 0)
                            return false;
                    }
                }

                if (0 != (tinst_.model.flag & 0x30080UL))
                {
                    return true;
                }

                throw new ASCOM.PropertyNotImplementedException("CoolerOn", true);


            }
            // Has no CheckConnected, and needs bit 0x20000 or 0x10000. Fan and TEC are switched
            // independently, each only when its own bit is set.
            set
            {
                if (0 == (tinst_.model.flag & 0x30000UL))
                {
                    throw new ASCOM.PropertyNotImplementedException("CoolerOn", true);
                }

                if (0 != (tinst_.model.flag & 0x10000UL))
                {
                    int onoffParam = 0;
                    if (value)
                    {
                        // On sets the fan to the SDK's maximum speed, and off writes 0.
                        onoffParam = (int)cam_.FanMaxSpeed;
                    }
                    cam_.put_Option(ToupTek.ToupCam.eOPTION.OPTION_FAN, onoffParam);
                }
                if (0 != (tinst_.model.flag & 0x20000UL))
                {
                    cam_.put_Option(ToupTek.ToupCam.eOPTION.OPTION_TEC, value ? 1 : 0);
                }
            }
        }

        /// <summary>
        /// With a TEC, power is the voltage as a percentage of its maximum, capped at 100. For
        /// example, 60 of 120 gives 50. A maximum of 0 or less reports 100. Without a TEC but with
        /// the 0x10080 bits, it reports 0 or 100 from CoolerOn.
        /// </summary>
        public double CoolerPower
        {
            get
            {
                CheckConnected("CoolerPower");
                if (0 != (tinst_.model.flag & 0x20000UL))
                {
                    {
                        if (!CoolerOn)
                            return 0;
                    }
                    int power_val = 0;
                    int power_val_max = 0;
                    cam_.get_Option(ToupTek.ToupCam.eOPTION.OPTION_TEC_VOLTAGE_MAX, out power_val_max);
                    if (power_val_max <= 0)
                        return 100;
                    cam_.get_Option(ToupTek.ToupCam.eOPTION.OPTION_TEC_VOLTAGE, out power_val);
                    double value = power_val * 100.0 / power_val_max;
                    if (value > 100)
                        value = 100;
                    return value;
                }
                if (0 != (tinst_.model.flag & 0x10080UL))
                {
                    if (!CoolerOn)
                        return 0;
                    return 100;
                }
                throw new ASCOM.PropertyNotImplementedException("CoolerPower", false);
            }
        }

        public double ElectronsPerADU
        {
            get
            {
                return 1.0;
            }
        }

        /// <summary>
        /// Converts the microsecond limit read at connect to seconds, so 3,600,000,000 µs becomes
        /// 3600 s.
        /// </summary>
        public double ExposureMax
        {
            get
            {
                CheckConnected("ExposureMax");
                return nMaxExp_ / 1000000.0;
            }
        }

        public double ExposureMin
        {
            get
            {
                CheckConnected("ExposureMin");
                // Includes the 1000 µs floor applied at connect under Nebulosity3, which reports
                // as 0.001 s.
                return nMinExp_ / 1000000.0;
            }
        }

        public double ExposureResolution
        {
            get
            {
                return 0.000001; // min 1 microsecond
            }
        }

        public bool FastReadout
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("FastReadout", false);
            }
            set
            {
                throw new ASCOM.PropertyNotImplementedException("FastReadout", true);
            }
        }

        public double FullWellCapacity
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("FullWellCapacity", false);
            }
        }

        /// <summary>
        /// Reads and writes raw SDK gain units, not the percentage used at connect. A value set
        /// here is not saved to the profile.
        /// </summary>
        public short Gain
        {
            get
            {
                CheckConnected("Gain");
                UInt16 gain;
                cam_.get_ExpoAGain(out gain);
                return (short)gain;
            }
            set
            {
                CheckConnected("Gain");
                cam_.put_ExpoAGain((UInt16)value);
            }
        }

        /// <summary>
        /// GainMin and GainMax read the same SDK range that Connected used to scale again_.
        /// </summary>
        public short GainMax
        {
            get
            {
                CheckConnected("GainMax");
                UInt16 gain_min, gain_max, gain_def;
                cam_.get_ExpoAGainRange(out gain_min, out gain_max, out gain_def);
                return (short)gain_max;
            }
        }

        public short GainMin
        {
            get
            {
                CheckConnected("GainMin");
                UInt16 gain_min, gain_max, gain_def;
                cam_.get_ExpoAGainRange(out gain_min, out gain_max, out gain_def);
                return (short)gain_min;
            }
        }

        public ArrayList Gains
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("Gains", true);
            }
        }

        public bool HasShutter
        {
            get
            {
                return false;   // Shutterless Design
            }
        }

        public double HeatSinkTemperature
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("HeatSinkTemperature", false);
            }
        }

        /// <summary>
        /// Pulls the waiting frame into buf_ and converts it to an Int32 array: [x, y] for raw or
        /// mono frames and [x, y, 3] for RGB. It throws when no frame is available or when its size
        /// is not NumX x NumY.
        /// </summary>
        private object getImage()
        {
            // Pinned so the garbage collector cannot move buf_ while the SDK writes into it. The
            // handle is freed on both paths before any exception is thrown.
            GCHandle gch = GCHandle.Alloc(buf_, GCHandleType.Pinned);
            UInt32 ww = 0, hh = 0;

            // Raw and mono frames are requested at 8 bits per pixel and colour frames at 24. For
            // raw 16-bit data the buffer still holds two bytes per pixel.
            if (!cam_.PullImage(gch.AddrOfPinnedObject(), (raw_ || mono_) ? 8 : 24, out ww, out hh))
            {
                gch.Free();
                throw new InvalidOperationException("Call to ImageArray before the image has been taken!");
            }
            gch.Free();


            // A frame whose size differs from NumX x NumY, such as one taken before a bin or ROI
            // change, is rejected after it has been consumed.
            if ((Int32)ww != xWidth_ || (int)hh != yHeight_)
            {
                throw new InvalidOperationException("Call to ImageArray before the image has been taken!");
            }

            if (raw_)
            {
                Int32[,] imageArray = new Int32[xWidth_, yHeight_];
                if (bitdepth_)
                {
                    // Samples are shifted up to fill 16 bits. For example, a 12-bit sensor gives a
                    // shift of 4, so 4095 becomes 65520, in line with MaxADU reporting 65535.
                    UInt16 shiftBits = (UInt16)(16 - cam_.MaxBitDepth);
                    for (int i = 0; i < yHeight_; i++)
                    {
                        for (int j = 0; j < xWidth_; j++)
                        {
                            // Reads two bytes per pixel with no row padding, matching the raw
                            // buffer size chosen in Connected. BitConverter uses the machine byte
                            // order.
                            imageArray[j, i] = BitConverter.ToUInt16(buf_, 2 * (i * xWidth_ + j)) << shiftBits;
                        }
                    }
                }
                else
                {
                    for (int i = 0; i < yHeight_; i++)
                    {
                        for (int j = 0; j < xWidth_; j++)
                        {
                            imageArray[j, i] = buf_[i * xWidth_ + j];
                        }
                    }
                }


                return imageArray;
            }
            if (mono_)
            {

                Int32[,] imageArray = new Int32[xWidth_, yHeight_];
                // Row stride must match the padded layout PullImage writes. For example, width
                // 1001 gives 1004 bytes, so each row skips 3 padding bytes.
                Int32 rowsize = (xWidth_ * 8 + 31) / 32 * 4;
                for (int i = 0; i < yHeight_; i++)
                {
                    for (int j = 0; j < xWidth_; j++)
                    {
                        imageArray[j, i] = buf_[i * rowsize + j];
                    }
                }
                return imageArray;
            }
            else
            {
                Int32[,,] imageArray = new Int32[xWidth_, yHeight_, 3];
                // Each pixel's three bytes are copied into planes 0, 1 and 2 in the order they sit
                // in the buffer.
                Int32 rowsize = (xWidth_ * 24 + 31) / 32 * 4;
                for (int i = 0; i < yHeight_; i++)
                {
                    for (int j = 0; j < xWidth_; j++)
                    {
                        imageArray[j, i, 0] = buf_[i * rowsize + j * 3];
                        imageArray[j, i, 1] = buf_[i * rowsize + j * 3 + 1];
                        imageArray[j, i, 2] = buf_[i * rowsize + j * 3 + 2];
                    }
                }
                return imageArray;
            }
        }
        /// <summary>
        /// Pulls a frame exactly as ImageArray does, then boxes every element into an object array
        /// of the same shape for variant-based clients.
        /// </summary>
        public object ImageArrayVariant
        {
            get
            {
                CheckConnected("ImageArrayVariant");
                var buff = getImage();
                if (buff is Int32[,])
                {
                    Int32[,] iarray = buff as Int32[,];
                    object[,] imageArray = new object[iarray.GetLength(0), iarray.GetLength(1)];
                    for (int i = 0; i < iarray.GetLength(1); i++)
                    {
                        for (int j = 0; j < iarray.GetLength(0); j++)
                        {
                            imageArray[j, i] = iarray[j, i];
                        }
                    }
                    return imageArray;
                }
                else if (buff is Int32[,,])
                {
                    Int32[,,] iarray = buff as Int32[,,];
                    object[,,] imageArray = new object[iarray.GetLength(0), iarray.GetLength(1), 3];
                    for (int i = 0; i < iarray.GetLength(1); i++)
                    {
                        for (int j = 0; j < iarray.GetLength(0); j++)
                        {
                            imageArray[j, i, 0] = iarray[j, i, 0];
                            imageArray[j, i, 1] = iarray[j, i, 1];
                            imageArray[j, i, 2] = iarray[j, i, 2];
                        }
                    }

                    return imageArray;
                }

                throw new ASCOM.InvalidOperationException("Bad ImageArray");
            }
        }

        public object ImageArray
        {
            get
            {
                CheckConnected("ImageArray");
                return getImage();
            }
        }

        /// <summary>
        /// Has no CheckConnected and returns false when disconnected. It probes the SDK for a
        /// waiting frame. A stalled exposure is re-triggered, a frame of the wrong size is flushed,
        /// and the exposing flag is cleared when a correct frame is waiting.
        /// </summary>
        public bool ImageReady
        {
            get
            {
                if (connectedState_ && cam_ != null)
                {
                    if (exposuring_ && GetTickCount() - expotick_ > expotime_ + 3000)
                    {
                        exposuring_ = false;

                        // After expotime_ plus 3000 ms with no frame, the exposure is triggered
                        // again, and ExposureInternal sets the flag and expotick_ anew.
                        ExposureInternal();

                    }
                    UInt32 ww = 0, hh = 0;
                    // No buffer is given here. Success and the reported size alone decide
                    // readiness, so getImage can pull the frame afterwards.
                    if (!cam_.PullImage(IntPtr.Zero, (raw_ || mono_) ? 8 : 24, out ww, out hh))
                    {
                        return false;
                    }
                    if (ww != xWidth_ || hh != yHeight_)
                    {
                        // Discards a frame of the wrong size, for example one left from an earlier
                        // ROI, so it is not reported as ready.
                        cam_.Flush();
                        return false;
                    }
                    exposuring_ = false;
                    return true;
                }
                return false;
            }
        }

        public bool IsPulseGuiding
        {
            get
            {
                CheckConnected("IsPulseGuiding");
                return Toupcam_ST4PlusGuideState(cam_.Handle) == 0;
            }
        }

        /// <summary>
        /// -1 marks that no exposure has started yet. StartExposure stores the requested duration,
        /// not the clamped one.
        /// </summary>
        double lastExposureDuration_ = -1;

        public double LastExposureDuration
        {
            get
            {
                if(lastExposureDuration_ < 0)
                    throw new ASCOM.DriverException("No exposure made yet");
                return lastExposureDuration_;
            }
        }

        /// <summary>
        /// MinValue marks that no exposure has been triggered. Set in UTC by ExposureInternal and
        /// formatted without a zone suffix.
        /// </summary>
        DateTime lastExposureStart_ = DateTime.MinValue;

        public string LastExposureStartTime
        {
            get
            {
                if(lastExposureStart_ == DateTime.MinValue)
                    throw new ASCOM.DriverException("No exposure made yet");
                return lastExposureStart_.ToString("yyyy-MM-ddTHH:mm:ss");
            }
        }

        /// <summary>
        /// 65535 only for 16-bit raw output on a sensor deeper than 8 bits; every other case,
        /// including disconnected, gives 255.
        /// </summary>
        public int MaxADU   // Maximum value that camera can produce
        {
            get
            {
                if (bitdepth_ && raw_ && connectedState_ && cam_ != null && cam_.MaxBitDepth > 8)
                {
                    return 65535;
                }

                return 255;
            }
        }

        public short MaxBinX
        {
            get
            {
                CheckConnected("MaxBinX");
                return BinUtil.maxbin(tinst_.model);
            }
        }

        public short MaxBinY
        {
            get
            {
                CheckConnected("MaxBinY");
                return BinUtil.maxbin(tinst_.model);
            }
        }

        /// <summary>
        /// Has no check on get, so it returns 0 before the first connect. Set values are in binned
        /// pixels and are scaled by the binning factor when StartExposure writes the ROI.
        /// </summary>
        public int NumX
        {
            get
            {
                return xWidth_;
            }
            set
            {
                CheckConnected("NumX");
                xWidth_ = value;
            }
        }

        public int NumY
        {
            get
            {
                return yHeight_;
            }
            set
            {
                CheckConnected("NumY");
                yHeight_ = value;
            }
        }

        public short PercentCompleted
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("PercentCompleted", false);
            }
        }

        /// <summary>
        /// Reads pixel size for resolution index 0, so the reported size does not change with
        /// binning.
        /// </summary>
        public double PixelSizeX
        {
            get
            {
                CheckConnected("PixelSizeX");
                if (cam_ != null)
                {
                    float pixel_x_size = 0;
                    float pixel_y_size = 0;
                    cam_.get_PixelSize(0, out pixel_x_size, out pixel_y_size);
                    return pixel_x_size;
                }
                return 0;
            }
        }

        public double PixelSizeY
        {
            get
            {
                CheckConnected("PixelSizeY");
                if (cam_ != null)
                {
                    float pixel_x_size = 0;
                    float pixel_y_size = 0;
                    cam_.get_PixelSize(0, out pixel_x_size, out pixel_y_size);
                    return pixel_y_size;
                }
                return 0;
            }
        }

        /// <summary>
        /// Returns as soon as the SDK call does; clients poll IsPulseGuiding to learn when the
        /// pulse ends.
        /// </summary>
        public void PulseGuide(ASCOM.DeviceInterface.GuideDirections Direction, int Duration)
        {
            CheckConnected("PulseGuide");
            Toupcam_ST4PlusGuide(cam_.Handle, (int)Direction, Duration);
        }

        public short ReadoutMode
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("ReadoutMode", false);
            }
            set
            {
                throw new ASCOM.PropertyNotImplementedException("ReadoutMode", true);
            }
        }

        public ArrayList ReadoutModes
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("ReadoutModes", false);
            }
        }

        public string SensorName
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("SensorName", false);
            }
        }

        /// <summary>
        /// Raw colour output always reports RGGB; the actual pattern is conveyed through
        /// BayerOffsetX and BayerOffsetY.
        /// </summary>
        public SensorType SensorType
        {
            get
            {
                CheckConnected("SensorType");
                if (!cam_.MonoMode)
                {
                    if (!raw_)
                        return DeviceInterface.SensorType.Color;
                    return DeviceInterface.SensorType.RGGB;
                }
                return DeviceInterface.SensorType.Monochrome;
            }
        }

        /// <summary>
        /// The target is stored in tenths of a degree and rounded on set, so -15.0 is written as
        /// -150 and read back as -15.0. It needs bit 0x20000 or 0x10000.
        /// </summary>
        public double SetCCDTemperature
        {
            get
            {
                CheckConnected("SetCCDTemperature");
                if (0 != (tinst_.model.flag & 0x30000UL))
                {
                    int temperature = 0;
                    cam_.get_Option(ToupTek.ToupCam.eOPTION.OPTION_TECTARGET, out temperature);
                    return temperature / 10.0;
                }
                throw new PropertyNotImplementedException("SetCCDTemperature");
            }
            set
            {
                CheckConnected("SetCCDTemperature");
                if (0 != (tinst_.model.flag & 0x30000UL))
                {
                    cam_.put_Option(ToupTek.ToupCam.eOPTION.OPTION_TECTARGET, (int)Math.Round(value * 10));
                    return;
                }
                throw new PropertyNotImplementedException("SetCCDTemperature");
            }
        }

        /// <summary>
        /// expotick_ is the tick count at the last trigger, and expotime_ is the exposure length in
        /// milliseconds. Together they form the timeout in CameraState and ImageReady.
        /// </summary>
        uint expotick_ = 0;
        uint expotime_ = 0;

        /// <summary>
        /// Exposure limits in microseconds, read when connecting and used to clamp StartExposure
        /// durations.
        /// </summary>
        uint nMinExp_ = 0;
        uint nMaxExp_ = 0;
        /// <summary>
        /// True once pull mode has started. It is cleared by a resolution change, StopExposure
        /// leaves it set, and disconnect clears it.
        /// </summary>
        bool started_ = false;
        /// <summary>
        /// expotick_ and exposuring_ are set before triggering, so a poll during the call already
        /// sees an exposure in progress. A failed trigger clears the flag, and the start time is
        /// recorded only on success.
        /// </summary>
        private void ExposureInternal()
        {
            expotick_ = GetTickCount();
            exposuring_ = true;
            if (cam_.Trigger(1))
            {
                lastExposureStart_ = DateTime.UtcNow;
            }
            else
            {
                exposuring_ = false;
            }
        }

        /// <summary>
        /// Reapplies the resolution and binning derived from bin_, clamps and sets the exposure
        /// time, writes the ROI, starts pull mode if needed and triggers one frame. When pull mode
        /// cannot start, nothing is triggered and no error is raised.
        /// </summary>
        public void StartExposure(double Duration, bool Light)
        {
            CheckConnected("StartExposure");
            UInt32 sizeidx = 0;
            UInt32 getresidx = 0;
            int binning = 1, getbinning = 1;
            BinUtil.Bin2Res(tinst_.model, bin_, out getresidx, out getbinning);
            cam_.get_eSize(out sizeidx);
            // A different resolution index needs the stream stopped first. Pull mode is then
            // restarted below with the new size.
            if(sizeidx != getresidx)
            {
                if(started_)
                {
                    cam_.Stop();
                    started_ = false;
                }
                cam_.put_eSize(getresidx);
                
            }

            {
                cam_.get_Option(ToupTek.ToupCam.eOPTION.OPTION_BINNING, out binning);
                // Rewritten only when the current option value differs from the factor with bit
                // 0x80 added, the same form Connected uses.
                if((getbinning | 0x80) != binning)
                {
                    cam_.put_Option(ToupTek.ToupCam.eOPTION.OPTION_BINNING, getbinning | 0x80);
                }
            }

            // Seconds are converted to microseconds and clamped. For example, 0.0005 s gives 500
            // µs, which is raised to 1000 µs when nMinExp_ is 1000.
            uint duration = (uint)Math.Round(Duration * 1000000);
            if (duration < nMinExp_)
                duration = nMinExp_;
            else if (duration > nMaxExp_)
                duration = nMaxExp_;
            cam_.put_ExpoTime(duration);


            // Offsets and sizes in binned pixels are scaled to sensor pixels. For example, NumX
            // 1000 with a factor of 2 gives an ROI width of 2000. A rejected ROI throws before
            // anything is triggered.
            if (!cam_.put_Roi((uint)(xOffset_ * getbinning), (uint)(yOffset_ * getbinning), (uint)(xWidth_ * getbinning), (uint)(yHeight_ * getbinning)))
            {
                throw new ASCOM.InvalidValueException("StartExposure");
            }

            //SNAP MODE
            if(!started_)
                started_ = cam_.StartPullModeWithCallback(null);

            // Converts the clamped microseconds to milliseconds for the timeout. For example,
            // 1,000,000 µs becomes 1000.
            if (started_)
            {
                expotime_ = duration / 1000;
                

                lastExposureDuration_ = Duration;
                ExposureInternal();
            }
        }

        int xOffset_ = 0;
        public int StartX
        {
            get
            {
                CheckConnected("StartX");
                return xOffset_;
            }
            set
            {
                CheckConnected("StartX");
                xOffset_ = value;
            }
        }

        int yOffset_ = 0;
        public int StartY
        {
            get
            {
                CheckConnected("StartY");
                return yOffset_;
            }
            set
            {
                CheckConnected("StartY");
                yOffset_ = value;
            }
        }

        /// <summary>
        /// Cancels the pending trigger and flushes queued frames, so ImageReady will not report the
        /// cancelled frame. Streaming stays started.
        /// </summary>
        public void StopExposure()
        {
            CheckConnected("StopExposure");
            if (cam_ != null)
            {
                cam_.Trigger(0);
                cam_.Flush();
            }
            exposuring_ = false;
        }

        #region Private properties and methods

        /// <summary>
        /// Requires both the connected flag and an open camera object.
        /// </summary>
        private void CheckConnected(string message)
        {
            if (!connectedState_ || cam_ == null)
            {
                throw new ASCOM.NotConnectedException(message + " Reason: not connected.");
            }
        }

        /// <summary>
        /// SDK camera object. It exists from a successful open until disconnect or Dispose.
        /// </summary>
        private ToupTek.ToupCam cam_ = null;
        /// <summary>
        /// Device entry chosen at connect. Its model flags gate cooling, guiding, black level, bit
        /// depth and the other optional features throughout.
        /// </summary>
        private ToupTek.ToupCam.InstanceV2 tinst_;
        /// <summary>
        /// Device id. Empty means Connected looks it up from the profile; set means SetupDialog
        /// chose it.
        /// </summary>
        private string camid_ = null;
        /// <summary>
        /// Symmetric bin shared by BinX and BinY, mapped to resolution and binning factor by
        /// Bin2Res.
        /// </summary>
        private Int16 bin_ = 1;
        private bool connectedState_ = false;
        private ushort speed_;
        private ushort blacklevel_;
        /// <summary>
        /// Analog gain as a percentage of the SDK range, 0..100, used only at connect.
        /// </summary>
        private ushort again_;
        private bool skip_ = false;
        private bool islcg_ = false;
        private bool raw_ = false;
        private bool mono_ = false;
        private bool bitdepth_ = false;
        /// <summary>
        /// Frame buffer sized at connect for the layout chosen by raw_, mono_ and bitdepth_, and
        /// reused by each getImage.
        /// </summary>
        private byte[] buf_ = null;
        /// <summary>
        /// True between a trigger and the point where a frame is seen, an abort or stop, or the
        /// CameraState timeout.
        /// </summary>
        private bool exposuring_ = false;
        private int xWidth_, yHeight_;

        /// <summary>
        /// Starts true and is cleared only by SetupDialog. Under SharpCap, Connected requires it to
        /// be false.
        /// </summary>
        private bool setupdialog_ = true;
        private bool sharpcap_;
        private bool maximdl_;
        private bool astrolive_;
        private bool nebulosity3_;
        private bool hasres_;
        private bool hasrgb_ = true;
        #endregion
    }
}
