/*
 * Defines the image formats and conversion-gain settings a driver can ask for, and the contract a
 * camera backend meets so the driver can find, connect, expose, read images and pulse-guide
 * without touching an SDK directly.
 */
namespace ASCOM.TelvoNo.CameraSDK
{
    using System.Collections.Generic;

    using ASCOM.DeviceInterface;

    /// <summary>
    /// Chosen at Connect; the Touptek backend turns RAW8 and RAW12 into a two-dimensional int image
    /// and RGB24 into a three-dimensional one with one plane per channel.
    /// </summary>
    public enum CameraOutputMode
    {
        RAW8,
        RAW12,
        RGB24,
    }

    public enum ConversionGainMode
    {
        LCG,
        HCG,
    }

    internal interface ICameraBackend
    {
        bool IsConnected { get; }

        bool IsExposureInProgress { get; }

        CameraOutputMode OutputMode { get; }

        string SensorName { get; }

        double PixelSizeX { get; }

        double PixelSizeY { get; }

        int CameraXSize { get; }

        int CameraYSize { get; }

        short BinX { get; set; }

        short BinY { get; set; }

        short MaxBinX { get; }

        short MaxBinY { get; }

        int NumX { get; set; }

        int NumY { get; set; }

        int StartX { get; set; }

        int StartY { get; set; }

        bool ImageReady { get; }

        object ImageArray { get; }

        short Gain { get; set; }

        short GainMax { get; }

        short GainMin { get; }

        double ExposureMaxSec { get; }

        double ExposureMinSec { get; }

        bool CanPulseGuide { get; }

        bool IsPulseGuiding { get; }

        IList<CameraDeviceInfo> EnumerateConnectedDevices();

        /// <summary>
        /// In the Touptek backend, an empty or unmatched modelName falls back to another supported
        /// camera, and false means no camera could be opened.
        /// </summary>
        bool Connect(string modelName, CameraOutputMode outputMode, ConversionGainMode conversionGainMode);

        void Disconnect();

        void StartExposure(double duration, bool light);

        void PulseGuide(GuideDirections direction, int duration);
    }
}
