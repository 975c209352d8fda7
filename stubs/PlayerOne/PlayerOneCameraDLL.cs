// Stand-in for the camera maker's managed SDK wrapper, the static class that 072's driver and setup dialog call
// (no registry serves it): only the members that they call. Instead of handing each call to the vendor's
// camera library it keeps two USB cameras in this process:
//   index 0: STAR-C1304, colour (GRBG), cooled, ST4 port, USB3, 1304 x 976, bins 1/2/4, two sensor modes, trigger;
//   index 1: STAR-M640, monochrome, uncooled, no ST4 port, USB2, 640 x 480, bins 1/2.
// An exposure ends after the exposure time and makes its frame from the region, binning, pixel-bin sum, gain,
// offset and time: each sensor pixel collects 1000 + 10x + 5y electrons a second, the gain sets the electrons per
// ADU (halving them every 60 gain units: e/ADU = e0 x 10^(-gain/200)), and the offset adds to every pixel; RAW16
// is little-endian, RAW8 its high byte. The cooler pulls the sensor towards the target temperature at 2 C a second.
// Environment: POA_CAMERA_COUNT (0..2, default 2) cameras plugged in; POA_DROP_FRAMES=n: the first n exposures
// after each open end with no frame (a lost USB frame), the camera back in the opened state.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;

namespace POA.PlayerOneSDK
{
    public static class PlayerOneCameraDLL
    {
        public enum POABool { POA_FALSE, POA_TRUE }

        public enum POAErrors
        {
            POA_OK, POA_ERROR_INVALID_INDEX, POA_ERROR_INVALID_ID, POA_ERROR_INVALID_CONFIG, POA_ERROR_INVALID_ARGU,
            POA_ERROR_NOT_OPENED, POA_ERROR_NOT_INITIALIZED, POA_ERROR_OUT_OF_LIMIT, POA_ERROR_EXPOSING,
            POA_ERROR_POINTER, POA_ERROR_TIMEOUT
        }

        public enum POACameraState { STATE_CLOSED, STATE_OPENED, STATE_EXPOSING }

        public enum POAImgFormat { POA_END = -1, POA_RAW8, POA_RAW16 }

        public enum POABayerPattern { POA_BAYER_MONO = -1, POA_BAYER_RG, POA_BAYER_BG, POA_BAYER_GR, POA_BAYER_GB }

        public enum POAValueType { VAL_INT, VAL_FLOAT, VAL_BOOL }

        public enum POAConfig
        {
            POA_EXP, POA_GAIN, POA_OFFSET, POA_EGAIN, POA_TEMPERATURE, POA_TARGET_TEMP, POA_COOLER, POA_COOLER_POWER,
            POA_FAN_POWER, POA_HEATER_POWER, POA_USB_BANDWIDTH_LIMIT, POA_PIXEL_BIN_SUM, POA_HARDWARE_BIN,
            POA_FLIP_NONE, POA_WB_R, POA_WB_B, POA_GUIDE_NORTH, POA_GUIDE_SOUTH, POA_GUIDE_EAST, POA_GUIDE_WEST
        }

        public struct POACameraProperties
        {
            public string cameraModelName;
            public string sensorModelName;
            public string SN;
            public int cameraID;
            public int maxWidth;
            public int maxHeight;
            public double pixelSize;
            public POABool isColorCamera;
            public POABool isHasST4Port;
            public POABool isHasCooler;
            public POABool isUSB3Speed;
            public POABayerPattern bayerPattern;
            public int[] bins;                  // ends at 0
            public POAImgFormat[] imgFormats;   // ends at POA_END
        }

        public struct POAConfigValue
        {
            public int intValue;
            public double floatValue;
        }

        public struct POAConfigAttributes
        {
            public POAConfigValue maxValue;
            public POAConfigValue minValue;
            public POAConfigValue defaultValue;
        }

        public struct POASensorModeInfo
        {
            public string name;
        }

        class Attr
        {
            public POAValueType type;
            public double min, max, def;
            public bool writable = true;
        }

