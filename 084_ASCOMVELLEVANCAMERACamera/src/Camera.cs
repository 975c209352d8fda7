/*
 * Presents the webcam to ASCOM clients through COM as an ICameraV3 whose members all forward to
 * static members of CameraHardware, so every instance reads and drives the same device. The
 * constructor fills two static strings from the class attributes and then initialises the
 * hardware. Common members work at any time, while each ICamera member first calls Check against
 * this instance's own flag. Connecting or disconnecting reports this instance's Guid to the
 * hardware and only then updates that flag.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using ASCOM.DeviceInterface;

namespace ASCOM.VELLEVAN_CAMERA.Camera
{
    /// <summary>
    /// ASCOM Camera driver for the VELLEVAN CAMERA, a UVC webcam, served by the local server. Every instance hands
    /// its calls on to the one static <see cref="CameraHardware"/> and connects under an id of its own, so the video
    /// stream runs while any client is connected.
    /// </summary>
    [ComVisible(true)]
    [Guid("12d5af5d-a179-4f54-9759-f7aacd78b604")]
    [ProgId("ASCOM.VELLEVAN_CAMERA.Camera")]
    [ServedClassName("ASCOM Camera Driver for VELLEVAN CAMERA")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Camera : ReferenceCountedObjectBase, ICameraV3
    {
        /// <summary>ProgID of this class, read by the hardware class for its Profile entries.</summary>
        internal static string DriverProgId = "";
        /// <summary>The served class name, shown as the driver's description.</summary>
        internal static string DriverDescription = "";

        private readonly Guid uniqueId = Guid.NewGuid(); // This instance's id in the hardware's list of connected clients
        private bool connectedState; // This instance's connected state

        public Camera()
        {
            // Every new instance rewrites both statics with the same values. They are set before
            // InitialiseHardware runs, so they already hold their values during it and during
            // every later hardware call. GenerateProgIdForType returns the ProgId attribute,
            // "ASCOM.VELLEVAN_CAMERA.Camera".
            DriverProgId = Marshal.GenerateProgIdForType(GetType());
            // The cast relies on the ServedClassName attribute this class carries, giving "ASCOM
            // Camera Driver for VELLEVAN CAMERA".
            DriverDescription = ((ServedClassNameAttribute)Attribute.GetCustomAttribute(GetType(), typeof(ServedClassNameAttribute))).DisplayName;
            CameraHardware.InitialiseHardware();
        }

        /// <summary>Camera members need this client's connection; NotConnectedException tells it to connect first.</summary>
        private void Check(string member)
        {
            // Only this instance's own flag counts: even with another client connected and the
            // stream running, this instance throws until it connects itself. For member "BinX" the
            // message reads "ASCOM Camera Driver for VELLEVAN CAMERA
            // (ASCOM.VELLEVAN_CAMERA.Camera) is not connected: BinX".
            if (!connectedState) throw new NotConnectedException($"{DriverDescription} ({DriverProgId}) is not connected: {member}");
        }

        #region Common properties and methods

        /// <summary>
        /// These common members skip Check, so a client can open the setup dialog, send actions or
        /// commands, and read the identity properties before it connects.
        /// </summary>
        public void SetupDialog() => CameraHardware.SetupDialog();
        public ArrayList SupportedActions => CameraHardware.SupportedActions;
        public string Action(string actionName, string actionParameters) => CameraHardware.Action(actionName, actionParameters);
        public void CommandBlind(string command, bool raw) => CameraHardware.CommandBlind(command, raw);
        public bool CommandBool(string command, bool raw) => CameraHardware.CommandBool(command, raw);
        public string CommandString(string command, bool raw) => CameraHardware.CommandString(command, raw);

        /// <summary>The shared hardware class stays alive for the other clients; the local server disposes of it.</summary>
        public void Dispose() { }

        public bool Connected
        {
            // Reports this instance's state, not whether the hardware is connected for some other
            // client.
            get => connectedState;
            set
            {
                // Setting the state it already has returns here, so the hardware hears once per
                // change and this id is never connected or released twice in a row.
                if (value == connectedState) return;
                // The hardware is told before the flag changes: if SetConnected throws,
                // connectedState keeps its old value and a later set tries again.
                CameraHardware.SetConnected(uniqueId, value);
                connectedState = value;
            }
        }

        /// <summary>
        /// Identity members also skip Check and come straight from the hardware class.
        /// </summary>
        public string Description => CameraHardware.Description;
        public string DriverInfo => CameraHardware.DriverInfo;
        public string DriverVersion => CameraHardware.DriverVersion;
        public short InterfaceVersion => CameraHardware.InterfaceVersion;
        public string Name => CameraHardware.Name;

        #endregion

        #region ICamera Implementation

        /// <summary>
        /// Every member in this region calls Check with its own name first, so a disconnected
        /// instance throws NotConnectedException without touching the hardware.
        /// </summary>
        public void AbortExposure() { Check("AbortExposure"); CameraHardware.AbortExposure(); }
        public short BayerOffsetX { get { Check("BayerOffsetX"); return CameraHardware.BayerOffsetX; } }
        public short BayerOffsetY { get { Check("BayerOffsetY"); return CameraHardware.BayerOffsetY; } }
        /// <summary>
        /// Setters are checked like getters and pass the value on unchanged; this class does no
        /// range check of its own.
        /// </summary>
        public short BinX { get { Check("BinX"); return CameraHardware.BinX; } set { Check("BinX"); CameraHardware.BinX = value; } }
        public short BinY { get { Check("BinY"); return CameraHardware.BinY; } set { Check("BinY"); CameraHardware.BinY = value; } }
        public double CCDTemperature { get { Check("CCDTemperature"); return CameraHardware.CCDTemperature; } }
        public CameraStates CameraState { get { Check("CameraState"); return CameraHardware.CameraState; } }
        public int CameraXSize { get { Check("CameraXSize"); return CameraHardware.CameraXSize; } }
        public int CameraYSize { get { Check("CameraYSize"); return CameraHardware.CameraYSize; } }
        public bool CanAbortExposure { get { Check("CanAbortExposure"); return CameraHardware.CanAbortExposure; } }
        public bool CanAsymmetricBin { get { Check("CanAsymmetricBin"); return CameraHardware.CanAsymmetricBin; } }
        public bool CanFastReadout { get { Check("CanFastReadout"); return CameraHardware.CanFastReadout; } }
        public bool CanGetCoolerPower { get { Check("CanGetCoolerPower"); return CameraHardware.CanGetCoolerPower; } }
        public bool CanPulseGuide { get { Check("CanPulseGuide"); return CameraHardware.CanPulseGuide; } }
        public bool CanSetCCDTemperature { get { Check("CanSetCCDTemperature"); return CameraHardware.CanSetCCDTemperature; } }
        public bool CanStopExposure { get { Check("CanStopExposure"); return CameraHardware.CanStopExposure; } }
        public bool CoolerOn { get { Check("CoolerOn"); return CameraHardware.CoolerOn; } set { Check("CoolerOn"); CameraHardware.CoolerOn = value; } }
        public double CoolerPower { get { Check("CoolerPower"); return CameraHardware.CoolerPower; } }
        public double ElectronsPerADU { get { Check("ElectronsPerADU"); return CameraHardware.ElectronsPerADU; } }
        public double ExposureMax { get { Check("ExposureMax"); return CameraHardware.ExposureMax; } }
        public double ExposureMin { get { Check("ExposureMin"); return CameraHardware.ExposureMin; } }
        public double ExposureResolution { get { Check("ExposureResolution"); return CameraHardware.ExposureResolution; } }
        public bool FastReadout { get { Check("FastReadout"); return CameraHardware.FastReadout; } set { Check("FastReadout"); CameraHardware.FastReadout = value; } }
        public double FullWellCapacity { get { Check("FullWellCapacity"); return CameraHardware.FullWellCapacity; } }
        public short Gain { get { Check("Gain"); return CameraHardware.Gain; } set { Check("Gain"); CameraHardware.Gain = value; } }
        public short GainMax { get { Check("GainMax"); return CameraHardware.GainMax; } }
        public short GainMin { get { Check("GainMin"); return CameraHardware.GainMin; } }
        public ArrayList Gains { get { Check("Gains"); return CameraHardware.Gains; } }
        public bool HasShutter { get { Check("HasShutter"); return CameraHardware.HasShutter; } }
        public double HeatSinkTemperature { get { Check("HeatSinkTemperature"); return CameraHardware.HeatSinkTemperature; } }
        /// <summary>
        /// Both image properties return whatever object the hardware hands back, with no conversion
        /// here.
        /// </summary>
        public object ImageArray { get { Check("ImageArray"); return CameraHardware.ImageArray; } }
        public object ImageArrayVariant { get { Check("ImageArrayVariant"); return CameraHardware.ImageArrayVariant; } }
        public bool ImageReady { get { Check("ImageReady"); return CameraHardware.ImageReady; } }
        public bool IsPulseGuiding { get { Check("IsPulseGuiding"); return CameraHardware.IsPulseGuiding; } }
        public double LastExposureDuration { get { Check("LastExposureDuration"); return CameraHardware.LastExposureDuration; } }
        public string LastExposureStartTime { get { Check("LastExposureStartTime"); return CameraHardware.LastExposureStartTime; } }
        public int MaxADU { get { Check("MaxADU"); return CameraHardware.MaxADU; } }
        public short MaxBinX { get { Check("MaxBinX"); return CameraHardware.MaxBinX; } }
        public short MaxBinY { get { Check("MaxBinY"); return CameraHardware.MaxBinY; } }
        /// <summary>
        /// Subframe and binning values are separate forwards, so a client setting a subframe makes
        /// one hardware call per property, in the order it sets them.
        /// </summary>
        public int NumX { get { Check("NumX"); return CameraHardware.NumX; } set { Check("NumX"); CameraHardware.NumX = value; } }
        public int NumY { get { Check("NumY"); return CameraHardware.NumY; } set { Check("NumY"); CameraHardware.NumY = value; } }
        public int Offset { get { Check("Offset"); return CameraHardware.Offset; } set { Check("Offset"); CameraHardware.Offset = value; } }
        public int OffsetMax { get { Check("OffsetMax"); return CameraHardware.OffsetMax; } }
        public int OffsetMin { get { Check("OffsetMin"); return CameraHardware.OffsetMin; } }
        public ArrayList Offsets { get { Check("Offsets"); return CameraHardware.Offsets; } }
        public short PercentCompleted { get { Check("PercentCompleted"); return CameraHardware.PercentCompleted; } }
        public double PixelSizeX { get { Check("PixelSizeX"); return CameraHardware.PixelSizeX; } }
        public double PixelSizeY { get { Check("PixelSizeY"); return CameraHardware.PixelSizeY; } }
        /// <summary>
        /// ASCOM gives the guide duration in milliseconds; it is forwarded as given.
        /// </summary>
        public void PulseGuide(GuideDirections direction, int duration) { Check("PulseGuide"); CameraHardware.PulseGuide(direction, duration); }
        public short ReadoutMode { get { Check("ReadoutMode"); return CameraHardware.ReadoutMode; } set { Check("ReadoutMode"); CameraHardware.ReadoutMode = value; } }
        public ArrayList ReadoutModes { get { Check("ReadoutModes"); return CameraHardware.ReadoutModes; } }
        public string SensorName { get { Check("SensorName"); return CameraHardware.SensorName; } }
        public SensorType SensorType { get { Check("SensorType"); return CameraHardware.SensorType; } }
        public double SetCCDTemperature { get { Check("SetCCDTemperature"); return CameraHardware.SetCCDTemperature; } set { Check("SetCCDTemperature"); CameraHardware.SetCCDTemperature = value; } }
        /// <summary>
        /// Duration in seconds and the light flag go straight on; clients then follow the exposure
        /// through CameraState, PercentCompleted and ImageReady, each passing Check in turn.
        /// </summary>
        public void StartExposure(double duration, bool light) { Check("StartExposure"); CameraHardware.StartExposure(duration, light); }
        public int StartX { get { Check("StartX"); return CameraHardware.StartX; } set { Check("StartX"); CameraHardware.StartX = value; } }
        public int StartY { get { Check("StartY"); return CameraHardware.StartY; } set { Check("StartY"); CameraHardware.StartY = value; } }
        /// <summary>
        /// Whether stopping or aborting is supported is reported by CanStopExposure and
        /// CanAbortExposure, both taken from the hardware.
        /// </summary>
        public void StopExposure() { Check("StopExposure"); CameraHardware.StopExposure(); }
        public double SubExposureDuration { get { Check("SubExposureDuration"); return CameraHardware.SubExposureDuration; } set { Check("SubExposureDuration"); CameraHardware.SubExposureDuration = value; } }

        #endregion
    }
}
