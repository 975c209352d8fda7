/*
 * Implements an ASCOM ICameraV2 camera driver on top of the ToupTek.ToupCam wrapper and a native
 * pelvedex.dll, which is loaded from an x86 or x64 subfolder. Setting Connected to true picks a
 * camera, either from SetupDialog or from the ASCOM profile and enumeration. It then opens that
 * camera in trigger mode, applies the stored settings and allocates buf_ for a full frame.
 * StartExposure applies binning, exposure time and an even-aligned region, starts pull mode if it
 * is not running, and sends one trigger. ImageReady, CameraState and ImageArray poll the camera,
 * and getImage copies the pulled bytes from buf_ into integer arrays. Most members require the
 * state checked by CheckConnected, and the feature flags of the model in tinst_ decide which
 * cooling, guiding, gain and bit-depth options are used.
 */
using System;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Collections;
using System.Diagnostics;
using System.Globalization;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;

namespace ASCOM.Pelvedex
{
    //
    // Your driver's DeviceID is ASCOM.Pelvedex.Camera
    //
    // The Guid attribute sets the CLSID for ASCOM.Pelvedex.Camera
    // The ClassInterface/None addribute prevents an empty interface called
    // _Pelvedex from being created and used as the [default] interface
    // 
    /// <summary>
    /// ASCOM Camera Driver for Pelvedex.
    /// </summary>
    [Guid("bfec24d9-1ae1-4c1c-8a82-18d72263731f")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class Camera : ICameraV2
    {
        // Driver ID and descriptive string that shows in the Chooser
        internal const string tname = "Pelvedex";
        /// <summary>
        /// Key under which RegUnregASCOM registers the driver and under which the Connected setter
        /// reads profile values such as Camid, Speed and Bin.
        /// </summary>
        internal const string driverID = "ASCOM.Pelvedex.Camera";
        private const string driverDescription = "ASCOM Pelvedex Driver";

        /// <summary>
        /// Used by TrytoLoadDll both for the loaded-module lookup and for the subfolder path; the
        /// guiding DllImport declarations name the same file, so the two must stay in step.
        /// </summary>
        internal const string dllname = "pelvedex.dll";

        // Private variables
        private IntPtr _camdll = IntPtr.Zero;
        /// <summary>
        /// Set only after Connected has opened the camera and computed a non-empty frame size;
        /// CheckConnected also requires cam_ to be non-null.
        /// </summary>
        private bool connectedState_ = false;
        /// <summary>
        /// Camera wrapper created in the Connected setter; it is closed and set back to null on
        /// disconnect or Dispose.
        /// </summary>
        private ToupTek.ToupCam cam_ = null;
        /// <summary>
        /// Enumeration entry of the chosen camera, taken from SetupDialog or from EnumV2 during
        /// connect; its model.flag bits decide which features the driver uses, and its model is
        /// what BinUtil receives.
        /// </summary>
        private ToupTek.ToupCam.InstanceV2 tinst_;
        /// <summary>
        /// Id passed to Open with an "@" prefix; when it is null or empty at connect, the driver
        /// falls back to the profile value Camid and then to the first enumerated camera.
        /// </summary>
        private string camid_ = null;
        /// <summary>
        /// Transfer speed, black level and gain percentage (0 to 100). They are sent to the camera
        /// only inside the Connected setter, so values changed through SetupDialog while connected
        /// take effect at the next connect.
        /// </summary>
        private ushort speed_;
        private ushort blacklevel_;
        private ushort again_;
        /// <summary>
        /// Passed to put_Mode on models with FLAG_AGAIN; colour cameras get put_Mode(false) later
        /// in the same connect sequence.
        /// </summary>
        private bool skip_;
        /// <summary>
        /// Chooses the OPTION_CG value on models with FLAG_CG.
        /// </summary>
        private bool islcg_ = false;
        /// <summary>
        /// Read from MonoMode at connect; together with raw_ it picks the 8-bit or 24-bit pull and
        /// the layout that getImage decodes.
        /// </summary>
        private bool mono_ = false;
        /// <summary>
        /// When true, the camera is set to raw output and frames are unpadded single-sample pixels.
        /// When false, frames are 8-bit mono or 24-bit colour rows padded to four bytes.
        /// </summary>
        private bool raw_ = true;
        /// <summary>
        /// Sets OPTION_BITDEPTH on models with FLAG_BITDEPTH; in raw mode it makes each sample two
        /// bytes, which doubles buf_.
        /// </summary>
        private bool bitdepth_ = false;
        /// <summary>
        /// One binning factor used for both axes; profile loading keeps it between 1 and
        /// BinUtil.maxbin, and StartExposure converts it with BinUtil.Bin2Res.
        /// </summary>
        private Int16 bin_ = 1;
        /// <summary>
        /// A value of -1 means no exposure has been started; LastExposureDuration throws until
        /// StartExposure sets it.
        /// </summary>
        private double lastExposureDuration_ = -1;
        /// <summary>
        /// DateTime.MinValue marks that no trigger has succeeded yet.
        /// </summary>
        private DateTime lastExposureStart_ = DateTime.MinValue;
        /// <summary>
        /// GetTickCount value in milliseconds taken when the last trigger was sent; it is compared
        /// by unsigned subtraction, so tick wraparound still yields the elapsed time.
        /// </summary>
        private UInt32 expotick_ = 0;
        /// <summary>
        /// Requested exposure in milliseconds, used with expotick_ and a 3000 ms margin to decide
        /// when a frame is overdue.
        /// </summary>
        private UInt32 expotime_ = 0;
        /// <summary>
        /// Exposure limits reported by the camera in microseconds, read at connect and used to
        /// clamp StartExposure durations.
        /// </summary>
        private UInt32 nMinExp_ = 0;
        private UInt32 nMaxExp_ = 0;
        /// <summary>
        /// Set once StartPullModeWithCallback succeeds; StartExposure clears it after Stop when the
        /// resolution must change.
        /// </summary>
        private bool started_ = false;
        /// <summary>
        /// Stays true until SetupDialog has been opened once; while it is true and sharpcap_ is
        /// set, the Connected setter refuses to connect.
        /// </summary>
        private bool setupdialog_ = true;
        /// <summary>
        /// Frame buffer sized at connect for the full resolution-0 frame in the chosen format;
        /// getImage pins it and lets PullImage write into it.
        /// </summary>
        private byte[] buf_;
        /// <summary>
        /// True from a successful trigger until ImageReady sees a frame of the right size, or until
        /// an abort, a stop or a timeout clears it.
        /// </summary>
        private bool exposuring_ = false;
        /// <summary>
        /// Passed to SetupDialogForm; the constructor sets it to false when astrolive_ or
        /// firecapture_ is set.
        /// </summary>
        private bool hasrgb_ = true;
        /// <summary>
        /// The plain fields hold the region requested through StartX, StartY, NumX and NumY. The
        /// Real fields hold the region actually read, which SetXRoi and SetYRoi widen to an even
        /// start and even size that still contains the request.
        /// </summary>
        private int xOffset_ = 0;
        private int xOffsetReal_ = 0;
        private int yOffset_ = 0;
        private int yOffsetReal_ = 0;
        private int xWidth_ = 0;
        private int xWidthReal_ = 0;
        private int yHeight_ = 0;
        private int yHeightReal_ = 0;
        /// <summary>
        /// Host flags set in the constructor from the process name; they change setup, connect,
        /// temperature and minimum-exposure behaviour.
        /// </summary>
        bool sharpcap_;
        bool maximdl_;
        bool astrolive_;
        bool nebulosity3_;
        bool firecapture_;
        /// <summary>
        /// Last temperature read successfully, in tenths of a degree; CCDTemperature returns it
        /// again when a read fails and sharpcap_ is set.
        /// </summary>
        private Int16 sTemperature_;

        //
        // Constructor - Must be public for COM registration!
        //
        public Camera()
        {
            // Each flag is a case-sensitive substring test on the host process name, done once per
            // driver instance.
            this.sharpcap_ = Process.GetCurrentProcess().ProcessName.Contains("SharpCap");
            this.maximdl_ = Process.GetCurrentProcess().ProcessName.Contains("MaxIm_DL");
            this.astrolive_ = Process.GetCurrentProcess().ProcessName.Contains("AstroLive");
            this.nebulosity3_ = Process.GetCurrentProcess().ProcessName.Contains("Nebulosity3");
            this.firecapture_ = Process.GetCurrentProcess().ProcessName.Contains("FireCapture");
            // hasrgb_ is true unless the host matched the astrolive_ or firecapture_ test.
            this.hasrgb_ = !this.astrolive_ && !this.firecapture_;
            // Loading at construction puts the library in place before any other member runs;
            // Connected tries again if this attempt left _camdll at zero.
            this.TrytoLoadDll();
        }

        //
        // PUBLIC COM INTERFACE ICameraV2 IMPLEMENTATION
        //
        #region Common properties and methods.

        public void SetupDialog()
        {
            // When sharpcap_ is set, the dialog is refused while connected; other hosts may open
            // it at any time.
            if (this.connectedState_ && this.sharpcap_)
            {
                throw new InvalidOperationException("Cannot show the setup dialog while the camera is connected.");
            }

            // The form receives the current id, the open camera, the connection state and hasrgb_;
            // it is disposed when the using block ends.
            using (SetupDialogForm F = new SetupDialogForm(Camera.driverID, this.camid_, this.cam_, this.connectedState_, hasrgb_))
            {
                // This is cleared before the dialog is shown, so even a cancelled dialog satisfies
                // the check in the Connected setter.
                this.setupdialog_ = false;
                var result = F.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    // Camera choice, bit depth and raw mode decide which device is opened and how
                    // large buf_ is, so they are taken from the form only while disconnected.
                    if (!this.connectedState_)
                    {
                        this.tinst_ = F.tinst;
                        this.camid_ = F.camid;
                        this.bitdepth_ = F.bitdepth;
                        this.raw_ = F.raw;
                    }
                    // These values are copied even while connected, but only the Connected setter
                    // sends them to the camera, so they apply from the next connect.
                    this.speed_ = F.speed;
                    this.blacklevel_ = F.blacklevel;
                    this.again_ = F.again;
                    this.skip_ = F.skip;
                    this.islcg_ = F.islcg;
                }
            }
        }

        /// <summary>
        /// Always empty, which matches Action rejecting every name.
        /// </summary>
        public ArrayList SupportedActions
        {
            get { return new ArrayList(); }
        }

        public string Action(string actionName, string actionParameters)
        {
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        public void CommandBlind(string command, bool raw)
        {
            // CommandBlind, CommandBool and CommandString all throw for every command.
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            throw new ASCOM.MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw)
        {
            throw new ASCOM.MethodNotImplementedException("CommandString");
        }

        /// <summary>
        /// Releases the camera in the same way as setting Connected to false; the loaded native
        /// library stays in the process.
        /// </summary>
        public void Dispose()
        {
            if (this.cam_ != null)
            {
                this.cam_.Close();
                this.cam_ = null;
            }
            this.exposuring_ = this.connectedState_ = this.started_ = false;
        }

        public bool Connected
        {
            get
            {
                return this.connectedState_;
            }
            set
            {
                // Setting the current state again does nothing, so a repeated connect does not
                // reopen the camera.
                if (value == this.connectedState_)
                    return;

                if (value)
                {
                    // Retried here because loading during construction may have failed.
                    this.TrytoLoadDll();

                    if (IntPtr.Zero == this._camdll)
                    {
                        throw new ASCOM.DriverException("Connected failed, pelvedex.dll is missing.");
                    }

                    // With sharpcap_ set, connecting is refused until SetupDialog has been opened
                    // once and has cleared setupdialog_.
                    if (this.sharpcap_ && this.setupdialog_)
                    {
                        throw new ASCOM.DriverException("Connected failed.");
                    }

                    // Without an id from SetupDialog, the camera and its settings come from
                    // enumeration and the ASCOM profile; with an id, the values set by the dialog
                    // are used as they stand.
                    if (this.camid_ == null || this.camid_.Length <= 0)
                    {
                        // If no camera is enumerated, camid_ stays empty, opening is skipped and
                        // the connect throws below.
                        var cameras = ToupTek.ToupCam.EnumV2();
                        if (cameras.Length > 0)
                        {
                            bool findcam = false;
                            var prof = new Utilities.Profile();
                            prof.DeviceType = "Camera";
                            // The stored id is tried first; the per-model values below are read
                            // under a subkey named after tinst_.model.name.
                            this.camid_ = prof.GetValue(Camera.driverID, "Camid", "");
                            for (int i = 0; i < cameras.Length; i++)
                            {
                                if (this.camid_ == cameras[i].id)
                                {
                                    this.tinst_ = cameras[i];
                                    findcam = true;
                                    break;
                                }
                            }
                            // Falls back to the first enumerated camera when the stored id is
                            // empty or is no longer present.
                            if (!findcam || this.camid_ == null || this.camid_.Length <= 0)
                            {
                                this.tinst_ = cameras[0];
                                this.camid_ = cameras[0].id;
                            }
                            // Provisional value; the profile read further down replaces it.
                            this.speed_ = (ushort)this.tinst_.model.maxspeed;

                            // The stored string must be exactly "true" to enable the option, and
                            // any other value disables it; Skip, Lcg and Raw are read the same
                            // way.
                            if (0 != (this.tinst_.model.flag & ToupTek.ToupCam.eFLAG.FLAG_BITDEPTH)) // > 8 bits
                            {
                                string v = prof.GetValue(Camera.driverID, "BitDepth", this.tinst_.model.name, this.bitdepth_ ? "true" : "false");
                                if (v == "true")
                                {
                                    this.bitdepth_ = true;
                                }
                                else
                                {
                                    this.bitdepth_ = false;
                                }
                            }

                            if (0 != (this.tinst_.model.flag & ToupTek.ToupCam.eFLAG.FLAG_AGAIN))
                            {
                                string v = prof.GetValue(Camera.driverID, "Skip", this.tinst_.model.name, this.skip_ ? "true" : "false");
                                if (v == "true")
                                {
                                    this.skip_ = true;
                                }
                                else
                                {
                                    this.skip_ = false;
                                }
                            }

                            if (0 != (this.tinst_.model.flag & ToupTek.ToupCam.eFLAG.FLAG_CG)) // has CG
                            {
                                string v = prof.GetValue(Camera.driverID, "Lcg", this.tinst_.model.name, this.islcg_ ? "true" : "false");
                                if (v == "true")
                                {
                                    this.islcg_ = true;
                                }
                                else
                                {
                                    this.islcg_ = false;
                                }
                            }

                            // ushort.TryParse sets speed_ to 0 when the stored text is not a valid
                            // number, so an unreadable value selects speed 0 rather than maxspeed.
                            ushort.TryParse(prof.GetValue(Camera.driverID, "Speed", this.tinst_.model.name, this.tinst_.model.maxspeed.ToString()),
                                out this.speed_);

                            {
                                string v = prof.GetValue(Camera.driverID, "Raw", this.tinst_.model.name, this.raw_ ? "true" : "false");
                                if (v == "true")
                                {
                                    this.raw_ = true;
                                }
                                else
                                {
                                    this.raw_ = false;
                                }
                            }


                            // The black-level ceiling starts at 31 and is scaled by the first
                            // matching flag, checked in this order: BLACKLEVEL14 gives 124,
                            // BLACKLEVEL16 gives 496, BLACKLEVEL12 gives 1984 and BLACKLEVEL10
                            // gives 7936. With none of these flags it stays 31.
                            if (0 != (this.tinst_.model.flag & ToupTek.ToupCam.eFLAG.FLAG_BLACKLEVELV3))
                            {
                                ushort maxblacklevel = 31;
                                if (0 != (this.tinst_.model.flag & ToupTek.ToupCam.eFLAG.FLAG_BLACKLEVEL14))
                                {
                                    maxblacklevel *= 4;
                                }
                                else if (0 != (this.tinst_.model.flag & ToupTek.ToupCam.eFLAG.FLAG_BLACKLEVEL16))
                                {
                                    maxblacklevel *= 16;
                                }
                                else if (0 != (this.tinst_.model.flag & ToupTek.ToupCam.eFLAG.FLAG_BLACKLEVEL12))
                                {
                                    maxblacklevel *= 64;
                                }
                                else if (0 != (this.tinst_.model.flag & ToupTek.ToupCam.eFLAG.FLAG_BLACKLEVEL10))
                                {
                                    maxblacklevel *= 256;
                                }
                                // A value that fails to parse gives 0, and larger values are
                                // clamped to the ceiling; for example, 3000 under BLACKLEVEL12
                                // becomes 1984.
                                ushort.TryParse(prof.GetValue(Camera.driverID, "BlackLevel", this.tinst_.model.name, "0"),
                                    out this.blacklevel_);
                                if (this.blacklevel_ > maxblacklevel)
                                {
                                    this.blacklevel_ = maxblacklevel;
                                }
                            }

                            // Gain is stored as a percentage: a missing value gives 100, an
                            // unparsable one gives 0, and anything above 100 is clamped to 100.
                            ushort.TryParse(prof.GetValue(Camera.driverID, "Again", this.tinst_.model.name, "100"),
                                out this.again_);
                            if (this.again_ > 100)
                            {
                                this.again_ = 100;
                            }

                            // An unparsable value gives 0, which the check below raises to 1;
                            // values above BinUtil.maxbin for the model are lowered to that
                            // maximum.
                            Int16.TryParse(prof.GetValue(Camera.driverID, "Bin", this.tinst_.model.name, this.bin_.ToString()), out this.bin_);
                            if (this.bin_ < 1)
                            {
                                this.bin_ = 1;
                            }
                            else if (this.bin_ > BinUtil.maxbin(this.tinst_.model))
                            {
                                this.bin_ = BinUtil.maxbin(this.tinst_.model);
                            }
                        }
                    }

                    // Reached both after the profile path and when SetupDialog supplied camid_; an
                    // empty id skips opening, which leaves connectedState_ false and throws below.
                    if (this.camid_ != null && this.camid_.Length > 0)
                    {
                        this.cam_ = new ToupTek.ToupCam();
                        if (this.cam_.Open("@" + this.camid_))
                        {
                            {
                                UInt32 nDefExp = 0;
                                // Only the minimum and maximum are kept; both are in microseconds,
                                // since ExposureMin and ExposureMax divide them by 1e6.
                                this.cam_.get_ExpTimeRange(out this.nMinExp_, out this.nMaxExp_, out nDefExp);
                                // For a host whose process name passes the same test as
                                // nebulosity3_, a minimum below 1000 µs is raised to 1000 µs,
                                // which is 1 ms.
                                if ((this.nMinExp_ < 1000) && System.Diagnostics.Process.GetCurrentProcess().ProcessName.Contains("Nebulosity3"))
                                {
                                    this.nMinExp_ = 1000;
                                }
                            }

                            // ExposureInternal later requests each frame with Trigger(1), and
                            // StopExposure sends Trigger(0).
                            this.cam_.put_Option(ToupTek.ToupCam.eOPTION.OPTION_TRIGGER, 1);  // trigger mode
                            int v = 1;
                            uint res = 0;
                            // Bin2Res maps bin_ to a resolution index res and a factor v. When v
                            // exceeds 1, v is also sent as OPTION_BINNING with bit 0x80 set, the
                            // same encoding StartExposure compares against.
                            BinUtil.Bin2Res(this.tinst_.model, this.bin_, out res, out v);
                            this.cam_.put_eSize(res);
                            if (v > 1)
                            {
                                this.cam_.put_Option(ToupTek.ToupCam.eOPTION.OPTION_BINNING, v | 0x80);
                            }
                            // Automatic exposure is turned off, so put_ExpoTime in StartExposure
                            // sets the exposure; vignetting correction and negative output are
                            // also turned off here.
                            this.cam_.put_AutoExpoEnable(false);

                            this.cam_.put_VignetEnable(false);
                            this.cam_.put_Negative(false);
                            this.cam_.put_HZ(2);               // 60HZ AC
                            this.cam_.put_Speed(this.speed_);  //transfer speed

                            // Black level is sent only to models with FLAG_BLACKLEVELV3, the same
                            // flag that gated reading it from the profile.
                            if (0 != (this.tinst_.model.flag & ToupTek.ToupCam.eFLAG.FLAG_BLACKLEVELV3))
                            {
                                this.cam_.put_Option(ToupTek.ToupCam.eOPTION.OPTION_BLACKLEVEL, this.blacklevel_);
                            }

                            {
                                ushort nMin, nMax, nDef;
                                if (this.cam_.get_ExpoAGainRange(out nMin, out nMax, out nDef))
                                {
                                    // Maps the 0 to 100 percentage onto the camera gain range,
                                    // dividing in integers first. With nMin 100 and nMax 1650,
                                    // (1550 / 100) is 15, so again_ 50 gives 15 * 50 + 100 = 850
                                    // and again_ 100 gives 1600.
                                    var gain = (ushort)(((nMax - nMin) / 100) * this.again_ + nMin);
                                    this.cam_.put_ExpoAGain(gain);
                                }
                            }

                            if (0 != (this.tinst_.model.flag & ToupTek.ToupCam.eFLAG.FLAG_BITDEPTH)) // > 8 bits
                            {
                                this.cam_.put_Option(ToupTek.ToupCam.eOPTION.OPTION_BITDEPTH, this.bitdepth_ ? 1 : 0);    // bit depth: 8 or 10, 12, 14, 16
                            }

                            if (0 != (this.tinst_.model.flag & ToupTek.ToupCam.eFLAG.FLAG_AGAIN))
                            {
                                this.cam_.put_Mode(this.skip_);
                            }

                            if (0 != (this.tinst_.model.flag & ToupTek.ToupCam.eFLAG.FLAG_CG))
                            {
                                this.cam_.put_Option(ToupTek.ToupCam.eOPTION.OPTION_CG, this.islcg_ ? 0 : 1); // 0 = LCG,  1 = HCG
                            }

                            // For colour cameras this overrides the earlier put_Mode(skip_) with
                            // false, so skip_ stays in effect only on mono cameras.
                            this.mono_ = this.cam_.MonoMode;
                            if (!this.mono_)
                            {
                                this.cam_.put_Mode(false);
                            }

                            // raw_ decides this option and also, later, the 8-or-24 bit count
                            // passed to PullImage and the decoding branch in getImage.
                            this.cam_.put_Option(ToupTek.ToupCam.eOPTION.OPTION_RAW, this.raw_ ? 1 : 0);
                            {
                                // Sets the level range with all four low values at 0 and all four
                                // high values at 255.
                                ushort[] lomin = new ushort[4], himin = { 255, 255, 255, 255 };

                                this.cam_.put_LevelRange(lomin, himin);
                            }

                            {
                                // buf_ is sized once from resolution index 0 and is reused by
                                // every getImage call.
                                int width = 0, height = 0;
                                this.cam_.get_Resolution(0, out width, out height);
                                int nStride;
                                // nStride holds the whole buffer size. Each row is rounded up to a
                                // multiple of four bytes; for example, width 1001 in colour gives
                                // (1001 * 24 + 31) / 32 * 4 = 3004 bytes per row, which is then
                                // multiplied by height.
                                nStride = ((width * (this.mono_ ? 8 : 24) + 31) / 32 * 4) * height;
                                if (this.raw_)
                                {
                                    // Raw frames have no row padding: the buffer is width * height
                                    // bytes, or twice that when bitdepth_ gives two-byte samples.
                                    nStride = width * height * (this.bitdepth_ ? 2 : 1);
                                }
                                this.buf_ = new byte[nStride];

                                // Models with hardware binning divide the frame size by bin_
                                // directly. Otherwise BinUtil.Round24 and BinUtil.Binning produce
                                // a reported size and a real read size that may differ, and
                                // CameraXSize makes the same Round24 choice.
                                if (BinUtil.maxHardwareBin(this.tinst_.model) > 1)
                                {
                                    this.xWidth_ = this.xWidthReal_ = (width / this.bin_);
                                    this.yHeight_ = this.yHeightReal_ = (height / this.bin_);
                                }
                                else
                                {
                                    this.xWidth_ = BinUtil.Binning(BinUtil.Round24(width), this.bin_);
                                    this.xWidthReal_ = BinUtil.Binning(width, this.bin_);
                                    this.yHeight_ = BinUtil.Binning(BinUtil.Round24(height), this.bin_);
                                    this.yHeightReal_ = BinUtil.Binning(height, this.bin_);
                                }

                                // Every new connection starts with the region at the origin,
                                // covering the whole binned frame.
                                this.xOffset_ = this.xOffsetReal_ = this.yOffset_ = this.yOffsetReal_ = 0;
                            }

                            // A zero width or height leaves the driver disconnected, so the
                            // exception below is thrown.
                            if (this.xWidth_ > 0 && this.yHeight_ > 0)
                            {
                                this.connectedState_ = true;
                            }
                        }
                    }

                    // A missing camera, a failed Open and an empty frame size all end in this same
                    // exception.
                    if (!this.connectedState_)
                    {
                        throw new ASCOM.DriverException("Connected failed.");
                    }
                }
                else
                {
                    // Closing the camera also clears the pull-mode and exposure flags, so the next
                    // connect and StartExposure start from scratch.
                    if (this.cam_ != null)
                    {
                        this.cam_.Close();
                        this.cam_ = null;
                    }
                    this.exposuring_ = this.connectedState_ = this.started_ = false;
                }
            }
        }

        [DllImport("kernel32.dll", CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Unicode)]
        static extern void OutputDebugStringW([MarshalAs(UnmanagedType.LPWStr)] string str);

        /// <summary>
        /// Returns milliseconds since system start as a 32-bit value that wraps about every 49.7
        /// days; the timeout arithmetic on expotick_ relies on unsigned wraparound.
        /// </summary>
        [DllImport("kernel32.dll", SetLastError = false, ExactSpelling = true, CharSet = CharSet.Unicode)]
        static extern UInt32 GetTickCount();

        [DllImport("kernel32.dll", SetLastError = true, CharSet = CharSet.Unicode, PreserveSig = true, CallingConvention = CallingConvention.StdCall)]
        public static extern IntPtr LoadLibraryW([MarshalAs(UnmanagedType.LPWStr)] string dllToLoad);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, PreserveSig = true)]
        public static extern IntPtr GetModuleHandleW([MarshalAs(UnmanagedType.LPWStr)] string strModuleName);

