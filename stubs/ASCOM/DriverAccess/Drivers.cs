// Stand-in for the ASCOM Platform client wrappers (namespace ASCOM.DriverAccess): each creates the driver of a ProgId
// as CreateObject would (DriverLoader) and hands every call on, through the device interface where the driver
// implements it, else by member name (LateBound). Only the wrappers and members that the project's clients use.
using System;
using System.Collections;
using System.Runtime.CompilerServices;
using ASCOM.DeviceInterface;

namespace ASCOM.DriverAccess
{
    /// <summary>The members every wrapper hands on.</summary>
    public class AscomDriver : IDisposable
    {
        readonly object driver;
        readonly IAscomDriver common;

        protected AscomDriver(string progId)
        {
            driver = DriverLoader.Create(progId);
            common = LateBound.As<IAscomDriver>(driver);
        }

        protected T As<T>() where T : class => LateBound.As<T>(driver);

        protected object Get([CallerMemberName] string property = null) => LateBound.Call(driver, "get_" + property, new object[0], typeof(object));

        protected static string Choose(string deviceType, string progId)
        {
            using (var chooser = new ASCOM.Utilities.Chooser { DeviceType = deviceType }) return chooser.Choose(progId);
        }

        public bool Connected { get => common.Connected; set => common.Connected = value; }
        public string Description => common.Description;
        public string DriverInfo => common.DriverInfo;
        public string DriverVersion => common.DriverVersion;
        public short InterfaceVersion => common.InterfaceVersion;
        public string Name => common.Name;
        public ArrayList SupportedActions => common.SupportedActions;
        public string Action(string actionName, string actionParameters) => common.Action(actionName, actionParameters);
        public void CommandBlind(string command, bool raw = false) => common.CommandBlind(command, raw);
        public bool CommandBool(string command, bool raw = false) => common.CommandBool(command, raw);
        public string CommandString(string command, bool raw = false) => common.CommandString(command, raw);
        public void SetupDialog() => common.SetupDialog();

        /// <summary>Disposes the driver, where it has a Dispose (old drivers have none).</summary>
        public void Dispose()
        {
            if (driver is IAscomDriver d) d.Dispose();
            else if (driver.GetType().GetMethod("Dispose", Type.EmptyTypes) != null) common.Dispose();
        }
    }

    /// <summary>
    /// The Platform's Telescope wrapper implements ITelescopeV3. This one implements no device
    /// interface, so it can't be handed to code that expects an ITelescopeV3; of these wrappers
    /// only FilterWheel implements its interface.
    /// </summary>
    public class Telescope : AscomDriver
    {
        readonly ITelescopeV3 t;
        public Telescope(string telescopeId) : base(telescopeId) { t = As<ITelescopeV3>(); }