        class Cam
        {
            public POACameraProperties props;
            public string model;
            public double ambient, egain0;
            public int gainMax, offsetMax, gainCap;                                  // highest analog gain, -1 when none
            public int[] presets;                                // gains: zero, HCG, unity, highest analog; then their offsets
            public string[] sensorModes;
            public bool trigger, trgMode, inited, ready;
            public POACameraState state = POACameraState.STATE_CLOSED;
            public Dictionary<POAConfig, double> values = new Dictionary<POAConfig, double>();
            public Dictionary<POAConfig, bool> auto = new Dictionary<POAConfig, bool>();
            public int bin = 1, width, height, startX, startY, sensorMode, dropFrames;
            public POAImgFormat format = POAImgFormat.POA_RAW8;
            public DateTime expEnd, tempTime = DateTime.UtcNow;
            public double temp;
            public byte[] frame;
            public Action build;                                 // makes the frame of the running exposure
        }

        static readonly Cam[] cams = { Make(1, "STAR-C1304", "SENS-1304", "C1304000417", 1304, 976, 3.76, true, true, true, true,
                                            POABayerPattern.POA_BAYER_GR, new[] { 1, 2, 4, 0 }, 20.0, 4.0, 600, 450, 250,
                                            new[] { 0, 60, 120, 450, 10, 20, 15, 40 }, new[] { "Normal", "LowNoise" }, true),
                                       Make(2, "STAR-M640", "SENS-640", "M640000022", 640, 480, 2.9, false, false, false, false,
                                            POABayerPattern.POA_BAYER_MONO, new[] { 1, 2, 0 }, 24.5, 2.0, 300, -1, 100,
                                            new[] { 0, 0, 60, -1, 5, 5, 8, -1 }, new string[0], false) };

        static Cam Make(int id, string model, string sensor, string sn, int w, int h, double pixel, bool color, bool cooler,
                        bool st4, bool usb3, POABayerPattern bayer, int[] bins, double ambient, double egain0, int gainMax,
                        int gainCap, int offsetMax, int[] presets, string[] modes, bool trigger)
        {
            var c = new Cam
            {
                model = model, ambient = ambient, temp = ambient, egain0 = egain0, gainMax = gainMax, offsetMax = offsetMax, gainCap = gainCap, presets = presets,
                sensorModes = modes, trigger = trigger, width = w, height = h,
                props = new POACameraProperties
                {
                    cameraID = id, cameraModelName = model, sensorModelName = sensor, SN = sn, maxWidth = w, maxHeight = h,
                    pixelSize = pixel, bayerPattern = bayer, bins = bins,
                    imgFormats = new[] { POAImgFormat.POA_RAW8, POAImgFormat.POA_RAW16, POAImgFormat.POA_END },
                    isColorCamera = B(color), isHasCooler = B(cooler), isHasST4Port = B(st4), isUSB3Speed = B(usb3)
                }
            };
            c.values[POAConfig.POA_GAIN] = 0;
            c.values[POAConfig.POA_OFFSET] = presets[4];
            c.values[POAConfig.POA_EXP] = 0.01;
            c.values[POAConfig.POA_USB_BANDWIDTH_LIMIT] = 90;
            c.values[POAConfig.POA_FAN_POWER] = 70;
            c.values[POAConfig.POA_HEATER_POWER] = 10;
            return c;
        }

        static POABool B(bool b) => b ? POABool.POA_TRUE : POABool.POA_FALSE;

