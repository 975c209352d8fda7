/*
 * Abstract base for AVT camera drivers. Subclasses supply the open, close, acquisition, parameter,
 * trigger and image methods and the lifecycle events declared here. The base holds the state they
 * share: grab flags, the last image, error text and a CameraParameters record of feature values
 * and limits. It also has one concrete helper, m_WriteException, which appends a timestamped entry
 * to a text log.
 */
using System;
using System.Windows.Forms;
using System.Drawing;

namespace ASCOM.AVT
{
    using ASCOM.AVT;
    using AlliedVisionTech.UniControlNet;
    using System;

    /// <summary>
    /// The main AVT camera class. This is a helper to communicate with the camera.
    /// Uses UniControl.Net to drive AlliedVision AVT cameras.
    /// </summary>
    internal abstract class GenCamera
    {

        /// <summary>
        /// Volatile, so a thread that reads it sees the latest write without cached values; nothing
        /// in this class sets it.
        /// </summary>
        public volatile bool GrabInProgress;
        /// <summary>
        /// No code in this class assigns it, so it stays null until a subclass sets it.
        /// </summary>
        public ImageCam LastImage;
        public string ExceptionMessage;
        /// <summary>
        /// Each m_WriteException call replaces this with a new writer and closes it before
        /// returning, so between calls it refers to a closed writer.
        /// </summary>
        internal System.IO.TextWriter ExceptionLog;
        /// <summary>
        /// Defaults to IntPtr.Zero until something assigns it.
        /// </summary>
        public IntPtr WindowsHandle;
        public Boolean ImageReady;
        /// <summary>
        /// CameraParameters is a struct stored by value. Copying it into a local and changing the
        /// copy leaves this field as it was, so update it through the field itself.
        /// </summary>
        public CameraParameters a_CameraParameters;

        /// <summary>
        /// Holds properties describing the a_Camera feature setting.
        /// </summary>
        public struct CameraParameters
        {
            // Gain formerly known as master gain.
            //Gain:
            public long Gain;
            /// <summary>
            /// Range and step for Gain above.
            /// </summary>
            public long GainMin;
            public long GainMax;
            public long GainInc;


            // check, if gain boost is supported
            public bool GainBoostSupported;

            /// <summary>
            /// Current boost state, stored alongside GainBoostSupported.
            /// </summary>
            public bool GainBoostEnabled;

            /// <summary>
            /// Log value and its limits; its step, LogInc, comes after the mode flags.
            /// </summary>
            public long Log;
            public long LogMin;
            public long LogMax;

            public bool LogModeSupported;
            public bool LogMode_Enabled;
            public long LogInc;

            /// <summary>
            /// Black level with its range and step.
            /// </summary>
            public long Black;
            public long BlackMin;
            public long BlackMax;
            public long BlackInc;

            /// <summary>
            /// Integer exposure with its range and step; a separate double-valued set follows as
            /// the ExposureTimeAbs fields.
            /// </summary>
            public long Exposure;
            public long ExposureMin;
            public long ExposureMax;
            public long ExposureInc;

            /// <summary>
            /// Gamma flags, plus gamma limits, step and value held as doubles.
            /// </summary>
            public bool Gamma_Enabled;
            public bool Has_Gamma;
            public bool Has_Black;
            public double GammaMax;
            public double GammaInc;
            public double GammaMin;
            public double Gamma;

            public double ExposureTimeAbsMax;
            public double ExposureTimeAbsInc;
            public double ExposureTimeAbsMin;
            public double ExposureTimeAbs;

            // For Manta: new way of controlling exposure
            public bool ExposureAuto;
            public bool ExposureAutoSupported;

            // Image Format Control
            //ROI:
            public long AOI_X;
            public long AOI_Y;

            /// <summary>
            /// A second position pair, kept apart from AOI_X and AOI_Y.
            /// </summary>
            public long AoI_PosX;
            public long AoI_PosY;

            public long SensorWidth;
            public long SensorHeight;

            /// <summary>
            /// Width range, step and current value; the Height fields below follow the same layout.
            /// </summary>
            public long WidthMax;
            public long WidthMin;
            public long WidthInc;
            public long Width;

            public long HeightMax;
            public long HeightMin;
            public long HeightInc;
            public long Height;

            public bool CenterX;
            public bool CenterY;

            /// <summary>
            /// Binning flags and limits, named as spelled.
            /// </summary>
            public bool BinninXSupported;
            public bool BinninYSupported;
            public long BinningX;
            public long BinningXMax;
            public long BinningYMax;
            public long BinningY;

            // Pixelformat
            public bool Supports_Mono8;
            public bool Supports_Mono12;
            public bool Supports_Mono16;
            /// <summary>
            /// Pixel format is kept as a string, next to one support flag per mono depth.
            /// </summary>
            public string PixelFormat;

