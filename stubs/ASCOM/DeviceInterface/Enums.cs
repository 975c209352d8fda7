// Stand-in for the ASCOM Platform device enumerations (namespace ASCOM.DeviceInterface), with their standard values;
// only the members that the drivers use.
namespace ASCOM.DeviceInterface
{
    public enum AlignmentModes { algAltAz = 0, algPolar = 1, algGermanPolar = 2 }
    public enum DriveRates { driveSidereal = 0, driveLunar = 1, driveSolar = 2, driveKing = 3 }
    public enum EquatorialCoordinateType { equLocalTopocentric = 1, equTopocentric = 1, equJ2000 = 2 }
    public enum GuideDirections { guideNorth = 0, guideSouth = 1, guideEast = 2, guideWest = 3 }
    public enum PierSide { pierUnknown = -1, pierEast = 0, pierWest = 1 }
    public enum TelescopeAxes { axisPrimary = 0, axisSecondary = 1, axisTertiary = 2 }
    public enum CameraStates { cameraIdle = 0, cameraWaiting = 1, cameraExposing = 2, cameraReading = 3, cameraDownload = 4, cameraError = 5 }
    public enum SensorType { Monochrome = 0, Color = 1, RGGB = 2 }
    public enum ShutterState { shutterOpen = 0, shutterClosed = 1, shutterOpening = 2, shutterClosing = 3, shutterError = 4 }
    public enum CoverStatus { NotPresent = 0, Closed = 1, Moving = 2, Open = 3, Unknown = 4 }
    /// <summary>
    /// Only Ready is defined here. The Platform's CalibratorStatus also has NotPresent, Off,
    /// NotReady, Unknown and Error.
    /// </summary>
    public enum CalibratorStatus { Ready = 3 }
}
