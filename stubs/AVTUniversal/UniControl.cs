// Stand-in for the camera vendor's control library (namespace AlliedVisionTech.UniControlNet), which no registry
// serves: the members that 079 calls. The cameras are kept in this process. AVT_CAMERAS lists what is attached,
// "model/interface" separated by commas (default "GT1290M/CL"; "none" for no camera). A camera has a 1280 x 960
// sensor, features with their range, value and state, an area of interest, and free modes (decimation 1, 2 and 4
// on Camera Link, 1 only on GigE; Mono8 and Mono12). A grab exposes for the ExposureTime feature (microseconds)
// and makes its image from the area, the mode's decimation, the gain (dB) and the black level.
using System;
using System.Collections.Generic;
using System.Threading;
using AlliedVisionTech.UniFoundationNet;
using AlliedVisionTech.UniTransformNet;

namespace AlliedVisionTech.UniControlNet
{
    public enum enUniFeature { UniFeatureGain, UniFeatureBlackLevel, UniFeatureGamma, UniFeatureShutter, UniFeatureExposureTime, UniFeatureExposureAuto, UniFeatureExposureAutoAlg }

    public enum enUniFeatureState { UniFeatureStateReadWrite, UniFeatureStateReadOnly, UniFeatureStateOnce }

    public enum enUniInterfaceType { UniInterfaceGigE, UniInterfaceCL }

    public enum enUniStopOption { UniStopByFrameCount }

    public enum enInputMode { UniInputModeOff, UniInputModeTriggerActivationExposureActive }

    public enum enOutputMode { UniOutputModeOff, UniOutputModeExposureActive, UniOutputModeSoftwareTrigger }

    public delegate void NodeListChangedHandler();
    public delegate void FrameHandler(uint frameId);

    public static class UniControl
    {
        static bool initialised;
        static readonly List<UniCamera> attached = new List<UniCamera>();
        static uint frameId;

        public static event NodeListChangedHandler OnNodeListChanged;   // no camera is plugged in or out here
        public static event FrameHandler OnFrameReady;
        public static event FrameHandler OnFrameDropped;                // no frame queue overflows here
        public static event FrameHandler OnFrameError;

        public static void Init()
        {
            initialised = true;
        }

        // Scans the bus: the cameras that AVT_CAMERAS names, the same object again for a camera already seen.
        public static UniCamera[] GetCameras()
        {
            if (!initialised) throw new InvalidOperationException("UniControl not initialised");
            string list = Environment.GetEnvironmentVariable("AVT_CAMERAS") ?? "GT1290M/CL";
            var found = new List<UniCamera>();
            if (list != "none")
            {
                string[] names = list.Split(',');
                for (int i = 0; i < names.Length; i++)
                {
                    string[] parts = names[i].Trim().Split('/');
                    var type = parts.Length > 1 && parts[1].Equals("GigE", StringComparison.OrdinalIgnoreCase)
                        ? enUniInterfaceType.UniInterfaceGigE : enUniInterfaceType.UniInterfaceCL;
                    string serial = (50211000 + i * 17 + parts[0].Length).ToString();
                    UniCamera camera = attached.Find(c => c.ModelName == parts[0] && c.InterfaceType == type && c.SerialNumber == serial);
                    if (camera == null) attached.Add(camera = new UniCamera(parts[0], type, serial));
                    found.Add(camera);
                }
            }
            return found.ToArray();
        }

        internal static void FrameReady() { OnFrameReady?.Invoke(++frameId); }
        internal static void FrameError() { OnFrameError?.Invoke(++frameId); }
    }

    public class UniAoi
    {
        public uint Left, Top, Width, Height;
    }

    public struct TriggerCtrlInfo
    {
        public int Mode;
        public bool Active;
        public bool Invert;

        // The settings take effect when the structure is assigned to UniCamera.Trigger: nothing more to send.
        public void Update() { }
    }

    public struct InputCtrlInfo
    {
        public enInputMode InputMode;
    }

    public class OutputCtrlInfo
    {
        public enOutputMode OutputMode;
        public bool State;
    }