        // The configs a camera has, with their type and range; null where it has none.
        static Attr AttrOf(Cam c, POAConfig cfg)
        {
            bool cooled = c.props.isHasCooler == POABool.POA_TRUE;
            switch (cfg)
            {
                case POAConfig.POA_EXP: return new Attr { type = POAValueType.VAL_FLOAT, min = 0.000032, max = 2000, def = 0.01 };
                case POAConfig.POA_GAIN: return new Attr { type = POAValueType.VAL_INT, max = c.gainMax };
                case POAConfig.POA_OFFSET: return new Attr { type = POAValueType.VAL_INT, max = c.offsetMax, def = c.presets[4] };
                case POAConfig.POA_EGAIN: return new Attr { type = POAValueType.VAL_FLOAT, max = c.egain0, writable = false };
                case POAConfig.POA_TEMPERATURE: return new Attr { type = POAValueType.VAL_FLOAT, min = -50, max = 80, writable = false };
                case POAConfig.POA_USB_BANDWIDTH_LIMIT: return new Attr { type = POAValueType.VAL_INT, min = 35, max = 100, def = 90 };
                case POAConfig.POA_PIXEL_BIN_SUM:
                case POAConfig.POA_HARDWARE_BIN:
                case POAConfig.POA_FLIP_NONE: return new Attr { type = POAValueType.VAL_BOOL, max = 1 };
                case POAConfig.POA_TARGET_TEMP: return cooled ? new Attr { type = POAValueType.VAL_INT, min = -50, max = 30 } : null;
                case POAConfig.POA_COOLER: return cooled ? new Attr { type = POAValueType.VAL_BOOL, max = 1 } : null;
                case POAConfig.POA_COOLER_POWER: return cooled ? new Attr { type = POAValueType.VAL_INT, max = 100, writable = false } : null;
                case POAConfig.POA_FAN_POWER: return cooled ? new Attr { type = POAValueType.VAL_INT, max = 100, def = 70 } : null;
                case POAConfig.POA_HEATER_POWER: return cooled ? new Attr { type = POAValueType.VAL_INT, max = 100, def = 10 } : null;
                case POAConfig.POA_WB_R:
                case POAConfig.POA_WB_B: return c.props.isColorCamera == POABool.POA_TRUE ? new Attr { type = POAValueType.VAL_INT, min = -1200, max = 1200 } : null;
                default: return c.props.isHasST4Port == POABool.POA_TRUE ? new Attr { type = POAValueType.VAL_BOOL, max = 1 } : null;   // the guide lines
            }
        }

        static int Count()
        {
            int n;
            return int.TryParse(Environment.GetEnvironmentVariable("POA_CAMERA_COUNT"), out n) ? Math.Max(0, Math.Min(n, cams.Length)) : cams.Length;
        }

        // The camera of an id while it is plugged in, else null.
        static Cam ById(int id)
        {
            for (int i = 0; i < Count(); i++)
                if (cams[i].props.cameraID == id) return cams[i];
            return null;
        }

        static POAErrors Opened(int id, out Cam c)
        {
            c = ById(id);
            if (c == null) return POAErrors.POA_ERROR_INVALID_ID;
            if (c.state == POACameraState.STATE_CLOSED) return POAErrors.POA_ERROR_NOT_OPENED;
            Update(c);
            return POAErrors.POA_OK;
        }

        // Ends an exposure whose time is up, and moves the sensor temperature on.
        static void Update(Cam c)
        {
            DateTime now = DateTime.UtcNow;
            if (c.state == POACameraState.STATE_EXPOSING && now >= c.expEnd)
            {
                c.state = POACameraState.STATE_OPENED;
                if (c.dropFrames > 0) c.dropFrames--;
                else { c.build(); c.ready = true; }
            }
            double goal = Value(c, POAConfig.POA_COOLER) != 0 ? Math.Min(c.ambient, Math.Max(Value(c, POAConfig.POA_TARGET_TEMP), c.ambient - 35)) : c.ambient;
            double step = 2.0 * (now - c.tempTime).TotalSeconds;
            c.temp = c.temp < goal ? Math.Min(goal, c.temp + step) : Math.Max(goal, c.temp - step);
            c.tempTime = now;
        }

        static double Value(Cam c, POAConfig cfg)
        {
            switch (cfg)
            {
                case POAConfig.POA_EGAIN: return c.egain0 * Math.Pow(10, -Value(c, POAConfig.POA_GAIN) / 200.0);
                case POAConfig.POA_TEMPERATURE: return Math.Round(c.temp, 1);
                case POAConfig.POA_COOLER_POWER:
                    if (Value(c, POAConfig.POA_COOLER) == 0) return 0;
                    return Math.Min(100, Math.Round((c.ambient - c.temp) * 100 / 35) + (c.temp > Value(c, POAConfig.POA_TARGET_TEMP) + 0.5 ? 20 : 0));
            }
            double v;
            return c.values.TryGetValue(cfg, out v) ? v : 0;
        }