        public AlignmentModes AlignmentMode => t.AlignmentMode;
        public double Altitude => t.Altitude;
        public double ApertureArea => t.ApertureArea;
        public double ApertureDiameter => t.ApertureDiameter;
        public bool AtHome => t.AtHome;
        public bool AtPark => t.AtPark;
        public double Azimuth => t.Azimuth;
        public bool CanFindHome => t.CanFindHome;
        public bool CanPark => t.CanPark;
        public bool CanPulseGuide => t.CanPulseGuide;
        public bool CanSetDeclinationRate => t.CanSetDeclinationRate;
        public bool CanSetGuideRates => t.CanSetGuideRates;
        public bool CanSetPark => t.CanSetPark;
        public bool CanSetPierSide => t.CanSetPierSide;
        public bool CanSetRightAscensionRate => t.CanSetRightAscensionRate;
        public bool CanSetTracking => t.CanSetTracking;
        public bool CanSlew => t.CanSlew;
        public bool CanSlewAltAz => t.CanSlewAltAz;
        public bool CanSlewAltAzAsync => t.CanSlewAltAzAsync;
        public bool CanSlewAsync => t.CanSlewAsync;
        public bool CanSync => t.CanSync;
        public bool CanSyncAltAz => t.CanSyncAltAz;
        public bool CanUnpark => t.CanUnpark;
        public double Declination => t.Declination;
        public double DeclinationRate { get => t.DeclinationRate; set => t.DeclinationRate = value; }
        public bool DoesRefraction { get => t.DoesRefraction; set => t.DoesRefraction = value; }
        public EquatorialCoordinateType EquatorialSystem => t.EquatorialSystem;
        public double FocalLength => t.FocalLength;
        public double GuideRateDeclination { get => t.GuideRateDeclination; set => t.GuideRateDeclination = value; }
        public double GuideRateRightAscension { get => t.GuideRateRightAscension; set => t.GuideRateRightAscension = value; }
        public bool IsPulseGuiding => t.IsPulseGuiding;
        public double RightAscension => t.RightAscension;
        public double RightAscensionRate { get => t.RightAscensionRate; set => t.RightAscensionRate = value; }
        public PierSide SideOfPier { get => t.SideOfPier; set => t.SideOfPier = value; }
        public double SiderealTime => t.SiderealTime;
        public double SiteElevation { get => t.SiteElevation; set => t.SiteElevation = value; }
        public double SiteLatitude { get => t.SiteLatitude; set => t.SiteLatitude = value; }
        public double SiteLongitude { get => t.SiteLongitude; set => t.SiteLongitude = value; }
        public bool Slewing => t.Slewing;
        public short SlewSettleTime { get => t.SlewSettleTime; set => t.SlewSettleTime = value; }
        public double TargetDeclination { get => t.TargetDeclination; set => t.TargetDeclination = value; }
        public double TargetRightAscension { get => t.TargetRightAscension; set => t.TargetRightAscension = value; }
        public bool Tracking { get => t.Tracking; set => t.Tracking = value; }
        public DriveRates TrackingRate { get => t.TrackingRate; set => t.TrackingRate = value; }
        public ITrackingRates TrackingRates => t.TrackingRates;
        public DateTime UTCDate { get => t.UTCDate; set => t.UTCDate = value; }
        public void AbortSlew() => t.AbortSlew();
        public IAxisRates AxisRates(TelescopeAxes axis) => t.AxisRates(axis);
        public bool CanMoveAxis(TelescopeAxes axis) => t.CanMoveAxis(axis);
        public PierSide DestinationSideOfPier(double rightAscension, double declination) => t.DestinationSideOfPier(rightAscension, declination);
        public void FindHome() => t.FindHome();
        public void MoveAxis(TelescopeAxes axis, double rate) => t.MoveAxis(axis, rate);
        public void Park() => t.Park();
        public void PulseGuide(GuideDirections direction, int duration) => t.PulseGuide(direction, duration);
        public void SetPark() => t.SetPark();
        public void SlewToAltAz(double azimuth, double altitude) => t.SlewToAltAz(azimuth, altitude);
        public void SlewToAltAzAsync(double azimuth, double altitude) => t.SlewToAltAzAsync(azimuth, altitude);
        public void SlewToCoordinates(double rightAscension, double declination) => t.SlewToCoordinates(rightAscension, declination);
        public void SlewToCoordinatesAsync(double rightAscension, double declination) => t.SlewToCoordinatesAsync(rightAscension, declination);
        public void SlewToTarget() => t.SlewToTarget();
        public void SlewToTargetAsync() => t.SlewToTargetAsync();
        public void SyncToAltAz(double azimuth, double altitude) => t.SyncToAltAz(azimuth, altitude);
        public void SyncToCoordinates(double rightAscension, double declination) => t.SyncToCoordinates(rightAscension, declination);
        public void SyncToTarget() => t.SyncToTarget();
        public void Unpark() => t.Unpark();
    }

    /// <summary>
    /// Unlike the Platform's Focuser, this wrapper implements no focuser interface. It also hands
    /// on none of Absolute, Link, TempComp, TempCompAvailable or Temperature, though IFocuserV2
    /// declares them.
    /// </summary>
    public class Focuser : AscomDriver
    {
        readonly IFocuserV2 f;
        public Focuser(string focuserId) : base(focuserId) { f = As<IFocuserV2>(); }
        public static string Choose(string focuserId) => Choose("Focuser", focuserId);

        public bool IsMoving => f.IsMoving;
        public int MaxIncrement => f.MaxIncrement;
        public int MaxStep => f.MaxStep;
        public int Position => f.Position;
        public double StepSize => f.StepSize;
        public void Halt() => f.Halt();
        public void Move(int position) => f.Move(position);
    }

    public class Rotator : AscomDriver
    {
        readonly IRotatorV2 r;
        public Rotator(string rotatorId) : base(rotatorId) { r = As<IRotatorV2>(); }

        public bool CanReverse => r.CanReverse;
        public bool Reverse { get => r.Reverse; set => r.Reverse = value; }
        public float TargetPosition => r.TargetPosition;
        public void Halt() => r.Halt();
        public bool IsMoving => r.IsMoving;
        public float Position => r.Position;
        public float StepSize => r.StepSize;
        public void Move(float position) => r.Move(position);
        public void MoveAbsolute(float position) => r.MoveAbsolute(position);
    }