    public class UniCamera
    {
        class Feature { public uint Min, Max, Value; public enUniFeatureState State; }

        const uint SensorWidth = 1280, SensorHeight = 960;
        readonly Dictionary<enUniFeature, Feature> features = new Dictionary<enUniFeature, Feature>();
        readonly FreeMode current = new FreeMode { Width = SensorWidth, Height = SensorHeight };
        FreeMode prepared;
        bool open;

        internal UniCamera(string model, enUniInterfaceType type, string serial)
        {
            ModelName = model;
            InterfaceType = type;
            SerialNumber = serial;
            Aoi = new UniAoi { Width = SensorWidth, Height = SensorHeight };
            features[enUniFeature.UniFeatureGain] = new Feature { Min = 0, Max = 30 };
            features[enUniFeature.UniFeatureBlackLevel] = new Feature { Min = 0, Max = 63, Value = 4 };
            features[enUniFeature.UniFeatureShutter] = new Feature { Min = 1, Max = 4095, Value = 1 };
            features[enUniFeature.UniFeatureExposureTime] = new Feature { Min = 25, Max = 60000000, Value = 15000 };
            features[enUniFeature.UniFeatureExposureAuto] = new Feature { Min = 0, Max = 1 };
            features[enUniFeature.UniFeatureExposureAutoAlg] = new Feature { Min = 0, Max = 1, Value = 1 };
        }

        public string VendorName { get { return "AVT"; } }
        public string ModelName { get; private set; }
        public string SerialNumber { get; private set; }
        public enUniInterfaceType InterfaceType { get; private set; }
        public uint MaxImageWidth { get { return SensorWidth; } }
        public uint MaxImageHeight { get { return SensorHeight; } }
        public uint CurImageWidth { get { return current.Width; } }
        public uint CurImageHeight { get { return current.Height; } }
        public uint MaxImageDepth { get { return 12; } }
        public FreeMode CurFreeMode { get { return current; } }
        // The current colour code by its plain name.
        public string CurColorCodeEn { get { return current.ColorCode == enUniColorCode.UniColorMONO_08 ? "Mono8" : "Mono12"; } }
        // The frame rate that the exposure allows, at most 33 per second.
        public double FixedFps { get { return Math.Min(33.0, 1e6 / features[enUniFeature.UniFeatureExposureTime].Value); } }
        public UniAoi Aoi { get; private set; }
        public TriggerCtrlInfo Trigger { get; set; }
        public InputCtrlInfo[] InputPin { get; } = new InputCtrlInfo[2];
        public OutputCtrlInfo[] OutputPin { get; } = { new OutputCtrlInfo(), new OutputCtrlInfo() };

        public FreeMode[] FreeModes
        {
            get
            {
                var modes = new List<FreeMode>();
                foreach (uint dec in InterfaceType == enUniInterfaceType.UniInterfaceCL ? new uint[] { 1, 2, 4 } : new uint[] { 1 })
                    foreach (enUniColorCode code in new[] { enUniColorCode.UniColorMONO_08, enUniColorCode.UniColorMONO_12 })
                        modes.Add(new FreeMode { HorizontalDecimation = dec, VerticalDecimation = dec, ColorCode = code,
                                                 Width = SensorWidth / dec, Height = SensorHeight / dec });
                return modes.ToArray();
            }
        }

        public void Open() { open = true; }
        public void Close() { open = false; prepared = null; }

        public bool HasFeature(enUniFeature feature) { return features.ContainsKey(feature); }
        public uint GetFeatureMin(enUniFeature feature) { return Get(feature).Min; }
        public uint GetFeatureMax(enUniFeature feature) { return Get(feature).Max; }
        public uint GetFeatureValue(enUniFeature feature) { return Get(feature).Value; }
        public enUniFeatureState GetFeatureStatus(enUniFeature feature) { return Get(feature).State; }
        public void SetFeatureStatus(enUniFeature feature, enUniFeatureState state) { Get(feature).State = state; }