        static POAErrors Get(int id, POAConfig cfg, out double value, out bool isAuto)
        {
            value = 0;
            isAuto = false;
            Cam c;
            POAErrors err = Opened(id, out c);
            if (err != POAErrors.POA_OK) return err;
            if (AttrOf(c, cfg) == null) return POAErrors.POA_ERROR_INVALID_CONFIG;
            value = Value(c, cfg);
            c.auto.TryGetValue(cfg, out isAuto);
            return POAErrors.POA_OK;
        }

        static POAErrors Set(int id, POAConfig cfg, double value, bool isAuto)
        {
            Cam c;
            POAErrors err = Opened(id, out c);
            if (err != POAErrors.POA_OK) return err;
            Attr a = AttrOf(c, cfg);
            if (a == null || !a.writable) return POAErrors.POA_ERROR_INVALID_CONFIG;
            if (value < a.min || value > a.max) return POAErrors.POA_ERROR_OUT_OF_LIMIT;
            Update(c);
            c.values[cfg] = value;
            c.auto[cfg] = isAuto;
            return POAErrors.POA_OK;
        }

        public static int POAGetCameraCount() => Count();

        public static POAErrors POAGetCameraProperties(int nIndex, out POACameraProperties pProp)
        {
            pProp = new POACameraProperties();
            if (nIndex < 0 || nIndex >= Count()) return POAErrors.POA_ERROR_INVALID_INDEX;
            pProp = cams[nIndex].props;
            return POAErrors.POA_OK;
        }

        public static POAErrors POAGetCameraPropertiesByID(int nCameraID, out POACameraProperties pProp)
        {
            pProp = new POACameraProperties();
            Cam c = ById(nCameraID);
            if (c == null) return POAErrors.POA_ERROR_INVALID_ID;
            pProp = c.props;
            return POAErrors.POA_OK;
        }

        public static POAErrors POAOpenCamera(int nCameraID)
        {
            Cam c = ById(nCameraID);
            if (c == null) return POAErrors.POA_ERROR_INVALID_ID;
            if (c.state != POACameraState.STATE_CLOSED) return POAErrors.POA_OK;
            int drop;
            c.dropFrames = int.TryParse(Environment.GetEnvironmentVariable("POA_DROP_FRAMES"), out drop) ? drop : 0;
            c.state = POACameraState.STATE_OPENED;
            return POAErrors.POA_OK;
        }

        public static POAErrors POAInitCamera(int nCameraID)
        {
            Cam c;
            POAErrors err = Opened(nCameraID, out c);
            if (err == POAErrors.POA_OK) c.inited = true;
            return err;
        }

        // Closing stops an exposure and switches the cooler off.
        public static POAErrors POACloseCamera(int nCameraID)
        {
            Cam c;
            POAErrors err = Opened(nCameraID, out c);
            if (err != POAErrors.POA_OK) return err;
            c.state = POACameraState.STATE_CLOSED;
            c.inited = c.ready = false;
            c.values[POAConfig.POA_COOLER] = 0;
            return POAErrors.POA_OK;
        }

        public static POAErrors POAGetCameraState(int nCameraID, out POACameraState pCameraState)
        {
            pCameraState = POACameraState.STATE_CLOSED;
            Cam c = ById(nCameraID);
            if (c == null) return POAErrors.POA_ERROR_INVALID_ID;
            Update(c);
            pCameraState = c.state;
            return POAErrors.POA_OK;
        }

        public static POAErrors POAGetConfigsCount(int nCameraID, out int pConfCount)
        {
            pConfCount = 0;
            Cam c;
            POAErrors err = Opened(nCameraID, out c);
            if (err != POAErrors.POA_OK) return err;
            foreach (POAConfig cfg in Enum.GetValues(typeof(POAConfig)))
                if (AttrOf(c, cfg) != null) pConfCount++;
            return POAErrors.POA_OK;
        }

