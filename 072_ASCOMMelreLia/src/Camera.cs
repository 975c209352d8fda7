using System;
using System.Collections;
using System.Threading;
using System.Runtime.InteropServices;
using System.Diagnostics;

using ASCOM.DeviceInterface;
using ASCOM;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.Utilities;
using System.Windows.Forms;
using System.Globalization;
using System.Timers;
using System.Threading.Tasks;

namespace ASCOM.MelreLia
{
    //
    // Your driver's DeviceID is ASCOM.MelreLia.Camera
    //
    // The Guid attribute sets the CLSID for ASCOM.MelreLia.Camera
    // The ClassInterface/None attribute prevents an empty interface called
    // _Camera from being created and used as the [default] interface
    //

    /// <summary>
    /// ASCOM Camera Driver for PlayerOneCamera.
    /// </summary>
    [Guid("21ab3dd9-42d4-4da8-af9d-7394620e1632")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Camera : ICameraV3
    {
        /// <summary>
        /// ASCOM DeviceID (COM ProgID) for this driver.
        /// The DeviceID is used by ASCOM applications to load the driver at runtime.
        /// </summary>
        internal static string driverID = "ASCOM.MelreLia.Camera";

        /// <summary>
        /// Driver description that displays in the ASCOM Chooser.
        /// </summary>
        private static string driverDescription = "Player One Camera 3";

        /// <summary>
        /// comPortProfileName does two jobs. The constructor passes it to TraceLogger as the
        /// logger's identifier, and ReadProfile/WriteProfile use it as a Profile value name whose
        /// default is the same text.
        /// </summary>
        internal static string comPortProfileName = "PlayerOneCamera_3"; // Constants used for Profile persistence
        internal static string comPortDefault = "PlayerOneCamera_3";
        internal static string traceStateProfileName = "Trace Level";
        internal static string traceStateDefault = "false";

        /// <summary>
        /// These value names are read only in the Connected setter, on the path where the camera
        /// model differs from Settings.CameraName. Each is looked up under a subkey named after
        /// cameraProp.cameraModelName, so every camera model keeps its own stored values.
        /// </summary>
        internal static string strImgFmtKey = "ImageFormat";
        internal static string strGainKey = "Gain";
        internal static string strOffsetKey = "Offset";
        internal static string strUsbBandwidthKey = "USBBandwidth";
        internal static string strFanPowerKey = "FanPower";
        internal static string strHeaterPowerKey = "HeaterPower";
        internal static string strSensorModeIndexKey = "SensorModeIndex";
        internal static string strPixBinSumKey = "PixBinSum";

        /// <summary>
        /// comPort is static, so every driver instance shares it. ReadProfile fills it, the connect
        /// and disconnect paths log it, and WriteProfile stores it back; nothing here uses it to
        /// address hardware.
        /// </summary>
        internal static string comPort; // Variables to hold the currrent device configuration
        /// <summary>
        /// The requested binning starts at 1. The BinX/BinY setters and the Connected setter change
        /// only these fields; the camera itself is rebinned in StartExposure, which also refuses to
        /// run unless the two values are equal.
        /// </summary>
        short binningX = 1;
        short binningY = 1;

        /// <summary>
        /// Private variable to hold the connected state
        /// </summary>
        private bool connectedState;

        /// <summary>
        /// Private variable to hold an ASCOM Utilities object
        /// </summary>
        private Util utilities;

        /// <summary>
        /// Private variable to hold an ASCOM AstroUtilities object to provide the Range method
        /// </summary>
        private AstroUtils astroUtilities;

        /// <summary>
        /// Variable to hold the trace logger object (creates a diagnostic log file with information that you specify)
        /// </summary>
        internal TraceLogger tl;

        /// <summary>
        /// imageFormat is the pixel format programmed at connect time and read back from the
        /// camera. It decides whether the buffer holds ushort (POA_RAW16, 2 bytes per pixel) or
        /// byte samples, and so drives the buffer size, the copy loops and MaxADU.
        /// </summary>
        private POA.PlayerOneSDK.PlayerOneCameraDLL.POAImgFormat imageFormat;
        /// <summary>
        /// These hold the frame size StartExposure actually programs into the camera after
        /// alignment. They can differ from cameraNumX/cameraNumY, and widthToSet is the row stride
        /// used when reading pImgBuf. For example, NumX 1001 gives widthToSet 1004.
        /// </summary>
        private int widthToSet, heightToSet;

        /// <summary>
        /// pImgBuf is COM task memory that StartExposure allocates lazily and reallocates whenever
        /// the required byte count changes. The disconnect branch of Connected frees it and resets
        /// it to IntPtr.Zero.
        /// </summary>
        IntPtr pImgBuf = IntPtr.Zero;

        /// <summary>
        /// bufferSize is the byte size of pImgBuf; it is passed to POAGetImageData as the buffer
        /// length. binMax is the largest entry in cameraProp.bins. binLastIndex ends at the index
        /// of the zero that terminates that list.
        /// </summary>
        int bufferSize;
        int binMax, binLastIndex;

        /// <summary>
        /// Only the value "zh-cn" is tested; it selects the localized text of the MessageBox
        /// warnings in SetupDialog.
        /// </summary>
        String strLang = CultureInfo.InstalledUICulture.Name.ToLower();
        String strUserPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);

        /// <summary>
        /// cameraProp is a snapshot of the chosen camera's properties. Its cameraID also serves as
        /// the connection key: the constructor sets it to -1, and IsConnected treats any negative
        /// ID as not connected without calling the SDK.
        /// </summary>
        POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraProperties cameraProp = new POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraProperties();

        /// <summary>
        /// camState is the last state CameraState reported. It is kept only so that CameraState
        /// writes a log line when the state changes rather than on every poll.
        /// </summary>
        CameraStates camState = CameraStates.cameraIdle;
        /// <summary>
        /// exposureStart is stamped in UTC just before POAStartExposure is called, and
        /// LastExposureStartTime formats it.
        /// </summary>
        DateTime exposureStart = DateTime.MinValue;

        /// <summary>
        /// isGuiding is true only while PulseGuide is blocked in Thread.Sleep, so only another
        /// thread can see it as true.
        /// </summary>
        bool isGuiding = false;

        /// <summary>
        /// These are the client's ROI in binned pixels, set through NumX/NumY/StartX/StartY.
        /// Connect resets them to full frame at origin 0, 0; StartExposure validates them and turns
        /// them into widthToSet/heightToSet.
        /// </summary>
        int cameraNumX, cameraNumY;
        int cameraStartX, cameraStartY;
        /// <summary>
        /// cameraLastExposureDuration holds the duration requested by StartExposure after clamping
        /// to the SDK minimum, not a measured time.
        /// </summary>
        double cameraLastExposureDuration = 0;
        /// <summary>
        /// cameraImageReady is latched by ImageReady and gates ImageArray, ImageArrayVariant,
        /// LastExposureDuration and LastExposureStartTime, which throw while it is false.
        /// </summary>
        bool cameraImageReady = false;

        /// <summary>
        /// Both arrays are reused across reads and rebuilt only when the element count differs from
        /// cameraNumX * cameraNumY. Indexing is [x, y], with the first dimension being the column.
        /// </summary>
        int[,] cameraImageArray;
        object[,] cameraImageArrayVariant;

        /// <summary>
        /// failCount counts automatic restarts of an exposure that returned to idle without an
        /// image. It is reset on connect, when an image becomes ready, and on every image read.
        /// </summary>
        int failCount;

        /// <summary>
        /// isManuallyStopExp is set by StopExposure/AbortExposure and cleared by StartExposure, and
        /// it suppresses automatic restarts. isStartExp is set after a successful start and cleared
        /// after an image read; restarts happen only while it is true.
        /// </summary>
        bool isManuallyStopExp;
        bool isStartExp;

        //
        // Constructor - Must be public for COM registration!
        //
        public Camera()
        {
            //get trace state
            tl = new TraceLogger("", comPortProfileName);
            // ReadProfile sets tl.Enabled, so the logger must already exist, which is why it is
            // created on the previous line.
            ReadProfile(); // Read device configuration from the ASCOM Profile store

            // Forcing Enabled here overrides the trace flag that ReadProfile just loaded, so
            // logging is on for every new instance.
            tl.Enabled = true;
            tl.LogMessage("Camera", "Starting initialisation");

            connectedState = false; // Initialise connected to false
            utilities = new Util(); //Initialise util object
            astroUtilities = new AstroUtils(); // Initialise astro-utilities object

            // A negative ID keeps IsConnected false and makes CheckConnected throw until the
            // Connected setter has copied in a real camera's properties.
            cameraProp.cameraID = -1;


            tl.LogMessage("Camera", "Completed initialisation");
        }

        /// <summary>
        /// Refuses to open the form when no camera is detected. When connected, it also refuses if
        /// the SDK can no longer answer for the current ID. After OK it re-applies Settings to the
        /// connected camera (only if the model name matches) and then calls WriteProfile.
        /// </summary>
        public void SetupDialog()
        {
            // don't permit set up dialogue if no camera is present or the connected camera was removed
            if (POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetCameraCount() > 0)
            {
                int configCount;
                // Reading Connected refreshes connectedState from the SDK. POAGetConfigsCount is
                // then used only as a probe: any non-OK result is taken to mean the camera has
                // gone away.
                if (Connected)
                {
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POAErrors err = POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetConfigsCount(cameraProp.cameraID, out configCount);
                    if (err != POA.PlayerOneSDK.PlayerOneCameraDLL.POAErrors.POA_OK)
                    {
                        // The warning text depends only on strLang; both branches return without
                        // showing the form.
                        if (strLang == "zh-cn")
                        {
                            MessageBox.Show("此PlayerOne相机不存在", "错误", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        }
                        else
                        {
                            MessageBox.Show("This PlayerOne camera is removed", "error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        }
                        return;
                    }
                }
            }
            else
            {
                if (strLang == "zh-cn")
                {
                    MessageBox.Show("没有检测到PlayerOne相机", "错误", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                else
                {
                    MessageBox.Show("No PlayerOne camera found", "error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                return;
            }

            // The using block disposes the form whether or not OK was pressed. The form receives
            // this driver and the trace logger.
            using (SetupDialogForm F = new SetupDialogForm(this, tl))
            {

                var result = F.ShowDialog();
                if (result == DialogResult.OK)
                {
                    LogMessage("Setup Dialog", "result OK!");
                    // Settings reach the hardware only when the camera is open and its model
                    // equals the stored Settings.CameraName; otherwise OK only calls WriteProfile.
                    if (IsConnected)
                    {
                        if (cameraProp.cameraModelName == Properties.Settings.Default.CameraName)
                        {
                            // Gain, offset and USB bandwidth are written with the auto flag false.
                            // Pixel-bin-sum uses the overload without an auto argument. No SDK
                            // result is checked, so rejected values fail silently.
                            POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_GAIN, Properties.Settings.Default.Gain, false);
                            POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_OFFSET, Properties.Settings.Default.Offset, false);
                            POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_USB_BANDWIDTH_LIMIT, Properties.Settings.Default.USBBandwidth, false);
                            POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_PIXEL_BIN_SUM, Properties.Settings.Default.PixelsBinSum);
                            LogMessage("Setup Dialog", "SetGain: {0}", Properties.Settings.Default.Gain);
                            LogMessage("Setup Dialog", "SetOffset: {0}", Properties.Settings.Default.Offset);
                            LogMessage("Setup Dialog", "USBBandwidth: {0}", Properties.Settings.Default.USBBandwidth);
                            LogMessage("Setup Dialog", "SetPixelBinSum: {0}", Properties.Settings.Default.PixelsBinSum);

                            // Fan and heater power exist only on cooled models, so they are sent
                            // only when cameraProp reports a cooler.
                            if (cameraProp.isHasCooler == POA.PlayerOneSDK.PlayerOneCameraDLL.POABool.POA_TRUE)
                            {
                                POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_FAN_POWER, Properties.Settings.Default.FanPower, false);
                                POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_HEATER_POWER, Properties.Settings.Default.HeaterPower, false);
                                LogMessage("Setup Dialog", "SetFanPower: {0}", Properties.Settings.Default.FanPower);
                                LogMessage("Setup Dialog", "SetHeaterPower: {0}", Properties.Settings.Default.HeaterPower);
                            }

                            // Sensor mode is touched only when the camera reports at least one
                            // mode and the current index differs from Settings. Changing it during
                            // an exposure is refused with a warning instead.
                            int sensorModeCount = 0;
                            POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetSensorModeCount(cameraProp.cameraID, out sensorModeCount);
                            if (sensorModeCount > 0)
                            {
                                int sensorModeIndex = 0;
                                POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetSensorMode(cameraProp.cameraID, out sensorModeIndex);
                                if (sensorModeIndex != Properties.Settings.Default.SensorModeIndex)
                                {
                                    POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState cameraState = POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState.STATE_OPENED;
                                    POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetCameraState(cameraProp.cameraID, out cameraState);
                                    if (cameraState != POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState.STATE_EXPOSING)
                                    {
                                        POA.PlayerOneSDK.PlayerOneCameraDLL.POASetSensorMode(cameraProp.cameraID, Properties.Settings.Default.SensorModeIndex);
                                        LogMessage("Setup Dialog", "SetSensorModeIndex: {0}", Properties.Settings.Default.SensorModeIndex);
                                    }
                                    else
                                    {
                                        LogMessage("Setup Dialog", "SetSensorModeIndex failed, camera is expoing: {0}", Properties.Settings.Default.SensorModeIndex);
                                        if (strLang == "zh-cn")
                                        {
                                            MessageBox.Show("相机正在曝光, 不能设置sensor mode", "警告", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                        }
                                        else
                                        {
                                            MessageBox.Show("Camera is expoing, sensor mode cannot be set.", "warning", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                        }
                                    }
                                }
                            }
                        }
                        
                    }

                    LogMessage("Setup Dialog", "write profile!");
                    // WriteProfile stores only the trace flag and comPort.
                    WriteProfile(); // Persist device configuration values to the ASCOM Profile store
                }
            }
        }

        public ArrayList SupportedActions
        {
            get
            {
                tl.LogMessage("SupportedActions Get", "Returning empty arraylist");
                // A new empty list is returned on each call, which matches Action rejecting every
                // name.
                return new ArrayList();
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            LogMessage("", "Action {0}, parameters {1} not implemented", actionName, actionParameters);
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        public void CommandBlind(string command, bool raw)
        {
            // The connection check comes first, so a disconnected caller gets
            // NotConnectedException rather than MethodNotImplementedException; the same holds for
            // CommandBool and CommandString.
            CheckConnected("CommandBlind");
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            CheckConnected("CommandBool");
            throw new ASCOM.MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw)
        {
            CheckConnected("CommandString");
            throw new ASCOM.MethodNotImplementedException("CommandString");
        }

        /// <summary>
        /// Dispose nulls tl, so every member that calls LogMessage must not be used after Dispose.
        /// </summary>
        public void Dispose()
        {
            // Clean up the trace logger and util objects
            tl.Enabled = false;
            tl.Dispose();
            tl = null;
            utilities.Dispose();
            utilities = null;
            astroUtilities.Dispose();
            astroUtilities = null;
        }

        /// <summary>
        /// Returns true with the integer limits only when the SDK reports the config as VAL_INT and
        /// its attributes can be read; otherwise it returns false with min and max both 0. Callers
        /// such as GainMin ignore the return value, so a failed lookup shows up to them as the
        /// range 0 to 0.
        /// </summary>
        public bool GetConfigRange(int cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig configID, out int min, out int max)
        {
            min = max = 0;
            POA.PlayerOneSDK.PlayerOneCameraDLL.POAValueType valueType;
            if (POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetConfigValueType(configID, out valueType) == POA.PlayerOneSDK.PlayerOneCameraDLL.POAErrors.POA_OK)
            {
                if (valueType != POA.PlayerOneSDK.PlayerOneCameraDLL.POAValueType.VAL_INT)
                {
                    return false;
                }
            }
            else
            {
                return false;
            }

            POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfigAttributes configAttr = new POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfigAttributes();
            if (POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetConfigAttributesByConfigID(cameraID, configID, out configAttr) == POA.PlayerOneSDK.PlayerOneCameraDLL.POAErrors.POA_OK)
            {
                min = configAttr.minValue.intValue;
                max = configAttr.maxValue.intValue;
                return true;
            }

            return false;
        }

        /// <summary>
        /// The VAL_FLOAT twin of GetConfigRange, used for POA_EXP. It also leaves min and max at 0
        /// when the type check or the attribute query fails.
        /// </summary>
        public bool GetConfigRange_float(int cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig configID, out double min, out double max)
        {
            min = max = 0;
            POA.PlayerOneSDK.PlayerOneCameraDLL.POAValueType valueType;
            if (POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetConfigValueType(configID, out valueType) == POA.PlayerOneSDK.PlayerOneCameraDLL.POAErrors.POA_OK)
            {
                if (valueType != POA.PlayerOneSDK.PlayerOneCameraDLL.POAValueType.VAL_FLOAT)
                {
                    return false;
                }
            }
            else
            {
                return false;
            }

            POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfigAttributes configAttr = new POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfigAttributes();
            if (POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetConfigAttributesByConfigID(cameraID, configID, out configAttr) == POA.PlayerOneSDK.PlayerOneCameraDLL.POAErrors.POA_OK)
            {
                min = configAttr.minValue.floatValue;
                max = configAttr.maxValue.floatValue;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Walks imgFormats until the POA_END sentinel, so the array must contain that sentinel.
        /// For example, with [RAW8, RAW16, END], asking for RAW16 returns true at index 1, while
        /// asking for a format that is absent stops at END and returns false.
        /// </summary>
        public bool IsImgFmtSupported(POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraProperties cameraProp, POA.PlayerOneSDK.PlayerOneCameraDLL.POAImgFormat imgFmt)
        {
            for (int i = 0; cameraProp.imgFormats[i] != POA.PlayerOneSDK.PlayerOneCameraDLL.POAImgFormat.POA_END; ++i)
            {
                if (cameraProp.imgFormats[i] == imgFmt)
                {
                    return true;
                }
            }

            return false;
        }

        public bool Connected
        {
            get
            {
                // The getter delegates to IsConnected, which queries the SDK on every read instead
                // of trusting the cached flag.
                LogMessage("Connected", "Get {0}", IsConnected);
                return IsConnected;
            }
            set
            {
                LogMessage("Connected", "Set {0}", value.ToString());
                // The early return compares against the cached connectedState, so setting true
                // while it is already true skips the whole open/init sequence.
                if (value == connectedState)
                    return;

                if (value)
                {
                    int cameraCount = POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetCameraCount();
                    LogMessage("Connected Set", "Get camera count: {0}", cameraCount);

                    if (cameraCount > 0)
                    {
                        // Camera index 0 is the default. If Settings.SN is not empty, the loop
                        // replaces it with the first camera whose serial matches; when none
                        // matches, index 0 is kept.
                        POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetCameraProperties(0, out cameraProp);
                        if (Properties.Settings.Default.SN.Length > 0)
                        {
                            POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraProperties cameraPropTemp = new POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraProperties();
                            for (int i = 0; i < cameraCount; i++)
                            {
                                POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetCameraProperties(i, out cameraPropTemp);
                                if (cameraPropTemp.SN == Properties.Settings.Default.SN)
                                {
                                    cameraProp = cameraPropTemp;
                                    break;
                                }
                            }
                        }

                        // connectedState is set before the camera is opened. Each later failure
                        // resets it to false before throwing DriverException.
                        connectedState = true;
                        LogMessage("Connected Set", "Connecting to port {0}", comPort);
                    }
                    else
                    {
                        connectedState = false;
                        LogMessage("Connected Set", "No Player One camera found: {0}", comPort);
                        throw new ASCOM.DriverException("Communication Failure");
                    }

                    // Open must precede Init, and both must succeed before any config call,
                    // because every later call uses this cameraID.
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POAErrors err = POA.PlayerOneSDK.PlayerOneCameraDLL.POAOpenCamera(cameraProp.cameraID);
                    if (err == POA.PlayerOneSDK.PlayerOneCameraDLL.POAErrors.POA_OK)
                    {
                        LogMessage("Connected Set", "Open camera success,camera ID: {0}", cameraProp.cameraID);
                    }
                    else
                    {
                        connectedState = false;
                        LogMessage("Connected Set", "Open camera failed, error msg: {0}", POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetErrorString(err));
                        throw new ASCOM.DriverException("Open Failure: " + POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetErrorString(err));
                    }

                    err = POA.PlayerOneSDK.PlayerOneCameraDLL.POAInitCamera(cameraProp.cameraID);
                    if (err == POA.PlayerOneSDK.PlayerOneCameraDLL.POAErrors.POA_OK)
                    {
                        LogMessage("Connected Set", "Init camera success,camera ID: {0}", cameraProp.cameraID);
                    }
                    else
                    {
                        connectedState = false;
                        LogMessage("Connected Set", "Init camera failed, error msg: {0}", POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetErrorString(err));
                        throw new ASCOM.DriverException("Init Failure: " + POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetErrorString(err));
                    }

                    // Add any bin size support check
                    binLastIndex = 0;
                    binMax = 0;
                    while (cameraProp.bins[binLastIndex] != 0)
                    {
                        if (cameraProp.bins[binLastIndex] > binMax)
                        {
                            binMax = cameraProp.bins[binLastIndex];
                        }
                        binLastIndex++;
                    }

                    // Set image to no flip

                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_FLIP_NONE, true);
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_HARDWARE_BIN, false);
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_WB_R, 0, false);
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_WB_B, 0, false);

                    // sensorModeCount is read once and used by both settings branches; zero means
                    // the camera has no selectable sensor modes.
                    int sensorModeCount = 0;
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetSensorModeCount(cameraProp.cameraID, out sensorModeCount);

                    // There are two sources of settings. If the model equals Settings.CameraName,
                    // the values come from Settings; otherwise they come from the ASCOM Profile
                    // under a subkey named for the model.
                    if (cameraProp.cameraModelName == Properties.Settings.Default.CameraName)
                    {
                        LogMessage("Connected Set", "Read Properties");
                        // The stored integer is cast straight to POAImgFormat. The camera may
                        // refuse it, so it is read back from the SDK further down.
                        imageFormat = (POA.PlayerOneSDK.PlayerOneCameraDLL.POAImgFormat)Properties.Settings.Default.ImageFormat;
                        POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_GAIN, Properties.Settings.Default.Gain, false);
                        POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_OFFSET, Properties.Settings.Default.Offset, false);
                        POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_USB_BANDWIDTH_LIMIT, Properties.Settings.Default.USBBandwidth, false);
                        POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_PIXEL_BIN_SUM, Properties.Settings.Default.PixelsBinSum);

                        if (sensorModeCount > 0)
                        {
                            int sensorModeIndex = 0;
                            POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetSensorMode(cameraProp.cameraID, out sensorModeIndex);
                            if (sensorModeIndex != Properties.Settings.Default.SensorModeIndex)
                            {
                                POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState cameraState = POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState.STATE_OPENED;
                                POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetCameraState(cameraProp.cameraID, out cameraState);
                                if (cameraState != POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState.STATE_EXPOSING)
                                {
                                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetSensorMode(cameraProp.cameraID, Properties.Settings.Default.SensorModeIndex);
                                    LogMessage("Connected Set", "SetSensorModeIndex: {0}", Properties.Settings.Default.SensorModeIndex);
                                }
                            }
                        }



                        LogMessage("Connected Set", "SetGain: {0}", Properties.Settings.Default.Gain);
                        LogMessage("Connected Set", "SetOffset: {0}", Properties.Settings.Default.Offset);
                        LogMessage("Connected Set", "USBBandwidth: {0}", Properties.Settings.Default.USBBandwidth);
                        LogMessage("Connected Set", "SetPixelBinSum: {0}", Properties.Settings.Default.PixelsBinSum);

                        if (cameraProp.isHasCooler == POA.PlayerOneSDK.PlayerOneCameraDLL.POABool.POA_TRUE)
                        {
                            POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_FAN_POWER, Properties.Settings.Default.FanPower, false);
                            POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_HEATER_POWER, Properties.Settings.Default.HeaterPower, false);
                            LogMessage("Connected Set", "SetFanPower: {0}", Properties.Settings.Default.FanPower);
                            LogMessage("Connected Set", "SetHeaterPower: {0}", Properties.Settings.Default.HeaterPower);
                        }
                    }
                    else
                    {
                        LogMessage("Connected Set", "Read Profile");
                        // read profile
                        int gain = 0, offset = 0, usbBandwidth = 80, fanPower = 70, heaterPower = 10;
                        int sensorModeIndex = 0;
                        bool pixBinSum = false;
                        bool isAuto = false;

                        POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_GAIN, out gain, out isAuto);
                        POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_OFFSET, out offset, out isAuto);
                        // The default format is RAW16 when the camera lists it and RAW8 otherwise;
                        // a stored ImageFormat value for this model overrides that default.
                        imageFormat = IsImgFmtSupported(cameraProp, POA.PlayerOneSDK.PlayerOneCameraDLL.POAImgFormat.POA_RAW16) ? POA.PlayerOneSDK.PlayerOneCameraDLL.POAImgFormat.POA_RAW16 : POA.PlayerOneSDK.PlayerOneCameraDLL.POAImgFormat.POA_RAW8;
                        using (Profile driverProfile = new Profile())
                        {
                            driverProfile.DeviceType = "Camera";
                            imageFormat = (POA.PlayerOneSDK.PlayerOneCameraDLL.POAImgFormat)Convert.ToInt32(driverProfile.GetValue(driverID, strImgFmtKey, cameraProp.cameraModelName, ((int)imageFormat).ToString()));
                            gain = Convert.ToInt32(driverProfile.GetValue(driverID, strGainKey, cameraProp.cameraModelName, gain.ToString()));
                            offset = Convert.ToInt32(driverProfile.GetValue(driverID, strOffsetKey, cameraProp.cameraModelName, offset.ToString()));
                            usbBandwidth = Convert.ToInt32(driverProfile.GetValue(driverID, strUsbBandwidthKey, cameraProp.cameraModelName, usbBandwidth.ToString()));
                            pixBinSum = Convert.ToBoolean(driverProfile.GetValue(driverID, strPixBinSumKey, cameraProp.cameraModelName, pixBinSum.ToString()));
                            // The sensor-mode and cooler values are read only when the camera
                            // supports them, so other models keep the literal defaults, which are
                            // then never sent.
                            if (sensorModeCount > 0)
                            {
                                sensorModeIndex = Convert.ToInt32(driverProfile.GetValue(driverID, strSensorModeIndexKey, cameraProp.cameraModelName, sensorModeIndex.ToString()));
                            }

                            if (cameraProp.isHasCooler == POA.PlayerOneSDK.PlayerOneCameraDLL.POABool.POA_TRUE)
                            {
                                fanPower = Convert.ToInt32(driverProfile.GetValue(driverID, strFanPowerKey, cameraProp.cameraModelName, fanPower.ToString()));
                                heaterPower = Convert.ToInt32(driverProfile.GetValue(driverID, strHeaterPowerKey, cameraProp.cameraModelName, heaterPower.ToString()));
                            }
                        }

