// Stand-in for the ASCOM Platform device interfaces (namespace ASCOM.DeviceInterface): the members that the
// drivers of this project implement and their clients call. The members every device shares stand in IAscomDriver.
// Command* take an optional raw flag, as the Visual Basic drivers implement them.
using System.Collections;

namespace ASCOM.DeviceInterface
{
    /// <summary>The members common to every device driver.</summary>
    public interface IAscomDriver
    {
        bool Connected { get; set; }
        string Description { get; }
        string DriverInfo { get; }
        string DriverVersion { get; }
        short InterfaceVersion { get; }
        string Name { get; }
        ArrayList SupportedActions { get; }
        string Action(string actionName, string actionParameters);
        void CommandBlind(string command, bool raw = false);
        bool CommandBool(string command, bool raw = false);
        string CommandString(string command, bool raw = false);
        void SetupDialog();
        void Dispose();
    }

    public interface ITelescopeV3 : IAscomDriver
    {
        AlignmentModes AlignmentMode { get; }
        double Altitude { get; }
        double ApertureArea { get; }
        double ApertureDiameter { get; }
        bool AtHome { get; }
        bool AtPark { get; }
        double Azimuth { get; }
        bool CanFindHome { get; }
        bool CanPark { get; }
        bool CanPulseGuide { get; }
        bool CanSetDeclinationRate { get; }
        bool CanSetGuideRates { get; }
        bool CanSetPark { get; }
        bool CanSetPierSide { get; }
        bool CanSetRightAscensionRate { get; }
        bool CanSetTracking { get; }
        bool CanSlew { get; }
        bool CanSlewAltAz { get; }
        bool CanSlewAltAzAsync { get; }
        bool CanSlewAsync { get; }
        bool CanSync { get; }
        bool CanSyncAltAz { get; }
        bool CanUnpark { get; }
        double Declination { get; }
        double DeclinationRate { get; set; }
        bool DoesRefraction { get; set; }
        EquatorialCoordinateType EquatorialSystem { get; }
        double FocalLength { get; }
        double GuideRateDeclination { get; set; }
        double GuideRateRightAscension { get; set; }
        bool IsPulseGuiding { get; }
        double RightAscension { get; }
        double RightAscensionRate { get; set; }
        PierSide SideOfPier { get; set; }
        double SiderealTime { get; }
        double SiteElevation { get; set; }
        double SiteLatitude { get; set; }
        double SiteLongitude { get; set; }
        bool Slewing { get; }
        short SlewSettleTime { get; set; }
        double TargetDeclination { get; set; }
        double TargetRightAscension { get; set; }
        bool Tracking { get; set; }
        DriveRates TrackingRate { get; set; }
        ITrackingRates TrackingRates { get; }
        System.DateTime UTCDate { get; set; }
        void AbortSlew();
        IAxisRates AxisRates(TelescopeAxes axis);
        bool CanMoveAxis(TelescopeAxes axis);
        PierSide DestinationSideOfPier(double rightAscension, double declination);
        void FindHome();
        void MoveAxis(TelescopeAxes axis, double rate);
        void Park();
        void PulseGuide(GuideDirections direction, int duration);
        void SetPark();
        void SlewToAltAz(double azimuth, double altitude);
        void SlewToAltAzAsync(double azimuth, double altitude);
        void SlewToCoordinates(double rightAscension, double declination);
        void SlewToCoordinatesAsync(double rightAscension, double declination);
        void SlewToTarget();
        void SlewToTargetAsync();
        void SyncToAltAz(double azimuth, double altitude);
        void SyncToCoordinates(double rightAscension, double declination);
        void SyncToTarget();
        void Unpark();
    }

    public interface IRate
    {
        double Maximum { get; set; }
        double Minimum { get; set; }
        void Dispose();
    }

    public interface IAxisRates
    {
        int Count { get; }
        IRate this[int index] { get; }
        IEnumerator GetEnumerator();
        void Dispose();
    }

    public interface ITrackingRates
    {
        int Count { get; }
        DriveRates this[int index] { get; }
        IEnumerator GetEnumerator();
        void Dispose();
    }

    public interface IFocuserV2 : IAscomDriver
    {
        bool Absolute { get; }
        bool IsMoving { get; }
        bool Link { get; set; }
        int MaxIncrement { get; }
        int MaxStep { get; }
        int Position { get; }
        double StepSize { get; }
        bool TempComp { get; set; }
        bool TempCompAvailable { get; }
        double Temperature { get; }
        void Halt();
        void Move(int position);
    }

    /// <summary>
    /// Here IFocuserV3 derives from IFocuserV2 and adds nothing, so every V3 focuser is also an
    /// IFocuserV2. In the Platform the two are separate interfaces, and each declares its own
    /// members.
    /// </summary>
    public interface IFocuserV3 : IFocuserV2 { }