        public static POAErrors POAGetConfigAttributesByConfigID(int nCameraID, POAConfig confID, out POAConfigAttributes pConfAttr)
        {
            pConfAttr = new POAConfigAttributes();
            Cam c = ById(nCameraID);
            if (c == null) return POAErrors.POA_ERROR_INVALID_ID;
            Attr a = AttrOf(c, confID);
            if (a == null) return POAErrors.POA_ERROR_INVALID_CONFIG;
            pConfAttr.minValue = ValueOf(a.type, a.min);
            pConfAttr.maxValue = ValueOf(a.type, a.max);
            pConfAttr.defaultValue = ValueOf(a.type, a.def);
            return POAErrors.POA_OK;
        }

        static POAConfigValue ValueOf(POAValueType type, double v) =>
            type == POAValueType.VAL_FLOAT ? new POAConfigValue { floatValue = v } : new POAConfigValue { intValue = (int)v };

        // The first camera has every config.
        public static POAErrors POAGetConfigValueType(POAConfig confID, out POAValueType pConfValueType)
        {
            pConfValueType = AttrOf(cams[0], confID).type;
            return POAErrors.POA_OK;
        }

        public static POAErrors POAGetConfig(int nCameraID, POAConfig confID, out POAConfigValue confValue, out bool isAuto)
        {
            double v;
            POAErrors err = Get(nCameraID, confID, out v, out isAuto);
            confValue = err == POAErrors.POA_OK ? ValueOf(AttrOf(ById(nCameraID), confID).type, v) : new POAConfigValue();
            return err;
        }

        public static POAErrors POAGetConfig(int nCameraID, POAConfig confID, out int nValue, out bool isAuto)
        {
            double v;
            POAErrors err = Get(nCameraID, confID, out v, out isAuto);
            nValue = (int)v;
            return err;
        }

        public static POAErrors POAGetConfig(int nCameraID, POAConfig confID, out double fValue, out bool isAuto) =>
            Get(nCameraID, confID, out fValue, out isAuto);

        public static POAErrors POAGetConfig(int nCameraID, POAConfig confID, out bool isEnable)
        {
            double v;
            bool isAuto;
            POAErrors err = Get(nCameraID, confID, out v, out isAuto);
            isEnable = v != 0;
            return err;
        }

        public static POAErrors POASetConfig(int nCameraID, POAConfig confID, int nValue, bool isAuto) => Set(nCameraID, confID, nValue, isAuto);

        public static POAErrors POASetConfig(int nCameraID, POAConfig confID, double fValue, bool isAuto) => Set(nCameraID, confID, fValue, isAuto);

        public static POAErrors POASetConfig(int nCameraID, POAConfig confID, bool isEnable) => Set(nCameraID, confID, isEnable ? 1 : 0, false);

        // The region, its binning and the format change only while no exposure runs.
        static POAErrors Idle(int id, out Cam c)
        {
            POAErrors err = Opened(id, out c);
            if (err == POAErrors.POA_OK && c.state == POACameraState.STATE_EXPOSING) return POAErrors.POA_ERROR_EXPOSING;
            return err;
        }

        public static POAErrors POAGetImageBin(int nCameraID, out int pBin)
        {
            Cam c;
            POAErrors err = Opened(nCameraID, out c);
            pBin = err == POAErrors.POA_OK ? c.bin : 1;
            return err;
        }

        // A new binning takes the whole binned sensor as the region.
        public static POAErrors POASetImageBin(int nCameraID, int bin)
        {
            Cam c;
            POAErrors err = Idle(nCameraID, out c);
            if (err != POAErrors.POA_OK) return err;
            if (bin < 1 || Array.IndexOf(c.props.bins, bin) < 0) return POAErrors.POA_ERROR_INVALID_ARGU;
            if (bin != c.bin)
            {
                c.bin = bin;
                c.width = c.props.maxWidth / bin / 4 * 4;
                c.height = c.props.maxHeight / bin / 2 * 2;
                c.startX = c.startY = 0;
            }
            return POAErrors.POA_OK;
        }

        public static POAErrors POAGetImageSize(int nCameraID, out int pWidth, out int pHeight)
        {
            Cam c;
            POAErrors err = Opened(nCameraID, out c);
            pWidth = err == POAErrors.POA_OK ? c.width : 0;
            pHeight = err == POAErrors.POA_OK ? c.height : 0;
            return err;
        }