        public void SetFeatureValue(enUniFeature feature, uint value)
        {
            Feature f = Get(feature);
            if (f.State == enUniFeatureState.UniFeatureStateReadOnly) throw new InvalidOperationException(feature + " is read-only");
            if (value < f.Min || value > f.Max) throw new ArgumentOutOfRangeException(feature.ToString(), value, "outside " + f.Min + ".." + f.Max);
            f.Value = value;
        }

        Feature Get(enUniFeature feature)
        {
            if (!open) throw new InvalidOperationException("camera " + SerialNumber + " not open");
            Feature f;
            if (!features.TryGetValue(feature, out f)) throw new NotSupportedException(feature + " not supported by " + ModelName);
            return f;
        }

        // Prepares grabbing in the mode's decimation and colour code over the current area of interest (in
        // decimated pixels), which must lie on the sensor.
        public void PrepareFreeGrab(FreeMode mode, ref uint buffers, ref uint x, ref uint y, ref uint timeout)
        {
            if (!open) throw new InvalidOperationException("camera " + SerialNumber + " not open");
            if (Aoi.Width == 0 || Aoi.Height == 0 || (ulong)(Aoi.Left + Aoi.Width) * mode.HorizontalDecimation > SensorWidth
                || (ulong)(Aoi.Top + Aoi.Height) * mode.VerticalDecimation > SensorHeight)
                throw new ArgumentException("area of interest " + Aoi.Left + "," + Aoi.Top + " " + Aoi.Width + "x" + Aoi.Height
                    + " outside the sensor at decimation " + mode.HorizontalDecimation + "x" + mode.VerticalDecimation);
            prepared = new FreeMode { HorizontalDecimation = mode.HorizontalDecimation, VerticalDecimation = mode.VerticalDecimation,
                                      ColorCode = mode.ColorCode, Width = Aoi.Width, Height = Aoi.Height };
            current.Width = Aoi.Width;
            current.Height = Aoi.Height;
            x = Aoi.Left;
            y = Aoi.Top;
        }

        // Exposes one frame and writes it into the buffer, row by row: one byte a pixel in Mono8, two in Mono12
        // (little-endian, the 12 bits aligned left). An exposure longer than the timeout (ms) fails.
        public void GrabNativeImageEx(byte[] buffer, UniTransportFormatInfo format, uint timeout)
        {
            FreeMode mode = prepared ?? throw new InvalidOperationException("no grab prepared");
            double seconds = features[enUniFeature.UniFeatureExposureTime].Value / 1e6;
            if (seconds * 1000 > timeout)
            {
                Thread.Sleep((int)timeout);
                UniControl.FrameError();
                throw new TimeoutException("no frame within " + timeout + " ms");
            }
            Thread.Sleep((int)(seconds * 1000));
            double gain = Math.Pow(10, features[enUniFeature.UniFeatureGain].Value / 20.0);
            uint black = features[enUniFeature.UniFeatureBlackLevel].Value;
            uint dx = mode.HorizontalDecimation, dy = mode.VerticalDecimation;
            int bytes = mode.ColorCode == enUniColorCode.UniColorMONO_08 ? 1 : 2;
            for (long p = 0, i = 0; p < (long)mode.Width * mode.Height && i + bytes <= buffer.Length; p++, i += bytes)
            {
                double sx = (Aoi.Left + p % mode.Width) * dx, sy = (Aoi.Top + p / mode.Width) * dy;
                // ADU a second of one sensor pixel at 0 dB: brighter to the right and to the bottom
                double rate = 2 + 8 * sx / SensorWidth + 2 * sy / SensorHeight;
                double level = black + rate * seconds * gain * dx * dy;
                if (bytes == 1)
                    buffer[i] = (byte)Math.Min(255, level);
                else
                {
                    int sample = (int)Math.Min(4095, level * 16) << 4;
                    buffer[i] = (byte)sample;
                    buffer[i + 1] = (byte)(sample >> 8);
                }
            }
            UniControl.FrameReady();
        }

        public void GrabStop(enUniStopOption option)
        {
            prepared = null;
        }
    }
}
