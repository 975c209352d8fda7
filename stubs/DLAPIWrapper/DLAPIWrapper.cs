// Stand-in for the camera maker's COM SDK (DLAPIWrapperLib), which no registry serves: the members that 015 calls.
// Its value types (CameraInfo, SensorInfo, ExposureOptions, ...) are 015's own file DLAPIWrapperLib/ProductInfo.cs,
// built into this assembly. The cameras are kept in this process, as DLAPI_CAMERAS lists them ("usb", "net",
// separated by commas; default "usb,net"; "none" for none):
//   usb: serial 8301 "AL08301", a cooled CCD camera with a shutter, ST4 port and filter wheel; main sensor KAF0402
//        765 x 510, 9 um, bins to 4, one readout mode; external (guide) sensor KAI0340 640 x 480, 7.4 um.
//   net: serial 2020 "AC02020", a cooled CMOS camera, no shutter, no guide port; GSENSE2020 2048 x 2048, 6.5 um,
//        bins to 4, RBI preflash, analog gains, six readout modes with their own gains.
// An exposure goes starting -> exposing (its duration) -> reading -> ready to download; the image is made from the
// subframe (in binned pixels), binning (on-chip sum, else mean), duration, light or dark, and the mode's gain. The
// cooler moves the sensor 2 degrees a second towards its setpoint, at most 45 below the 20 degree ambient.
// SDK errors reach the caller as COMException, as through COM interop.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace DLAPIWrapperLib
{
    /// <summary>The filter type that a sensor without a colour filter reports.</summary>
    public static class CCDFilterType
    {
        public const FilterType FILTER_NONE = FilterType.FilterTypeMonochrome;
    }

    public class DLGateway
    {
        const int E_INVALIDARG = unchecked((int)0x80070057);
        static readonly Dictionary<string, DLCam> bus = new Dictionary<string, DLCam>();   // the attached cameras
        readonly List<DLCam> usb = new List<DLCam>(), net = new List<DLCam>();

        // Scans for cameras: the same object again for a camera already seen.
        public void QueryCameras()
        {
            usb.Clear();
            net.Clear();
            string list = Environment.GetEnvironmentVariable("DLAPI_CAMERAS") ?? "usb,net";
            foreach (string kind in list.Split(',').Select(k => k.Trim().ToLowerInvariant()))
            {
                if (kind != "usb" && kind != "net") continue;
                lock (bus)
                {
                    if (!bus.ContainsKey(kind)) bus[kind] = new DLCam(kind == "usb");
                    (kind == "usb" ? usb : net).Add(bus[kind]);
                }
            }
        }

        public uint USBCameraCount => (uint)usb.Count;
        public uint NetCameraCount => (uint)net.Count;

        public DLCam GetUSBCamera(uint index)
        {
            if (index >= usb.Count) throw new COMException("No USB camera " + index, E_INVALIDARG);
            return usb[(int)index];
        }

        public DLCam GetNetCamera(uint index)
        {
            if (index >= net.Count) throw new COMException("No network camera " + index, E_INVALIDARG);
            return net[(int)index];
        }

        // The camera found by the last query with this serial number.
        public DLCam GetCamera(uint serialNumber)
        {
            return usb.Concat(net).FirstOrDefault(c => c.Info.serialNumber == serialNumber)
                ?? throw new COMException("No camera with serial number " + serialNumber, E_INVALIDARG);
        }

        // Releases the cameras that this gateway found.
        public void Reset()
        {
            usb.Clear();
            net.Clear();
        }
    }

    public class DLCam : IDLCam
    {
        internal const int E_FAIL = unchecked((int)0x80004005);
        readonly CameraInfo info;
        readonly DLSensor[] sensors;
        readonly DLTEC tec;
        readonly DLFW fw;
        readonly bool hasGuidePort, shutter;
        bool initialised;
        DateTime pulseEnd = DateTime.MinValue;
        PulseGuideDirection pulseDirection;

        internal DLCam(bool usb)
        {
            info = new CameraInfo
            {
                Model = usb ? CameraModel.CameraModelAluma : CameraModel.CameraModelAC2020,
                serialNumber = usb ? 8301U : 2020U,
                firmwareRevision = 42,
                numberOfSensors = usb ? 2U : 1U
            };
            hasGuidePort = shutter = usb;
            sensors = usb
                ? new[] { new DLSensor(0, SensorModel.SensorModelKAF0402, 765, 510, 9f, -50, new[] { 1.4f }),
                          new DLSensor(1, SensorModel.SensorModelKAI0340, 640, 480, 7.4f, -50, new[] { 1.2f }) }
                : new[] { new DLSensor(0, SensorModel.SensorModelGSENSE2020, 2048, 2048, 6.5f, -40,
                                       new[] { 1.0f, 0.6f, 3.2f, 1.8f, 0.6f, 3.2f }) };
            tec = new DLTEC(this);
            fw = usb ? new DLFW() : null;
        }

        public void Initialize() { initialised = true; }

        public CameraInfo Info => info;

        public CameraStatus status
        {
            get
            {
                float temperature = tec.Temperature(out float power);
                return new CameraStatus
                {
                    mainSensorState = sensors[0].State,
                    extSensorState = sensors.Length > 1 ? sensors[1].State : SensorStatus.SensorStatusInvalid,
                    SensorTemperature = temperature,
                    CoolerPower = power,
                    HeatSinkTemperature = DLTEC.Ambient + power / 20f,
                    inputVoltage = 12.1f,
                    pulseGuideStatus = DateTime.UtcNow < pulseEnd ? 1U << (int)pulseDirection : 0U,
                    ShutterStatus = !shutter ? ShutterStatus.ShutterUninitialized
                        : sensors[0].ShutterOpen ? ShutterStatus.ShutterOpen : ShutterStatus.ShutterClosed
                };
            }
        }

        // Pulses the guide port for duration ms; abort = true ends the pulse under way.
        public void PulseGuide(PulseGuideDirection direction, uint duration, object abort = null)
        {
            Check();
            if (!hasGuidePort) throw new COMException("This camera has no guide port", E_FAIL);
            if (abort is bool stop && stop) { pulseEnd = DateTime.MinValue; return; }
            pulseDirection = direction;
            pulseEnd = DateTime.UtcNow.AddMilliseconds(duration);
        }

        public string GetSerial() => (info.Model == CameraModel.CameraModelAluma ? "AL" : "AC") + info.serialNumber.ToString("D5");

        public DLSensor GetSensor(uint index)
        {
            Check();
            if (index >= sensors.Length) throw new COMException("The camera has no sensor " + index, E_FAIL);
            return sensors[index];
        }

        public DLTEC TEC { get { Check(); return tec; } }

        public DLFW FW { get { Check(); return fw; } }

        public int CanPulseGuide => hasGuidePort ? 1 : 0;

        // Stops both sensors and closes the camera until the next Initialize.
        public void Reset()
        {
            foreach (var s in sensors) s.AbortExposure(true);
            pulseEnd = DateTime.MinValue;
            initialised = false;
        }

        public int hasShutter() => shutter ? 1 : 0;

        internal SensorInfo MainSensorInfo => sensors[0].Info;

        void Check()
        {
            if (!initialised) throw new COMException("The camera is not initialised", E_FAIL);
        }
    }

    public class DLSensor
    {
        readonly SensorInfo info;
        readonly float[] gains;   // e-/ADU of each readout mode
        readonly Dictionary<SensorSetting, int> settings = new Dictionary<SensorSetting, int>();
        Subframe subframe, exposed;
        ExposureOptions options;
        DateTime start, end;      // the exposure's start and (once known) its end
        bool active, waitingForTrigger;
        ushort[] pixels;

        internal DLSensor(uint id, SensorModel model, uint width, uint height, float pixelSize, int minSetpoint, float[] gains)
        {
            this.gains = gains;
            bool cmos = model == SensorModel.SensorModelGSENSE2020;
            info = new SensorInfo
            {
                Id = id, Model = model, pixelsX = width, pixelsY = height, numberOfChannelsAvailable = 1,
                FilterType = FilterType.FilterTypeMonochrome, FrameType = FrameType.FrameTypeProgressive,
                pixelSizeX = pixelSize, pixelSizeY = pixelSize, hasRbiPreflash = (short)(cmos ? 1 : 0),
                minCoolerSetpoint = minSetpoint, maxCoolerSetpoint = 25, maxBinX = 4, maxBinY = 4,
                minExposureDuration = cmos ? 0.0001f : 0.001f, exposurePrecision = cmos ? 0.0001f : 0.001f
            };
            subframe = new Subframe { width = (int)width, height = (int)height, binX = 1, binY = 1 };
            foreach (SensorSetting s in Enum.GetValues(typeof(SensorSetting)))
            {
                if (s >= SensorSetting.SensorSettingCount) continue;
                bool rbi = s == SensorSetting.SensorSettingRbiPreflashDuration || s == SensorSetting.SensorSettingRbiPreflashFlushCount;
                bool gain = s == SensorSetting.SensorSettingAnalogGain0 || s == SensorSetting.SensorSettingAnalogGain1;
                if ((rbi || gain) && !cmos || s == SensorSetting.SensorSettingUseOverscan && cmos) continue;
                settings[s] = s == SensorSetting.SensorSettingFanSpeed ? 255 : s == SensorSetting.SensorSettingUseOnChipBinning ? 1 : 0;
            }
        }

        public SensorInfo Info => info;

        public SensorCalibration Calibration => new SensorCalibration
        {
            substrateVoltage = 9, channelsInUse = 1, adcGains = new uint[4], adcOffsets = new int[4],
            eGain = gains[readoutMode < gains.Length ? readoutMode : 0]
        };

        public ushort readoutMode { get; set; }

        public object ReadoutModes
        {
            get
            {
                if (gains.Length == 1) return new[] { "Normal" };
                string[] names = { "Factory", "High gain", "Low gain", "High dynamic range", "High gain, partial exposures", "Low gain, partial exposures" };
                return names.Select((n, i) => n + " (" + gains[i] + " e-/ADU)").ToArray();
            }
        }

        // In binned pixels: the region must lie on the sensor at its binning.
        public Subframe Subframe
        {
            get { return subframe; }
            set
            {
                if (value.binX < 1 || value.binY < 1 || value.binX > info.maxBinX || value.binY > info.maxBinY || value.width < 1 || value.height < 1
                    || value.left < 0 || value.top < 0 || (value.left + value.width) * value.binX > info.pixelsX || (value.top + value.height) * value.binY > info.pixelsY)
                    throw new COMException("Invalid subframe", DLCam.E_FAIL);
                subframe = value;
            }
        }

        public void SetSetting(SensorSetting key, int value)
        {
            if (!settings.ContainsKey(key)) throw new COMException(key + " is not supported by this sensor", DLCam.E_FAIL);
            if (value < 0 || value > (key == SensorSetting.SensorSettingFanSpeed ? 255 : key == SensorSetting.SensorSettingRbiPreflashDuration ? 60000 : key == SensorSetting.SensorSettingRbiPreflashFlushCount || key == SensorSetting.SensorSettingPartialExposureLength ? 100 : key >= SensorSetting.SensorSettingAnalogGain0 ? 31 : 1))
                throw new COMException(value + " is out of range for " + key, DLCam.E_FAIL);
            settings[key] = value;
        }

        public void GetSetting(SensorSetting key, out int value)
        {
            if (!settings.TryGetValue(key, out value)) throw new COMException(key + " is not supported by this sensor", DLCam.E_FAIL);
        }

        public void StartExposure(ExposureOptions opts)
        {
            if (active) throw new COMException("The sensor is busy", DLCam.E_FAIL);
            if (opts.binX != subframe.binX || opts.binY != subframe.binY) throw new COMException("Binning differs from the subframe's", DLCam.E_FAIL);
            if (opts.readoutMode >= gains.Length) throw new COMException("No readout mode " + opts.readoutMode, DLCam.E_FAIL);
            if (opts.useRbiPreflash != 0 && info.hasRbiPreflash == 0) throw new COMException("This sensor has no RBI preflash", DLCam.E_FAIL);
            options = opts;
            exposed = subframe;
            readoutMode = opts.readoutMode;
            pixels = null;
            active = true;
            waitingForTrigger = opts.useExtTrigger != 0;   // no trigger input is wired here
            start = DateTime.UtcNow.AddSeconds(0.05);
            end = start.AddSeconds(opts.duration);
        }

        // discard: drop the exposure; else end it now and read out what was gathered.
        public void AbortExposure(bool discard)
        {
            if (!active) return;
            if (discard || waitingForTrigger) { active = false; return; }
            DateTime now = DateTime.UtcNow;
            if (now < end) end = now < start ? start : now;
        }

        public void StartDownload()
        {
            if (State != SensorStatus.SensorStatusReadyToDownload) throw new COMException("No image waiting", DLCam.E_FAIL);
            active = false;
            pixels = MakeImage((end - start).TotalSeconds);
        }

        public bool ImageReady => pixels != null;

        public DLImage Image
        {
            get
            {
                if (pixels == null) throw new COMException("No image has been downloaded", DLCam.E_FAIL);
                return new DLImage(exposed, pixels);
            }
        }

        internal bool ShutterOpen => State == SensorStatus.SensorStatusExposing && options.isLightFrame != 0;

        internal SensorStatus State
        {
            get
            {
                if (!active) return SensorStatus.SensorStatusIdle;
                if (waitingForTrigger) return SensorStatus.SensorStatusTrigger;
                DateTime now = DateTime.UtcNow;
                double readout = 0.05 + exposed.width * exposed.height * 2e-8;
                if (now < start) return SensorStatus.SensorStatusStarting;
                if (now < end) return SensorStatus.SensorStatusExposing;
                if (now < end.AddSeconds(readout)) return SensorStatus.SensorStatusReading;
                return SensorStatus.SensorStatusReadyToDownload;
            }
        }

        // Row-major, one ushort a binned pixel: a bias, and per sensor pixel the sky's gradient (light frames) plus
        // dark current, in electrons over the exposure, turned into counts by the readout mode's gain.
        ushort[] MakeImage(double seconds)
        {
            var f = exposed;
            float gain = gains[options.readoutMode];
            bool sum = settings[SensorSetting.SensorSettingUseOnChipBinning] != 0;
            var image = new ushort[f.width * f.height];
            for (int j = 0; j < f.height; j++)
                for (int i = 0; i < f.width; i++)
                {
                    double electrons = 0;
                    for (int by = 0; by < f.binY; by++)
                        for (int bx = 0; bx < f.binX; bx++)
                        {
                            double x = (f.left + i) * f.binX + bx, y = (f.top + j) * f.binY + by;
                            double rate = 2 + (options.isLightFrame != 0 ? 400 + 1600 * x / info.pixelsX + 800 * y / info.pixelsY : 0);
                            electrons += rate * seconds;
                        }
                    if (!sum) electrons /= f.binX * f.binY;
                    image[i + f.width * j] = (ushort)Math.Min(65535, 100 + electrons / gain);
                }
            return image;
        }
    }

    public class DLImage
    {
        internal DLImage(Subframe subframe, ushort[] pixels)
        {
            Subframe = subframe;
            buffer = pixels;
        }

        public Subframe Subframe { get; }

        /// <summary>The pixels, row-major, as ushort.</summary>
        public Array buffer { get; }
    }

    public class DLTEC
    {
        internal const float Ambient = 20f;
        readonly DLCam camera;
        float temperature = Ambient;
        DateTime last = DateTime.UtcNow;

        internal DLTEC(DLCam camera) { this.camera = camera; }

        public bool Enabled { get; private set; }

        public float Setpoint { get; private set; } = 0f;

        // Switches the cooler and sets its target, within the sensor's setpoint limits.
        public void SetState(bool enabled, float setpoint)
        {
            var info = camera.MainSensorInfo;
            if (setpoint < info.minCoolerSetpoint || setpoint > info.maxCoolerSetpoint)
                throw new COMException("Setpoint " + setpoint + " is outside " + info.minCoolerSetpoint + " to " + info.maxCoolerSetpoint, DLCam.E_FAIL);
            Temperature(out _);
            Enabled = enabled;
            Setpoint = setpoint;
        }

        // The sensor temperature now, and the cooler's power in percent.
        internal float Temperature(out float power)
        {
            DateTime now = DateTime.UtcNow;
            float target = Enabled ? Math.Max(Setpoint, Ambient - 45) : Ambient;
            float step = (float)(now - last).TotalSeconds * 2f;
            last = now;
            temperature = Math.Abs(target - temperature) <= step ? target : temperature + Math.Sign(target - temperature) * step;
            power = Enabled ? Math.Min(100f, (Ambient - temperature) / 45f * 100f + (temperature > target ? 20f : 0f)) : 0f;
            if (power < 0) power = 0;
            return temperature;
        }
    }

    /// <summary>The camera's filter wheel: 015 fetches it and drives none of its members.</summary>
    public class DLFW
    {
    }
}