        // The width is a multiple of 4 and the height of 2, within the binned sensor; the start moves back as far as
        // the new size needs.
        public static POAErrors POASetImageSize(int nCameraID, int width, int height)
        {
            Cam c;
            POAErrors err = Idle(nCameraID, out c);
            if (err != POAErrors.POA_OK) return err;
            int maxW = c.props.maxWidth / c.bin, maxH = c.props.maxHeight / c.bin;
            if (width <= 0 || height <= 0 || width % 4 != 0 || height % 2 != 0 || width > maxW || height > maxH)
                return POAErrors.POA_ERROR_INVALID_ARGU;
            c.width = width;
            c.height = height;
            c.startX = Math.Min(c.startX, maxW - width);
            c.startY = Math.Min(c.startY, maxH - height);
            return POAErrors.POA_OK;
        }

        public static POAErrors POAGetImageStartPos(int nCameraID, out int pStartX, out int pStartY)
        {
            Cam c;
            POAErrors err = Opened(nCameraID, out c);
            pStartX = err == POAErrors.POA_OK ? c.startX : 0;
            pStartY = err == POAErrors.POA_OK ? c.startY : 0;
            return err;
        }

        // In binned pixels; the region must stay on the binned sensor.
        public static POAErrors POASetImageStartPos(int nCameraID, int startX, int startY)
        {
            Cam c;
            POAErrors err = Opened(nCameraID, out c);
            if (err != POAErrors.POA_OK) return err;
            if (startX < 0 || startY < 0 || startX + c.width > c.props.maxWidth / c.bin || startY + c.height > c.props.maxHeight / c.bin)
                return POAErrors.POA_ERROR_INVALID_ARGU;
            c.startX = startX;
            c.startY = startY;
            return POAErrors.POA_OK;
        }

        public static POAErrors POAGetImageFormat(int nCameraID, out POAImgFormat pImgFormat)
        {
            Cam c;
            POAErrors err = Opened(nCameraID, out c);
            pImgFormat = err == POAErrors.POA_OK ? c.format : POAImgFormat.POA_END;
            return err;
        }

        public static POAErrors POASetImageFormat(int nCameraID, POAImgFormat imgFormat)
        {
            Cam c;
            POAErrors err = Idle(nCameraID, out c);
            if (err != POAErrors.POA_OK) return err;
            if (imgFormat == POAImgFormat.POA_END || Array.IndexOf(c.props.imgFormats, imgFormat) < 0) return POAErrors.POA_ERROR_INVALID_ARGU;
            c.format = imgFormat;
            return POAErrors.POA_OK;
        }

        // One frame at the settings of this moment (the only mode that the driver asks for).
        public static POAErrors POAStartExposure(int nCameraID, POABool bSingleFrame)
        {
            Cam c;
            POAErrors err = Idle(nCameraID, out c);
            if (err != POAErrors.POA_OK) return err;
            if (!c.inited) return POAErrors.POA_ERROR_NOT_INITIALIZED;
            int bin = c.bin, w = c.width, h = c.height, x0 = c.startX * bin, y0 = c.startY * bin;
            bool raw16 = c.format == POAImgFormat.POA_RAW16, sum = Value(c, POAConfig.POA_PIXEL_BIN_SUM) != 0;
            double t = Value(c, POAConfig.POA_EXP), offset = Value(c, POAConfig.POA_OFFSET), egain = Value(c, POAConfig.POA_EGAIN);
            c.build = () =>
            {
                var f = new byte[w * h * (raw16 ? 2 : 1)];
                for (int y = 0; y < h; y++)
                    for (int x = 0; x < w; x++)
                    {
                        double e = 0;
                        for (int j = 0; j < bin; j++)
                            for (int i = 0; i < bin; i++)
                                e += (1000 + 10 * (x0 + x * bin + i) + 5 * (y0 + y * bin + j)) * t;
                        int adu = (int)Math.Min(65535, offset + (sum ? e : e / (bin * bin)) / egain);
                        int k = y * w + x;
                        if (raw16) { f[2 * k] = (byte)adu; f[2 * k + 1] = (byte)(adu >> 8); }
                        else f[k] = (byte)(adu >> 8);
                    }
                c.frame = f;
            };
            c.ready = false;
            c.expEnd = DateTime.UtcNow.AddSeconds(t);
            c.state = POACameraState.STATE_EXPOSING;
            return POAErrors.POA_OK;
        }

