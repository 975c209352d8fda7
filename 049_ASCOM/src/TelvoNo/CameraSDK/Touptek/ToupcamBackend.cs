/*
 * Drives supported Touptek cameras through the Toupcam SDK: it lists them, opens one in
 * software-triggered pull mode and turns each finished frame into an int array for the driver.
 * Binning and ROI setters only validate and store values; StartExposure pushes them to the camera
 * lazily and records what the camera holds in the applied* fields. The SDK event callback pulls
 * the frame on EVENT_IMAGE, sizing its buffer from the output size read back after the last ROI
 * change, and clears exposure state on EVENT_DISCONNECTED. Pulse guiding sends an ST4 command and
 * arms a one-shot timer, guarded by a lock, that clears IsPulseGuiding once the duration has
 * passed. Connect must succeed before StartExposure or PulseGuide.
 */
namespace ASCOM.TelvoNo.CameraSDK.Touptek
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using System.Timers;

    using ASCOM.DeviceInterface;

    internal class ToupcamBackend : ICameraBackend
    {
        internal const string ProviderName = "Touptek";
        /// <summary>
        /// Null whenever no camera is open; Connect replaces it and Disconnect closes and clears
        /// it.
        /// </summary>
        private Toupcam toupcam;
        /// <summary>
        /// Holds the delegate handed to StartPullModeWithCallback so it stays referenced for as
        /// long as the connection lasts.
        /// </summary>
        private Toupcam.DelegateEventCallback eventCallback;
        private CameraOutputMode outputMode;
        /// <summary>
        /// Set from the SDK model name at Connect and cleared by Disconnect; SensorName and
        /// CanPulseGuide switch on it.
        /// </summary>
        private string connectedModelName;

        private int imageWidth;
        private int imageHeight;
        private short binX;
        private short binY;
        /// <summary>
        /// The applied* fields mirror what was last sent to the camera; StartExposure compares them
        /// with the requested values to skip SDK calls when nothing changed.
        /// </summary>
        private short appliedBinX;
        private short appliedBinY;
        private short maxBinX;
        private short maxBinY;
        private int numX;
        private int numY;
        private int startX;
        private int startY;
        private int appliedNumX;
        private int appliedNumY;
        private int appliedStartX;
        private int appliedStartY;
        /// <summary>
        /// Frame size the SDK reported after the last ROI change; the pull methods size their
        /// buffers from it, so it must match the frame the camera delivers.
        /// </summary>
        private int outputWidth;
        private int outputHeight;
        private bool isExposureInProgress;
        /// <summary>
        /// Written by the SDK event callback and read through IsConnected, hence volatile.
        /// </summary>
        private volatile bool isDisconnected;
        private bool imageReady;
        private object imageArray;
        private float pixelSizeX;
        private float pixelSizeY;

        private ushort gain;
        private ushort gainMin;
        private ushort gainMax;

        /// <summary>
        /// Exposure limits in microseconds, as the Sec properties divide them by one million.
        /// </summary>
        private uint expotimeMin;
        private uint expotimeMax;

        private bool isPulseGuiding;
        private Timer pulseGuideTimer;
        private readonly object pulseGuideSync = new object();

        /// <summary>
        /// Names are matched as strings against SDK model names, so an entry here makes a model
        /// enumerable and connectable; SensorName and CanPulseGuide need their own case for it.
        /// </summary>
        internal enum SupportedCaneraModel
        {
            VA225C,
            VA662C,
        }

        public ToupcamBackend()
        {
        }

        public bool IsConnected => this.toupcam != null && !this.isDisconnected;

        public CameraOutputMode OutputMode => this.outputMode;

        public bool IsExposureInProgress => this.isExposureInProgress;

        public double PixelSizeX => this.pixelSizeX;
        public double PixelSizeY => this.pixelSizeY;
        public int CameraXSize => this.imageWidth;
        public int CameraYSize => this.imageHeight;

        /// <summary>
        /// Setting a bin re-checks the current start and size against the new factor before storing
        /// it, e.g. StartX 3 passes with BinX 2 (sensor offset 6) but throws with BinX 1 (odd
        /// offset 3); the camera only sees the change at the next StartExposure.
        /// </summary>
        public short BinX
        {
            get => this.binX;
            set
            {
                this.ValidateRoiX(this.startX, this.numX, value);
                this.binX = value;
            }
        }

        public short BinY
        {
            get => this.binY;
            set
            {
                this.ValidateRoiY(this.startY, this.numY, value);
                this.binY = value;
            }
        }

        public short MaxBinX => this.maxBinX;
        public short MaxBinY => this.maxBinY;

        /// <summary>
        /// NumX, NumY, StartX and StartY follow the same rule: validated together with the other
        /// two ROI values on that axis, stored, and applied on the next exposure.
        /// </summary>
        public int NumX
        {
            get => this.numX;
            set
            {
                this.ValidateRoiX(this.startX, value, this.binX);
                this.numX = value;
            }
        }

        public int NumY
        {
            get => this.numY;
            set
            {
                this.ValidateRoiY(this.startY, value, this.binY);
                this.numY = value;
            }
        }

        public int StartX
        {
            get => this.startX;
            set
            {
                this.ValidateRoiX(value, this.numX, this.binX);
                this.startX = value;
            }
        }

        public int StartY
        {
            get => this.startY;
            set
            {
                this.ValidateRoiY(value, this.numY, this.binY);
                this.startY = value;
            }
        }

        public bool ImageReady => this.imageReady;
        public object ImageArray => this.imageArray;

        /// <summary>
        /// The value is clamped into the SDK range and sent at once when a camera is open, unlike
        /// binning and ROI, e.g. range 100..5000 turns 50 into 100; before Connect both limits are
        /// zero, so any value is stored as 0.
        /// </summary>
        public short Gain
        {
            get => (short)this.gain;
            set
            {
                ushort convValue;
                if (value <= this.gainMin)
                {
                    convValue = this.gainMin;
                }
                else if (value >= this.gainMax)
                {
                    convValue = this.gainMax;
                }
                else
                {
                    convValue = (ushort)value;
                }

                this.toupcam?.put_ExpoAGain(convValue);
                this.gain = convValue;
            }
        }

        public short GainMax => (short)this.gainMax;
        public short GainMin => (short)this.gainMin;

        /// <summary>
        /// Microseconds to seconds, e.g. 1000000 becomes 1.0.
        /// </summary>
        public double ExposureMaxSec
            => this.expotimeMax / Math.Pow(10.0, 6);

        public double ExposureMinSec
            => this.expotimeMin / Math.Pow(10.0, 6);

        public bool IsPulseGuiding => this.isPulseGuiding;

        /// <summary>
        /// Maps the connected model to its sensor; an unknown model or no connection gives an empty
        /// string.
        /// </summary>
        public string SensorName
        {
            get
            {
                switch (this.connectedModelName)
                {
                    case "VA225C":
                        return "IMX225";
                    case "VA662C":
                        return "IMX662";
                    default:
                        return string.Empty;
                }
            }
        }

        public bool CanPulseGuide
        {
            get
            {
                switch (this.connectedModelName)
                {
                    case "VA225C":
                    case "VA662C":
                        return true;
                    default:
                        return false;
                }
            }
        }

        /// <summary>
        /// Lists only cameras whose model name is in SupportedCaneraModel, each tagged with
        /// ProviderName and the SDK id; a null result from EnumV2 yields an empty list.
        /// </summary>
        public IList<CameraDeviceInfo> EnumerateConnectedDevices()
        {
            var cameraDevices = new List<CameraDeviceInfo>();
            var supportedModelNames = Enum.GetNames(typeof(SupportedCaneraModel));
            var cameras = Toupcam.EnumV2();
            if (cameras == null)
            {
                return cameraDevices;
            }

            var supportedCameras = cameras.Where(x => supportedModelNames.Contains(x.model.name));
            foreach (var camera in supportedCameras)
            {
                cameraDevices.Add(new CameraDeviceInfo(ProviderName, camera.id, camera.model.name));
            }

            return cameraDevices;
        }

        /// <summary>
        /// Closes any camera already open before enumerating, so a failed call leaves the backend
        /// disconnected rather than on the old device.
        /// </summary>
        public bool Connect(string modelName, CameraOutputMode outputMode, ConversionGainMode conversionGainMode)
        {
            this.outputMode = outputMode;
            toupcam?.Close();
            this.toupcam = null;
            this.isDisconnected = false;

            var cameras = Toupcam.EnumV2();
            if (cameras == null || cameras.Length == 0)
            {
                this.toupcam = null;
                this.isDisconnected = true;
                return false;
            }

            var supportedModelNames = Enum.GetNames(typeof(SupportedCaneraModel));
            // Returns null when no supported camera is present, which falls through to the failure
            // path below.
            var myCam = FindSupportedCamera(cameras, supportedModelNames, modelName);

            if (myCam.HasValue)
            {
                toupcam = Toupcam.Open(myCam.Value.id);
                this.connectedModelName = myCam.Value.model.name;
            }

            if (toupcam == null)
            {
                this.isDisconnected = true;
                return false;
            }

            // Sensor size, pixel size, gain range and exposure range are read once here and reused
            // for the whole connection.
            toupcam.get_Size(out this.imageWidth, out this.imageHeight);
            toupcam.get_PixelSize(0, out this.pixelSizeX, out this.pixelSizeY);
            toupcam.get_ExpoAGainRange(out this.gainMin, out this.gainMax, out this.gain);
            toupcam.get_ExpTimeRange(out this.expotimeMin, out this.expotimeMax, out uint expotimeDef);

            // Binning and ROI restart at full frame, bin 1, and the applied values are set equal
            // to them, so the first exposure sends neither unless the driver changes them.
            this.maxBinX = 8;
            this.maxBinY = 8;
            this.binX = 1;
            this.binY = 1;
            this.appliedBinX = 1;
            this.appliedBinY = 1;
            this.numX = this.imageWidth;
            this.numY = this.imageHeight;
            this.startX = 0;
            this.startY = 0;
            this.appliedNumX = this.imageWidth;
            this.appliedNumY = this.imageHeight;
            this.appliedStartX = 0;
            this.appliedStartY = 0;
            this.outputWidth = this.imageWidth;
            this.outputHeight = this.imageHeight;
            this.isExposureInProgress = false;
            this.isDisconnected = false;
            this.imageReady = false;
            this.imageArray = null;

            // 自動露光をオフにする
            toupcam.put_AutoExpoEnable(false);

            // 外部トリガーを有効にする
            toupcam.put_Option(Toupcam.eOPTION.OPTION_TRIGGER, 1);
            // Trigger mode 1 above means an exposure starts only when StartExposure calls
            // Trigger(1).
            toupcam.put_Option(Toupcam.eOPTION.OPTION_CALLBACK_THREAD, 0);

            // Bit depth 0 asks for 8-bit data and 1 for the deeper raw format; the pull methods
            // request 8 and 16 bits per pixel to match.
            switch (this.outputMode)
            {
                case CameraOutputMode.RAW8:
                    toupcam.put_Option(Toupcam.eOPTION.OPTION_RAW, 1);
                    toupcam.put_Option(Toupcam.eOPTION.OPTION_BITDEPTH, 0);
                    break;
                case CameraOutputMode.RAW12:
                    toupcam.put_Option(Toupcam.eOPTION.OPTION_RAW, 1);
                    toupcam.put_Option(Toupcam.eOPTION.OPTION_BITDEPTH, 1);
                    break;
                case CameraOutputMode.RGB24:
                    toupcam.put_Option(Toupcam.eOPTION.OPTION_RAW, 0);
                    toupcam.put_Option(Toupcam.eOPTION.OPTION_BITDEPTH, 0);
                    break;
            }

            // 変換ゲインモードを設定する
            switch (conversionGainMode)
            {
                case ConversionGainMode.LCG:
                    toupcam.put_Option(Toupcam.eOPTION.OPTION_CG, 0); // low conversion gain
                    break;
                case ConversionGainMode.HCG:
                    toupcam.put_Option(Toupcam.eOPTION.OPTION_CG, 1); // high conversion gain
                    break;
            }

            // From here EVENT_IMAGE and EVENT_DISCONNECTED reach DelegateOnEventCallback, which
            // fills ImageArray after each trigger.
            this.eventCallback = new Toupcam.DelegateEventCallback(this.DelegateOnEventCallback);
            toupcam.StartPullModeWithCallback(this.eventCallback);
            return true;
        }

        /// <summary>
        /// An exact model match wins at once; otherwise the supported camera with the smallest id
        /// by ordinal comparison is kept, e.g. ids "b" and "a" with an absent model give "a"; null
        /// when no camera is supported.
        /// </summary>
        private static Toupcam.DeviceV2? FindSupportedCamera(Toupcam.DeviceV2[] cameras, string[] supportedModels, string modelName)
        {
            Toupcam.DeviceV2? fallbackCamera = null;

            foreach (var camera in cameras)
            {
                if (!supportedModels.Contains(camera.model.name))
                {
                    continue;
                }

                if (!string.IsNullOrEmpty(modelName) && camera.model.name == modelName)
                {
                    return camera;
                }

                if (fallbackCamera == null
                    || string.CompareOrdinal(camera.id, fallbackCamera.Value.id) < 0)
                {
                    fallbackCamera = camera;
                }
            }

            return fallbackCamera;
        }

        /// <summary>
        /// Stops the guide timer first so it cannot fire after the camera is gone; isDisconnected
        /// goes back to false because a null camera already makes IsConnected false.
        /// </summary>
        public void Disconnect()
        {
            this.StopPulseGuideTimer();
            this.toupcam?.Close();
            this.toupcam = null;
            this.connectedModelName = null;
            this.isExposureInProgress = false;
            this.isDisconnected = false;
            this.imageReady = false;
            this.imageArray = null;
            this.isPulseGuiding = false;
        }

        /// <summary>
        /// Seconds become microseconds, e.g. 0.5 gives 500000. Binning is applied before the ROI
        /// and forces it when changed, because the ROI is sent in sensor pixels scaled by the bin.
        /// Image state is cleared before Trigger so ImageReady stays false until the callback pulls
        /// the new frame; if binning or ROI throws, nothing is triggered.
        /// </summary>
        public void StartExposure(double duration, bool light)
        {
            if (this.toupcam == null)
            {
                throw new InvalidOperationException("Camera is not connected.");
            }

            uint durationUs = (uint)Math.Round(duration * Math.Pow(10.0, 6));
            bool binChanged = this.ApplyBinningIfNeeded();
            this.ApplyRoiIfNeeded(binChanged);
            this.isExposureInProgress = true;
            this.imageReady = false;
            this.imageArray = null;
            this.toupcam.put_ExpoTime(durationUs);
            this.toupcam.Trigger(1);
        }

        /// <summary>
        /// The duration is in milliseconds; the checked cast throws OverflowException for a
        /// negative value, and an unknown direction throws before any SDK call.
        /// </summary>
        public void PulseGuide(GuideDirections direction, int duration)
        {
            var durationMs = checked((uint)duration);
            Toupcam.eDirection dir;
            switch (direction)
            {
                case GuideDirections.guideNorth:
                    dir = Toupcam.eDirection.DIRECTION_NORTH;
                    break;
                case GuideDirections.guideSouth:
                    dir = Toupcam.eDirection.DIRECTION_SOUTH;
                    break;
                case GuideDirections.guideEast:
                    dir = Toupcam.eDirection.DIRECTION_EAST;
                    break;
                case GuideDirections.guideWest:
                    dir = Toupcam.eDirection.DIRECTION_WEST;
                    break;
                default:
                    throw new InvalidValueException("PulseGuide", direction.ToString(), "guideNorth, guideSouth, guideEast or guideWest");
            }

            var hr = this.toupcam.ST4PulseGuide(dir, durationMs);
            if (!hr)
            {
                throw new DriverException("Failed to start pulse guide.");
            }

            // Any earlier timer is replaced under the lock; a zero duration leaves IsPulseGuiding
            // false with no timer, while 250 arms a one-shot timer that clears it after about 250
            // ms.
            lock (this.pulseGuideSync)
            {
                this.StopPulseGuideTimerLocked();
                this.isPulseGuiding = duration > 0;
                if (duration <= 0)
                {
                    return;
                }

                this.pulseGuideTimer = new Timer(duration)
                {
                    AutoReset = false,
                };
                this.pulseGuideTimer.Elapsed += this.PulseGuideTimerElapsed;
                this.pulseGuideTimer.Start();
            }
        }

        /// <summary>
        /// Events other than these two are ignored.
        /// </summary>
        private void DelegateOnEventCallback(Toupcam.eEVENT nEvent)
        {
            switch (nEvent)
            {
                case Toupcam.eEVENT.EVENT_IMAGE:
                    this.PullImage();
                    break;
                case Toupcam.eEVENT.EVENT_DISCONNECTED:
                    this.isDisconnected = true;
                    this.isExposureInProgress = false;
                    this.imageReady = false;
                    this.imageArray = null;
                    this.isPulseGuiding = false;
                    break;
            }
        }

        /// <summary>
        /// Chooses the reader by the output mode stored at Connect, which matches the bit depth set
        /// on the camera then.
        /// </summary>
        private void PullImage()
        {
            switch (this.outputMode)
            {
                case CameraOutputMode.RAW8:
                    this.PullImageRaw8();
                    break;
                case CameraOutputMode.RAW12:
                    this.PullImageRaw12();
                    break;
                case CameraOutputMode.RGB24:
                    this.PullImageRgb24();
                    break;
                default:
                    this.isExposureInProgress = false;
                    this.imageReady = false;
                    this.imageArray = null;
                    break;
            }
        }

        /// <summary>
        /// One byte per pixel. The array is indexed [x, y] as ASCOM images are, and each
        /// Parallel.For iteration writes only its own row, so the loops share no writes.
        /// </summary>
        private void PullImageRaw8()
        {
            var rawData = new byte[this.outputWidth * this.outputHeight];
            var hr = this.toupcam.PullImage(rawData, 0, 8, 0, out var info);
            if (!hr)
            {
                this.isExposureInProgress = false;
                this.imageReady = false;
                this.imageArray = null;
                return;
            }

            // Width and height come from the frame info rather than the requested ROI, so indexing
            // follows what the SDK delivered.
            int width = (int)info.v3.width;
            int height = (int)info.v3.height;
            var rawImage = new int[width, height];
            Parallel.For(0, height, y =>
            {
                for (int xx = 0; xx < width; xx++)
                {
                    var rawOffset = y * width + xx;
                    rawImage[xx, y] = rawData[rawOffset];
                }
            });

            this.imageArray = rawImage;
            this.isExposureInProgress = false;
            this.imageReady = true;
        }

        /// <summary>
        /// Two bytes per pixel, low byte first: bytes 0x34 then 0x0A give 0x0A34 = 2612.
        /// </summary>
        private void PullImageRaw12()
        {
            var rawData = new byte[this.outputWidth * this.outputHeight * 2];
            var hr = this.toupcam.PullImage(rawData, 0, 16, 0, out var info);
            if (!hr)
            {
                this.isExposureInProgress = false;
                this.imageReady = false;
                this.imageArray = null;
                return;
            }

            int width = (int)info.v3.width;
            int height = (int)info.v3.height;
            var rawImage = new int[width, height];
            Parallel.For(0, height, y =>
            {
                for (int xx = 0; xx < width; xx++)
                {
                    var rawOffset = y * width * 2 + xx * 2;
                    rawImage[xx, y] = rawData[rawOffset] + (rawData[rawOffset + 1] << 8);
                }
            });

            this.imageArray = rawImage;
            this.isExposureInProgress = false;
            this.imageReady = true;
        }

        /// <summary>
        /// Pixels are stored as [x, y, channel] with channels 0 to 2 in the delivered byte order.
        /// </summary>
        private void PullImageRgb24()
        {
            // Three bytes per pixel, copied in the byte order the SDK delivers them; row pitch -1 asks for rows
            // without padding, as the buffer is sized.
            var rawData = new byte[this.outputWidth * this.outputHeight * 3];
            var hr = this.toupcam.PullImage(rawData, 0, 24, -1, out var info);
            if (!hr)
            {
                this.isExposureInProgress = false;
                this.imageReady = false;
                this.imageArray = null;
                return;
            }

            int width = (int)info.v3.width;
            int height = (int)info.v3.height;
            var rgbImage = new int[width, height, 3];
            Parallel.For(0, height, y =>
            {
                for (int xx = 0; xx < width; xx++)
                {
                    var rawOffset = y * width * 3 + xx * 3;
                    rgbImage[xx, y, 0] = rawData[rawOffset];
                    rgbImage[xx, y, 1] = rawData[rawOffset + 1];
                    rgbImage[xx, y, 2] = rawData[rawOffset + 2];
                }
            });

            this.imageArray = rgbImage;
            this.isExposureInProgress = false;
            this.imageReady = true;
        }

        /// <summary>
        /// Returns false without an SDK call when both factors match what was applied. The option
        /// takes one value built from BinX: 1 stays 1, 2 becomes 0x80|2 = 130. On failure the
        /// applied values stay unchanged, so the next exposure tries again.
        /// </summary>
        private bool ApplyBinningIfNeeded()
        {
            if (this.binX == this.appliedBinX && this.binY == this.appliedBinY)
            {
                return false;
            }

            int binning = this.binX == 1 ? 1 : 0x80 | this.binX;
            var hr = this.toupcam.put_Option(Toupcam.eOPTION.OPTION_BINNING, binning);
            if (!hr)
            {
                throw new DriverException("Failed to apply binning.");
            }

            this.appliedBinX = this.binX;
            this.appliedBinY = this.binY;
            return true;
        }

        /// <summary>
        /// Scales the binned start and width to sensor pixels and requires a width of at least 16
        /// and an even start and width, e.g. BinX 3 with NumX 5 gives 15 and the message asks for
        /// (16+2)/3 = 6 or greater, while NumX 7 gives 21 and fails as odd. No upper bound against
        /// the sensor size is checked here.
        /// </summary>
        private void ValidateRoiX(int roiStartX, int roiNumX, short roiBinX)
        {
            int absoluteStartX = roiStartX * roiBinX;
            int absoluteNumX = roiNumX * roiBinX;

            if (absoluteNumX < 16)
            {
                throw new InvalidValueException(
                    "NumX",
                    roiNumX.ToString(),
                    $"{(16 + roiBinX - 1) / roiBinX} or greater");
            }

            if ((absoluteStartX & 1) != 0)
            {
                throw new InvalidValueException(
                    "StartX",
                    roiStartX.ToString(),
                    "A value that results in an even Touptek ROI x offset");
            }

            if ((absoluteNumX & 1) != 0)
            {
                throw new InvalidValueException(
                    "NumX",
                    roiNumX.ToString(),
                    "A value that results in an even Touptek ROI width");
            }
        }

        /// <summary>
        /// Same checks as ValidateRoiX for the vertical axis.
        /// </summary>
        private void ValidateRoiY(int roiStartY, int roiNumY, short roiBinY)
        {
            int absoluteStartY = roiStartY * roiBinY;
            int absoluteNumY = roiNumY * roiBinY;

            if (absoluteNumY < 16)
            {
                throw new InvalidValueException(
                    "NumY",
                    roiNumY.ToString(),
                    $"{(16 + roiBinY - 1) / roiBinY} or greater");
            }

            if ((absoluteStartY & 1) != 0)
            {
                throw new InvalidValueException(
                    "StartY",
                    roiStartY.ToString(),
                    "A value that results in an even Touptek ROI y offset");
            }

            if ((absoluteNumY & 1) != 0)
            {
                throw new InvalidValueException(
                    "NumY",
                    roiNumY.ToString(),
                    "A value that results in an even Touptek ROI height");
            }
        }

        /// <summary>
        /// Skips when not forced and nothing changed. Values are scaled to sensor pixels, e.g.
        /// StartX 100 at bin 2 is sent as 200, and a full-frame request is sent as all zeros. The
        /// size read back must equal NumX by NumY, e.g. NumX 640 at bin 2 sends width 1280 and
        /// expects 640 back; the applied values are updated only after these checks pass.
        /// </summary>
        private void ApplyRoiIfNeeded(bool force)
        {
            if (!force
                && this.numX == this.appliedNumX
                && this.numY == this.appliedNumY
                && this.startX == this.appliedStartX
                && this.startY == this.appliedStartY)
            {
                return;
            }

            uint splRoiX = (uint)(this.startX * this.binX);
            uint splRoiY = (uint)(this.startY * this.binY);
            uint splWidth = (uint)(this.numX * this.binX);
            uint splHeight = (uint)(this.numY * this.binY);

            bool hr;
            if (splRoiX == 0 && splRoiY == 0 && splWidth == (uint)this.imageWidth && splHeight == (uint)this.imageHeight)
            {
                hr = this.toupcam.put_Roi(0, 0, 0, 0);
            }
            else
            {
                hr = this.toupcam.put_Roi(splRoiX, splRoiY, splWidth, splHeight);
            }

            if (!hr)
            {
                throw new DriverException("Failed to apply ROI.");
            }

            if (!this.toupcam.get_FinalSize(out this.outputWidth, out this.outputHeight))
            {
                throw new DriverException("Failed to read final image size after applying ROI.");
            }

            if (this.outputWidth != this.numX || this.outputHeight != this.numY)
            {
                throw new DriverException(
                    $"ROI final size mismatch. Requested: {this.numX}x{this.numY}, " +
                    $"Actual: {this.outputWidth}x{this.outputHeight}.");
            }

            this.appliedNumX = this.numX;
            this.appliedNumY = this.numY;
            this.appliedStartX = this.startX;
            this.appliedStartY = this.startY;
        }

        /// <summary>
        /// Runs once because AutoReset is false; it disposes the timer and clears IsPulseGuiding
        /// under the same lock PulseGuide uses.
        /// </summary>
        private void PulseGuideTimerElapsed(object sender, ElapsedEventArgs e)
        {
            lock (this.pulseGuideSync)
            {
                this.StopPulseGuideTimerLocked();
                this.isPulseGuiding = false;
            }
        }

        /// <summary>
        /// Lock-taking wrapper for callers that do not already hold pulseGuideSync.
        /// </summary>
        private void StopPulseGuideTimer()
        {
            lock (this.pulseGuideSync)
            {
                this.StopPulseGuideTimerLocked();
            }
        }

        /// <summary>
        /// Caller must hold pulseGuideSync. Does nothing without a timer, and unhooks the handler
        /// before disposing so a disposed timer cannot call back.
        /// </summary>
        private void StopPulseGuideTimerLocked()
        {
            if (this.pulseGuideTimer == null)
            {
                return;
            }

            this.pulseGuideTimer.Stop();
            this.pulseGuideTimer.Elapsed -= this.PulseGuideTimerElapsed;
            this.pulseGuideTimer.Dispose();
            this.pulseGuideTimer = null;
        }
    }
}
