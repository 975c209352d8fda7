/*
 * Exposes a DLAPI camera to ASCOM clients as an ICameraV2 COM driver. One static DLGateway is
 * shared by every instance and by queryCameras, and the constructor creates it only when it is
 * missing. Setting Connected to true refreshes the camera list, picks the camera by the configured
 * serial index and chooses the main or external sensor. It then pushes the persisted settings to
 * that sensor, resets the subframe to the full unbinned sensor and clears any frame left waiting.
 * Clients then set binning and region through the subframe, call StartExposure, and read
 * ImageArray, which downloads the finished frame once and reshapes its flat buffer into an [x, y]
 * array. ReadoutMode translates between ASCOM list indices and sensor mode numbers through the
 * readoutModeSupport table.
 */
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using DLAPIWrapperLib;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.PriraDex
{
    /// <summary>
    /// The fixed GUID is the COM class identity that the registration functions below record.
    /// ClassInterfaceType.None means COM clients reach the class only through the ICameraV2
    /// interface.
    /// </summary>
    [Guid("DA0B4343-2B49-4175-BC5B-1B4D9AF78FE0")]
    [ClassInterface(ClassInterfaceType.None)]
    public class CameraExt : ICameraV2
    {
        #region ASCOM Registration
        // Register or unregister driver for ASCOM.
        // This is harmless if already registered/unregistered.
        private static void RegUnregASCOM(bool bRegister)
        {
            // The Profile is disposed when the using block ends. DeviceType must be set before
            // Register or Unregister so that the driverID entry lands under the Camera device
            // type.
            using (Utilities.Profile P = new Utilities.Profile())
            {
                P.DeviceType = "Camera";
                if (bRegister)
                {
                    P.Register(CameraExt.driverID, CameraExt.driverDescription);
                }
                else
                {
                    P.Unregister(CameraExt.driverID);
                }
            }
        }
        
        /// <summary>
        /// Runs during COM registration of the assembly. The Type argument is not used, because
        /// registration is keyed only by the static driverID and driverDescription.
        /// </summary>
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            RegUnregASCOM(true);
        }

        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            RegUnregASCOM(false);
        }
        #endregion
        #region Fields
        /// <summary>
        /// driverID is the key under which the driver is registered with the ASCOM Profile. The
        /// trace level is also stored and read under this key.
        /// </summary>
        internal static string driverID = "ASCOM.PriraDex.CameraExt";
        private static string driverDescription = "PriraDex (Camera 2)";
        internal static string comPortProfileName = "COM Port";
        internal static string comPortDefault = "COM1";
        /// <summary>
        /// ReadProfile reads the trace flag under this value name and WriteProfile writes it there.
        /// traceStateDefault is what bool.TryParse sees when the stored value cannot be read.
        /// </summary>
        internal static string traceStateProfileName = "Trace Level";
        internal static string traceStateDefault = "false";

        /// <summary>
        /// Holds the persisted settings: serial index, sensor choice, readout default, gains, fan
        /// and preflash options. ReadProfile loads it with Load(false), while Connected and
        /// syncSoftwareConfig reload it with Load(true).
        /// </summary>
        private PersistedValues config;
        private bool connectedState;
        private Util utilities;
        private AstroUtils astroUtilities;
        /// <summary>
        /// This is static, so every CameraExt instance and the static queryCameras share one
        /// gateway. A constructor call creates it only when none exists.
        /// </summary>
        private static DLGateway gateway;
        private DLCam camera;
        private DLSensor sensor;
        private DLImage image;
        private DLTEC tec;
        private DLFW fw;
        /// <summary>
        /// Both image buffers are reallocated on every read of ImageArray or ImageArrayVariant, at
        /// the size of the current image's subframe.
        /// </summary>
        private int[,] imageBuffer;
        private object[,] imageBufferVariant;
        /// <summary>
        /// Binning, origin and size of the next exposure. StartExposure's bounds checks multiply
        /// left and width by the bin factor, so origin and size are in binned pixels. BinX, BinY,
        /// NumX, NumY, StartX and StartY write straight into this value, and Connected resets it.
        /// </summary>
        private Subframe subframe;
        private ExposureOptions expOptions;
        /// <summary>
        /// DateTime.MinValue marks that no exposure has started yet. LastExposureDuration and
        /// LastExposureStartTime throw while it still has that value.
        /// </summary>
        private DateTime exposureStart;
        /// <summary>
        /// StartExposure sets this and DownloadImage clears it once the download has begun. While
        /// it is true, reading an image array triggers a fresh download. Otherwise the last fetched
        /// image is reused.
        /// </summary>
        private bool exposing;
        /// <summary>
        /// Lets CameraState report cameraExposing exactly once for a frame that is already ready to
        /// download. A client polling after StartExposure therefore sees an exposing state even
        /// when a short exposure finished between polls. StartExposure clears it.
        /// </summary>
        private bool reportedExposing;
        /// <summary>
        /// The readout mode number chosen at connect time: the configured default, or the table
        /// default when the configured value is negative.
        /// </summary>
        private int dfltROMode;
        /// <summary>
        /// Static, so every instance and the static LogMessage share one logger. Each constructor
        /// replaces it with a new TraceLogger and Dispose sets it to null.
        /// </summary>
        internal static TraceLogger tl;
        /// <summary>
        /// ReadProfile clears serialString. When the configured camera cannot be opened, Connected
        /// puts this serialString into its error message.
        /// </summary>
        public static CameraConnectionDetails connectionSettings { get; set; } = new CameraConnectionDetails();
        /// <summary>
        /// Set by Connected from config.useExtSensor. CameraState, DownloadImage and ImageReady
        /// read it to decide whether the external or the main sensor status field describes the
        /// active sensor.
        /// </summary>
        public static bool connectionUseExtSensor { get; set; } = false;

        /// <summary>
        /// Maps an ASCOM readout index, which is a position in supportedModes, to a sensor readout
        /// mode number. For a list {1, 2, 3, 4, 5}, index 0 is mode 1 and index 4 is mode 5.
        /// defaultMode is a mode number, not an index.
        /// </summary>
        internal class ReadoutModeSupport {
            public int defaultMode { get; set; }
            public List<int> supportedModes { get; set; }
            public bool isModeSupported(int mode)
            {
                // Tests a mode number against the list, not an index.
                return supportedModes.Contains(mode);
            }
            public bool isInRange(int id)
            {
                // Tests an index into supportedModes, not a mode number. With {1, 2, 3}, an
                // argument of 2 is in range and means mode 3, while 3 is out of range.
                return (id >= 0) && (id < supportedModes.Count);
            }
        }
        /// <summary>
        /// Only the three GSENSE models listed here get index-to-mode translation in ReadoutMode
        /// and ReadoutModes. Every other model passes readout values through unchanged, and
        /// Connected falls back to mode 0 for them.
        /// </summary>
        internal static Dictionary<SensorModel, ReadoutModeSupport> readoutModeSupport = new Dictionary<SensorModel, ReadoutModeSupport>()
        {
            { SensorModel.SensorModelGSENSE4040,    new ReadoutModeSupport() { defaultMode = 1, supportedModes = new List<int> { 1, 2, 3 } } },
            { SensorModel.SensorModelGSENSE4040BSI, new ReadoutModeSupport() { defaultMode = 1, supportedModes = new List<int> { 1, 2, 3 } } },
            { SensorModel.SensorModelGSENSE2020,    new ReadoutModeSupport() { defaultMode = 1, supportedModes = new List<int> { 1, 2, 3, 4, 5 } }}
        };
        #endregion
        #region Camera Functionality
        /// <summary>
        /// This function will call the gateway query function and return the details
        /// </summary>
        /// <returns></returns>
        public static List<CameraConnectionDetails> queryCameras()
        {
            // Uses the static gateway, which is created only by the CameraExt constructor. At
            // least one instance must therefore have been constructed before this static method is
            // called.
            gateway.QueryCameras();
            List<CameraConnectionDetails> cameraList = new List<CameraConnectionDetails>();
            uint count, index;
            // USB cameras are listed first and network cameras after them. Each entry keeps the
            // camera object along with its serial string and number.
            for (count = gateway.USBCameraCount, index = 0U; index < count; index += 1U)
            {
                var cam = gateway.GetUSBCamera(index);
                cameraList.Add(new CameraConnectionDetails()
                {
                    serialString = cam.GetSerial(),
                    serialNumber = cam.Info.serialNumber,
                    camera = cam
                });
            }
            for (count = gateway.NetCameraCount, index = 0U; index < count; index += 1U)
            {
                var cam = gateway.GetNetCamera(index);
                cameraList.Add(new CameraConnectionDetails()
                {
                    serialString = cam.GetSerial(),
                    serialNumber = cam.Info.serialNumber,
                    camera = cam
                });
            }
            return cameraList;
        }

        /// <summary>
        /// Maps the boolean onto the integer overload: true becomes 1 and false becomes 0.
        /// </summary>
        private void setSetting(SensorSetting key, bool val)
        {
            setSetting(key, val ? 1 : 0);
        }
        private void setSetting(SensorSetting key, int val)
        {
            // Any exception from the sensor is swallowed. A setting the connected model does not
            // support then does not stop syncSoftwareConfig from applying the remaining settings.
            try
            {
                sensor.SetSetting(key, val);
            } catch (Exception)
            {
                // Called if this setting isn't supported
            }
        }

        /// <summary>
        /// Reloads the persisted configuration and pushes each value to the current sensor, so
        /// sensor must already be set. Connected calls it during connection and SetupDialog calls
        /// it after the dialog closes while connected.
        /// </summary>
        public void syncSoftwareConfig()
        {
            config.Load(true);
            // The overscan flag is written through SensorSettingFirst, both here and in
            // StartExposure.
            setSetting(SensorSetting.SensorSettingFirst, config.useOverscan);
            setSetting(SensorSetting.SensorSettingUseExtTrigger, config.useExtTrigger);
            setSetting(SensorSetting.SensorSettingUseOnChipBinning, config.useOnChipBin);
            setSetting(SensorSetting.SensorSettingUseWindowHeater, config.useDefog);
            setSetting(SensorSetting.SensorSettingEnableStatusLED, config.useStatusLED);
            setSetting(SensorSetting.SensorSettingAutoFanMode, config.useAutoFanSpeed);
            setSetting(SensorSetting.SensorSettingUseFWAsShutter, config.useFWAsShutter);
            setSetting(SensorSetting.SensorSettingPartialExposureLength, config.subExpLength);
            setSetting(SensorSetting.SensorSettingRbiPreflashDuration, config.rbiDuration);
            setSetting(SensorSetting.SensorSettingRbiPreflashFlushCount, config.rbiFlushes);
            // A fixed fan speed is sent only when automatic fan mode is off. With auto mode on,
            // the stored fanSpeed is not applied.
            if (!config.useAutoFanSpeed)
            {
                setSetting(SensorSetting.SensorSettingFanSpeed, config.fanSpeed);
            }
            // A gain adjustment of -1 means the sensor's analog gain for that channel is left as
            // it is. Any other value is written.
            if (config.gainAdjustmentHi != -1)
            {
                setSetting(SensorSetting.SensorSettingAnalogGain0, config.gainAdjustmentHi);
            }
            if (config.gainAdjustmentLo != -1)
            {
                setSetting(SensorSetting.SensorSettingAnalogGain1, config.gainAdjustmentLo);
            }
        }
        #endregion

        #region Constructor
        /// <summary>
        /// config and tl are created before ReadProfile because ReadProfile loads config and sets
        /// tl.Enabled. The gateway is created only if no earlier instance has already made one.
        /// </summary>
        public CameraExt()
        {
            config = new PersistedValues();
            tl = new TraceLogger("", driverDescription);

            ReadProfile();
            tl.LogMessage("Camera", "Starting initialisation");

            connectedState = false; // ASCOM requires that the camera is initially disconnected.
            utilities = new Util(); //Initialise util object
            astroUtilities = new AstroUtils(); // Initialise astro utilities object

            if (gateway == null)
            {
                gateway = new DLGateway(); // There can be only one of these, NOT one per instance.
            }

            // Marks that no exposure has started yet. The LastExposure properties depend on this
            // marker.
            exposureStart = DateTime.MinValue;
            reportedExposing = false;
            tl.LogMessage("Camera", "Completed initialization");
        }

        /// <summary>
        /// Unlike the private setSetting, this lets exceptions from the sensor propagate to the
        /// caller. It returns false only when no sensor has been assigned, which is before the
        /// first connect or after Dispose.
        /// </summary>
        public bool SetSetting(SensorSetting key, int val)
        {
            if (sensor == null)
            {
                return false;
            }
            sensor.SetSetting(key, val);
            return true;
        }

        /// <summary>
        /// When there is no sensor, the out value is set to 0 and false is returned, so callers
        /// must check the result before using val.
        /// </summary>
        public bool GetSetting(SensorSetting key, out int val)
        {
            if (sensor == null)
            {
                val = 0;
                return false;
            }
            sensor.GetSetting(key, out val);
            return true;
        }
        #endregion

        #region Miscellaneous Methods
        //
        // PUBLIC COM INTERFACE ICameraV2 IMPLEMENTATION
        //

        #region Common properties and methods.

        /// <summary>
        /// Displays the Setup Dialog form.
        /// If the user clicks the OK button to dismiss the form, then
        /// the new settings are saved, otherwise the old values are reloaded.
        /// THIS IS THE ONLY PLACE WHERE SHOWING USER INTERFACE IS ALLOWED!
        /// </summary>
        public void SetupDialog()
        {
            // The dialog gets the live camera only while connected. After it closes, a connected
            // camera is re-synced from the reloaded configuration whether OK or Cancel was chosen.
            // WriteProfile runs only on OK.
            using (SetupDialogForm F = new SetupDialogForm())
            {

                if (this.IsConnected)
                {
                    F.SetCamera(this);
                }

                var result = F.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    WriteProfile(); // Persist device configuration values to the ASCOM Profile store
                }

                if (this.IsConnected)
                {
                    syncSoftwareConfig();
                }
            }
        }

        /// <summary>
        /// No custom actions are offered, so the list is always empty, and Action throws for every
        /// name.
        /// </summary>
        public ArrayList SupportedActions
        {
            get
            {
                tl.LogMessage("SupportedActions Get", "Returning empty arraylist");
                return new ArrayList();
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            LogMessage("", "Action {0}, parameters {1} not implemented", actionName, actionParameters);
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        /// <summary>
        /// Not implemented
        /// </summary>
        /// <param name="command"></param>
        /// <param name="raw"></param>
        public void CommandBlind(string command, bool raw)
        {
            // The connection check comes first, so a disconnected caller gets
            // NotConnectedException instead of a not-implemented error.
            CheckConnected("CommandBlind");
            // Call CommandString and discard the return value
            CommandString(command, raw);
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
        }

        /// <summary>
        /// Not implemented
        /// </summary>
        /// <param name="command"></param>
        /// <param name="raw"></param>
        /// <returns></returns>
        public bool CommandBool(string command, bool raw)
        {
            CheckConnected("CommandBool");
            // Call CommandString and return as soon as it finishes
            this.CommandString(command, raw);
            throw new ASCOM.MethodNotImplementedException("CommandBool");
        }

        /// <summary>
        /// Not implemented
        /// </summary>
        /// <param name="command"></param>
        /// <param name="raw"></param>
        /// <returns></returns>
        public string CommandString(string command, bool raw)
        {
            // Throws NotConnectedException when disconnected and MethodNotImplementedException
            // otherwise. CommandBlind and CommandBool call it, so they end with the same
            // exceptions.
            CheckConnected("CommandString");
            throw new ASCOM.MethodNotImplementedException("CommandString");
        }

        /// <summary>
        /// Releases the logger and utility objects, drops the camera and sensor references, then
        /// resets and clears the static gateway. Because gateway is shared, the next CameraExt
        /// constructor creates a new one.
        /// </summary>
        public void Dispose()
        {
            tl.Enabled = false;
            tl.Dispose();
            tl = null;

            utilities.Dispose();
            utilities = null;

            astroUtilities.Dispose();
            astroUtilities = null;

            // Camera dispose is handled by the gateway reset call
            camera = null;
            sensor = null;

            gateway.Reset();
            gateway = null;
        }

        public bool Connected
        {
            get
            {
                // Reports connectedState through IsConnected. The flag changes only in the setter
                // below.
                LogMessage("Connected", "Get {0}", IsConnected);
                return IsConnected;
            }
            set
            {
                tl.LogMessage("Connected", "Set {0}", value);
                // Setting Connected to the state it already has does nothing, so repeated connects
                // or disconnects do not re-initialise or reset the camera.
                if (value == IsConnected)
                    return;

                if (value)
                {
                    // The camera list is refreshed, and the configuration reloaded, before the
                    // camera is looked up. A camera plugged in or reconfigured since the last
                    // connect is then found.
                    gateway.QueryCameras();

                    config.Load(true);
                    // If no camera is configured, throw an appropriate error to the client
                    if (config.serialIndex == 0)
                    {
                        throw new DriverException("No camera selected. Please configure the camera in the ASCOM Driver Properties page.");
                    
                    }
                    try
                    {
                        // The configured serial index selects the camera from the gateway. Any
                        // lookup failure is reported as a DriverException, and connectedState
                        // stays false.
                        camera = gateway.GetCamera((uint) config.serialIndex);
                    } catch (Exception)
                    {
                        throw new DriverException("A camera with serial number '" + connectionSettings.serialString + "' could not be found.");
                    }
                    // The camera is initialised before its sensor, TEC and filter wheel are taken.
                    // Sensor index 1 is the external sensor and 0 is the main one.
                    camera.Initialize();
                    sensor = camera.GetSensor((uint)(config.useExtSensor ? 1 : 0));
                    connectionUseExtSensor = config.useExtSensor;
                    tec = camera.TEC;
                    fw = camera.FW;
                    syncSoftwareConfig();

                    var sensorInfo = sensor.Info;
                    // Every connect resets the region to the full sensor at 1x1 binning. For a
                    // 4096 x 4096 sensor that gives left 0, top 0, width 4096 and height 4096.
                    subframe.binX = 1;
                    subframe.binY = 1;
                    subframe.top = 0;
                    subframe.left = 0;
                    subframe.width = (int)sensorInfo.pixelsX;
                    subframe.height = (int)sensorInfo.pixelsY;

                    var cameraStatus = camera.status;

                    // A frame already waiting on either sensor is downloaded and then aborted.
                    // Leftover data is then not mistaken for the next exposure, and each sensor
                    // starts from a cleared state.
                    if (cameraStatus.mainSensorState == SensorStatus.SensorStatusReadyToDownload)
                    {
                        DLSensor tempSensor = camera.GetSensor(0);
                        tempSensor.StartDownload();
                        tempSensor.AbortExposure(true);
                    }
                    if (cameraStatus.extSensorState == SensorStatus.SensorStatusReadyToDownload)
                    {
                        DLSensor tempSensor = camera.GetSensor(1);
                        tempSensor.StartDownload();
                        tempSensor.AbortExposure(true);
                    }
                    var sensorModel = sensor.Info.Model;
                    dfltROMode = config.defaultReadoutMode;
                    // A negative configured default asks for the table default. For example, a
                    // GSENSE4040 with -1 gets mode 1, and an unlisted model gets mode 0.
                    if (dfltROMode < 0)
                    {
                        dfltROMode = readoutModeSupport.ContainsKey(sensorModel) ? readoutModeSupport[sensorModel].defaultMode : 0;
                    }
                    // The chosen mode number is stored in the exposure options and also written to
                    // the sensor right away.
                    expOptions.readoutMode = (ushort)dfltROMode;
                    sensor.readoutMode = expOptions.readoutMode;

                    var useOverscan = 0;
                    try
                    {
                        sensor.GetSetting(SensorSetting.SensorSettingFirst, out useOverscan);
                    } catch (Exception)
                    {
                        // Fails on cameras which don't support this option
                    }

                    // connectedState is set only after every step above has succeeded. An
                    // exception anywhere earlier leaves the driver reported as disconnected.
                    connectedState = true;
                }
                else
                {
                    // To disconnect, the flag is cleared first. Then each sensor that is not idle
                    // is stopped: a ready frame is downloaded and then aborted, and any other
                    // active state is aborted directly. Finally the camera is reset.
                    connectedState = false;
                    var cameraStatus = camera.status;
                    if (cameraStatus.mainSensorState != SensorStatus.SensorStatusIdle)
                    {
                        DLSensor tempSensor = camera.GetSensor(0);
                        if (cameraStatus.mainSensorState == SensorStatus.SensorStatusReadyToDownload)
                        {
                            tempSensor.StartDownload();
                        }
                        tempSensor.AbortExposure(true);
                    }
                    // The external sensor is checked only when the camera reports more than one
                    // sensor.
                    if (camera.Info.numberOfSensors > 1 && cameraStatus.extSensorState != SensorStatus.SensorStatusIdle)
                    {
                        DLSensor tempSensor = camera.GetSensor(1);
                        if (cameraStatus.extSensorState == SensorStatus.SensorStatusReadyToDownload)
                        {
                            tempSensor.StartDownload();
                        }
                        tempSensor.AbortExposure(true);
                    }

                    camera.Reset();
                }
            }
        }

        public string Description
        {
            get
            {
                tl.LogMessage("Description Get", driverDescription);
                return driverDescription;
            }
        }

        public string DriverInfo
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverInfo = "ASCOM Wrapper for DLAPI. Version: " + String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                tl.LogMessage("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverVersion = String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                tl.LogMessage("DriverVersion Get", driverVersion);
                return driverVersion;
            }
        }

        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                LogMessage("InterfaceVersion Get", "2");
                // Reports ICameraV2, interface version 2.
                return Convert.ToInt16("2");
            }
        }

        public string Name
        {
            get
            {
                string name = "PriraDex";
                tl.LogMessage("Name Get", name);
                return name;
            }
        }
        #endregion

        #region ICamera Implementation
        /// <summary>
        /// Passes true to the sensor's AbortExposure. StopExposure passes false to the same call.
        /// </summary>
        public void AbortExposure()
        {
            if (!this.connectedState)
                throw new NotConnectedException();
            tl.LogMessage("AbortExposure", "called");
            sensor.AbortExposure(true);
        }

        public short BayerOffsetX
        {
            get
            {
                // Throws PropertyNotImplementedException when the sensor has no colour filter.
                // Otherwise it reports a zero offset whatever the filter type, and BayerOffsetY
                // below does the same.
                if (sensor.Info.FilterType == CCDFilterType.FILTER_NONE)
                {
                    throw new PropertyNotImplementedException();
                }
                
                tl.LogMessage("BayerOffsetX Get Get", "0");
                return 0;
            }
        }

        public short BayerOffsetY
        {
            get
            {
                if (sensor.Info.FilterType == CCDFilterType.FILTER_NONE)
                {
                    throw new PropertyNotImplementedException();
                }
                tl.LogMessage("BayerOffsetY Get Get", "0");
                return 0;
            }
        }

        public short BinX
        {
            get
            {
                tl.LogMessage("BinX Get", subframe.binX.ToString());
                // A stored bin of 0 is reported as 1.
                return (short)(subframe.binX == 0 ? 1 : subframe.binX);
            }
            set
            {
                tl.LogMessage("BinX Set", value.ToString());
                // Values from 1 to MaxBinX are accepted. MaxBinX reads sensor.Info, so setting
                // binning needs an assigned sensor.
                if ((value < 1) || (MaxBinX < value))
                {
                    throw new InvalidValueException();
                }
                subframe.binX = value;
            }
        }

        public short BinY
        {
            get
            {
                tl.LogMessage("BinY Get", subframe.binY.ToString());
                return (short)(subframe.binY == 0 ? 1 : subframe.binY);
            }
            set
            {
                tl.LogMessage("BinY Set", value.ToString());
                if ((value < 1) || (MaxBinY < value))
                {
                    throw new InvalidValueException();
                }
                subframe.binY = value;
            }
        }

        public double CCDTemperature
        {
            get
            {
                if (!this.connectedState)
                    throw new NotConnectedException();

                // Each read takes a fresh status snapshot from the camera.
                var cStatus = camera.status;
                tl.LogMessage("CCDTemperature Get Get", cStatus.SensorTemperature.ToString());

                return cStatus.SensorTemperature;
            }
        }

        public CameraStates CameraState
        {
            get
            {
                if (!connectedState)
                    throw new NotConnectedException();

                tl.LogMessage("CameraState Get", (CameraStates.cameraIdle).ToString());

                CameraStates state = CameraStates.cameraError;

                // Maps the DLAPI status of the active sensor onto ASCOM camera states.
                var cStatus = camera.status;
                // The sensor reported here follows the static connectionUseExtSensor flag, which
                // Connected sets from config.useExtSensor when it chooses the sensor.
                var curStatus = connectionUseExtSensor ? cStatus.extSensorState : cStatus.mainSensorState;

                switch(curStatus)
                {
                    case SensorStatus.SensorStatusIdle:
                    case SensorStatus.SensorStatusReadyToDownload:
                        // After StartExposure, reportedExposing is false. The first poll that sees
                        // ReadyToDownload returns cameraExposing and sets the flag, and later
                        // polls return cameraIdle until the next StartExposure.
                        if (curStatus == SensorStatus.SensorStatusReadyToDownload && !reportedExposing)
                        {
                            reportedExposing = true;
                            state = CameraStates.cameraExposing;
                        } else
                        {
                            state = CameraStates.cameraIdle;
                        }
                        break;
                    // Trigger, pre-shutter, shutter opening, starting and shutter homing all count
                    // as waiting.
                    case SensorStatus.SensorStatusTrigger:
                    case SensorStatus.SensorStatusPreShutter:
                    case SensorStatus.SensorStatusDoShutterOpen:
                    case SensorStatus.SensorStatusStarting:
                    case SensorStatus.SensorStatusHomingShutter:
                        state = CameraStates.cameraWaiting;
                        break;
                    case SensorStatus.SensorStatusExposing:
                        state = CameraStates.cameraExposing;
                        break;
                    // Shutter closing is reported as reading, like the readout itself. Any status
                    // not listed here becomes cameraError.
                    case SensorStatus.SensorStatusDoShutterClose:
                    case SensorStatus.SensorStatusReading:
                        state = CameraStates.cameraReading;
                        break;
                    default:
                        state = CameraStates.cameraError;
                        break;
                }

                return state;
            }
        }

        public int CameraXSize
        {
            get
            {
                if (!this.connectedState)
                    throw new NotConnectedException();

                tl.LogMessage("CameraXSize Get", sensor.Info.pixelsX.ToString());
                return (int)sensor.Info.pixelsX;
            }
        }

        public int CameraYSize
        {
            get
            {
                if (!this.connectedState)
                    throw new NotConnectedException();

                tl.LogMessage("CameraYSize Get", sensor.Info.pixelsY.ToString());
                return (int)sensor.Info.pixelsY;
            }
        }

        public bool CanAbortExposure
        {
            get
            {
                tl.LogMessage("CanAbortExposure Get", true.ToString());
                return true;
            }
        }

        public bool CanAsymmetricBin
        {
            get
            {
                // The four listed models report no asymmetric binning. Every other model reports
                // that it supports asymmetric binning.
                var model = sensor.Info.Model;
                bool asymmetricBin = false;
                if (((int)model == (int)SensorModel.SensorModelKAF8300) ||
                    ((int)model == (int)SensorModel.SensorModelKAI08050) ||
                    ((int)model == (int)SensorModel.SensorModelIMX428) ||
                    ((int)model == (int)SensorModel.SensorModelIMX428_7))
                {
                    asymmetricBin = false;
                } else
                {
                    asymmetricBin = true;
                }
                tl.LogMessage("CanAsymmetricBin Get", asymmetricBin.ToString());
                return asymmetricBin;
            }
        }

        public bool CanFastReadout
        {
            get
            {
                tl.LogMessage("CanFastReadout Get", false.ToString());
                return false;
            }
        }

        public bool CanGetCoolerPower
        {
            get
            {
                // CCDs always support this, we will have to abstract the temperatures for non-ccd sensors

                tl.LogMessage("CanGetCoolerPower Get", true.ToString());
                return true;
            }
        }

        public bool CanPulseGuide
        {
            get
            {
                tl.LogMessage("CanPulseGuide Get", camera.CanPulseGuide.ToString());
                // Whatever value the camera returns is converted with Convert.ToBoolean.
                // PulseGuide checks this property before issuing a pulse.
                return Convert.ToBoolean(camera.CanPulseGuide);
            }
        }

        public bool CanSetCCDTemperature
        {
            get
            {
                tl.LogMessage("CanSetCCDTemperature Get", true.ToString());
                
                return true;
            }
        }

        public bool CanStopExposure
        {
            get
            {
                tl.LogMessage("CanStopExposure Get", true.ToString());
                return true;
            }
        }

        public bool CoolerOn
        {
            get
            {
                if (!connectedState)
                    throw new NotConnectedException();

                // Reads the enable state of the thermoelectric cooler.
                var enabled = tec.Enabled;
                tl.LogMessage("CoolerOn Get Get", enabled.ToString());
                return enabled;
            }
            set
            {
                if (!connectedState)
                    throw new NotConnectedException();

                tl.LogMessage("CoolerOn Set Get", value.ToString());
                // Toggling the cooler keeps the current setpoint and changes only the enable
                // state.
                float currSetpoint = tec.Setpoint;
                tec.SetState(value, currSetpoint);
            }
        }

        public double CoolerPower
        {
            get
            {
                if (!this.connectedState)
                    throw new NotConnectedException();

                var cStatus = camera.status;
                tl.LogMessage("CoolerPower Get Get", cStatus.CoolerPower.ToString());

                return cStatus.CoolerPower;
            }
        }

        public double ElectronsPerADU
        {
            get
            {
                if (!this.connectedState)
                    throw new NotConnectedException();

                // Update readout mode
                sensor.readoutMode = expOptions.readoutMode;

                var cal = sensor.Calibration;
                tl.LogMessage("ElectronsPerADU Get Get", $"{cal.eGain} e-/ADU");

                return cal.eGain;
            }
        }

        public double ExposureMax
        {
            get
            {
                tl.LogMessage("ExposureMax Get Get", float.MaxValue.ToString());
                // The largest float, returned as a double.
                return (double)(float.MaxValue);
            }
        }

        public double ExposureMin
        {
            get
            {
                if (!this.connectedState)
                    throw new NotConnectedException();
                
                tl.LogMessage("ExposureMin Get", $"{sensor.Info.minExposureDuration} s");
                return sensor.Info.minExposureDuration;
            }
        }

        public double ExposureResolution
        {
            get
            {
                if (!this.connectedState)
                    throw new NotConnectedException();

                tl.LogMessage("ExposureResolution Get", $"{sensor.Info.exposurePrecision}");
                return sensor.Info.exposurePrecision;
            }
        }

        public bool FastReadout
        {
            get
            {
                tl.LogMessage("FastReadout Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("FastReadout", false);
            }
            set
            {
                tl.LogMessage("FastReadout Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("FastReadout", true);
            }
        }

        public double FullWellCapacity
        {
            get
            {
                if (!this.connectedState)
                    throw new DriverException("Camera not connected");

                // Full well is taken as the 16-bit ADU ceiling times the electrons-per-ADU gain.
                // With eGain 0.5 the result is 65535 × 0.5 = 32767.5.
                float fullWell = 65535 * sensor.Calibration.eGain;
                tl.LogMessage("FullWellCapacity Get", fullWell.ToString());
                return fullWell;
            }
        }

        public short Gain
        {
            get
            {
                tl.LogMessage("Gain Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("Gain", false);
            }
            set
            {
                tl.LogMessage("Gain Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("Gain", true);
            }
        }

        public short GainMax
        {
            get
            {
                tl.LogMessage("GainMax Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("GainMax", false);
            }
        }

        public short GainMin
        {
            get
            {
                tl.LogMessage("GainMin Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("GainMin", true);
            }
        }

        public ArrayList Gains
        {
            get
            {
                tl.LogMessage("Gains Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("Gains", true);
            }
        }

        public bool HasShutter
        {
            get
            {
                tl.LogMessage("HasShutter Get", true.ToString());
                // The value returned by camera.hasShutter() is converted with Convert.ToBoolean.
                return Convert.ToBoolean(camera.hasShutter());
            }
        }

        public double HeatSinkTemperature
        {
            get
            {
                if (!connectedState)
                    throw new NotConnectedException();

                tl.LogMessage("HeatSinkTemperature Get", $"{camera.status.HeatSinkTemperature} °C");
                return camera.status.HeatSinkTemperature;
            }
        }

        /// <summary>
        /// Fetches the finished frame into image. The active sensor must report ReadyToDownload,
        /// otherwise InvalidOperationException is thrown and exposing stays true so a later read
        /// tries again. After StartDownload, exposing is cleared. Then sensor.ImageReady must be
        /// true before the image is taken.
        /// </summary>
        private void DownloadImage()
        {
            var cStatus = camera.status;
            var curStatus = connectionUseExtSensor ? cStatus.extSensorState : cStatus.mainSensorState;
            if (curStatus != SensorStatus.SensorStatusReadyToDownload)
            {
                //This can occur when the camera status lags a bit behind accessing the image array, and images are very fast
                throw new InvalidOperationException("Exposure is not ready yet.");
            }
            sensor.StartDownload();
            this.exposing = false;

            // If ImageReady is still false after StartDownload, exposing has already been cleared.
            // A later array read therefore returns the previous image or throws for a missing
            // image, instead of retrying the download.
            if (!sensor.ImageReady)
            {
                tl.LogMessage("ImageArray Get", "Throwing InvalidOperationException because of a call to ImageArray before the first image has been taken!");
                throw new InvalidOperationException("Call to ImageArray before the first image has been taken!");
            }
            else
            {
                try
                {
                    // The previous image's COM object is released before the next one is fetched,
                    // so image buffers do not pile up in memory. An image that is not a COM object is
                    // left to the garbage collector.
                    if(image != null)
                    {
                        if (Marshal.IsComObject(image)) Marshal.ReleaseComObject(image);
                        image = null;
                    }
                    image = sensor.Image;
                }
                //This is to catch a race condition, where the application can try to pull the image array even before the
                //DLL has shifted the data from one buffer to another.
                catch (System.Runtime.InteropServices.COMException exception)
                {
                    tl.LogMessage("ImageArray Get", "Throwing InvalidOperationException because of a call to ImageArray before the image has been transferred!");
                    throw new InvalidOperationException(exception.Message);
                }
            }
        }
        /// <summary>
        /// Downloads a new frame only when an exposure is pending. Otherwise it reshapes the last
        /// image again, so repeated reads return the same pixels.
        /// </summary>
        public object ImageArray
        {
            get
            {
                if (!connectedState)
                    throw new NotConnectedException();

                if (exposing)
                {
                    DownloadImage();
                }
                if (image == null)
                {
                    throw new InvalidOperationException("No image has been retrieved from the camera.");
                }

                var imgSubFrame = image.Subframe;
                var buff = image.buffer;

                imageBuffer = new int[imgSubFrame.width, imgSubFrame.height]; // array to hold the 16 bit image

                for (int j = 0; j < imgSubFrame.height; j++)
                {
                    for (int i = 0; i < imgSubFrame.width; i++)
                    {
                        // The DLAPI buffer is flat and row-major, so pixel (i, j) is at i + width
                        // × j. With width 4, pixel (1, 2) is at 1 + 4 × 2 = 9. Each value is cast
                        // to ushort, which keeps samples in the range 0..65535.
                        int index = i + (imgSubFrame.width * j);
                        imageBuffer[i, j] = (ushort)buff.GetValue(index);
                    }
                }

                return imageBuffer;
            }
        }

        /// <summary>
        /// Same download-and-reshape path as ImageArray, but each pixel is boxed as a ushort in an
        /// object array, for clients that need a variant array.
        /// </summary>
        public object ImageArrayVariant
        {
            get
            {
                if (!connectedState)
                    throw new NotConnectedException();

                if (exposing)
                {
                    DownloadImage();
                }

                if (image == null)
                {
                    throw new InvalidOperationException("No image has been retrieved from the camera.");
                }

                var imgSubFrame = image.Subframe;
                var buff = image.buffer;

                imageBufferVariant = new object[imgSubFrame.width, imgSubFrame.height]; // array to hold the 16 bit image

                for (int j = 0; j < imgSubFrame.height; j++)
                {
                    for (int i = 0; i < imgSubFrame.width; i++)
                    {
                        int index = i + (imgSubFrame.width * j);
                        imageBufferVariant[i, j] = (ushort)buff.GetValue(index);
                    }
                }

                return imageBufferVariant;
            }
        }

        public bool ImageReady
        {
            get
            {
                if (!this.connectedState)
                    throw new NotConnectedException();

                bool rslt = false;
                int retry = 0;
                bool valid = false;
                // Up to three attempts are made to read the camera status (retry values 0, 1 and
                // 2). Each failure is logged and retried. If all three fail, valid stays false and
                // DriverException is thrown.
                while (retry++ < 3)
                {
                    try
                    {
                        var cStatus = camera.status;
                        // Ready means the active sensor reports ReadyToDownload, the same state
                        // DownloadImage requires.
                        rslt = (connectionUseExtSensor ? cStatus.extSensorState : cStatus.mainSensorState) == SensorStatus.SensorStatusReadyToDownload;
                        valid = true;
                    }
                    catch (Exception exception)
                    {
                        tl.LogMessage("Error updating camera status", exception.Message);
                        continue;
                    }
                    break;
                }
                if (!valid)
                {
                    throw new DriverException();
                }
                else
                {
                    tl.LogMessage("ImageReady Get", rslt.ToString());
                    return rslt;
                }
                    
            }
        }

        public bool IsPulseGuiding
        {
            get
            {
                if (!this.connectedState)
                    throw new NotConnectedException();

                var pulseStatus = camera.status;
                // Any non-zero pulse-guide status counts as guiding.
                bool rslt = pulseStatus.pulseGuideStatus != 0;

                tl.LogMessage("IsPulseGuiding Get", rslt.ToString());
                return rslt;
            }
        }

        public double LastExposureDuration
        {
            get
            {
                if (!connectedState)
                    throw new NotConnectedException();

                if (exposureStart == DateTime.MinValue)
                    throw new ASCOM.InvalidOperationException("LastExposureDuration called before Image Started");

                // The value returned is the duration sent to the sensor, which StartExposure
                // raises to the sensor minimum. A request of 0 s on a sensor with a 0.001 s
                // minimum reports 0.001.
                var rval = expOptions.duration;
                tl.LogMessage("LastExposureDuration Get", rval.ToString());
                return rval;
            }
        }

        public string LastExposureStartTime
        {
            get
            {
                if (!connectedState)
                    throw new NotConnectedException();

                if (exposureStart == DateTime.MinValue)
                    throw new ASCOM.InvalidOperationException("LastExposureStartTime called before Image Started");

                // exposureStart is recorded in local time, converted to UTC and formatted to whole
                // seconds, for example "2020-01-02T03:04:05".
                var rslt = exposureStart.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss");
                tl.LogMessage("LastExposureStartTime Get", rslt);
                return rslt;
            }
        }

        public int MaxADU
        {
            get
            {
                tl.LogMessage("MaxADU Get", UInt16.MaxValue.ToString());
                // UInt16.MaxValue is returned here, regardless of the sensor.
                return UInt16.MaxValue;
            }
        }

        public short MaxBinX
        {
            get
            {
                // The sensor's unsigned maximum is cast to short, and BinX/BinY use the result as
                // their upper limit.
                uint maxBinX = sensor.Info.maxBinX;
                tl.LogMessage("MaxBinX Get", $"{maxBinX}");
                return (Int16)maxBinX;
            }
        }

        public short MaxBinY
        {
            get
            {
                uint maxBinY = sensor.Info.maxBinY;
                tl.LogMessage("MaxBinY Get", $"{maxBinY}");
                return (Int16)maxBinY;
            }
        }

        public int NumX
        {
            get
            {
                tl.LogMessage("NumX Get", subframe.width.ToString());
                return subframe.width;
            }

            set
            {
                // The width is stored unchecked. StartExposure validates it against the binning
                // and the sensor size, and NumY, StartX and StartY are treated the same way.
                subframe.width = value;
                tl.LogMessage("NumX set", value.ToString());
            }
        }

        public int NumY
        {
            get
            {
                tl.LogMessage("NumY Get", subframe.height.ToString());
                return subframe.height;
            }

            set
            {
                subframe.height = value;
                tl.LogMessage("NumY set", value.ToString());
            }
        }

        // Needed for planetary stacking
        public short PercentCompleted
        {
            get
            {
                tl.LogMessage("PercentCompleted Get", 100.ToString());
                // Always reports 100.
                return 100;
            }
        }

        public double PixelSizeX
        {
            get
            {
                if (!this.connectedState)
                    throw new NotConnectedException();
                tl.LogMessage("PixelSizeX Get", sensor.Info.pixelSizeX.ToString());
                return sensor.Info.pixelSizeX;
            }
        }

        public double PixelSizeY
        {
            get
            {
                if (!this.connectedState)
                    throw new NotConnectedException();
                tl.LogMessage("PixelSizeY Get", sensor.Info.pixelSizeY.ToString());
                return sensor.Info.pixelSizeY;
            }
        }

        public void PulseGuide(GuideDirections Direction, int Duration)
        {
            if (!this.connectedState)
            {
                throw new NotConnectedException();
            }
            // PulseGuide refuses to run unless CanPulseGuide reports support.
            if (!CanPulseGuide)
            {
                throw new DriverException("This camera does not support pulse guiding");
            }
            // North is the starting value. A direction not matched by the switch is sent as North,
            // with an empty name in the log.
            PulseGuideDirection direction = PulseGuideDirection.PulseGuideDirectionNorth;
            string strDir = "";
            switch (Direction)
            {
                case GuideDirections.guideNorth:
                    direction = PulseGuideDirection.PulseGuideDirectionNorth;
                    strDir = "North";
                    break;

                case GuideDirections.guideSouth:
                    direction = PulseGuideDirection.PulseGuideDirectionSouth;
                    strDir = "South";
                    break;

                case GuideDirections.guideEast:
                    direction = PulseGuideDirection.PulseGuideDirectionEast;
                    strDir = "East";
                    break;

                case GuideDirections.guideWest:
                    direction = PulseGuideDirection.PulseGuideDirectionWest;
                    strDir = "West";
                    break;
            }

            tl.LogMessage("PulseGuide", $"{strDir} {Duration}");

            try
            {
                // A zero duration is sent with the async flag set. Any other duration is sent with
                // it cleared. Any exception from the camera becomes a DriverException.
                camera.PulseGuide(/*dir=*/direction, /*durationMS=*/(uint)Duration, /*async=*/Duration == 0);
            } catch (Exception)
            {
                throw new DriverException($"Error executing Pulse Guide.");
            }
        }

        public short ReadoutMode
        {
            // Returns the ASCOM index of the stored mode number for table models, and the raw
            // stored value for other models.
            get
            {
                if (!this.connectedState)
                    throw new NotConnectedException();

                tl.LogMessage("ReadoutMode Get", expOptions.readoutMode.ToString());
                short rval = (short)expOptions.readoutMode;
                var sensorModel = sensor.Info.Model;
                if (readoutModeSupport.ContainsKey(sensorModel))
                {
                    ReadoutModeSupport modeSupport = readoutModeSupport[sensorModel];
                    // List.IndexOf(val) will return the index of that value if it exists, but -1 if it is non-existent
                    List<int> supportedModes = modeSupport.supportedModes;
                    // Example for a GSENSE2020 ({1, 2, 3, 4, 5}): stored mode 3 returns index 2. A
                    // stored mode 7 is not in the list, so the stored mode is reset to the default
                    // 1 and index 0 is returned.
                    int index = supportedModes.IndexOf(rval);
                    if (index < 0)
                    {
                        expOptions.readoutMode = (ushort) modeSupport.defaultMode;
                        
                        // Look up the index of the new value
                        rval = (short)supportedModes.IndexOf(modeSupport.defaultMode);
                    } else
                    {
                        rval = (short)index;
                    }
                }
                
                return rval;
            }
            // Translates an ASCOM index into a mode number for table models. Example for a
            // GSENSE4040 ({1, 2, 3}): index 2 stores mode 3, and index 5 is out of range so it
            // stores the default mode 1. For other models the value is stored unchanged.
            set
            {
                if (!this.connectedState)
                    throw new NotConnectedException();

                tl.LogMessage("ReadoutMode Set", value.ToString());
                short val = value;
                var sensorModel = sensor.Info.Model;
                
                // Sometimes the DLAPI doesn't return all available readout modes for a given camera
                // In this situation, we get back the raw index value of the readout mode, however,
                // the underlying DLAPI can't parse this index back to the proper readout mode.
                if (readoutModeSupport.ContainsKey(sensorModel))
                {
                    ReadoutModeSupport modeSupport = readoutModeSupport[sensorModel];
                    if (!modeSupport.isInRange(value))
                    {
                        // Any index out of range falls back to the default mode
                        val = (short) modeSupport.defaultMode;
                    }
                    else
                    {
                        val = (short)modeSupport.supportedModes[value];
                    }
                }

                // The mode is only kept in expOptions. StartExposure passes it to the sensor, and
                // ElectronsPerADU writes it to sensor.readoutMode.
                expOptions.readoutMode = (ushort)val;
            }
        }

        public ArrayList ReadoutModes
        {
            get
            {
                if (!this.connectedState)
                    throw new NotConnectedException();

                // The sensor's readout mode names, as an array indexed by mode number.
                var readoutModes = (Array)sensor.ReadoutModes;
                var rslt = new ArrayList();

                // Sanitize the max value here for cameras with readout capabilities we can't access
                var sensorModel = sensor.Info.Model;
                if (readoutModeSupport.ContainsKey(sensorModel))
                {
                    List<int> supportedModes = readoutModeSupport[sensorModel].supportedModes;
                    // For table models, each supported mode number is used as an index into the
                    // sensor's array, and numbers outside its bounds are skipped. The list
                    // position of each name then matches the index that ReadoutMode reports and
                    // accepts. For {1, 2, 3}, the names at array positions 1, 2 and 3 become
                    // entries 0, 1 and 2.
                    foreach (int item in supportedModes)
                    {
                        if ((item >= readoutModes.GetLowerBound(0)) && (item <= readoutModes.GetUpperBound(0)))
                        {
                            rslt.Add(readoutModes.GetValue(item));
                        }
                    }
                } else {
                    // Iterator works better for v2.0 Array
                    foreach (var item in readoutModes)
                    {
                        rslt.Add(item);
                    }
                }
                

                var rmStr = string.Join(", ", rslt.ToArray());

                tl.LogMessage("ReadoutModes Get", "[ " + rmStr + " ]");
                return rslt;
            }
        }

        public string SensorName
        {
            get
            {
                if (!this.connectedState)
                    throw new NotConnectedException();

                if (sensor == null)
                    throw new NotConnectedException();

                // A model not handled below is named "SENSOR UNKNOWN". Both IMX428 variants share
                // one name.
                var snsrModel = sensor.Info.Model;
                string sensorName = "SENSOR UNKNOWN";

                switch(snsrModel){
                    case SensorModel.SensorModelKAI0340: sensorName = "KAI0340"; break;
                    case SensorModel.SensorModelSONY_RESERVED: sensorName = "UNKNOWN SONY"; break;
                    case SensorModel.SensorModelICX694: sensorName = "ICX694"; break;
                    case SensorModel.SensorModelICX814: sensorName = "ICX814"; break;
                    case SensorModel.SensorModelCCD4710: sensorName = "CCD4710"; break;
                    case SensorModel.SensorModelCCD7700: sensorName = "CCD7700"; break;
                    case SensorModel.SensorModelE2V_RESERVED2:
                    case SensorModel.SensorModelE2V_RESERVED1: sensorName = "E2V UNKNOWN"; break;
                    case SensorModel.SensorModelKAF0402: sensorName = "KAF0402"; break;
                    case SensorModel.SensorModelKAF1603: sensorName = "KAF1603"; break;
                    case SensorModel.SensorModelKAF3200: sensorName = "KAF3200"; break;
                    case SensorModel.SensorModelKAF8300: sensorName = "KAF8300"; break;
                    case SensorModel.SensorModelKAI08050: sensorName = "KAI8050"; break;
                    case SensorModel.SensorModelKAI04070: sensorName = "KAI04070"; break;
                    case SensorModel.SensorModelGSENSE4040: sensorName = "GSENSE4040"; break;
                    case SensorModel.SensorModelGSENSE4040BSI: sensorName = "GSENSE4040BSI"; break;
                    case SensorModel.SensorModelGSENSE2020: sensorName = "GSENSE2020"; break;
                    case SensorModel.SensorModelIMX428: sensorName = "IMX428"; break;
                    case SensorModel.SensorModelIMX428_7: sensorName = "IMX428"; break;
                }
                return sensorName;
            }
        }

        public SensorType SensorType
        {
            get
            {
                if (!this.connectedState)
                    throw new NotConnectedException();

                // Every sensor is reported as monochrome.
                tl.LogMessage("SensorType Get", "Monochrome");
                return SensorType.Monochrome;
            }
        }

        /// <summary>
        /// Gets or sets this camera's temperature setpoint.
        /// </summary>
        public double SetCCDTemperature
        {
            get
            {
                if (!this.connectedState)
                    throw new NotConnectedException();

                // Returns the setpoint stored in the TEC, whether or not the cooler is enabled.
                var setTemperatureVal = tec.Setpoint;

                tl.LogMessage("SetCCDTemperature Get", $"{setTemperatureVal}C");
                return setTemperatureVal;
            }
            set
            {
                if (!this.connectedState)
                    throw new NotConnectedException();

                // Setpoints below the sensor's minimum are rejected. With a minimum of -20, a
                // request of -25 throws InvalidValueException and the TEC is left unchanged.
                var setPoint = sensor.Info.minCoolerSetpoint;
                double minSetpoint = Convert.ToDouble(setPoint);
                if (value < minSetpoint)
                {
                    throw new InvalidValueException($"Minimum TEC setpoint is {minSetpoint}C, got {value}C.");
                }
                    
                tl.LogMessage("SetCCDTemperature Set", $"{value}C");
                // The cooler's enable state is kept, so setting a temperature does not switch the
                // cooler on or off. Any failure from SetState is reported as
                // InvalidValueException.
                bool enabled = tec.Enabled;
                try {
                    tec.SetState(enabled, (float)value);
                } catch (Exception)
                {
                    throw new InvalidValueException($"{value} exceeds setpoint limits.");
                }
            }
        }

        /// <summary>
        /// Checks the region against the sensor in unbinned pixels, applies overscan and the
        /// subframe, fills the exposure options, and starts the sensor. The state flags are updated
        /// only after the sensor accepts the exposure.
        /// </summary>
        public void StartExposure(double Duration, bool Light)
        {
            if (!this.connectedState)
                throw new NotConnectedException();

            var sensorInfo = sensor.Info;
            int subFrameXMax = subframe.binX * subframe.width;
            int subFrameYMax = subframe.binY * subframe.height;
            // The far edges are (origin + size) × bin. On a 4096-pixel-wide sensor, bin 2 with
            // left 100 and width 1948 gives 2 × 2048 = 4096, which passes, while width 1949 gives
            // 4098 and is rejected.
            int subFrameLeftMax = subframe.binX * (subframe.left + subframe.width);
            int subFrameTopMax = subframe.binY * (subframe.top + subframe.height);

            if (Duration < 0.0)
            {
                throw new InvalidValueException(@"StartExposure", Duration.ToString(), "0.0 upwards");
            }

            if (subFrameXMax > sensorInfo.pixelsX)
            {
                throw new InvalidValueException(@"StartExposure", subFrameXMax.ToString(), sensorInfo.pixelsX.ToString());
            }

            if (subFrameYMax > sensorInfo.pixelsY)
            {
                throw new InvalidValueException(@"StartExposure", subFrameYMax.ToString(), sensorInfo.pixelsY.ToString());
            }

            if (subframe.left < 0)
            {
                throw new InvalidValueException(@"StartExposure", subframe.left.ToString(), sensorInfo.pixelsX.ToString());
            }

            if (subframe.top < 0)
            {
                throw new InvalidValueException(@"StartExposure", subframe.top.ToString(), sensorInfo.pixelsY.ToString());
            }

            if (subFrameLeftMax > sensorInfo.pixelsX)
            {
                throw new InvalidValueException(@"StartExposure", subFrameLeftMax.ToString(), sensorInfo.pixelsX.ToString());
            }

            if (subFrameTopMax > sensorInfo.pixelsY)
            {
                throw new InvalidValueException(@"StartExposure", subFrameTopMax.ToString(), sensorInfo.pixelsY.ToString());
            }

            if (subframe.binX > sensorInfo.maxBinX)
            {
                throw new InvalidValueException(@"StartExposure", subframe.binX.ToString(), sensorInfo.maxBinX.ToString());
            }

            if (subframe.binY > sensorInfo.maxBinY)
            {
                throw new InvalidValueException(@"StartExposure", subframe.binY.ToString(), sensorInfo.maxBinY.ToString());
            }

            // A zero bin makes every product above 0, so the earlier checks pass and this check is
            // what catches it. The exception reports subframe.left and pixelsX rather than the bin
            // value.
            if (subframe.binX <= 0 || subframe.binY <= 0)
            {
                throw new InvalidValueException(@"StartExposure", subframe.left.ToString(), sensorInfo.pixelsX.ToString());
            }

            var sFrameMsg = $"Offset: [{subframe.left}, {subframe.top}], Size: [{subframe.width}, {subframe.height}], Bin: [{subframe.binX}, {subframe.binY}]";
            tl.LogMessage("StartExposure.SetSubframe", sFrameMsg);

            try {
                // Overscan is re-applied from the configuration before each exposure. Cameras
                // without the setting throw, and the exception is ignored.
                sensor.SetSetting(SensorSetting.SensorSettingFirst, config.useOverscan ? 1 : 0);
            } catch (Exception)
            {
                // Fails on cameras which don't support overscan
            }
            try
            {
                // The sensor may still refuse the region after the checks above. Its exception is
                // wrapped as InvalidValueException and no exposure starts.
                sensor.Subframe = subframe;
            } catch (Exception ex)
            {
                throw new InvalidValueException("Invalid subframe submitted to StartExposure", ex);
            }

            // The bin factors are narrowed to bytes for the exposure options.
            expOptions.binX = (byte)subframe.binX;
            expOptions.binY = (byte)subframe.binY;

            // Durations below the sensor minimum are raised to that minimum. This clamped value is
            // what LastExposureDuration reports.
            expOptions.duration = Duration >= sensorInfo.minExposureDuration ? (float)Duration : sensorInfo.minExposureDuration;
            expOptions.isLightFrame = Convert.ToInt16(Light);
            expOptions.useExtTrigger = Convert.ToInt16(config.useExtTrigger);
            expOptions.useRbiPreflash = Convert.ToInt16(config.rbiEnabled);
            tl.LogMessage("StartExposure", Duration.ToString() + " " + Light.ToString());

            // If the sensor throws here, exposing, reportedExposing and exposureStart keep their
            // earlier values.
            sensor.StartExposure(expOptions);
            this.exposing = true;
            this.reportedExposing = false;
            // Local time is recorded here. LastExposureStartTime converts it to UTC.
            exposureStart = DateTime.Now;
        }

        public int StartX
        {
            get
            {
                tl.LogMessage("StartX Get", subframe.left.ToString());
                return subframe.left;
            }
            set
            {
                // Stored without checks. StartExposure rejects a negative origin or one that
                // pushes the region past the sensor edge.
                subframe.left = value;
                tl.LogMessage("StartX Set", value.ToString());
            }
        }

        public int StartY
        {
            get
            {
                tl.LogMessage("StartY Get", subframe.top.ToString());
                return subframe.top;
            }
            set
            {
                subframe.top = value;
                tl.LogMessage("StartY set", value.ToString());
            }
        }

        public void StopExposure()
        {
            if (!this.connectedState)
                throw new NotConnectedException();

            tl.LogMessage("StopExposure", "Not implemented");
            // Passes false to AbortExposure, unlike AbortExposure, which passes true.
            sensor.AbortExposure(false);
        }
        #endregion

        #endregion
        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development

        /// <summary>
        /// Returns true if there is a valid connection to the driver hardware
        /// </summary>
        private bool IsConnected
        {
            get
            {
                // connectedState is set only by the Connected setter and starts false in the
                // constructor.
                return connectedState;
            }
        }

        /// <summary>
        /// Use this function to throw an exception if we aren't connected to the hardware
        /// </summary>
        /// <param name="message"></param>
        private void CheckConnected(string message)
        {
            if (!IsConnected)
            {
                // CommandBlind, CommandBool and CommandString use this check. Most other members
                // test connectedState directly.
                throw new NotConnectedException(message);
            }
        }

        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        internal void ReadProfile()
        {
            // Clears the stored serial string and then reads the trace flag and the persisted
            // configuration. If profile access throws, the defaults already in place are kept.
            Utilities.Profile driverProfile = new Utilities.Profile();
            driverProfile.DeviceType = "Camera";
            string traceStateString = traceStateDefault;
            CameraExt.connectionSettings.serialString = "";
            try
            {
                traceStateString = driverProfile.GetValue(driverID, traceStateProfileName, string.Empty, traceStateDefault);
                config.Load(false);
            }
            catch (Exception) {
                // Profile access can fail on older installations; defaults are used instead
            }
            
            bool tmpBool;
            // bool.TryParse ignores case, so "True" and "false" both parse. Anything unparsable
            // turns tracing off.
            tl.Enabled = bool.TryParse(traceStateString, out tmpBool) ? tmpBool : false;
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal void WriteProfile()
        {
            Utilities.Profile driverProfile = new Utilities.Profile();
            driverProfile.DeviceType = "Camera";
            // Only the trace flag is written to the Profile here.
            driverProfile.WriteValue(driverID, traceStateProfileName, tl.Enabled.ToString());
        }

        /// <summary>
        /// Log helper function that takes formatted strings and arguments
        /// </summary>
        /// <param name="identifier"></param>
        /// <param name="message"></param>
        /// <param name="args"></param>
        internal static void LogMessage(string identifier, string message, params object[] args)
        {
            // message is a composite format string whose placeholders are filled from args before
            // it goes to the shared static logger.
            var msg = string.Format(message, args);
            tl.LogMessage(identifier, msg);
        }
        #endregion
    }
}