        public static POAErrors POAStopExposure(int nCameraID)
        {
            Cam c;
            POAErrors err = Opened(nCameraID, out c);
            if (err != POAErrors.POA_OK) return err;
            if (c.state == POACameraState.STATE_EXPOSING) c.state = POACameraState.STATE_OPENED;
            c.ready = false;
            return POAErrors.POA_OK;
        }

        public static POAErrors POAImageReady(int nCameraID, out POABool pIsReady)
        {
            Cam c;
            POAErrors err = Opened(nCameraID, out c);
            pIsReady = B(err == POAErrors.POA_OK && c.ready);
            return err;
        }

        // Waits up to nTimeoutms (-1: without end) for the frame, then hands it over once.
        public static POAErrors POAGetImageData(int nCameraID, IntPtr pBuf, int nBufSize, int nTimeoutms)
        {
            Cam c;
            POAErrors err = Opened(nCameraID, out c);
            if (err != POAErrors.POA_OK) return err;
            if (pBuf == IntPtr.Zero) return POAErrors.POA_ERROR_POINTER;
            DateTime until = DateTime.UtcNow.AddMilliseconds(nTimeoutms);
            while (!c.ready && c.state == POACameraState.STATE_EXPOSING && (nTimeoutms < 0 || DateTime.UtcNow < until))
            {
                Thread.Sleep(1);
                Update(c);
            }
            if (!c.ready) return POAErrors.POA_ERROR_TIMEOUT;
            if (nBufSize < c.frame.Length) return POAErrors.POA_ERROR_INVALID_ARGU;
            Marshal.Copy(c.frame, 0, pBuf, c.frame.Length);
            c.ready = false;
            return POAErrors.POA_OK;
        }

        public static POAErrors POAGetSensorModeCount(int nCameraID, out int pModeCount)
        {
            Cam c = ById(nCameraID);
            pModeCount = c == null ? 0 : c.sensorModes.Length;
            return c == null ? POAErrors.POA_ERROR_INVALID_ID : POAErrors.POA_OK;
        }

        public static POAErrors POAGetSensorModeInfo(int nCameraID, int modeIndex, out POASensorModeInfo pSenModeInfo)
        {
            pSenModeInfo = new POASensorModeInfo();
            Cam c = ById(nCameraID);
            if (c == null) return POAErrors.POA_ERROR_INVALID_ID;
            if (modeIndex < 0 || modeIndex >= c.sensorModes.Length) return POAErrors.POA_ERROR_INVALID_ARGU;
            pSenModeInfo.name = c.sensorModes[modeIndex];
            return POAErrors.POA_OK;
        }

        public static POAErrors POAGetSensorMode(int nCameraID, out int pModeIndex)
        {
            Cam c;
            POAErrors err = Opened(nCameraID, out c);
            pModeIndex = err == POAErrors.POA_OK ? c.sensorMode : -1;
            return err;
        }

        public static POAErrors POASetSensorMode(int nCameraID, int modeIndex)
        {
            Cam c;
            POAErrors err = Idle(nCameraID, out c);
            if (err != POAErrors.POA_OK) return err;
            if (modeIndex < 0 || modeIndex >= c.sensorModes.Length) return POAErrors.POA_ERROR_INVALID_ARGU;
            c.sensorMode = modeIndex;
            return POAErrors.POA_OK;
        }

        // The third value is the highest analog gain, -1 where the camera has none.
        public static POAErrors POAGetGainOffset(int nCameraID, out int pOffsetHighestDR, out int pOffsetUnityGain, out int pGainLowestRN,
                                                 out int pOffsetLowestRN, out int pHCGain)
        {
            Cam c = ById(nCameraID);
            int[] p = c == null ? new[] { 0, 0, 0, -1, 0, 0, 0, -1 } : c.presets;
            pOffsetHighestDR = p[4];
            pOffsetUnityGain = p[6];
            pGainLowestRN = c == null ? -1 : c.gainCap;
            pOffsetLowestRN = p[7];
            pHCGain = p[1];
            return c == null ? POAErrors.POA_ERROR_INVALID_ID : POAErrors.POA_OK;
        }