            // Acquisition Control
            public bool AcquisitionFrameRateEnabled;

            /// <summary>
            /// Requested frame rate with its limits and step.
            /// </summary>
            public double AcquisitionFrameRateAbsMax;
            public double AcquisitionFrameRateAbsInc;
            public double AcquisitionFrameRateAbsMin;
            public double AcquisitionFrameRateAbs;

            /// <summary>
            /// Kept apart from the requested AcquisitionFrameRateAbs.
            /// </summary>
            public double AcquisitionResultingFrameRateAbs;

            public double Bandwidth;

            /// <summary>
            /// Pixel clock values are int, unlike the long fields used elsewhere.
            /// </summary>
            public int PixelClockMin;
            public int PixelClockMax;
            public int PixelClock;


            public bool IDSHasRollingShutter;
            public bool IDSIsRollingShutter;

            public bool IDSHasAlternatetiming;
            public bool IDSHasGlobalStart;
            public bool IDSIsAlternatetiming;

            public bool IDSIsGlobalStart;
            /// <summary>
            /// Burst limit and trigger capability flags, with the burst count range below held as
            /// uint.
            /// </summary>
            public int BurstTriggerLimit;
            public bool SupportLoHiTrigger;
            public bool SupportHiLoTrigger;
            public bool SupportTriggerBurst;

            public uint TriggerBurstMin;
            public uint TriggerBurstMax;
            public uint TriggerBurst;
            /// <summary>
            /// Temperature is stored as an int.
            /// </summary>
            public int Temp;
        }

        /// <summary>
        /// Each subclass must declare these events itself. Every delegate type here takes no
        /// arguments, so a handler gets no data and must read state such as LastImage, ImageReady
        /// or ExceptionMessage from the camera object.
        /// </summary>
        public abstract event GrabTimeOutEventHandler GrabTimeOutEvent;
        public abstract event DeviceOpenedEventHandler DeviceOpenedEvent;
        public abstract event DeviceClosingEventHandler DeviceClosingEvent;
        public abstract event DeviceClosedEventHandler DeviceClosedEvent;
        public abstract event GrabbingStartedEventHandler GrabbingStartedEvent;
        public abstract event ImageReadyEventHandler ImageReadyEvent;
        public abstract event GrabbingStoppedEventHandler GrabbingStoppedEvent;
        public abstract event GrabErrorEventHandler GrabErrorEvent;
        public abstract event DeviceRemovedEventHandler DeviceRemovedEvent;
        public abstract event CamerareadingEventHandler CameraReadingEvent;
        public abstract event CameraDownloadingEventHandler CameraDownloadingEvent;
        public abstract event MainWindowSaturationEventHandler MainWindowSaturationEvent;
        public abstract event LostFrameEventHandler LostFrameEvent;
        public abstract event ExceptionEventHandler ExceptionEvent;

        /// <summary>
        /// Most members below take an int CameraIndex that selects which camera they act on.
        /// </summary>
        public abstract void HandleMessage(int wParam, int lParam);
        public abstract void m_Initialize_Messages();
        public abstract void m_InitializeCameraControl();
        public abstract void m_GetCameraParameters(int CameraIndex);
        public abstract bool m_SaveCameraParameters(int CameraIndex);
        public abstract bool m_LoadCameraParameters(int CameraIndex);
        public abstract bool m_IsCameraAvailable(int CameraIndex);
        public abstract bool IsOpen();
        public abstract void m_SetExposure(int CameraIndex, float Exposure);
        public abstract void m_SetEnableExposureAuto(int CameraIndex);
        public abstract void m_SetDisableExposureAuto(int CameraIndex);
        public abstract void m_SetGain(int CameraIndex, long Gain);
        public abstract void m_SetBlack(int CameraIndex, long Black);
        public abstract void m_SetGammaOnOff(int CameraIndex, bool Gamma_On);
        public abstract void m_SetGamma(int CameraIndex, float Gamma);
        public abstract void m_SetPixelDepth(int CameraIndex, int PixelDepth);
        public abstract void m_SetFrameRateEnabled(int CameraIndex, bool FrameRateEnabled);
        public abstract void m_SetFrameRate(int CameraIndex, float FrameRate);
        public abstract void m_UpdateResultingFrameRate(int CameraIndex);
        public abstract double m_GetBandwidth(int CameraIndex);

        public abstract double m_GetBufferUnderun(int CameraIndex);

