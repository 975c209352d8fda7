/*
 * Implements an ASCOM ICameraV2 camera driver, exposed through COM, on top of the AOCameraWrapper
 * SDK. The constructor reads saved settings from the ASCOM Profile into the static setupData.
 * Setting Connected to true then scans for cameras, picks the one matching the saved name, opens
 * it, resets the frame format to the full sensor and applies the flip, USB bandwidth and mono-bin
 * controls. An exposure runs in order: StartExposure pushes the region, binning, pixel format and
 * exposure time to the camera and starts capture; ImageReady polls GetFrame into the shared
 * frameData buffer; ImageArray converts those bytes into an int array. Most other properties pass
 * through the QueryCtrl, GetCtrl and SetCtrl helpers, which throw PropertyNotImplementedException
 * when the camera reports a control as invalid.
 */
using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Utilities.Interfaces;
using System;
using System.Collections;
using System.Diagnostics;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using Zaldelio.SDK;

namespace ASCOM.AOCamera
{
    //
    // Your driver's DeviceID is ASCOM.AOCamera.Camera
    //
    // The Guid attribute sets the CLSID for ASCOM.AOCamera.Camera
    // The ClassInterface/None addribute prevents an empty interface called
    // _AOCamera from being created and used as the [default] interface
    //
    [Guid("bf9290e4-7d79-4365-b86b-8dfd87b13c0e")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Camera : ICameraV2
    {
        // Driver ID and descriptive string that shows in the Chooser
        internal static string driverID = "ASCOM.AOCamera.Camera";
        /// <summary>
        /// Also registered as the Chooser text in RegUnregASCOM, and returned by Description and
        /// DriverInfo.
        /// </summary>
        private static string driverDescription = "Zaldelio Oasis Camera";

        // Name of the settings file
        internal static string traceStateProfileName = "Trace Level";
        /// <summary>
        /// ReadProfile parses this with Convert.ToBoolean, so it has to stay a "true" or "false"
        /// string.
        /// </summary>
        internal static string traceStateDefault = "false";

        // Configuration
        internal static SetupDialogForm.SetupData setupData;

        // Private variables and settings
        private bool connectedState;                    // Local server's connected state
        private Util utilities;                         // ASCOM Utilities object for use as required
        private AstroUtils astroUtilities;              // ASCOM AstroUtilities object for use as required
        internal TraceLogger tl;                         // Local server's trace logger object for diagnostic log with information that you specify

        /// <summary>
        /// Created once in the constructor and passed by ref to SetupDialogForm, so the dialog
        /// works with the same wrapper the driver later opens and closes.
        /// </summary>
        private AOCameraWrapper camera = null;                        // The camera instances
        /// <summary>
        /// Position in cameraInfos chosen by ScanAndSelect, not the SDK device id; it is only
        /// meaningful together with the array it came from.
        /// </summary>
        private int cameraIndex = 0;                                  // Index of the camera selected in ASCOM chooser
        /// <summary>
        /// The SDK id taken from cameraInfo.id on connect; every wrapper call passes it to address
        /// the open camera.
        /// </summary>
        private int cameraID = 0;                                     // ID of the opened camera
        /// <summary>
        /// Set to exposing only by StartExposure, and back to idle by StopExposure, AbortExposure
        /// or a successful frame fetch in ImageReady.
        /// </summary>
        private CameraStates state = CameraStates.cameraIdle;         // The driver state
        /// <summary>
        /// Copied from cameraInfos[cameraIndex] on connect; it supplies the sensor size, Bayer
        /// pattern, binning list, pixel size and readout mode count.
        /// </summary>
        private AOCameraWrapper.AOCameraInfo cameraInfo;              // The camera info structure
        private AOCameraWrapper.AOCameraInfo[] cameraInfos;           // The info of the cameras
        /// <summary>
        /// Holds the region, binning and pixel format. The ASCOM setters write into it directly,
        /// but the camera only receives it in StartExposure, which then reads back what the camera
        /// accepted.
        /// </summary>
        private AOCameraWrapper.AOCameraFormat cameraFormat;          // The camera format
        /// <summary>
        /// Sized on connect at three bytes per full-sensor pixel, e.g. 1920 x 1080 gives 6,220,800
        /// bytes, which is enough for RAW16 at two bytes per pixel. GetFrame writes each frame into
        /// it in place.
        /// </summary>
        private byte[] frameData = null;                              // Frame data
        private double cameraLastExposureDuration = 0.0;              // Our saved exposure duration
        /// <summary>
        /// Gates ImageArray, ImageArrayVariant, LastExposureDuration and LastExposureStartTime.
        /// StartExposure clears it, and ImageReady sets it when a frame arrives.
        /// </summary>
        private bool cameraImageReady = false;                        // Flag indicating whether the image is ready
        /// <summary>
        /// Rebuilt from frameData on every ImageArray read rather than cached.
        /// </summary>
        private int[,] cameraImageArray;                              // The Image array
        private object[,] cameraImageArrayVariant;                    // The Image array variant
        /// <summary>
        /// Stored in UTC by StartExposure and formatted by LastExposureStartTime.
        /// </summary>
        private DateTime exposureStart = DateTime.MinValue;           // Start time of exposure

        /// <summary>
        /// Initializes a new instance of the <see cref="Camera"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public Camera()
        {
            // The logger has to exist before ReadProfile, because ReadProfile sets tl.Enabled from
            // the stored trace flag.
            tl = new TraceLogger("", "AOCamera");
            // Fills the static setupData, so ScanAndSelect can later match the saved camera name
            // and friendly name.
            ReadProfile(); // Read device configuration from the ASCOM Profile store

            tl.LogMessage("Camera", "Starting initialization");

            connectedState = false; // Initialise connected to false
            utilities = new Util(); //Initialise ASCOM Utilities object
            astroUtilities = new AstroUtils(); // Initialise ASCOM Astronomy Utilities object

            // Only the wrapper is created here; no camera is opened until Connected is set to
            // true.
            camera = new AOCameraWrapper();
            tl.LogMessage("Camera", "Completed initialization");
        }

        /// <summary>
        /// Shows the settings dialog for a camera list. On OK it saves the settings and, when
        /// connected, applies them to the open camera at once.
        /// </summary>
        public void SetupDialog()
        {
            AOCameraWrapper.AOCameraInfo[] curCameraInfos;
            int curCameraIndex;
            // While connected, the list and index from the connect-time scan are reused so the
            // dialog matches the open camera without scanning again.
            if (IsConnected)
            {
                curCameraInfos = cameraInfos;
                curCameraIndex = cameraIndex;
            }
            else if (!ScanAndSelect(out curCameraInfos, out curCameraIndex))
            {
                // No camera found on a fresh scan means no dialog is shown at all.
                MessageBox.Show("Zaldelio camera not found.", "Zaldelio Camera");
                return;
            }

            using (var F = new SetupDialogForm(this, ref camera, ref curCameraInfos, curCameraIndex, IsConnected, tl))
            {
                var result = F.ShowDialog();
                if (result == DialogResult.OK)
                {
                    // Persists whatever setupData holds after the dialog closes, including the
                    // trace flag taken from tl.Enabled.
                    WriteProfile();
                    if (IsConnected)
                    {
                        try
                        {
                            // The calls run in sequence inside one try, so the first control that
                            // fails validation skips the rest; the error is logged and the dialog
                            // still closes normally.
                            SetCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_FLIP_ROTATE, setupData.flip, "Flip");
                            SetCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_USB_SPEED, setupData.usbBandwidth, "USB Bandwidth");
                            SetCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_MONO_BIN, (setupData.monoBin ? 1 : 0), "Mono bin");
                        }
                        catch (Exception e)
                        {
                            LogMessage("Connected Set", "Set ctrl error: " + e.Message);
                        }
                        // Only the local format changes here; the camera receives the new pixel
                        // format at the next StartExposure through SetFormat.
                        cameraFormat.pixelFormat = setupData.pixelFormat;
                    }
                }
            }
        }

        public ArrayList SupportedActions
        {
            get
            {
                // An empty list tells clients that no custom actions exist, which matches Action
                // always throwing.
                tl.LogMessage("SupportedActions Get", "Returning empty arraylist");
                return new ArrayList();
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            // Logs the request and then throws, whatever the action name is.
            LogMessage("", "Action {0}, parameters {1} not implemented", actionName, actionParameters);
            throw new ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        public void CommandBlind(string command, bool raw)
        {
            // The connection check runs first, so a disconnected caller gets NotConnectedException
            // rather than MethodNotImplementedException.
            CheckConnected("CommandBlind");
            throw new MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            CheckConnected("CommandBool");
            throw new MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw)
        {
            CheckConnected("CommandString");
            throw new MethodNotImplementedException("CommandString");
        }

        /// <summary>
        /// Releases the logger and the utility objects. It does not change connectedState or call
        /// camera.Close.
        /// </summary>
        public void Dispose()
        {
            // Clean up the trace logger and utility objects
            tl.Enabled = false;
            tl.Dispose();
            tl = null;
            utilities.Dispose();
            utilities = null;
            astroUtilities.Dispose();
            astroUtilities = null;
        }

        /// <summary>
        /// The getter reports the connectedState flag. The setter opens or closes the selected
        /// camera.
        /// </summary>
        public bool Connected
        {
            get
            {
                LogMessage("Connected", "Get {0}", IsConnected);
                return IsConnected;
            }
            set
            {
                LogMessage("Connected", "Set {0}", value);
                // Setting the current value again is a no-op: it does not rescan, reopen or
                // reapply controls.
                if (value == IsConnected)
                    return;

                if (value)
                {
                    // The out parameters write straight into the cameraInfos and cameraIndex
                    // fields, so a later SetupDialog can reuse them.
                    if (!ScanAndSelect(out cameraInfos, out cameraIndex))
                    {
                        connectedState = false;
                        LogMessage("Connected Set", "No camera found");
                        throw new NotConnectedException("No camera found");
                    }

                    // The selected camera's info is copied into cameraInfo; the later size, Bayer
                    // and binning properties read this copy.
                    cameraInfo = cameraInfos[cameraIndex];
                    cameraID = cameraInfo.id;

                    // Load profile
                    ReadProfile();
                    // The profile is reloaded just before opening, so settings saved by a setup
                    // dialog shown while disconnected take effect.
                    camera.Open(cameraID);
                    // Each connect starts from a full-sensor region at 1x binning, so a region
                    // left from an earlier session does not carry over.
                    cameraFormat.left = 0;
                    cameraFormat.top = 0;
                    cameraFormat.width = cameraInfo.maxWidth;
                    cameraFormat.height = cameraInfo.maxHeight;
                    cameraFormat.pixelFormat = setupData.pixelFormat;
                    cameraFormat.binning = 1;
                    LogMessage("Connected", "Max width = {0}, height = {1}", cameraInfo.maxWidth, cameraInfo.maxHeight);
                    LogMessage("Connected", "Format width = {0}, height = {1}", cameraFormat.width, cameraFormat.height);
                    // Allocated for the full sensor whatever the current region is, so any smaller
                    // region set later still fits.
                    frameData = new byte[cameraInfo.maxWidth * cameraInfo.maxHeight * 3];

                    // Has to be set before the SetCtrl calls, because SetCtrl reaches
                    // CheckConnected through QueryCtrlForce and would throw NotConnectedException
                    // while the flag is false.
                    connectedState = true;
                    LogMessage("Connected Set", "Connecting to camera {0} ({1})", BytesToString(cameraInfo.name), BytesToString(cameraInfo.friendlyName));

                    try
                    {
                        // Same order and error handling as in SetupDialog: a failure is logged,
                        // the remaining controls are skipped and the connection stays open.
                        SetCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_FLIP_ROTATE, setupData.flip, "Flip");
                        SetCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_USB_SPEED, setupData.usbBandwidth, "USB Bandwidth");
                        SetCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_MONO_BIN, (setupData.monoBin ? 1 : 0), "Mono bin");
                    }
                    catch (Exception e)
                    {
                        LogMessage("Connected Set", "Set ctrl error: " + e.Message);
                    }
                }
                else
                {
                    // The flag is cleared before Close, so IsConnected reads false even if Close
                    // throws.
                    connectedState = false;
                    LogMessage("Connected Set", "Disconnecting from camera {0} ({1})", BytesToString(cameraInfo.name), BytesToString(cameraInfo.friendlyName));
                    camera.Close(cameraID);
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
                string driverInfo = driverDescription;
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
                // 2 is the interface version that matches the ICameraV2 interface this class
                // implements.
                return Convert.ToInt16("2");
            }
        }

        public string Name
        {
            get
            {
                string name = "Zaldelio Oasis Camera";
                tl.LogMessage("Name Get", name);
                return name;
            }
        }

        #region Control

        /// <summary>
        /// Reads a control's descriptor without checking its valid flag. The Can* properties use it
        /// to report availability as a bool instead of an exception. It still requires a connection
        /// and turns an SDK failure into NotConnectedException.
        /// </summary>
        private AOCameraWrapper.AOCameraCtrl QueryCtrlForce(int id, AOCameraWrapper.AOCameraCtrlID ctrlid, string property, bool accessorSet)
        {
            CheckConnected("Zaldelio camera is not connected");
            // The id tells QueryCtrl which control to describe; the call fills in the rest of the
            // struct through ref.
            AOCameraWrapper.AOCameraCtrl c = new AOCameraWrapper.AOCameraCtrl();
            c.id = ctrlid;

            if (camera.QueryCtrl(id, ref c) != AOCameraWrapper.AOReturn.AO_SUCCESS)
                throw new NotConnectedException("QueryCtrl() error for " + property);

            return c;
        }

        /// <summary>
        /// Adds the valid check to QueryCtrlForce, so an unsupported control raises
        /// PropertyNotImplementedException with the ASCOM property name and the get or set
        /// direction. The Min and Max properties read c.minimum and c.maximum from its result.
        /// </summary>
        private AOCameraWrapper.AOCameraCtrl QueryCtrl(int id, AOCameraWrapper.AOCameraCtrlID ctrlid, string property, bool accessorSet)
        {
            AOCameraWrapper.AOCameraCtrl c = QueryCtrlForce(id, ctrlid, property, accessorSet);
            if (c.valid == AOCameraWrapper.AOBool.AO_FALSE)
                throw new PropertyNotImplementedException(property, accessorSet);

            return c;
        }

        /// <summary>
        /// The descriptor is thrown away; this exists only to raise the not-connected or
        /// not-implemented exception before a value is read or written.
        /// </summary>
        private void ValidateCtrl(int id, AOCameraWrapper.AOCameraCtrlID ctrlid, string property, bool accessorSet)
        {
            QueryCtrl(id, ctrlid, property, accessorSet);
        }

        /// <summary>
        /// Validates first, so an unsupported control surfaces as PropertyNotImplementedException
        /// rather than as an SDK read error.
        /// </summary>
        private int GetCtrl(int id, AOCameraWrapper.AOCameraCtrlID ctrlid, string property)
        {
            ValidateCtrl(id, ctrlid, property, false);
            int value;

            // A failed read is reported as NotConnectedException naming the property.
            if (camera.GetCtrl(id, ctrlid, out value) != AOCameraWrapper.AOReturn.AO_SUCCESS)
                throw new NotConnectedException("GetCtrl() error for " + property);

            return value;
        }

        /// <summary>
        /// Validates with accessorSet true, so the not-implemented exception reports the setter.
        /// </summary>
        private void SetCtrl(int id, AOCameraWrapper.AOCameraCtrlID ctrlid, int value, string property)
        {
            ValidateCtrl(id, ctrlid, property, true);
            camera.SetCtrl(id, ctrlid, value);
        }

        #endregion

        #region Camera interface implementation

        /// <summary>
        /// Behaves the same as StopExposure. The image flag cleared by StartExposure stays false,
        /// so ImageArray throws until another exposure completes.
        /// </summary>
        public void AbortExposure()
        {
            camera.StopCapture(cameraID);
            state = CameraStates.cameraIdle;
        }

        public short BayerOffsetX
        {
            get
            {
                CheckConnected("Zaldelio camera is not connected");
                // RGGB and GBRG start on the first column; GRBG and BGGR start one column in.
                // Unknown patterns are treated as offset 0.
                switch (cameraInfo.bayerPattern)
                {
                    case AOCameraWrapper.AOCameraBayerPattern.AO_CAMERA_BAYER_RGGB:
                    case AOCameraWrapper.AOCameraBayerPattern.AO_CAMERA_BAYER_GBRG:
                        return 0;
                    case AOCameraWrapper.AOCameraBayerPattern.AO_CAMERA_BAYER_GRBG:
                    case AOCameraWrapper.AOCameraBayerPattern.AO_CAMERA_BAYER_BGGR:
                        return 1;
                    default:
                        return 0;
                }
            }
        }

        /// <summary>
        /// RGGB and GRBG begin on a red/green row, so the offset is 0; GBRG and BGGR begin on a
        /// blue/green row, so it is 1. Unknown patterns give 0.
        /// </summary>
        public short BayerOffsetY
        {
            get
            {
                CheckConnected("Zaldelio camera is not connected");
                switch (cameraInfo.bayerPattern)
                {
                    case AOCameraWrapper.AOCameraBayerPattern.AO_CAMERA_BAYER_RGGB:
                    case AOCameraWrapper.AOCameraBayerPattern.AO_CAMERA_BAYER_GRBG:
                        return 0;
                    case AOCameraWrapper.AOCameraBayerPattern.AO_CAMERA_BAYER_GBRG:
                    case AOCameraWrapper.AOCameraBayerPattern.AO_CAMERA_BAYER_BGGR:
                        return 1;
                    default:
                        return 0;
                }
            }
        }

        /// <summary>
        /// BinX and BinY share cameraFormat.binning, so setting one also changes the other, which
        /// matches CanAsymmetricBin returning false.
        /// </summary>
        public short BinX
        {
            get
            {
                CheckConnected("Zaldelio camera is not connected");
                tl.LogMessage("BinX Get", cameraFormat.binning.ToString());
                return (short)cameraFormat.binning;
            }
            set
            {
                tl.LogMessage("BinX Set", value.ToString());
                CheckConnected("Zaldelio camera is not connected");
                // Allowed range is 1 to MaxBinX, e.g. binnings {1,2,3,4,0,0} give MaxBinX 4, so 5
                // is rejected.
                if ((value < 1) || (value > MaxBinX))
                    throw new InvalidValueException("BinX", value.ToString(), "1", MaxBinX.ToString());
                // Stored locally only; it reaches the camera in StartExposure through SetFormat.
                cameraFormat.binning = value;
            }
        }

        public short BinY
        {
            get
            {
                CheckConnected("Zaldelio camera is not connected");
                tl.LogMessage("BinY Get", cameraFormat.binning.ToString());
                return (short)cameraFormat.binning;
            }
            set
            {
                tl.LogMessage("BinY Set", value.ToString());
                CheckConnected("Zaldelio camera is not connected");
                if ((value < 1) || (value > MaxBinY))
                    throw new InvalidValueException("BinY", value.ToString(), "1", MaxBinY.ToString());
                cameraFormat.binning = value;
            }
        }

        public double CCDTemperature
        {
            get
            {
                // The control value is divided by 10, e.g. a reading of -105 gives -10.5 degrees.
                int i = GetCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_TEMPERATURE, "CCDTemperature");
                tl.LogMessage("CCDTemperature Get", (i / 10.0).ToString());
                return (i / 10.0);
            }
        }

        public CameraStates CameraState
        {
            get
            {
                tl.LogMessage("CameraState Get", state.ToString());
                return state;
            }
        }

        public int CameraXSize
        {
            get
            {
                CheckConnected("Zaldelio camera is not connected");
                tl.LogMessage("CameraXSize Get", cameraInfo.maxWidth.ToString());
                // Always the full sensor width, independent of the current NumX region.
                return cameraInfo.maxWidth;
            }
        }

        public int CameraYSize
        {
            get
            {
                CheckConnected("Zaldelio camera is not connected");
                tl.LogMessage("CameraYSize Get", cameraInfo.maxHeight.ToString());
                return cameraInfo.maxHeight;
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
                tl.LogMessage("CanAsymmetricBin Get", false.ToString());
                return false;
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
                // QueryCtrlForce is used so an unsupported cooler-power control yields false
                // instead of an exception.
                AOCameraWrapper.AOCameraCtrl c = QueryCtrlForce(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_POWER_PERCENT, "CanGetCoolerPower", false);
                tl.LogMessage("CanGetCoolerPower Get", (c.valid == AOCameraWrapper.AOBool.AO_TRUE).ToString());
                return c.valid == AOCameraWrapper.AOBool.AO_TRUE;
            }
        }

        public bool CanPulseGuide
        {
            get
            {
                tl.LogMessage("CanPulseGuide Get", false.ToString());
                return false;
            }
        }

        public bool CanSetCCDTemperature
        {
            get
            {
                // Like CanGetCoolerPower, the answer comes from the target-temperature control's
                // valid flag.
                AOCameraWrapper.AOCameraCtrl c = QueryCtrlForce(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_TARGET_TEMPERATURE, "CanSetCCDTemperature", false);
                tl.LogMessage("CanSetCCDTemperature Get", (c.valid == AOCameraWrapper.AOBool.AO_TRUE).ToString());
                return c.valid == AOCameraWrapper.AOBool.AO_TRUE;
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
                // Any non-zero control value reads as on; the setter writes exactly 1 or 0.
                return GetCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_COOLER, "CoolerOn") != 0;
            }
            set
            {
                SetCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_COOLER, value ? 1 : 0, "CoolerOn");
            }
        }

        public double CoolerPower
        {
            get
            {
                // The control value is passed through unscaled as a percentage.
                int i = GetCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_POWER_PERCENT, "CoolerPower");
                tl.LogMessage("CoolerPower Get", i.ToString());
                return i;
            }
        }

        public double ElectronsPerADU
        {
            get
            {
                // The control value is divided by 1000, e.g. 1250 gives 1.25 electrons per ADU.
                int v = GetCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_EGAIN, "ElectronsPerADU");
                tl.LogMessage("ElectronsPerADU Get", (v / 1000.0).ToString());
                return v / 1000.0;
            }
        }

        public double ExposureMax
        {
            get
            {
                // The exposure control is in microseconds, e.g. a maximum of 60,000,000 gives 60
                // seconds.
                AOCameraWrapper.AOCameraCtrl c = QueryCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_EXPOSURE, "ExposureMax", false);
                return c.maximum / 1000000.0;
            }
        }

        public double ExposureMin
        {
            get
            {
                AOCameraWrapper.AOCameraCtrl c = QueryCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_EXPOSURE, "ExposureMin", false);
                // A reported minimum of 0 is replaced by 1 microsecond so clients never see a zero
                // minimum, e.g. 0 gives 0.000001 s and 32 gives 0.000032 s.
                return (c.minimum == 0 ? 1 : c.minimum) / 1000000.0;
            }
        }

        public double ExposureResolution
        {
            get
            {
                // One microsecond, the unit StartExposure uses when it converts Duration for the
                // exposure control.
                return 0.000001;
            }
        }

        public bool FastReadout
        {
            get
            {
                // Always throws, consistent with CanFastReadout returning false.
                tl.LogMessage("FastReadout Get", "Not implemented");
                throw new PropertyNotImplementedException("FastReadout", false);
            }
            set
            {
                tl.LogMessage("FastReadout Set", "Not implemented");
                throw new PropertyNotImplementedException("FastReadout", true);
            }
        }

        public double FullWellCapacity
        {
            get
            {
                int v = GetCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_BITDEPTH, "FullWellCapacity");
                // 1 << v is 2^v, the ADU count of the bit depth: 12 bits give 4096. That figure is
                // then scaled by ElectronsPerADU.
                int max = 1 << v;
                // The product is 4096 x 1.25 = 5120 electrons for 12 bits at 1.25 e/ADU. Each use
                // of ElectronsPerADU reads the camera again, so the logged value and the returned
                // value come from separate reads.
                tl.LogMessage("FullWellCapacity Get", (ElectronsPerADU * max).ToString());
                return ElectronsPerADU * max;
            }
        }

        public short Gain
        {
            get
            {
                // Gain is backed by the AO_CAMERA_CTRL_ID_BASE control, and the value is narrowed
                // to short.
                int v = GetCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_BASE, "Gain");
                return (short)v;
            }
            set
            {
                SetCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_BASE, value, "Gain");
            }
        }

        public short GainMax
        {
            get
            {
                // GainMax and GainMin read the range of the same control that Gain reads and
                // writes.
                AOCameraWrapper.AOCameraCtrl c = QueryCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_BASE, "GainMax", false);
                return (short)c.maximum;
            }
        }

        public short GainMin
        {
            get
            {
                AOCameraWrapper.AOCameraCtrl c = QueryCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_BASE, "GainMin", false);
                return (short)c.minimum;
            }
        }

        public ArrayList Gains
        {
            get
            {
                // Throwing here, with GainMin and GainMax available, leaves clients to treat Gain
                // as a numeric value rather than an index into a list of names.
                tl.LogMessage("Gains Get", "Not implemented");
                throw new PropertyNotImplementedException("Gains", false);
            }
        }

        public bool HasShutter
        {
            get
            {
                // With no shutter, dark frames cannot be told apart from light frames;
                // StartExposure only logs the Light flag.
                tl.LogMessage("HasShutter Get", false.ToString());
                return false;
            }
        }

        public double HeatSinkTemperature
        {
            get
            {
                tl.LogMessage("HeatSinkTemperature Get", "Not implemented");
                throw new PropertyNotImplementedException("HeatSinkTemperature", false);
            }
        }

        /// <summary>
        /// Converts frameData into a new width x height array on every read, using the cameraFormat
        /// that StartExposure refreshed from the camera.
        /// </summary>
        public object ImageArray
        {
            get
            {
                if (!cameraImageReady)
                {
                    tl.LogMessage("ImageArray Get", "Throwing InvalidOperationException because of a call to ImageArray before the first image has been taken!");
                    throw new ASCOM.InvalidOperationException("Call to ImageArray before the first image has been taken!");
                }

                // Indexed [x, y], the column-major order ASCOM expects for image arrays.
                cameraImageArray = new int[cameraFormat.width, cameraFormat.height];

                for (int j = 0; j < cameraFormat.height; j++)
                {
                    for (int i = 0; i < cameraFormat.width; i++)
                    {
                        // RAW16 pixels are two bytes, low byte first. For example, with width 8
                        // the pixel at (1,1) starts at byte 8*1*2 + 1*2 = 18; bytes 0x34 at 18 and
                        // 0x12 at 19 give 0x1234 = 4660. Other formats take one byte per pixel
                        // shifted left by 8, so 255 becomes 65280.
                        if (cameraFormat.pixelFormat == AOCameraWrapper.AOCameraPixelFormat.AO_CAMERA_PIXEL_RAW16)
                            cameraImageArray[i, j] = (frameData[cameraFormat.width * j * 2 + i * 2 + 1] << 8) + frameData[cameraFormat.width * j * 2 + i * 2];
                        else
                            cameraImageArray[i, j] = frameData[cameraFormat.width * j + i] << 8;
                    }
                }

                // The ready flag stays set once the array has been built, so ImageArray,
                // ImageArrayVariant, LastExposureDuration and LastExposureStartTime can be
                // read again until the next StartExposure.

                return cameraImageArray;
            }
        }

        /// <summary>
        /// Same conversion as ImageArray, but each value is boxed into an object array for clients
        /// that need a variant array.
        /// </summary>
        public object ImageArrayVariant
        {
            get
            {
                if (!cameraImageReady)
                {
                    tl.LogMessage("ImageArrayVariant Get", "Throwing InvalidOperationException because of a call to ImageArrayVariant before the first image has been taken!");
                    throw new ASCOM.InvalidOperationException("Call to ImageArrayVariant before the first image has been taken!");
                }

                cameraImageArrayVariant = new object[cameraFormat.width, cameraFormat.height];

                for (int j = 0; j < cameraFormat.height; j++)
                {
                    for (int i = 0; i < cameraFormat.width; i++)
                    {
                        if (cameraFormat.pixelFormat == AOCameraWrapper.AOCameraPixelFormat.AO_CAMERA_PIXEL_RAW16)
                            cameraImageArrayVariant[i, j] = (frameData[cameraFormat.width * j * 2 + i * 2 + 1] << 8) + frameData[cameraFormat.width * j * 2 + i * 2];
                        else
                            cameraImageArrayVariant[i, j] = frameData[cameraFormat.width * j + i] << 8;
                    }
                }

                // Like ImageArray, a fresh array is built on each call and the ready flag is not
                // cleared.
                return cameraImageArrayVariant;
            }
        }

        /// <summary>
        /// Polled by clients after StartExposure. It requires a connection and asks the camera for
        /// a frame only while no image is marked ready.
        /// </summary>
        public bool ImageReady
        {
            get
            {
                CheckConnected("Zaldelio camera is not connected");
                // Once an image is ready, no further GetFrame calls happen until StartExposure
                // clears the flag, so repeated polls do not overwrite frameData.
                if (!cameraImageReady)
                {
                    AOCameraWrapper.AOCameraFrameHeader frameHeader;
                    // GetFrame writes into frameData in place, up to its full length; only an
                    // AO_SUCCESS return marks the image ready.
                    cameraImageReady = (camera.GetFrame(cameraID, out frameHeader, frameData, frameData.Length, 0) == AOCameraWrapper.AOReturn.AO_SUCCESS);
                    // The state goes back to idle only when a frame was actually fetched; a failed
                    // poll leaves it exposing.
                    if (cameraImageReady)
                        state = CameraStates.cameraIdle;
                }
                tl.LogMessage("ImageReady Get", cameraImageReady.ToString());
                return cameraImageReady;
            }
        }

        public bool IsPulseGuiding
        {
            get
            {
                return false;
            }
        }

        public double LastExposureDuration
        {
            get
            {
                // Returns the duration requested in StartExposure, not a measured value, and only
                // after a frame has arrived.
                if (!cameraImageReady)
                {
                    tl.LogMessage("LastExposureDuration Get", "Throwing InvalidOperationException because of a call to LastExposureDuration before the first image has been taken!");
                    throw new ASCOM.InvalidOperationException("Call to LastExposureDuration before the first image has been taken!");
                }
                tl.LogMessage("LastExposureDuration Get", cameraLastExposureDuration.ToString());
                return cameraLastExposureDuration;
            }
        }

        public string LastExposureStartTime
        {
            get
            {
                if (!cameraImageReady)
                {
                    tl.LogMessage("LastExposureStartTime Get", "Throwing InvalidOperationException because of a call to LastExposureStartTime before the first image has been taken!");
                    throw new ASCOM.InvalidOperationException("Call to LastExposureStartTime before the first image has been taken!");
                }
                // Formats the UTC time from StartExposure to whole seconds, with no fractional
                // part and no zone suffix.
                string exposureStartString = exposureStart.ToString("yyyy-MM-ddTHH:mm:ss");
                tl.LogMessage("LastExposureStartTime Get", exposureStartString.ToString());
                return exposureStartString;
            }
        }

        public int MaxADU
        {
            get
            {
                // Depends only on the pixel format: 65535 for RAW16 and 255 otherwise, not on the
                // sensor bit depth.
                int maxadu = (cameraFormat.pixelFormat == AOCameraWrapper.AOCameraPixelFormat.AO_CAMERA_PIXEL_RAW16 ? 65535 : 255);
                tl.LogMessage("MaxADU Get", maxadu.ToString());
                return maxadu;
            }
        }

        public short MaxBinX
        {
            get
            {
                CheckConnected("Zaldelio camera is not connected");
                // The binnings array lists the supported factors and is padded with zeros. The
                // maximum is the index of the first zero, or the full length when there is none,
                // e.g. {1,2,3,4,0,0,0,0} gives 4.
                short maxBinX = (short)cameraInfo.binnings.Length;
                for (short i = 0; i < cameraInfo.binnings.Length; ++i)
                {
                    if (cameraInfo.binnings[i] == 0)
                    {
                        maxBinX = i;
                        break;
                    }
                }
                tl.LogMessage("MaxBinX Get", maxBinX.ToString());
                return maxBinX;
            }
        }

        public short MaxBinY
        {
            get
            {
                // Mirrors MaxBinX because binning is symmetric.
                return MaxBinX;
            }
        }

        /// <summary>
        /// The setter stores the width without validation. StartExposure later checks it against
        /// the sensor width and rounds it down to a multiple of 8.
        /// </summary>
        public int NumX
        {
            get
            {
                tl.LogMessage("NumX Get", cameraFormat.width.ToString());
                return cameraFormat.width;
            }
            set
            {
                // NumX, NumY, StartX and StartY change only the local format; a value set between
                // exposures takes effect at the next StartExposure.
                cameraFormat.width = value;
                tl.LogMessage("NumX set", value.ToString());
            }
        }

        public int NumY
        {
            get
            {
                tl.LogMessage("NumY Get", cameraFormat.height.ToString());
                return cameraFormat.height;
            }
            set
            {
                // Stored as set; StartExposure checks it against the sensor height and rounds it
                // down to an even number.
                cameraFormat.height = value;
                tl.LogMessage("NumY set", value.ToString());
            }
        }

        public int Offset
        {
            get
            {
                // Offset and its Min and Max properties all use the same AO_CAMERA_CTRL_ID_OFFSET
                // control, so an unsupported control makes all three throw
                // PropertyNotImplementedException.
                return GetCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_OFFSET, "Offset");
            }
            set
            {
                SetCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_OFFSET, value, "Offset");
            }
        }

        public int OffsetMax
        {
            get
            {
                AOCameraWrapper.AOCameraCtrl c = QueryCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_OFFSET, "OffsetMax", false);
                return c.maximum;
            }
        }

        public int OffsetMin
        {
            get
            {
                AOCameraWrapper.AOCameraCtrl c = QueryCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_OFFSET, "OffsetMin", false);
                return c.minimum;
            }
        }

        public ArrayList Offsets
        {
            get
            {
                // Throwing here, with OffsetMin and OffsetMax available, leaves clients to treat
                // Offset as a numeric value.
                tl.LogMessage("Offsets Get", "Not implemented");
                throw new PropertyNotImplementedException("Offsets", false);
            }
        }

        public short PercentCompleted
        {
            get
            {
                // Always throws, so clients get no progress figure while an exposure runs.
                tl.LogMessage("PercentCompleted Get", "Not implemented");
                throw new PropertyNotImplementedException("PercentCompleted", false);
            }
        }

        public double PixelSizeX
        {
            get
            {
                CheckConnected("Zaldelio camera is not connected");
                tl.LogMessage("PixelSizeX Get", cameraInfo.pixelSize.ToString());
                // X and Y both return the single pixelSize field, so pixels are reported as
                // square.
                return cameraInfo.pixelSize;
            }
        }

        public double PixelSizeY
        {
            get
            {
                CheckConnected("Zaldelio camera is not connected");
                tl.LogMessage("PixelSizeY Get", cameraInfo.pixelSize.ToString());
                return cameraInfo.pixelSize;
            }
        }

        public void PulseGuide(GuideDirections Direction, int Duration)
        {
            // Always throws, consistent with CanPulseGuide returning false.
            tl.LogMessage("PulseGuide", "Not implemented");
            throw new ASCOM.MethodNotImplementedException("PulseGuide");
        }

        public short ReadoutMode
        {
            get
            {   
                // The camera reports the current mode as an index into the ReadoutModes list.
                int val;
                camera.GetReadoutMode(cameraID, out val);
                tl.LogMessage("ReadoutMode Get", val.ToString());
                return (short)val;
            }
            set
            {
                tl.LogMessage("ReadoutMode Set", value.ToString());
                // The index is passed to the wrapper as given, with no range check against
                // ReadoutModes here.
                camera.SetReadoutMode(cameraID, value);
            }
        }

        public ArrayList ReadoutModes
        {
            get
            {
                // Builds one name per mode index from 0 to numOfReadoutMode - 1, so list positions
                // match the values ReadoutMode uses.
                ArrayList readoutModes = new ArrayList();
                // One struct is reused for every query; converting the name on each pass keeps
                // each list entry separate from the next overwrite.
                AOCameraWrapper.AOCameraReadoutMode output = new AOCameraWrapper.AOCameraReadoutMode();

                for (int i = 0; i < cameraInfo.numOfReadoutMode; ++i)
                {
                    camera.QueryReadoutMode(cameraID, ref output, i);
                    readoutModes.Add(BytesToString(output.name));
                }

                tl.LogMessage("ReadoutModes Get", readoutModes.Count.ToString());
                return readoutModes;
            }
        }

        public string SensorName
        {
            get
            {
                CheckConnected("Zaldelio camera is not connected");
                // The fixed-size name buffer is converted with BytesToString, which drops the
                // trailing NULs.
                tl.LogMessage("SensorName Get", BytesToString(cameraInfo.sensorName));
                return BytesToString(cameraInfo.sensorName);
            }
        }

        public SensorType SensorType
        {
            get
            {
                CheckConnected("Zaldelio camera is not connected");
                // Every colour camera is reported as RGGB; the real pattern reaches clients
                // through BayerOffsetX and BayerOffsetY.
                if (cameraInfo.mono == AOCameraWrapper.AOBool.AO_TRUE)
                    return ASCOM.DeviceInterface.SensorType.Monochrome;
                else
                    return ASCOM.DeviceInterface.SensorType.RGGB;
            }
        }

        public double SetCCDTemperature
        {
            get
            {
                // The target is kept in tenths of a degree. The setter truncates toward zero, e.g.
                // -10.25 becomes (int)(-102.5) = -102, which reads back as -10.2.
                return GetCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_TARGET_TEMPERATURE, "SetCCDTemperature") / 10.0;
            }
            set
            {
                SetCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_TARGET_TEMPERATURE, (int)(value * 10), "SetCCDTemperature");
            }
        }

        /// <summary>
        /// Checks the duration and region, records the start, pushes the format and exposure time
        /// to the camera, then starts capture. The frame is collected later by ImageReady.
        /// </summary>
        public void StartExposure(double Duration, bool Light)
        {
            // Zero is accepted; only negative durations are rejected.
            if (Duration < 0.0)
            {
                throw new InvalidValueException("StartExposure", Duration.ToString(), "0.0 upwards");
            }

            // Each region value is checked against the sensor size on its own, before anything is
            // sent to the camera.
            if (cameraFormat.width > cameraInfo.maxWidth)
            {
                throw new InvalidValueException("StartExposure", cameraFormat.width.ToString(), cameraInfo.maxWidth.ToString());
            }

            if (cameraFormat.height > cameraInfo.maxHeight)
            {
                throw new InvalidValueException("StartExposure", cameraFormat.height.ToString(), cameraInfo.maxHeight.ToString());
            }

            if (cameraFormat.left > cameraInfo.maxWidth)
            {
                throw new InvalidValueException("StartExposure", cameraFormat.left.ToString(), cameraInfo.maxWidth.ToString());
            }

            if (cameraFormat.top > cameraInfo.maxHeight)
            {
                throw new InvalidValueException("StartExposure", cameraFormat.top.ToString(), cameraInfo.maxHeight.ToString());
            }

            // Recorded before capture starts; LastExposureDuration returns this value once a frame
            // arrives.
            cameraLastExposureDuration = Duration;
            exposureStart = DateTime.UtcNow;
            // State becomes exposing here and returns to idle in StopExposure, AbortExposure
            // or when ImageReady fetches a completed frame.
            state = CameraStates.cameraExposing;
            // Cleared so the next ImageReady poll fetches a new frame instead of reporting the
            // previous one.
            cameraImageReady = false;

            // Clearing the low bits rounds the width down to a multiple of 8 and the height down
            // to an even number, e.g. 1007 x 601 becomes 1000 x 600.
            cameraFormat.width &= ~7;
            cameraFormat.height &= ~1;
            // Reading the format back after setting it leaves cameraFormat holding what the camera
            // accepted, and ImageArray, NumX and NumY use those values.
            camera.SetFormat(cameraID, ref cameraFormat);
            camera.GetFormat(cameraID, out cameraFormat);
            // Seconds are converted to whole microseconds, e.g. 2.5 s becomes 2,500,000.
            camera.SetCtrl(cameraID, AOCameraWrapper.AOCameraCtrlID.AO_CAMERA_CTRL_ID_EXPOSURE, (int)(Duration * 1000000));
            camera.StartCapture(cameraID, AOCameraWrapper.AOBool.AO_TRUE);

            // Light is only logged; with no shutter it has no effect on the capture.
            tl.LogMessage("StartExposure", Duration.ToString() + " " + Light.ToString());
        }

        /// <summary>
        /// The setter stores the value unchecked; StartExposure compares it with the sensor width.
        /// </summary>
        public int StartX
        {
            get
            {
                tl.LogMessage("StartX Get", cameraFormat.left.ToString());
                return cameraFormat.left;
            }
            set
            {
                cameraFormat.left = value;
                tl.LogMessage("StartX Set", value.ToString());
            }
        }

        /// <summary>
        /// Like StartX, it is checked only against the sensor height in StartExposure.
        /// </summary>
        public int StartY
        {
            get
            {
                tl.LogMessage("StartY Get", cameraFormat.top.ToString());
                return cameraFormat.top;
            }
            set
            {
                cameraFormat.top = value;
                tl.LogMessage("StartY set", value.ToString());
            }
        }

        /// <summary>
        /// Stops capture and returns to idle without fetching the frame, so the image stays not
        /// ready.
        /// </summary>
        public void StopExposure()
        {
            camera.StopCapture(cameraID);
            state = CameraStates.cameraIdle;
        }

        public double SubExposureDuration
        {
            get
            {
                // Both accessors always throw.
                tl.LogMessage("SubExposureDuration Get", "Not implemented");
                throw new PropertyNotImplementedException("SubExposureDuration", false);
            }
            set
            {
                tl.LogMessage("SubExposureDuration Set", "Not implemented");
                throw new PropertyNotImplementedException("SubExposureDuration", true);
            }
        }

        #endregion

        #region ASCOM Registration

        // Register or unregister driver for ASCOM. This is harmless if already registered or unregistered. 
        //
        private static void RegUnregASCOM(bool bRegister)
        {
            // Registers or removes the driver ID under the Camera device type in the ASCOM
            // Profile; the description becomes the Chooser text.
            using (var P = new ASCOM.Utilities.Profile())
            {
                P.DeviceType = "Camera";					//  Requires Helper 5.0.3 or later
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
        /// Called during COM registration of the assembly, so registering the COM class also
        /// registers the driver with ASCOM.
        /// </summary>
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            RegUnregASCOM(true);
        }

        /// <summary>
        /// The matching hook for COM unregistration, which removes the ASCOM Profile entry.
        /// </summary>
        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            RegUnregASCOM(false);
        }

        #endregion

        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development

        /// <summary>
        /// Returns true if there is a valid connection to the driver hardware
        /// </summary>
        private bool IsConnected
        {
            // Reflects only the connectedState flag; it does not query the hardware.
            get
            {
                return connectedState;
            }
        }

        /// <summary>
        /// Use this function to throw an exception if we aren't connected to the hardware
        /// </summary>
        /// <param name="message"></param>
        private void CheckConnected(string message)
        {
            // The message passed in becomes the exception text seen by the client.
            if (!IsConnected)
            {
                throw new NotConnectedException(message);
            }
        }

        /// <summary>
        /// Scans for cameras and fills info with one entry per id. It selects the camera whose name
        /// and friendly name both match setupData, otherwise the first whose name alone matches,
        /// otherwise index 0. For example, with saved A/X and cameras [A/Y, A/X] it picks 1; with
        /// saved A/Z it picks 0 on the name match alone.
        /// </summary>
        private bool ScanAndSelect(out AOCameraWrapper.AOCameraInfo[] info, out int selected)
        {
            // The outputs are set before any early return, as out parameters require, so a
            // no-camera result leaves info null.
            info = null;
            selected = 0;

            // Scan the cameras
            int[] cameraIDs = camera.Scan();
            LogMessage("Camera", "Camera count: {0}", cameraIDs.Length);

            // Returns false only when the scan finds nothing; with at least one camera it returns
            // true, even if no name matches.
            if (cameraIDs.Length == 0)
                return false;

            // info[i] corresponds to cameraIDs[i], and the selected index points into both.
            info = new AOCameraWrapper.AOCameraInfo[cameraIDs.Length];
            for (int i = 0; i < cameraIDs.Length; ++i)
                camera.GetInfo(cameraIDs[i], out info[i]);

            // Find a matching selected camera
            for (selected = 0; selected < cameraIDs.Length; ++selected)
                if (BytesToString(info[selected].name).Equals(setupData.cameraName) &&
                    BytesToString(info[selected].friendlyName).Equals(setupData.friendlyName))
                    break;

            // A loop that ran to the end means no camera matched on both names.
            if (selected == cameraIDs.Length)
            {
                // Fall back to matching the camera name only
                for (selected = 0; selected < cameraIDs.Length; ++selected)
                    if (BytesToString(info[selected].name).Equals(setupData.cameraName))
                        break;
            }
            // No match at all falls back to the first scanned camera.
            selected = (selected == cameraIDs.Length) ? 0 : selected;

            return true;
        }

        /// <summary>
        /// Converts a fixed-size byte buffer from the SDK using the system default encoding and
        /// strips the NUL padding, e.g. {'A','B',0,0} gives "AB".
        /// </summary>
        public static string BytesToString(byte[] src)
        {
            // An empty buffer returns an empty string directly.
            if (src.Length == 0)
                return "";

            string res = Encoding.Default.GetString(src);
            return res.TrimEnd('\0');
        }

        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        internal void ReadProfile()
        {
            // Loads the trace flag and all camera settings from the driver's top-level Profile
            // entry. Missing values fall back to pixel format 1, USB bandwidth 100, flip 0 and
            // mono bin false.
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Camera";
                tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, string.Empty, traceStateDefault));

                setupData.cameraName = driverProfile.GetValue(driverID, "CameraName", string.Empty, "");
                setupData.friendlyName = driverProfile.GetValue(driverID, "FriendlyName", string.Empty, "");
                // A stored value that Convert cannot parse raises FormatException out of
                // ReadProfile, and so out of the constructor or the connect path.
                setupData.pixelFormat = (AOCameraWrapper.AOCameraPixelFormat)Convert.ToInt32(driverProfile.GetValue(driverID, "PixelFormat", string.Empty, "1"));
                setupData.monoBin = Convert.ToBoolean(driverProfile.GetValue(driverID, "MonoBin", string.Empty, "false"));
                setupData.usbBandwidth = Convert.ToInt32(driverProfile.GetValue(driverID, "USBBandwidth", string.Empty, "100"));
                setupData.flip = Convert.ToInt32(driverProfile.GetValue(driverID, "Flip", string.Empty, "0"));
            }
        }

        /// <summary>
        /// Read the camera configuration from the ASCOM Profile store
        /// </summary>
        internal void ReadProfile(string subKey)
        {
            // Reads only the pixel format, mono bin, USB bandwidth and flip from the named subkey,
            // leaving the camera names and trace flag in setupData unchanged.
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Camera";
                // Creates the subkey first, so the reads below find a key and fall back to their
                // defaults when values are missing.
                driverProfile.CreateSubKey(driverID, subKey);

                setupData.pixelFormat = (AOCameraWrapper.AOCameraPixelFormat)Convert.ToInt32(driverProfile.GetValue(driverID, "PixelFormat", subKey, "1"));
                setupData.monoBin = Convert.ToBoolean(driverProfile.GetValue(driverID, "MonoBin", subKey, "false"));
                setupData.usbBandwidth = Convert.ToInt32(driverProfile.GetValue(driverID, "USBBandwidth", subKey, "100"));
                setupData.flip = Convert.ToInt32(driverProfile.GetValue(driverID, "Flip", subKey, "0"));
            }

        }
        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal void WriteProfile()
        {
            // Writes the same keys that ReadProfile reads, storing the pixel format as an integer
            // string so Convert.ToInt32 can parse it back.
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Camera";
                driverProfile.WriteValue(driverID, traceStateProfileName, tl.Enabled.ToString());
                driverProfile.WriteValue(driverID, "CameraName", setupData.cameraName);
                driverProfile.WriteValue(driverID, "FriendlyName", setupData.friendlyName);
                driverProfile.WriteValue(driverID, "PixelFormat", ((int)setupData.pixelFormat).ToString());
                driverProfile.WriteValue(driverID, "MonoBin", setupData.monoBin.ToString());
                driverProfile.WriteValue(driverID, "USBBandwidth", setupData.usbBandwidth.ToString());
                driverProfile.WriteValue(driverID, "Flip", setupData.flip.ToString());
            }
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal void WriteProfile(string subKey)
        {
            // The subkey counterpart of ReadProfile(string): it saves only the four per-camera
            // settings under that subkey.
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Camera";
                driverProfile.CreateSubKey(driverID, subKey);
                driverProfile.WriteValue(driverID, "PixelFormat", ((int)setupData.pixelFormat).ToString(), subKey);
                driverProfile.WriteValue(driverID, "MonoBin", setupData.monoBin.ToString(), subKey);
                driverProfile.WriteValue(driverID, "USBBandwidth", setupData.usbBandwidth.ToString(), subKey);
                driverProfile.WriteValue(driverID, "Flip", setupData.flip.ToString(), subKey);
            }
        }

        /// <summary>
        /// Log helper function that takes formatted strings and arguments
        /// </summary>
        /// <param name="identifier"></param>
        /// <param name="message"></param>
        /// <param name="args"></param>
        internal void LogMessage(string identifier, string message, params object[] args)
        {
            // The message is a composite format string, e.g. "Set {0}" with true logs "Set True";
            // braces in message are parsed as placeholders.
            var msg = string.Format(message, args);
            tl.LogMessage(identifier, msg);
        }
        #endregion
    }
}