    public class FilterWheel : AscomDriver, IFilterWheelV2
    {
        readonly IFilterWheelV2 w;
        public FilterWheel(string filterWheelId) : base(filterWheelId) { w = As<IFilterWheelV2>(); }

        public int[] FocusOffsets => w.FocusOffsets;
        public string[] Names => w.Names;
        public short Position { get => w.Position; set => w.Position = value; }
    }

    /// <summary>
    /// The Platform's SafetyMonitor implements ISafetyMonitor. No such interface exists in this
    /// stub, so IsSafe is read by member name and cast to bool, and the cast throws if the driver
    /// returns anything other than a bool.
    /// </summary>
    public class SafetyMonitor : AscomDriver
    {
        public SafetyMonitor(string safetyMonitorId) : base(safetyMonitorId) { }
        public static string Choose(string safetyMonitorId) => Choose("SafetyMonitor", safetyMonitorId);

        public bool IsSafe => (bool)Get();
    }

    /// <summary>
    /// The Platform's Camera wrapper implements the camera interface and hands on the ICameraV3
    /// members as well. This one implements neither interface, and it talks to the driver only
    /// through ICameraV2.
    /// </summary>
    public class Camera : AscomDriver
    {
        readonly ICameraV2 c;
        public Camera(string cameraId) : base(cameraId) { c = As<ICameraV2>(); }
        public static string Choose(string cameraId) => Choose("Camera", cameraId);

        public short BayerOffsetX => c.BayerOffsetX;
        public short BayerOffsetY => c.BayerOffsetY;
        public short BinX { get => c.BinX; set => c.BinX = value; }
        public short BinY { get => c.BinY; set => c.BinY = value; }
        public double CCDTemperature => c.CCDTemperature;
        public int CameraXSize => c.CameraXSize;
        public int CameraYSize => c.CameraYSize;
        public bool CanAbortExposure => c.CanAbortExposure;
        public bool CanAsymmetricBin => c.CanAsymmetricBin;
        public bool CanFastReadout => c.CanFastReadout;
        public bool CanGetCoolerPower => c.CanGetCoolerPower;
        public bool CanPulseGuide => c.CanPulseGuide;
        public bool CanSetCCDTemperature => c.CanSetCCDTemperature;
        public bool CanStopExposure => c.CanStopExposure;
        public bool CoolerOn { get => c.CoolerOn; set => c.CoolerOn = value; }
        public double CoolerPower => c.CoolerPower;
        public double ElectronsPerADU => c.ElectronsPerADU;
        public double ExposureMax => c.ExposureMax;
        public double ExposureMin => c.ExposureMin;
        public double ExposureResolution => c.ExposureResolution;
        public bool FastReadout { get => c.FastReadout; set => c.FastReadout = value; }
        public double FullWellCapacity => c.FullWellCapacity;
        public short Gain { get => c.Gain; set => c.Gain = value; }
        public short GainMax => c.GainMax;
        public short GainMin => c.GainMin;
        public ArrayList Gains => c.Gains;
        public bool HasShutter => c.HasShutter;
        public double HeatSinkTemperature => c.HeatSinkTemperature;
        public object ImageArray => c.ImageArray;
        public bool ImageReady => c.ImageReady;
        public bool IsPulseGuiding => c.IsPulseGuiding;
        public double LastExposureDuration => c.LastExposureDuration;
        public string LastExposureStartTime => c.LastExposureStartTime;
        public int MaxADU => c.MaxADU;
        public short MaxBinX => c.MaxBinX;
        public short MaxBinY => c.MaxBinY;
        public int NumX { get => c.NumX; set => c.NumX = value; }
        public int NumY { get => c.NumY; set => c.NumY = value; }
        public short PercentCompleted => c.PercentCompleted;
        public double PixelSizeX => c.PixelSizeX;
        public double PixelSizeY => c.PixelSizeY;
        public short ReadoutMode { get => c.ReadoutMode; set => c.ReadoutMode = value; }
        public ArrayList ReadoutModes => c.ReadoutModes;
        public string SensorName => c.SensorName;
        public SensorType SensorType => c.SensorType;
        public double SetCCDTemperature { get => c.SetCCDTemperature; set => c.SetCCDTemperature = value; }
        public int StartX { get => c.StartX; set => c.StartX = value; }
        public int StartY { get => c.StartY; set => c.StartY = value; }
        public void AbortExposure() => c.AbortExposure();
        public void PulseGuide(GuideDirections direction, int duration) => c.PulseGuide(direction, duration);
        public void StartExposure(double duration, bool light) => c.StartExposure(duration, light);
        public void StopExposure() => c.StopExposure();
    }
}
