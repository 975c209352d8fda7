/*
 * Drives an ASCOM camera from a DirectShow video capture device through AForge, with all state in
 * static fields shared by every driver instance. SetConnected counts connected instance ids and,
 * on the first one, calls EnsureCameraStarted, which picks a device, starts streaming and reads
 * the exposure and gain ranges while a NewFrame callback keeps the newest frame. StartExposure
 * maps the requested duration through a calibration table to a manual exposure value, waits for
 * the stream to settle, then averages frames for that time into a 16-bit grayscale array served by
 * ImageArray. Calibration tables and the camera choice persist as JSON under local application
 * data.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Exceptions;
using ASCOM.Attributes;
using System.Globalization;
using AForge.Video.DirectShow;

namespace ASCOM.VELLEVAN_CAMERA.Camera
{
    //
    // Most customisation will be in the CameraHardware class, which is shared by all instances of the driver, and which must handle all aspects of communicating with your device.
    //
    [HardwareClass()] // Class attribute flags this as a device hardware class that needs to be disposed by the local server when it exits.
    internal static class CameraHardware
    {
        // Constants used for Profile persistence
        internal const string comPortProfileName = "COM Port";
        internal const string comPortDefault = "COM1";
        /// <summary>
        /// ReadProfile turns the stored trace setting into a bool with Convert.ToBoolean, so the
        /// stored text must be "true" or "false" in any letter case; any other text makes the
        /// static constructor throw.
        /// </summary>
        internal const string traceStateProfileName = "Trace Level";
        internal const string traceStateDefault = "true";

        /// <summary>
        /// Copied from Camera.DriverProgId in the static constructor before ReadProfile runs,
        /// because ReadProfile and WriteProfile use it as the key into the ASCOM profile store;
        /// reading the profile while it is still empty would use the wrong key.
        /// </summary>
        private static string DriverProgId = ""; // ASCOM DeviceID (COM ProgID) for this driver, the value is set by the driver's class initialiser.
        private static string DriverDescription = ""; // The value is set by the driver's class initialiser.
        /// <summary>
        /// Loaded from and saved back to the profile store only; the capture path selects its
        /// device by DirectShow moniker and never opens this port.
        /// </summary>
        internal static string comPort; // COM port name (if required)
        /// <summary>
        /// Derived at the end of every SetConnected call as "uniqueIds is not empty", so it turns
        /// false only when the last connected instance disconnects.
        /// </summary>
        private static bool connectedState; // Local server's connected state
        /// <summary>
        /// Guards the one-off part of InitialiseHardware so that Util, AstroUtils and the
        /// description are created once per process, even though the method itself runs on every
        /// call.
        /// </summary>
        private static bool runOnce = false; // Flag to enable "one-off" activities only to run once.
        internal static Util utilities;
        internal static AstroUtils astroUtilities;
        internal static TraceLogger tl; // Local server's trace logger

        /// <summary>
        /// Connection reference list: the hardware is started when the list goes from empty to one
        /// entry, and the warmup bookkeeping is reset when it becomes empty again. A duplicate
        /// connect or an unknown disconnect is logged and changes nothing.
        /// </summary>
        static List<Guid> uniqueIds = new List<Guid>(); // Variable to hold the device instance ids
        /// <summary>
        /// Fallback frame size used wherever cameraNumX or cameraNumY is not positive, for the
        /// blank image when no frame is captured, and as the marker the NewFrame handler uses to
        /// tell the first real size sync from a later size change.
        /// </summary>
        const int ccdWidth = 1394; // Constants for sensor size, not image size which device can vary.
        const int ccdHeight = 1040;
        /// <summary>
        /// Pixel size in microns reported for every device except the one GetDeviceProfile gives
        /// its own 2.8 micron value; also the default of DeviceProfile.PixelSizeX and PixelSizeY.
        /// </summary>
        const double pixelSize = 6.45; // Microns

        /// <summary>
        /// Start at the sensor constants and are replaced by the real frame size once frames
        /// arrive: the NewFrame handler, SetConnected and StartExposure all overwrite them, so a
        /// value a client sets through NumX lasts only until the next frame of another size.
        /// </summary>
        static int cameraNumX = ccdWidth; // Output image dimensions in binned pixels
        static int cameraNumY = ccdHeight; // Output image dimensions in binned pixels
        static int cameraStartX = 0; // Video sensor start position
        static int cameraStartY = 0; // Video sensor start position
        /// <summary>
        /// Captured in UTC just before the exposure settings are applied and formatted by
        /// LastExposureStartTime; it is written even if the exposure later falls back to a blank
        /// image.
        /// </summary>
        static DateTime exposureStart = DateTime.MinValue; // Exposure start time
        /// <summary>
        /// First set to the requested duration, then replaced with the measured accumulation time
        /// once frame averaging ends, so LastExposureDuration reports time actually spent
        /// collecting frames.
        /// </summary>
        static double cameraLastExposureDuration = 0.0; // Record the last exposure duration
        /// <summary>
        /// Cleared at the very start of StartExposure and set to true on every path that stores an
        /// image, including the blank fallbacks; it stays false only when StartExposure throws on
        /// an invalid argument.
        /// </summary>
        static bool cameraImageReady = false; // Flag to record whether there is a valid image in memory
        /// <summary>
        /// Indexed [x, y] with values 0..65535. StartExposure fills it with a new array on each
        /// exposure instead of writing into the old one, so a reference already handed out by
        /// ImageArray keeps its old contents.
        /// </summary>
        static int[,] cameraImageArray; // Internal memory array of the image pixel data.
        static object[,] cameraImageArrayVariant; // Internal memory array of the image pixel data as variant array. Needed to service the 2D array version of the ImageArrayVariant property
        /// <summary>
        /// Null until EnsureCameraStarted succeeds, and reset to null when a start attempt fails or
        /// Dispose runs; StartExposure only touches hardware exposure and gain while it is set.
        /// </summary>
        private static VideoCaptureDevice videoSource;
        /// <summary>
        /// The one bitmap this class owns for the live stream. The NewFrame handler disposes the
        /// previous one and stores a copy under frameLock; every reader clones it under the same
        /// lock, so no reader keeps using an instance the handler is about to dispose.
        /// </summary>
        private static Bitmap latestFrame;
        /// <summary>
        /// frameLock guards latestFrame only; imageDataLock guards the frame size and the image
        /// arrays. The two are never held together in this code, so their order cannot deadlock.
        /// </summary>
        private static readonly object frameLock = new object();
        private static readonly object imageDataLock = new object();
        /// <summary>
        /// Set only after videoSource.Start() returned without exception and cleared on a failed
        /// start or Dispose; while it is true, EnsureCameraStarted returns right after refreshing
        /// the calibration table.
        /// </summary>
        private static bool cameraStarted = false;
        /// <summary>
        /// Filled by GetCameraPropertyRange after the stream starts. The code treats these values
        /// as base-2 logarithms of seconds: ExposureMin, ExposureMax and
        /// GetMinimumHardwareExposureSeconds turn them into seconds with Math.Pow(2, value), and
        /// StartExposure turns seconds back with Math.Log(seconds, 2).
        /// </summary>
        private static bool exposureCapabilityAvailable = false;
        private static int exposureMin = 0;
        private static int exposureMax = 0;
        private static int exposureStep = 0;
        private static int exposureDefault = 0;
        /// <summary>
        /// Last exposure value and flags read back from the device; StartExposure treats the
        /// hardware exposure as active only when the Manual bit is set in exposureCurrentFlags.
        /// </summary>
        private static int exposureCurrentValue = 0;
        private static CameraControlFlags exposureRangeFlags = CameraControlFlags.None;
        private static CameraControlFlags exposureCurrentFlags = CameraControlFlags.None;
        /// <summary>
        /// Filled by RefreshGainCapability through IAMVideoProcAmp. gainCapabilityAvailable depends
        /// only on the range read, so a device whose current gain cannot be read still counts as
        /// supporting gain.
        /// </summary>
        private static bool gainCapabilityAvailable = false;
        private static int gainMin = 0;
        private static int gainMax = 0;
        private static int gainStep = 0;
        private static int gainDefault = 0;
        private static int gainCurrentValue = 0;
        private static VideoProcAmpFlags gainRangeFlags = VideoProcAmpFlags.None;
        private static VideoProcAmpFlags gainCurrentFlags = VideoProcAmpFlags.None;
        /// <summary>
        /// Folder for the calibration tables under local application data.
        /// defaultPreferredBrandKeyword is a const, so it can be used here even though it is
        /// declared further down; a static readonly field in its place would still be null at this
        /// point.
        /// </summary>
        private static readonly string exposureCalibrationConfigDirectoryPath =
            System.IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                defaultPreferredBrandKeyword,
                "UvcAscomCameraBridge");
        /// <summary>
        /// Exactly one of these names is chosen by GetExposureCalibrationConfigPathForDevice, so
        /// each device class keeps its own editable table and editing one does not affect the
        /// others.
        /// </summary>
        private const string defaultExposureCalibrationFileName = "exposure_calibration.json";
        private const string solsatecCameraExposureCalibrationFileName = "exposure_calibration_SOLSATEC_CAMERA.json";
        private const string solsatecNova200ExposureCalibrationFileName = "exposure_calibration_SOLSATEC_Nova200.json";
        /// <summary>
        /// Used both as the folder name under local application data and as the default device-name
        /// substring that SelectPreferredVideoDevice looks for when camera_selection.json gives no
        /// keyword.
        /// </summary>
        private const string defaultPreferredBrandKeyword = "SOLSATEC";
        private static readonly string cameraSelectionConfigPath =
            System.IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                defaultPreferredBrandKeyword,
                "UvcAscomCameraBridge",
                "camera_selection.json");
        /// <summary>
        /// Serialises loads of the calibration table. ApplyUvcExposureCalibration reads
        /// exposureCalibrationMap without this lock; that works because a load builds a complete
        /// new list and then swaps the reference in one assignment.
        /// </summary>
        private static readonly object exposureCalibrationMapLock = new object();
        /// <summary>
        /// Together with the two fields below, this is the cache key: a load returns early when a
        /// table is loaded for the same file path (case-insensitive) and the same device name
        /// (case-sensitive).
        /// </summary>
        private static bool exposureCalibrationMapLoaded = false;
        /// <summary>
        /// Starts with the generic built-in table so that exposure mapping has data even before the
        /// first load from disk; the field initialiser runs before the static constructor body.
        /// </summary>
        private static List<(double RequestedSeconds, double HardwareSeconds)> exposureCalibrationMap = GetDefaultExposureCalibrationMap();
        private static string loadedExposureCalibrationConfigPath = string.Empty;
        private static string loadedExposureCalibrationDeviceName = string.Empty;
        /// <summary>
        /// Set only after a device has been started successfully, and empty before that. The pixel
        /// size, sensor name, exposure limits and device-family checks in StartExposure all key off
        /// these two strings.
        /// </summary>
        private static string currentSelectedDeviceName = string.Empty;
        private static string currentSelectedDeviceMoniker = string.Empty;
        /// <summary>
        /// Device-family warmup state: the flag says whether the first long settle has been done,
        /// and the nullable holds the last exposure value applied, so StartExposure can tell a
        /// changed setting. Both are cleared on the last disconnect and on Dispose.
        /// </summary>
        private static bool solsatecFirstExposureWarmupDone = false;
        private static int? solsatecCameraLastExposureValue = null;
        /// <summary>
        /// Kept so the same delegate instance can be detached from videoSource.NewFrame when a
        /// start fails or on Dispose; detaching a new lambda instead would leave the old handler
        /// attached.
        /// </summary>
        private static NewFrameEventHandler newFrameHandler = null;
        /// <summary>
        /// Text label for the rule that picked the current device, reset to the first-device
        /// fallback at the start of every selection and written only to the logs.
        /// </summary>
        private static string lastVideoSelectionReason = "FallbackFirstDevice";
        /// <summary>
        /// Both counters are advanced with Interlocked.Increment because the NewFrame callback runs
        /// on the capture thread while StartExposure runs on the caller's thread.
        /// </summary>
        private static long debugFrameCounter = 0;
        private static int debugCaptureSaveCounter = 0;
        /// <summary>
        /// Compile-time switches for extra diagnostics. With all four false, WriteDebugLog returns
        /// at once, no PNG files are written, and the per-device and per-frame logging blocks are
        /// skipped.
        /// </summary>
        private static readonly bool EnableStandaloneDebugLog = false;
        private static readonly bool EnableDebugCapturePng = false;
        private static readonly bool EnableVerboseFrameLog = false;
        private static readonly bool EnableVerboseImageDiagnostics = false;
        /// <summary>
        /// Target of WriteDebugLog, separate from the ASCOM trace log; it lives under a different
        /// subfolder from the calibration files.
        /// </summary>
        private static readonly string debugLogPath =
            System.IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                defaultPreferredBrandKeyword,
                "ASCOMCamera",
                "debug.log");
        private static readonly string debugCaptureDirectoryPath =
            System.IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                defaultPreferredBrandKeyword,
                "ASCOMCamera",
                "captures");

        /// <summary>
        /// Runs once, on first use of the type. tl is created first because ReadProfile sets
        /// tl.Enabled and every LogMessage call writes through tl. Any failure is shown in a
        /// message box and rethrown, and a static constructor that throws leaves the type unusable
        /// for the rest of the process.
        /// </summary>
        static CameraHardware()
        {
            try
            {
                tl = new TraceLogger("", "VELLEVAN CAMERA.Hardware");
                DriverProgId = Camera.DriverProgId;
                ReadProfile();
                LogMessage("CameraHardware", "Static initialiser completed.");
            }
            catch (Exception ex)
            {
                // Logging is wrapped separately because tl itself may be the thing that failed to
                // construct, in which case LogMessage would throw a second exception and hide the
                // first.
                try
                {
                    LogMessage("CameraHardware", $"Initialisation exception: {ex}");
                }
                catch
                {
                }
                MessageBox.Show($"CameraHardware - {ex.Message}\r\n{ex}", "Exception creating " + Camera.DriverProgId, MessageBoxButtons.OK, MessageBoxIcon.Error);
                throw;
            }
        }

        /// <summary>
        /// Loads the generic calibration table on every call, then does the one-off setup on the
        /// first call only. Because the cache key includes the device name, a call here after a
        /// device-specific load makes the generic table active until EnsureCameraStarted or
        /// StartExposure loads the device table again.
        /// </summary>
        internal static void InitialiseHardware()
        {
            LogMessage("InitialiseHardware", "Start.");
            LoadExposureCalibrationMap();

            if (!runOnce)
            {
                LogMessage("InitialiseHardware", "Starting one-off initialisation.");
                DriverDescription = Camera.DriverDescription;
                LogMessage("InitialiseHardware", "ProgID: " + DriverProgId + ", Description: " + DriverDescription);

                // The connection flag is reset only during the one-off setup; later calls leave an
                // existing connection state alone.
                connectedState = false;
                utilities = new Util();
                astroUtilities = new AstroUtils();

                LogMessage("InitialiseHardware", "Completed basic initialisation");
                LogMessage("InitialiseHardware", "One-off initialisation complete.");
                runOnce = true;
            }
        }

        /// <summary>
        /// Refuses to open while connected because the form could change profile values that the
        /// running hardware already uses; the profile is written only when the user confirms with
        /// OK.
        /// </summary>
        public static void SetupDialog()
        {
            if (IsConnected)
            {
                MessageBox.Show("Already connected, just press OK");
                return;
            }

            using (SetupDialogForm setupForm = new SetupDialogForm(tl))
            {
                if (setupForm.ShowDialog() == DialogResult.OK)
                {
                    WriteProfile();
                }
            }
        }

        /// <summary>
        /// A new empty list is returned on each call, so a caller that adds to it changes nothing
        /// in the driver.
        /// </summary>
        public static ArrayList SupportedActions
        {
            get
            {
                LogMessage("SupportedActions Get", "Returning empty ArrayList");
                return new ArrayList();
            }
        }

        /// <summary>
        /// The action name and parameters are logged before the exception so that unsupported calls
        /// from client software show up in the trace.
        /// </summary>
        public static string Action(string actionName, string actionParameters)
        {
            LogMessage("Action", "Action " + actionName + ", parameters " + actionParameters + " is not implemented");
            throw new ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        /// <summary>
        /// CheckConnected runs first, so a disconnected caller gets NotConnectedException rather
        /// than MethodNotImplementedException; the same order holds in CommandBool and
        /// CommandString.
        /// </summary>
        public static void CommandBlind(string command, bool raw)
        {
            CheckConnected("CommandBlind");
            throw new MethodNotImplementedException($"CommandBlind - Command:{command}, Raw: {raw}.");
        }

        public static bool CommandBool(string command, bool raw)
        {
            CheckConnected("CommandBool");
            throw new MethodNotImplementedException($"CommandBool - Command:{command}, Raw: {raw}.");
        }

        public static string CommandString(string command, bool raw)
        {
            CheckConnected("CommandString");
            throw new MethodNotImplementedException($"CommandString - Command:{command}, Raw: {raw}.");
        }

        /// <summary>
        /// Releases everything and resets the hardware state so that a later EnsureCameraStarted
        /// starts from scratch. Every release sits in its own try block, so a failure in one step
        /// does not skip the others, and the method does not throw.
        /// </summary>
        public static void Dispose()
        {
            try
            {
                LogMessage("Dispose", "Disposing of assets and closing down.");
            }
            catch
            {
            }

            try
            {
                // The trace logger is closed first; no LogMessage call follows in this method,
                // because LogMessage dereferences tl and would throw once it is null.
                tl.Enabled = false;
                tl.Dispose();
                tl = null;
            }
            catch
            {
            }

            try
            {
                utilities?.Dispose();
                utilities = null;
            }
            catch
            {
            }

            try
            {
                astroUtilities?.Dispose();
                astroUtilities = null;
            }
            catch
            {
            }

            try
            {
                if (videoSource != null)
                {
                    try
                    {
                        // The frame handler is detached before the stream is stopped, so that no
                        // callback replaces latestFrame while it is being disposed further down.
                        if (newFrameHandler != null)
                        {
                            try { videoSource.NewFrame -= newFrameHandler; } catch { }
                            newFrameHandler = null;
                        }

                        if (videoSource.IsRunning)
                        {
                            // SignalToStop asks the AForge capture thread to end and WaitForStop
                            // blocks until it has; each call is guarded on its own so that a
                            // failed stop request still leads to the wait.
                            try { videoSource.SignalToStop(); } catch { }
                            try { videoSource.WaitForStop(); } catch { }
                        }
                    }
                    catch
                    {
                    }

                    videoSource = null;
                }

                try
                {
                    latestFrame?.Dispose();
                }
                catch
                {
                }

                latestFrame = null;
                cameraStarted = false;
                // Clearing the warmup state makes the next exposure after a restart use the longer
                // first-exposure settle and treat its exposure value as changed.
                solsatecFirstExposureWarmupDone = false;
                solsatecCameraLastExposureValue = null;
                // The exposure and gain ranges are zeroed and marked unavailable, so until the
                // camera is started again, ExposureMin, ExposureMax, GainMin and GainMax report
                // their fallback values.
                exposureCapabilityAvailable = false;
                exposureMin = 0;
                exposureMax = 0;
                exposureStep = 0;
                exposureDefault = 0;
                exposureCurrentValue = 0;
                exposureRangeFlags = CameraControlFlags.None;
                exposureCurrentFlags = CameraControlFlags.None;
                gainCapabilityAvailable = false;
                gainMin = 0;
                gainMax = 0;
                gainStep = 0;
                gainDefault = 0;
                gainCurrentValue = 0;
                gainRangeFlags = VideoProcAmpFlags.None;
                gainCurrentFlags = VideoProcAmpFlags.None;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Reference-counts connections by instance id. Only the first connect touches hardware: it
        /// starts the stream and waits briefly for a frame so that CameraXSize and CameraYSize
        /// report the real frame size. The last disconnect resets only the warmup state; the video
        /// source keeps running until Dispose.
        /// </summary>
        public static void SetConnected(Guid uniqueId, bool newState)
        {
            if (newState)
            {
                if (uniqueIds.Contains(uniqueId))
                {
                    LogMessage("SetConnected", "Ignoring request to connect because the device is already connected.");
                }
                else
                {
                    if (uniqueIds.Count == 0)
                    {
                        LogMessage("SetConnected", "Connecting to hardware.");

                        try
                        {
                            // Start errors are logged and swallowed, so the connection is still
                            // recorded even without a working camera; StartExposure calls
                            // EnsureCameraStarted again and falls back to a blank image if no
                            // frame arrives.
                            EnsureCameraStarted();
                        }
                        catch (Exception ex)
                        {
                            LogMessage("SetConnected", "EnsureCameraStarted during connect threw: " + ex.Message);
                        }

                        bool waitForFirstFrame;
                        lock (frameLock)
                        {
                            waitForFirstFrame = latestFrame == null;
                        }

                        // Polls every 20 ms for up to one second. The elapsed time comes from the
                        // clock, not from a count of sleeps, so oversleeping cannot stretch the
                        // wait; the loop ends early as soon as the capture thread has stored a
                        // frame.
                        int firstFrameWaitMs = 0;
                        if (waitForFirstFrame)
                        {
                            DateTime waitStart = DateTime.UtcNow;
                            LogMessage("SetConnected", "Waiting up to 1000ms for first frame during connect.");

                            while (firstFrameWaitMs < 1000)
                            {
                                Thread.Sleep(20);
                                firstFrameWaitMs = (int)(DateTime.UtcNow - waitStart).TotalMilliseconds;

                                lock (frameLock)
                                {
                                    if (latestFrame != null)
                                    {
                                        break;
                                    }
                                }
                            }
                        }

                        bool hasFrame;
                        int frameWidth = 0;
                        int frameHeight = 0;
                        lock (frameLock)
                        {
                            hasFrame = latestFrame != null;
                            if (hasFrame)
                            {
                                frameWidth = latestFrame.Width;
                                frameHeight = latestFrame.Height;
                            }
                        }

                        // The first frame size wins over the sensor constants; for example, a
                        // 1920x1080 stream sets cameraNumX to 1920 and cameraNumY to 1080 before
                        // any exposure runs.
                        if (hasFrame && frameWidth > 0 && frameHeight > 0)
                        {
                            lock (imageDataLock)
                            {
                                cameraNumX = frameWidth;
                                cameraNumY = frameHeight;
                            }
                            LogMessage("SetConnected", $"Connect stage received first frame after {firstFrameWaitMs}ms, using size {frameWidth}x{frameHeight}.");
                        }
                        else
                        {
                            // On timeout the current size is kept, falling back to the sensor
                            // constants if it is not positive; the timeout in the log is capped at
                            // 1000 ms because the last sleep may overshoot.
                            int keptWidth;
                            int keptHeight;
                            lock (imageDataLock)
                            {
                                keptWidth = cameraNumX > 0 ? cameraNumX : ccdWidth;
                                keptHeight = cameraNumY > 0 ? cameraNumY : ccdHeight;
                            }
                            LogMessage("SetConnected", $"Connect stage timed out waiting for first frame after {Math.Min(firstFrameWaitMs, 1000)}ms, keeping size {keptWidth}x{keptHeight}.");
                        }
                    }
                    else
                    {
                        LogMessage("SetConnected", "Hardware already connected.");
                    }

                    // The id is added whether or not the hardware start succeeded, so a connect
                    // never fails because of the camera.
                    uniqueIds.Add(uniqueId);
                    LogMessage("SetConnected", $"Unique id {uniqueId} added to the connection list.");
                }
            }
            else
            {
                if (!uniqueIds.Contains(uniqueId))
                {
                    LogMessage("SetConnected", "Ignoring request to disconnect because the device is already disconnected.");
                }
                else
                {
                    uniqueIds.Remove(uniqueId);
                    LogMessage("SetConnected", $"Unique id {uniqueId} removed from the connection list.");

                    // Clearing the warmup state here makes the next client session start with the
                    // longer first-exposure settle again.
                    if (uniqueIds.Count == 0)
                    {
                        solsatecFirstExposureWarmupDone = false;
                        solsatecCameraLastExposureValue = null;
                    }
                    else
                    {
                        LogMessage("SetConnected", "Hardware already connected.");
                    }
                }
            }
            connectedState = uniqueIds.Count > 0;

            LogMessage("SetConnected", "Currently connected driver ids:");
            foreach (Guid id in uniqueIds)
            {
                LogMessage("SetConnected", $" ID {id} is connected");
            }
        }

        public static string Description
        {
            get
            {
                LogMessage("Description Get", DriverDescription);
                return DriverDescription;
            }
        }

        /// <summary>
        /// Both version properties read the executing assembly's version and show only major and
        /// minor, for example 1.2 for an assembly version of 1.2.3.4.
        /// </summary>
        public static string DriverInfo
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverInfo = $"Information about the driver itself. Version: {version.Major}.{version.Minor}";
                LogMessage("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }

        public static string DriverVersion
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverVersion = $"{version.Major}.{version.Minor}";
                LogMessage("DriverVersion Get", driverVersion);
                return driverVersion;
            }
        }

        public static short InterfaceVersion
        {
            get
            {
                LogMessage("InterfaceVersion Get", "4");
                return Convert.ToInt16("4");
            }
        }

        public static string Name
        {
            get
            {
                string name = "Short driver name - please customise";
                LogMessage("Name Get", name);
                return name;
            }
        }

        /// <summary>
        /// Loads the generic table: with no name and no moniker, every device check fails, so the
        /// path is exposure_calibration.json and the fallback is the generic built-in list.
        /// </summary>
        private static void LoadExposureCalibrationMap()
        {
            LoadExposureCalibrationMap(null, null);
        }

        /// <summary>
        /// Chooses the table file for the device, returns early when that table is already loaded,
        /// and otherwise reads the file's ExposureCalibrationMap array with regular expressions.
        /// The file is used only when at least one entry is valid and no two entries share a
        /// RequestedSeconds; in every other case, including a missing file or an I/O error, the
        /// built-in table for the device is used.
        /// </summary>
        private static void LoadExposureCalibrationMap(string selectedDeviceName, string selectedDeviceMoniker)
        {
            lock (exposureCalibrationMapLock)
            {
                string deviceName = selectedDeviceName ?? String.Empty;
                string deviceMoniker = selectedDeviceMoniker ?? String.Empty;
                // The file name depends on the device class, for example
                // exposure_calibration_SOLSATEC_Nova200.json for a device whose moniker contains
                // both USB ids, and exposure_calibration.json when no name or moniker is given.
                string calibrationFilePath = GetExposureCalibrationConfigPathForDevice(deviceName, deviceMoniker);

                // Cache hit: the same path and the same device name mean the table in memory
                // already came from this file, so no disk access happens; a different device name
                // forces a reload even when it maps to the same file.
                if (exposureCalibrationMapLoaded &&
                    String.Equals(loadedExposureCalibrationConfigPath, calibrationFilePath, StringComparison.OrdinalIgnoreCase) &&
                    String.Equals(loadedExposureCalibrationDeviceName, deviceName, StringComparison.Ordinal))
                {
                    return;
                }

                // Chosen before any file access, so every failure path below, including the catch
                // block, can fall back to the table that matches the device.
                List<(double RequestedSeconds, double HardwareSeconds)> fallbackMap = GetDefaultExposureCalibrationMapForDevice(deviceName, deviceMoniker);
                List<(double RequestedSeconds, double HardwareSeconds)> selectedMap = fallbackMap;
                bool usingExternalConfig = false;
                bool nova200PlaceholderUsed = false;

                try
                {
                    LogMessage("LoadExposureCalibrationMap", "selectedDeviceName=" + deviceName);
                    LogMessage("LoadExposureCalibrationMap", "selectedDeviceMoniker=" + deviceMoniker);
                    LogMessage(
                        "LoadExposureCalibrationMap",
                        $"calibrationFilePath={calibrationFilePath}");

                    string directoryPath = Path.GetDirectoryName(calibrationFilePath);
                    // The folder is created on demand so that the default file can be written on
                    // the first run.
                    if (!String.IsNullOrEmpty(directoryPath) && !Directory.Exists(directoryPath))
                    {
                        Directory.CreateDirectory(directoryPath);
                        LogMessage(
                            "LoadExposureCalibrationMap",
                            $"Created calibration directory: {directoryPath}");
                    }

                    // A missing file is written out with the built-in values so the user has a
                    // template to edit, but the list in memory stays the built-in one, and
                    // usingExternalConfig stays false.
                    if (!File.Exists(calibrationFilePath))
                    {
                        WriteDefaultExposureCalibrationFile(calibrationFilePath, deviceName, deviceMoniker);
                        LogMessage(
                            "LoadExposureCalibrationMap",
                            "Calibration file not found. Default file created and built-in LUT will be used.");
                    }
                    else
                    {
                        string json = File.ReadAllText(calibrationFilePath);
                        // Takes everything from the key's opening bracket up to the first closing
                        // bracket, so the entries must be flat objects with no arrays inside them.
                        Match exposureCalibrationMapMatch = Regex.Match(
                            json,
                            "\"ExposureCalibrationMap\"\\s*:\\s*\\[(?<entries>.*?)\\]",
                            RegexOptions.Singleline | RegexOptions.CultureInvariant);

                        List<(double RequestedSeconds, double HardwareSeconds)> parsedEntries =
                            new List<(double RequestedSeconds, double HardwareSeconds)>();

                        if (!exposureCalibrationMapMatch.Success)
                        {
                            LogMessage(
                                "LoadExposureCalibrationMap",
                                "External calibration JSON is missing ExposureCalibrationMap. Falling back to built-in LUT.");
                        }
                        else
                        {
                            // Each entry is the text between a brace pair, matched lazily up to
                            // the first closing brace, so fields must be plain numbers and not
                            // nested objects.
                            MatchCollection entryMatches = Regex.Matches(
                                exposureCalibrationMapMatch.Groups["entries"].Value,
                                "\\{(?<entry>.*?)\\}",
                                RegexOptions.Singleline | RegexOptions.CultureInvariant);

                            if (entryMatches.Count == 0)
                            {
                                LogMessage(
                                    "LoadExposureCalibrationMap",
                                    "External calibration JSON is empty or missing valid entry objects. Falling back to built-in LUT.");
                            }
                            else
                            {
                                foreach (Match entryMatch in entryMatches)
                                {
                                    string entryText = entryMatch.Groups["entry"].Value;

                                    // The number pattern accepts an optional minus sign, an
                                    // integer part, optional decimals and an optional exponent,
                                    // for example 0.5, 5e-4 or -1; a value such as .5 or a quoted
                                    // string fails to match, and the entry is skipped.
                                    Match requestedSecondsMatch = Regex.Match(
                                        entryText,
                                        "\"RequestedSeconds\"\\s*:\\s*(?<value>-?\\d+(?:\\.\\d+)?(?:[eE][+-]?\\d+)?)",
                                        RegexOptions.CultureInvariant);
                                    Match hardwareSecondsMatch = Regex.Match(
                                        entryText,
                                        "\"HardwareSeconds\"\\s*:\\s*(?<value>-?\\d+(?:\\.\\d+)?(?:[eE][+-]?\\d+)?)",
                                        RegexOptions.CultureInvariant);

                                    if (!requestedSecondsMatch.Success || !hardwareSecondsMatch.Success)
                                    {
                                        LogMessage(
                                            "LoadExposureCalibrationMap",
                                            "Skipping calibration entry missing RequestedSeconds or HardwareSeconds.");
                                        continue;
                                    }

                                    // Parsing with the invariant culture means a dot is always the
                                    // decimal separator, whatever the Windows regional settings
                                    // are.
                                    if (!Double.TryParse(
                                        requestedSecondsMatch.Groups["value"].Value,
                                        NumberStyles.Float,
                                        CultureInfo.InvariantCulture,
                                        out double requestedSeconds) ||
                                        !Double.TryParse(
                                        hardwareSecondsMatch.Groups["value"].Value,
                                        NumberStyles.Float,
                                        CultureInfo.InvariantCulture,
                                        out double hardwareSeconds))
                                    {
                                        LogMessage(
                                            "LoadExposureCalibrationMap",
                                            "Skipping calibration entry with unparsable numeric value.");
                                        continue;
                                    }

                                    // Both values must be finite and strictly positive; for
                                    // example, an entry with RequestedSeconds 0 or HardwareSeconds
                                    // -0.01 is skipped while the other entries are kept.
                                    if (Double.IsNaN(requestedSeconds) ||
                                        Double.IsInfinity(requestedSeconds) ||
                                        requestedSeconds <= 0.0 ||
                                        Double.IsNaN(hardwareSeconds) ||
                                        Double.IsInfinity(hardwareSeconds) ||
                                        hardwareSeconds <= 0.0)
                                    {
                                        LogMessage(
                                            "LoadExposureCalibrationMap",
                                            $"Skipping invalid calibration entry. RequestedSeconds={requestedSeconds}, HardwareSeconds={hardwareSeconds}");
                                        continue;
                                    }

                                    parsedEntries.Add((requestedSeconds, hardwareSeconds));
                                }

                                if (parsedEntries.Count == 0)
                                {
                                    LogMessage(
                                        "LoadExposureCalibrationMap",
                                        "External calibration JSON contained no valid entries. Falling back to built-in LUT.");
                                }
                                else
                                {
                                    // Sorting makes the file order irrelevant and gives the
                                    // ascending RequestedSeconds order that
                                    // ApplyUvcExposureCalibration relies on for its end clamps and
                                    // its interpolation scan.
                                    parsedEntries.Sort((left, right) => left.RequestedSeconds.CompareTo(right.RequestedSeconds));

                                    // After sorting, equal values sit next to each other, so
                                    // comparing neighbours finds any duplicate; one duplicate
                                    // rejects the whole file, because a single RequestedSeconds
                                    // would otherwise map to two hardware times.
                                    bool hasDuplicateRequestedSeconds = false;
                                    for (int i = 1; i < parsedEntries.Count; i++)
                                    {
                                        if (parsedEntries[i].RequestedSeconds == parsedEntries[i - 1].RequestedSeconds)
                                        {
                                            hasDuplicateRequestedSeconds = true;
                                            LogMessage(
                                                "LoadExposureCalibrationMap",
                                                $"Duplicate RequestedSeconds detected in external calibration JSON: {parsedEntries[i].RequestedSeconds}");
                                            break;
                                        }
                                    }

                                    if (hasDuplicateRequestedSeconds)
                                    {
                                        LogMessage(
                                            "LoadExposureCalibrationMap",
                                            "External calibration JSON contains duplicate RequestedSeconds values. Falling back to built-in LUT.");
                                    }
                                    else
                                    {
                                        selectedMap = parsedEntries;
                                        usingExternalConfig = true;
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any exception, such as an unreadable file or a failed directory creation,
                    // leaves the built-in table for this device in use.
                    selectedMap = fallbackMap;
                    LogMessage(
                        "LoadExposureCalibrationMap",
                        $"Failed to load calibration JSON. Falling back to built-in LUT. {ex}");
                }

                if (IsSolsatecNova200Device(deviceName, deviceMoniker) && !usingExternalConfig)
                {
                    LogMessage("LoadExposureCalibrationMap", "Nova200 built-in LUT with short-exposure entries is active.");
                }

                if (IsSolsatecNova200Device(deviceName, deviceMoniker) && usingExternalConfig && selectedMap.Count > 0)
                {
                    // Because the list is sorted, the first entry holds the shortest requested
                    // time; a file whose shortest entry is 0.01 s or more is kept as it is, and
                    // only a log hint is written.
                    double minRequestedSeconds = selectedMap[0].RequestedSeconds;
                    LogMessage("LoadExposureCalibrationMap", "Nova200 external calibration file detected. minRequestedSeconds=" + minRequestedSeconds.ToString("F6", CultureInfo.InvariantCulture));
                    if (minRequestedSeconds >= 0.01)
                    {
                        LogMessage("LoadExposureCalibrationMap", "Existing Nova200 exposure calibration file does not include short exposure entries. Delete or update exposure_calibration_SOLSATEC_Nova200.json to enable daytime short exposure.");
                    }
                }

                // The new table, path and device name are stored together inside the lock, so the
                // cache check above always compares against the table actually in use.
                exposureCalibrationMap = selectedMap;
                exposureCalibrationMapLoaded = true;
                loadedExposureCalibrationConfigPath = calibrationFilePath;
                loadedExposureCalibrationDeviceName = deviceName;
                LogMessage(
                    "LoadExposureCalibrationMap",
                    $"usingExternalConfig={usingExternalConfig}, usingDefaultConfig={!usingExternalConfig}, nova200PlaceholderUsed={nova200PlaceholderUsed}, mapCount={exposureCalibrationMap.Count}");

                for (int i = 0; i < exposureCalibrationMap.Count; i++)
                {
                    var entry = exposureCalibrationMap[i];
                    LogMessage(
                        "LoadExposureCalibrationMap",
                        $"map[{i}] RequestedSeconds={entry.RequestedSeconds}, HardwareSeconds={entry.HardwareSeconds}");
                }
            }
        }

        /// <summary>
        /// Writes a table in exactly the layout the loader's regular expressions read back: one
        /// flat object per line, a comma after every entry but the last. Errors are only logged, so
        /// a read-only folder leaves the built-in table in memory without an exception.
        /// </summary>
        private static void WriteDefaultExposureCalibrationFile(string path, string selectedDeviceName, string selectedDeviceMoniker = null)
        {
            try
            {
                string directoryPath = Path.GetDirectoryName(path);
                if (!String.IsNullOrEmpty(directoryPath) && !Directory.Exists(directoryPath))
                {
                    Directory.CreateDirectory(directoryPath);
                }

                StringBuilder json = new System.Text.StringBuilder();
                json.AppendLine("{");
                json.AppendLine("  \"ExposureCalibrationMap\": [");

                List<(double RequestedSeconds, double HardwareSeconds)> defaultMap = GetDefaultExposureCalibrationMapForDevice(selectedDeviceName, selectedDeviceMoniker);
                for (int i = 0; i < defaultMap.Count; i++)
                {
                    var entry = defaultMap[i];
                    // The invariant "0.######" format gives at most six decimals and no trailing
                    // zeros, for example 1.00 is written as 1 and 0.000122 as 0.000122, and it
                    // always uses a dot as the decimal separator.
                    string entryJson = String.Format(
                        CultureInfo.InvariantCulture,
                        "    {{ \"RequestedSeconds\": {0:0.######}, \"HardwareSeconds\": {1:0.######} }}",
                        entry.RequestedSeconds,
                        entry.HardwareSeconds);

                    if (i < defaultMap.Count - 1)
                    {
                        entryJson += ",";
                    }

                    json.AppendLine(entryJson);
                }

                json.AppendLine("  ]");
                json.AppendLine("}");

                System.IO.File.WriteAllText(path, json.ToString(), Encoding.UTF8);
                LogMessage("WriteDefaultExposureCalibrationFile", $"Default calibration JSON written to {path}");
            }
            catch (Exception ex)
            {
                LogMessage(
                    "WriteDefaultExposureCalibrationFile",
                    $"Failed to write default calibration JSON to {path}: {ex}");
            }
        }

        private static List<(double RequestedSeconds, double HardwareSeconds)> GetDefaultExposureCalibrationMap()
        {
            // A new list is built on each call, so callers may hold or replace it without
            // affecting another caller's copy.
            return new List<(double RequestedSeconds, double HardwareSeconds)>
            {
                // Generic built-in fallback calibration for UVC cameras without a device-specific LUT.
                (0.01, 0.01),
                (0.02, 0.015),
                (0.10, 0.08),
                (0.20, 0.12),
                (0.50, 0.3),
                (1.00, 0.65)
            };
        }

        /// <summary>
        /// Chooses the built-in table by device: Nova200 is matched by name or by USB VID/PID in
        /// the moniker, SOLSATEC CAMERA by name only, and anything else gets the generic table.
        /// </summary>
        private static List<(double RequestedSeconds, double HardwareSeconds)> GetDefaultExposureCalibrationMapForDevice(string selectedDeviceName, string selectedDeviceMoniker = null)
        {
            // The first test that matches wins, so a device that matches both name checks gets
            // this table; it has entries down to 0.000122 s, so very short requests map to very
            // short hardware times.
            if (IsSolsatecNova200Device(selectedDeviceName, selectedDeviceMoniker))
            {
                return new List<(double RequestedSeconds, double HardwareSeconds)>
                {
                    (0.000122, 0.000122),
                    (0.00025, 0.000244),
                    (0.0005, 0.000488),
                    (0.001, 0.000977),
                    (0.002, 0.001953),
                    (0.005, 0.003906),
                    (0.01, 0.007812),
                    (0.02, 0.015625),
                    (0.05, 0.03125),
                    (0.10, 0.08),
                    (0.20, 0.12),
                    (0.50, 0.3),
                    (1.00, 0.65)
                };
            }

            // Here the hardware time is far shorter than the requested one, for example a 1.00 s
            // request maps to 0.030 s and 0.10 s maps to 0.005 s; StartExposure still collects
            // frames for the full requested time.
            if (IsSolsatecCameraDeviceName(selectedDeviceName))
            {
                return new List<(double RequestedSeconds, double HardwareSeconds)>
                {
                    (0.01, 0.001),
                    (0.02, 0.002),
                    (0.10, 0.005),
                    (0.20, 0.008),
                    (0.50, 0.015),
                    (1.00, 0.030)
                };
            }

            return GetDefaultExposureCalibrationMap();
        }

        /// <summary>
        /// The match is a case-insensitive substring, so a device name that only contains the text,
        /// with other words around it, also matches.
        /// </summary>
        private static bool IsSolsatecNova200DeviceName(string selectedDeviceName)
        {
            return !String.IsNullOrWhiteSpace(selectedDeviceName) &&
                   selectedDeviceName.IndexOf("SOLSATEC Nova200", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>
        /// Upper-cases the moniker with the invariant culture, then requires both USB id
        /// substrings; a null or blank moniker never matches.
        /// </summary>
        private static bool IsSolsatecNova200Moniker(string monikerString)
        {
            if (String.IsNullOrWhiteSpace(monikerString))
            {
                return false;
            }

            string upperMoniker = monikerString.ToUpperInvariant();
            return upperMoniker.Contains("VID_6688") && upperMoniker.Contains("PID_0419");
        }

        /// <summary>
        /// Matches when either the name or the moniker matches, so a renamed device is still
        /// recognised by its USB ids.
        /// </summary>
        private static bool IsSolsatecNova200Device(string selectedDeviceName, string selectedDeviceMoniker)
        {
            return IsSolsatecNova200DeviceName(selectedDeviceName) || IsSolsatecNova200Moniker(selectedDeviceMoniker);
        }

        private static bool IsSolsatecCameraDeviceName(string selectedDeviceName)
        {
            return !String.IsNullOrWhiteSpace(selectedDeviceName) &&
                   selectedDeviceName.IndexOf("SOLSATEC CAMERA", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>
        /// The family is the union of the two device kinds; UsesSolsatecUvcLongExposureBehavior
        /// below returns the same set.
        /// </summary>
        private static bool IsSolsatecUvcCameraFamilyDevice(string deviceName, string deviceMoniker)
        {
            return IsSolsatecCameraDeviceName(deviceName) || IsSolsatecNova200Device(deviceName, deviceMoniker);
        }

        private static bool UsesSolsatecUvcLongExposureBehavior(string deviceName, string deviceMoniker)
        {
            return IsSolsatecUvcCameraFamilyDevice(deviceName, deviceMoniker);
        }

        /// <summary>
        /// Builds a new profile on each call from the name and moniker, with null inputs treated as
        /// empty. The first match wins: the USB-id device gets fixed 2.8 micron pixels and a
        /// 1920x1080 active size, the name-only device gets the default pixel size, and any other
        /// device is named after itself, or after the generic label when its name is blank.
        /// </summary>
        private static DeviceProfile GetDeviceProfile(string deviceName, string deviceMoniker = null)
        {
            string safeDeviceName = deviceName ?? String.Empty;
            string safeDeviceMoniker = deviceMoniker ?? String.Empty;

            if (IsSolsatecNova200Device(safeDeviceName, safeDeviceMoniker))
            {
                return new DeviceProfile
                {
                    ModelName = "SOLSATEC Nova200",
                    SensorName = "Nova200 UVC Sensor",
                    PixelSizeX = 2.8,
                    PixelSizeY = 2.8,
                    ActiveWidth = 1920,
                    ActiveHeight = 1080,
                    Notes = "SOLSATEC Nova200 UVC camera profile, 1920x1080 color sensor, no cooling, no hardware binning."
                };
            }

            if (IsSolsatecCameraDeviceName(safeDeviceName))
            {
                return new DeviceProfile
                {
                    ModelName = "SOLSATEC CAMERA",
                    SensorName = "SOLSATEC CAMERA",
                    PixelSizeX = pixelSize,
                    PixelSizeY = pixelSize,
                    ActiveWidth = null,
                    ActiveHeight = null,
                    Notes = "Legacy/default SOLSATEC CAMERA profile"
                };
            }

            string genericName = String.IsNullOrWhiteSpace(safeDeviceName) ? "Generic UVC Camera" : safeDeviceName;
            return new DeviceProfile
            {
                ModelName = genericName,
                SensorName = genericName,
                PixelSizeX = pixelSize,
                PixelSizeY = pixelSize,
                ActiveWidth = null,
                ActiveHeight = null,
                Notes = "Generic fallback profile"
            };
        }

        /// <summary>
        /// Only the file name varies; for example an unknown webcam gets exposure_calibration.json
        /// in the same folder as the device-specific files.
        /// </summary>
        private static string GetExposureCalibrationConfigPathForDevice(string selectedDeviceName, string selectedDeviceMoniker = null)
        {
            string fileName = defaultExposureCalibrationFileName;
            if (IsSolsatecNova200Device(selectedDeviceName, selectedDeviceMoniker))
            {
                fileName = solsatecNova200ExposureCalibrationFileName;
            }
            else if (IsSolsatecCameraDeviceName(selectedDeviceName))
            {
                fileName = solsatecCameraExposureCalibrationFileName;
            }

            return System.IO.Path.Combine(exposureCalibrationConfigDirectoryPath, fileName);
        }

        /// <summary>
        /// Maps a requested duration to hardware seconds by linear interpolation between the table
        /// points, holding the end values outside the table and capping every result at 1.0 s. With
        /// the generic table, a request of 0.15 s lies halfway between (0.10, 0.08) and (0.20,
        /// 0.12) and gives 0.10 s; 0.005 s gives 0.01 s and 5 s gives 0.65 s.
        /// </summary>
        private static double ApplyUvcExposureCalibration(double requestedDuration)
        {
            // The reference is read once, so a table swapped in by a concurrent load cannot change
            // between the checks and the interpolation below.
            List<(double RequestedSeconds, double HardwareSeconds)> calibrationMap = exposureCalibrationMap;

            if (calibrationMap == null || calibrationMap.Count == 0)
            {
                calibrationMap = GetDefaultExposureCalibrationMap();
            }

            // Below the first calibration point, hold the first calibrated hardware exposure value.
            if (requestedDuration <= calibrationMap[0].RequestedSeconds)
            {
                return Math.Min(1.0, calibrationMap[0].HardwareSeconds);
            }

            // Beyond the last calibration point, hold the last calibrated hardware exposure value.
            int lastIndex = calibrationMap.Count - 1;
            if (requestedDuration >= calibrationMap[lastIndex].RequestedSeconds)
            {
                return Math.Min(1.0, calibrationMap[lastIndex].HardwareSeconds);
            }

            // The end clamps above guarantee that the scan finds a high point at or above the
            // request and that the pair's low point is below it.
            for (int i = 1; i < calibrationMap.Count; i++)
            {
                var low = calibrationMap[i - 1];
                var high = calibrationMap[i];

                if (requestedDuration <= high.RequestedSeconds)
                {
                    double spanSeconds = high.RequestedSeconds - low.RequestedSeconds;
                    // Guards against division by zero if two neighbouring points share a requested
                    // time, returning the upper point's hardware value.
                    if (spanSeconds <= 0.0)
                    {
                        return Math.Min(1.0, high.HardwareSeconds);
                    }

                    double interpolationFraction =
                        (requestedDuration - low.RequestedSeconds) / spanSeconds;

                    double interpolatedHardwareSeconds =
                        low.HardwareSeconds +
                        (high.HardwareSeconds - low.HardwareSeconds) * interpolationFraction;

                    return Math.Min(1.0, interpolatedHardwareSeconds);
                }
            }

            // Fallback, should normally not be reached.
            return Math.Min(1.0, requestedDuration);
        }

        /// <summary>
        /// Converts the device's lowest exposure value from its base-2 form to seconds, for example
        /// an exposureMin of -13 gives about 0.000122 s; with no known range it returns 0.01 s.
        /// </summary>
        private static double GetMinimumHardwareExposureSeconds()
        {
            if (exposureCapabilityAvailable)
            {
                return Math.Pow(2.0, exposureMin);
            }

            return 0.01;
        }

        /// <summary>
        /// Reads the device preference from camera_selection.json, creating the folder and a
        /// default file on first run. Each of the three string properties is optional; a non-blank
        /// file with none of them is treated as invalid. A blank keyword becomes the default
        /// keyword, and any exception returns the defaults.
        /// </summary>
        private static CameraSelectionConfig LoadCameraSelectionConfig()
        {
            CameraSelectionConfig config = new CameraSelectionConfig();
            string path = GetCameraSelectionConfigPath();

            try
            {
                string directoryPath = System.IO.Path.GetDirectoryName(path);
                if (!String.IsNullOrEmpty(directoryPath) && !System.IO.Directory.Exists(directoryPath))
                {
                    System.IO.Directory.CreateDirectory(directoryPath);
                    LogMessage("LoadCameraSelectionConfig", $"Created camera selection directory: {directoryPath}");
                }

                if (!System.IO.File.Exists(path))
                {
                    SaveCameraSelectionConfig(config);
                    LogMessage("LoadCameraSelectionConfig", "camera_selection.json not found. Default file created.");
                    return config;
                }

                string json = System.IO.File.ReadAllText(path);

                bool foundAnyProperty = false;
                string preferredBrandKeyword = ParseJsonStringProperty(json, "PreferredBrandKeyword", ref foundAnyProperty);
                string preferredCameraName = ParseJsonStringProperty(json, "PreferredCameraName", ref foundAnyProperty);
                string preferredCameraMoniker = ParseJsonStringProperty(json, "PreferredCameraMoniker", ref foundAnyProperty);

                // A file holding only whitespace passes this check and returns the defaults,
                // because every property reads as empty.
                if (!foundAnyProperty && !String.IsNullOrWhiteSpace(json))
                {
                    LogMessage("LoadCameraSelectionConfig", "camera_selection.json format is invalid. Falling back to default config.");
                    return config;
                }

                config.PreferredBrandKeyword = String.IsNullOrWhiteSpace(preferredBrandKeyword) ? defaultPreferredBrandKeyword : preferredBrandKeyword;
                config.PreferredCameraName = preferredCameraName ?? String.Empty;
                config.PreferredCameraMoniker = preferredCameraMoniker ?? String.Empty;
                return config;
            }
            catch (Exception ex)
            {
                LogMessage("LoadCameraSelectionConfig", $"Failed to load camera_selection.json. Falling back to default config. {ex}");
                return config;
            }
        }

        /// <summary>
        /// Normalises the settings, so a null or blank keyword and null strings never reach the
        /// file, escapes them and writes a fixed three-property layout that ParseJsonStringProperty
        /// reads back. Errors are only logged.
        /// </summary>
        private static void SaveCameraSelectionConfig(CameraSelectionConfig config)
        {
            try
            {
                CameraSelectionConfig safeConfig = config ?? new CameraSelectionConfig();
                safeConfig.PreferredBrandKeyword = String.IsNullOrWhiteSpace(safeConfig.PreferredBrandKeyword)
                    ? defaultPreferredBrandKeyword
                    : safeConfig.PreferredBrandKeyword;
                safeConfig.PreferredCameraName = safeConfig.PreferredCameraName ?? String.Empty;
                safeConfig.PreferredCameraMoniker = safeConfig.PreferredCameraMoniker ?? String.Empty;

                string path = GetCameraSelectionConfigPath();
                string directoryPath = System.IO.Path.GetDirectoryName(path);
                if (!String.IsNullOrEmpty(directoryPath) && !System.IO.Directory.Exists(directoryPath))
                {
                    System.IO.Directory.CreateDirectory(directoryPath);
                }

                StringBuilder json = new StringBuilder();
                json.AppendLine("{");
                json.AppendLine("  \"PreferredBrandKeyword\": \"" + EscapeJsonString(safeConfig.PreferredBrandKeyword) + "\",");
                json.AppendLine("  \"PreferredCameraName\": \"" + EscapeJsonString(safeConfig.PreferredCameraName) + "\",");
                json.AppendLine("  \"PreferredCameraMoniker\": \"" + EscapeJsonString(safeConfig.PreferredCameraMoniker) + "\"");
                json.AppendLine("}");

                System.IO.File.WriteAllText(path, json.ToString(), Encoding.UTF8);
                LogMessage("SaveCameraSelectionConfig", $"camera_selection.json written to {path}");
            }
            catch (Exception ex)
            {
                LogMessage("SaveCameraSelectionConfig", $"Failed to save camera_selection.json: {ex}");
            }
        }

        private static string GetCameraSelectionConfigPath()
        {
            return cameraSelectionConfigPath;
        }

        /// <summary>
        /// Picks the capture device in this order: a device in the keyword or USB-id group that
        /// IsSolsatecNova200Device accepts; within that group, the saved moniker; the group's first
        /// member; outside any group, the saved moniker, an exact name and then a name substring;
        /// and finally the first device. A null or empty collection gives null.
        /// </summary>
        private static FilterInfo SelectPreferredVideoDevice(FilterInfoCollection videoDevices, CameraSelectionConfig config)
        {
            lastVideoSelectionReason = "FallbackFirstDevice";

            try
            {
                if (videoDevices == null || videoDevices.Count == 0)
                {
                    return null;
                }

                List<FilterInfo> devices = new List<FilterInfo>();
                foreach (FilterInfo device in videoDevices)
                {
                    devices.Add(device);
                }

                CameraSelectionConfig safeConfig = config ?? new CameraSelectionConfig();
                string preferredBrandKeyword = String.IsNullOrWhiteSpace(safeConfig.PreferredBrandKeyword)
                    ? defaultPreferredBrandKeyword
                    : safeConfig.PreferredBrandKeyword.Trim();
                string preferredCameraMoniker = safeConfig.PreferredCameraMoniker ?? String.Empty;
                string preferredCameraName = safeConfig.PreferredCameraName ?? String.Empty;

                List<FilterInfo> brandMatches = new List<FilterInfo>();
                for (int i = 0; i < devices.Count; i++)
                {
                    FilterInfo device = devices[i];
                    // A device joins the group either by containing the brand keyword in its name
                    // or by carrying both USB ids in its moniker, so a device with an unfamiliar
                    // name still joins by its ids.
                    bool nameMatchesBrand = !String.IsNullOrWhiteSpace(device?.Name) &&
                        device.Name.IndexOf(preferredBrandKeyword, StringComparison.OrdinalIgnoreCase) >= 0;
                    bool monikerMatchesNova200 = IsSolsatecNova200Moniker(device?.MonikerString);
                    if (nameMatchesBrand || monikerMatchesNova200)
                    {
                        brandMatches.Add(device);
                    }
                }

                if (brandMatches.Count > 0)
                {
                    // Within the group the USB-id or model-name device takes precedence over the
                    // saved preference, so it is chosen even if camera_selection.json names
                    // another member of the group.
                    for (int i = 0; i < brandMatches.Count; i++)
                    {
                        FilterInfo device = brandMatches[i];
                        if (IsSolsatecNova200Device(device.Name, device.MonikerString))
                        {
                            lastVideoSelectionReason = IsSolsatecNova200DeviceName(device.Name) ? "Nova200NameMatch" : "Nova200VidPidMatch";
                            return device;
                        }
                    }

                    if (!String.IsNullOrWhiteSpace(preferredCameraMoniker))
                    {
                        for (int i = 0; i < brandMatches.Count; i++)
                        {
                            FilterInfo device = brandMatches[i];
                            if (String.Equals(device.MonikerString, preferredCameraMoniker, StringComparison.OrdinalIgnoreCase))
                            {
                                lastVideoSelectionReason = "BrandMonikerMatch";
                                return device;
                            }
                        }
                    }

                    lastVideoSelectionReason = "BrandKeywordMatch";
                    return brandMatches[0];
                }

                // No device matched the group, so the saved moniker is tried first because it
                // identifies one physical device, while names may be shared between identical
                // cameras.
                if (!String.IsNullOrWhiteSpace(preferredCameraMoniker))
                {
                    for (int i = 0; i < devices.Count; i++)
                    {
                        FilterInfo device = devices[i];
                        if (String.Equals(device.MonikerString, preferredCameraMoniker, StringComparison.OrdinalIgnoreCase))
                        {
                            lastVideoSelectionReason = "ConfigMonikerMatch";
                            return device;
                        }
                    }
                }

                if (!String.IsNullOrWhiteSpace(preferredCameraName))
                {
                    for (int i = 0; i < devices.Count; i++)
                    {
                        FilterInfo device = devices[i];
                        if (String.Equals(device.Name, preferredCameraName, StringComparison.OrdinalIgnoreCase))
                        {
                            lastVideoSelectionReason = "ConfigNameMatch";
                            return device;
                        }
                    }

                    // Second pass: the saved name only has to appear within the device name,
                    // ignoring case, for example a saved "USB Camera" matches "USB Camera (2)".
                    for (int i = 0; i < devices.Count; i++)
                    {
                        FilterInfo device = devices[i];
                        if (!String.IsNullOrWhiteSpace(device?.Name) &&
                            device.Name.IndexOf(preferredCameraName, StringComparison.OrdinalIgnoreCase) >= 0)
                        {
                            lastVideoSelectionReason = "ConfigNameMatch";
                            return device;
                        }
                    }
                }

                return devices[0];
            }
            catch (Exception ex)
            {
                // Any exception during matching falls back to the first device instead of leaving
                // the driver without a camera.
                LogMessage("SelectPreferredVideoDevice", $"Device selection failed, falling back to first video device. {ex}");
                lastVideoSelectionReason = "FallbackFirstDevice";
                return videoDevices != null && videoDevices.Count > 0 ? videoDevices[0] : null;
            }
        }

        /// <summary>
        /// Extracts one string property with a regular expression that allows backslash escapes
        /// inside the quotes, then converts the escapes for backslash, quote, CR, LF and tab back
        /// to characters; other escape sequences stay as written. foundAnyProperty is only ever set
        /// to true, so across several calls it records whether any of the properties was present.
        /// </summary>
        private static string ParseJsonStringProperty(string json, string propertyName, ref bool foundAnyProperty)
        {
            if (String.IsNullOrWhiteSpace(json) || String.IsNullOrWhiteSpace(propertyName))
            {
                return String.Empty;
            }

            Match match = Regex.Match(
                json,
                "\"" + Regex.Escape(propertyName) + "\"\\s*:\\s*\"(?<value>(?:\\\\.|[^\\\\\"])*)\"",
                RegexOptions.Singleline | RegexOptions.CultureInvariant);

            if (!match.Success)
            {
                return String.Empty;
            }

            foundAnyProperty = true;
            string value = match.Groups["value"].Value;
            return value.Replace("\\\\", "\\").Replace("\\\"", "\"").Replace("\\r", "\r").Replace("\\n", "\n").Replace("\\t", "\t");
        }

        /// <summary>
        /// Backslashes are doubled first, so the backslashes added in front of quotes and control
        /// characters are not doubled a second time; null or empty input gives an empty string.
        /// </summary>
        private static string EscapeJsonString(string value)
        {
            if (String.IsNullOrEmpty(value))
            {
                return String.Empty;
            }

            return value
                .Replace("\\", "\\\\")
                .Replace("\"", "\\\"")
                .Replace("\r", "\\r")
                .Replace("\n", "\\n")
                .Replace("\t", "\\t");
        }

        /// <summary>
        /// Appends one line stamped with local time to the standalone debug log, creating its
        /// folder on demand. It does nothing while EnableStandaloneDebugLog is false, and write
        /// errors are swallowed so that logging can never break an exposure.
        /// </summary>
        private static void WriteDebugLog(string message)
        {
            if (!EnableStandaloneDebugLog)
            {
                return;
            }

            try
            {
                string logDirectory = System.IO.Path.GetDirectoryName(debugLogPath);

                if (!String.IsNullOrWhiteSpace(logDirectory) && !System.IO.Directory.Exists(logDirectory))
                {
                    System.IO.Directory.CreateDirectory(logDirectory);
                }

                string timestamp = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture);
                System.IO.File.AppendAllText(
                    debugLogPath,
                    $"[{timestamp}] {message}{Environment.NewLine}",
                    Encoding.UTF8);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Sends the same text to the ASCOM trace log and the standalone debug log, the second of
        /// which writes only when enabled.
        /// </summary>
        private static void WriteCombinedLog(string identifier, string message)
        {
            LogMessage(identifier, message);
            WriteDebugLog($"{identifier}: {message}");
        }

        /// <summary>
        /// Samples five fixed [x, y] positions; positions outside the array are reported as
        /// out-of-range, so for a 1394x1040 array the last sample, which needs a 1920x1080 array,
        /// shows out-of-range.
        /// </summary>
        private static string SampleArrayPixels(int[,] imageArray)
        {
            if (imageArray == null)
            {
                return "array=null";
            }

            int width = imageArray.GetLength(0);
            int height = imageArray.GetLength(1);
            return $"dims={width}x{height}, pixel[0,0]={GetPixelSample(imageArray, 0, 0)}, pixel[10,10]={GetPixelSample(imageArray, 10, 10)}, pixel[100,100]={GetPixelSample(imageArray, 100, 100)}, pixel[500,500]={GetPixelSample(imageArray, 500, 500)}, pixel[1919,1079]={GetPixelSample(imageArray, 1919, 1079)}";
        }

        private static string GetPixelSample(int[,] imageArray, int x, int y)
        {
            if (imageArray == null)
            {
                return "null";
            }

            int width = imageArray.GetLength(0);
            int height = imageArray.GetLength(1);
            if (x < 0 || y < 0 || x >= width || y >= height)
            {
                return "out-of-range";
            }

            return imageArray[x, y].ToString(CultureInfo.InvariantCulture);
        }

        private static string DescribeBitmap(Bitmap bitmap)
        {
            if (bitmap == null)
            {
                return "bitmap=null";
            }

            int stride = 0;
            // Reading the stride needs a lock on the bitmap's pixel data, so it is done through
            // TryGetBitmapStride, which unlocks again before returning.
            bool strideAvailable = TryGetBitmapStride(bitmap, out stride);
            return $"bitmap={bitmap.Width}x{bitmap.Height}, pixelFormat={bitmap.PixelFormat}, stride={(strideAvailable ? stride.ToString(CultureInfo.InvariantCulture) : "unavailable")}";
        }

        /// <summary>
        /// Tests each flag bit on its own, because the flags form a bit set and a value may carry
        /// Auto and Manual together.
        /// </summary>
        private static string DescribeExposureFlags(CameraControlFlags flags)
        {
            bool isAuto = (flags & CameraControlFlags.Auto) == CameraControlFlags.Auto;
            bool isManual = (flags & CameraControlFlags.Manual) == CameraControlFlags.Manual;
            return $"flags={flags}, isAuto={isAuto}, isManual={isManual}";
        }

        private static string DescribeGainFlags(VideoProcAmpFlags flags)
        {
            bool isAuto = (flags & VideoProcAmpFlags.Auto) == VideoProcAmpFlags.Auto;
            bool isManual = (flags & VideoProcAmpFlags.Manual) == VideoProcAmpFlags.Manual;
            return $"flags={flags}, isAuto={isAuto}, isManual={isManual}";
        }

        /// <summary>
        /// Locks the whole bitmap read-only in its own pixel format just to read Stride, the byte
        /// length of one row, which is negative for bottom-up bitmaps. The finally block unlocks
        /// whenever the lock succeeded, and any failure returns false instead of throwing.
        /// </summary>
        private static bool TryGetBitmapStride(Bitmap bitmap, out int stride)
        {
            stride = 0;
            if (bitmap == null)
            {
                return false;
            }

            BitmapData bitmapData = null;
            try
            {
                Rectangle bounds = new Rectangle(0, 0, bitmap.Width, bitmap.Height);
                bitmapData = bitmap.LockBits(bounds, ImageLockMode.ReadOnly, bitmap.PixelFormat);
                stride = bitmapData.Stride;
                return true;
            }
            catch
            {
                return false;
            }
            finally
            {
                if (bitmapData != null)
                {
                    try
                    {
                        bitmap.UnlockBits(bitmapData);
                    }
                    catch
                    {
                    }
                }
            }
        }

        /// <summary>
        /// Hands out at most ten debug capture slots per process. The counter is raised with
        /// Interlocked on every call, even past ten, so slot numbers 1 to 10 are each granted once
        /// and every later call gets false.
        /// </summary>
        private static bool TryReserveDebugCaptureSlot(out int captureIndex)
        {
            captureIndex = 0;

            if (!EnableDebugCapturePng)
            {
                return false;
            }

            int nextIndex = System.Threading.Interlocked.Increment(ref debugCaptureSaveCounter);
            if (nextIndex > 10)
            {
                return false;
            }

            captureIndex = nextIndex;
            return true;
        }

        private static void EnsureDebugCaptureDirectoryExists()
        {
            if (!System.IO.Directory.Exists(debugCaptureDirectoryPath))
            {
                System.IO.Directory.CreateDirectory(debugCaptureDirectoryPath);
            }
        }

        /// <summary>
        /// Writes into the debug capture folder and logs success or failure to the standalone debug
        /// log only; errors never propagate to the exposure.
        /// </summary>
        private static void SaveBitmapAsPng(Bitmap bitmap, string fileName)
        {
            if (bitmap == null || String.IsNullOrWhiteSpace(fileName))
            {
                return;
            }

            try
            {
                EnsureDebugCaptureDirectoryExists();

                string filePath = System.IO.Path.Combine(debugCaptureDirectoryPath, fileName);
                bitmap.Save(filePath, ImageFormat.Png);
                WriteDebugLog($"Saved PNG: {filePath}");
            }
            catch (Exception ex)
            {
                WriteDebugLog($"SaveBitmapAsPng failed. fileName={fileName}, exception={ex}");
            }
        }

        /// <summary>
        /// Renders a 16-bit image array as an 8-bit gray PNG. Values are clamped to 0..65535 and
        /// divided by 257, so 65535 gives 255 and 41120 gives 160. The temporary bitmap is disposed
        /// in the finally block even when drawing or saving fails.
        /// </summary>
        private static void SaveImageArrayPreviewPng(int[,] imageArray, string fileName)
        {
            if (imageArray == null || String.IsNullOrWhiteSpace(fileName))
            {
                return;
            }

            Bitmap previewBitmap = null;

            try
            {
                int width = imageArray.GetLength(0);
                int height = imageArray.GetLength(1);
                previewBitmap = new Bitmap(width, height, PixelFormat.Format24bppRgb);

                for (int y = 0; y < height; y++)
                {
                    for (int x = 0; x < width; x++)
                    {
                        int gray16 = imageArray[x, y];
                        if (gray16 < 0) gray16 = 0;
                        if (gray16 > ushort.MaxValue) gray16 = ushort.MaxValue;

                        int gray8 = gray16 / 257;
                        if (gray8 < 0) gray8 = 0;
                        if (gray8 > 255) gray8 = 255;

                        Color outputColor = Color.FromArgb(gray8, gray8, gray8);
                        previewBitmap.SetPixel(x, y, outputColor);
                    }
                }

                SaveBitmapAsPng(previewBitmap, fileName);
            }
            catch (Exception ex)
            {
                WriteDebugLog($"SaveImageArrayPreviewPng failed. fileName={fileName}, exception={ex}");
            }
            finally
            {
                if (previewBitmap != null)
                {
                    try
                    {
                        previewBitmap.Dispose();
                    }
                    catch
                    {
                    }
                }
            }
        }

        private static string SampleBitmapPixels(Bitmap bitmap)
        {
            if (bitmap == null)
            {
                return "bitmap=null";
            }

            return $"pixel[0,0]={GetBitmapPixelSample(bitmap, 0, 0)}, pixel[10,10]={GetBitmapPixelSample(bitmap, 10, 10)}, pixel[100,100]={GetBitmapPixelSample(bitmap, 100, 100)}, pixel[500,500]={GetBitmapPixelSample(bitmap, 500, 500)}, pixel[1919,1079]={GetBitmapPixelSample(bitmap, 1919, 1079)}";
        }

        /// <summary>
        /// Bounds are checked before GetPixel, because GetPixel throws for coordinates outside the
        /// bitmap; other failures are returned as the exception type name.
        /// </summary>
        private static string GetBitmapPixelSample(Bitmap bitmap, int x, int y)
        {
            if (bitmap == null)
            {
                return "null";
            }

            if (x < 0 || y < 0 || x >= bitmap.Width || y >= bitmap.Height)
            {
                return "out-of-range";
            }

            try
            {
                Color color = bitmap.GetPixel(x, y);
                return $"R{color.R}/G{color.G}/B{color.B}";
            }
            catch (Exception ex)
            {
                return "error:" + ex.GetType().Name;
            }
        }

        /// <summary>
        /// Samples every 64th pixel in both directions and weights red, green and blue as the
        /// accumulation loop does. A 1920x1080 frame gives 30 columns by 17 rows, 510 samples.
        /// Values of 250 or more count as white and 5 or less as dark.
        /// </summary>
        private static string GetBitmapSampleStats(Bitmap bitmap)
        {
            if (bitmap == null)
            {
                return "bitmap=null";
            }

            long sampleCount = 0;
            int minGray = 255;
            int maxGray = 0;
            long sumGray = 0;
            long whiteCount = 0;
            long darkCount = 0;

            for (int y = 0; y < bitmap.Height; y += 64)
            {
                for (int x = 0; x < bitmap.Width; x += 64)
                {
                    Color color = bitmap.GetPixel(x, y);
                    int gray = (int)(0.299 * color.R + 0.587 * color.G + 0.114 * color.B);

                    if (gray < minGray) minGray = gray;
                    if (gray > maxGray) maxGray = gray;

                    sumGray += gray;
                    if (gray >= 250) whiteCount++;
                    if (gray <= 5) darkCount++;
                    sampleCount++;
                }
            }

            double avgGray = sampleCount > 0 ? (double)sumGray / sampleCount : 0.0;
            double whiteRatio = sampleCount > 0 ? (double)whiteCount / sampleCount : 0.0;
            double darkRatio = sampleCount > 0 ? (double)darkCount / sampleCount : 0.0;

            return FormattableString.Invariant($"sampleCount={sampleCount}, minGray={minGray}, maxGray={maxGray}, avgGray={avgGray:F3}, gray>=250 ratio={whiteRatio:F6}, gray<=5 ratio={darkRatio:F6}");
        }

        /// <summary>
        /// Same 64-pixel grid as the bitmap statistics, but on the 16-bit scale: 64000 or more
        /// counts as white and 1024 or less as dark. The minimum starts at 65535, so an empty array
        /// reports that value together with zero samples.
        /// </summary>
        private static string GetImageArraySampleStats(int[,] imageArray)
        {
            if (imageArray == null)
            {
                return "array=null";
            }

            long sampleCount = 0;
            int minValue = ushort.MaxValue;
            int maxValue = 0;
            long sumValue = 0;
            long whiteCount = 0;
            long darkCount = 0;
            int width = imageArray.GetLength(0);
            int height = imageArray.GetLength(1);

            for (int y = 0; y < height; y += 64)
            {
                for (int x = 0; x < width; x += 64)
                {
                    int value = imageArray[x, y];
                    if (value < minValue) minValue = value;
                    if (value > maxValue) maxValue = value;

                    sumValue += value;
                    if (value >= 64000) whiteCount++;
                    if (value <= 1024) darkCount++;
                    sampleCount++;
                }
            }

            double avgValue = sampleCount > 0 ? (double)sumValue / sampleCount : 0.0;
            double whiteRatio = sampleCount > 0 ? (double)whiteCount / sampleCount : 0.0;
            double darkRatio = sampleCount > 0 ? (double)darkCount / sampleCount : 0.0;

            return FormattableString.Invariant($"sampleCount={sampleCount}, minValue={minValue}, maxValue={maxValue}, avgValue={avgValue:F3}, value>=64000 ratio={whiteRatio:F6}, value<=1024 ratio={darkRatio:F6}");
        }
        /// <summary>
        /// CanAbortExposure reports false, matching this exception; StartExposure runs to
        /// completion on the calling thread, so there is nothing running to abort.
        /// </summary>
        internal static void AbortExposure()
        {
            LogMessage("AbortExposure", "Not implemented");
            throw new MethodNotImplementedException("AbortExposure");
        }

        internal static short BayerOffsetX
        {
            get
            {
                LogMessage("BayerOffsetX Get", "0");
                return 0;
            }
        }

        internal static short BayerOffsetY
        {
            get
            {
                LogMessage("BayerOffsetY Get", "0");
                return 0;
            }
        }

        /// <summary>
        /// Only unbinned output exists: the getter always reports 1 and the setter rejects any
        /// other value, matching MaxBinX.
        /// </summary>
        internal static short BinX
        {
            get
            {
                LogMessage("BinX Get", "1");
                return 1;
            }
            set
            {
                LogMessage("BinX Set", value.ToString());
                if (value != 1) throw new InvalidValueException("BinX", value.ToString(), "1"); // This is a mono camera
            }
        }

        internal static short BinY
        {
            get
            {
                LogMessage("BinY Get", "1");
                return 1;
            }
            set
            {
                LogMessage("BinY Set", value.ToString());
                if (value != 1) throw new InvalidValueException("BinY", value.ToString(), "1"); // This is a mono camera
            }
        }

        internal static double CCDTemperature
        {
            get
            {
                LogMessage("CCDTemperature Get", "Not implemented");
                throw new PropertyNotImplementedException("CCDTemperature", false);
            }
        }

        /// <summary>
        /// Always reports idle, because StartExposure does all of its waiting and averaging on the
        /// calling thread and returns only when the image is stored.
        /// </summary>
        internal static CameraStates CameraState
        {
            get
            {
                LogMessage("CameraState Get", CameraStates.cameraIdle.ToString());
                return CameraStates.cameraIdle;
            }
        }

        /// <summary>
        /// Reports the last known frame width; only when that is not positive does it fall back to
        /// 1920 for the USB-id device or to the sensor constant, 1394, for any other device.
        /// </summary>
        internal static int CameraXSize
        {
            get
            {
                int value;
                lock (imageDataLock)
                {
                    value = cameraNumX > 0 ? cameraNumX : IsSolsatecNova200Device(currentSelectedDeviceName, currentSelectedDeviceMoniker) ? 1920 : ccdWidth;
                }
                LogMessage("CameraXSize Get", value.ToString());
                return value;
            }
        }

        internal static int CameraYSize
        {
            get
            {
                int value;
                lock (imageDataLock)
                {
                    value = cameraNumY > 0 ? cameraNumY : IsSolsatecNova200Device(currentSelectedDeviceName, currentSelectedDeviceMoniker) ? 1080 : ccdHeight;
                }
                LogMessage("CameraYSize Get", value.ToString());
                return value;
            }
        }

        internal static bool CanAbortExposure
        {
            get
            {
                LogMessage("CanAbortExposure Get", false.ToString());
                return false;
            } // Not implemented
        }

        internal static bool CanAsymmetricBin
        {
            get
            {
                LogMessage("CanAsymmetricBin Get", false.ToString());
                return false;
            }
        }

        internal static bool CanFastReadout
        {
            get
            {
                LogMessage("CanFastReadout Get", false.ToString());
                return false;
            }
        }

        internal static bool CanGetCoolerPower
        {
            get
            {
                LogMessage("CanGetCoolerPower Get", false.ToString());
                return false;
            }
        }

        internal static bool CanPulseGuide
        {
            get
            {
                LogMessage("CanPulseGuide Get", false.ToString());
                return false;
            }
        }

        internal static bool CanSetCCDTemperature
        {
            get
            {
                LogMessage("CanSetCCDTemperature Get", false.ToString());
                return false;
            }
        }

        internal static bool CanStopExposure
        {
            get
            {
                LogMessage("CanStopExposure Get", false.ToString());
                return false;
            } // Not implemented
        }

        internal static bool CoolerOn
        {
            get
            {
                LogMessage("CoolerOn Get", "Not implemented");
                throw new PropertyNotImplementedException("CoolerOn", false);
            }
            set
            {
                LogMessage("CoolerOn Set", "Not implemented");
                throw new PropertyNotImplementedException("CoolerOn", true);
            }
        }

        internal static double CoolerPower
        {
            get
            {
                LogMessage("CoolerPower Get", "Not implemented");
                throw new PropertyNotImplementedException("CoolerPower", false);
            }
        }

        internal static double ElectronsPerADU
        {
            get
            {
                LogMessage("ElectronsPerADU Get", "1.0 (estimated/default)");
                return 1.0;
            }
        }

        /// <summary>
        /// For the SOLSATEC family, 30 s is reported because long exposures come from averaging
        /// frames in software. Other devices report the hardware maximum 2^exposureMax, or 1 s when
        /// no range could be read.
        /// </summary>
        internal static double ExposureMax
        {
            get
            {
                // Names are read through null-coalescing so that the family check below sees empty
                // strings before a device has been selected.
                string selectedDeviceName = currentSelectedDeviceName ?? String.Empty;
                string selectedDeviceMoniker = currentSelectedDeviceMoniker ?? String.Empty;
                bool isSolsatecCameraDevice = IsSolsatecUvcCameraFamilyDevice(selectedDeviceName, selectedDeviceMoniker);

                double hardwareExposureMaxSeconds = exposureCapabilityAvailable
                    ? Math.Pow(2.0, exposureMax)
                    : 1.0;

                // The 30 s limit is returned whatever range the device reports, because for this
                // family StartExposure reaches long durations by averaging frames while the
                // hardware exposure itself stays capped at 1 s.
                if (isSolsatecCameraDevice)
                {
                    string fmt = "selectedDeviceName={0}, selectedDeviceMoniker={1}, isSolsatecUvcCameraFamilyDevice={2}, " +
                                 "returning=30.000000, hardwareExposureMaxSeconds={3}, " +
                                 "exposureMin={4}, exposureMax={5}, capabilityAvailable={6}, " +
                                 "semantics=software multi-frame averaging exposure max, " +
                                 "not hardware single-frame exposure max";
                    LogMessage("ExposureMax Get",
                        string.Format(fmt,
                            selectedDeviceName,
                            selectedDeviceMoniker,
                            isSolsatecCameraDevice,
                            hardwareExposureMaxSeconds.ToString("F6", CultureInfo.InvariantCulture),
                            exposureMin,
                            exposureMax,
                            exposureCapabilityAvailable));
                    return 30.0;
                }

                string stdFmt = "selectedDeviceName={0}, selectedDeviceMoniker={1}, isSolsatecUvcCameraFamilyDevice={2}, " +
                                "returning={3}, exposureMin={4}, exposureMax={5}, " +
                                "capabilityAvailable={6}, semantics=hardware exposure max";
                LogMessage("ExposureMax Get",
                    string.Format(stdFmt,
                        selectedDeviceName,
                        selectedDeviceMoniker,
                        isSolsatecCameraDevice,
                        hardwareExposureMaxSeconds.ToString("F6", CultureInfo.InvariantCulture),
                        exposureMin,
                        exposureMax,
                        exposureCapabilityAvailable));
                return hardwareExposureMaxSeconds;
            }
        }

        internal static double ExposureMin
        {
            get
            {
                // Converts the device minimum from base 2 to seconds, for example -11 gives
                // 0.000488 s; without a known range it reports 0.0001 s, while StartExposure then
                // uses 0.01 s as its floor.
                double value = exposureCapabilityAvailable ? Math.Pow(2.0, exposureMin) : 0.0001;
                LogMessage("ExposureMin Get", $"value={value.ToString("F6", CultureInfo.InvariantCulture)}, exposureMin={exposureMin}, exposureMax={exposureMax}, capabilityAvailable={exposureCapabilityAvailable}");
                return value;
            }
        }

        internal static double ExposureResolution
        {
            get
            {
                LogMessage("ExposureResolution Get", "Not implemented");
                throw new PropertyNotImplementedException("ExposureResolution", false);
            }
        }

        internal static bool FastReadout
        {
            get
            {
                LogMessage("FastReadout Get", "Not implemented");
                throw new PropertyNotImplementedException("FastReadout", false);
            }
            set
            {
                LogMessage("FastReadout Set", "Not implemented");
                throw new PropertyNotImplementedException("FastReadout", true);
            }
        }

        internal static double FullWellCapacity
        {
            get
            {
                LogMessage("FullWellCapacity Get", "Not implemented");
                throw new PropertyNotImplementedException("FullWellCapacity", false);
            }
        }

        /// <summary>
        /// The getter returns the cached gain, which the setter, RefreshGainCapability and the
        /// readback in StartExposure update. When gain is supported, StartExposure sets the device
        /// default gain again on each exposure, so a value set here lasts only until the next
        /// exposure.
        /// </summary>
        internal static short Gain
        {
            get
            {
                short value = gainCapabilityAvailable ? (short)gainCurrentValue : (short)0;
                LogMessage("Gain Get", $"value={value}, capabilityAvailable={gainCapabilityAvailable}");
                return value;
            }
            set
            {
                if (!gainCapabilityAvailable)
                {
                    // With no gain support, 0 and -1 are accepted silently so that clients sending
                    // a neutral value do not fail; any other value is rejected.
                    if (value == 0 || value == -1)
                    {
                        LogMessage("Gain Set", $"ignored because gain unsupported. value={value}, capabilityAvailable={gainCapabilityAvailable}");
                        return;
                    }

                    LogMessage("Gain Set", $"ignored because gain unsupported. value={value}, capabilityAvailable={gainCapabilityAvailable}");
                    throw new InvalidValueException("Gain", value.ToString(CultureInfo.InvariantCulture), "0 or -1 when gain is unsupported");
                }

                if (value < gainMin || value > gainMax)
                {
                    throw new InvalidValueException("Gain", value.ToString(CultureInfo.InvariantCulture), $"{gainMin} to {gainMax}");
                }

                if (!TryGetVideoProcAmp(out IAMVideoProcAmp videoProcAmp))
                {
                    LogMessage("Gain Set", $"ignored because gain interface is unavailable. value={value}, capabilityAvailable={gainCapabilityAvailable}");
                    throw new ASCOM.PropertyNotImplementedException("Gain", true);
                }

                // IAMVideoProcAmp.Set returns a COM HRESULT, and any value of zero or above means
                // success; the cache is updated only after the device accepted the value.
                bool setOk = videoProcAmp.Set(VideoProcAmpProperty.Gain, value, VideoProcAmpFlags.Manual) >= 0;
                if (!setOk)
                {
                    LogMessage("Gain Set", $"failed to set gain. value={value}, capabilityAvailable={gainCapabilityAvailable}");
                    throw new InvalidOperationException("Failed to set UVC gain.");
                }

                gainCurrentValue = value;
                gainCurrentFlags = VideoProcAmpFlags.Manual;
                LogMessage("Gain Set", $"value={value}, capabilityAvailable={gainCapabilityAvailable}, setOk={setOk}");
            }
        }

        /// <summary>
        /// Both limits fall back to 0 without gain support and are cast to short, so a device range
        /// that does not fit in 16 bits would be truncated by the cast.
        /// </summary>
        internal static short GainMax
        {
            get
            {
                short value = gainCapabilityAvailable ? (short)gainMax : (short)0;
                LogMessage("GainMax Get", $"value={value}, capabilityAvailable={gainCapabilityAvailable}");
                return value;
            }
        }

        internal static short GainMin
        {
            get
            {
                short value = gainCapabilityAvailable ? (short)gainMin : (short)0;
                LogMessage("GainMin Get", $"value={value}, capabilityAvailable={gainCapabilityAvailable}");
                return value;
            }
        }

        /// <summary>
        /// The list is always empty, whether or not the device supports gain, so clients have to
        /// use the numeric Gain, GainMin and GainMax values.
        /// </summary>
        internal static ArrayList Gains
        {
            get
            {
                ArrayList gainNames = new ArrayList();
                LogMessage("Gains Get", $"count={gainNames.Count}, capabilityAvailable={gainCapabilityAvailable}");
                return gainNames;
            }
        }

        internal static bool HasShutter
        {
            get
            {
                LogMessage("HasShutter Get", false.ToString());
                return false;
            }
        }

        internal static double HeatSinkTemperature
        {
            get
            {
                LogMessage("HeatSinkTemperature Get", "Not implemented");
                throw new PropertyNotImplementedException("HeatSinkTemperature", false);
            }
        }

        /// <summary>
        /// Returns the stored array itself, not a copy, under imageDataLock. If an image is marked
        /// ready but no array exists, a zeroed array of the current frame size, or the sensor
        /// constants, is created and kept so later calls return the same buffer.
        /// </summary>
        internal static object ImageArray
        {
            get
            {
                try
                {
                    lock (imageDataLock)
                    {
                        if (!cameraImageReady)
                        {
                            WriteCombinedLog("ImageArray Get", "Throwing InvalidOperationException because of a call to ImageArray before the first image has been taken!");
                            throw new InvalidOperationException("Call to ImageArray before the first image has been taken!");
                        }
                        if (cameraImageArray == null)
                        {
                            WriteDebugLog("ImageArray requested but imageArray was null; allocating zeroed fallback buffer.");
                            int safeWidth = cameraNumX > 0 ? cameraNumX : ccdWidth;
                            int safeHeight = cameraNumY > 0 ? cameraNumY : ccdHeight;
                            cameraImageArray = new int[safeWidth, safeHeight];
                        }
                        if (EnableVerboseImageDiagnostics)
                        {
                            WriteDebugLog("ImageArray returning. " + SampleArrayPixels(cameraImageArray));
                        }
                        return cameraImageArray;
                    }
                }
                catch (Exception ex)
                {
                    WriteDebugLog($"ImageArray exception: {ex}");
                    throw;
                }
            }
        }

        internal static object ImageArrayVariant
        {
            get
            {
                if (!cameraImageReady)
                {
                    LogMessage("ImageArrayVariant Get", "Throwing InvalidOperationException because of a call to ImageArrayVariant before the first image has been taken!");
                    throw new InvalidOperationException("Call to ImageArrayVariant before the first image has been taken!");
                }

                // StartExposure normally fills the variant array together with the image array, so
                // this conversion only runs when the variant array is null; it then copies every
                // pixel, boxing each value.
                if (cameraImageArrayVariant == null)
                {
                    // Need to generate the variant array
                    cameraImageArrayVariant = new object[cameraNumX, cameraNumY];
                    for (int j = 0; j < cameraImageArray.GetLength(1); j++)
                    {
                        for (int i = 0; i < cameraImageArray.GetLength(0); i++)
                        {
                            cameraImageArrayVariant[i, j] = cameraImageArray[i, j];
                        }
                    }
                }

                return cameraImageArrayVariant;
            }
        }

        internal static bool ImageReady
        {
            get
            {
                LogMessage("ImageReady Get", cameraImageReady.ToString());
                return cameraImageReady;
            }
        }

        internal static bool IsPulseGuiding
        {
            get
            {
                LogMessage("IsPulseGuiding Get", "Not implemented");
                throw new PropertyNotImplementedException("IsPulseGuiding", false);
            }
        }

        /// <summary>
        /// Returns the measured averaging time rather than the requested one, so a 0.5 s request
        /// usually reports slightly more, by up to one polling interval, and a 0 s request reports
        /// about the 0.05 s default window.
        /// </summary>
        internal static double LastExposureDuration
        {
            get
            {
                if (!cameraImageReady)
                {
                    LogMessage("LastExposureDuration Get", "Throwing InvalidOperationException because of a call to LastExposureDuration before the first image has been taken!");
                    throw new InvalidOperationException("Call to LastExposureDuration before the first image has been taken!");
                }

                LogMessage("LastExposureDuration Get", cameraLastExposureDuration.ToString());
                return cameraLastExposureDuration;
            }
        }

        internal static string LastExposureStartTime
        {
            get
            {
                if (!cameraImageReady)
                {
                    LogMessage("LastExposureStartTime Get", "Throwing InvalidOperationException because of a call to LastExposureStartTime before the first image has been taken!");
                    throw new InvalidOperationException("Call to LastExposureStartTime before the first image has been taken!");
                }

                // exposureStart holds UTC, and the text has second resolution with no time-zone
                // suffix and no fractional seconds.
                string exposureStartString = (exposureStart.ToString("yyyy-MM-ddTHH:mm:ss"));
                LogMessage("LastExposureStartTime Get", exposureStartString.ToString());
                return exposureStartString;
            }
        }

        /// <summary>
        /// 65535 is the largest value StartExposure writes, because it scales 8-bit gray by 257 and
        /// 255 times 257 is 65535.
        /// </summary>
        internal static int MaxADU
        {
            get
            {
                LogMessage("MaxADU Get", "65535"); return 65535;
            }
        }

        internal static short MaxBinX
        {
            get
            {
                LogMessage("MaxBinX Get", "1");
                return 1;
            }
        }

        internal static short MaxBinY
        {
            get
            {
                LogMessage("MaxBinY Get", "1");
                return 1;
            }
        }

        internal static int NumX
        {
            get
            {
                LogMessage("NumX Get", cameraNumX.ToString());
                return cameraNumX;
            }
            // Stored without validation; StartExposure uses this size only for blank fallback
            // images, and a real exposure stores the frame's own width here.
            set
            {
                cameraNumX = value;
                LogMessage("NumX set", value.ToString());
            }
        }

        internal static int NumY
        {
            get
            {
                LogMessage("NumY Get", cameraNumY.ToString());
                return cameraNumY;
            }
            set
            {
                cameraNumY = value;
                LogMessage("NumY set", value.ToString());
            }
        }

        internal static int Offset
        {
            get
            {
                LogMessage("Offset Get", "0");
                return 0;
            }
            // Offset cannot be changed: 0 and -1 are accepted silently and any other value throws,
            // matching OffsetMin and OffsetMax of 0.
            set
            {
                if (value == 0 || value == -1)
                {
                    LogMessage("Offset Set", $"ignored. value={value}");
                    return;
                }
                LogMessage("Offset Set", $"ignored. value={value}");
                throw new InvalidValueException("Offset", value.ToString(CultureInfo.InvariantCulture), "0 or -1");
            }
        }

        internal static int OffsetMax
        {
            get
            {
                LogMessage("OffsetMax Get", "0");
                return 0;
            }
        }

        internal static int OffsetMin
        {
            get
            {
                LogMessage("OffsetMin Get", "0");
                return 0;
            }
        }

        internal static ArrayList Offsets
        {
            get
            {
                ArrayList offsetValues = new ArrayList();
                LogMessage("Offsets Get", $"count={offsetValues.Count}");
                return offsetValues;
            }
        }

        internal static short PercentCompleted
        {
            get
            {
                LogMessage("PercentCompleted Get", "Not implemented");
                throw new PropertyNotImplementedException("PercentCompleted", false);
            }
        }

        internal static double PixelSizeX
        {
            get
            {
                // The pixel size follows the device that is currently selected, for example 2.8
                // microns for the device matched by USB ids and 6.45 microns for any other device
                // or before a device is started.
                DeviceProfile profile = GetDeviceProfile(currentSelectedDeviceName, currentSelectedDeviceMoniker);
                double value = profile != null && profile.PixelSizeX > 0.0 ? profile.PixelSizeX : pixelSize;
                LogMessage("PixelSizeX Get", value.ToString(CultureInfo.InvariantCulture));
                return value;
            }
        }

        internal static double PixelSizeY
        {
            get
            {
                DeviceProfile profile = GetDeviceProfile(currentSelectedDeviceName, currentSelectedDeviceMoniker);
                double value = profile != null && profile.PixelSizeY > 0.0 ? profile.PixelSizeY : pixelSize;
                LogMessage("PixelSizeY Get", value.ToString(CultureInfo.InvariantCulture));
                return value;
            }
        }

        internal static void PulseGuide(GuideDirections Direction, int Duration)
        {
            LogMessage("PulseGuide", "Not implemented");
            throw new ASCOM.MethodNotImplementedException("PulseGuide");
        }

        internal static short ReadoutMode
        {
            get
            {
                LogMessage("ReadoutMode Get", "0");
                return 0;
            } // One mode only
            // Only readout mode 0 exists, matching the single "Default" entry in ReadoutModes.
            set
            {
                LogMessage("ReadoutMode Set", value.ToString());
                if (value != 0) throw new InvalidValueException("ReadoutMode", value.ToString(), "0"); // Only one mode
            }
        }

        internal static ArrayList ReadoutModes
        {
            get
            {
                ArrayList readoutModes = new ArrayList();
                readoutModes.Add("Default");
                LogMessage("ReadoutModes Get", "Default");

                return readoutModes;
            } // Only one mode, the default
        }

        internal static string SensorName
        {
            get
            {
                // A blank profile sensor name falls back to the generic label, so the property
                // never returns null or an empty string.
                DeviceProfile profile = GetDeviceProfile(currentSelectedDeviceName, currentSelectedDeviceMoniker);
                string sensorName = String.IsNullOrWhiteSpace(profile?.SensorName) ? "Generic UVC Camera" : profile.SensorName;

                LogMessage("SensorName Get", sensorName);
                return sensorName;
            }
        }

        internal static SensorType SensorType
        {
            get
            {
                // Averaging reduces each pixel's red, green and blue to one gray value, so the
                // image delivered is monochrome even when the sensor is a colour one, and
                // BayerOffsetX and BayerOffsetY are reported as 0.
                LogMessage("SensorType Get", "Monochrome. Physical sensor may be color Bayer, ASCOM output is monochrome grayscale.");
                return SensorType.Monochrome;
            } // Output is always monochrome grayscale
        }

        internal static double SetCCDTemperature
        {
            get
            {
                LogMessage("SetCCDTemperature Get", "Not implemented");
                throw new PropertyNotImplementedException("SetCCDTemperature", false);
            }
            set
            {
                LogMessage("SetCCDTemperature Set", "Not implemented");
                throw new PropertyNotImplementedException("SetCCDTemperature", true);
            }
        }

        /// <summary>
        /// Takes a whole exposure synchronously: starts the camera if needed, maps the duration to
        /// a manual hardware exposure and gain, waits and discards frames so the new setting takes
        /// effect, then averages live frames for the requested time into a 16-bit array. If no
        /// frame is captured or averaging throws, a zeroed image is stored instead, so ImageReady
        /// is true after any exposure that got past argument validation.
        /// </summary>
        internal static void StartExposure(double Duration, bool Light)
        {
            WriteDebugLog($"StartExposure called: duration={Duration.ToString("F6", CultureInfo.InvariantCulture)}, light={Light}");
            try
            {
                // A start failure is only logged; the exposure goes on, and with no frames
                // arriving it ends with a blank image rather than an exception.
                EnsureCameraStarted();
            }
            catch (Exception ex)
            {
                LogMessage("StartExposure", "EnsureCameraStarted threw: " + ex.Message);
            }

            // The previous image is dropped before the arguments are checked, so even a rejected
            // call leaves ImageReady false and no stale image readable.
            lock (imageDataLock)
            {
                cameraImageReady = false;
                cameraImageArray = null;
                cameraImageArrayVariant = null;
            }

            // Only negative durations are rejected; zero is allowed and becomes the 0.05 s default
            // window below.
            if (Duration < 0.0)
            {
                throw new InvalidValueException("StartExposure", Duration.ToString(), "0.0 upwards");
            }

            // The subframe origin is checked against the sensor constants only, for example StartX
            // 1395 is rejected while 1394 passes.
            if (cameraStartX > ccdWidth)
            {
                throw new InvalidValueException("StartExposure", cameraStartX.ToString(), ccdWidth.ToString()); // Complain about invalid values
            }
            if (cameraStartY > ccdHeight)
            {
                throw new InvalidValueException("StartExposure", cameraStartY.ToString(), ccdHeight.ToString());// Complain about invalid values
            }

            int outputWidth;
            int outputHeight;

            // This size is used only for the blank fallback images; a real exposure takes its size
            // from the first frame it averages.
            lock (imageDataLock)
            {
                outputWidth = cameraNumX > 0 ? cameraNumX : ccdWidth;
                outputHeight = cameraNumY > 0 ? cameraNumY : ccdHeight;
            }

            // A zero duration becomes 0.05 s, so the averaging window and the hardware mapping
            // always work on a positive time.
            double requestedDurationSeconds = Duration > 0.0 ? Duration : 0.05;
            exposureStart = DateTime.UtcNow;
            cameraLastExposureDuration = requestedDurationSeconds;
            LogMessage("StartExposure", $"Requested exposure duration={Duration:F3}s, effective wait={requestedDurationSeconds:F3}s, Light={Light}");

            // The locals below start in the software-only state, with no hardware exposure and the
            // brightness boost enabled; the hardware branch overwrites them, and the diagnostics
            // after the capture read them on every path.
            bool hardwareExposureActive = false;
            bool softwareExposureBoost = true;
            int mappedExposureValue = 0;
            int finalGainValue = 0;
            bool solsatecPostSetSettled = false;
            int warmupDiscardedFrameCount = 0;
            bool exposureWarmupDone = false;
            int exposureCalibrationSettleMs = 0;
            int exposureCalibrationDiscardFrames = 1;
            int exposureSettleMs = 0;
            int exposureDiscardFrames = 1;
            double minimumHardwareExposureSeconds = 0.01;
            double calibratedHardwareExposureSecondsBeforeClamp = requestedDurationSeconds;
            double calibratedHardwareExposureSecondsAfterClamp = requestedDurationSeconds;
            double calibratedRawValue = 0.0;
            bool setExposureOk = false;
            bool readbackOk = false;
            int readbackValue = 0;
            CameraControlFlags readbackFlags = CameraControlFlags.None;
            bool postCaptureReadbackOk = false;
            int postCaptureExposureValue = 0;
            CameraControlFlags postCaptureExposureFlags = CameraControlFlags.None;
            string selectedDeviceName = currentSelectedDeviceName ?? String.Empty;
            string selectedDeviceMoniker = currentSelectedDeviceMoniker ?? String.Empty;
            bool isNova200Device = IsSolsatecNova200Device(selectedDeviceName, selectedDeviceMoniker);
            bool isSolsatecCameraDevice = IsSolsatecUvcCameraFamilyDevice(selectedDeviceName, selectedDeviceMoniker);
            bool usesLongExposureBehavior = UsesSolsatecUvcLongExposureBehavior(selectedDeviceName, selectedDeviceMoniker);
            int? previousSolsatecCameraExposureValue = solsatecCameraLastExposureValue;
            bool attemptedSetUvcExposure = false;
            bool attemptedSetUvcGain = false;
            bool setGainOk = false;
            bool gainReadbackOk = false;
            int readbackGainValue = 0;
            VideoProcAmpFlags readbackGainFlags = VideoProcAmpFlags.None;

            // The table for the selected device is reloaded, usually a cache hit; before any
            // device has been selected, the table already in memory is kept.
            if (!String.IsNullOrWhiteSpace(selectedDeviceName) || !String.IsNullOrWhiteSpace(selectedDeviceMoniker))
            {
                LoadExposureCalibrationMap(selectedDeviceName, selectedDeviceMoniker);
            }

            WriteDebugLog($"StartExposure device state: selectedDeviceName={selectedDeviceName}, selectedDeviceMoniker={selectedDeviceMoniker}, isNova200={isNova200Device}, exposureSecondsRaw={Duration.ToString("F6", CultureInfo.InvariantCulture)}");
            LogMessage("StartExposure", "Active exposure calibration file path=" + loadedExposureCalibrationConfigPath + ", selectedDeviceName=" + selectedDeviceName + ", selectedDeviceMoniker=" + selectedDeviceMoniker);
            LogMessage("StartExposure", $"Device family classification. isNova200={isNova200Device}, isSolsatecUvcCameraFamilyDevice={isSolsatecCameraDevice}, usesSolsatecUvcLongExposureBehavior={usesLongExposureBehavior}");
            LogMessage("StartExposure", $"Warmup state before exposure. usesSolsatecUvcLongExposureBehavior={usesLongExposureBehavior}, solsatecCameraFirstExposureWarmupDone={solsatecFirstExposureWarmupDone}");
            LogMessage("StartExposure", "SOLSATEC UVC long exposure auxiliary behavior applies to SOLSATEC CAMERA and SOLSATEC Nova200.");

            try
            {
                // Hardware control is attempted only when a stream exists and its exposure range
                // was read, because the range bounds the value written below.
                if (videoSource != null && exposureCapabilityAvailable)
                {
                    attemptedSetUvcExposure = true;
                    minimumHardwareExposureSeconds = GetMinimumHardwareExposureSeconds();
                    // Worked example with the generic table and a range of -13 to -1: a 0.15 s
                    // request maps to 0.10 s, passes the floor of about 0.000122 s and the 1 s
                    // cap, log2(0.10) is -3.32, which rounds to -3, so the device gets -3, that is
                    // 0.125 s.
                    calibratedHardwareExposureSecondsBeforeClamp = ApplyUvcExposureCalibration(requestedDurationSeconds);
                    calibratedHardwareExposureSecondsAfterClamp = Math.Max(
                        calibratedHardwareExposureSecondsBeforeClamp,
                        minimumHardwareExposureSeconds);
                    calibratedHardwareExposureSecondsAfterClamp = Math.Min(
                        calibratedHardwareExposureSecondsAfterClamp,
                        1.0);
                    double clampedHardwareExposureSeconds = calibratedHardwareExposureSecondsAfterClamp;
                    double rawValue = Math.Log(clampedHardwareExposureSeconds, 2.0);
                    calibratedRawValue = rawValue;
                    int clampedExposureValue = (int)Math.Round(rawValue);
                    clampedExposureValue = Math.Max(exposureMin, Math.Min(exposureMax, clampedExposureValue));
                    mappedExposureValue = clampedExposureValue;

                    // Use the device default gain, in manual mode.
                    finalGainValue = gainDefault;
                    if (gainCapabilityAvailable)
                    {
                        // A default gain outside the range is replaced by the minimum for the
                        // USB-id device and by the midpoint for others, for example 127 for a
                        // range of 0 to 255. With a step, the value is then snapped down: range 0
                        // to 100, step 3 and default 50 give 48.
                        int midGainValue = gainMin + ((gainMax - gainMin) / 2);
                        if (finalGainValue < gainMin || finalGainValue > gainMax)
                        {
                            finalGainValue = isNova200Device ? gainMin : midGainValue;
                        }

                        if (gainStep > 0)
                        {
                            finalGainValue = gainMin + (((finalGainValue - gainMin) / gainStep) * gainStep);
                        }

                        finalGainValue = Math.Max(gainMin, Math.Min(gainMax, finalGainValue));
                    }

                    // AForge's SetCameraProperty returns false instead of throwing when the device
                    // rejects the value; the Manual flag turns off the device's automatic
                    // exposure.
                    setExposureOk = videoSource.SetCameraProperty(
                        CameraControlProperty.Exposure,
                        clampedExposureValue,
                        CameraControlFlags.Manual);

                    if (gainCapabilityAvailable && TryGetVideoProcAmp(out IAMVideoProcAmp gainInterface))
                    {
                        attemptedSetUvcGain = true;
                        setGainOk = gainInterface.Set(VideoProcAmpProperty.Gain, finalGainValue, VideoProcAmpFlags.Manual) >= 0;
                    }

                    readbackOk = videoSource.GetCameraProperty(
                        CameraControlProperty.Exposure,
                        out readbackValue,
                        out readbackFlags);

                    // Gain is read back even when it was not written, so the cached gain and its
                    // flags reflect the device whenever the interface exists.
                    if (TryGetVideoProcAmp(out IAMVideoProcAmp gainReadbackInterface))
                    {
                        gainReadbackOk = gainReadbackInterface.Get(VideoProcAmpProperty.Gain, out readbackGainValue, out readbackGainFlags) >= 0;
                    }

                    // The cache is updated only on a successful readback; otherwise it keeps the
                    // values read at start-up or by the previous exposure.
                    if (readbackOk)
                    {
                        exposureCurrentValue = readbackValue;
                        exposureCurrentFlags = readbackFlags;
                    }

                    if (gainReadbackOk)
                    {
                        gainCurrentValue = readbackGainValue;
                        gainCurrentFlags = readbackGainFlags;
                    }

                    // Hardware exposure counts as active only when the write succeeded and the
                    // cached flags show Manual; a device that accepts the value but stays in
                    // automatic mode therefore gets the software brightness boost instead.
                    hardwareExposureActive =
                        setExposureOk &&
                        ((int)exposureCurrentFlags & (int)CameraControlFlags.Manual) == (int)CameraControlFlags.Manual;
                    softwareExposureBoost = !hardwareExposureActive;
                    WriteDebugLog($"StartExposure UVC exposure attempt: duration={Duration.ToString("F6", CultureInfo.InvariantCulture)}, isNova200={isNova200Device}, attemptedSetUvcExposure={attemptedSetUvcExposure}, rawValue={rawValue.ToString("F6", CultureInfo.InvariantCulture)}, mappedExposureValue={clampedExposureValue}, setExposureOk={setExposureOk}, readbackOk={readbackOk}, readbackExposureValue={readbackValue}, {DescribeExposureFlags(readbackFlags)}");
                    WriteDebugLog($"StartExposure UVC gain attempt: gainCapabilityAvailable={gainCapabilityAvailable}, attemptedSetUvcGain={attemptedSetUvcGain}, requestedGainValue={finalGainValue}, setGainOk={setGainOk}, readbackOk={gainReadbackOk}, readbackGainValue={readbackGainValue}, {DescribeGainFlags(readbackGainFlags)}");
                    LogMessage("StartExposure", $"Exposure control diagnostic immediate. selectedDeviceName={selectedDeviceName}, requestedDuration={Duration:F3}s, calibratedHardwareExposureSecondsBeforeClamp={calibratedHardwareExposureSecondsBeforeClamp:F6}s, minHardwareExposureSeconds={minimumHardwareExposureSeconds:F6}s, calibratedHardwareExposureSecondsAfterClamp={calibratedHardwareExposureSecondsAfterClamp:F6}s, rawValue={rawValue:F3}, finalExposureValue={clampedExposureValue}, setOk={setExposureOk}, readbackOk={readbackOk}, readbackExposureValue={readbackValue}, readbackExposureFlags={readbackFlags}, hardwareExposureActive={hardwareExposureActive}, softwareExposureBoost={softwareExposureBoost}");
                    LogMessage("StartExposure", $"Exposure readback after manual set. value={exposureCurrentValue}, flags={exposureCurrentFlags}, readbackOk={readbackOk}, setOk={setExposureOk}");
                    LogMessage("StartExposure", $"Gain readback after manual set. value={gainCurrentValue}, flags={gainCurrentFlags}, readbackOk={gainReadbackOk}, setOk={setGainOk}, requestedValue={finalGainValue}, capabilityAvailable={gainCapabilityAvailable}");
                    // These checks only write warnings; the decision between hardware and software
                    // exposure has already been made above.
                    if (((int)exposureCurrentFlags & (int)CameraControlFlags.Manual) != (int)CameraControlFlags.Manual)
                    {
                        LogMessage("StartExposure", $"WARNING: Exposure flags are not Manual after set. flags={exposureCurrentFlags}, readbackOk={readbackOk}");
                    }
                    if (gainCapabilityAvailable && (gainCurrentFlags & VideoProcAmpFlags.Manual) != VideoProcAmpFlags.Manual)
                    {
                        LogMessage("StartExposure", $"WARNING: Gain flags are not Manual after set. flags={gainCurrentFlags}, readbackOk={gainReadbackOk}");
                    }
                    LogMessage(
                        "StartExposure",
                        $"UVC exposure/gain set using device range. exposureMin={exposureMin}, exposureMax={exposureMax}, exposureStep={exposureStep}, " +
                        $"gainMin={gainMin}, gainMax={gainMax}, gainStep={gainStep}, gainDefault={gainDefault}, requestedDuration={Duration:F3}s, " +
                        $"effectiveExposureWaitSeconds={requestedDurationSeconds:F3}s, minHardwareExposureSeconds={minimumHardwareExposureSeconds:F6}s, " +
                        $"calibratedHardwareExposureSecondsBeforeClamp={calibratedHardwareExposureSecondsBeforeClamp:F6}s, " +
                        $"calibratedHardwareExposureSecondsAfterClamp={calibratedHardwareExposureSecondsAfterClamp:F6}s, rawValue={rawValue:F3}, finalExposureValue={clampedExposureValue}, " +
                        $"finalGainValue={finalGainValue}, exposureFlags={exposureCurrentFlags}, gainFlags={gainCurrentFlags}, " +
                        $"exposureSetOk={setExposureOk}, gainSetOk={setGainOk}, exposureReadbackOk={readbackOk}, " +
                        $"gainReadbackOk={gainReadbackOk}, hardwareExposureActive={hardwareExposureActive}, " +
                        $"softwareExposureBoost={softwareExposureBoost}, exposureCalibrationMapApplied=true");
                }
                else
                {
                    // Without a stream or a known exposure range, brightness is handled entirely
                    // by the software boost applied after averaging.
                    hardwareExposureActive = false;
                    softwareExposureBoost = true;
                    WriteDebugLog($"STARTEXPOSURE DOES NOT SET UVC EXPOSURE. exposureCapabilityAvailable={exposureCapabilityAvailable}, videoSourceNull={(videoSource == null)}, isNova200={isNova200Device}");
                    LogMessage(
                        "StartExposure",
                        $"UVC exposure mapping skipped. exposureCapabilityAvailable={exposureCapabilityAvailable}, " +
                        $"videoSourceNull={(videoSource == null)}, hardwareExposureActive={hardwareExposureActive}, " +
                        $"softwareExposureBoost={softwareExposureBoost}");
                }
            }
            catch (Exception ex)
            {
                // Any COM or driver exception while setting exposure or gain falls back to the
                // software path instead of failing the exposure.
                hardwareExposureActive = false;
                softwareExposureBoost = true;
                WriteDebugLog($"StartExposure UVC exposure/gain setup exception. attemptedSetUvcExposure={attemptedSetUvcExposure}, attemptedSetUvcGain={attemptedSetUvcGain}, requestedGainValue={finalGainValue}, exception={ex}");
                LogMessage("StartExposure", "Setting UVC exposure failed: " + ex.Message);
            }

            bool hasInitialFrame = false;
            int initialFrameWaitMs = 0;

            lock (frameLock)
            {
                hasInitialFrame = latestFrame != null;
            }

            // Same one-second wait, polling every 20 ms, as in SetConnected, for a stream that has
            // only just started; if it times out, the averaging loop still runs and usually ends
            // in the blank image.
            if (!hasInitialFrame)
            {
                DateTime waitStart = DateTime.UtcNow;
                LogMessage("StartExposure", "latestFrame is null after EnsureCameraStarted, waiting up to 1000ms for first frame.");

                while (initialFrameWaitMs < 1000)
                {
                    Thread.Sleep(20);
                    initialFrameWaitMs = (int)(DateTime.UtcNow - waitStart).TotalMilliseconds;

                    lock (frameLock)
                    {
                        if (latestFrame != null)
                        {
                            LogMessage("StartExposure", $"First frame arrived after {initialFrameWaitMs}ms.");
                            break;
                        }
                    }
                }

                lock (frameLock)
                {
                    if (latestFrame == null)
                    {
                        LogMessage("StartExposure", $"Timed out waiting for first frame after {Math.Min(initialFrameWaitMs, 1000)}ms.");
                    }
                }
            }
            Bitmap latestFrameSnapshot = null;
            try
            {
                // The frame is cloned under the lock and the clone is disposed in the finally
                // block, so this diagnostic never holds the shared bitmap while the capture thread
                // replaces it.
                lock (frameLock)
                {
                    if (latestFrame != null)
                    {
                        latestFrameSnapshot = (Bitmap)latestFrame.Clone();
                    }
                }

                if (latestFrameSnapshot == null)
                {
                    WriteDebugLog("StartExposure latestFrame state: hasLatestFrame=false");
                }
                else if (EnableVerboseImageDiagnostics)
                {
                    WriteDebugLog("StartExposure latestFrame state: hasLatestFrame=true, " + DescribeBitmap(latestFrameSnapshot));
                }
            }
            catch (Exception ex)
            {
                WriteDebugLog($"StartExposure latestFrame inspection failed: {ex}");
            }
            finally
            {
                latestFrameSnapshot?.Dispose();
            }
            // After a change of exposure the stream still delivers frames taken with the old
            // setting, so the code waits and then discards frames before averaging. The base wait
            // depends on the duration: 0.05 s or less waits 300 ms, 0.5 s or more waits 700 ms,
            // and anything in between waits 500 ms.
            if (hardwareExposureActive)
            {
                // Fixed post-set wait before discarding frames
                if (requestedDurationSeconds <= 0.05)
                {
                    exposureSettleMs = 300;
                }
                else if (requestedDurationSeconds >= 0.5)
                {
                    exposureSettleMs = 700;
                }
                else
                {
                    exposureSettleMs = 500;
                }

                // Initial warmup detection: first hardware exposure since the warmup flag was reset
                exposureWarmupDone = usesLongExposureBehavior && !solsatecFirstExposureWarmupDone;

                // Change detection: exposure value differs from last recorded
                bool exposureValueChanged =
                    usesLongExposureBehavior &&
                    (!previousSolsatecCameraExposureValue.HasValue ||
                     mappedExposureValue != previousSolsatecCameraExposureValue.Value);

                // The first hardware exposure for this device family after connecting or
                // restarting waits 1200 ms and discards five frames instead of one.
                if (exposureWarmupDone)
                {
                    exposureSettleMs = 1200;
                    exposureDiscardFrames = 5;
                }

                // A changed exposure value raises the wait to at least 1000 ms and five frames.
                // For example, a change to -3 at 0.15 s raises 500 ms and 1 frame to 1000 ms and 5
                // frames; on a first exposure the 1200 ms warmup wait is kept, because only longer
                // values replace it.
                if (exposureValueChanged)
                {
                    exposureCalibrationSettleMs = 1000;
                    exposureCalibrationDiscardFrames = 5;

                    if (exposureCalibrationSettleMs > exposureSettleMs)
                        exposureSettleMs = exposureCalibrationSettleMs;
                    if (exposureCalibrationDiscardFrames > exposureDiscardFrames)
                        exposureDiscardFrames = exposureCalibrationDiscardFrames;
                }

                int totalExposureSettleMs = exposureSettleMs;
                int totalExposureDiscardFrames = exposureDiscardFrames;

                LogMessage("StartExposure", $"Warmup configuration. usesSolsatecUvcLongExposureBehavior={usesLongExposureBehavior}, finalExposureValue={mappedExposureValue}, " +
                    $"previousSolsatecCameraExposureValue={(previousSolsatecCameraExposureValue.HasValue ? previousSolsatecCameraExposureValue.Value.ToString(CultureInfo.InvariantCulture) : "null")}, exposureValueChanged={exposureValueChanged}, " +
                    $"exposureChangeSettleMs={exposureCalibrationSettleMs}, exposureChangeDiscardFrames={exposureCalibrationDiscardFrames}, " +
                    $"solsatecCameraFirstExposureWarmupDone={solsatecFirstExposureWarmupDone}, isFirstExposureWarmup={exposureWarmupDone}, " +
                    $"warmupSettleMs={totalExposureSettleMs}, warmupDiscardFrames={totalExposureDiscardFrames}");
                Thread.Sleep(exposureSettleMs);

                // Each pass clones the newest frame and disposes it unused, counting how often a
                // frame was available; the 15 ms gaps between passes make five discards add about
                // 60 ms after the sleep.
                for (int i = 0; i < exposureDiscardFrames; i++)
                {
                    Bitmap settleFrame = null;

                    try
                    {
                        lock (frameLock)
                        {
                            if (latestFrame != null)
                            {
                                settleFrame = (Bitmap)latestFrame.Clone();
                            }
                        }

                        if (settleFrame != null)
                        {
                            solsatecPostSetSettled = true;
                            warmupDiscardedFrameCount++;
                        }
                    }
                    catch (Exception ex)
                    {
                        LogMessage("StartExposure", $"Discarding post-settle frame {i + 1}/{exposureDiscardFrames} failed: {ex.Message}");
                    }
                    finally
                    {
                        settleFrame?.Dispose();
                    }
                    if (i < exposureDiscardFrames - 1)
                    {
                        Thread.Sleep(15);
                    }
                }
                // The warmup flag and the applied value are recorded only after settling, so the
                // next exposure compares against the setting that is now in effect on the device.
                if (exposureWarmupDone) solsatecFirstExposureWarmupDone = true;
                if (usesLongExposureBehavior) solsatecCameraLastExposureValue = mappedExposureValue;
                LogMessage("StartExposure", $"Hardware exposure settled. hardwareExposureActive={hardwareExposureActive}, finalExposureValue={mappedExposureValue}, previousSolsatecCameraExposureValue={(previousSolsatecCameraExposureValue.HasValue ? previousSolsatecCameraExposureValue.Value.ToString(CultureInfo.InvariantCulture) : "null")}, exposureValueChanged={exposureValueChanged}, hardwareExposureSettleMs={exposureSettleMs}, exposureChangeSettleMs={exposureCalibrationSettleMs}, exposureChangeDiscardFrames={exposureCalibrationDiscardFrames}, discardedFirstFrame={solsatecPostSetSettled}, discardedFrameCount={warmupDiscardedFrameCount}, usesSolsatecUvcLongExposureBehavior={usesLongExposureBehavior}, solsatecCameraFirstExposureWarmupDone={solsatecFirstExposureWarmupDone}, isFirstExposureWarmup={exposureWarmupDone}, warmupSettleMs={totalExposureSettleMs}, warmupDiscardFrames={totalExposureDiscardFrames}");
            }

            int accumulatedFrameCount = 0;
            int skippedFrameCount = 0;
            int accumWidth = 0;
            int accumHeight = 0;
            long[,] accumulationBuffer = null;
            // The averaging window starts after settling and lasts exactly the requested time;
            // with 0.05 s it ends 50 ms after this point.
            DateTime accumulationStartUtc = DateTime.UtcNow;
            DateTime accumulationEndUtc = accumulationStartUtc.AddSeconds(requestedDurationSeconds);
            bool firstCaptureAttemptPending = true;
            bool rawBitmapSamplesLogged = false;
            int debugCaptureIndex = 0;
            string captureTimestamp = String.Empty;

            try
            {
                // The loop always runs at least once, even when the window has already passed, and
                // then polls every 15 ms. Each pass takes whatever frame is newest, so when frames
                // arrive more slowly than the polling, one frame is added more than once.
                while (firstCaptureAttemptPending || DateTime.UtcNow < accumulationEndUtc)
                {
                    firstCaptureAttemptPending = false;
                    Bitmap frameClone = null;

                    try
                    {
                        lock (frameLock)
                        {
                            if (latestFrame != null)
                            {
                                frameClone = (Bitmap)latestFrame.Clone();
                            }
                        }
                    }
                    catch (Exception frameCopyEx)
                    {
                        LogMessage("StartExposure", "Failed to clone latestFrame: " + frameCopyEx.Message);
                        frameClone = null;
                    }

                    if (frameClone != null)
                    {
                        try
                        {
                            int frameWidth = frameClone.Width;
                            int frameHeight = frameClone.Height;

                            // The first frame fixes the output size and allocates the buffer; a
                            // later frame of a different size is counted as skipped and left out,
                            // so one resolution change cannot mix sizes in a single image.
                            if (accumWidth == 0 || accumHeight == 0)
                            {
                                accumWidth = frameWidth;
                                accumHeight = frameHeight;
                                accumulationBuffer = new long[accumWidth, accumHeight];
                                LogMessage("StartExposure", $"First accumulated frame size: {accumWidth}x{accumHeight}");
                            }
                            else if (frameWidth != accumWidth || frameHeight != accumHeight)
                            {
                                skippedFrameCount++;
                                LogMessage("StartExposure", $"Skipping frame with size {frameWidth}x{frameHeight}; expected {accumWidth}x{accumHeight}.");
                                frameClone.Dispose();
                                frameClone = null;
                            }

                            if (frameClone != null)
                            {
                                // First-frame diagnostics run once per exposure, and with the
                                // debug switches off they save nothing.
                                if (!rawBitmapSamplesLogged)
                                {
                                    rawBitmapSamplesLogged = true;
                                    if (EnableVerboseImageDiagnostics)
                                    {
                                        WriteDebugLog("StartExposure raw bitmap samples: " + SampleBitmapPixels(frameClone));
                                        WriteDebugLog("StartExposure raw bitmap stats: " + GetBitmapSampleStats(frameClone));
                                    }

                                    if (TryReserveDebugCaptureSlot(out debugCaptureIndex))
                                    {
                                        captureTimestamp = DateTime.Now.ToString("yyyyMMdd_HHmmss_fff", CultureInfo.InvariantCulture);
                                        if (EnableVerboseImageDiagnostics)
                                        {
                                            WriteDebugLog($"StartExposure reserving debug capture slot #{debugCaptureIndex}.");
                                        }
                                        SaveBitmapAsPng(frameClone, "nova200_raw_bitmap_" + captureTimestamp + ".png");
                                    }
                                    else if (EnableDebugCapturePng && EnableVerboseImageDiagnostics)
                                    {
                                        WriteDebugLog("StartExposure debug capture limit reached; skipping PNG save.");
                                    }
                                }

                                Bitmap normalizedBitmap = null;

                                try
                                {
                                    // Redrawing the frame into a new 24bpp bitmap of the same size
                                    // makes every source pixel format available as three bytes per
                                    // pixel, in the blue, green, red order that GDI+ uses for this
                                    // format.
                                    normalizedBitmap = new Bitmap(accumWidth, accumHeight, PixelFormat.Format24bppRgb);
                                    using (Graphics graphics = Graphics.FromImage(normalizedBitmap))
                                    {
                                        graphics.DrawImage(frameClone, 0, 0, accumWidth, accumHeight);
                                    }

                                    BitmapData bitmapData = null;

                                    try
                                    {
                                        bitmapData = normalizedBitmap.LockBits(
                                            new Rectangle(0, 0, accumWidth, accumHeight),
                                            ImageLockMode.ReadOnly,
                                            PixelFormat.Format24bppRgb);

                                        // All rows are copied into a managed array at once; for a
                                        // 1920-pixel-wide image the stride is 5760 bytes, so 1080
                                        // rows take 6,220,800 bytes.
                                        int bytesPerPixel = 3;
                                        int safeStride = bitmapData.Stride;
                                        int strideAbs = Math.Abs(safeStride);
                                        int byteCount = strideAbs * accumHeight;
                                        byte[] buffer = new byte[byteCount];
                                        System.Runtime.InteropServices.Marshal.Copy(bitmapData.Scan0, buffer, 0, byteCount);

                                        for (int y = 0; y < accumHeight; y++)
                                        {
                                            // With a negative stride, row y is read from offset
                                            // (height - 1 - y) times the stride's size, otherwise
                                            // from y times it.
                                            int rowOffset = (safeStride > 0 ? y : accumHeight - 1 - y) * strideAbs;
                                            for (int x = 0; x < accumWidth; x++)
                                            {
                                                int index = rowOffset + x * bytesPerPixel;
                                                // Guards against reading past the copied buffer when
                                                // the stride leaves padding at the end of the last
                                                // row.
                                                if (index + 2 < buffer.Length && index >= 0)
                                                {
                                                    byte b = buffer[index];
                                                    byte g = buffer[index + 1];
                                                    byte r = buffer[index + 2];

                                                    // The red, green and blue bytes are weighted into
                                                    // one 0..255 gray value and summed per pixel; long
                                                    // sums let very many frames add up without overflow.
                                                    int gray = (int)(0.299 * r + 0.587 * g + 0.114 * b);
                                                    if (gray < 0) gray = 0;
                                                    if (gray > 255) gray = 255;

                                                    accumulationBuffer[x, y] += gray;
                                                }
                                            }
                                        }

                                        // A frame counts only after every pixel was added, so the
                                        // average divides by the number of frames actually summed;
                                        // a frame whose conversion throws is counted as skipped.
                                        accumulatedFrameCount++;
                                    }
                                    catch (Exception convEx)
                                    {
                                        skippedFrameCount++;
                                        LogMessage("StartExposure", $"LockBits failed for accumulated frame. PixelFormat={normalizedBitmap.PixelFormat}, Exception={convEx.Message}");
                                    }
                                    finally
                                    {
                                        if (bitmapData != null)
                                        {
                                            try
                                            {
                                                normalizedBitmap.UnlockBits(bitmapData);
                                            }
                                            catch
                                            {
                                            }
                                        }
                                    }
                                }
                                finally
                                {
                                    if (normalizedBitmap != null)
                                    {
                                        try
                                        {
                                            normalizedBitmap.Dispose();
                                        }
                                        catch
                                        {
                                        }
                                    }
                                }
                            }
                        }
                        finally
                        {
                            frameClone?.Dispose();
                        }
                    }

                    // Checking the end before sleeping keeps the loop from running 15 ms past the
                    // window.
                    if (DateTime.UtcNow >= accumulationEndUtc)
                    {
                        break;
                    }
                    Thread.Sleep(15);
                }

                // The measured time, which includes polling and conversion, replaces the requested
                // duration and drives the brightness boost below.
                double actualCaptureSeconds = (DateTime.UtcNow - accumulationStartUtc).TotalSeconds;
                cameraLastExposureDuration = actualCaptureSeconds;

                // The software boost grows with the square root of capture time relative to 0.1 s
                // and is held between 1 and 3: 0.05 s gives 1, 0.4 s gives 2, and 0.9 s or 2 s
                // both give 3.
                double exposureBoost = Math.Sqrt(actualCaptureSeconds / 0.1);
                if (exposureBoost < 1.0) exposureBoost = 1.0;
                if (exposureBoost > 3.0) exposureBoost = 3.0;

                // No frame was averaged: the exposure readback below is only for diagnostics, and
                // the image becomes zeroed arrays of the fallback size marked ready.
                if (accumulatedFrameCount <= 0 || accumulationBuffer == null || accumWidth <= 0 || accumHeight <= 0)
                {
                    if (videoSource != null)
                    {
                        try
                        {
                            postCaptureReadbackOk = videoSource.GetCameraProperty(
                                CameraControlProperty.Exposure,
                                out postCaptureExposureValue,
                                out postCaptureExposureFlags);
                        }
                        catch (Exception ex)
                        {
                            LogMessage("StartExposure", "Post-capture exposure readback failed before blank fallback return: " + ex.Message);
                        }
                    }

                    LogMessage("StartExposure", $"Exposure control diagnostic post-capture. selectedDeviceName={selectedDeviceName}, requestedDuration={Duration:F3}s, calibratedHardwareExposureSecondsBeforeClamp={calibratedHardwareExposureSecondsBeforeClamp:F6}s, minHardwareExposureSeconds={minimumHardwareExposureSeconds:F6}s, calibratedHardwareExposureSecondsAfterClamp={calibratedHardwareExposureSecondsAfterClamp:F6}s, rawValue={calibratedRawValue:F3}, finalExposureValue={mappedExposureValue}, setOk={setExposureOk}, readbackOk={readbackOk}, readbackExposureValue={readbackValue}, readbackExposureFlags={readbackFlags}, postCaptureReadbackOk={postCaptureReadbackOk}, postCaptureExposureValue={postCaptureExposureValue}, postCaptureExposureFlags={postCaptureExposureFlags}, hardwareExposureActive={hardwareExposureActive}, softwareExposureBoost={softwareExposureBoost}");
                    if (isSolsatecCameraDevice)
                    {
                        LogMessage("StartExposure", $"SOLSATEC_DIAGNOSTIC: requested={Duration:F3}s, calibrated={calibratedHardwareExposureSecondsAfterClamp:F6}s, finalEV={mappedExposureValue}, readbackBefore={readbackValue}, readbackAfter={postCaptureExposureValue}, flagsBefore={readbackFlags}, flagsAfter={postCaptureExposureFlags}");
                    }

                    // Uses the size captured before the exposure, falling back to the sensor
                    // constants, so a client still gets an array of the expected size.
                    int fallbackWidth = outputWidth > 0 ? outputWidth : ccdWidth;
                    int fallbackHeight = outputHeight > 0 ? outputHeight : ccdHeight;
                    WriteDebugLog("USING BLANK FALLBACK IMAGE");
                    LogMessage("StartExposure", $"No frames accumulated. CaptureTime={actualCaptureSeconds:F3}s, skipped={skippedFrameCount}, creating a safe blank image buffer {fallbackWidth}x{fallbackHeight}.");
                    lock (imageDataLock)
                    {
                        cameraNumX = fallbackWidth;
                        cameraNumY = fallbackHeight;
                        cameraImageArray = new int[fallbackWidth, fallbackHeight];
                        cameraImageArrayVariant = new object[fallbackWidth, fallbackHeight];
                        cameraImageReady = true;
                    }
                    if (EnableVerboseImageDiagnostics)
                    {
                        WriteDebugLog($"StartExposure blank fallback output: width={fallbackWidth}, height={fallbackHeight}, cameraNumX={cameraNumX}, cameraNumY={cameraNumY}, {SampleArrayPixels(cameraImageArray)}");
                    }
                    LogMessage("StartExposure", $"Requested={Duration:F3}s, actualCaptureSeconds={actualCaptureSeconds:F3}s, exposureBoost={exposureBoost:F3}, frameCount=0, skippedFrames={skippedFrameCount}, output={fallbackWidth}x{fallbackHeight}, hardwareExposureActive={hardwareExposureActive}, finalExposureValue={mappedExposureValue}, hardwareExposureSettleMs={exposureSettleMs}, discardedFirstFrame={solsatecPostSetSettled}, softwareExposureBoost={softwareExposureBoost}, highlightProtection={softwareExposureBoost} (blank fallback)");
                    LogMessage("StartExposure", $"Using fallback image buffer. output={fallbackWidth}x{fallbackHeight}, realFrameUsed=false");
                    return;
                }

                WriteDebugLog("USING REAL FRAME IMAGE");
                int[,] outputArray = new int[accumWidth, accumHeight];
                object[,] variantArray = new object[accumWidth, accumHeight];

                for (int y = 0; y < accumHeight; y++)
                {
                    for (int x = 0; x < accumWidth; x++)
                    {
                        // Integer division gives the mean gray per pixel, for example a sum of
                        // 1000 over 8 frames gives 125.
                        int averagedGray = (int)(accumulationBuffer[x, y] / accumulatedFrameCount);
                        if (averagedGray < 0) averagedGray = 0;
                        if (averagedGray > 255) averagedGray = 255;

                        int pixelValue;
                        if (hardwareExposureActive)
                        {
                            // With manual hardware exposure the average is only rescaled, because
                            // multiplying by 257 maps 0..255 onto the full 0..65535 range.
                            pixelValue = averagedGray * 257;
                        }
                        else
                        {
                            // Dark pixels get most of the boost and white pixels none. With a
                            // boost of 2, gray 100 gives a protection factor of 0.608, an
                            // effective factor of 1.608 and 160, which is stored as 41120; gray
                            // 255 stays 255, stored as 65535.
                            double normalizedGray = averagedGray / 255.0;
                            double highlightProtection = 1.0 - normalizedGray;
                            double effectiveBoost = 1.0 + (exposureBoost - 1.0) * highlightProtection;
                            int boostedGray = (int)(averagedGray * effectiveBoost);
                            if (boostedGray < 0) boostedGray = 0;
                            if (boostedGray > 255) boostedGray = 255;
                            pixelValue = boostedGray * 257;
                        }

                        outputArray[x, y] = pixelValue;
                        variantArray[x, y] = pixelValue;
                    }
                }

                // Size, both arrays and the ready flag are published together under the lock, so
                // ImageArray never sees a new array with an old size.
                lock (imageDataLock)
                {
                    cameraNumX = accumWidth;
                    cameraNumY = accumHeight;
                    cameraImageArray = outputArray;
                    cameraImageArrayVariant = variantArray;
                    cameraImageReady = true;
                }
                if (EnableVerboseImageDiagnostics)
                {
                    WriteDebugLog($"StartExposure imageArray stats: duration={Duration.ToString("F6", CultureInfo.InvariantCulture)}, mappedExposureValue={mappedExposureValue}, width={accumWidth}, height={accumHeight}, {GetImageArraySampleStats(outputArray)}");
                }
                // A preview PNG is written only when the first frame of this exposure was granted
                // a debug capture slot, so raw frame and preview share a time stamp.
                if (debugCaptureIndex > 0 && !String.IsNullOrWhiteSpace(captureTimestamp))
                {
                    SaveImageArrayPreviewPng(outputArray, "nova200_imagearray_preview_" + captureTimestamp + ".png");
                }
                WriteDebugLog($"StartExposure real frame output: width={accumWidth}, height={accumHeight}, cameraNumX={cameraNumX}, cameraNumY={cameraNumY}");
                if (EnableVerboseImageDiagnostics)
                {
                    WriteDebugLog("StartExposure real frame samples: " + SampleArrayPixels(cameraImageArray));
                }

                // The exposure is read again after capture only for diagnostics, to show whether
                // the device kept the manual value during averaging.
                if (videoSource != null)
                {
                    try
                    {
                        postCaptureReadbackOk = videoSource.GetCameraProperty(
                            CameraControlProperty.Exposure,
                            out postCaptureExposureValue,
                            out postCaptureExposureFlags);
                    }
                    catch (Exception ex)
                    {
                        LogMessage("StartExposure", "Post-capture exposure readback failed: " + ex.Message);
                    }
                }

                LogMessage("StartExposure", $"Exposure control diagnostic post-capture. selectedDeviceName={selectedDeviceName}, requestedDuration={Duration:F3}s, calibratedHardwareExposureSecondsBeforeClamp={calibratedHardwareExposureSecondsBeforeClamp:F6}s, minHardwareExposureSeconds={minimumHardwareExposureSeconds:F6}s, calibratedHardwareExposureSecondsAfterClamp={calibratedHardwareExposureSecondsAfterClamp:F6}s, rawValue={calibratedRawValue:F3}, finalExposureValue={mappedExposureValue}, setOk={setExposureOk}, readbackOk={readbackOk}, readbackExposureValue={readbackValue}, readbackExposureFlags={readbackFlags}, postCaptureReadbackOk={postCaptureReadbackOk}, postCaptureExposureValue={postCaptureExposureValue}, postCaptureExposureFlags={postCaptureExposureFlags}, hardwareExposureActive={hardwareExposureActive}, softwareExposureBoost={softwareExposureBoost}");
                if (isSolsatecCameraDevice)
                {
                    LogMessage("StartExposure", $"SOLSATEC_DIAGNOSTIC: requested={Duration:F3}s, calibrated={calibratedHardwareExposureSecondsAfterClamp:F6}s, finalEV={mappedExposureValue}, readbackBefore={readbackValue}, readbackAfter={postCaptureExposureValue}, flagsBefore={readbackFlags}, flagsAfter={postCaptureExposureFlags}");
                }
                LogMessage("StartExposure", $"Requested={Duration:F3}s, actualCaptureSeconds={actualCaptureSeconds:F3}s, exposureBoost={exposureBoost:F3}, frameCount={accumulatedFrameCount}, skippedFrames={skippedFrameCount}, output={accumWidth}x{accumHeight}, hardwareExposureActive={hardwareExposureActive}, finalExposureValue={mappedExposureValue}, hardwareExposureSettleMs={exposureSettleMs}, discardedFirstFrame={solsatecPostSetSettled}, softwareExposureBoost={softwareExposureBoost}, highlightProtection={softwareExposureBoost}");
                LogMessage("StartExposure", $"Using accumulated real frame image buffer. output={accumWidth}x{accumHeight}, realFrameUsed=true, accumulatedFrameCount={accumulatedFrameCount}");
                LogMessage("StartExposure", "Frame accumulation average converted to 16-bit grayscale and stored.");
            }
            catch (Exception ex)
            {
                // Any failure during averaging still leaves a zeroed image of the pre-exposure
                // size, marked ready, so clients polling ImageReady are not left waiting.
                WriteDebugLog("USING EXCEPTION FALLBACK IMAGE");
                LogMessage("StartExposure", $"Failed to accumulate frames: {ex}");

                lock (imageDataLock)
                {
                    cameraNumX = outputWidth;
                    cameraNumY = outputHeight;
                    cameraImageArray = new int[outputWidth, outputHeight];
                    cameraImageArrayVariant = new object[outputWidth, outputHeight];
                    cameraImageReady = true;
                }
                if (EnableVerboseImageDiagnostics)
                {
                    WriteDebugLog($"StartExposure exception fallback output: width={outputWidth}, height={outputHeight}, cameraNumX={cameraNumX}, cameraNumY={cameraNumY}, {SampleArrayPixels(cameraImageArray)}");
                }
                LogMessage("StartExposure", $"Stored a blank fallback image after accumulation failure: {outputWidth}x{outputHeight}");
            }
        }

        internal static int StartX
        {
            get
            {
                LogMessage("StartX Get", cameraStartX.ToString());
                return cameraStartX;
            }
            // Stored without validation; the value is checked against the sensor width only when
            // the next exposure starts.
            set
            {
                cameraStartX = value;
                LogMessage("StartX Set", value.ToString());
            }
        }

        internal static int StartY
        {
            get
            {
                LogMessage("StartY Get", cameraStartY.ToString());
                return cameraStartY;
            }
            set
            {
                cameraStartY = value;
                LogMessage("StartY set", value.ToString());
            }
        }

        internal static void StopExposure()
        {
            LogMessage("StopExposure", "Not implemented");
            throw new ASCOM.MethodNotImplementedException("StopExposure");
        }

        /// <summary>
        /// Queries the running source filter for the DirectShow IAMVideoProcAmp interface; the as
        /// cast returns null instead of throwing when the filter does not provide it, and a missing
        /// stream also gives false.
        /// </summary>
        private static bool TryGetVideoProcAmp(out IAMVideoProcAmp videoProcAmp)
        {
            videoProcAmp = null;
            if (videoSource?.SourceObject == null)
            {
                return false;
            }

            videoProcAmp = videoSource.SourceObject as IAMVideoProcAmp;
            return videoProcAmp != null;
        }

        /// <summary>
        /// Reads the gain range and current value straight into the shared fields. Gain counts as
        /// available when the range read succeeds; a failure to read the current value is only
        /// logged, and any exception marks gain unavailable.
        /// </summary>
        private static void RefreshGainCapability(string logContext)
        {
            try
            {
                if (!TryGetVideoProcAmp(out IAMVideoProcAmp videoProcAmp))
                {
                    gainCapabilityAvailable = false;
                    LogMessage(logContext, "Gain capability unavailable because SourceObject does not expose IAMVideoProcAmp.");
                    return;
                }

                bool rangeReadOk = videoProcAmp.GetRange(
                    VideoProcAmpProperty.Gain,
                    out gainMin,
                    out gainMax,
                    out gainStep,
                    out gainDefault,
                    out gainRangeFlags) >= 0;

                bool gainReadOk = videoProcAmp.Get(
                    VideoProcAmpProperty.Gain,
                    out gainCurrentValue,
                    out gainCurrentFlags) >= 0;

                gainCapabilityAvailable = rangeReadOk;

                bool isAuto = (gainCurrentFlags & VideoProcAmpFlags.Auto) == VideoProcAmpFlags.Auto;
                bool isManual = (gainCurrentFlags & VideoProcAmpFlags.Manual) == VideoProcAmpFlags.Manual;

                LogMessage(logContext, $"Gain capability read via IAMVideoProcAmp.GetRange/Get. RangeRead={rangeReadOk}, CurrentRead={gainReadOk}");

                if (rangeReadOk)
                {
                    LogMessage(logContext, $"Gain min={gainMin}, max={gainMax}, step={gainStep}, default={gainDefault}, rangeFlags={gainRangeFlags}");
                }
                else
                {
                    LogMessage(logContext, "Gain range could not be read from the UVC camera.");
                }

                if (gainReadOk)
                {
                    LogMessage(logContext, $"Gain currentValue={gainCurrentValue}, currentFlags={gainCurrentFlags}, isAuto={isAuto}, isManual={isManual}");
                }
                else
                {
                    LogMessage(logContext, "Gain current value could not be read from the UVC camera.");
                }
            }
            catch (Exception ex)
            {
                gainCapabilityAvailable = false;
                LogMessage(logContext, "Reading UVC gain capability failed: " + ex.Message);
            }
        }

        internal static double SubExposureDuration
        {
            get
            {
                LogMessage("SubExposureDuration Get", "Not implemented");
                throw new PropertyNotImplementedException("SubExposureDuration", false);
            }
            set
            {
                LogMessage("SubExposureDuration Set", "Not implemented");
                throw new PropertyNotImplementedException("SubExposureDuration", true);
            }
        }
        #region ICamera Helper Methods
        /// <summary>
        /// Reflects the connection count recorded by SetConnected, not whether the video stream is
        /// running.
        /// </summary>
        private static bool IsConnected
        {
            get
            {
                return connectedState;
            }
        }

        /// <summary>
        /// Use this function to throw an exception if we aren't connected to the hardware
        /// </summary>
        /// <param name="message"></param>
        private static void CheckConnected(string message)
        {
            if (!IsConnected)
            {
                throw new NotConnectedException(message);
            }
        }
        /// <summary>
        /// Refreshes the calibration table on every call and returns when the stream is already
        /// running. Otherwise it enumerates devices, picks one with SelectPreferredVideoDevice and
        /// tries to start it, retrying once with the first device if the pick was another one.
        /// Success records the device, saves it as the preference and reads the exposure and gain
        /// ranges; if every attempt fails, the last exception is thrown.
        /// </summary>
        private static void EnsureCameraStarted()
        {
            if (!String.IsNullOrWhiteSpace(currentSelectedDeviceName) ||
                !String.IsNullOrWhiteSpace(currentSelectedDeviceMoniker))
            {
                LoadExposureCalibrationMap(currentSelectedDeviceName, currentSelectedDeviceMoniker);
            }
            else
            {
                LoadExposureCalibrationMap();
            }

            if (cameraStarted)
            {
                return;
            }

            LogMessage("EnsureCameraStarted", "Attempting to enumerate video devices.");

            // Each call enumerates the DirectShow video input devices again, so a camera plugged
            // in after an earlier failed start can be found.
            FilterInfoCollection videoDevices = new FilterInfoCollection(FilterCategory.VideoInputDevice);
            string cameraSelectionConfigPathForLog = GetCameraSelectionConfigPath();
            LogMessage("EnsureCameraStarted", "camera_selection.json path: " + cameraSelectionConfigPathForLog);
            LogMessage("EnsureCameraStarted", $"Total video device count: {videoDevices.Count}");

            for (int i = 0; i < videoDevices.Count; i++)
            {
                FilterInfo d = videoDevices[i];
                if (EnableVerboseFrameLog)
                {
                    LogMessage("EnsureCameraStarted", $"Device[{i}] Name={d.Name}, MonikerString={d.MonikerString}");
                    WriteDebugLog($"EnsureCameraStarted enumerate Device[{i}]: Name={d.Name}, MonikerString={d.MonikerString}, Nova200NameMatch={IsSolsatecNova200DeviceName(d.Name)}, Nova200VidPidMatch={IsSolsatecNova200Moniker(d.MonikerString)}");
                }
            }

            // No device is not an error here: the method returns with cameraStarted still false,
            // so the next connect or exposure enumerates again.
            if (videoDevices.Count == 0)
            {
                LogMessage("EnsureCameraStarted", "No video input devices found.");
                WriteDebugLog("EnsureCameraStarted exit because no video input devices were found.");
                return;
            }

            CameraSelectionConfig config = LoadCameraSelectionConfig();
            // This keyword scan covers names only and feeds just the log line below; the actual
            // choice is made by SelectPreferredVideoDevice, which also accepts USB-id matches.
            string preferredBrandKeyword = String.IsNullOrWhiteSpace(config?.PreferredBrandKeyword)
                ? defaultPreferredBrandKeyword
                : config.PreferredBrandKeyword.Trim();
            bool preferredBrandDeviceFound = false;

            for (int i = 0; i < videoDevices.Count; i++)
            {
                FilterInfo d = videoDevices[i];
                if (!String.IsNullOrWhiteSpace(d?.Name) &&
                    d.Name.IndexOf(preferredBrandKeyword, StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    preferredBrandDeviceFound = true;
                    break;
                }
            }

            LogMessage("EnsureCameraStarted", $"PreferredBrandKeyword={preferredBrandKeyword}");
            LogMessage("EnsureCameraStarted", $"Found preferred brand device={preferredBrandDeviceFound}");

            FilterInfo selectedDevice = null;
            try
            {
                selectedDevice = SelectPreferredVideoDevice(videoDevices, config);
            }
            catch (Exception ex)
            {
                LogMessage("EnsureCameraStarted", $"Preferred device selection threw, falling back to first video device. {ex}");
                selectedDevice = videoDevices[0];
                lastVideoSelectionReason = "FallbackFirstDevice";
            }

            // A null choice, which happens only for an empty collection, falls back to the first
            // device, so deviceTry is never null below.
            if (selectedDevice == null)
            {
                selectedDevice = videoDevices[0];
                lastVideoSelectionReason = "FallbackFirstDevice";
            }

            FilterInfo firstDefaultDevice = videoDevices[0];
            // A retry with the first device is useful only when the choice was a different device;
            // for example, when the second of two devices was chosen and fails to start, the first
            // one is tried next.
            bool shouldRetryWithDefaultDevice =
                !String.Equals(selectedDevice.MonikerString, firstDefaultDevice.MonikerString, StringComparison.OrdinalIgnoreCase);

            int startAttemptCount = shouldRetryWithDefaultDevice ? 2 : 1;
            Exception lastStartException = null;

            for (int attemptIndex = 0; attemptIndex < startAttemptCount; attemptIndex++)
            {
                FilterInfo deviceTry = attemptIndex == 0 ? selectedDevice : firstDefaultDevice;
                string selectionReason = attemptIndex == 0 ? lastVideoSelectionReason : "FallbackFirstDevice";
                bool isNova200Device = IsSolsatecNova200Device(deviceTry.Name, deviceTry.MonikerString);
                bool isSolsatecFamilyDevice = IsSolsatecUvcCameraFamilyDevice(deviceTry.Name, deviceTry.MonikerString);
                LogMessage("EnsureCameraStarted", $"Selected device reason={selectionReason}");
                LogMessage("EnsureCameraStarted", $"Selected device Name={deviceTry.Name}");
                LogMessage("EnsureCameraStarted", $"Selected device MonikerString={deviceTry.MonikerString}");
                LogMessage("EnsureCameraStarted", $"Selected device classification. isNova200={isNova200Device}, isSolsatecUvcCameraFamilyDevice={isSolsatecFamilyDevice}");
                WriteDebugLog($"EnsureCameraStarted selected device. reason={selectionReason}, name={deviceTry.Name}, moniker={deviceTry.MonikerString}, isNova200={isNova200Device}, isSolsatecFamily={isSolsatecFamilyDevice}");

                // The table is loaded for each device tried, so a fallback to another device also
                // switches to that device's calibration table.
                LoadExposureCalibrationMap(deviceTry.Name, deviceTry.MonikerString);

                videoSource = new VideoCaptureDevice(deviceTry.MonikerString);
                // Runs on the capture thread for every frame: it updates the frame size under
                // imageDataLock, then replaces latestFrame under frameLock. Exceptions are logged
                // and swallowed so that one bad frame does not end the callbacks.
                newFrameHandler = new NewFrameEventHandler((sender, eventArgs) =>
                {
                    try
                    {
                        long frameIndex = System.Threading.Interlocked.Increment(ref debugFrameCounter);

                        int frameWidth = eventArgs.Frame.Width;
                        int frameHeight = eventArgs.Frame.Height;
                        bool cameraNumUpdated = false;
                        if (frameWidth > 0 && frameHeight > 0)
                        {
                            bool sizeChanged = false;
                            bool isFirstRealFrameSizeSync = false;
                            lock (imageDataLock)
                            {
                                if (cameraNumX != frameWidth || cameraNumY != frameHeight)
                                {
                                    // While the size still equals the sensor constants, the first
                                    // real size is logged as a sync rather than as a change.
                                    isFirstRealFrameSizeSync = cameraNumX == ccdWidth && cameraNumY == ccdHeight;
                                    cameraNumX = frameWidth;
                                    cameraNumY = frameHeight;
                                    sizeChanged = true;
                                    cameraNumUpdated = true;
                                }
                            }

                            if (sizeChanged)
                            {
                                if (isFirstRealFrameSizeSync)
                                {
                                    LogMessage("EnsureCameraStarted", $"First real frame size sync: {frameWidth}x{frameHeight}");
                                }
                                else
                                {
                                    LogMessage("EnsureCameraStarted", $"Frame size changed to: {frameWidth}x{frameHeight}");
                                }
                            }
                        }

                        lock (frameLock)
                        {
                            // The frame passed in belongs to the capture library and is only valid
                            // during the callback, so a copy is stored and the previous copy is
                            // disposed under the same lock.
                            latestFrame?.Dispose();
                            latestFrame = (Bitmap)eventArgs.Frame.Clone();
                        }

                        if (EnableVerboseFrameLog)
                        {
                            if (frameIndex <= 10 || frameIndex % 100 == 0)
                            {
                                int stride = 0;
                                bool strideAvailable = TryGetBitmapStride(eventArgs.Frame, out stride);
                                WriteDebugLog($"NewFrame: frameCounter={frameIndex}, width={frameWidth}, height={frameHeight}, pixelFormat={eventArgs.Frame.PixelFormat}, stride={(strideAvailable ? stride.ToString(CultureInfo.InvariantCulture) : "unavailable")}, latestFrameUpdated={latestFrame != null}, cameraNumUpdated={cameraNumUpdated}, cameraNumX={cameraNumX}, cameraNumY={cameraNumY}");
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        LogMessage("EnsureCameraStarted", "NewFrame handler exception: " + ex.Message);
                        WriteDebugLog($"NewFrame exception: {ex}");
                    }
                });
                videoSource.NewFrame += newFrameHandler;
                try
                {
                    try
                    {
                        // Capabilities are read only for logging, inside their own try block, so a
                        // driver that fails this query can still start streaming.
                        VideoCapabilities[] videoCapabilities = videoSource.VideoCapabilities;
                        int capabilityCount = videoCapabilities != null ? videoCapabilities.Length : 0;

                        if (EnableVerboseFrameLog)
                        {
                            WriteDebugLog($"EnsureCameraStarted VideoCapabilities count={capabilityCount}");

                            if (videoCapabilities != null)
                            {
                                for (int i = 0; i < videoCapabilities.Length; i++)
                                {
                                    VideoCapabilities capability = videoCapabilities[i];
                                    WriteDebugLog($"EnsureCameraStarted Capability[{i}]: width={capability.FrameSize.Width}, height={capability.FrameSize.Height}, averageFrameRate={capability.AverageFrameRate}, maximumFrameRate={capability.MaximumFrameRate}, bitCount={capability.BitCount}");
                                }
                            }
                        }
                    }
                    catch (Exception capabilityEx)
                    {
                        WriteDebugLog($"EnsureCameraStarted VideoCapabilities inspection failed: {capabilityEx}");
                    }

                    if (EnableVerboseFrameLog)
                    {
                        WriteDebugLog("EnsureCameraStarted calling videoSource.Start()");
                    }
                    videoSource.Start();
                    if (EnableVerboseFrameLog)
                    {
                        WriteDebugLog("EnsureCameraStarted videoSource.Start() returned without exception.");
                    }
                    // The device is recorded only after Start returned without exception, so the
                    // device-dependent properties never describe a device that failed to start.
                    cameraStarted = true;
                    lastStartException = null;
                    currentSelectedDeviceName = deviceTry.Name ?? String.Empty;
                    currentSelectedDeviceMoniker = deviceTry.MonikerString ?? String.Empty;
                    LogMessage("EnsureCameraStarted", "Video source started.");

                    DeviceProfile deviceProfile = GetDeviceProfile(currentSelectedDeviceName, currentSelectedDeviceMoniker);
                    string activeWidthText = deviceProfile.ActiveWidth.HasValue ? deviceProfile.ActiveWidth.Value.ToString(CultureInfo.InvariantCulture) : "null";
                    string activeHeightText = deviceProfile.ActiveHeight.HasValue ? deviceProfile.ActiveHeight.Value.ToString(CultureInfo.InvariantCulture) : "null";
                    LogMessage("EnsureCameraStarted", "DeviceProfile ModelName=" + deviceProfile.ModelName);
                    LogMessage("EnsureCameraStarted", "DeviceProfile SensorName=" + deviceProfile.SensorName);
                    LogMessage("EnsureCameraStarted", "DeviceProfile PixelSizeX=" + deviceProfile.PixelSizeX.ToString(CultureInfo.InvariantCulture) + ", PixelSizeY=" + deviceProfile.PixelSizeY.ToString(CultureInfo.InvariantCulture));
                    LogMessage("EnsureCameraStarted", "DeviceProfile ActiveWidth=" + activeWidthText + ", ActiveHeight=" + activeHeightText);
                    LogMessage("EnsureCameraStarted", "DeviceProfile Notes=" + deviceProfile.Notes);

                    // The started device is saved as the new preference; on the next start,
                    // SelectPreferredVideoDevice still ranks group members ahead of the saved
                    // moniker.
                    SaveCameraSelectionConfig(new CameraSelectionConfig
                    {
                        PreferredBrandKeyword = preferredBrandKeyword,
                        PreferredCameraName = deviceTry.Name ?? String.Empty,
                        PreferredCameraMoniker = deviceTry.MonikerString ?? String.Empty
                    });

                    try
                    {
                        // Ranges are read only after Start succeeded. If the read throws,
                        // exposureCapabilityAvailable keeps its previous value, which is false
                        // after Dispose or on the first start.
                        bool rangeReadOk = videoSource.GetCameraPropertyRange(
                            CameraControlProperty.Exposure,
                            out exposureMin,
                            out exposureMax,
                            out exposureStep,
                            out exposureDefault,
                            out exposureRangeFlags);

                        bool currentReadOk = videoSource.GetCameraProperty(
                            CameraControlProperty.Exposure,
                            out exposureCurrentValue,
                            out exposureCurrentFlags);

                        exposureCapabilityAvailable = rangeReadOk;

                        bool isAuto = (exposureCurrentFlags & CameraControlFlags.Auto) == CameraControlFlags.Auto;
                        bool isManual = (exposureCurrentFlags & CameraControlFlags.Manual) == CameraControlFlags.Manual;
                        LogMessage("EnsureCameraStarted", $"Exposure capability read via VideoCaptureDevice.GetCameraPropertyRange/GetCameraProperty. RangeRead={rangeReadOk}, CurrentRead={currentReadOk}");

                        if (rangeReadOk)
                        {
                            LogMessage("EnsureCameraStarted", $"Exposure min={exposureMin}, max={exposureMax}, step={exposureStep}, default={exposureDefault}, rangeFlags={exposureRangeFlags}");
                        }
                        else
                        {
                            LogMessage("EnsureCameraStarted", "Exposure range could not be read from the UVC camera.");
                        }

                        if (currentReadOk)
                        {
                            LogMessage("EnsureCameraStarted", $"Exposure currentValue={exposureCurrentValue}, currentFlags={exposureCurrentFlags}, isAuto={isAuto}, isManual={isManual}");
                        }
                        else
                        {
                            LogMessage("EnsureCameraStarted", "Exposure current value could not be read from the UVC camera.");
                        }
                    }
                    catch (Exception ex)
                    {
                        LogMessage("EnsureCameraStarted", "Reading UVC exposure capability failed: " + ex.Message);
                    }

                    RefreshGainCapability("EnsureCameraStarted");
                    WriteDebugLog($"EnsureCameraStarted success. currentSelectedDeviceName={currentSelectedDeviceName}, currentSelectedDeviceMoniker={currentSelectedDeviceMoniker}, isNova200={IsSolsatecNova200Device(currentSelectedDeviceName, currentSelectedDeviceMoniker)}");
                    return;
                }
                catch (Exception ex)
                {
                    // A failed attempt detaches the handler and stops any half-started stream,
                    // then clears videoSource and cameraStarted, so the retry, or a later call,
                    // begins cleanly.
                    lastStartException = ex;
                    LogMessage(
                        "EnsureCameraStarted",
                        $"Failed to start selected video source. reason={selectionReason}, Name={deviceTry.Name}, MonikerString={deviceTry.MonikerString}, error={ex.Message}");
                    WriteDebugLog($"EnsureCameraStarted start failure. reason={selectionReason}, name={deviceTry.Name}, moniker={deviceTry.MonikerString}, exception={ex}");

                    try
                    {
                        if (videoSource != null)
                        {
                            if (newFrameHandler != null)
                            {
                                try { videoSource.NewFrame -= newFrameHandler; } catch { }
                                newFrameHandler = null;
                            }

                            if (videoSource.IsRunning)
                            {
                                try { videoSource.SignalToStop(); } catch { }
                                try { videoSource.WaitForStop(); } catch { }
                            }
                        }
                    }
                    catch
                    {
                    }

                    videoSource = null;
                    cameraStarted = false;

                    if (attemptIndex == 0 && shouldRetryWithDefaultDevice)
                    {
                        LogMessage("EnsureCameraStarted", "Retrying start with first video device fallback.");
                    }
                }
            }

            if (lastStartException != null)
            {
                LogMessage("EnsureCameraStarted", "Failed to start video source after fallback attempt: " + lastStartException.Message);
                WriteDebugLog($"EnsureCameraStarted exit failure. exception={lastStartException}");
                // Rethrown only when every attempt failed; SetConnected and StartExposure catch it
                // and log the message.
                throw lastStartException;
            }
        }
        #endregion

        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development

        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        internal static void ReadProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Camera";
                // Runs inside the static constructor after tl exists; a missing value falls back
                // to the defaults, so the trace logger is on by default.
                tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(DriverProgId, traceStateProfileName, string.Empty, traceStateDefault));
                comPort = driverProfile.GetValue(DriverProgId, comPortProfileName, string.Empty, comPortDefault);
            }
        }

        /// <summary>
        /// Write the device configuration to the ASCOM Profile store
        /// </summary>
        internal static void WriteProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Camera";
                // tl and comPort must both be set when this runs, because their current values are
                // what gets written.
                driverProfile.WriteValue(DriverProgId, traceStateProfileName, tl.Enabled.ToString());
                driverProfile.WriteValue(DriverProgId, comPortProfileName, comPort.ToString());
            }
        }

        /// <summary>
        /// Log helper function that takes identifier and message strings
        /// </summary>
        internal static void LogMessage(string identifier, string message)
        {
            // Every log call depends on tl: the static constructor creates it before anything
            // logs, and Dispose sets it to null as its last use.
            tl.LogMessageCrLf(identifier, message);
        }

        /// <summary>
        /// Log helper function that takes formatted strings and arguments
        /// </summary>
        internal static void LogMessage(string identifier, string message, params object[] args)
        {
            // Formats with string.Format, so literal braces in the message must be doubled
            // whenever this overload is used.
            var msg = string.Format(message, args);
            LogMessage(identifier, msg);
        }
        #endregion

        private sealed class CameraSelectionConfig
        {
            /// <summary>
            /// The defaults equal what SaveCameraSelectionConfig writes for a fresh install: the
            /// default keyword and empty name and moniker.
            /// </summary>
            public string PreferredBrandKeyword { get; set; } = defaultPreferredBrandKeyword;
            public string PreferredCameraName { get; set; } = string.Empty;
            public string PreferredCameraMoniker { get; set; } = string.Empty;
        }

        private sealed class DeviceProfile
        {
            /// <summary>
            /// A null active size means unknown; the active size is only written to the log, and
            /// the reported image size always comes from the frames.
            /// </summary>
            public int? ActiveWidth { get; set; }
            public int? ActiveHeight { get; set; }
            public string ModelName { get; set; } = "Generic UVC Camera";
            public string SensorName { get; set; } = "Generic UVC Camera";
            public double PixelSizeX { get; set; } = pixelSize;
            public double PixelSizeY { get; set; } = pixelSize;
            public string Notes { get; set; } = "Generic fallback profile";
        }
    }
}