                        POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_GAIN, gain, false);
                        POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_OFFSET, offset, false);
                        POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_USB_BANDWIDTH_LIMIT, usbBandwidth, false);
                        POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_PIXEL_BIN_SUM, pixBinSum);
                        LogMessage("Connected Set", "SetGain: {0}", gain);
                        LogMessage("Connected Set", "SetOffset: {0}", offset);
                        LogMessage("Connected Set", "SetUsbBandwidth: {0}", usbBandwidth);
                        LogMessage("Connected Set", "SetPixelBinSum: {0}", pixBinSum);

                        // As in the Settings branch, the sensor mode is changed only when it
                        // differs and the camera is not exposing; here the change is skipped
                        // silently.
                        if (sensorModeCount > 0)
                        {
                            int sensorModeIndexTemp = 0;
                            POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetSensorMode(cameraProp.cameraID, out sensorModeIndexTemp);
                            if (sensorModeIndexTemp != sensorModeIndex)
                            {
                                POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState cameraState = POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState.STATE_OPENED;
                                POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetCameraState(cameraProp.cameraID, out cameraState);
                                if (cameraState != POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState.STATE_EXPOSING)
                                {
                                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetSensorMode(cameraProp.cameraID, sensorModeIndex);
                                    LogMessage("Connected Set", "SetSensorModeIndex: {0}", sensorModeIndex);
                                }
                            }
                        }

                        if (cameraProp.isHasCooler == POA.PlayerOneSDK.PlayerOneCameraDLL.POABool.POA_TRUE)
                        {
                            POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_FAN_POWER, fanPower, false);
                            POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_HEATER_POWER, heaterPower, false);
                            LogMessage("Connected Set", "SetFanPower: {0}", fanPower);
                            LogMessage("Connected Set", "SetHeaterPower: {0}", heaterPower);
                        }
                    }

                    // Assigning NumX/NumY resets the client ROI to the full unbinned sensor on
                    // every connect.
                    NumX = cameraProp.maxWidth;
                    NumY = cameraProp.maxHeight;
                    LogMessage("Connected Set", "NumX：{0}, NumY: {1}", NumX, NumY);

                    // Binning is forced to 1 on the camera and read back, and BinX/BinY adopt the
                    // value the camera reports.
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetImageBin(cameraProp.cameraID, 1);
                    int curBin;
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetImageBin(cameraProp.cameraID, out curBin);
                    BinX = BinY = (short)curBin;

                    // The size, format and start position are each set and then read back into the
                    // fields. The fields therefore hold what the camera accepted; in particular,
                    // imageFormat ends up as the camera's actual format.
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetImageSize(cameraProp.cameraID, cameraProp.maxWidth, cameraProp.maxHeight);
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetImageSize(cameraProp.cameraID, out cameraNumX, out cameraNumY);
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetImageFormat(cameraProp.cameraID, imageFormat);
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetImageFormat(cameraProp.cameraID, out imageFormat);

                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetImageStartPos(cameraProp.cameraID, 0, 0);
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetImageStartPos(cameraProp.cameraID, out cameraStartX, out cameraStartY);

                    // failCount starts at 0 so that the first failure on a new connection gets the
                    // full number of restart attempts in ImageReady.
                    failCount = 0;

                    bool isTrgCamera = false;
                    // Trigger mode is switched on only for cameras that report trigger support.
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetIsSupportTrigger(cameraProp.cameraID, out isTrgCamera);
                    if (isTrgCamera)
                    {
                        POA.PlayerOneSDK.PlayerOneCameraDLL.POASetTrgModeEnable(cameraProp.cameraID, true);
                        LogMessage("Connected Set", "Trigger Enable");
                    }

                }
                else
                {
                    // Disconnect clears the flag, stops any exposure, closes the camera and frees
                    // pImgBuf. cameraProp.cameraID is kept, so IsConnected afterwards asks the SDK
                    // about the closed ID.
                    connectedState = false;
                    LogMessage("Connected Set", "Disconnecting from port {0}", comPort);
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POAStopExposure(cameraProp.cameraID);
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POACloseCamera(cameraProp.cameraID);
                    if (pImgBuf != IntPtr.Zero)
                    {
                        Marshal.FreeCoTaskMem(pImgBuf);
                        pImgBuf = IntPtr.Zero;
                        LogMessage("Connected Set", "Free Buffer,size: {0}", bufferSize);
                        bufferSize = 0;
                    }
                }
            }
        }

        public string Description
        {
            get
            {
                LogMessage("Description Get", driverDescription);
                return driverDescription;
            }
        }

        public string DriverInfo
        {
            get
            {
                // The version comes from the executing assembly and is formatted with the
                // invariant culture, so the separators do not depend on locale.
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                String driverInfo = "Player One Camera ASCOM Driver, Version: " + String.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}.{3}", version.Major, version.Minor, version.Build, version.Revision);
                LogMessage("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                String driverVersion = String.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}.{3}", version.Major, version.Minor, version.Build, version.Revision);
                LogMessage("DriverVersion Get", driverVersion);
                return driverVersion;
            }
        }

        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                LogMessage("InterfaceVersion Get", "3");
                // Version 3 matches the ICameraV3 interface the class implements.
                return Convert.ToInt16("3");
            }
        }

        public string Name
        {
            get
            {
                string name;
                // Before a connection the model name is unknown, so the fixed driver description
                // is returned instead.
                if (IsConnected)
                {
                    name = cameraProp.cameraModelName;
                }
                else
                {
                    name = driverDescription;
                }

                LogMessage("Name Get", name);
                return name;
            }
        }

        public void AbortExposure()
        {
            LogMessage("AbortExposure", "");
            // AbortExposure and StopExposure behave the same here: both require a connection and
            // both mark the stop as manual, which blocks automatic restarts.
            StopExposure();
        }

        public POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraProperties CameraProp
        {
            get
            {
                return cameraProp;
            }
            set
            {
                // The setter replaces the whole snapshot, including cameraID, so it changes which
                // camera every later SDK call addresses.
                cameraProp = value;
            }
        }

        public short BayerOffsetX
        {
            get
            {
                CheckConnected("BayerOffsetX");
                short x = 0;
                // SensorType reports RGGB for every colour camera, so these offsets move the
                // origin onto the red pixel. RG gives (0,0), BG gives (1,1), GR gives (1,0) and GB
                // gives (0,1). Any other pattern value leaves 0.
                switch (cameraProp.bayerPattern)
                {
                    case POA.PlayerOneSDK.PlayerOneCameraDLL.POABayerPattern.POA_BAYER_RG:
                        x = 0;
                        break;
                    case POA.PlayerOneSDK.PlayerOneCameraDLL.POABayerPattern.POA_BAYER_BG:
                        x = 1;
                        break;
                    case POA.PlayerOneSDK.PlayerOneCameraDLL.POABayerPattern.POA_BAYER_GR:
                        x = 1;
                        break;
                    case POA.PlayerOneSDK.PlayerOneCameraDLL.POABayerPattern.POA_BAYER_GB:
                        x = 0;
                        break;
                }
                LogMessage("BayerOffsetX Get", "Value:{0}", x);
                return x;
            }
        }

        public short BayerOffsetY
        {
            get
            {
                CheckConnected("BayerOffsetY");
                short x = 0;
                // This is the Y half of the BayerOffsetX table; the two must be changed together.
                switch (cameraProp.bayerPattern)
                {
                    case POA.PlayerOneSDK.PlayerOneCameraDLL.POABayerPattern.POA_BAYER_RG:
                        x = 0;
                        break;
                    case POA.PlayerOneSDK.PlayerOneCameraDLL.POABayerPattern.POA_BAYER_BG:
                        x = 1;
                        break;
                    case POA.PlayerOneSDK.PlayerOneCameraDLL.POABayerPattern.POA_BAYER_GR:
                        x = 0;
                        break;
                    case POA.PlayerOneSDK.PlayerOneCameraDLL.POABayerPattern.POA_BAYER_GB:
                        x = 1;
                        break;
                }
                LogMessage("BayerOffsetY Get", "Value:{0}", x);
                return x;
            }
        }

        public short BinX
        {
            get
            {
                // 返回当前Binning
                LogMessage("BinX Get", "vlaue: {0}", binningX);
                return binningX;
            }
            set
            {
                LogMessage("BinX Set", value.ToString());
                // Before a connection binMax is 0, so every value is rejected. A valid value is
                // only stored here and is sent to the camera by StartExposure.
                if (value < 1 || value > binMax)
                {
                    throw new InvalidValueException("BinX", value.ToString(), "1");
                }

                binningX = value;
            }
        }

        public short BinY
        {
            get
            {
                // 返回当前Binning
                LogMessage("BinY Get", "vlaue: {0}", binningY);
                return binningY;
            }
            set
            {
                LogMessage("BinY Set", value.ToString());
                // Same range rule as BinX. CanAsymmetricBin is false, and StartExposure rejects
                // unequal BinX and BinY.
                if (value < 1 || value > binMax)
                {
                    throw new InvalidValueException("BinY", value.ToString(), "1");
                }

                binningY = value;
            }
        }

        public double CCDTemperature
        {
            get
            {
                // 返回CCD的当前温度
                CheckConnected("CCDTemperature");
                // The temperature is read as a double from POA_TEMPERATURE. The -300 initial value
                // is overwritten by the out parameter.
                double temp = -300;
                bool bAuto;
                POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_TEMPERATURE, out temp, out bAuto);
                return temp;
            }
        }

        public CameraStates CameraState
        {
            get
            {
                CheckConnected("CameraState Get");
                // 返回相机的当前状态
                CameraStates state = CameraStates.cameraIdle;

                POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState cameraState;
                // SDK states map as follows: closed gives cameraError, opened gives cameraIdle,
                // exposing gives cameraExposing, and any other reported state stays cameraIdle. A
                // failed query also gives cameraError. Each outcome updates connectedState as a
                // side effect.
                if (POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetCameraState(cameraProp.cameraID, out cameraState) == POA.PlayerOneSDK.PlayerOneCameraDLL.POAErrors.POA_OK)
                {
                    if (cameraState == POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState.STATE_CLOSED)
                    {
                        state = CameraStates.cameraError;
                        connectedState = false;
                    }
                    else if (cameraState == POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState.STATE_OPENED)
                    {
                        state = CameraStates.cameraIdle;
                        connectedState = true;
                    }
                    else if (cameraState == POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState.STATE_EXPOSING)
                    {
                        state = CameraStates.cameraExposing;
                        connectedState = true;
                    }
                }
                else
                {
                    connectedState = false;
                    state = CameraStates.cameraError;
                }

                // Logging only on a change keeps the frequent state polling out of the trace log.
                if (state != camState)
                {
                    camState = state;
                    LogMessage("CameraState Get", state.ToString());
                }

                return state;
            }
        }

        public int CameraXSize
        {
            get
            {
                // 返回CCD芯片的像素宽度
                CheckConnected("CameraXSize Get");
                LogMessage("CameraXSize Get", cameraProp.maxWidth.ToString());
                // maxWidth is the unbinned sensor width; NumX and StartX are binned values that
                // StartExposure checks against it.
                return cameraProp.maxWidth;
            }
        }

        public int CameraYSize
        {
            get
            {
                // 返回CCD芯片的像素高度
                CheckConnected("CameraYSize Get");
                LogMessage("CameraYSize Get", cameraProp.maxHeight.ToString());
                return cameraProp.maxHeight;
            }
        }

        public bool CanAbortExposure
        {
            get
            {
                // CanAbortExposure, CanAsymmetricBin, CanFastReadout and CanStopExposure are fixed
                // capability answers and do not need a connection.
                LogMessage("CanAbortExposure Get", true.ToString());
                return true;
            }
        }

        public bool CanAsymmetricBin
        {
            get
            {
                LogMessage("CanAsymmetricBin Get", false.ToString());
                return false;
            }
        }

        public bool CanFastReadout
        {
            // 是否能够读取快速模式
            get
            {
                LogMessage("CanFastReadout Get", false.ToString());
                return false;
            }
        }

        public bool CanGetCoolerPower 
        {
            // 能否获得当前冷却情况
            get
            {
                CheckConnected("CanGetCoolerPower");
                // Cooler power and target temperature are both offered only when cameraProp
                // reports a cooler.
                bool ret = cameraProp.isHasCooler == POA.PlayerOneSDK.PlayerOneCameraDLL.POABool.POA_TRUE;
                LogMessage("CanGetCoolerPower Get", ret.ToString());
                return ret; 
            }
        }

        public bool CanPulseGuide
        {
            // 相机能否执行脉冲引导
            get 
            {
                LogMessage("CanPulseGuide Get", true.ToString());
                // This has no connection check. Before connecting, the answer comes from the
                // cameraProp values created at construction.
                if (cameraProp.isHasST4Port != POA.PlayerOneSDK.PlayerOneCameraDLL.POABool.POA_TRUE)
                {
                    return false;
                }

                return true;
            }
        }

        public bool CanSetCCDTemperature
        {
            // 能否设置CCD温度
            get
            {
                CheckConnected("CanSetCCDTemperature");
                bool res = cameraProp.isHasCooler == POA.PlayerOneSDK.PlayerOneCameraDLL.POABool.POA_TRUE;
                LogMessage("CanSetCCDTemperature Get", res.ToString());
                return res;
            }
        }

        public bool CanStopExposure
        {
            // 能否停止曝光
            get
            {
                LogMessage("CanStopExposure Get", true.ToString());
                return true;
            }
        }

        public bool CoolerOn
        {
            // 打开/关闭相机冷却
            get
            {
                CheckConnected("CoolerOn Get");
                bool isCoolerOn = false;
                // CoolerOn uses the boolean overloads of POAGetConfig/POASetConfig, and no SDK
                // result is checked.
                POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_COOLER, out isCoolerOn);
                LogMessage("CoolerOn Get", isCoolerOn.ToString());
                return isCoolerOn;
            }
            set
            {
                CheckConnected("CoolerOn Set");
                LogMessage("CoolerOn Set", value.ToString());
                POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_COOLER, value);
            }
        }

        public double CoolerPower
        {
            // 相机当前功耗
            get
            {
                CheckConnected("CoolerPower Get");
                int v = 0;
                bool isAuto = false;
                // The SDK returns the cooler power as an int, which is widened to double for
                // ASCOM.
                POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_COOLER_POWER, out v, out isAuto);
                LogMessage("CoolerPower Get", v.ToString());
                return v;
            }
        }

        public double ElectronsPerADU
        {
            // 相机增益
            get
            {
                CheckConnected("ElectronsPerADU Get");
                double gain = 1.0;
                bool isAuto = false;
                // The value comes from POA_EGAIN through the double overload. It stays 1.0 only if
                // the SDK does not overwrite the out value.
                POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_EGAIN, out gain, out isAuto);
                LogMessage("ElectronsPerADU Get", gain.ToString());
                return gain;
            }
        }

        public double ExposureMax
        {
            // 最大曝光时间
            get
            {
                CheckConnected("ExposureMax Get");
                double min, max;
                // If GetConfigRange_float fails, both ExposureMax and ExposureMin report 0.
                GetConfigRange_float(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_EXP, out min, out max);
                LogMessage("ExposureMax Get", max.ToString());
                return max;
            }
        }

        public double ExposureMin
        {
            // 最小曝光时间
            get
            {
                CheckConnected("ExposureMin Get");
                double min, max;
                GetConfigRange_float(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_EXP, out min, out max);
                LogMessage("ExposureMin Get", min.ToString());
                return min;
            }
        }

        public double ExposureResolution
        {
            // 曝光时间精度(exp:0.000001s,us)
            get
            {
                LogMessage("ExposureResolution Get", 0.000001.ToString());
                // The resolution is a fixed 1 µs and is not queried from the camera.
                return 0.000001;
            }
        }

        public bool FastReadout
        {
            // 是否设置为快速读取模式
            get
            {
                LogMessage("FastReadout Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("FastReadout", false);
            }
            set
            {
                LogMessage("FastReadout Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("FastReadout", true);
            }
        }

        public double FullWellCapacity
        {
            // 可以存储在满值井中的最大电荷数量，以电子数表示
            get
            {
                // The multiplier is fixed at 65536 whatever imageFormat is. For example, an
                // ElectronsPerADU of 0.5 reports 32768 electrons.
                double maxCapacity = ElectronsPerADU * 65536;
                LogMessage("FullWellCapacity Get", maxCapacity.ToString());
                return maxCapacity;
            }
        }

        public short Gain
        {
            // 相机增益
            get
            {
                CheckConnected("Gain Get");
                int gain = 0;
                bool isAuto = false;
                POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_GAIN, out gain, out isAuto);
                LogMessage("Gain Get", gain.ToString());
                // The SDK int is truncated to short as ASCOM requires.
                return (short)gain;
            }
            set
            {
                CheckConnected("Gain Set");
                LogMessage("Gain Set", value.ToString());
                // GainMin and GainMax each make fresh SDK calls. The upper limit is the capped
                // value from GainMax, so gains above that cap are refused even if the SDK range
                // allows them.
                if ((value >= GainMin) && (value <= GainMax))
                {
                    int v = value;
                    bool isAuto = false;
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_GAIN, v, isAuto);
                }
                else
                {
                    throw new ASCOM.InvalidValueException("GainSet", value.ToString(), GainMin.ToString(), GainMax.ToString());
                }
            }
        }

        public short GainMax
        {
            // 相机在当前模式设置中支持的最大增益值(短)
            get
            {
                CheckConnected("GainMax Get");

                int offsetHighestDR = -1;
                int offsetUnityGain = -1;
                int gainLowestRN = -1;
                int offsetLowestRN = -1;
                int hcGain = -1;
                // Only gainLowestRN is used from this call. The other out values are read and
                // discarded, and a value of -1 means no cap.
                POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetGainOffset(cameraProp.cameraID,out offsetHighestDR, out offsetUnityGain, out gainLowestRN, out offsetLowestRN, out hcGain);
                int dummy = 0, max = 0;
                GetConfigRange(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_GAIN, out dummy, out max);
                // The maximum is capped at the gain recorded for lowest read noise. For example,
                // an SDK range maximum of 500 with gainLowestRN 300 reports 300.
                if (gainLowestRN > -1)
                {
                    max = (gainLowestRN < max) ? gainLowestRN : max;
                }

                LogMessage("GainMax Get", max.ToString());
                return (short)max;
            }
        }

        public short GainMin
        {
            // 相机在当前模式设置中支持的最小增益值(短)
            get
            {
                CheckConnected("GainMin Get");
                int min = 0, max = 0;
                GetConfigRange(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_GAIN, out min, out max);
                LogMessage("GainMin Get", min.ToString());
                return (short)min;
            }
        }

        public ArrayList Gains
        {
            // 相机的增益值列表(短)
            get         
            {
                LogMessage("Gains Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("Gains", true);
            }
        }

        public bool HasShutter
        {
            // 相机是否有机械快门
            get 
            {
                LogMessage("HasShutter Get", false.ToString());
                return false;
            }
        }

        public double HeatSinkTemperature
        {
            // 当前冷凝器的温度
            get
            {
                // This throws without the log line the other unimplemented members write.
                throw new ASCOM.PropertyNotImplementedException("HeatSinkTemperature", false);
            }
        }

        public unsafe object ImageArray
        {
            get
            {
                // This is read after ImageReady has returned true. pImgBuf and bufferSize must
                // match the frame StartExposure configured.
                CheckConnected("ImageArray Get");
                if (!cameraImageReady)
                {
                    LogMessage("ImageArray Get", "Throwing InvalidOperationException because of a call to ImageArray before the first image has been taken!");
                    throw new ASCOM.InvalidOperationException("Call to ImageArray before the first image has been taken!");
                }

                // The SDK call waits at most 10 for the frame to land in pImgBuf. Its result is
                // stored in err but the copy below runs either way.
                POA.PlayerOneSDK.PlayerOneCameraDLL.POAErrors err = POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetImageData(cameraProp.cameraID, pImgBuf, bufferSize, 10);
                failCount = 0;

                LogMessage("ImageArray Get", "Start to copy data...");

                // The array is rebuilt only when the element count changes. Two ROIs with the same
                // product, such as 100x200 and 200x100, reuse an array of the old shape.
                if (cameraImageArray == null)
                {
                    cameraImageArray = new int[cameraNumX, cameraNumY];
                }
                else if (cameraImageArray.Length != (cameraNumX * cameraNumY))
                {
                    cameraImageArray = null;
                    cameraImageArray = new int[cameraNumX, cameraNumY];
                }

                // Only the overlap of the client ROI and the camera frame is copied. For example,
                // NumX 1001 with widthToSet 1004 copies 1001 columns with a buffer stride of 1004.
                int minWidth = Math.Min(cameraNumX, widthToSet);
                int minHeight = Math.Min(cameraNumY, heightToSet);

                if (imageFormat == POA.PlayerOneSDK.PlayerOneCameraDLL.POAImgFormat.POA_RAW16)
                {
                    ushort* byteDataBuffer = (ushort*)pImgBuf.ToPointer();

                    // Each worker handles one row j, and no two workers write the same element, so
                    // the rows are filled in parallel without locking.
                    Parallel.For(0, minHeight, j =>
                    {
                        for (int i = 0; i < minWidth; i++)
                        {
                            cameraImageArray[i, j] = *(byteDataBuffer + widthToSet * j + i);
                        }
                    });
                }
                else
                {
                    byte* byteDataBuffer = (byte*)(pImgBuf.ToPointer());

                    Parallel.For(0, minHeight, j =>
                    {
                        for (int i = 0; i < minWidth; i++)
                        {
                            cameraImageArray[i, j] = *(byteDataBuffer + widthToSet * j + i);
                        }
                    });
                }

                // The camera frame is narrower when StartExposure had to round the width down. For
                // example, NumX 1001 with only 1002 binned columns gives widthToSet 1000. Missing
                // columns are copied from two columns to the left, which keeps the Bayer colour
                // parity.
                if (cameraNumX > widthToSet)
                {
                    for (int j = 0; j < minHeight; j++)
                    {
                        for (int i = widthToSet; i < cameraNumX; i++)
                        {
                            cameraImageArray[i, j] = cameraImageArray[i - 2, j];
                        }
                    }
                }

                // Missing rows are filled in the same way from two rows above. This runs after the
                // column fill, so the copied rows already have full width.
                if (cameraNumY > heightToSet)
                {
                    for (int j = heightToSet; j < cameraNumY; j++)
                    {
                        for (int i = 0; i < cameraNumX; i++)
                        {
                            cameraImageArray[i, j] = cameraImageArray[i, j - 2];
                        }
                    }
                }

                // Clearing isStartExp stops ImageReady from treating the camera's return to idle
                // as a failed exposure.
                isStartExp = false;
                return cameraImageArray;
            }
        }

        /// <summary>
        /// Same flow as ImageArray, but each sample is boxed into an object array.
        /// </summary>
        public unsafe object ImageArrayVariant
        {
            get
            {
                CheckConnected("ImageArrayVariant Get");
                if (!cameraImageReady)
                {
                    LogMessage("ImageArrayVariant Get", "Throwing InvalidOperationException because of a call to ImageArrayVariant before the first image has been taken!");
                    throw new ASCOM.InvalidOperationException("Call to ImageArrayVariant before the first image has been taken!");
                }

                POA.PlayerOneSDK.PlayerOneCameraDLL.POAErrors err = POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetImageData(cameraProp.cameraID, pImgBuf, bufferSize, 10);
                failCount = 0;

                LogMessage("ImageArrayVariant Get", "Start to copy data...");

                if (cameraImageArrayVariant == null)
                {
                    cameraImageArrayVariant = new object[cameraNumX, cameraNumY];
                }
                else if (cameraImageArrayVariant.Length != (cameraNumX * cameraNumY))
                {
                    cameraImageArrayVariant = null;
                    cameraImageArrayVariant = new object[cameraNumX, cameraNumY];
                }

                int minWidth = Math.Min(cameraNumX, widthToSet);
                int minHeight = Math.Min(cameraNumY, heightToSet);

                if (imageFormat == POA.PlayerOneSDK.PlayerOneCameraDLL.POAImgFormat.POA_RAW16)
                {
                    ushort* byteDataBuffer = (ushort*)pImgBuf.ToPointer();

                    Parallel.For(0, minHeight, j =>
                    {
                        for (int i = 0; i < minWidth; i++)
                        {
                            // The dereferenced sample is boxed as ushort for RAW16 or byte for
                            // RAW8, not as int, so element types differ between formats.
                            cameraImageArrayVariant[i, j] = *(byteDataBuffer + widthToSet * j + i);
                        }
                    });
                }
                else
                {
                    byte* byteDataBuffer = (byte*)(pImgBuf.ToPointer());

                    Parallel.For(0, minHeight, j =>
                    {
                        for (int i = 0; i < minWidth; i++)
                        {
                            cameraImageArrayVariant[i, j] = *(byteDataBuffer + widthToSet * j + i);
                        }
                    });
                }

                if (cameraNumX > widthToSet)
                {
                    for (int j = 0; j < minHeight; j++)
                    {
                        for (int i = widthToSet; i < cameraNumX; i++)
                        {
                            // The padding copies the boxed reference from two columns or rows away
                            // rather than creating a new box.
                            cameraImageArrayVariant[i, j] = cameraImageArrayVariant[i - 2, j];
                        }
                    }
                }

                if (cameraNumY > heightToSet)
                {
                    for (int j = heightToSet; j < cameraNumY; j++)
                    {
                        for (int i = 0; i < cameraNumX; i++)
                        {
                            cameraImageArrayVariant[i, j] = cameraImageArrayVariant[i, j - 2];
                        }
                    }
                }

                isStartExp = false;
                return cameraImageArrayVariant;
            }
        }

        public bool ImageReady
        {
            // 图像是否可用
            get
            {
                CheckConnected("ImageReady Get");
                POA.PlayerOneSDK.PlayerOneCameraDLL.POABool isReady = POA.PlayerOneSDK.PlayerOneCameraDLL.POABool.POA_FALSE;
                POA.PlayerOneSDK.PlayerOneCameraDLL.POAImageReady(cameraProp.cameraID, out isReady);

                // When the SDK reports a frame, the flag is latched true and failCount reset. The
                // image getters check only this latched flag.
                if (isReady == POA.PlayerOneSDK.PlayerOneCameraDLL.POABool.POA_TRUE)
                {
                    cameraImageReady = true;
                    failCount = 0;
                }
                else
                {
                    // If the camera is back in STATE_OPENED after a start that was not stopped
                    // manually, the exposure is taken as failed and restarted. failCount++ < 3
                    // allows restarts at counts 0, 1 and 2; on the fourth check only an error is
                    // logged.
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState cameraState = POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState.STATE_CLOSED;
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetCameraState(cameraProp.cameraID, out cameraState);
                    if (isStartExp == true)
                    {
                        if (cameraState == POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState.STATE_OPENED)
                        {
                            if (isManuallyStopExp == false)
                            {
                                if (failCount++ < 3)
                                {
                                    LogMessage("ImageReady Get", "Exposure Failed!!! Retry{0}", failCount);
                                    // A restart reuses the exposure settings already programmed
                                    // and does not update exposureStart.
                                    POA.PlayerOneSDK.PlayerOneCameraDLL.POAStartExposure(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POABool.POA_TRUE);
                                }
                                else
                                {
                                    LogMessage("ImageReady Get", "Exposure Failed, retry max count, error");
                                }
                            }
                        }
                    }

                    // While no frame is ready the latch is cleared. A new exposure therefore makes
                    // ImageArray and the LastExposure members throw until it completes.
                    cameraImageReady = false;
                }

                LogMessage("ImageReady Get", cameraImageReady.ToString());
                return cameraImageReady;
            }
        }

        public bool IsPulseGuiding
        {
            get
            {
                LogMessage("IsPulseGuiding Get", isGuiding.ToString());
                return isGuiding;
            }
        }

        public double LastExposureDuration
        {
            // 最后一次曝光时间
            get
            {
                // cameraImageReady is the only guard here, so after a new StartExposure and a
                // not-ready poll this throws even though an earlier duration exists.
                if (!cameraImageReady)
                {
                    LogMessage("LastExposureDuration Get", "Throwing InvalidOperationException because of a call to LastExposureDuration before the first image has been taken!");
                    throw new ASCOM.InvalidOperationException("Call to LastExposureDuration before the first image has been taken!");
                }
                LogMessage("LastExposureDuration Get", cameraLastExposureDuration.ToString());
                return cameraLastExposureDuration;
            }
        }

        public string LastExposureStartTime
        {
            // 以 ISO 格式返回上次曝光解释
            get
            {
                if (!cameraImageReady)
                {
                    LogMessage("LastExposureStartTime Get", "Throwing InvalidOperationException because of a call to LastExposureStartTime before the first image has been taken!");
                    throw new ASCOM.InvalidOperationException("Call to LastExposureStartTime before the first image has been taken!");
                }

                // exposureStart is in UTC and is formatted to milliseconds with no zone suffix.
                string exposureStartString = exposureStart.ToString("yyyy-MM-ddTHH:mm:ss.fff");
                LogMessage("LastExposureStartTime Get", exposureStartString.ToString());
                return exposureStartString;
            }
        }

        public int MaxADU
        {
            // 最大可能的ADU（相机输出）的最大模拟到数字计数
            get
            {
                int adu;
                // The maximum follows imageFormat: 65535 for RAW16 and 255 otherwise.
                if (imageFormat == POA.PlayerOneSDK.PlayerOneCameraDLL.POAImgFormat.POA_RAW16)
                {
                    adu = (1 << 16) - 1;
                }
                else
                {
                    adu = (1 << 8) - 1;
                }
                LogMessage("MaxADU Get", adu.ToString());
                return adu;
            }
        }

        public short MaxBinX
        {
            // 相机在X轴上支持的最大绑定
            get
            {
                CheckConnected("MaxBinX Get");
                LogMessage("MaxBinX Get", binMax.ToString());
                // MaxBinX and MaxBinY both return binMax because only symmetric binning is
                // offered.
                return (short)binMax;
            }
        }

        public short MaxBinY
        {
            // 相机在Y轴上支持的最大绑定
            get
            {
                CheckConnected("MaxBinY Get");
                LogMessage("MaxBinY Get", binMax.ToString());
                return (short)binMax;
            }
        }

        public int NumX
        {
            get
            {
                LogMessage("NumX Get", cameraNumX.ToString());
                return cameraNumX;
            }
            // The setter does no validation; StartExposure checks the value against the sensor
            // size and binning. Values are in binned pixels.
            set
            {
                cameraNumX = value;
                LogMessage("NumX set", value.ToString());
            }
        }

        public int NumY
        {
            get
            {
                LogMessage("NumY Get", cameraNumY.ToString());
                return cameraNumY;
            }
            // Same as NumX: the value is stored unchecked and validated by StartExposure.
            set
            {
                cameraNumY = value;
                LogMessage("NumY set", value.ToString());
            }
        }

        public int Offset
        {
            // 相机偏移
            get
            {
                CheckConnected("Offset Get");
                int offset = 0;
                bool isAuto = false;
                POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_OFFSET, out offset, out isAuto);
                LogMessage("Offset Get", offset.ToString());
                return offset;
            }
            set
            {
                CheckConnected("Offset Set");
                LogMessage("Offset Set", value.ToString());
                // Each bound is a fresh SDK range query, and when that query fails both bounds are
                // 0.
                if ((value >= OffsetMin) && (value <= OffsetMax))
                {
                    int v = value;
                    bool isAuto = false;
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_OFFSET, v, isAuto);
                }
                else
                {
                    throw new ASCOM.InvalidValueException("OffsetSet", value.ToString(), OffsetMin.ToString(), OffsetMax.ToString());
                }
            }
        }

        public int OffsetMax
        {
            // 相机在当前模式设置中支持的最大偏移值(短)
            get
            {
                CheckConnected("OffsetMax Get");
                int min, max;
                GetConfigRange(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_OFFSET, out min, out max);
                LogMessage("OffsetMax Get", max.ToString());
                return max;
            }
        }

        public int OffsetMin
        {
            // 相机在当前模式设置中支持的最小相机偏移值(短)
            get
            {
                CheckConnected("OffsetMin Get");
                int min, max;
                GetConfigRange(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_OFFSET, out min, out max);
                LogMessage("OffsetMin Get", min.ToString());
                return min;
            }
        }

        public ArrayList Offsets
        {
            // Offset列表
            get
            {
                LogMessage("Offsets ArrayList Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("Offsets", true);
            }
        }

        public short PercentCompleted
        {
            // 当前曝光完成的百分比
            get        
            {
                LogMessage("PercentCompleted Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("PercentCompleted", false);
            }
        }

        public double PixelSizeX
        {
            // 以微米为单位的相机传感器的像素宽度
            get
            {
                CheckConnected("PixelSizeX");
                LogMessage("PixelSizeX Get", cameraProp.pixelSize.ToString());
                // PixelSizeX and PixelSizeY both return the single pixelSize value, so pixels are
                // reported as square.
                return cameraProp.pixelSize;
            }
        }

        public double PixelSizeY
        {
            // 以微米为单位的相机传感器的像素高度
            get
            {
                CheckConnected("PixelSizeY");
                LogMessage("PixelSizeY Get", cameraProp.pixelSize.ToString());
                return cameraProp.pixelSize;
            }
        }

        public void PulseGuide(GuideDirections Direction, int Duration)
        {
            // 使相机以指定的方向和持续时间自动执行脉冲指导
            LogMessage("PulseGuide", "Directions: {0}, Duration: {1}ms", Direction, Duration);
            CheckConnected("PulseGuide");
            // The direction line is held on for Duration milliseconds on the calling thread, so
            // the call returns only after the pulse ends. Thread.Sleep throws for negative values
            // other than -1, which it treats as an infinite wait.
            isGuiding = true;

            switch (Direction)
            {
                case GuideDirections.guideNorth:
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_GUIDE_NORTH, true);
                    Thread.Sleep(Duration);
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_GUIDE_NORTH, false);
                    break;
                case GuideDirections.guideSouth:
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_GUIDE_SOUTH, true);
                    Thread.Sleep(Duration);
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_GUIDE_SOUTH, false);
                    break;
                case GuideDirections.guideEast:
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_GUIDE_EAST, true);
                    Thread.Sleep(Duration);
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_GUIDE_EAST, false);
                    break;
                case GuideDirections.guideWest:
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_GUIDE_WEST, true);
                    Thread.Sleep(Duration);
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_GUIDE_WEST, false);
                    break;
            }
            // A direction outside the four cases sends nothing, but isGuiding is still set and
            // then cleared.
            isGuiding = false;
        }

        public short ReadoutMode
        {
            // 读出模式（相机模式）
            get
            {
                // There is one readout mode: index 0 matches the single "Mode0" entry in
                // ReadoutModes, and the setter ignores its value.
                return 0;
            }
            set
            {
                ;
            }
        }

        public ArrayList ReadoutModes
        {
            // 相机的读出模式
            get
            {
                LogMessage("ReadoutModes Get", "Mode0");
                return new ArrayList() { "Mode0" };
            }
        }

        public string SensorName
        {
            get
            {
                // There is no connection check here, so before connecting the names come from the
                // default cameraProp.
                string name = cameraProp.cameraModelName + " " + cameraProp.sensorModelName;
                LogMessage("SensorName Get: ", name);
                return name;
            }
        }

        public SensorType SensorType
        {
            // CCD芯片的类型
            get
            {
                CheckConnected("SensorType");

                SensorType sensor;
                // Every colour camera reports RGGB; BayerOffsetX/Y supply the shift for other
                // patterns.
                if (cameraProp.isColorCamera == POA.PlayerOneSDK.PlayerOneCameraDLL.POABool.POA_TRUE)
                {
                    sensor = SensorType.RGGB;
                }
                else
                {
                    sensor = SensorType.Monochrome;
                }

                LogMessage("SensorType Get", sensor.ToString());
                return sensor;
            }
        }

        public double SetCCDTemperature
        {
            get
            {
                CheckConnected("SetCCDTemperature Get");
                int temp = 0;
                bool isAuto;
                // The target temperature is read as an int and returned as a double.
                POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_TARGET_TEMP, out temp, out isAuto);
                LogMessage("SetCCDTemperature Get", temp.ToString());
                return temp;

            }
            set
            {
                CheckConnected("SetCCDTemperature Set");
                if (cameraProp.isHasCooler == POA.PlayerOneSDK.PlayerOneCameraDLL.POABool.POA_TRUE)
                {
                    bool isAuto = false;

                    int min, max;
                    // The value is clamped to the SDK range and then truncated toward zero. For
                    // example, with a range of -40 to 30, -50.0 becomes -40 and -10.7 becomes -10.
                    // If the range query fails, min and max are 0 and every value becomes 0.
                    GetConfigRange(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_TARGET_TEMP, out min, out max);
                    if (value < min) value = min;
                    else if (value > max) value = max;
                    int v = (int)value;
                    POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_TARGET_TEMP, v, isAuto);
                    LogMessage("SetCCDTemperature Set", v.ToString());
                }
                else
                {
                    throw new ASCOM.InvalidValueException("Don't support to SetCCDTemperature!");
                }
            }
        }

        /// <summary>
        /// The method validates the duration and ROI, aligns the frame size, reprograms the camera
        /// only where it differs, checks the read-back, sizes pImgBuf, and starts one exposure. Any
        /// exception leaves isStartExp unchanged.
        /// </summary>
        public void StartExposure(double Duration, bool Light)
        {
            // 使用指定的持续时间和快门状态开始曝光
            CheckConnected("StartExposure");

            if (Duration < 0.0)
            {
                throw new ASCOM.InvalidValueException("StartExposure", Duration.ToString(), "0.0 upwards");
            }

            // These checks compare binned ROI values with the unbinned sensor size. The exact
            // binned bound is checked further down.
            if (cameraNumX > cameraProp.maxWidth)
            {
                throw new ASCOM.InvalidValueException("StartExposure", cameraNumX.ToString(), CameraXSize.ToString());
            }

            if (cameraNumY > cameraProp.maxHeight)
            {
                throw new ASCOM.InvalidValueException("StartExposure", cameraNumY.ToString(), CameraYSize.ToString());
            }

            if (cameraStartX > cameraProp.maxWidth)
            {
                throw new ASCOM.InvalidValueException("StartExposure", cameraStartX.ToString(), CameraXSize.ToString());
            }

            if (cameraStartY > cameraProp.maxHeight)
            {
                throw new ASCOM.InvalidValueException("StartExposure", cameraStartY.ToString(), CameraYSize.ToString());
            }

            // The minimum ROI of 4 by 2 matches the multiples the frame size is aligned to below.
            if ((cameraNumX < 4) || (cameraNumY < 2))
            {
                throw new ASCOM.InvalidValueException("StartExposure: the ROI too small!");
            }

            // A duration above the SDK maximum shows a modal box and then throws. One below the
            // minimum is raised to it: if the minimum were 0.0001, a request of 0 would run for
            // 0.0001.
            double min, max;
            GetConfigRange_float(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_EXP, out min, out max);
            if (Duration > max)
            {
                MessageBox.Show(string.Format("The Duration out of range [0, {0}]s", max), "error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                throw new ASCOM.InvalidValueException("StartExposure", Duration.ToString(), max.ToString());
            }
            else if (Duration < min)
            {
                Duration = min;
            }

            if (binningX != binningY)
            {
                throw new ASCOM.InvalidValueException("StartExposure, BinX != BinY");
            }

            // The ROI end is checked in unbinned pixels. For example, with maxWidth 4144 and bin
            // 2, StartX 100 and NumX 1972 gives 4144 and is accepted, while NumX 1973 gives 4146
            // and is rejected.
            if ((cameraStartX * binningX + cameraNumX * binningX > cameraProp.maxWidth) || (cameraStartY * binningY + cameraNumY * binningY > cameraProp.maxHeight))
            {
                throw new ASCOM.InvalidValueException("StartExposure, ROI is incorrect, size too big!");
            }

            // Any running exposure is stopped before binning changes. Setting the bin can also
            // change the camera's frame size, which is why that size is read back afterwards.
            int curBin;
            POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetImageBin(cameraProp.cameraID, out curBin);
            if (curBin != binningX)
            {
                StopExposure();
                POA.PlayerOneSDK.PlayerOneCameraDLL.POASetImageBin(cameraProp.cameraID, binningX);
            }

            int width, height;
            POA.PlayerOneSDK.PlayerOneCameraDLL.POAImgFormat imgFormat;
            // The width is raised to the next multiple of 4 that still fits in the binned sensor
            // width, or lowered when none fits. For example, NumX 1001 in 2072 columns gives 1004,
            // while NumX 1001 in 1002 columns gives 1000.
            int tmpWidth = cameraProp.maxWidth / binningX, tmpHeight = cameraProp.maxHeight / binningY;
            if (((cameraNumX % 4) != 0))
            {
                widthToSet = cameraNumX;
                for (int i = cameraNumX; i <= tmpWidth; i++)
                {
                    if (i % 4 == 0)
                    {
                        widthToSet = i;
                        break;
                    }
                }
                if (widthToSet % 4 != 0)
                {
                    widthToSet = (cameraNumX / 4) * 4;
                }
            }
            else
            {
                widthToSet = cameraNumX;
            }

            // The height is aligned to multiples of 2 in the same way. For example, NumY 751 gives
            // 752.
            if ((cameraNumY % 2) != 0)
            {
                heightToSet = cameraNumY;
                for (int i = cameraNumY; i <= tmpHeight; i++)
                {
                    if (i % 2 == 0)
                    {
                        heightToSet = i;
                        break;
                    }
                }
                if (heightToSet % 2 != 0)
                {
                    heightToSet = (cameraNumY / 2) * 2;
                }
            }
            else
            {
                heightToSet = cameraNumY;
            }

            POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetImageSize(cameraProp.cameraID, out width, out height);
            POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetImageFormat(cameraProp.cameraID, out imgFormat);
            // Size and format are rewritten only when they differ from the camera's values, and
            // any exposure is stopped first. The format is included because the camera may have
            // changed it.
            if ((widthToSet != width) || (heightToSet != height) || (imageFormat != imgFormat))
            {
                StopExposure();
                POA.PlayerOneSDK.PlayerOneCameraDLL.POASetImageSize(cameraProp.cameraID, widthToSet, heightToSet);
                POA.PlayerOneSDK.PlayerOneCameraDLL.POASetImageFormat(cameraProp.cameraID, imageFormat);
            }

            int startX, startY;
            POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetImageStartPos(cameraProp.cameraID, out startX, out startY);
            // The start position is set after the size; on a failure it is not verified by the
            // read-back below.
            if ((cameraStartX != startX) || (cameraStartY != startY))
            {
                POA.PlayerOneSDK.PlayerOneCameraDLL.POASetImageStartPos(cameraProp.cameraID, cameraStartX, cameraStartY);
            }

            POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetImageSize(cameraProp.cameraID, out width, out height);
            POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetImageBin(cameraProp.cameraID, out curBin);
            POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetImageFormat(cameraProp.cameraID, out imgFormat);
            // Bin, size and format are read back, and the method throws if the camera did not take
            // any of them.
            if ((curBin != binningX) || (widthToSet != width) || (heightToSet != height) || (imageFormat != imgFormat))
            {
                throw new ASCOM.InvalidValueException("StartExposure, ROI is incorrect, set failed!");
            }
            LogMessage("StartExposure", "width:{0}, height:{1}, startX:{2}, startY:{3}, bin:{4}", widthToSet, heightToSet, cameraStartX, cameraStartY, binningX);

            // The buffer size is width times height, doubled for RAW16. For example, 1004 x 752
            // RAW16 needs 1,510,016 bytes.
            int bufSize = widthToSet * heightToSet;
            if (imageFormat == POA.PlayerOneSDK.PlayerOneCameraDLL.POAImgFormat.POA_RAW16)
            {
                bufSize *= 2;
            }

            // The buffer is allocated on first use and replaced only when its byte count changes;
            // the old contents are discarded.
            if (pImgBuf == IntPtr.Zero)
            {
                pImgBuf = Marshal.AllocCoTaskMem(bufSize);
                bufferSize = bufSize;
            }
            else if (bufferSize != bufSize)
            {
                Marshal.FreeCoTaskMem(pImgBuf);
                pImgBuf = Marshal.AllocCoTaskMem(bufSize);
                bufferSize = bufSize;
            }

            // The exposure time is sent to the camera on every request, and
            // cameraLastExposureDuration records the requested value.
            POA.PlayerOneSDK.PlayerOneCameraDLL.POASetConfig(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POAConfig.POA_EXP, Duration, false);
            cameraLastExposureDuration = Duration;

            // An exposure still running, such as one restarted by ImageReady, is stopped before
            // the new one starts.
            POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState cameraState;
            POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetCameraState(cameraProp.cameraID, out cameraState);
            if (cameraState == POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState.STATE_EXPOSING)
            {
                POA.PlayerOneSDK.PlayerOneCameraDLL.POAStopExposure(cameraProp.cameraID);
            }

            exposureStart = DateTime.UtcNow;
            POA.PlayerOneSDK.PlayerOneCameraDLL.POAErrors err = POA.PlayerOneSDK.PlayerOneCameraDLL.POAStartExposure(cameraProp.cameraID, POA.PlayerOneSDK.PlayerOneCameraDLL.POABool.POA_TRUE);
            // The manual-stop flag is cleared as soon as the start is attempted, even if the start
            // fails.
            isManuallyStopExp = false;
            LogMessage("StartExposure ", Duration.ToString() + "S, Light: " + Light.ToString() + ", Err: " + POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetErrorString(err));
            if (err != POA.PlayerOneSDK.PlayerOneCameraDLL.POAErrors.POA_OK)
            {
                throw new ASCOM.InvalidOperationException("Start exposure failed! Error: " + POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetErrorString(err));
            }
            // isStartExp is set only after a successful start; it arms the automatic restart logic
            // in ImageReady.
            isStartExp = true;
        }

        public int StartX
        {
            // 第一个ROI像素的X坐标是二进制像素
            get
            {
                LogMessage("StartX Get", cameraStartX.ToString());
                return cameraStartX;
            }
            set
            {
                // StartX and StartY are in binned pixels and are not checked until StartExposure.
                cameraStartX = value;
                LogMessage("StartX Set", value.ToString());
            }
        }

        public int StartY
        {
            // 第一个ROI像素的Y坐标是二进制像素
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

        public void StopExposure()
        {
            // 停止曝光（必须在连接到相机之后调用）
            CheckConnected("StopExposure");
            POA.PlayerOneSDK.PlayerOneCameraDLL.POAStopExposure(cameraProp.cameraID);
            // Marking the stop as manual tells ImageReady that the camera returning to idle is
            // expected and must not trigger a restart.
            isManuallyStopExp = true;
            LogMessage("StopExposure", "");
        }

        public double SubExposureDuration
        {
            get
            {
                LogMessage("SubExposureDuration Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("SubExposureDuration", false);
            }

            set
            {
                LogMessage("SubExposureDuration Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("SubExposureDuration", true);
            }
        }

        #region ASCOM Registration

        // Register or unregister driver for ASCOM. This is harmless if already
        // registered or unregistered. 
        //
        /// <summary>
        /// Register or unregister the driver with the ASCOM Platform.
        /// This is harmless if the driver is already registered/unregistered.
        /// </summary>
        /// <param name="bRegister">If <c>true</c>, registers the driver, otherwise unregisters it.</param>
        private static void RegUnregASCOM(bool bRegister)
        {
            using (var P = new ASCOM.Utilities.Profile())
            {
                // DeviceType must be set before Register/Unregister so that the entry is filed
                // under Camera devices.
                P.DeviceType = "Camera";
                if (bRegister)
                {
                    P.Register(driverID, driverDescription);
                }
                else
                {
                    P.Unregister(driverID);
                }
            }
        }

        /// <summary>
        /// This function registers the driver with the ASCOM Chooser and
        /// is called automatically whenever this class is registered for COM Interop.
        /// </summary>
        /// <param name="t">Type of the class being registered, not used.</param>
        /// <remarks>
        /// This method typically runs in two distinct situations:
        /// <list type="numbered">
        /// <item>
        /// In Visual Studio, when the project is successfully built.
        /// For this to work correctly, the option <c>Register for COM Interop</c>
        /// must be enabled in the project settings.
        /// </item>
        /// <item>During setup, when the installer registers the assembly for COM Interop.</item>
        /// </list>
        /// This technique should mean that it is never necessary to manually register a driver with ASCOM.
        /// </remarks>
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            RegUnregASCOM(true);
        }

        /// <summary>
        /// This function unregisters the driver from the ASCOM Chooser and
        /// is called automatically whenever this class is unregistered from COM Interop.
        /// </summary>
        /// <param name="t">Type of the class being registered, not used.</param>
        /// <remarks>
        /// This method typically runs in two distinct situations:
        /// <list type="numbered">
        /// <item>
        /// In Visual Studio, when the project is cleaned or prior to rebuilding.
        /// For this to work correctly, the option <c>Register for COM Interop</c>
        /// must be enabled in the project settings.
        /// </item>
        /// <item>During uninstall, when the installer unregisters the assembly from COM Interop.</item>
        /// </list>
        /// This technique should mean that it is never necessary to manually unregister a driver with ASCOM.
        /// </remarks>
        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            RegUnregASCOM(false);
        }
        #endregion

        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development

        #region Connection state
        private bool IsConnected
        {
            get
            {
                // A negative ID means no camera has been chosen, so the answer is false without an
                // SDK call.
                if (cameraProp.cameraID < 0)
                {
                    connectedState = false;
                    return false;
                }

                POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState cameraState;
                // Any state other than STATE_CLOSED counts as connected, and a failed query counts
                // as disconnected. The cached connectedState is refreshed as a side effect, and
                // the Connected setter compares against it.
                if (POA.PlayerOneSDK.PlayerOneCameraDLL.POAGetCameraState(cameraProp.cameraID, out cameraState) == POA.PlayerOneSDK.PlayerOneCameraDLL.POAErrors.POA_OK)
                {
                    if (cameraState == POA.PlayerOneSDK.PlayerOneCameraDLL.POACameraState.STATE_CLOSED)
                    {
                        connectedState = false;
                    }
                    else
                    {
                        connectedState = true;
                    }
                }
                else
                {
                    connectedState = false;
                }

                return connectedState;
            }
        }

        /// <summary>
        /// Use this function to throw an exception if we aren't connected to the hardware
        /// </summary>
        /// <param name="message"></param>
        private void CheckConnected(string message)
        {
            // CheckConnected re-queries the SDK on each call, so an unplugged camera makes the
            // next guarded member throw NotConnectedException.
            if (!IsConnected)
            {
                throw new ASCOM.NotConnectedException(message);
            }
        }

        #endregion

        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        internal void ReadProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Camera";
                // These values use an empty subkey, unlike the per-model values in the Connected
                // setter. The trace flag read here is later overridden by the constructor.
                tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, string.Empty, traceStateDefault));
                comPort = driverProfile.GetValue(driverID, comPortProfileName, string.Empty, comPortDefault);
            }
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal void WriteProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Camera";
                driverProfile.WriteValue(driverID, traceStateProfileName, tl.Enabled.ToString());
                // comPort.ToString() needs comPort to be non-null; ReadProfile supplies its
                // default during construction, so this holds after the constructor has run.
                driverProfile.WriteValue(driverID, comPortProfileName, comPort.ToString());
            }
        }

        /// <summary>
        /// Log helper function that takes identifier and message strings
        /// </summary>
        /// <param name="identifier"></param>
        /// <param name="message"></param>
        internal void LogMessage(string identifier, string message, params object[] args)
        {
            // message is always treated as a composite format string, even with no args. Any text
            // passed as the message that contains a brace, such as a model name, makes
            // string.Format throw FormatException.
            string part1 = string.Format(message, args);

            tl.LogMessage(identifier, part1);
        }
        #endregion
    }
}