        /// <summary>
        /// This loads the native library from the x86 or x64 subfolder next to this assembly,
        /// unless it is already in the process. The later DllImports of pelvedex.dll then bind to
        /// that loaded copy.
        /// </summary>
        private void TrytoLoadDll()
        {
            // Does nothing once a handle is held, so the repeated calls from the constructor and
            // Connected cost little.
            if (IntPtr.Zero == this._camdll)
            {
                // Finds a copy already loaded in the process, for example by another driver
                // instance, without loading it again.
                this._camdll = GetModuleHandleW(Camera.dllname);
                if (IntPtr.Zero == this._camdll)
                {
                    // The subfolders are looked up next to this assembly's file, not in the host's
                    // working directory.
                    string s = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                    string fp;
                    // A 4-byte IntPtr means a 32-bit process, which needs the x86 build.
                    if (IntPtr.Size == 4)
                    {
                        fp = Path.Combine(s, "x86");
                    }
                    else // Have to assume x64 since AnyCPU registers x86
                    {
                        fp = Path.Combine(s, "x64");
                    }
                    fp = Path.Combine(fp, Camera.dllname);
                    // On failure LoadLibraryW returns zero and _camdll stays zero, which the
                    // Connected setter reports as a missing DLL.
                    this._camdll = LoadLibraryW(fp);
                }
            }
        }