        public static POAErrors POAGetGainsAndOffsets(int nCameraID, out int pGainHighestDR, out int pHCGain, out int pUnityGain,
                                                      out int pGainLowestRN, out int pOffsetHighestDR, out int pOffsetHCGain,
                                                      out int pOffsetUnityGain, out int pOffsetLowestRN)
        {
            Cam c = ById(nCameraID);
            int[] p = c == null ? new[] { 0, 0, 0, -1, 0, 0, 0, -1 } : c.presets;
            pGainHighestDR = p[0];
            pHCGain = p[1];
            pUnityGain = p[2];
            pGainLowestRN = p[3];
            pOffsetHighestDR = p[4];
            pOffsetHCGain = p[5];
            pOffsetUnityGain = p[6];
            pOffsetLowestRN = p[7];
            return c == null ? POAErrors.POA_ERROR_INVALID_ID : POAErrors.POA_OK;
        }

        // The sensor temperature, readable while the camera is open.
        public static POAErrors POAGetSenTEMP(int nCameraID, out float pSenTemp)
        {
            double v;
            bool isAuto;
            POAErrors err = Get(nCameraID, POAConfig.POA_TEMPERATURE, out v, out isAuto);
            pSenTemp = (float)v;
            return err;
        }

        public static POAErrors POAGetIsSupportTrigger(int nCameraID, out bool pIsSupportTrigger)
        {
            Cam c = ById(nCameraID);
            pIsSupportTrigger = c != null && c.trigger;
            return c == null ? POAErrors.POA_ERROR_INVALID_ID : POAErrors.POA_OK;
        }

        // Trigger mode: exposures also start on the trigger input; POAStartExposure still starts one.
        public static POAErrors POASetTrgModeEnable(int nCameraID, bool isEnable)
        {
            Cam c;
            POAErrors err = Idle(nCameraID, out c);
            if (err != POAErrors.POA_OK) return err;
            if (!c.trigger) return POAErrors.POA_ERROR_INVALID_CONFIG;
            c.trgMode = isEnable;
            return POAErrors.POA_OK;
        }

        // Up to 16 characters, kept in the camera and shown in its model name; setting it stops an exposure.
        public static POAErrors POASetUserCustomID(int nCameraID, string pCustomID)
        {
            Cam c;
            POAErrors err = Opened(nCameraID, out c);
            if (err != POAErrors.POA_OK) return err;
            if (pCustomID == null || pCustomID.Length > 16) return POAErrors.POA_ERROR_INVALID_ARGU;
            POAStopExposure(nCameraID);
            c.props.cameraModelName = pCustomID.Length > 0 ? c.model + "(" + pCustomID + ")" : c.model;
            return POAErrors.POA_OK;
        }

        public static string POAGetErrorString(POAErrors err)
        {
            switch (err)
            {
                case POAErrors.POA_OK: return "No error";
                case POAErrors.POA_ERROR_INVALID_INDEX: return "Invalid camera index";
                case POAErrors.POA_ERROR_INVALID_ID: return "Invalid camera ID (no such camera plugged in)";
                case POAErrors.POA_ERROR_INVALID_CONFIG: return "Invalid config for this camera";
                case POAErrors.POA_ERROR_INVALID_ARGU: return "Invalid argument";
                case POAErrors.POA_ERROR_NOT_OPENED: return "Camera not opened";
                case POAErrors.POA_ERROR_NOT_INITIALIZED: return "Camera not initialized";
                case POAErrors.POA_ERROR_OUT_OF_LIMIT: return "Value out of limit";
                case POAErrors.POA_ERROR_EXPOSING: return "Camera is exposing";
                case POAErrors.POA_ERROR_POINTER: return "Null pointer";
                default: return "Timed out";
            }
        }
    }
}