        public abstract double m_GetPixelClock(int CameraIndex);
        public abstract void m_GetPixelClockLimits(int CameraIndex);
        public abstract void m_SetPixelClock(int CameraIndex, int PixelClock);
        public abstract void m_SetIDSShutterMode(int CameraIndex, int ShutterMode);
        public abstract void m_Set_AOI_X(int CameraIndex, long AOI_X);
        public abstract void m_Set_AOI_Y(int CameraIndex, long AOI_Y);
        /// <summary>
        /// These two take no camera index.
        /// </summary>
        public abstract void m_Set_AOI_Rectangle();
        public abstract void m_DisableAoIcenterMode();
        public abstract void m_Set_BinningX(int CameraIndex, long BinX);
        public abstract void m_Set_BinningY(int CameraIndex, long BinY);
        public abstract void m_GetCameraTemp(int CameraIndex);
        public abstract int m_GetCameraBlack(int CameraIndex);
        public abstract void m_SetLogMode(int CameraIndex, bool Mode);
        public abstract void m_SetLogValue(int CameraIndex, int Value);
        public abstract void m_SetGainBoost(int CameraIndex, bool Value);
        public abstract void m_SetHotPixelCorrection(int CameraIndex, bool Value, int Mode);
        public abstract int m_GetOptimalPixelClock(int CameraIndex);
        /// <summary>
        /// Takes a UInt32, the same type as Device.Index from DeviceEnumeratorAVT.
        /// </summary>
        public abstract void m_Open(UInt32 index);
        public abstract void Close();
        public abstract void OneShot();
        public abstract void ContinuousShot();
        public abstract void Stop();
        /// <summary>
        /// GetCurrentImage returns an ImageCam, whereas m_GetLastImageArray returns a plain object.
        /// </summary>
        public abstract ImageCam GetCurrentImage();
        public abstract object m_GetLastImageArray();
        public abstract Boolean ReleaseImage();
        public abstract string GetLastErrorMessage();
        /// <summary>
        /// Takes a Count rather than a camera index.
        /// </summary>
        public abstract void m_SetExternalTriggerMode(int Count, bool TriggerMode);
        public abstract void m_DisableExternalTriggerMode();
        public abstract void m_SetExternalOutputTriggerExposureActive();
        public abstract void m_SetExternalOutputTriggerSoftwareTrigger();
        public abstract void m_SetExternalTriggerOn();
        public abstract void m_SetExternalTriggerOff();

        /// <summary>
        /// Public and writable, with a default of 5; nothing in this class reads it.
        /// </summary>
        public int BufferPurgeMax = 5;

        // The exception log: at the root of drive c: on Windows, in the home folder where there is no drive c:.
        static readonly string ExceptionLogPath = Environment.OSVersion.Platform == PlatformID.Unix
            ? System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "exceptions_log.txt") : "c:\\exceptions_log.txt";

        /// <summary>
        /// This method is used for debugging unexpected exception that can occur.
        /// </summary>
        /// <param name="ExceptionText">text of the exception for identification.</param>
        public void m_WriteException(string ExceptionText)
        {
            // Appends when the file exists and creates it otherwise, so earlier entries are kept.
            // An IO or access error while opening the file reaches the caller, because nothing
            // here catches it.
            if (System.IO.File.Exists(ExceptionLogPath))
            {
                ExceptionLog = new
                    System.IO.StreamWriter(ExceptionLogPath, true);
            }
            else
            {
                ExceptionLog = new
                    System.IO.StreamWriter(ExceptionLogPath);
            }

            // Fields are not zero-padded and each one reads DateTime.Now separately; for example,
            // 9:05:03.007 on 2 March prints as "3-2" order Year-Month-Day then "9:5:3:7".
            ExceptionLog.WriteLine(
               "Exception added : " + System.DateTime.Now.Year + "-" +
               System.DateTime.Now.Month + "-" +
               System.DateTime.Now.Day + " / " +
               System.DateTime.Now.Hour + ":" +
               System.DateTime.Now.Minute + ":" +
               System.DateTime.Now.Second + ":" +
               System.DateTime.Now.Millisecond);

            ExceptionLog.WriteLine(ExceptionText);
            // Closing flushes the text and releases the file, so the next call can open it again.
            ExceptionLog.Close();
        }
        // Define the event handler delegates
        public delegate void GrabTimeOutEventHandler();
        /// <summary>
        /// These delegate types are nested in GenCamera, so code outside it names them as
        /// GenCamera.DeviceOpenedEventHandler and so on.
        /// </summary>
        public delegate void DeviceOpenedEventHandler();
        public delegate void DeviceClosingEventHandler();
        public delegate void DeviceClosedEventHandler();
        public delegate void GrabbingStartedEventHandler();
        public delegate void ImageReadyEventHandler();
        public delegate void GrabbingStoppedEventHandler();
        public delegate void GrabErrorEventHandler();
        public delegate void DeviceRemovedEventHandler();
        public delegate void CamerareadingEventHandler();
        public delegate void CameraDownloadingEventHandler();
        public delegate void MainWindowSaturationEventHandler();
        public delegate void LostFrameEventHandler();
        public delegate void ExceptionEventHandler();
    }


}