        public string Description
        {
            get
            {
                return Camera.driverDescription;
            }
        }

        public string DriverInfo
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                // The description and version are joined with no separator; for example, version
                // 6.5 yields "ASCOM Pelvedex Driver6.5".
                string driverInfo = driverDescription + version.Major + "." + version.Minor;
                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                // The invariant culture keeps the dot as separator whatever the host locale.
                string driverVersion = String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                return driverVersion;
            }
        }

        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                return Convert.ToInt16(2);
            }
        }

        public string Name
        {
            get
            {
                string name = Camera.tname;
                return name;
            }
        }
        #endregion

        #region ICamera Implementation

        public void AbortExposure()
        {
            this.CheckConnected("AbortExposure");

            // Only the flag is cleared: nothing is sent to the camera and no frame is discarded,
            // so ImageReady can still report a frame triggered earlier.
            this.exposuring_ = false;
        }

        public short BayerOffsetX
        {
            get
            {
                // The FourCC is queried only for a connected camera in raw mode; otherwise, or
                // when get_RawFormat fails, Gb is returned.
                if (this.raw_ && this.connectedState_ && this.cam_ != null)
                {
                    UInt32 nFourCC, bitsperpixel;
                    if (this.cam_.get_RawFormat(out nFourCC, out bitsperpixel))
                    {
                        // X mapping: GBRG and BGGR give Gb, GRBG gives Gr, and any other pattern
                        // also gives Gr.
                        if (nFourCC == ToupTek.ToupCam.MAKEFOURCC('G', 'B', 'R', 'G'))
                            return (short)BayerOffset.Gb;
                        if (nFourCC == ToupTek.ToupCam.MAKEFOURCC('B', 'G', 'G', 'R'))
                            return (short)BayerOffset.Gb;
                        if (nFourCC == ToupTek.ToupCam.MAKEFOURCC('G', 'R', 'B', 'G'))
                            return (short)BayerOffset.Gr;
                        else
                            return (short)BayerOffset.Gr;
                    }
                }
                return (short)BayerOffset.Gb;
            }
        }

        public short BayerOffsetY
        {
            get
            {
                if (this.raw_ && this.connectedState_ && this.cam_ != null)
                {
                    UInt32 nFourCC, bitsperpixel;
                    if (this.cam_.get_RawFormat(out nFourCC, out bitsperpixel))
                    {
                        // Y mapping: GBRG gives Gr, BGGR and GRBG give Gb, and any other pattern
                        // gives Gr.
                        if (nFourCC == ToupTek.ToupCam.MAKEFOURCC('G', 'B', 'R', 'G'))
                            return (short)BayerOffset.Gr;
                        if (nFourCC == ToupTek.ToupCam.MAKEFOURCC('B', 'G', 'G', 'R'))
                            return (short)BayerOffset.Gb;
                        if (nFourCC == ToupTek.ToupCam.MAKEFOURCC('G', 'R', 'B', 'G'))
                            return (short)BayerOffset.Gb;
                        else
                            return (short)BayerOffset.Gr;
                    }
                }
                return (short)BayerOffset.Gb;
            }
        }

        public short BinX
        {
            get
            {
                this.CheckConnected("BinX");
                return this.bin_;
            }
            set
            {
                this.CheckConnected("BinX");
                // BinX and BinY share bin_, so setting either changes both, consistent with
                // CanAsymmetricBin being false; StartExposure applies the value through Bin2Res.
                this.bin_ = value;
            }
        }

        public short BinY
        {
            get
            {
                this.CheckConnected("BinY");
                return this.bin_;
            }
            set
            {
                this.CheckConnected("BinY");
                this.bin_ = value;
            }
        }

        public double CCDTemperature
        {
            get
            {
                // Needs an open camera and FLAG_GETTEMPERATURE, but not the connected flag.
                if (this.cam_ != null && 0 != (this.tinst_.model.flag & ToupTek.ToupCam.eFLAG.FLAG_GETTEMPERATURE))
                {
                    short nTemperature = 0;
                    if (this.cam_.get_Temperature(out nTemperature))
                    {
                        this.sTemperature_ = nTemperature;
                        // The camera reports tenths of a degree, so 253 becomes 25.3.
                        return (double)nTemperature / 10.0;
                    }
                    // With sharpcap_ set, a failed read returns the last good value instead of
                    // throwing; before any good read that value is 0.
                    if (this.sharpcap_)
                    {
                        return (double)this.sTemperature_ / 10.0;
                    }
                }
                throw new ASCOM.InvalidValueException("CCDTemperature");
            }
        }

        public CameraStates CameraState
        {
            get
            {
                this.CheckConnected("CameraState");

                // When pull mode is not running, no exposure can be pending.
                if (!this.started_)
                    return CameraStates.cameraIdle;
                if (this.exposuring_)
                {
                    // Reading ImageReady here can itself re-trigger an overdue exposure, and it
                    // clears exposuring_ when a frame of the right size is waiting.
                    if (this.ImageReady)
                    {
                        return CameraStates.cameraIdle;
                    }
                    else if (Camera.GetTickCount() - this.expotick_ > (this.expotime_ + 3000))
                    {
                        // A frame more than 3000 ms past its expected end is given up, and the
                        // camera is reported idle.
                        this.exposuring_ = false;
                        return CameraStates.cameraIdle;
                    }
                    else
                        return CameraStates.cameraExposing;
                }
                else
                    return CameraStates.cameraIdle;
            }
        }

        public int CameraXSize
        {
            get
            {
                this.CheckConnected("CameraXSize");

                int nWidth = 0, nHeight = 0;
                this.cam_.get_Resolution(0, out nWidth, out nHeight);
                // Without hardware binning, the full width goes through BinUtil.Round24, the same
                // call used when computing xWidth_ at connect.
                if (BinUtil.maxHardwareBin(this.tinst_.model) == 1)
                {
                    return BinUtil.Round24(nWidth);
                }
                else
                    return nWidth;
            }
        }

        public int CameraYSize
        {
            get
            {
                this.CheckConnected("CameraYSize");

                int nWidth = 0, nHeight = 0;
                this.cam_.get_Resolution(0, out nWidth, out nHeight);
                // Same rule as CameraXSize, applied to the height.
                if (BinUtil.maxHardwareBin(this.tinst_.model) == 1)
                {
                    return BinUtil.Round24(nHeight);
                }
                else
                    return nHeight;
            }
        }

        public bool CanAbortExposure
        {
            get
            {
                this.CheckConnected("CanAbortExposure");
                // Abort and stop are both reported as supported; AbortExposure only clears state,
                // while StopExposure also sends Trigger(0) and Flush.
                return true;
            }
        }

        public bool CanAsymmetricBin
        {
            get
            {
                this.CheckConnected("CanAsymmetricBin");
                return false;
            }
        }

        public bool CanFastReadout
        {
            get
            {
                this.CheckConnected("CanFastReadout");
                return true;
            }
        }

        public bool CanGetCoolerPower
        {
            get
            {
                this.CheckConnected("CanGetCoolerPower");
                // Any of the cooler, TEC or fan flags is enough; CoolerPower then reports either a
                // TEC voltage ratio or just 0 or 100.
                if (0 != (this.tinst_.model.flag & (ToupTek.ToupCam.eFLAG.FLAG_COOLER | ToupTek.ToupCam.eFLAG.FLAG_TEC | ToupTek.ToupCam.eFLAG.FLAG_FAN)))
                    return true;
                return false;
            }
        }

        public bool CanPulseGuide
        {
            get
            {
                this.CheckConnected("CanPulseGuide");
                // Pulse guiding is reported only for models with the ST4 flag.
                if (0 != (this.tinst_.model.flag & ToupTek.ToupCam.eFLAG.FLAG_ST4))
                    return true;
                return false;
            }
        }

        public bool CanSetCCDTemperature
        {
            get
            {
                this.CheckConnected("CanSetCCDTemperature");
                // A model with only FLAG_COOLER can report cooler power but not take a target
                // temperature; that needs a TEC or a fan.
                if (0 != (this.tinst_.model.flag & (ToupTek.ToupCam.eFLAG.FLAG_TEC | ToupTek.ToupCam.eFLAG.FLAG_FAN)))
                    return true;
                return false;
            }
        }

        public bool CanStopExposure
        {
            get
            {
                this.CheckConnected("CanStopExposure");
                return true;
            }
        }

        public bool CoolerOn
        {
            get
            {
                this.CheckConnected("CoolerOn");
                if (0 != (this.tinst_.model.flag & ToupTek.ToupCam.eFLAG.FLAG_TEC)) // Has TEC
                {
                    // Starting at 1 means a failed get_Option read counts as on; only a successful
                    // read of 0 reports the cooler off.
                    int nTecOpen = 1;
                    if (this.cam_.get_Option(ToupTek.ToupCam.eOPTION.OPTION_TEC, out nTecOpen) && 0 == nTecOpen)
                    {
                        return false;
                    }
                }
                if (0 != (this.tinst_.model.flag & ToupTek.ToupCam.eFLAG.FLAG_FAN)) // Has FAN
                {
                    // Same rule for the fan: only a successful read of speed 0 reports the cooler
                    // off.
                    int FanSpeed = 1;
                    if (this.cam_.get_Option(ToupTek.ToupCam.eOPTION.OPTION_FAN, out FanSpeed) && 0 == FanSpeed)
                    {
                        return false;
                    }
                }
                // Reached when no fitted TEC or fan reported off; models without any cooling flag
                // throw.
                if (0 != (this.tinst_.model.flag & (ToupTek.ToupCam.eFLAG.FLAG_COOLER | ToupTek.ToupCam.eFLAG.FLAG_TEC | ToupTek.ToupCam.eFLAG.FLAG_FAN)))
                    return true;
                throw new ASCOM.PropertyNotImplementedException("CoolerOn", true);
            }
            set
            {
                // Setting needs a TEC or a fan; a model with only FLAG_COOLER throws.
                if (0 == (this.tinst_.model.flag & (ToupTek.ToupCam.eFLAG.FLAG_TEC | ToupTek.ToupCam.eFLAG.FLAG_FAN)))
                {
                    throw new ASCOM.PropertyNotImplementedException("CoolerOn", true);
                }
                if (0 != (this.tinst_.model.flag & ToupTek.ToupCam.eFLAG.FLAG_FAN)) // Has FAN
                {
                    int coolerlevel = 0;
                    if (value)
                    {
                        // Turning the cooler on runs the fan at FanMaxSpeed, and turning it off
                        // sets speed 0.
                        coolerlevel = (int)this.cam_.FanMaxSpeed;
                    }
                    this.cam_.put_Option(ToupTek.ToupCam.eOPTION.OPTION_FAN, coolerlevel);
                }
                if (0 != (this.tinst_.model.flag & ToupTek.ToupCam.eFLAG.FLAG_TEC))
                {
                    // The TEC is switched with 1 or 0; a model with both a fan and a TEC receives
                    // both commands.
                    this.cam_.put_Option(ToupTek.ToupCam.eOPTION.OPTION_TEC, value ? 1 : 0);
                }
            }
        }

        public double CoolerPower
        {
            get
            {
                this.CheckConnected("CoolerPower");
                if (0 != (this.tinst_.model.flag & ToupTek.ToupCam.eFLAG.FLAG_TEC))
                {
                    // Reading CoolerOn first means a TEC that is off reports 0 without querying
                    // voltages.
                    if (!this.CoolerOn)
                    {
                        return 0.0;
                    }
                    int v = 0, vMax = 0;
                    this.cam_.get_Option(ToupTek.ToupCam.eOPTION.OPTION_TEC_VOLTAGE_MAX, out vMax);
                    // With no usable maximum voltage, the TEC is reported at full power rather
                    // than dividing by zero.
                    if (vMax <= 0)
                    {
                        return 100;
                    }
                    this.cam_.get_Option(ToupTek.ToupCam.eOPTION.OPTION_TEC_VOLTAGE, out v);
                    // Power is the voltage ratio as a percentage; for example, v 600 of vMax 1200
                    // gives 50. Values above the maximum are clamped to 100.
                    double p = ((double)v * 100) / vMax;
                    if (p > 100.0)
                        p = 100.0;
                    return p;
                }
                // Coolers without voltage readings report only 0 when off and 100 when on.
                if (0 != (this.tinst_.model.flag & (ToupTek.ToupCam.eFLAG.FLAG_COOLER | ToupTek.ToupCam.eFLAG.FLAG_FAN)))
                {
                    if (!this.CoolerOn)
                    {
                        return 0.0;
                    }
                    return 100.0;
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

        public double ExposureMax
        {
            get
            {
                this.CheckConnected("ExposureMax");

                // Stored in microseconds, so 1000 becomes 0.001 seconds.
                return (double)(this.nMaxExp_) / 1.0e6; // microsecond
            }
        }

        public double ExposureMin
        {
            get
            {
                this.CheckConnected("ExposureMin");

                return (double)(this.nMinExp_) / 1.0e6; // microsecond
            }
        }

        public double ExposureResolution
        {
            get
            {
                // One microsecond, the unit that put_ExpoTime receives in StartExposure.
                return 1.0e-6;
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

        public short Gain
        {
            get
            {
                this.CheckConnected("Gain");
                // Gain is in the camera's own units from get_ExpoAGain, not the 0 to 100
                // percentage held in again_; the setter passes the value through unchanged.
                ushort nFinalGain = 0;
                this.cam_.get_ExpoAGain(out nFinalGain);
                return (short)nFinalGain;
            }
            set
            {
                this.CheckConnected("Gain");
                this.cam_.put_ExpoAGain((ushort)value);
            }
        }

        public short GainMax
        {
            get
            {
                this.CheckConnected("GainMax");
                ushort nMin, nMax, nDef;
                this.cam_.get_ExpoAGainRange(out nMin, out nMax, out nDef);
                return (short)nMax;
            }
        }

        public short GainMin
        {
            get
            {
                this.CheckConnected("GainMin");
                ushort nMin, nMax, nDef;
                this.cam_.get_ExpoAGainRange(out nMin, out nMax, out nDef);
                return (short)nMin;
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
                return false;
            }
        }

        public double HeatSinkTemperature
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("HeatSinkTemperature", false);
            }
        }

        public object ImageArrayVariant
        {
            get
            {
                this.CheckConnected("ImageArrayVariant");

                // getImage pulls a frame each time, so every read of this property or of
                // ImageArray performs its own pull.
                object image = this.getImage();
                // Raw and mono images come back as int[,] and colour images as int[,,]; each
                // element is boxed into an object array of the same shape.
                if (image is int[,])
                {
                    int[,] ii = (image as int[,]);
                    object[,] oo = new object[ii.GetLength(0), ii.GetLength(1)];
                    for (int y = 0; y < ii.GetLength(1); y++)
                    {
                        for (int x = 0; x < ii.GetLength(0); x++)
                        {
                            oo[x, y] = ii[x, y];
                        }
                    }
                    return oo;
                }
                else if (image is int[, ,])
                {
                    int[,,] ii = (image as int[, ,]);
                    // The third dimension always has three planes, copied in the order getImage
                    // filled them.
                    object[,,] oo = new object[ii.GetLength(0), ii.GetLength(1), 3];
                    for (int y = 0; y < ii.GetLength(1); y++)
                    {
                        for (int x = 0; x < ii.GetLength(0); x++)
                        {
                            oo[x, y, 0] = ii[x, y, 0];
                            oo[x, y, 1] = ii[x, y, 1];
                            oo[x, y, 2] = ii[x, y, 2];
                        }
                    }
                    return oo;
                }
                // getImage returns only the two shapes handled above, or throws before returning.
                throw new InvalidOperationException("Bad ImageArray");
            }
        }

        public object ImageArray
        {
            get
            {
                this.CheckConnected("ImageArray");

                return this.getImage();
            }
        }

        public bool ImageReady
        {
            get
            {
                // Needs both the connected flag and an open camera; otherwise no frame is
                // reported.
                if (this.connectedState_ && this.cam_ != null)
                {
                    // When the frame is more than 3000 ms overdue, a new trigger is sent, so a
                    // lost frame is requested again. Unsigned subtraction handles tick wraparound:
                    // a start of 4294967000 and a current tick of 500 give 796 ms.
                    if (this.exposuring_ && Camera.GetTickCount() - this.expotick_ > (this.expotime_ + 3000))
                    {
                        this.exposuring_ = false;
                        this.ExposureInternal();
                    }

                    UInt32 nWidth = 0, nHeight = 0;
                    // No buffer is passed, and only the success flag and the frame size are used;
                    // the bit count matches the one getImage passes.
                    if (!this.cam_.PullImage(IntPtr.Zero, this.raw_ || this.mono_ ? 8 : 24, out nWidth, out nHeight))
                    {
                        return false;
                    }
                    // A frame whose size differs from the real region, such as one captured before
                    // the region or binning changed, is flushed and not reported.
                    if (nWidth != this.xWidthReal_ || nHeight != this.yHeightReal_)
                    {
                        this.cam_.Flush();
                        return false;
                    }
                    // The exposure is treated as finished once a frame of the right size has been
                    // seen.
                    this.exposuring_ = false;
                    return true;
                }
                else
                    return false;
            }
        }

        /// <summary>
        /// Both native entry points take the SafeCamHandle from cam_.Handle and return an int
        /// status.
        /// </summary>
        [DllImport("pelvedex.dll", CallingConvention = CallingConvention.StdCall, SetLastError = false, ExactSpelling = true)]
        static extern int HandleST4PlusGuide(ToupTek.SafeCamHandle h, int nDirect, int nDuration);

        [DllImport("pelvedex.dll", CallingConvention = CallingConvention.StdCall, SetLastError = false, ExactSpelling = true)]
        static extern int HandleST4PlusGuideState(ToupTek.SafeCamHandle h);

        public bool IsPulseGuiding
        {
            get
            {
                this.CheckConnected("IsPulseGuiding");
                // A native state of 0 is reported as guiding in progress.
                return 0 == Camera.HandleST4PlusGuideState(this.cam_.Handle);
            }
        }

        public double LastExposureDuration
        {
            get
            {
                // Stays -1 until StartExposure has started pull mode and recorded a duration.
                if (this.lastExposureDuration_ < 0)
                {
                    throw new ASCOM.DriverException("No exposure made yet");
                }
                return this.lastExposureDuration_;
            }
        }

        public string LastExposureStartTime
        {
            get
            {
                if (this.lastExposureStart_ == DateTime.MinValue)
                {
                    throw new ASCOM.DriverException("No exposure made yet");
                }
                // Formatted from the local time taken by DateTime.Now, with no fractional seconds.
                return this.lastExposureStart_.ToString("yyyy-MM-ddTHH:mm:ss");
            }
        }

        public int MaxADU
        {
            get
            {
                // The full 16-bit range applies only to raw samples wider than 8 bits, which
                // getImage shifts to the top of 16 bits; every other mode yields 8-bit values.
                if (this.bitdepth_ && this.raw_ && this.connectedState_ && this.cam_ != null)
                {
                    if (this.cam_.MaxBitDepth > 8)
                    {
                        return 0xffff; // if cam_.MaxBitDepth > 8
                    }
                }
                return 255;
            }
        }

        public short MaxBinX
        {
            get
            {
                this.CheckConnected("MaxBinX");

                // Both axes report the same maximum, from BinUtil.maxbin for the connected model.
                return BinUtil.maxbin(this.tinst_.model);
            }
        }

        public short MaxBinY
        {
            get
            {
                this.CheckConnected("MaxBinY");

                return BinUtil.maxbin(this.tinst_.model);
            }
        }

        public int NumX
        {
            get
            {
                // Read without a connection check, so it returns 0 before the first connect.
                return this.xWidth_;
            }
            set
            {
                this.CheckConnected("NumX");

                // A new width recomputes the real even-aligned width through SetXRoi; nothing is
                // sent to the camera until StartExposure.
                this.xWidth_ = value;
                this.SetXRoi();
            }
        }

        public int NumY
        {
            get
            {
                return this.yHeight_;
            }
            set
            {
                this.CheckConnected("NumY");

                // A new height recomputes the real even-aligned height through SetYRoi.
                this.yHeight_ = value;
                this.SetYRoi();
            }
        }

        public short PercentCompleted
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("PercentCompleted", false);
            }
        }

        public double PixelSizeX
        {
            get
            {
                this.CheckConnected("PixelSizeX");

                if (this.cam_ != null)
                {
                    float fx, fy;
                    this.cam_.get_PixelSize(0, out fx, out fy);
                    // The resolution-0 pixel size is divided by bin_; for example, 3.76 at bin 2
                    // gives 1.88.
                    return (double)(fx) / this.bin_;
                }
                return 0.0;
            }
        }

        public double PixelSizeY
        {
            get
            {
                this.CheckConnected("PixelSizeY");

                if (this.cam_ != null)
                {
                    float fx, fy;
                    this.cam_.get_PixelSize(0, out fx, out fy);
                    return (double)(fy) / this.bin_;
                }
                return 0.0;
            }
        }

        public void PulseGuide(GuideDirections Direction, int Duration)
        {
            this.CheckConnected("PulseGuide");
            // The direction enum is passed as its integer value and Duration unchanged; the native
            // status result is discarded.
            Camera.HandleST4PlusGuide(this.cam_.Handle, (int)Direction, Duration);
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

        public SensorType SensorType
        {
            get
            {
                this.CheckConnected("SensorType");
                // Asks the camera for MonoMode again instead of using mono_. A colour camera
                // reports Color when frames are converted and RGGB in raw mode, whatever FourCC
                // BayerOffsetX and BayerOffsetY find.
                if (!this.cam_.MonoMode)
                {
                    if (!this.raw_)
                        return SensorType.Color;
                    return SensorType.RGGB;
                }
                return SensorType.Monochrome;
            }
        }

        public double SetCCDTemperature
        {
            get
            {
                this.CheckConnected("SetCCDTemperature");

                if (0 != (this.tinst_.model.flag & (ToupTek.ToupCam.eFLAG.FLAG_TEC | ToupTek.ToupCam.eFLAG.FLAG_FAN)))
                {
                    // The target is kept in tenths of a degree, so -100 reads as -10.0.
                    int nTemp = 0;
                    this.cam_.get_Option(ToupTek.ToupCam.eOPTION.OPTION_TECTARGET, out nTemp);
                    return (double)(nTemp) / 10.0;
                }
                throw new ASCOM.PropertyNotImplementedException("SetCCDTemperature");
            }
            set
            {
                this.CheckConnected("SetCCDTemperature");

                if (0 != (this.tinst_.model.flag & (ToupTek.ToupCam.eFLAG.FLAG_TEC | ToupTek.ToupCam.eFLAG.FLAG_FAN)))
                {
                    // Converted to tenths with Math.Round, which rounds halves to even by default;
                    // for example, -12.34 becomes -123.
                    this.cam_.put_Option(ToupTek.ToupCam.eOPTION.OPTION_TECTARGET, (int)Math.Round(value * 10));
                }
                else
                {
                    throw new ASCOM.PropertyNotImplementedException("SetCCDTemperature");
                }
            }
        }

        private void ExposureInternal()
        {
            // The tick is taken before the trigger, so the timeout in ImageReady and CameraState
            // counts from the request.
            this.expotick_ = Camera.GetTickCount();
            this.exposuring_ = true;
            // On a failed trigger the flag is cleared and lastExposureStart_ keeps its previous
            // value.
            if (!this.cam_.Trigger(1))
            {
                this.exposuring_ = false;
            }
            else
            {
                this.lastExposureStart_ = DateTime.Now;
            }
        }

        public void StartExposure(double Duration, bool Light)
        {
            this.CheckConnected("StartExposure");

            UInt32 nResNow = 0, nResCfg = 0;
            int v = 1, val = 1;
            // Bin2Res yields the resolution index nResCfg and the binning factor v for bin_.
            BinUtil.Bin2Res(this.tinst_.model, this.bin_, out nResCfg, out v);
            this.cam_.get_eSize(out nResNow);
            // Pull mode is stopped before the resolution changes, and started_ is cleared so that
            // pull mode restarts below with the new size.
            if (nResNow != nResCfg)
            {
                if (this.started_)
                {
                    this.cam_.Stop();
                    this.started_ = false;
                }
                this.cam_.put_eSize(nResCfg);
            }
            // OPTION_BINNING is rewritten only when its current value differs from v with bit 0x80
            // set; when v is 1, that value is 0x81.
            this.cam_.get_Option(ToupTek.ToupCam.eOPTION.OPTION_BINNING, out val);
            if ((v | 0x80) != val)
            {
                this.cam_.put_Option(ToupTek.ToupCam.eOPTION.OPTION_BINNING, (v | 0x80));
            }

            // Seconds become microseconds and are clamped to the camera range: 0.5 s gives 500000
            // µs, and a request below nMinExp_ uses nMinExp_.
            UInt32 nus = (UInt32)Math.Round(Duration * 1.0e6);
            if (nus < this.nMinExp_)
                nus = this.nMinExp_;
            else if (nus > this.nMaxExp_)
                nus = this.nMaxExp_;
            this.cam_.put_ExpoTime(nus);

            int nFullw = 0, nFullh = 0;
            this.cam_.get_Size(out nFullw, out nFullh);
            // Dividing by v gives the full frame in binned pixels, the units of the region fields.
            nFullw /= v;
            nFullh /= v;
            // The y start counts from the bottom edge: with a binned height of 3000, yOffsetReal_
            // 100 and yHeightReal_ 200, it is 2700. Each value is then multiplied by v to give
            // sensor pixels, and a rejected region throws.
            if (!this.cam_.put_Roi((UInt32)(this.xOffsetReal_ * v), (UInt32)((nFullh - this.yOffsetReal_ - this.yHeightReal_) * v), (UInt32)(this.xWidthReal_ * v), (UInt32)(this.yHeightReal_ * v)))
            {
                throw new ASCOM.InvalidValueException("StartExposure");
            }

            // Pull mode starts with no callback, and only when it is not already running, as on
            // the first exposure or after the resolution change above.
            if (!this.started_)
            { this.started_ = this.cam_.StartPullModeWithCallback(null); }
            // If pull mode could not start, nothing is triggered and the duration fields keep
            // their old values.
            if (this.started_)
            {
                // Kept in milliseconds for the GetTickCount timeout; for example, 500000 µs gives
                // 500.
                this.expotime_ = nus / 1000;
                this.lastExposureDuration_ = Duration;
                this.ExposureInternal();
            }
        }

        public int StartX
        {
            get
            {
                this.CheckConnected("StartX");

                return this.xOffset_;
            }
            set
            {
                this.CheckConnected("StartX");

                // A new start column recomputes the real region through SetXRoi, which may move it
                // one column left.
                this.xOffset_ = value;
                this.SetXRoi();
            }
        }

        public int StartY
        {
            get
            {
                this.CheckConnected("StartY");

                return this.yOffset_;
            }
            set
            {
                this.CheckConnected("StartY");

                // A new start row recomputes the real region through SetYRoi, which may move it
                // one row up.
                this.yOffset_ = value;
                this.SetYRoi();
            }

        }

        public void StopExposure()
        {
            this.CheckConnected("StopExposure");

            if (this.cam_ != null)
            {
                // Trigger(0) and Flush are sent only while a camera is open; the flag is cleared
                // in either case.
                this.cam_.Trigger(0);
                this.cam_.Flush();
            }
            this.exposuring_ = false;
        }
        #endregion

        #region Private properties and methods

        private object getImage()
        {
            // buf_ is pinned only for the PullImage call, so the garbage collector cannot move it
            // while native code writes into it.
            GCHandle gch = GCHandle.Alloc(this.buf_, GCHandleType.Pinned);
            UInt32 w = 0, h = 0;
            // Uses the same 8-or-24 bit choice as ImageReady, which must match the layout buf_ was
            // sized for at connect.
            bool bOK = this.cam_.PullImage(gch.AddrOfPinnedObject(), (this.raw_ || this.mono_) ? 8 : 24, out w, out h);
            gch.Free();
            if (!bOK)
            {
                throw new System.InvalidOperationException("Call to ImageArray before the image has been taken!");
            }
            // Both a failed pull and a frame whose size differs from the real region are reported
            // as no image taken yet.
            if (w != xWidthReal_ || h != yHeightReal_)
            {
                throw new System.InvalidOperationException("Call to ImageArray before the image has been taken!");
            }
            // Raw rows are xWidthReal_ samples long with no padding. The requested region starts
            // at (xOffset_ - xOffsetReal_, yOffset_ - yOffsetReal_), an offset of 0 or 1, inside
            // the real one.
            if (this.raw_)
            {
                int[,] pi = new int[xWidth_, yHeight_];
                if (this.bitdepth_)
                {
                    // Samples are shifted to fill 16 bits; for example, MaxBitDepth 12 gives shift
                    // 4, and 4095 becomes 65520, within the MaxADU of 0xffff.
                    ushort shift = (ushort)(16 - this.cam_.MaxBitDepth);
                    for (int y = 0; y < this.yHeight_; y++)
                    {
                        for (int x = 0; x < this.xWidth_; x++)
                        {
                            // Each sample is two bytes, so the sample index is doubled;
                            // BitConverter reads them in the machine's byte order.
                            pi[x, y] = System.BitConverter.ToUInt16(this.buf_, 2 * ((y + (this.yOffset_ - yOffsetReal_)) * this.xWidthReal_ + x + (this.xOffset_ - xOffsetReal_))) << shift;
                        }
                    }
                }
                else
                {
                    for (int y = 0; y < this.yHeight_; y++)
                    {
                        for (int x = 0; x < this.xWidth_; x++)
                        {
                            pi[x, y] = this.buf_[(y + (this.yOffset_ - yOffsetReal_)) * this.xWidthReal_ + x + (this.xOffset_ - xOffsetReal_)];
                        }
                    }
                }
                return pi;
            }
            else if (this.mono_)
            {
                int[,] pi = new int[xWidth_, yHeight_];
                // Mono rows are padded to a multiple of four bytes; for example, a real width of
                // 1001 gives (8008 + 31) / 32 * 4 = 1004.
                int nPitch = (this.xWidthReal_ * 8 + 31) / 32 * 4;
                for (int y = 0; y < this.yHeight_; y++)
                {
                    for (int x = 0; x < this.xWidth_; x++)
                    {
                        pi[x, y] = this.buf_[(y + (this.yOffset_ - yOffsetReal_)) * nPitch + x + (this.xOffset_ - xOffsetReal_)];
                    }
                }

                return pi;
            }
            else
            {
                int[, ,] pi = new int[xWidth_, yHeight_, 3];
                // Colour rows use three bytes per pixel, padded to four bytes, so a real width of
                // 1001 gives 3004.
                int nPitch = (this.xWidthReal_ * 24 + 31) / 32 * 4;
                for (int y = 0; y < this.yHeight_; y++)
                {
                    for (int x = 0; x < this.xWidth_; x++)
                    {
                        // The three bytes of each pixel go to planes 0, 1 and 2 in buffer order.
                        pi[x, y, 0] = this.buf_[(y + (this.yOffset_ - yOffsetReal_)) * nPitch + (x + (this.xOffset_ - xOffsetReal_)) * 3];
                        pi[x, y, 1] = this.buf_[(y + (this.yOffset_ - yOffsetReal_)) * nPitch + (x + (this.xOffset_ - xOffsetReal_)) * 3 + 1];
                        pi[x, y, 2] = this.buf_[(y + (this.yOffset_ - yOffsetReal_)) * nPitch + (x + (this.xOffset_ - xOffsetReal_)) * 3 + 2];
                    }
                }
                return pi;
            }
        }

        /// <summary>
        /// Widens the requested columns to an even start and even width that still cover them:
        /// offset 3 and width 10 give real offset 2 and width 12, offset 3 and width 9 give 2 and
        /// 10, and offset 4 and width 9 give 4 and 10.
        /// </summary>
        private void SetXRoi()
        {
            if (0 == (this.xOffset_ % 2))
            {
                this.xOffsetReal_ = this.xOffset_;
                if (0 == this.xWidth_ % 2)
                {
                    this.xWidthReal_ = this.xWidth_;
                }
                else
                {
                    this.xWidthReal_ = this.xWidth_ + 1;
                }
            }
            else
            {
                this.xOffsetReal_ = this.xOffset_ - 1;
                if (0 == this.xWidth_ % 2)
                {
                    this.xWidthReal_ = this.xWidth_ + 2;
                }
                else
                {
                    this.xWidthReal_ = this.xWidth_ + 1;
                }
            }
        }

        /// <summary>
        /// Same rule as SetXRoi for rows; getImage then skips the extra leading row or column
        /// through the offset difference.
        /// </summary>
        private void SetYRoi()
        {
            if (0 == (this.yOffset_ % 2))
            {
                this.yOffsetReal_ = this.yOffset_;
                if (0 == this.yHeight_ % 2)
                {
                    this.yHeightReal_ = this.yHeight_;
                }
                else
                {
                    this.yHeightReal_ = this.yHeight_ + 1;
                }
            }
            else
            {
                this.yOffsetReal_ = this.yOffset_ - 1;
                if (0 == this.yHeight_ % 2)
                {
                    this.yHeightReal_ = this.yHeight_ + 2;
                }
                else
                {
                    this.yHeightReal_ = this.yHeight_ + 1;
                }
            }
        }

        /// <summary>
        /// Adds or removes the driver id under the Camera device type in the ASCOM profile; the
        /// profile object is disposed afterwards.
        /// </summary>
        private static void RegUnregASCOM(bool bRegister)
        {
            using (Utilities.Profile P = new Utilities.Profile())
            {
                P.DeviceType = "Camera";        // Sensor, Telescope, etc.
                if (bRegister)
                {
                    P.Register(Camera.driverID, Camera.driverDescription);
                }
                else
                {
                    P.Unregister(Camera.driverID);
                }
            }
        }

        /// <summary>
        /// Runs when the assembly is registered for COM, adding the driver to the ASCOM profile.
        /// </summary>
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            Camera.RegUnregASCOM(true);
        }

        /// <summary>
        /// Runs when the assembly's COM registration is removed, taking the driver out of the ASCOM
        /// profile.
        /// </summary>
        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            Camera.RegUnregASCOM(false);
        }

        /// <summary>
        /// Throws if there is no valid connection to the driver hardware
        /// </summary>
        private void CheckConnected(string message)
        {
            // Both the connected flag and the camera object must be present; the exception message
            // names the calling member.
            if (!this.connectedState_ || (this.cam_ == null))
            { throw new ASCOM.NotConnectedException(message + " Reason: not connected."); }
        }
        #endregion
    }
}
