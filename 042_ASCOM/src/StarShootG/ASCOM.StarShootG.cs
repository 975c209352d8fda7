/*
 * Implements an ASCOM ICameraV2 camera driver, exposed to COM, on top of the Toupcam wrapper and
 * its native library. The constructor loads the native library. SetupDialog and the ASCOM Profile
 * supply the settings. Setting Connected to true opens the device, applies those settings, sizes
 * the frame buffer and computes the default subframe. StartExposure applies the resolution,
 * binning, exposure time and ROI, then fires a trigger. ImageReady peeks at the pending frame, and
 * ImageArray pulls it into buf_ and crops it into an int array. Most members call CheckConnected
 * first, so Connected must be set before them; the subframe fields are shared by SetXRoi, SetYRoi,
 * StartExposure and getImage.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections;
using System.Globalization;
using System.Reflection;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;

namespace ASCOM.StarShootG
{
    /// <summary>
    /// A single instance holds one open camera in cam_; almost all state lives in private fields
    /// that are filled while connecting and read by the ASCOM properties.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)] // For a dual interface (late binding and early binding), use: [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("ed99e690-86c5-4d51-8573-7ee1c8581520")]
    [ComVisible(true)]
    public class Camera : ICameraV2
    {
        /// <summary>
        /// Starts true and is cleared when SetupDialog builds its form; Connected refuses to
        /// connect while sharpcap_ is set and this is still true, so in that host the dialog has to
        /// be opened at least once first.
        /// </summary>
        private bool setupdialog_ = true;
        /// <summary>
        /// Passed to SetupDialogForm; the constructor clears it when astrolive_ or firecapture_ is
        /// set.
        /// </summary>
        private bool hasrgb_ = true;

        internal const string tname = "StarShootG";
        internal const string driverID = "ASCOM.StarShootG.Camera";
        private const string driverDescription = "ASCOM StarShootG Camera Driver";
        internal const string dllname = "starshootg.dll";
        /// <summary>
        /// Module handle of the native library; zero until TrytoLoadDll finds or loads it, and
        /// Connected refuses to connect while it is zero.
        /// </summary>
        private IntPtr _camdll = IntPtr.Zero;

        /// <summary>
        /// Set true only at the end of a successful connect, once the computed frame size is
        /// nonzero; CheckConnected requires both this and a non-null cam_.
        /// </summary>
        private bool connectedState_;
        private Toupcam cam_ = null;
        /// <summary>
        /// Descriptor of the chosen device; its model.flag bits decide which optional settings are
        /// read, applied and reported throughout the class.
        /// </summary>
        private Toupcam.DeviceV2 dev_;
        /// <summary>
        /// Device id; when null or empty, Connected enumerates devices and reads the rest of the
        /// settings from the Profile, otherwise it uses the values already in the fields.
        /// </summary>
        private string camid_;
        private UInt16 speed_;
        private UInt16 blacklevel_;
        /// <summary>
        /// Analog gain as a percentage in 0..100; Connected maps it linearly onto the camera's gain
        /// range.
        /// </summary>
        private UInt16 again_;
        private int heating_;
        private bool skip_ = false;
        private bool islcg_ = false;
        private bool islownoise_ = true;
        private bool mono_ = false;
        /// <summary>
        /// When set together with raw_, the buffer holds two bytes per pixel and getImage shifts
        /// each sample up to a 16-bit scale.
        /// </summary>
        private bool bitdepth_ = false;
        /// <summary>
        /// Selects raw output through OPTION_RAW; it changes the buffer size, the bits passed to
        /// PullImage, MaxADU, SensorType and the Bayer offsets.
        /// </summary>
        private bool raw_ = true;
        /// <summary>
        /// One binning factor for both axes; BinX and BinY read and write the same field.
        /// </summary>
        private Int16 bin_ = 1;
        /// <summary>
        /// expotick_ is the GetTickCount value when the last trigger was issued, and expotime_ is
        /// the exposure in milliseconds; CameraState and ImageReady compare elapsed time against
        /// expotime_ plus 3000 ms.
        /// </summary>
        private UInt32 expotick_;
        private UInt32 expotime_;
        /// <summary>
        /// Exposure limits in microseconds from get_ExpTimeRange; ExposureMin and ExposureMax
        /// divide by 1000000 to report seconds.
        /// </summary>
        private UInt32 nMinExp_;
        private UInt32 nMaxExp_;
        private bool started_;
        /// <summary>
        /// Allocated in Connected for a full res[0] frame, so any subframe fits; getImage pins it
        /// while PullImage writes into it.
        /// </summary>
        private byte[] buf_ = null;
        private bool exposuring_ = false;
        /// <summary>
        /// The plain fields hold the subframe requested through ASCOM in binned pixels. The Real
        /// fields hold the region, adjusted to even values, that is actually sent to put_Roi.
        /// getImage uses the difference between the two to crop the pulled frame back to the
        /// request.
        /// </summary>
        private Int32 xOffset_ = 0;
        private Int32 xOffsetReal_ = 0;
        private Int32 yOffset_ = 0;
        private Int32 yOffsetReal_ = 0;
        private Int32 xWidth_ = 0;
        private Int32 xWidthReal_ = 0;
        private Int32 yHeight_ = 0;
        private Int32 yHeightReal_ = 0;

        private bool sharpcap_ = false;
        private bool maximdl_ = false;
        private bool astrolive_ = false;
        private bool nebulosity3_ = false;
        private bool firecapture_ = false;

        /// <summary>
        /// Last successful sensor reading in tenths of a degree; CCDTemperature falls back to it
        /// when a read fails and sharpcap_ is set.
        /// </summary>
        private Int16 sTemperature_;

        /// <summary>
        /// The -1 and DateTime.MinValue sentinels mean no exposure has started, and the
        /// LastExposure properties throw while they hold.
        /// </summary>
        private double lastExposureDuration_ = -1;
        private DateTime lastExposureStart_ = DateTime.MinValue;

        /// <summary>
        /// Holds the single mode "Default", matching ReadoutMode, which accepts only 0.
        /// </summary>
        private ArrayList ReadoutModes_;
        /// <summary>
        /// Last image delivered; ImageArray returns it again when no new frame can be pulled.
        /// StartExposure and a disconnect clear it.
        /// </summary>
        private object image_ = null;

        [DllImport("kernel32.dll", EntryPoint = "OutputDebugStringW", ExactSpelling = true, CallingConvention = CallingConvention.StdCall)]
        private static extern void OutputDebugStringW([MarshalAs(UnmanagedType.LPWStr)] string str);

        [DllImport("kernel32.dll", EntryPoint = "GetTickCount", ExactSpelling = true, CallingConvention = CallingConvention.StdCall)]
        private static extern UInt32 GetTickCount();

        /// <summary>
        /// LoadLibraryW and GetModuleHandleW are used only by TrytoLoadDll.
        /// </summary>
        [DllImport("kernel32.dll", EntryPoint = "LoadLibraryW", ExactSpelling = true, CallingConvention = CallingConvention.StdCall)]
        public static extern IntPtr LoadLibraryW([MarshalAs(UnmanagedType.LPWStr)] string dllToLoad);

        [DllImport("kernel32.dll", EntryPoint = "GetModuleHandleW", ExactSpelling = true, CallingConvention = CallingConvention.StdCall)]
        public static extern IntPtr GetModuleHandleW([MarshalAs(UnmanagedType.LPWStr)] string strModuleName);

        /// <summary>
        /// Guide entry points exported by the same native library; both take the camera's safe
        /// handle. HandleST4PlusGuideState returning 0 is read by IsPulseGuiding as "guiding".
        /// </summary>
        [DllImport(dllname, EntryPoint = "HandleST4PlusGuide", ExactSpelling = true, CallingConvention = CallingConvention.StdCall)]
        private static extern int HandleST4PlusGuide(Toupcam.SafeCamHandle h, int nDirect, int nDuration);

        [DllImport(dllname, EntryPoint = "HandleST4PlusGuideState", ExactSpelling = true, CallingConvention = CallingConvention.StdCall)]
        private static extern int HandleST4PlusGuideState(Toupcam.SafeCamHandle h);

        // Constructor - Must be public for COM registration!
        public Camera()
        {
            // Each flag is true when the host process name contains the tested string; the flags
            // change dialog behaviour, temperature fallback and the colour option.
            sharpcap_ = System.Diagnostics.Process.GetCurrentProcess().ProcessName.Contains("SharpCap");
            maximdl_ = System.Diagnostics.Process.GetCurrentProcess().ProcessName.Contains("MaxIm_DL");
            astrolive_ = System.Diagnostics.Process.GetCurrentProcess().ProcessName.Contains("AstroLive");
            nebulosity3_ = System.Diagnostics.Process.GetCurrentProcess().ProcessName.Contains("Nebulosity3");
            firecapture_ = System.Diagnostics.Process.GetCurrentProcess().ProcessName.Contains("FireCapture");
            // The colour option offered in the dialog is turned off in two of the detected hosts.
            hasrgb_ = !astrolive_ && !firecapture_;
            ReadoutModes_ = new ArrayList();
            ReadoutModes_.Add("Default");
            // Loading here is a first attempt; Connected calls TrytoLoadDll again, so a failure at
            // construction is retried on connect.
            TrytoLoadDll();
        }

        public void SetupDialog()
        {
            // In the host flagged by sharpcap_, the dialog may only be shown while disconnected.
            if (connectedState_ && sharpcap_)
                throw new InvalidOperationException("Cannot show the setup dialog while the camera is connected.");
            // The form gets the current id, the open camera and the connection state, so it can
            // work on a live device.
            using (SetupDialogForm F = new SetupDialogForm(driverID, camid_, cam_, connectedState_, hasrgb_))
            {
                setupdialog_ = false;
                if (DialogResult.OK == F.ShowDialog())
                {
                    // Device, id, bit depth and raw mode are taken only while disconnected,
                    // because Connected uses them to size buf_ and the frame. The remaining
                    // settings are copied even while connected. Setting camid_ here makes the next
                    // connect skip the Profile reads.
                    if (!connectedState_)
                    {
                        dev_ = F.dev;
                        camid_ = F.camid;
                        bitdepth_ = F.bitdepth;
                        raw_ = F.raw;
                    }
                    speed_ = F.speed;
                    blacklevel_ = F.blacklevel;
                    again_ = F.again;
                    skip_ = F.skip;
                    islcg_ = F.islcg;
                    islownoise_ = F.islownoise;
                    heating_ = F.heating;
                }
            }
        }

        /// <summary>
        /// No actions are supported; Action always throws.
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
        /// Closes the camera and clears the state flags; unlike a disconnect through Connected, it
        /// leaves image_ in place.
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
        /// First looks for the library already loaded in the process by name. If it is not found,
        /// it loads it from the x86 or x64 folder beside this assembly, chosen by pointer size: 4
        /// bytes means a 32-bit process, so it uses &lt;assembly folder&gt;\x86\starshootg.dll. A
        /// failed load leaves _camdll at zero.
        /// </summary>
        private void TrytoLoadDll()
        {
            if (_camdll == IntPtr.Zero)
            {
                _camdll = GetModuleHandleW(dllname);
                if (_camdll == IntPtr.Zero)
                {
                    string dir = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
                    string p;
                    if (IntPtr.Size == 4)
                        p = System.IO.Path.Combine(dir, "x86");
                    else
                        p = System.IO.Path.Combine(dir, "x64");
                    p = System.IO.Path.Combine(p, dllname);
                    _camdll = LoadLibraryW(p);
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
                // reopen the device.
                if (value == connectedState_)
                    return;
                if (value)
                {
                    TrytoLoadDll();
                    if (_camdll == IntPtr.Zero)
                        throw new DriverException("Connected failed, starshootg.dll is missing.");
                    // Connecting is refused until SetupDialog has been opened when sharpcap_ is
                    // set.
                    if (sharpcap_ && setupdialog_)
                        throw new DriverException("Connected failed.");
                    Profile P = new Profile();
                    P.DeviceType = "Camera";
                    // Settings come from the Profile only when no id was chosen through
                    // SetupDialog. If no device is attached, camid_ stays empty, nothing is opened
                    // and the final check throws.
                    if (camid_ == null || camid_.Length <= 0)
                    {
                        Toupcam.DeviceV2[] arr = Toupcam.EnumV2();
                        if (arr.Length > 0)
                        {
                            bool found = false;
                            // The stored "Camid" is matched against the attached devices; if it is
                            // missing or not attached, the first enumerated device is used.
                            camid_ = P.GetValue(driverID, "Camid", "");
                            for (int i = 0; i < arr.Length; i++)
                            {
                                if (camid_ == arr[i].id)
                                {
                                    dev_ = arr[i];
                                    found = true;
                                    break;
                                }
                            }
                            if (!found || camid_ == null || camid_.Length <= 0)
                            {
                                dev_ = arr[0];
                                camid_ = arr[0].id;
                            }
                            // Default speed is the model maximum; the Profile value read below
                            // overwrites it.
                            speed_ = (UInt16)dev_.model.maxspeed;
                            // Each optional setting is read from the Profile under the model name
                            // only when the matching model flag bit is set; the same masks gate
                            // applying the setting to the camera further down.
                            if (0 != (dev_.model.flag & 0x20000F000ul))
                            {
                                if (P.GetValue(driverID, "BitDepth", dev_.model.name, bitdepth_ ? "true" : "false") == "true")
                                    bitdepth_ = true;
                                else
                                    bitdepth_ = false;
                            }
                            if (0 != (dev_.model.flag & 0x20ul))
                            {
                                if (P.GetValue(driverID, "Skip", dev_.model.name, skip_ ? "true" : "false") == "true")
                                    skip_ = true;
                                else
                                    skip_ = false;
                            }
                            if (0 != (dev_.model.flag & 0x4000000ul))
                            {
                                if (P.GetValue(driverID, "Lcg", dev_.model.name, islcg_ ? "true" : "false") == "true")
                                    islcg_ = true;
                                else
                                    islcg_ = false;
                            }
                            if (0 != (dev_.model.flag & 0x10000000000ul))
                            {
                                if (P.GetValue(driverID, "LowNoise", dev_.model.name, islownoise_ ? "true" : "false") == "true")
                                    islownoise_ = true;
                                else
                                    islownoise_ = false;
                            }
                            // UInt16.TryParse leaves speed_ at 0 when the stored text does not
                            // parse.
                            UInt16.TryParse(P.GetValue(driverID, "Speed", dev_.model.name, dev_.model.maxspeed.ToString()), out speed_);
                            if (P.GetValue(driverID, "Raw", dev_.model.name, raw_ ? "true" : "false") == "true")
                                raw_ = true;
                            else
                                raw_ = false;
                            // Black level is capped at 0x1f (31) shifted by an amount picked by
                            // the first matching flag bit. For example, with bit 0x1000 set the
                            // cap is 31 << 2 = 124, and with only bit 0x4000 set it is 31 << 6 =
                            // 1984.
                            if (0 != (dev_.model.flag & 0x400000ul))
                            {
                                UInt16 maxlevel = 0x1f;
                                if (0 != (dev_.model.flag & 0x1000ul))
                                    maxlevel <<= 2;
                                else if (0 != (dev_.model.flag & 0x200002000ul))
                                    maxlevel <<= 4;
                                else if (0 != (dev_.model.flag & 0x4000ul))
                                    maxlevel <<= 6;
                                else if (0 != (dev_.model.flag & 0x8000ul))
                                    maxlevel <<= 8;
                                UInt16.TryParse(P.GetValue(driverID, "BlackLevel", dev_.model.name, "0"), out blacklevel_);
                                if (blacklevel_ > maxlevel)
                                    blacklevel_ = maxlevel;
                            }
                            // Gain percentage defaults to 100 and is capped at 100; an unparsable
                            // value gives 0.
                            UInt16.TryParse(P.GetValue(driverID, "Again", dev_.model.name, "100"), out again_);
                            if (again_ > 100)
                                again_ = 100;
                            // Binning is clamped to 1..BinUtil.maxbin for the model; an unparsable
                            // value becomes 0 and is then raised to 1.
                            Int16.TryParse(P.GetValue(driverID, "Bin", dev_.model.name, bin_.ToString()), out bin_);
                            if (bin_ < 1)
                                bin_ = 1;
                            else if (bin_ > BinUtil.maxbin(dev_.model))
                                bin_ = BinUtil.maxbin(dev_.model);
                        }
                    }
                    if (camid_ != null && camid_.Length > 0)
                    {
                        // The id is passed to Open with an "@" prefix; a null result leaves the
                        // driver disconnected.
                        cam_ = Toupcam.Open("@" + camid_);
                        if (cam_ != null)
                        {
                            UInt32 hTime;
                            cam_.get_ExpTimeRange(out nMinExp_, out nMaxExp_, out hTime);
                            // When the host process name contains the same string nebulosity3_
                            // tests, the minimum exposure is raised to 1000 microseconds, so
                            // ExposureMin reports 0.001 s.
                            if (nMinExp_ < 1000 && System.Diagnostics.Process.GetCurrentProcess().ProcessName.Contains("Nebulosity3"))
                                nMinExp_ = 1000;
                            // Trigger mode is enabled; exposures then start with Trigger(1) in
                            // ExposureInternal and are cancelled with Trigger(0).
                            cam_.put_Option(Toupcam.eOPTION.OPTION_TRIGGER, 1);
                            int res = 1;
                            UInt32 nres = 0;
                            // The UInt32 output selects the resolution index for put_eSize. An int
                            // output greater than 1 goes to OPTION_BINNING ORed with 0x80, the
                            // same value StartExposure compares against before rewriting it.
                            BinUtil.Bin2Res(dev_.model, bin_, out nres, out res);
                            cam_.put_eSize(nres);
                            if (res > 1)
                                cam_.put_Option(Toupcam.eOPTION.OPTION_BINNING, (res | 0x80));
                            cam_.put_AutoExpoEnable(false);
                            cam_.put_VignetEnable(false);
                            cam_.put_Negative(false);
                            cam_.put_HZ(2);
                            cam_.put_Speed(speed_);
                            if (0 != (dev_.model.flag & 0x400000ul))
                                cam_.put_Option(Toupcam.eOPTION.OPTION_BLACKLEVEL, blacklevel_);
                            // Heating is applied only when a nonempty, parsable value is stored;
                            // it is clamped to 0..OPTION_HEAT_MAX before being set.
                            if (0 != (dev_.model.flag & 0x8000000000ul))
                            {
                                string T = P.GetValue(driverID, "Heating", dev_.model.name);
                                if (T.Length > 0 && int.TryParse(T, out heating_))
                                {
                                    if (heating_ < 0)
                                        heating_ = 0;
                                    else
                                    {
                                        int max = 0;
                                        cam_.get_Option(Toupcam.eOPTION.OPTION_HEAT_MAX, out max);
                                        if (heating_ > max)
                                            heating_ = max;
                                    }
                                    cam_.put_Option(Toupcam.eOPTION.OPTION_HEAT, heating_);
                                }
                            }
                            UInt16 min = 0, max2 = 0, def = 0;
                            if (cam_.get_ExpoAGainRange(out min, out max2, out def))
                            {
                                // Maps the percentage onto the device gain range with integer
                                // arithmetic: min 100, max 10100 and again_ 50 give (10000 / 100)
                                // * 50 + 100 = 5100.
                                UInt16 val = (UInt16)(((max2 - min) / 100) * again_ + min);
                                cam_.put_ExpoAGain(val);
                            }
                            if ((dev_.model.flag & 0x20000F000ul) != 0)
                                cam_.put_Option(Toupcam.eOPTION.OPTION_BITDEPTH, bitdepth_ ? 1 : 0);
                            if ((dev_.model.flag & 0x20ul) != 0)
                                cam_.put_Mode(skip_);
                            if ((dev_.model.flag & 0x4000000ul) != 0)
                                cam_.put_Option(Toupcam.eOPTION.OPTION_CG, islcg_ ? 0 : 1);
                            if ((dev_.model.flag & 0x10000000000ul) != 0)
                                cam_.put_Option(Toupcam.eOPTION.OPTION_LOW_NOISE, islownoise_ ? 1 : 0);
                            mono_ = cam_.MonoMode;
                            // For a colour sensor this sets mode false, replacing the mode applied
                            // from skip_ above.
                            if (!mono_)
                            {
                                cam_.put_Mode(false);
                            }
                            cam_.put_Option(Toupcam.eOPTION.OPTION_RAW, raw_ ? 1 : 0);
                            // Output levels are set to 0..255 on all four channels.
                            ushort[] low = new ushort[4];
                            ushort[] high = new ushort[4];
                            high[0] = 255;
                            high[1] = 255;
                            high[2] = 255;
                            high[3] = 255;
                            cam_.put_LevelRange(low, high);
                            // In bitmap modes each row is padded to a multiple of 4 bytes: width
                            // 1000 in colour gives (24000 + 31) / 32 * 4 = 3000 bytes per row. Raw
                            // mode uses width * height, doubled for bitdepth_, so 1000 x 800 at 16
                            // bits needs 1,600,000 bytes.
                            int ns = (((int)dev_.model.res[0].width * (mono_ ? 8 : 24) + 31) / 32 * 4 * (int)dev_.model.res[0].height);
                            if (raw_)
                                ns = (int)(dev_.model.res[0].width * dev_.model.res[0].height * (bitdepth_ ? 2 : 1));
                            buf_ = new Byte[ns];
                            // With hardware binning, the frame is the full size divided by bin_.
                            // Otherwise the reported size passes through BinUtil.Round24 and the
                            // real size does not, so the two can differ and getImage crops from
                            // the larger real frame.
                            if (BinUtil.maxHardwareBin(dev_.model) > 1)
                            {
                                xWidth_ = xWidthReal_ = (Int32)dev_.model.res[0].width / bin_;
                                yHeight_ = yHeightReal_ = (Int32)dev_.model.res[0].height / bin_;
                            }
                            else
                            {
                                xWidth_ = BinUtil.Binning(BinUtil.Round24((Int32)dev_.model.res[0].width), bin_);
                                xWidthReal_ = BinUtil.Binning((Int32)dev_.model.res[0].width, bin_);
                                yHeight_ = BinUtil.Binning(BinUtil.Round24((Int32)dev_.model.res[0].height), bin_);
                                yHeightReal_ = BinUtil.Binning((Int32)dev_.model.res[0].height, bin_);
                            }
                            xOffset_ = xOffsetReal_ = yOffset_ = yOffsetReal_ = 0;
                            // A zero frame size leaves connectedState_ false, and the next check
                            // throws.
                            if (xWidth_ > 0 && yHeight_ > 0)
                                connectedState_ = true;
                        }
                    }
                    if (!connectedState_)
                        throw new DriverException("Connected failed.");
                }
                else
                {
                    // Disconnecting drops the cached image and closes the device, so a later
                    // connect reopens it and reapplies settings.
                    image_ = null;
                    if (cam_ != null)
                    {
                        cam_.Close();
                        cam_ = null;
                    }
                    exposuring_ = connectedState_ = started_ = false;
                }
            }
        }

        public String Description
        {
            get
            {
                // this pattern seems to be needed to allow a public property to return a private field
                return driverDescription;
            }
        }

        public string DriverInfo
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                return driverDescription + String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
            }
        }

        public string DriverVersion
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                return String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
            }
        }

        public short InterfaceVersion
        {
            get
            {
                // Reports ASCOM camera interface version 2.
                return 2;
            }
        }

        public string Name
        {
            get
            {
                return tname;
            }
        }

        /// <summary>
        /// Trigger(0) cancels the pending trigger and Flush discards any frame already queued, so
        /// ImageReady cannot report the aborted frame.
        /// </summary>
        public void AbortExposure()
        {
            CheckConnected("AbortExposure");
            if (cam_ != null)
            {
                cam_.Trigger(0);
                cam_.Flush();
            }
            exposuring_ = false;
        }

        /// <summary>
        /// For raw colour output the offset is taken from the camera's raw FOURCC: GBRG and BGGR
        /// give 1, GRBG and RGGB give 0. Any other format, a failed query or non-raw output gives
        /// 0. Mono cameras throw.
        /// </summary>
        public short BayerOffsetX
        {
            get
            {
                CheckConnected("BayerOffsetX");
                if (cam_.MonoMode)
                    throw new PropertyNotImplementedException("BayerOffsetX", false);
                if (raw_)
                {
                    uint fourcc = 0, u_bitdepth = 0;
                    if (cam_.get_RawFormat(out fourcc, out u_bitdepth))
                    {
                        if (fourcc == Toupcam.MAKEFOURCC('G', 'B', 'R', 'G'))
                            return (short)1;
                        else if (fourcc == Toupcam.MAKEFOURCC('B', 'G', 'G', 'R'))
                            return (short)1;
                        else if (fourcc == Toupcam.MAKEFOURCC('G', 'R', 'B', 'G'))
                            return (short)0;
                        else if (fourcc == Toupcam.MAKEFOURCC('R', 'G', 'G', 'B'))
                            return (short)0;
                    }
                }
                return (short)0;
            }
        }

        /// <summary>
        /// From the raw FOURCC: BGGR and GRBG give 1, GBRG and RGGB give 0; the fallbacks match
        /// BayerOffsetX.
        /// </summary>
        public short BayerOffsetY
        {
            get
            {
                CheckConnected("BayerOffsetY");
                if (cam_.MonoMode)
                    throw new PropertyNotImplementedException("BayerOffsetY", false);
                if (raw_)
                {
                    uint fourcc = 0, u_bitdepth = 0;
                    if (cam_.get_RawFormat(out fourcc, out u_bitdepth))
                    {
                        if (fourcc == Toupcam.MAKEFOURCC('G', 'B', 'R', 'G'))
                            return (short)0;
                        else if (fourcc == Toupcam.MAKEFOURCC('B', 'G', 'G', 'R'))
                            return (short)1;
                        else if (fourcc == Toupcam.MAKEFOURCC('G', 'R', 'B', 'G'))
                            return (short)1;
                        else if (fourcc == Toupcam.MAKEFOURCC('R', 'G', 'G', 'B'))
                            return (short)0;
                    }
                }
                return (short)0;
            }
        }

        public short BinX
        {
            get
            {
                CheckConnected("BinX");
                return bin_;
            }
            // Values from 1 to MaxBinX are accepted. The new factor also changes BinY, and only
            // the vertical real subframe is recomputed here; StartExposure applies the binning to
            // the device.
            set
            {
                CheckConnected("BinX");
                if (value <= 0 || value > MaxBinX)
                    throw new InvalidValueException("BinX");
                bin_ = value;
                SetYRoi();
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
                if (value <= 0 || value > MaxBinY)
                    throw new InvalidValueException("BinY");
                bin_ = value;
                SetYRoi();
            }
        }

        /// <summary>
        /// The camera reports tenths of a degree, so 235 becomes 23.5. This property does not call
        /// CheckConnected; without a camera or the 0x400 flag bit it throws InvalidValueException.
        /// </summary>
        public double CCDTemperature
        {
            get
            {
                if (cam_ != null)
                {
                    if (0 != (dev_.model.flag & 0x400ul))
                    {
                        Int16 val;
                        if (cam_.get_Temperature(out val))
                        {
                            sTemperature_ = val;
                            return val / 10.0;
                        }
                        else if (sharpcap_)
                        {
                            return (sTemperature_ / 10.0);
                        }
                    }
                }
                throw new InvalidValueException("CCDTemperature");
            }
        }

        /// <summary>
        /// Reports exposing only after the pull mode has started, while an exposure is pending and
        /// no frame is ready, within expotime_ + 3000 ms of the trigger. For a 2 s exposure that
        /// window is 5000 ms. ImageReady, called here, re-triggers once that window passes, which
        /// restarts the timing.
        /// </summary>
        public CameraStates CameraState
        {
            get
            {
                CheckConnected("CameraState");
                if (!started_)
                    return CameraStates.cameraIdle;
                if (exposuring_)
                {
                    if (!ImageReady)
                    {
                        if (GetTickCount() - expotick_ <= (expotime_ + 3000))
                        {
                            return CameraStates.cameraExposing;
                        }
                        else
                            exposuring_ = false;
                    }
                }
                return CameraStates.cameraIdle;
            }
        }

        /// <summary>
        /// Without hardware binning, the size is the Round24 value that also bounds the default
        /// NumX; otherwise it is the raw model width.
        /// </summary>
        public int CameraXSize
        {
            get
            {
                CheckConnected("CameraXSize");
                if (BinUtil.maxHardwareBin(dev_.model) == 1)
                    return BinUtil.Round24((Int32)dev_.model.res[0].width);
                else
                    return (Int32)dev_.model.res[0].width;
            }
        }

        public int CameraYSize
        {
            get
            {
                CheckConnected("CameraYSize");
                if (BinUtil.maxHardwareBin(dev_.model) == 1)
                    return BinUtil.Round24((Int32)dev_.model.res[0].height);
                else
                    return (Int32)dev_.model.res[0].height;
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
                return false;
            }
        }

        public bool CanFastReadout
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// 0x30080 is the union of the bits CoolerPower tests, 0x20000 and 0x10080.
        /// </summary>
        public bool CanGetCoolerPower
        {
            get
            {
                CheckConnected("CanGetCoolerPower");
                if (0 != (dev_.model.flag & 0x30080ul))
                    return true;
                else
                    return false;
            }
        }

        public bool CanPulseGuide
        {
            get
            {
                CheckConnected("CanPulseGuide");
                if (0 != (dev_.model.flag & 0x200ul))
                    return true;
                else
                    return false;
            }
        }

        /// <summary>
        /// 0x30000 covers the two bits the CoolerOn setter acts on.
        /// </summary>
        public bool CanSetCCDTemperature
        {
            get
            {
                CheckConnected("CanSetCCDTemperature");
                if (0 != (dev_.model.flag & 0x30000ul))
                    return true;
                else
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
        /// Returns false as soon as a present TEC or fan control reads back 0; a failed read does
        /// not count as off. If neither reports off, it returns true when any of the cooling bits
        /// is set and throws otherwise.
        /// </summary>
        public bool CoolerOn
        {
            get
            {
                CheckConnected("CoolerOn");
                if (0 != (dev_.model.flag & 0x20000ul))
                {
                    int val = 1;
                    if (cam_.get_Option(Toupcam.eOPTION.OPTION_TEC, out val))
                    {
                        if (val == 0)
                            return false;
                    }
                }
                if (0 != (dev_.model.flag & 0x10000ul))
                {
                    int val = 1;
                    if (cam_.get_Option(Toupcam.eOPTION.OPTION_FAN, out val))
                    {
                        if (val == 0)
                            return false;
                    }
                }
                if (0 != (dev_.model.flag & 0x30080ul))
                    return true;
                else
                    throw new PropertyNotImplementedException("CoolerOn", true);
            }
            // This setter does not call CheckConnected. With the fan bit set, the fan runs at
            // FanMaxSpeed when on and 0 when off; with the TEC bit set, the TEC is switched 1 or
            // 0.
            set
            {
                if (0 == (dev_.model.flag & 0x30000ul))
                    throw new PropertyNotImplementedException("CoolerOn", true);
                if (0 != (dev_.model.flag & 0x10000ul))
                {
                    int speed = 0;
                    if (value == true)
                        speed = (int)cam_.FanMaxSpeed;
                    cam_.put_Option(Toupcam.eOPTION.OPTION_FAN, speed);
                }
                if (0 != (dev_.model.flag & 0x20000ul))
                    cam_.put_Option(Toupcam.eOPTION.OPTION_TEC, ((value == true) ? 1 : 0));
            }
        }

        /// <summary>
        /// With a TEC, power is the present voltage as a percentage of the maximum, capped at 100:
        /// 600 of 1200 gives 50. A missing or non-positive maximum reports 100. Fan-only models
        /// report 100 when on, 0 when off.
        /// </summary>
        public double CoolerPower
        {
            get
            {
                CheckConnected("CoolerPower");
                if (0 != (dev_.model.flag & 0x20000ul))
                {
                    if (!CoolerOn)
                        return 0;
                    Int32 val = 0, max = 0;
                    cam_.get_Option(Toupcam.eOPTION.OPTION_TEC_VOLTAGE_MAX, out max);
                    if (max <= 0)
                        return 100;
                    cam_.get_Option(Toupcam.eOPTION.OPTION_TEC_VOLTAGE, out val);
                    double per = (double)val * 100.0 / max;
                    if (per > 100)
                        per = 100;
                    return per;
                }
                else if (0 != (dev_.model.flag & 0x10080ul))
                {
                    if (!CoolerOn)
                        return 0;
                    return 100;
                }
                throw new PropertyNotImplementedException("CoolerPower", false);
            }
        }

        public double ElectronsPerADU
        {
            get
            {
                return (double)1.0;
            }
        }

        /// <summary>
        /// nMaxExp_ is in microseconds, so 3600000000 reports 3600 s.
        /// </summary>
        public double ExposureMax
        {
            get
            {
                CheckConnected("ExposureMax");
                return (double)nMaxExp_ / 1000000;
            }
        }

        public double ExposureMin
        {
            get
            {
                CheckConnected("ExposureMin");
                return (double)nMinExp_ / 1000000;
            }
        }

        /// <summary>
        /// Exposure times are set in whole microseconds, matching the rounding in StartExposure.
        /// </summary>
        public double ExposureResolution
        {
            get
            {
                return (double)1.0 / 1000000;
            }
        }

        public bool FastReadout
        {
            get
            {
                throw new PropertyNotImplementedException("FastReadout", false);
            }
            set
            {
                throw new PropertyNotImplementedException("FastReadout", true);
            }
        }

        public double FullWellCapacity
        {
            get
            {
                throw new PropertyNotImplementedException("FullWellCapacity", false);
            }
        }

        /// <summary>
        /// These are raw device gain values, unlike the percentage stored in again_; the setter
        /// passes the value to put_ExpoAGain without checking it against GainMin and GainMax.
        /// </summary>
        public short Gain
        {
            get
            {
                CheckConnected("Gain");
                UInt16 gain = 0;
                cam_.get_ExpoAGain(out gain);
                return (Int16)gain;
            }
            set
            {
                CheckConnected("Gain");
                cam_.put_ExpoAGain((ushort)value);
            }
        }

        public short GainMax
        {
            get
            {
                CheckConnected("GainMax");
                UInt16 min, max, def;
                cam_.get_ExpoAGainRange(out min, out max, out def);
                return (Int16)max;
            }
        }

        public short GainMin
        {
            get
            {
                CheckConnected("GainMin");
                UInt16 min, max, def;
                cam_.get_ExpoAGainRange(out min, out max, out def);
                return (Int16)min;
            }
        }

        public ArrayList Gains
        {
            get
            {
                throw new PropertyNotImplementedException("Gains", true);
            }
        }

        public bool HasShutter
        {
            get
            {
                return false;
            }
        }

        public double HeatSinkTemperature
        {
            get
            {
                throw new PropertyNotImplementedException("HeatSinkTemperature", false);
            }
        }

        /// <summary>
        /// Pins buf_ so the native pull can write into it, then unpins before reading. It returns
        /// null when no frame is available or the frame size differs from the real subframe.
        /// Otherwise it copies the requested window: the real region may start one column or row
        /// away, so the offset difference is added. For example, xOffset_ 3 and xOffsetReal_ 2 make
        /// x = 0 read column 1 of the pulled frame.
        /// </summary>
        private object getImage()
        {
            GCHandle hbuf = GCHandle.Alloc(buf_, GCHandleType.Pinned);
            UInt32 width, height;
            // Raw and mono frames are pulled at 8 bits per pixel, colour frames at 24.
            bool ret = cam_.PullImage(hbuf.AddrOfPinnedObject(), (raw_ || mono_) ? 8 : 24, out width, out height);
            hbuf.Free();
            if (ret == false)
                return null;
            if (width != xWidthReal_ || height != yHeightReal_)
                return null;
            if (raw_)
            {
                int[,] image = new int[xWidth_, yHeight_];
                if (bitdepth_)
                {
                    // Samples are moved to the top of 16 bits: for a 12-bit sensor the shift is 4,
                    // so 4095 becomes 65520.
                    UInt16 toshift = (UInt16)(16 - cam_.MaxBitDepth);
                    for (int y = 0; y < yHeight_; y++)
                    {
                        for (int x = 0; x < xWidth_; x++)
                            image[x, y] = ((int)BitConverter.ToUInt16(buf_, 2 * (((y + (yOffsetReal_ - yOffset_)) * xWidthReal_) + x + (xOffset_ - xOffsetReal_)))) << toshift;
                    }
                }
                else
                {
                    for (int y = 0; y < yHeight_; y++)
                    {
                        for (int x = 0; x < xWidth_; x++)
                            image[x, y] = buf_[((y + (yOffsetReal_ - yOffset_)) * xWidthReal_) + x + (xOffset_ - xOffsetReal_)];
                    }
                }
                return image;
            }
            else if (mono_)
            {
                int[,] image = new int[xWidth_, yHeight_];
                // Mono bitmap rows are padded to 4 bytes: xWidthReal_ 1001 gives (8008 + 31) / 32
                // * 4 = 1004 bytes per row.
                int nWidth = ((xWidthReal_ * 8 + 31) / 32 * 4);
                for (int y = 0; y < yHeight_; y++)
                {
                    for (int x = 0; x < xWidth_; x++)
                        image[x, y] = buf_[((y + (yOffsetReal_ - yOffset_)) * nWidth) + x + (xOffset_ - xOffsetReal_)];
                }
                return image;
            }
            else
            {
                int[,,] image = new int[xWidth_, yHeight_, 3];
                // Colour rows use the same padding at 3 bytes per pixel: 1001 pixels give (24024 +
                // 31) / 32 * 4 = 3004 bytes; the three bytes of each pixel are copied in buffer
                // order to planes 0, 1 and 2.
                int nWidth = ((xWidthReal_ * 24 + 31) / 32 * 4);
                for (int y = 0; y < yHeight_; y++)
                {
                    for (int x = 0; x < xWidth_; x++)
                    {
                        image[x, y, 0] = buf_[((y + (yOffsetReal_ - yOffset_)) * nWidth) + (x + (xOffset_ - xOffsetReal_)) * 3];
                        image[x, y, 1] = buf_[((y + (yOffsetReal_ - yOffset_)) * nWidth) + (x + (xOffset_ - xOffsetReal_)) * 3 + 1];
                        image[x, y, 2] = buf_[((y + (yOffsetReal_ - yOffset_)) * nWidth) + (x + (xOffset_ - xOffsetReal_)) * 3 + 2];
                    }
                }
                return image;
            }
        }

        /// <summary>
        /// Takes the same image as ImageArray and boxes every element into an object array of the
        /// same shape; it throws when no image has been pulled or cached.
        /// </summary>
        public object ImageArrayVariant
        {
            get
            {
                CheckConnected("ImageArrayVariant");
                object res = getImage();
                if (res != null)
                    image_ = res;
                if (image_ is int[,])
                {
                    int[,] image1 = (image_ as int[,]);
                    object[,] image2 = new object[image1.GetLength(0), image1.GetLength(1)];
                    for (int y = 0; y < image1.GetLength(1); y++)
                    {
                        for (int x = 0; x < image1.GetLength(0); x++)
                            image2[x, y] = image1[x, y];
                    }
                    return image2;
                }
                else if (image_ is int[,,])
                {
                    int[,,] image1 = (image_ as int[,,]);
                    object[,,] image2 = new object[image1.GetLength(0), image1.GetLength(1), 3];
                    for (int y = 0; y < image1.GetLength(1); y++)
                    {
                        for (int x = 0; x < image1.GetLength(0); x++)
                        {
                            image2[x, y, 0] = image1[x, y, 0];
                            image2[x, y, 1] = image1[x, y, 1];
                            image2[x, y, 2] = image1[x, y, 2];
                        }
                    }
                    return image2;
                }
                throw new InvalidOperationException("Bad ImageArrayVariant");
            }
        }

        /// <summary>
        /// Returns the fresh frame if one can be pulled, otherwise the cached image_, which is null
        /// after StartExposure until a frame arrives.
        /// </summary>
        public object ImageArray
        {
            get
            {
                CheckConnected("ImageArray");
                object res = getImage();
                if (res != null)
                    image_ = res;
                return image_;
            }
        }

        /// <summary>
        /// If the exposure has run more than 3000 ms past its length, it triggers again instead of
        /// failing. PullImage with a null pointer only peeks at the pending frame's size. A frame
        /// whose size does not match the real subframe, such as one left from earlier binning, is
        /// flushed and reported as not ready.
        /// </summary>
        public bool ImageReady
        {
            get
            {
                if (connectedState_ && cam_ != null)
                {
                    if (exposuring_)
                    {
                        if (GetTickCount() - expotick_ > (expotime_ + 3000))
                        {
                            exposuring_ = false;
                            ExposureInternal();
                        }
                    }
                    UInt32 uWidth, uHeight;
                    if (!cam_.PullImage(IntPtr.Zero, (raw_ || mono_) ? 8 : 24, out uWidth, out uHeight)) /* peek only to get the width/height */
                        return false;
                    if (uWidth != xWidthReal_ || uHeight != yHeightReal_)
                    {
                        cam_.Flush();
                        return false;
                    }
                    exposuring_ = false;
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// The native guide state returning 0 means a guide pulse is in progress.
        /// </summary>
        public bool IsPulseGuiding
        {
            get
            {
                CheckConnected("IsPulseGuiding");
                return (0 == HandleST4PlusGuideState(cam_.Handle));
            }
        }

        public double LastExposureDuration
        {
            get
            {
                if (lastExposureDuration_ < 0.0)
                    throw new DriverException("No exposure made yet");
                return lastExposureDuration_;
            }
        }

        public string LastExposureStartTime
        {
            get
            {
                if (lastExposureStart_ == DateTime.MinValue)
                    throw new DriverException("No exposure made yet");
                // The start time was stored in UTC by ExposureInternal; the format has whole
                // seconds only.
                return lastExposureStart_.ToString("yyyy-MM-ddTHH:mm:ss");
            }
        }

        /// <summary>
        /// 65535 only for a connected raw 16-bit stream from a sensor deeper than 8 bits; every
        /// other case reports 255.
        /// </summary>
        public int MaxADU
        {
            get
            {
                if (bitdepth_ && raw_ && connectedState_ && cam_ != null && cam_.MaxBitDepth > 8)
                    return 65535;
                return 255;
            }
        }

        public short MaxBinX
        {
            get
            {
                CheckConnected("MaxBinX");
                return (Int16)BinUtil.maxbin(dev_.model);
            }
        }

        public short MaxBinY
        {
            get
            {
                CheckConnected("MaxBinY");
                return (Int16)BinUtil.maxbin(dev_.model);
            }
        }

        /// <summary>
        /// The getter works without a connection. The setter recomputes the real horizontal region,
        /// and StartExposure checks that StartX + NumX fits.
        /// </summary>
        public int NumX
        {
            get
            {
                return xWidth_;
            }
            set
            {
                if (value < 0)
                    throw new InvalidValueException("NumX");
                CheckConnected("NumX");
                xWidth_ = value;
                SetXRoi();
            }
        }

        /// <summary>
        /// Unlike NumX, a new height goes through SetYRoi, which also re-derives the vertical
        /// offset.
        /// </summary>
        public int NumY
        {
            get
            {
                return yHeight_;
            }
            set
            {
                if (value < 0)
                    throw new InvalidValueException("NumY");
                CheckConnected("NumY");
                yHeight_ = value;
                SetYRoi();
            }
        }

        public short PercentCompleted
        {
            get
            {
                throw new PropertyNotImplementedException("PercentCompleted", false);
            }
        }

        public double PixelSizeX
        {
            get
            {
                CheckConnected("PixelSizeX");
                return (double)dev_.model.xpixsz;
            }
        }

        public double PixelSizeY
        {
            get
            {
                CheckConnected("PixelSizeY");
                return (double)dev_.model.ypixsz;
            }
        }

        /// <summary>
        /// The direction enum value and duration in milliseconds are passed unchanged to the native
        /// guide call; models without the 0x200 flag bit throw.
        /// </summary>
        public void PulseGuide(GuideDirections Direction, int Duration)
        {
            if (0 == (dev_.model.flag & 0x200ul))
                throw new MethodNotImplementedException("PulseGuide");
            CheckConnected("PulseGuide");
            HandleST4PlusGuide(cam_.Handle, (int)Direction, Duration);
        }

        /// <summary>
        /// Only mode 0, the single entry in ReadoutModes, is accepted.
        /// </summary>
        public short ReadoutMode
        {
            get
            {
                return (short)0;
            }
            set
            {
                if (value != (short)0)
                    throw new InvalidValueException("ReadoutMode");
            }
        }

        public ArrayList ReadoutModes
        {
            get
            {
                return ReadoutModes_;
            }
        }

        public string SensorName
        {
            get
            {
                return "";
            }
        }

        /// <summary>
        /// Non-raw colour output reports Color; any raw colour output reports RGGB, with the actual
        /// pattern given by the Bayer offsets.
        /// </summary>
        public SensorType SensorType
        {
            get
            {
                CheckConnected("SensorType");
                if (!cam_.MonoMode)
                {
                    if (!raw_)
                        return SensorType.Color;
                    else
                        return SensorType.RGGB;
                }
                else
                    return SensorType.Monochrome;
            }
        }

        /// <summary>
        /// The target is stored in tenths of a degree. Math.Round rounds halves to even, so -10.25
        /// gives -102.5, which is stored as -102.
        /// </summary>
        public double SetCCDTemperature
        {
            get
            {
                CheckConnected("SetCCDTemperature");
                if (0 != (dev_.model.flag & 0x30000ul))
                {
                    Int32 val = 0;
                    cam_.get_Option(Toupcam.eOPTION.OPTION_TECTARGET, out val);
                    return (double)val / 10.0;
                }
                throw new PropertyNotImplementedException("SetCCDTemperature");
            }
            set
            {
                CheckConnected("SetCCDTemperature");
                if (0 != (dev_.model.flag & 0x30000ul))
                {
                    cam_.put_Option(Toupcam.eOPTION.OPTION_TECTARGET, (int)(Math.Round(value * 10)));
                    return;
                }
                throw new PropertyNotImplementedException("SetCCDTemperature");
            }
        }

        /// <summary>
        /// Records the tick and start time for the timeout checks. If the trigger fails,
        /// exposuring_ is cleared so CameraState reports idle.
        /// </summary>
        private void ExposureInternal()
        {
            expotick_ = GetTickCount();
            exposuring_ = true;
            if (cam_.Trigger(1))
                lastExposureStart_ = System.DateTime.Now.ToUniversalTime();
            else
                exposuring_ = false;
        }

        /// <summary>
        /// The subframe must fit the binned camera size: with CameraXSize 4000 and bin 2 the limit
        /// is 2000, so StartX 1500 with NumX 600 throws. Changing the resolution index requires
        /// stopping the stream first.
        /// </summary>
        public void StartExposure(double Duration, bool Light)
        {
            if (Duration < 0.0)
                throw new InvalidValueException("Duration < 0.0");
            CheckConnected("StartExposure");
            if (xOffset_ + xWidth_ > (CameraXSize / bin_) || yOffset_ + yHeight_ > (CameraYSize / bin_))
                throw new InvalidValueException("StartExposure");
            image_ = null;
            UInt32 cur = 0;
            UInt32 res = 0;
            int bin = 1;
            int nres = 1;
            BinUtil.Bin2Res(dev_.model, bin_, out res, out nres);
            cam_.get_eSize(out cur);
            if (cur != res)
            {
                if (started_)
                {
                    cam_.Stop();
                    started_ = false;
                }
                cam_.put_eSize(res);
            }
            cam_.get_Option(Toupcam.eOPTION.OPTION_BINNING, out bin);
            if ((nres | 0x80) != bin)
                cam_.put_Option(Toupcam.eOPTION.OPTION_BINNING, (nres | 0x80));
            UInt32 nexp;
            // Duration is converted to microseconds and clamped: 0.0015 s becomes 1500, and values
            // outside nMinExp_..nMaxExp_ are raised or lowered to the limit.
            nexp = (UInt32)Math.Round(Duration * 1000000);
            if (nexp < nMinExp_)
                nexp = nMinExp_;
            else if (nexp > nMaxExp_)
                nexp = nMaxExp_;
            cam_.put_ExpoTime(nexp);
            int width = 0, height = 0;
            // The size is divided back to binned pixels, and the ROI is converted to sensor pixels
            // by multiplying by the factor. The vertical start is measured from the far edge:
            // binned height 1000, yOffsetReal_ 100 and yHeightReal_ 200 give a start of 700 *
            // nres.
            cam_.get_Size(out width, out height);
            width /= nres;
            height /= nres;
            if (false == cam_.put_Roi((UInt32)(xOffsetReal_ * nres), (UInt32)((height - yOffsetReal_ - yHeightReal_) * nres), (UInt32)(xWidthReal_ * nres), (UInt32)(yHeightReal_ * nres)))
                throw new InvalidValueException("StartExposure");
            // Pull mode starts once and then stays running across exposures until a resolution
            // change or disconnect; if it fails to start, no trigger is issued.
            if (!started_)
                started_ = cam_.StartPullModeWithCallback(null);
            if (started_)
            {
                // expotime_ is kept in milliseconds for comparison with GetTickCount.
                expotime_ = nexp / 1000;
                lastExposureDuration_ = Duration;
                ExposureInternal();
            }
        }

        public int StartX
        {
            get
            {
                CheckConnected("StartX");
                return xOffset_;
            }
            // Negative values are rejected; the real horizontal region is recomputed for the new
            // start.
            set
            {
                if (value < 0)
                    throw new InvalidValueException("StartX < 0");
                CheckConnected("StartX");
                xOffset_ = value;
                SetXRoi();
            }
        }

        public int StartY
        {
            get
            {
                CheckConnected("StartY");
                return yOffset_;
            }
            set
            {
                if (value < 0)
                    throw new InvalidValueException("StartY < 0");
                CheckConnected("StartY");
                yOffset_ = value;
                SetYRoi();
            }
        }

        /// <summary>
        /// Same effect as AbortExposure; the partial frame is discarded, not delivered.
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

        /// <summary>
        /// Keeps the real start even and widens the region so it still covers every requested
        /// column. Offset 4 with width 5 gives 4 and 6. Offset 3 with width 4 gives 2 and 6, and
        /// offset 3 with width 5 gives 2 and 6.
        /// </summary>
        private void SetXRoi()
        {
            if ((xOffset_ & 1) == 0)
            {
                xOffsetReal_ = xOffset_;
                if ((xWidth_ & 1) == 0)
                    xWidthReal_ = xWidth_;
                else
                    xWidthReal_ = xWidth_ + 1;
            }
            else
            {
                xOffsetReal_ = xOffset_ - 1;
                if ((xWidth_ & 1) == 0)
                    xWidthReal_ = xWidth_ + 2;
                else
                    xWidthReal_ = xWidth_ + 1;
            }
        }

        /// <summary>
        /// Height is rounded up to even. The offset is nudged up by one when the binned height plus
        /// the offset is odd, so the far-edge start computed in StartExposure stays even. For
        /// example, binned height 1001 with offset 0 gives a real offset of 1. The height comes
        /// from the target resolution index, so it is valid before put_eSize is applied.
        /// </summary>
        private void SetYRoi()
        {
            int nres = 1;
            UInt32 res = 0;
            BinUtil.Bin2Res(dev_.model, bin_, out res, out nres);
            int width = 0, height = 0;
            cam_.get_Resolution(res, out width, out height);
            width /= nres;
            height /= nres;
            if ((yHeight_ & 1) == 0)
                yHeightReal_ = yHeight_;
            else
                yHeightReal_ = yHeight_ + 1;
            if ((height + yOffset_) % 2 == 0)
                yOffsetReal_ = yOffset_;
            else
                yOffsetReal_ = yOffset_ + 1;
        }

        #region ASCOM Registration

        /// <summary>
        /// Adds or removes the driver's entry under driverID in the ASCOM Camera profile, using
        /// driverDescription as its name.
        /// </summary>
        private static void RegUnregASCOM(bool bRegister)
        {
            using (var P = new ASCOM.Utilities.Profile())
            {
                P.DeviceType = "Camera";
                if (bRegister)
                {
                    P.Register(driverID, driverDescription);
                }
                else
                {
                    P.Unregister(driverID);
                }
            }
        }

        /// <summary>
        /// These hooks run when the assembly is registered or unregistered for COM, keeping the
        /// ASCOM profile entry in step with COM registration.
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

        #region Private properties and methods

        /// <summary>
        /// Both the flag and the open camera are required; the message names the calling member so
        /// the error says which call failed.
        /// </summary>
        private void CheckConnected(string message)
        {
            if (!connectedState_ || cam_ == null)
                throw new NotConnectedException(message + " Reason: not connected.");
        }
        #endregion
    }
}
