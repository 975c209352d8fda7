using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using System.Windows.Forms;
using ASCOM;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.TelvoNo.CameraSDK;

namespace ASCOM.TelvoNo.Camera
{

    /// <summary>
    /// ASCOM Camera hardware class for TelvoNoCamera.
    /// </summary>
    [HardwareClass()] // Class attribute flags this as a device hardware class that needs to be disposed by the local server when it exits.
    internal static class CameraHardware
    {
        internal const string traceStateProfileName = "Trace Level";
        internal const string traceStateDefault = "false";
        internal const string cameraOutputModeProfileName = "Camera Output Mode";
        internal const string cameraOutputModeDefault = "RAW8";
        internal const string conversionGainModeProfileName = "Conversion Gain Mode";
        internal const string conversionGainModeDefault = "HCG";
        internal const string cameraDeviceIdProfileName = "Camera Device ID";
        internal const string cameraDeviceIdDefault = "";
        internal const string cameraModelNameProfileName = "Camera Model Name";
        internal const string cameraModelNameDefault = "";
        private static string DriverProgId = ""; // ASCOM DeviceID (COM ProgID) for this driver, the value is set by the driver's class initialiser.
        private static string DriverDescription = ""; // The value is set by the driver's class initialiser.
        internal static string cameraDeviceId;
        internal static string cameraModelName;
        internal static CameraOutputMode cameraOutputMode;
        internal static ConversionGainMode conversionGainMode;

        private static bool driverConnectedState; // Backend driver connection state.
        private static bool runOnce = false; // Flag to enable "one-off" activities only to run once.
        internal static Util utilities;
        internal static AstroUtils astroUtilities;
        internal static TraceLogger tl;
        private static ICameraBackend cameraBackend;
        private static DateTime exposureStart = DateTime.MinValue;
        private static double cameraLastExposureDuration = 0.0;
        private static Array cameraImageArrayVariant;

        static CameraHardware()
        {
            try
            {
                // Create the hardware trace logger in the static initialiser.
                // All other initialisation should go in the InitialiseHardware method.
                tl = new TraceLogger("", "TelvoNo.Hardware");

                // DriverProgId has to be set here because it used by ReadProfile to get driver profile settings.
                // ReadProfile has to be called before InitialiseHardware so that Connected can check whether the simulator should be created.
                // This means that the ProgId can't be set in InitialiseHardware if we wanted to use Connected in InitialiseHardware.
                DriverProgId = Camera.DriverProgId;

                // Read the driver configuration
                ReadProfile();

                LogMessage("CameraHardware", $"Static initialiser completed.");
            }
            catch (Exception ex)
            {
                // The log call has its own try because tl itself may be what failed to construct.
                try { LogMessage("CameraHardware", $"Initialisation exception: {ex}"); } catch { }
                MessageBox.Show($"{ex.Message}", "Exception creating ASCOM.TelvoNo.Camera", MessageBoxButtons.OK, MessageBoxIcon.Error);
                // The rethrow surfaces as a TypeInitializationException, and every later use of
                // CameraHardware in this process fails the same way. The message box is the only
                // place the user sees the inner cause.
                throw;
            }
        }

        /// <summary>
        /// Initialise the driver - just set up the hardware variables, don't connect.
        /// </summary>
        internal static void InitialiseHardware()
        {
            LogMessage("InitialiseHardware", $"Start.");

            // This is a "one-off" activity that should only be run once when the first instance of the dirver is created.
            if (!runOnce)
            {
                LogMessage("InitialiseHardware", $"Starting one-off initialisation.");

                // Set up the driver details
                DriverDescription = Camera.DriverDescription;
                LogMessage("InitialiseHardware", $"ProgID: {DriverProgId}, Description: {DriverDescription}");

                // The connection flag is cleared only on this first pass; later instances see
                // whatever state earlier ones left.
                driverConnectedState = false;

                // Utility classes
                utilities = new Util();
                astroUtilities = new AstroUtils();
                LogMessage("InitialiseHardware", $"Completed basic initialisation");

                // Until this runs cameraBackend is null. The members that test for null (device
                // enumeration, SensorName, connect, disconnect, IsCameraConnected) cope with that;
                // the other members throw NullReferenceException.
                cameraBackend = new Touptek.ToupcamBackend();

                LogMessage("InitialiseHardware", $"One-off initialisation complete.");
                runOnce = true; // Set the flag to ensure that this only gets run once
            }
        }

