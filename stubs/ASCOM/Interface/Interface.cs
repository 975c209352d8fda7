// Stand-in for the old (Platform 5) ASCOM driver interfaces and enumerations (namespace ASCOM.Interface): the members
// that the Visual Basic drivers implement (their Implements clauses) and the C# telescope driver uses.
using System.Collections;

namespace ASCOM.Interface
{
    public enum AlignmentModes { algAltAz = 0, algPolar = 1, algGermanPolar = 2 }
    /// <summary>
    /// The ASCOM enumeration also has cameraWaiting (1), cameraReading (3), cameraDownload (4) and
    /// cameraError (5); this stub names only the idle and exposing states.
    /// </summary>
    public enum CameraStates { cameraIdle = 0, cameraExposing = 2 }
    /// <summary>
    /// The ASCOM enumeration also has driveKing (3), which this stub leaves out.
    /// </summary>
    public enum DriveRates { driveSidereal = 0, driveLunar = 1, driveSolar = 2 }
    /// <summary>
    /// The ASCOM enumeration also has equOther (0), equJ2000 (2), equJ2050 (3) and equB1950 (4);
    /// this stub defines only local topocentric.
    /// </summary>
    public enum EquatorialCoordinateType { equLocalTopocentric = 1 }
    public enum GuideDirections { guideNorth = 0, guideSouth = 1, guideEast = 2, guideWest = 3 }
    public enum PierSide { pierUnknown = -1, pierEast = 0, pierWest = 1 }
    public enum TelescopeAxes { axisPrimary = 0, axisSecondary = 1, axisTertiary = 2 }

    public interface IRate
    {
        double Maximum { get; set; }
        double Minimum { get; set; }
    }

    public interface IAxisRates
    {
        int Count { get; }
        IRate this[int index] { get; }
        IEnumerator GetEnumerator();
    }

    public interface ITrackingRates
    {
        int Count { get; }
        DriveRates this[int index] { get; }
        IEnumerator GetEnumerator();
    }

    public interface ITelescope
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
        bool Connected { get; set; }
        double Declination { get; }
        double DeclinationRate { get; set; }
        string Description { get; }
        bool DoesRefraction { get; set; }
        string DriverInfo { get; }
        string DriverVersion { get; }
        EquatorialCoordinateType EquatorialSystem { get; }
        double FocalLength { get; }
        double GuideRateDeclination { get; set; }
        double GuideRateRightAscension { get; set; }
        short InterfaceVersion { get; }
        bool IsPulseGuiding { get; }
        string Name { get; }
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
        void CommandBlind(string command, bool raw = false);
        bool CommandBool(string command, bool raw = false);
        string CommandString(string command, bool raw = false);
        PierSide DestinationSideOfPier(double rightAscension, double declination);
        void FindHome();
        void MoveAxis(TelescopeAxes axis, double rate);
        void Park();
        void PulseGuide(GuideDirections direction, int duration);
        void SetPark();
        void SetupDialog();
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

    public interface IFocuser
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
        void SetupDialog();
    }

    public interface ICamera
    {
        short BinX { get; set; }
        short BinY { get; set; }
        CameraStates CameraState { get; }
        int CameraXSize { get; }
        int CameraYSize { get; }
        bool CanAbortExposure { get; }
        bool CanAsymmetricBin { get; }
        bool CanGetCoolerPower { get; }
        bool CanPulseGuide { get; }
        bool CanSetCCDTemperature { get; }
        bool CanStopExposure { get; }
        double CCDTemperature { get; }
        bool Connected { get; set; }
        bool CoolerOn { get; set; }
        double CoolerPower { get; }
        string Description { get; }
        double ElectronsPerADU { get; }
        double FullWellCapacity { get; }
        bool HasShutter { get; }
        double HeatSinkTemperature { get; }
        object ImageArray { get; }
        object ImageArrayVariant { get; }
        bool ImageReady { get; }
        bool IsPulseGuiding { get; }
        string LastError { get; }
        double LastExposureDuration { get; }
        string LastExposureStartTime { get; }
        int MaxADU { get; }
        short MaxBinX { get; }
        short MaxBinY { get; }
        int NumX { get; set; }
        int NumY { get; set; }
        double PixelSizeX { get; }
        double PixelSizeY { get; }
        double SetCCDTemperature { get; set; }
        int StartX { get; set; }
        int StartY { get; set; }
        void AbortExposure();
        void PulseGuide(GuideDirections direction, int duration);
        void SetupDialog();
        void StartExposure(double duration, bool light);
        void StopExposure();
    }
}