    public interface ICameraV2 : IAscomDriver
    {
        short BayerOffsetX { get; }
        short BayerOffsetY { get; }
        short BinX { get; set; }
        short BinY { get; set; }
        CameraStates CameraState { get; }
        int CameraXSize { get; }
        int CameraYSize { get; }
        bool CanAbortExposure { get; }
        bool CanAsymmetricBin { get; }
        bool CanFastReadout { get; }
        bool CanGetCoolerPower { get; }
        bool CanPulseGuide { get; }
        bool CanSetCCDTemperature { get; }
        bool CanStopExposure { get; }
        double CCDTemperature { get; }
        bool CoolerOn { get; set; }
        double CoolerPower { get; }
        double ElectronsPerADU { get; }
        double ExposureMax { get; }
        double ExposureMin { get; }
        double ExposureResolution { get; }
        bool FastReadout { get; set; }
        double FullWellCapacity { get; }
        short Gain { get; set; }
        short GainMax { get; }
        short GainMin { get; }
        ArrayList Gains { get; }
        bool HasShutter { get; }
        double HeatSinkTemperature { get; }
        object ImageArray { get; }
        object ImageArrayVariant { get; }
        bool ImageReady { get; }
        bool IsPulseGuiding { get; }
        double LastExposureDuration { get; }
        string LastExposureStartTime { get; }
        int MaxADU { get; }
        short MaxBinX { get; }
        short MaxBinY { get; }
        int NumX { get; set; }
        int NumY { get; set; }
        short PercentCompleted { get; }
        double PixelSizeX { get; }
        double PixelSizeY { get; }
        short ReadoutMode { get; set; }
        ArrayList ReadoutModes { get; }
        string SensorName { get; }
        SensorType SensorType { get; }
        double SetCCDTemperature { get; set; }
        int StartX { get; set; }
        int StartY { get; set; }
        void AbortExposure();
        void PulseGuide(GuideDirections direction, int duration);
        void StartExposure(double duration, bool light);
        void StopExposure();
    }

    /// <summary>
    /// Deriving from ICameraV2 makes every ICameraV3 driver castable to ICameraV2, which the Camera
    /// wrapper relies on. In the Platform, ICameraV3 is a separate interface that redeclares all
    /// the camera members.
    /// </summary>
    public interface ICameraV3 : ICameraV2
    {
        int Offset { get; set; }
        int OffsetMax { get; }
        int OffsetMin { get; }
        ArrayList Offsets { get; }
        double SubExposureDuration { get; set; }
    }

    public interface IRotatorV2 : IAscomDriver
    {
        bool CanReverse { get; }
        bool IsMoving { get; }
        float Position { get; }
        bool Reverse { get; set; }
        float StepSize { get; }
        float TargetPosition { get; }
        void Halt();
        void Move(float position);
        void MoveAbsolute(float position);
    }

    /// <summary>
    /// Here IRotatorV3 derives from IRotatorV2, so a V3 rotator also passes as an IRotatorV2. The
    /// Platform's IRotatorV3 stands alone and declares every member itself.
    /// </summary>
    public interface IRotatorV3 : IRotatorV2
    {
        float MechanicalPosition { get; }
        void MoveMechanical(float position);
        void Sync(float position);
    }

    public interface IFilterWheelV2 : IAscomDriver
    {
        int[] FocusOffsets { get; }
        string[] Names { get; }
        short Position { get; set; }
    }

    public interface IDomeV2 : IAscomDriver
    {
        double Altitude { get; }
        bool AtHome { get; }
        bool AtPark { get; }
        double Azimuth { get; }
        bool CanFindHome { get; }
        bool CanPark { get; }
        bool CanSetAltitude { get; }
        bool CanSetAzimuth { get; }
        bool CanSetPark { get; }
        bool CanSetShutter { get; }
        bool CanSlave { get; }
        bool CanSyncAzimuth { get; }
        ShutterState ShutterStatus { get; }
        bool Slaved { get; set; }
        bool Slewing { get; }
        void AbortSlew();
        void CloseShutter();
        void FindHome();
        void OpenShutter();
        void Park();
        void SetPark();
        void SlewToAltitude(double altitude);
        void SlewToAzimuth(double azimuth);
        void SyncToAzimuth(double azimuth);
    }

    public interface ISwitchV2 : IAscomDriver
    {
        short MaxSwitch { get; }
        bool CanWrite(short id);
        bool GetSwitch(short id);
        string GetSwitchDescription(short id);
        string GetSwitchName(short id);
        double GetSwitchValue(short id);
        double MaxSwitchValue(short id);
        double MinSwitchValue(short id);
        void SetSwitch(short id, bool state);
        void SetSwitchName(short id, string name);
        void SetSwitchValue(short id, double value);
        double SwitchStep(short id);
    }

    public interface ICoverCalibratorV1 : IAscomDriver
    {
        int Brightness { get; }
        CalibratorStatus CalibratorState { get; }
        CoverStatus CoverState { get; }
        int MaxBrightness { get; }
        void CalibratorOff();
        void CalibratorOn(int brightness);
        void CloseCover();
        void HaltCover();
        void OpenCover();
    }
}