        /// <summary>
        /// Display the device-specific driver configuration dialog, and persist any changed settings.
        /// </summary>
        public static void SetupDialog()
        {
            // The backend is closed while the dialog runs and reopened afterwards. That way
            // Connect is called with the model name, output mode and gain mode as those fields
            // stand once the dialog has closed, whether it returned OK or not.
            bool wasConnected = IsDriverConnected;
            if (wasConnected)
            {
                LogMessage("SetupDialog", "Disconnecting camera backend before setup dialog.");
                DisconnectCameraBackend();
            }

            using (SetupDialogForm F = new SetupDialogForm(tl))
            {
                if (F.ShowDialog() == DialogResult.OK)
                {
                    WriteProfile(); // Changes are now persisted
                }
            }

            if (wasConnected)
            {
                LogMessage("SetupDialog", "Reconnecting camera backend after setup dialog.");
                // A failed reopen is only shown to the user. The driver flag stays false, so
                // Connected then reads false.
                if (!ConnectCameraBackend())
                {
                    MessageBox.Show("Failed to reopen the camera with the current setup settings.", "Garnenor AutoguideCamera Setup", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
        }

        internal static IList<CameraDeviceInfo> EnumerateConnectedDevices()
        {
            // Before InitialiseHardware creates the backend, this returns an empty list rather
            // than null.
            return cameraBackend?.EnumerateConnectedDevices() ?? new List<CameraDeviceInfo>();
        }

        #region ICamera Implementation

        /// <summary>
        /// Returns the list of custom action names supported by this driver.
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
        /// Invokes the specified device-specific custom action.
        /// </summary>
        /// <param name="ActionName">A well known name agreed by interested parties that represents the action to be carried out.</param>
        /// <param name="ActionParameters">List of required parameters or an <see cref="String.Empty"/> string if none are required.</param>
        /// <returns>A string response. The meaning of returned strings is set by the driver author.
        /// <para>Suppose filter wheels start to appear with automatic wheel changers; new actions could be <c>QueryWheels</c> and <c>SelectWheel</c>. The former returning a formatted list
        /// of wheel names and the second taking a wheel name and making the change, returning appropriate values to indicate success or failure.</para>
        /// </returns>
        public static string Action(string actionName, string actionParameters)
        {
            LogMessage("Action", $"Action {actionName}, parameters {actionParameters} is not implemented");
            throw new ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        /// <summary>
        /// Transmits an arbitrary string to the device and does not wait for a response.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="Command">The literal command string to be transmitted.</param>
        /// <param name="Raw">
        /// if set to <see langword="true" /> the string is transmitted 'as-is'.
        /// If set to <see langword="false" /> then protocol framing characters may be added prior to transmission.
        /// </param>
        /// <exception cref="MethodNotImplementedException"></exception>
        public static void CommandBlind(string command, bool raw)
        {
            // The connection check runs first, so a disconnected driver reports
            // NotConnectedException rather than MethodNotImplementedException.
            CheckCameraAvailable("CommandBlind");

            throw new MethodNotImplementedException($"CommandBlind - Command:{command}, Raw: {raw}.");
        }

        /// <summary>
        /// Transmits an arbitrary string to the device and waits for a boolean response.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="Command">The literal command string to be transmitted.</param>
        /// <param name="Raw">
        /// if set to <see langword="true" /> the string is transmitted 'as-is'.
        /// If set to <see langword="false" /> then protocol framing characters may be added prior to transmission.
        /// </param>
        /// <returns>
        /// Returns the interpreted boolean response received from the device.
        /// </returns>
        /// <exception cref="MethodNotImplementedException"></exception>
        public static bool CommandBool(string command, bool raw)
        {
            CheckCameraAvailable("CommandBool");

            throw new MethodNotImplementedException($"CommandBool - Command:{command}, Raw: {raw}.");
        }

        /// <summary>
        /// Transmits an arbitrary string to the device and waits for a string response.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="Command">The literal command string to be transmitted.</param>
        /// <param name="Raw">
        /// if set to <see langword="true" /> the string is transmitted 'as-is'.
        /// If set to <see langword="false" /> then protocol framing characters may be added prior to transmission.
        /// </param>
        /// <returns>
        /// Returns the string response received from the device.
        /// </returns>
        /// <exception cref="MethodNotImplementedException"></exception>
        public static string CommandString(string command, bool raw)
        {
            CheckCameraAvailable("CommandString");

            throw new MethodNotImplementedException($"CommandString - Command:{command}, Raw: {raw}.");
        }

        /// <summary>
        /// Deterministically release both managed and unmanaged resources that are used by this class.
        /// </summary>
        /// <remarks>
        /// Do not call this method from the Dispose method in your driver class.
        ///
        /// This is because this hardware class is decorated with the <see cref="HardwareClassAttribute"/> attribute and this Dispose() method will be called 
        /// automatically by the local server executable when it is irretrievably shutting down. This gives you the opportunity to release managed and unmanaged 
        /// resources in a timely fashion and avoid any time delay between local server close down and garbage collection by the .NET runtime.
        ///
        /// For the same reason, do not call the SharedResources.Dispose() method from this method. Any resources used in the static shared resources class
        /// itself should be released in the SharedResources.Dispose() method as usual. The SharedResources.Dispose() method will be called automatically 
        /// by the local server just before it shuts down.
        /// 
        /// </remarks>
        public static void Dispose()
        {
            // Each step has its own try so that one failure does not stop the later resources from
            // being released. This first log call is wrapped because tl may already be null.
            try { LogMessage("Dispose", $"Disposing of assets and closing down."); } catch { }

            try
            {
                // Clean up the trace logger and utility objects
                tl.Enabled = false;
                tl.Dispose();
                // From here on LogMessage throws NullReferenceException, so nothing after this
                // point may log.
                tl = null;
            }
            catch { }

            try
            {
                utilities.Dispose();
                utilities = null;
            }
            catch { }

            try
            {
                astroUtilities.Dispose();
                astroUtilities = null;
            }
            catch { }
        }

        /// <summary>
        /// Set True to connect to the device hardware. Set False to disconnect from the device hardware.
        /// You can also read the property to check whether it is connected. This reports the current hardware state.
        /// </summary>
        /// <value><see langword="true" /> if connected to the hardware; otherwise, <see langword="false" />.</value>
        public static bool Connected
        {
            get
            {
                LogMessage("Connected", $"Get {IsDriverConnected}");
                return IsDriverConnected;
            }
            set
            {
                LogMessage("Connected", $"Set {value}");
                // When the requested state equals the driver flag, a disconnect request returns at
                // once. A connect request returns only while the backend still reports a live
                // link; if the camera dropped out behind the driver's back, the request falls
                // through and connects again.
                if (value == IsDriverConnected)
                {
                    if (!value || IsCameraConnected)
                        return;
                }

                if (value)
                {
                    LogMessage("Connected Set", "Connecting");
                    ConnectCameraBackend();
                }
                else
                {
                    LogMessage("Connected Set", "Disconnecting");
                    DisconnectCameraBackend();
                }
            }
        }

        /// <summary>
        /// Returns a description of the device, such as manufacturer and model number. Any ASCII characters may be used.
        /// </summary>
        /// <value>The description.</value>
        public static string Description
        {
            get
            {
                LogMessage("Description Get", DriverDescription);
                return DriverDescription;
            }
        }

        /// <summary>
        /// Returns a string containing driver descriptive information.
        /// </summary>
        public static string DriverInfo
        {
            get
            {
                Version driverVersion = Assembly.GetExecutingAssembly().GetName().Version;
                string driverInfo = $"Information about the driver itself. Version: {driverVersion.Major}.{driverVersion.Minor}";
                LogMessage("DriverInfo Get", driverInfo.ToString());
                return driverInfo;
            }
        }

        /// <summary>
        /// Returns a string containing driver version information.
        /// </summary>
        public static string DriverVersion
        {
            get
            {
                // Get our own assembly and report its version number
                Version driverVersion = Assembly.GetExecutingAssembly().GetName().Version;
                string driverVersionString = $"{driverVersion.Major}.{driverVersion.Minor}";
                LogMessage("DriverVersion Get", driverVersionString);
                return driverVersionString;
            }
        }

        /// <summary>
        /// Returns the device's interface version number.
        /// </summary>
        public static short InterfaceVersion
        {
            get
            {
                // set by the driver wizard
                LogMessage("InterfaceVersion Get", "3");
                // Version 3 is the ICameraV3 interface, which is the one that defines members such
                // as Offset, Gains and SubExposureDuration.
                return Convert.ToInt16("3");
            }
        }

        /// <summary>
        /// Returns the short name of the driver, for display purposes.
        /// </summary>
        public static string Name
        {
            get
            {
                string name = "Short driver name - please customise";
                LogMessage("Name Get", name);
                return name;
            }
        }
        #endregion

        #region ICamera Implementation
        /// <summary>
        /// Aborts the current exposure, if any, and returns the camera to Idle state.
        /// </summary>
        internal static void AbortExposure()
        {
            LogMessage("AbortExposure", $"Not implemented");
            throw new MethodNotImplementedException("AbortExposure");
        }

        /// <summary>
        /// Returns the X offset of the Bayer matrix, as defined in SensorType.
        /// </summary>
        internal static short BayerOffsetX
        {
            get
            {
                tl.LogMessage("BayerOffsetX Get", "0");
                return 0;
            }
        }

        /// <summary>
        /// Returns the Y offset of the Bayer matrix, as defined in SensorType.
        /// </summary>
        internal static short BayerOffsetY
        {
            get
            {
                tl.LogMessage("BayerOffsetY Get", "0");
                return 0;
            }
        }

        internal static short BinX
        {
            get
            {
                LogMessage("BinX Get", cameraBackend.BinX.ToString());
                return cameraBackend.BinX;
            }
            set
            {
                LogMessage("BinX Set", value.ToString());
                if (value < 1)
                {
                    throw new ASCOM.InvalidValueException("BinX", value.ToString(), "1 or greater");
                }

                // The upper bound comes from the backend, and the error reports that maximum. NumX
                // and StartX are not revisited when the bin changes.
                if (value > cameraBackend.MaxBinX)
                {
                    throw new ASCOM.InvalidValueException("BinX", value.ToString(), cameraBackend.MaxBinX.ToString());
                }

                cameraBackend.BinX = value;
            }
        }

        internal static short BinY
        {
            get
            {
                LogMessage("BinY Get", cameraBackend.BinY.ToString());
                return cameraBackend.BinY;
            }
            set
            {
                LogMessage("BinY Set", value.ToString());
                if (value < 1)
                {
                    throw new ASCOM.InvalidValueException("BinY", value.ToString(), "1 or greater");
                }

                // Same bounds as BinX, taken from the backend's MaxBinY.
                if (value > cameraBackend.MaxBinY)
                {
                    throw new ASCOM.InvalidValueException("BinY", value.ToString(), cameraBackend.MaxBinY.ToString());
                }

                cameraBackend.BinY = value;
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

        internal static CameraStates CameraState
        {
            get
            {
                // Only these two states are ever reported. Whatever the backend does outside an
                // exposure shows as Idle.
                CameraStates cameraState = cameraBackend.IsExposureInProgress
                    ? CameraStates.cameraExposing
                    : CameraStates.cameraIdle;
                LogMessage("CameraState Get", cameraState.ToString());
                return cameraState;
            }
        }

        internal static int CameraXSize
        {
            get
            {
                LogMessage("CameraXSize Get", cameraBackend.CameraXSize.ToString());
                return cameraBackend.CameraXSize;
            }
        }

        internal static int CameraYSize
        {
            get
            {
                LogMessage("CameraYSize Get", cameraBackend.CameraYSize.ToString());
                return cameraBackend.CameraYSize;
            }
        }

        internal static bool CanAbortExposure
        {
            get
            {
                LogMessage("CanAbortExposure Get", false.ToString());
                return false;
            }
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
                LogMessage("CanPulseGuide Get", cameraBackend.CanPulseGuide.ToString());
                return cameraBackend.CanPulseGuide;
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
            }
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
                LogMessage("ElectronsPerADU Get", "Not implemented");
                throw new PropertyNotImplementedException("ElectronsPerADU", false);
            }
        }

        internal static double ExposureMax
        {
            get
            {
                LogMessage("ExposureMax Get", cameraBackend.ExposureMaxSec.ToString());
                return cameraBackend.ExposureMaxSec;
            }
        }

        internal static double ExposureMin
        {
            get
            {
                LogMessage("ExposureMin Get", cameraBackend.ExposureMinSec.ToString());
                return cameraBackend.ExposureMinSec;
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

        internal static short Gain
        {
            get
            {
                LogMessage("Gain Get", cameraBackend.Gain.ToString());
                return cameraBackend.Gain;
            }
            set
            {
                LogMessage("Gain Set", value.ToString());
                cameraBackend.Gain = value;
            }
        }

        internal static short GainMax
        {
            get
            {
                LogMessage("GainMax Get", cameraBackend.GainMax.ToString());
                return cameraBackend.GainMax;
            }
        }

        internal static short GainMin
        {
            get
            {
                LogMessage("GainMin Get", cameraBackend.GainMin.ToString());
                return cameraBackend.GainMin;
            }
        }

        internal static ArrayList Gains
        {
            get
            {
                LogMessage("Gains Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("Gains", true);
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

        internal static object ImageArray
        {
            get
            {
                if (!cameraBackend.ImageReady)
                {
                    LogMessage("ImageArray Get", $"Throwing InvalidOperationException because of a call to ImageArray before the first image has been taken!");
                    throw new InvalidOperationException("Call to ImageArray before the first image has been taken!");
                }
                else
                {
                    return cameraBackend.ImageArray;
                }
            }
        }

        internal static object ImageArrayVariant
        {
            get
            {
                if (!cameraBackend.ImageReady)
                {
                    LogMessage("ImageArrayVariant Get", $"Throwing InvalidOperationException because of a call to ImageArrayVariant before the first image has been taken!");
                    throw new InvalidOperationException("Call to ImageArrayVariant before the first image has been taken!");
                }
                else
                {
                    // The image's values, boxed, in an array of its own shape ([x, y] or [x, y, colour]).
                    Array image = (Array)cameraBackend.ImageArray;
                    int[] lengths = new int[image.Rank];
                    for (int i = 0; i < lengths.Length; i++) lengths[i] = image.GetLength(i);
                    cameraImageArrayVariant = Array.CreateInstance(typeof(object), lengths);
                    Array.Copy(image, cameraImageArrayVariant, image.Length);
                    return cameraImageArrayVariant;
                }
            }
        }

        internal static bool ImageReady
        {
            get
            {
                LogMessage("ImageReady Get", cameraBackend.ImageReady.ToString());
                return cameraBackend.ImageReady;
            }
        }

        internal static bool IsPulseGuiding
        {
            get
            {
                LogMessage("IsPulseGuiding Get", cameraBackend.IsPulseGuiding.ToString());
                return cameraBackend.IsPulseGuiding;
            }
        }

        internal static double LastExposureDuration
        {
            get
            {
                if (!cameraBackend.ImageReady)
                {
                    LogMessage("LastExposureDuration Get", $"Throwing InvalidOperationException because of a call to LastExposureDuration before the first image has been taken!");
                    throw new InvalidOperationException("Call to LastExposureDuration before the first image has been taken!");
                }
                else
                {
                    LogMessage("LastExposureDuration Get", cameraLastExposureDuration.ToString());
                    return cameraLastExposureDuration;
                }
            }
        }

        internal static string LastExposureStartTime
        {
            get
            {
                if (!cameraBackend.ImageReady)
                {
                    LogMessage("LastExposureStartTime Get", $"Throwing InvalidOperationException because of a call to LastExposureStartTime before the first image has been taken!");
                    throw new InvalidOperationException("Call to LastExposureStartTime before the first image has been taken!");
                }
                else
                {
                    // The start time is the UTC clock reading taken in StartExposure, formatted
                    // to whole seconds.
                    string exposureStartString = exposureStart.ToString("yyyy-MM-ddTHH:mm:ss");
                    LogMessage("LastExposureStartTime Get", exposureStartString.ToString());
                    return exposureStartString;
                }
            }
        }

        internal static int MaxADU
        {
            get
            {
                int maxADU = 0;
                // The full-scale value follows the output mode. The 8-bit modes give 2^8 - 1 = 255
                // (per channel for RGB24), and the 12-bit mode gives 2^12 - 1 = 4095. Any other
                // mode leaves 0.
                switch (cameraBackend.OutputMode)
                {
                    case CameraOutputMode.RAW8:
                        maxADU = 255;
                        break;
                    case CameraOutputMode.RAW12:
                        maxADU = 4095;
                        break;
                    case CameraOutputMode.RGB24:
                        maxADU = 255;
                        break;
                }
                LogMessage("MaxADU Get", maxADU.ToString());
                return maxADU;
            }
        }

        internal static short MaxBinX
        {
            get
            {
                LogMessage("MaxBinX Get", cameraBackend.MaxBinX.ToString());
                return cameraBackend.MaxBinX;
            }
        }

        internal static short MaxBinY
        {
            get
            {
                LogMessage("MaxBinY Get", cameraBackend.MaxBinY.ToString());
                return cameraBackend.MaxBinY;
            }
        }

        internal static int NumX
        {
            get
            {
                LogMessage("NumX Get", cameraBackend.NumX.ToString());
                return cameraBackend.NumX;
            }
            set
            {
                // The limit uses the current BinX, so binning has to be set before NumX. Integer
                // division drops partial bins: 1280 / 3 = 426. A later bin change does not recheck
                // NumX.
                int numXMax = cameraBackend.CameraXSize / cameraBackend.BinX;

                if (value < 1)
                {
                    throw new InvalidValueException("NumX", value.ToString(), $"1 or greater");
                }

                if (value > numXMax)
                {
                    throw new InvalidValueException("NumX", value.ToString(), $"{numXMax}");
                }

                cameraBackend.NumX = value;
                LogMessage("NumX set", $"{value}");
            }
        }

        internal static int NumY
        {
            get
            {
                LogMessage("NumY Get", cameraBackend.NumY.ToString());
                return cameraBackend.NumY;
            }
            set
            {
                // Same rule as NumX, using the current BinY; partial bins are dropped.
                int numYMax = cameraBackend.CameraYSize / cameraBackend.BinY;

                if (value < 1)
                {
                    throw new InvalidValueException("NumY", value.ToString(), $"1 or greater");
                }

                if (value > numYMax)
                {
                    throw new InvalidValueException("NumY", value.ToString(), $"{numYMax}");
                }

                cameraBackend.NumY = value;
                LogMessage("NumY set", $"{value}");
            }
        }

        internal static int Offset
        {
            get
            {
                LogMessage("Offset Get", "Not implemented");
                throw new PropertyNotImplementedException("Offset", false);
            }
            set
            {
                LogMessage("Offset Set", "Not implemented");
                throw new PropertyNotImplementedException("Offset", true);
            }
        }

        internal static int OffsetMax
        {
            get
            {
                LogMessage("OffsetMax Get", "Not implemented");
                throw new PropertyNotImplementedException("OffsetMax", false);
            }
        }

        internal static int OffsetMin
        {
            get
            {
                LogMessage("OffsetMin Get", "Not implemented");
                throw new PropertyNotImplementedException("OffsetMin", true);
            }
        }

        internal static ArrayList Offsets
        {
            get
            {
                LogMessage("Offsets Get", "Not implemented");
                throw new PropertyNotImplementedException("Offsets", true);
            }
        }

        internal static short PercentCompleted
        {
            get
            {
                LogMessage("PercentCompleted Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("PercentCompleted", false);
            }
        }

        internal static double PixelSizeX
        {
            get
            {
                LogMessage("PixelSizeX Get", cameraBackend.PixelSizeX.ToString());
                return cameraBackend.PixelSizeX;
            }
        }

        internal static double PixelSizeY
        {
            get
            {
                LogMessage("PixelSizeY Get", cameraBackend.PixelSizeY.ToString());
                return cameraBackend.PixelSizeY;
            }
        }

        internal static void PulseGuide(GuideDirections Direction, int Duration)
        {
            // The capability check comes first, so a camera without guide output gets
            // MethodNotImplementedException even when the duration is invalid. A duration of zero
            // is passed on. The log entry is written only after the backend call returns.
            if (!CanPulseGuide)
            {
                throw new MethodNotImplementedException("PulseGuide");
            }

            if (Duration < 0)
            {
                throw new InvalidValueException("PulseGuide", Duration.ToString(), "0 or greater");
            }

            cameraBackend.PulseGuide(Direction, Duration);
            LogMessage("PulseGuide", $"Direction: {Direction}, Duration: {Duration}");
        }

        internal static short ReadoutMode
        {
            get
            {
                LogMessage("ReadoutMode Get", "Not implemented");
                throw new PropertyNotImplementedException("ReadoutMode", false);
            }
            set
            {
                LogMessage("ReadoutMode Set", "Not implemented");
                throw new PropertyNotImplementedException("ReadoutMode", true);
            }
        }

        internal static ArrayList ReadoutModes
        {
            get
            {
                LogMessage("ReadoutModes Get", "Not implemented");
                throw new PropertyNotImplementedException("ReadoutModes", false);
            }
        }

        internal static string SensorName
        {
            get
            {
                // Returns an empty string rather than throwing when no backend has been created.
                string sensorName = cameraBackend?.SensorName ?? string.Empty;
                LogMessage("SensorName Get", sensorName);
                return sensorName;
            }
        }

        internal static SensorType SensorType
        {
            get
            {
                SensorType sensorType = SensorType.Monochrome;
                // Raw modes are reported as an RGGB mosaic, matching the 0,0 offsets from
                // BayerOffsetX and BayerOffsetY. RGB24 is reported as Color, and any other mode as
                // Monochrome.
                switch (cameraBackend.OutputMode)
                {
                    case CameraOutputMode.RAW8:
                        sensorType = SensorType.RGGB;
                        break;
                    case CameraOutputMode.RAW12:
                        sensorType = SensorType.RGGB;
                        break;
                    case CameraOutputMode.RGB24:
                        sensorType = SensorType.Color;
                        break;
                }
                LogMessage("SensorType Get", sensorType.ToString());
                return sensorType;
            }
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

        internal static void StartExposure(double Duration, bool Light)
        {
            // Zero is allowed; only negative durations are rejected.
            if (Duration < 0.0)
            {
                throw new InvalidValueException("StartExposure", Duration.ToString(), "0.0 upwards");
            }

            // CanAsymmetricBin is false, so unequal bins are refused here. The BinX and BinY
            // setters accept each axis on its own.
            if (cameraBackend.BinX != cameraBackend.BinY)
            {
                throw new InvalidValueException("StartExposure", $"{cameraBackend.BinX}x{cameraBackend.BinY}", "symmetric binning");
            }

            // Binned coordinates are scaled back to sensor pixels before comparing. With
            // CameraXSize 1280, BinX 2, StartX 100 and NumX 560: (100 + 560) * 2 = 1320 > 1280, so
            // the request is rejected and the message gives the binned width 640. This is the only
            // place where start and size are checked together.
            if (((cameraBackend.StartX + cameraBackend.NumX) * cameraBackend.BinX) > cameraBackend.CameraXSize)
            {
                throw new InvalidValueException("StartExposure", $"{cameraBackend.StartX} + {cameraBackend.NumX}", (cameraBackend.CameraXSize / cameraBackend.BinX).ToString());
            }

            // Same rule for the Y axis, using BinY and CameraYSize.
            if (((cameraBackend.StartY + cameraBackend.NumY) * cameraBackend.BinY) > cameraBackend.CameraYSize)
            {
                throw new InvalidValueException("StartExposure", $"{cameraBackend.StartY} + {cameraBackend.NumY}", (cameraBackend.CameraYSize / cameraBackend.BinY).ToString());
            }

            // Duration and start time are recorded before the backend call, so they are updated
            // even if that call throws. LastExposureDuration and LastExposureStartTime return them
            // only while ImageReady is true.
            cameraLastExposureDuration = Duration;
            exposureStart = DateTime.UtcNow;

            cameraBackend.StartExposure(Duration, Light);

            LogMessage("StartExposure", Duration.ToString() + " " + Light.ToString());
        }

        internal static int StartX
        {
            get
            {
                LogMessage("StartX Get", cameraBackend.StartX.ToString());
                return cameraBackend.StartX;
            }
            set
            {
                if (value < 0)
                {
                    throw new InvalidValueException("StartX", value.ToString(), "0 or greater");
                }

                // This is the last valid binned column: 1280 / 2 - 1 = 639. StartX is checked on
                // its own here, and whether StartX + NumX fits is left to StartExposure.
                int startXMax = (cameraBackend.CameraXSize / cameraBackend.BinX) - 1;
                if (value > startXMax)
                {
                    throw new InvalidValueException("StartX", value.ToString(), $"0 to {startXMax}");
                }

                cameraBackend.StartX = value;
                LogMessage("StartX Set", value.ToString());
            }
        }

        internal static int StartY
        {
            get
            {
                LogMessage("StartY Get", cameraBackend.StartY.ToString());
                return cameraBackend.StartY;
            }
            set
            {
                if (value < 0)
                {
                    throw new InvalidValueException("StartY", value.ToString(), "0 or greater");
                }

                // Same rule as StartX for rows; the combined fit with NumY is checked in
                // StartExposure.
                int startYMax = (cameraBackend.CameraYSize / cameraBackend.BinY) - 1;
                if (value > startYMax)
                {
                    throw new InvalidValueException("StartY", value.ToString(), $"0 to {startYMax}");
                }
                cameraBackend.StartY = value;

                LogMessage("StartY set", value.ToString());
            }
        }

        internal static void StopExposure()
        {
            LogMessage("StopExposure", "Not implemented");
            throw new MethodNotImplementedException("StopExposure");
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
        #endregion

        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development

        /// <summary>
        /// Gets a value indicating whether ASCOM device is physically connected.
        /// </summary>
        /// <value><see langword="true"/> if ASCOM device physically connected; otherwise, <see langword="false"/>.</value>
        private static bool IsDriverConnected
        {
            get
            {
                return driverConnectedState;
            }
        }

        private static bool IsCameraConnected
        {
            get
            {
                // A backend that has not been created counts as not connected.
                return cameraBackend != null && cameraBackend.IsConnected;
            }
        }

        private static bool ConnectCameraBackend()
        {
            // The flag ends false when no backend exists or Connect returns false, so a failed
            // connect leaves the driver reporting disconnected.
            driverConnectedState = cameraBackend != null && cameraBackend.Connect(cameraModelName, cameraOutputMode, conversionGainMode);
            LogMessage("ConnectCameraBackend", $"Connected: {driverConnectedState}");
            return driverConnectedState;
        }

        private static void DisconnectCameraBackend()
        {
            // The flag is cleared even when no backend exists, so a disconnect always leaves the
            // driver reporting false.
            cameraBackend?.Disconnect();

            driverConnectedState = false;
            LogMessage("DisconnectCameraBackend", "Disconnected.");
        }

        internal static void CheckCameraAvailable(string message)
        {
            // These are two separate conditions. The driver flag records what the client asked
            // for, and the backend link records whether the camera is still attached. The second
            // message marks a camera lost while the driver still counts as connected.
            if (!IsDriverConnected)
            {
                throw new NotConnectedException(message);
            }

            if (!IsCameraConnected)
            {
                throw new NotConnectedException($"Camera is disconnected: {message}");
            }
        }

        /// <summary>
        /// Reads the ASCOM profile from registry.
        /// </summary>
        internal static void ReadProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Camera";
                // Trace state is read before the enum values so that their invalid-value warnings
                // can reach the log. Convert.ToBoolean throws FormatException on text other than
                // "True" or "False" (any case), and that exception leaves the static initialiser.
                tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(DriverProgId, traceStateProfileName, string.Empty, traceStateDefault));
                cameraDeviceId = driverProfile.GetValue(DriverProgId, cameraDeviceIdProfileName, string.Empty, cameraDeviceIdDefault);
                cameraModelName = driverProfile.GetValue(DriverProgId, cameraModelNameProfileName, string.Empty, cameraModelNameDefault);
                cameraOutputMode = ReadEnumProfileValue(driverProfile, cameraOutputModeProfileName, cameraOutputModeDefault, CameraOutputMode.RAW8);
                // A missing entry yields the default string passed in. Only a stored value that
                // fails to parse, or names no member, yields the fallback given here.
                conversionGainMode = ReadEnumProfileValue(driverProfile, conversionGainModeProfileName, conversionGainModeDefault, ConversionGainMode.LCG);

            }
        }

        /// <summary>
        /// Writes the ASCOM profile from registry.
        /// </summary>
        internal static void WriteProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Camera";
                // bool.ToString gives "True" or "False", which Convert.ToBoolean reads back in
                // ReadProfile.
                driverProfile.WriteValue(DriverProgId, traceStateProfileName, tl.Enabled.ToString());
                driverProfile.WriteValue(DriverProgId, cameraDeviceIdProfileName, cameraDeviceId ?? string.Empty);
                driverProfile.WriteValue(DriverProgId, cameraModelNameProfileName, cameraModelName ?? string.Empty);
                // Enums are stored by name, which is the form ReadEnumProfileValue parses back.
                driverProfile.WriteValue(DriverProgId, cameraOutputModeProfileName, cameraOutputMode.ToString());
                driverProfile.WriteValue(DriverProgId, conversionGainModeProfileName, conversionGainMode.ToString());
            }
        }

        private static TEnum ReadEnumProfileValue<TEnum>(Profile driverProfile, string profileName, string defaultValue, TEnum fallbackValue)
            where TEnum : struct
        {
            string configuredValue = driverProfile.GetValue(DriverProgId, profileName, string.Empty, defaultValue);
            TEnum parsedValue;
            // Enum.TryParse also accepts numeric text and comma lists, so "7" can parse to a value
            // with no named member; IsDefined rejects those. The parse is case sensitive and an
            // empty string fails, so both of these fall through to the fallback.
            if (Enum.TryParse(configuredValue, out parsedValue) && Enum.IsDefined(typeof(TEnum), parsedValue))
            {
                return parsedValue;
            }

            // This goes through tl, so it is written only when the trace flag read first in
            // ReadProfile is on.
            LogMessage("ReadProfile", $"Invalid {profileName}: {configuredValue}. Using {fallbackValue}.");
            return fallbackValue;
        }

        /// <summary>
        /// Log helper function that takes formatted strings and arguments
        /// </summary>
        /// <param name="identifier"></param>
        /// <param name="message"></param>
        /// <param name="args"></param>
        internal static void LogMessage(string identifier, string message)
        {
            tl.LogMessageCrLf(identifier, message);
        }

        internal static void LogMessage(string identifier, string message, params object[] args)
        {
            // string.Format treats braces in message as placeholders, so literal braces in a
            // message throw FormatException here. Calls with no extra arguments bind to the
            // two-parameter overload and skip formatting.
            var msg = string.Format(message, args);
            LogMessage(identifier, msg);
        }
        #endregion
    }
}
