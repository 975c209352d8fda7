//
// ASCOM.ZALDETIACamera2.Camera driver for ZALDETIACamera
//
// Description:	ZALDETIA Camera camera driver for ASCOM
//

using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Attributes;
using System.Collections.Generic;
using ASCOM.ZALDETIACamera2;
using System.IO;

using System.Text;
using System.Reflection;
using System.Diagnostics;
using System.Drawing;
using AlvaRa.ASISDK;
using static AlvaRa.ASISDK.ZALDETIACameraDll2;
using System.Threading;
using System.Globalization;

namespace ASCOM.ZALDETIACamera2
{
    //
    // Your driver's DeviceID is ASCOM.ZALDETIACamera2.Camera
    //
    // The Guid attribute sets the CLSID for ASCOM.ZALDETIACamera2.Camera
    // The ClassInterface/None attribute prevents an empty interface called
    // _ASCOM.ZALDETIACamera2.Camera from being created and used as the [default] interface
    //

    /// <summary>
    /// ASCOM Camera Driver for ZALDETIACamera.
    /// </summary>
    [Guid("6C3A0BD8-B1FF-4196-8929-6B98574CB737")]
    [ClassInterface(ClassInterfaceType.None)]

    public class Camera : ICameraV3
    {
        /// <summary>
        /// True only while PulseGuide is running. PulseGuide blocks in Thread.Sleep for the whole
        /// pulse, so IsPulseGuiding can report true only to a caller on another thread.
        /// </summary>
        bool bGuidstate = false;

        /// <summary>
        /// Pixel format currently set on the camera, refreshed by reading the ROI format back after
        /// every change. It sets the bytes per pixel wherever a buffer size is computed: 2 for
        /// RAW16 and 1 for any other type, so a 1000 x 600 RAW16 frame needs 1200000 bytes. MaxADU
        /// and the unpack loops in ImageArray also branch on it.
        /// </summary>
        ZALDETIA_IMG_TYPE m_ImageType;
        /// <summary>
        /// ASCOM DeviceID (COM ProgID) for this driver.
        /// The DeviceID is used by ASCOM applications to load the driver at runtime.
        /// </summary>
        private static string driverID = "ASCOM.ZALDETIACamera2.Camera";
        /// <summary>
        /// Driver description that displays in the ASCOM Chooser.
        /// </summary>
        private static string driverDescription = "ZALDETIA Camera (1)";

        /// <summary>
        /// Backing field of Connected. It is set true partway through the connect sequence, before
        /// the first ROI is written. It is set false only after the camera is closed and the frame
        /// buffer released.
        /// </summary>
        bool bConnected;
        /// <summary>
        /// Result reported by ImageReady. StartExposure clears it. ImageReady sets it after a
        /// successful snap, and CameraState sets it on the video path once a frame other than the
        /// discarded first one has been read.
        /// </summary>
        bool bImageReady;
        #region param
        /// <summary>
        /// 图像宽度
        /// </summary>
        int width;
        /// <summary>
        /// 图像高度
        /// </summary>
        int height;
        /// <summary>
        /// Start position of the camera ROI. StartX/StartY write it directly, and StartExposure and
        /// SetupDialog overwrite it with the position read back from the camera. After an exposure
        /// it holds what the camera accepted rather than what the client asked for.
        /// </summary>
        int startx;
        int starty;
        /// <summary>
        /// Largest value in CamInfo.SupportedBins, found while connecting. MaxBinX returns it, and
        /// the BinX/BinY setters reject anything above it.
        /// </summary>
        int m_BinMax = 0;
        /// <summary>
        /// Duration in seconds of the last StartExposure call. Together with m_light it lets
        /// CameraState restart the same exposure after a failed snap.
        /// </summary>
        double m_exp = 0;
        /// <summary>
        /// Consecutive snap failures seen by CameraState. It allows three restarts. It is reset by
        /// the fourth failure, by StopExposure and by a successful snap in ImageReady.
        /// </summary>
        int m_failedcount = 0;
        #endregion
        #region value
        /// <summary>
        /// primary status
        /// </summary>
        CameraStates state = CameraStates.cameraIdle;
        /// <summary>
        /// Second state that CameraState uses to decide what to report after the camera itself has
        /// gone idle. StartExposure sets it to exposing, and CameraState copies state into it at
        /// the end of each call. An intermediate cameraReading value marks an extra poll in which
        /// exposing is still reported.
        /// </summary>
        CameraStates stateSKY = CameraStates.cameraIdle;
        /// <summary>
        /// frame buffer
        /// </summary>
        IntPtr ImageBuf;
        /// <summary>
        /// Size in bytes of the unmanaged frame buffer ImageBuf, which is allocated with
        /// Marshal.AllocCoTaskMem. StartExposure reallocates only when a frame needs more bytes
        /// than this, so the buffer grows and never shrinks while connected. Disconnecting frees it
        /// and resets this to 0.
        /// </summary>
        long ul_buffLen = 0;
        /// <summary>
        /// use for usb3.0 camera check Snap is over
        /// </summary>
        ZALDETIA_EXPOSURE_STATUS SnapStatus;
        /// <summary>
        /// Selects which capture API the driver uses. When true, or when the camera name contains
        /// "mini" in any letter case, exposures use single snaps: start exposure, poll exposure
        /// status, fetch data after exposure. Otherwise they use video capture and read frames.
        /// StartExposure, StopExposure, CameraState, ImageReady and the disconnect branch each
        /// repeat this test, so a change must be made in all of them.
        /// </summary>
        bool bIsUSB3Cam = false;
        /// <summary>
        /// Last value written through CoolerOn. The getter returns this cached flag and does not
        /// query the camera.
        /// </summary>
        bool bCoolerOn;
        #endregion
        #region add for display in Prism
        /// <summary>
        /// Frame size the client asked for through NumX/NumY. StartExposure may widen the camera
        /// frame to at least 128 and pad and align it. ImageArray still returns an array of exactly
        /// this size, cut out of the wider frame.
        /// </summary>
        int width_Display;
        int height_Display;
        #endregion
        #region for dp
        /// <summary>
        /// Start position the client asked for through StartX/StartY. StartExposure uses its
        /// alignment to pad the frame size. ImageArray measures the crop offset from the camera
        /// start to this position.
        /// </summary>
        int startX_display;
        int startY_display;
        #endregion
        /// <summary>
        /// Set by every CameraState call and cleared by every ImageReady call. On the video path,
        /// ImageReady polls CameraState itself only if the client has not called CameraState since
        /// the previous ImageReady, so a frame is not read twice per polling cycle.
        /// </summary>
        bool bCamStateCalled = false;
        /// <summary>
        /// Set by StartExposure and cleared once ImageReady has fetched the snap data. A client
        /// that keeps polling ImageReady after success therefore downloads the frame and GPS data
        /// only once per exposure.
        /// </summary>
        bool bCanReadData = false;
        /// <summary>
        /// Set when StartExposure writes a new exposure time. On the video path, CameraState
        /// discards the first frame read after that and waits for the next one before reporting the
        /// image ready.
        /// </summary>
        bool bFirstFrame = false;

        /// <summary>
        /// After connecting, this is the index of the zero that ends CamInfo.SupportedBins, which
        /// equals the number of listed bins: for [1, 2, 3, 4, 0] it is 4. StartExposure inspects
        /// the slot just after that terminator.
        /// </summary>
        int m_binLastIndex = 0;
        /// <summary>
        /// Value of the GPS support control, read on connect. Zero makes LastExposureDuration and
        /// LastExposureStartTime throw PropertyNotImplementedException and makes ImageReady skip
        /// the GPS read.
        /// </summary>
        int nSupportGPS = 0;
        /// <summary>
        /// Light flag of the last StartExposure call, reused when CameraState restarts a failed
        /// snap.
        /// </summary>
        private bool m_light = true;

        /// <summary>
        /// Properties of the selected camera, filled during the connect search. Its CameraID is
        /// passed to every SDK call. Its sizes, bins, colour, cooler and USB flags drive the
        /// capability properties.
        /// </summary>
        ZALDETIA_CAMERA_INFO CamInfo = new ZALDETIA_CAMERA_INFO();
        /// <summary>
        /// Starts as the user's Personal folder. The first SetupDialog call extends it into the
        /// full path of the configuration file, which is then handed to the setup form.
        /// </summary>
        private string userPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);

        /// <summary>
        /// Seconds between the GPS timestamps of the start line and the end line of the last
        /// downloaded frame; it stays 0 until a GPS read succeeds.
        /// </summary>
        double m_lastExpDurationTime = 0d;
        /// <summary>
        /// Text of the Unused bytes of the start-line and end-line GPS time records, decoded as
        /// UTF-8. LastExposureStartTime and CommandString return these strings unchanged.
        /// </summary>
        string m_lastExpStartTime = "";
        string m_endLineGPSTime = "";

        /// <summary>
        /// GPS records of the last downloaded frame, filled by ImageReady. CommandString reads
        /// position, altitude and satellite count from the start-line record.
        /// </summary>
        ZALDETIA_GPS_DATA m_GPSStartLineData;
        ZALDETIA_GPS_DATA m_GPSEndLineData;
        /// <summary>
        /// Becomes true after the first successful GPS read and is only ever set true in this
        /// class. From then on, CommandString answers from the most recent GPS data.
        /// </summary>
        bool m_bGPSDataReady = false;

        /// <summary>
        /// Serial number of the camera, fetched only when the camera offers a fan control. SN is
        /// its id bytes as hex, with the dashes from BitConverter removed, so bytes 0x0A 0x1B
        /// become "0A1B". SN is the ini section for the fan and LED values of that unit.
        /// </summary>
        ZALDETIA_SN sn; 
        string SN;

        /// <summary>
        /// Reads and writes per-camera values. Gain, Offset, USBLimit, Mono, AntiDew and
        /// AntiDewAndCoolerLinkage are stored under the camera name; FanSpeed and LedOn under the
        /// serial number.
        /// </summary>
        IniFile ini = new IniFile();

        /// <summary>
        /// Private variable to hold the trace logger
        /// </summary>
        private static TraceLogger m_logger = null;

        /// <summary>
        /// 水平方向的像素合并，目前只支持1-4
        /// </summary>
        short binningX = 1;
        /// <summary>
        /// 垂直方向的像素合并，目前只支持1-4
        /// </summary>
        short binningY = 1;

        /// <summary>
        /// Version text shown by the setup form. It is empty until the first SetupDialog call, and
        /// that emptiness also gates the one-time extension of userPath.
        /// </summary>
        string dllVer = "";
        /// <summary>
        /// Lower-cased culture name. The message boxes use Chinese text when it is exactly "zh-cn"
        /// and English for every other culture.
        /// </summary>
        string Lang = CultureInfo.CurrentCulture.Name.ToLower();

        /// <summary>
        /// The logger is static: the first instance creates it and later instances reuse it. Its
        /// log path is moved into a "ZALDETIACamera" subfolder of the default log directory, and
        /// logging is turned on with no setting to disable it.
        /// </summary>
        public Camera()
        {
            if (m_logger == null)
            {
                m_logger = new TraceLogger("", "ZALDETIACamera");
                string szPath = Path.GetDirectoryName(m_logger.LogFilePath);
                m_logger.LogFilePath = szPath + "\\ZALDETIACamera";
                m_logger.Enabled = true;
            }
        }

        #region ASCOM Registration

        /// <summary>
        /// Registers or unregisters the driver with the ASCOM Profile.
        /// </summary>
        private static void RegUnregASCOM(bool bRegister)
        {
            // Registers under the ASCOM "Camera" device type, with driverID as the key and
            // driverDescription as the name shown in the Chooser; unregistering needs only the ID.
            // The using block disposes the Profile on both paths.
            using (ASCOM.Utilities.Profile P = new ASCOM.Utilities.Profile())
            {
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
        /// Called by COM registration to register the driver with ASCOM.
        /// </summary>
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            // Invoked by COM registration of the assembly. The ID and description come from the
            // static fields, not from the Type argument.
            RegUnregASCOM(true);
        }

        /// <summary>
        /// Called by COM unregistration to remove the driver from ASCOM.
        /// </summary>
        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            RegUnregASCOM(false);
        }

        #endregion

        //
        // PUBLIC COM INTERFACE ICameraV3 IMPLEMENTATION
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
            // When no camera is attached, shows an error and returns without opening the form.
            // When already connected, it also checks that the open camera still answers a
            // control-count query, so the form is not opened for a camera that no longer responds.
            int iNumOfConnectedCameras = ZALDETIACameraDll2.ZALDETIAGetNumOfConnectedCameras();

            if (iNumOfConnectedCameras > 0)
            {
                if (Connected)
                {
                    int iCntrl;
                    // Any SDK error here is treated as the camera having been removed. A
                    // successful answer serves only as a liveness check; the control count is
                    // queried again later.
                    ZALDETIA_ERROR_CODE iRet = ZALDETIACameraDll2.ZALDETIAGetNumOfControls(CamInfo.CameraID, out iCntrl);
                    if (iRet != ZALDETIA_ERROR_CODE.ZALDETIA_SUCCESS)
                    {
                        if (Lang == "zh-cn")//检查是否为中文
                        {
                            MessageBox.Show("此ASI相机不存在", "错误", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        }
                        else
                        {
                            MessageBox.Show("This ZALDETIA camera is removed", "error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        }                        
                        return;
                    }
                }
            }
            else
            {
                if (Lang == "zh-cn")
                {
                    MessageBox.Show("没有检测到ASI相机", "错误", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }
                else
                {
                    MessageBox.Show("No ZALDETIA camera detected", "error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }                    
                return;
            }

            // The version and config path are computed on the first dialog call only, so
            // "\ZWO\ZALDETIACameraConfig.xml" is appended to userPath only once.
            if (dllVer == "")
            {
                Assembly assem = System.Reflection.Assembly.GetExecutingAssembly();
                // Takes the FileVersion of the executing assembly file and formats it as "V"
                // followed by that version.
                FileVersionInfo FVI = FileVersionInfo.GetVersionInfo(assem.Location);
                dllVer = String.Format("V{0}", FVI.FileVersion);

                DirectoryInfo TheFolder = new DirectoryInfo(userPath);

                // A failed folder creation shows a message but does not stop the dialog. userPath
                // is still extended, so the form receives a path inside a folder that may not
                // exist.
                if (!Directory.Exists(userPath + "\\ZWO"))
                {
                    try
                    {
                        TheFolder.CreateSubdirectory("ZWO");
                    }
                    catch (Exception ex)
                    {
                        // 捕获异常
                        if (Lang == "zh-cn")
                        {
                            MessageBox.Show("新建文件夹失败: " + ex.Message.ToString(), "错误", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        }
                        else
                        {
                            MessageBox.Show("Failed to create folder: " + ex.Message.ToString(), "error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        }
                    }
                }
                userPath = userPath + "\\ZWO" + "\\ZALDETIACameraConfig.xml";
            }

            // Connected is negated for the form, so the flag is true when no camera is open. The
            // form also gets the current CamInfo, the camera count, the version text, the config
            // path and this driver instance.
            using (SetupDialogForm F = new SetupDialogForm(CamInfo, iNumOfConnectedCameras, !Connected, dllVer, userPath, this))
            {
                var result = F.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    // OK persists the application settings. If a camera is open, it also pushes
                    // the values the form stored in the ini file straight to the camera. Cancel
                    // reloads the settings, discarding edits made in the form.
                    Properties.Settings.Default.Save();
                    if (Connected)
                    {
                        // Values are looked up in the section named after the camera.
                        // Convert.ToInt32 returns 0 for a null string and throws FormatException
                        // for text that is not an integer.
                        string gain = ini.readValue(CamInfo.Name, "Gain");
                        string offset = ini.readValue(CamInfo.Name, "Offset");
                        string usbLimit = ini.readValue(CamInfo.Name, "USBLimit");
                        string monobin = ini.readValue(CamInfo.Name, "Mono");
                        string antidew = ini.readValue(CamInfo.Name, "AntiDew");

                        ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_GAIN, Convert.ToInt32(gain));
                        ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_BRIGHTNESS, Convert.ToInt32(offset));
                        ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_BANDWIDTHOVERLOAD, Convert.ToInt32(usbLimit));
                        ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_MONO_BIN, Convert.ToInt32(monobin));
                        ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_ANTI_DEW_HEATER, Convert.ToInt32(antidew));

                        //逐个加载相机特有的控制参数
                        ZALDETIA_CONTROL_CAPS ctrlcaps = new ZALDETIA_CONTROL_CAPS();
                        int iCntrl;
                        // If the control list cannot be read, the method returns here. Gain and
                        // the other values have already been applied, but fan settings and image
                        // type are not handled.
                        ZALDETIA_ERROR_CODE iRet = ZALDETIACameraDll2.ZALDETIAGetNumOfControls(CamInfo.CameraID, out iCntrl);
                        if (iRet != ZALDETIA_ERROR_CODE.ZALDETIA_SUCCESS)
                            return;

                        // Walks every control the camera reports. Only a camera that lists
                        // FAN_ADJUST gets its fan and power-LED values written.
                        for (int i = 0; i < iCntrl; i++)
                        {
                            ZALDETIACameraDll2.ZALDETIAGetControlCaps(CamInfo.CameraID, i, out ctrlcaps);

                            //根据相机序列号来访问不同的风扇参数
                            if (ctrlcaps.ControlType == ZALDETIA_CONTROL_TYPE.ZALDETIA_FAN_ADJUST)
                            {                              
                                // The ini key is the serial, so two cameras with the same name
                                // keep separate FanSpeed and LedOn entries.
                                ZALDETIACameraDll2.ZALDETIAGetSerialNumber(CamInfo.CameraID, out sn);
                                SN = BitConverter.ToString(sn.value.id).Replace("-", "");

                                string key = SN;

                                // fanset is true only when the stored FanSpeed is exactly "128",
                                // and ledOn only when the stored LedOn is exactly "0". Any other
                                // stored value, including a missing one, is replaced with "255"
                                // before readValueLedOrFanSpeed reads it back. A stored FanSpeed
                                // of "200" therefore becomes "255".
                                bool fanset = (ini.readValue(key, "FanSpeed") == "128" ? true : false);
                                bool ledOn = (ini.readValue(key, "LedOn") == "0" ? true : false);

                                if (fanset == false)
                                {
                                    ini.writeValue(SN, "FanSpeed", "255");
                                }

                                if (ledOn == false)
                                {
                                    ini.writeValue(SN, "LedOn", "255");
                                }

                                string fanSpeed = ini.readValueLedOrFanSpeed(key, "FanSpeed");
                                string ledon = ini.readValueLedOrFanSpeed(key, "LedOn");

                                ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_FAN_ADJUST, Convert.ToInt32(fanSpeed));
                                ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_PWRLED_BRIGNT, Convert.ToInt32(ledon));

                            }

                        }

                        int x, y, b;
                        // Reads the current ROI into x, y and b; only the image type is compared.
                        // When it differs from the saved ImageType, capture is stopped and the
                        // format is rewritten with the current width, height and bin plus the
                        // saved type. The start position is then written again. Finally width,
                        // height, bin, type and start are read back, so the fields hold what the
                        // camera accepted.
                        ZALDETIACameraDll2.ZALDETIAGetROIFormat(CamInfo.CameraID, out x, out y, out b, out m_ImageType);

                        if (m_ImageType != (ZALDETIA_IMG_TYPE)Properties.Settings.Default.ImageType)
                        {
                                StopExposure();
                                ZALDETIACameraDll2.ZALDETIASetROIFormat(CamInfo.CameraID, this.width, this.height, this.BinX, (ZALDETIA_IMG_TYPE)Properties.Settings.Default.ImageType);
                                ZALDETIACameraDll2.ZALDETIASetStartPos(CamInfo.CameraID, this.StartX, this.StartY);
                                ZALDETIACameraDll2.ZALDETIAGetROIFormat(CamInfo.CameraID, out width, out height, out b, out m_ImageType);
                                // BinY and BinX go through their setters, which check the value
                                // against MaxBinX.
                                BinY = BinX = (short)b;
                                ZALDETIACameraDll2.ZALDETIAGetStartPos(CamInfo.CameraID, out startx, out starty);
                        }
                    }                   
                }
                else
                {
                    Properties.Settings.Default.Reload();
                }                
            }
        }

        /// <summary>
        /// Builds a new empty list on each call. Action still answers "SetGPSStartEndLine" even
        /// though it is not listed here.
        /// </summary>
        public ArrayList SupportedActions
        {
            get
            {
                ArrayList list = new ArrayList();
                return list;
            }
        }

        /// <summary>
        /// Reports problems as returned text rather than exceptions; only a missing connection
        /// throws. For "SetGPSStartEndLine" the parameter is "start,end". For example, "10,500"
        /// with a current height of 1080 passes every check and writes both GPS line controls. Any
        /// other action name returns "actionName not found".
        /// </summary>
        public string Action(string actionName, string actionParameters)
        {
            CheckConnected("Action");
            ZALDETIA_ERROR_CODE iRet;
            string iRetString = "";

            switch (actionName)
            {
                case "SetGPSStartEndLine":
                    // Exactly two comma-separated integers are required; "10", "10,20,30" and
                    // "a,b" each return the parameter error.
                    string[] lines = actionParameters.Split(',');
                    int startline = 0, endline = 0;
                    if (lines.Length != 2 || !int.TryParse(lines[0], out startline) || !int.TryParse(lines[1], out endline))
                    {
                        iRetString = "SetGPSStartEndLine actionParameters error";    
                        break;
                    }
                    else
                    {
                        if (startline < 0 || endline < 0)
                        {
                            iRetString = "SetGPSStartEndLine startLine and endLine should >= 0";
                            break;
                        }
                        // The bound is the current ROI height field, not the sensor height, so it
                        // shrinks with the frame set by the last exposure or connect.
                        if (startline > height - 1 || endline > height - 1)
                        {
                            iRetString = "SetGPSStartEndLine startLine and endLine should < max height";
                            break;
                        }
                        // Equal lines are rejected too, so "100,100" fails.
                        if (startline >= endline)
                        {
                            iRetString = "SetGPSStartEndLine startLine should < endLine";
                            break;
                        }
                    }
                    // The end line is written even if writing the start line failed. Both SDK
                    // result codes are appended to the returned text.
                    iRet = ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_GPS_START_LINE, (int)startline);
                    iRetString += "Set GPS Start Line: " + iRet.ToString() + "  ";

                    iRet = ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_GPS_END_LINE, (int)endline);
                    iRetString += "Set GPS End Line: " + iRet.ToString();
                    break;
                default:
                    iRetString = "actionName not found";
                    break;      
            }
           
            return iRetString;
        }

        /// <summary>
        /// Runs CommandString first, so the connection check and GPS lookup happen. It then throws
        /// MethodNotImplementedException whatever the command was. CommandBool behaves the same
        /// way.
        /// </summary>
        public void CommandBlind(string command, bool raw)
        {
            CheckConnected("CommandBlind");
            CommandString(command, raw);
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            CheckConnected("CommandBool");
            CommandString(command, raw);
            throw new ASCOM.MethodNotImplementedException("CommandBool");
        }

        /// <summary>
        /// Answers GPS queries from data fetched by ImageReady. Until a GPS read has succeeded, it
        /// returns "GPS data not ready" for every command, including unknown ones. The raw flag
        /// plays no part in the result.
        /// </summary>
        public string CommandString(string command, bool raw)
        {
            CheckConnected("CommandString");
            if (m_bGPSDataReady == false) {
                return "GPS data not ready";
            }
            // The rolling interval control is queried on every call, whatever the command.
            int rollingInterval = ZALDETIACameraDll2.ZALDETIAGetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_ROLLING_INTERVAL);

            // The Unused bytes of the start-line record are read as UTF-8 text and split on
            // commas. Field 0 is returned as longitude and field 1 as latitude, without parsing.
            string localGPSData = Encoding.UTF8.GetString(m_GPSStartLineData.Unused);
            string[] tempGPSData = localGPSData.Split(',');
  
            string ret = "";

            switch (command)
            {
                case "GetStartLineGPSTime": ret = m_lastExpStartTime; break;
                case "GetEndLineGPSTime": ret = m_endLineGPSTime; break;
                case "GetLongitude": ret = tempGPSData[0]; break;
                case "GetLatitude": ret = tempGPSData[1]; break;
                // Altitude is held in tenths, so 1234 is returned as "123.4". ToString uses the
                // current culture, so the decimal separator can be a comma.
                case "GetAltitude": ret = (m_GPSStartLineData.Altitude / 10.0).ToString(); break; 
                case "GetSatNum": ret = m_GPSStartLineData.SatelliteNum.ToString(); break;
                case "GetRollingInterval": ret = rollingInterval.ToString(); break; 
                default: ret = "command not found"; break;
            }
            return ret;
        }

        /// <summary>
        /// Releases resources held by the driver.
        /// </summary>
        public void Dispose()
        {
        }

        /// <summary>
        /// Gets the minimum and maximum value of a camera control.
        /// </summary>
        public bool getControlRange(int cam_ID, ZALDETIA_CONTROL_TYPE CtrlType, out int min, out int max)
        {
            // Scans the camera's controls in order and returns the limits of the first one whose
            // type matches. It returns false, with min and max left at 0, when the count query
            // fails or no control matches. Callers such as ExposureMax and GainMin ignore the
            // result and so see 0 in that case.
            ZALDETIA_CONTROL_CAPS ctrlcaps = new ZALDETIA_CONTROL_CAPS();
            min = max = 0;

            int iCntrl;
            ZALDETIA_ERROR_CODE iRet = ZALDETIACameraDll2.ZALDETIAGetNumOfControls(cam_ID, out iCntrl);
            if (iRet != ZALDETIA_ERROR_CODE.ZALDETIA_SUCCESS)
                return false;

            for (int i = 0; i < iCntrl; i++)
            {
                ZALDETIACameraDll2.ZALDETIAGetControlCaps(cam_ID, i, out ctrlcaps);
                if (ctrlcaps.ControlType == CtrlType)
                {
                    min = ctrlcaps.MinValue;
                    max = ctrlcaps.MaxValue;
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Picks the bandwidth value for a camera with no saved settings. A USB3 camera on a
        /// non-USB3 host gets 80 percent of the maximum in integer arithmetic, so a maximum of 95
        /// gives 95 * 8 / 10 = 76. Every other combination gets the minimum. It returns 0 when the
        /// control does not exist.
        /// </summary>
        public int getDefaultUSBValue(ZALDETIA_CAMERA_INFO cam_info)
        {
            int min, max;
            if (getControlRange(cam_info.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_BANDWIDTHOVERLOAD, out min, out max) == false)
            {
                return 0;
            }
            if (cam_info.IsUSB3Camera == ZALDETIA_BOOL.ZALDETIA_TRUE && cam_info.IsUSB3Host == ZALDETIA_BOOL.ZALDETIA_FALSE)
            {
                return max * 8 / 10;
            }
            return min;
        }

        /// <summary>
        /// Used on connect to prefer RAW16 over RAW8 when no saved settings apply to the camera.
        /// </summary>
        public bool isImgTypeSupported(ZALDETIA_CAMERA_INFO cam_info, ZALDETIA_IMG_TYPE imgtype)
        {
            // SupportedVideoFormat ends with ZALDETIA_IMG_END, which stops the search.
            for (byte i = 0; (int)cam_info.SupportedVideoFormat[i] != (int)ZALDETIA_IMG_TYPE.ZALDETIA_IMG_END; i++)
            {
                if (cam_info.SupportedVideoFormat[i] == imgtype)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// True if the device is connected to the hardware, false if not.
        /// </summary>        
        public bool Connected
        {
            get
            {
                return bConnected;
            }
            set
            {
                OutputDbgPrint("IsConneted : {0}, Set : {1}\n", bConnected, value);
                // Setting the current value again does nothing. A repeated Connected = true does
                // not reopen the camera, and a second Connected = false does not close it again.
                if (bConnected == value)
                    return;

                if (value == true)
                {
                    // With a saved camera name longer than three characters, every attached camera
                    // is queried. A camera whose name and ID both match the saved ones wins and
                    // stops the scan; otherwise the last name match scanned is used. Example:
                    // attached A(id 0), B(id 1), A(id 2) with saved name A and id 5 selects A(id
                    // 2). With no name match, CamInfo keeps the last camera queried in the loop.
                    int iNumOfConnectedCameras = ZALDETIACameraDll2.ZALDETIAGetNumOfConnectedCameras();
                    if (iNumOfConnectedCameras > 0)
                    {
                        if (Properties.Settings.Default.CamName.Length > 3)
                        {
                            ZALDETIA_CAMERA_INFO backup = new ZALDETIA_CAMERA_INFO();
                            ZALDETIA_CAMERA_INFO backup2 = new ZALDETIA_CAMERA_INFO();
                            // -1 marks a backup that found no match, so the checks after the loop
                            // can tell which one to use.
                            backup.CameraID = backup2.CameraID = -1;
                            for (int i = 0; i < iNumOfConnectedCameras; i++)
                            {
                                ZALDETIACameraDll2.ZALDETIAGetCameraProperty(out CamInfo, i);
                                if (CamInfo.Name == Properties.Settings.Default.CamName)
                                {
                                    backup2 = CamInfo;
                                    if (CamInfo.CameraID == Properties.Settings.Default.SelectedCamID)
                                    {
                                        backup = CamInfo;
                                        break;
                                    }
                                }
                            }
                            if (backup.CameraID != -1)
                            {
                                CamInfo = backup;
                            }
                            else if (backup2.CameraID != -1)
                            {
                                CamInfo = backup2;
                            }
                        }
                        else
                        {
                            // A missing or short saved name connects to the first camera the SDK
                            // lists.
                            ZALDETIACameraDll2.ZALDETIAGetCameraProperty(out CamInfo, 0);
                        }
                    }
                    else
                    {
                        // With no camera attached, the setter throws and Connected stays false.
                        // The same happens when opening the chosen camera fails.
                        bConnected = false;
                        throw new ASCOM.DriverException("Communication Failure", 0);
                    }
                    OutputDbgPrint("open camera ID{0}\n", CamInfo.CameraID);
                    if (ZALDETIACameraDll2.ZALDETIAOpenCamera(CamInfo.CameraID) == ZALDETIA_ERROR_CODE.ZALDETIA_SUCCESS)
                    {
                        OutputDbgPrint("open camera ID{0} success\n", CamInfo.CameraID);
                    }
                    else {
                        bConnected = false;
                        OutputDbgPrint("open camera ID{0} fail\n", CamInfo.CameraID);
                        throw new ASCOM.DriverException("Communication Failure", 0);
                    }
                    // Initialisation follows a successful open and comes before any control or ROI
                    // is written.
                    ZALDETIACameraDll2.ZALDETIAInitCamera(CamInfo.CameraID);

                    //get max bin
                    m_binLastIndex = 0;
                    // SupportedBins ends with a zero; for [1, 2, 3, 4, 0] the loop leaves both
                    // m_BinMax and m_binLastIndex at 4. m_BinMax starts from its previous value
                    // and is only raised here.
                    while (CamInfo.SupportedBins[m_binLastIndex] != 0)
                    {
                        if (CamInfo.SupportedBins[m_binLastIndex] > m_BinMax)
                        {
                            m_BinMax = CamInfo.SupportedBins[m_binLastIndex];
                        }
                        m_binLastIndex++;
                    }

                    // Setting NumX/NumY also sets the requested display size to the full sensor,
                    // so a client that never sets them gets full-frame arrays.
                    NumX = CamInfo.MaxWidth;
                    NumY = CamInfo.MaxHeight;
                    OutputDbgPrint("NumX{0} NumY{1}\n", NumX, NumY);

                    // Fixed control values written on every connect, before the saved or default
                    // settings below are applied.
                    ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_FLIP, 0);
                    ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_GAMMA, 50);
                    ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_HIGH_SPEED_MODE, 0);
                    ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_HARDWARE_BIN, 0);
                    ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_WB_R, 50);
                    ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_WB_B, 50);
                    ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_OVERCLOCK, 0);
                    ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_PATTERN_ADJUST, 0);

                    string local_name = CamInfo.Name;

                    // Saved gain, offset, bandwidth, mono bin, anti-dew, fan, LED and image type
                    // are applied only when this camera's name equals the saved camera name. Any
                    // other camera gets RAW16 if supported (else RAW8), the default bandwidth, and
                    // anti-dew set to 1.
                    if (local_name == Properties.Settings.Default.CamName)
                    {
                        m_ImageType = (ZALDETIA_IMG_TYPE)Properties.Settings.Default.ImageType;
                        //读取ini文件记录的USBLimit值
                        string gain = ini.readValue(CamInfo.Name, "Gain");
                        string offset = ini.readValue(CamInfo.Name, "Offset");
                        string usbLimit = ini.readValue(CamInfo.Name, "USBLimit");
                        string monobin = ini.readValue(CamInfo.Name, "Mono");
                        string antidew = ini.readValue(CamInfo.Name, "AntiDew");

                        ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_GAIN, Convert.ToInt32(gain));
                        ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_BRIGHTNESS, Convert.ToInt32(offset));
                        ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_BANDWIDTHOVERLOAD, Convert.ToInt32(usbLimit));
                        ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_MONO_BIN, Convert.ToInt32(monobin));
                        ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_ANTI_DEW_HEATER, Convert.ToInt32(antidew));

                        //逐个加载相机特有的控制参数
                        ZALDETIA_CONTROL_CAPS ctrlcaps = new ZALDETIA_CONTROL_CAPS();
                        int iCntrl;
                        ZALDETIA_ERROR_CODE iRet = ZALDETIACameraDll2.ZALDETIAGetNumOfControls(CamInfo.CameraID, out iCntrl);
                        if (iRet != ZALDETIA_ERROR_CODE.ZALDETIA_SUCCESS)
                            return;

                        for (int i = 0; i < iCntrl; i++)
                        {
                            ZALDETIACameraDll2.ZALDETIAGetControlCaps(CamInfo.CameraID, i, out ctrlcaps);

                            //根据相机序列号来访问不同的风扇参数
                            if (ctrlcaps.ControlType == ZALDETIA_CONTROL_TYPE.ZALDETIA_FAN_ADJUST)
                            {
                                ZALDETIACameraDll2.ZALDETIAGetSerialNumber(CamInfo.CameraID, out sn);
                                //形成一个一维数组并转成十六进制字符串
                                SN = BitConverter.ToString(sn.value.id).Replace("-", "");

                                string key = SN;

                                bool fanset = (ini.readValue(key, "FanSpeed") == "128" ? true : false);
                                bool ledOn = (ini.readValue(key, "LedOn") == "0" ? true : false);

                                if (fanset == false)
                                {
                                    ini.writeValue(SN, "FanSpeed", "255");
                                }

                                if (ledOn == false)
                                {
                                    ini.writeValue(SN, "LedOn", "255");
                                }
 
                                string fanSpeed = ini.readValueLedOrFanSpeed(key, "FanSpeed");
                                string ledon = ini.readValueLedOrFanSpeed(key, "LedOn");

                                ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_FAN_ADJUST, Convert.ToInt32(fanSpeed));
                                ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_PWRLED_BRIGNT, Convert.ToInt32(ledon));
                               
                            }    
                            
                        }
                    }
                    else
                    {
                        m_ImageType = isImgTypeSupported(CamInfo, ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16) ? ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16 : ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW8;
                        ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_BANDWIDTHOVERLOAD, getDefaultUSBValue(CamInfo));
                        ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_ANTI_DEW_HEATER, 1);
                    }

                    //照片大小一定要保证8整数倍和2整数倍
                    int iWidth = CamInfo.MaxWidth;
                    // Steps down to the nearest multiple of 8 at or below the sensor width; the
                    // next loop steps down to the nearest even height. A 1937 x 1097 sensor gives
                    // 1936 x 1096.
                    for (; iWidth > 0; iWidth--)
                    {
                        if (iWidth % 8 == 0)
                        {
                            break;
                        }
                    }
                    int iw = iWidth;

                    int iHeight = CamInfo.MaxHeight;
                    for (; iHeight > 0; iHeight--)
                    {
                        if (iHeight % 2 == 0)
                        {
                            break;
                        }
                    }
                    int ih = iHeight;

                    // Connected must read true before BinY = BinX below. Those setters consult
                    // MaxBinX, which throws NotConnectedException while disconnected.
                    bConnected = value;

                    int bin;
                    // The first ROI is the aligned full frame at bin 1, starting at 0,0. Width,
                    // height, bin, type and start are then read back, so the fields match the
                    // camera even if it adjusted the request.
                    ZALDETIACameraDll2.ZALDETIASetROIFormat(CamInfo.CameraID, iw, ih, 1, m_ImageType);
                    ZALDETIACameraDll2.ZALDETIASetStartPos(CamInfo.CameraID, 0, 0);
                    ZALDETIACameraDll2.ZALDETIAGetROIFormat(CamInfo.CameraID, out width, out height, out bin, out m_ImageType);
                    BinY = BinX = (short)bin;
                    ZALDETIACameraDll2.ZALDETIAGetStartPos(CamInfo.CameraID, out startx, out starty);

                    // The USB3 flag selects the snap path for all later exposures.
                    if (CamInfo.IsUSB3Camera == ZALDETIA_BOOL.ZALDETIA_TRUE)
                    {
                        bIsUSB3Cam = true;
                        OutputDbgPrint("USB3.0\n");
                    }
                    else
                    {
                        bIsUSB3Cam = false;
                        OutputDbgPrint("USB2.0\n");
                    }
                    // Read once per connect; later GPS behaviour depends only on whether it is
                    // zero.
                    nSupportGPS = ZALDETIACameraDll2.ZALDETIAGetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_GPS_SUPPORT);
                }
                else
                {
                    // Disconnecting stops capture with the API that matches the capture mode and
                    // closes the camera. It then frees the frame buffer, so the next connect
                    // starts without one.
                    if (bIsUSB3Cam || CamInfo.Name.ToLower().IndexOf("mini") > -1)
                    {
                        ZALDETIACameraDll2.ZALDETIAStopExposure(CamInfo.CameraID);
                    }
                    else
                    {
                        ZALDETIACameraDll2.ZALDETIAStopVideoCapture(CamInfo.CameraID);
                    }
                    OutputDbgPrint("connect->close\n");
                    ZALDETIACameraDll2.ZALDETIACloseCamera(CamInfo.CameraID);
                    // StartExposure allocates a new buffer when ImageBuf is zero, so resetting
                    // both fields here keeps that check valid for the next connection.
                    if (ImageBuf != IntPtr.Zero)
                    {
                        Marshal.FreeCoTaskMem(ImageBuf);
                        ImageBuf = IntPtr.Zero;
                        ul_buffLen = 0;
                        OutputDbgPrint("disconnect free buffer\n");
                    }
                    bConnected = value;
                }
            }
        }

        /// <summary>
        ///  This method shows the description of the driver.
        /// </summary>
        public string Description
        {
            get
            {
                return driverDescription;
            }
        }

        /// <summary>
        ///  This method gets information of the driver.
        /// </summary>
        public string DriverInfo
        {
            get
            {
                // Joins the description and the Major.Minor version with no separator between
                // them.
                return this.Description + this.DriverVersion;
            }
        }

        /// <summary>
        ///  This method gets version of the driver in string.
        /// </summary>
        public string DriverVersion
        {
            // Formatted with the invariant culture, so the separator is always a dot.
            get
            {
                // get this assembly's version
                System.Version v = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                // assemblies are versioned as Major.Minor.Build.Revision

                // pass this back in the form Major.Minor
                return string.Format(CultureInfo.InvariantCulture, "{0}.{1}", v.Major, v.Minor);
            }
        }

        /// <summary>
        ///  This method gets version of the driver in integer. 1 = legacy ASCOM interface; 2 = Dual V1 and V2 interface; 3 = V3 only interface.
        /// </summary>
        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                // 3 is the ICameraV3 interface version this class implements.
                return 3;
            }
        }


        /// <summary>
        ///  Indicates whether the driver is connected to the camera.
        /// </summary>
        private bool IsConnected
        {
            get
            {
                // Reads the public Connected property, so it reflects bConnected.
                return this.Connected;
            }
        }

        /// <summary>
        ///  This method checks whether device has connected.
        /// </summary>
        private void CheckConnected(string message)
        {
            // The message names the member that was called, for example "startExposure!" for
            // StartExposure.
            if (!IsConnected)
            {
                throw new ASCOM.NotConnectedException(message);
            }
        }

        /// <summary>
        ///  This method adds information to log.
        /// </summary>
        private static void OutputDbgPrint(string format)
        {
            // Logs the text as given, with no formatting, so braces are kept literally. Messages
            // built by concatenation, such as the SDK result lines in ImageReady, go through this
            // overload.
            string logHead = driverDescription + " : ";
            string logText = format;
            WriteLog(logHead, logText);

            format = "<ASCOM> " + driverDescription + " : " + format;
        }

        /// <summary>
        ///  This method adds information to log.
        /// </summary>
        private static void OutputDbgPrint(string format, params object[] args)
        {
            string logHead = driverDescription + " : ";
            // Formats with the invariant culture, so numbers in the log always use a dot as the
            // decimal separator, whatever the user's culture.
            string logText = string.Format(CultureInfo.InvariantCulture, format, args);
            WriteLog(logHead, logText);

            format = "<ASCOM> " + driverDescription + " : " + format;
        }
        private static void WriteLog(string strToDo, string strLog)
        {
            // Drops the last character, which every caller sets to "\n". The text must therefore
            // be non-empty, since Remove with index -1 throws ArgumentOutOfRangeException.
            strLog = strLog.Remove(strLog.Length - 1);
            if (m_logger != null)
            {
                // Messages are dropped while no logger exists.
                m_logger.LogMessage(strToDo, strLog);
            }
        }
        #endregion

        #region ICamera interface

        /// <summary>
        /// Aborts the current exposure.
        /// </summary>
        public void AbortExposure()
        {
            // call this when you need to abort image exposure 
            StopExposure();
        }

        /// <summary>
        /// Returns the X offset of the Bayer matrix, as defined in SensorType (now exposure start position).
        /// </summary>
        public short BayerOffsetX
        {
            // The offsets give the position of the red pixel in the 2x2 Bayer cell: RG is (0,0),
            // GR is (1,0), BG is (1,1) and GB is (0,1). Monochrome cameras throw
            // PropertyNotImplementedException, and an unknown pattern reports 0.
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                if (CamInfo.IsColorCam == ZALDETIA_BOOL.ZALDETIA_FALSE)
                {
                    throw new ASCOM.PropertyNotImplementedException();
                }
                switch (CamInfo.BayerPattern)
                {
                    case ZALDETIA_BAYER_PATTERN.ZALDETIA_BAYER_RG: return 0;
                    case ZALDETIA_BAYER_PATTERN.ZALDETIA_BAYER_GR: return 1;
                    case ZALDETIA_BAYER_PATTERN.ZALDETIA_BAYER_BG: return 1;
                    case ZALDETIA_BAYER_PATTERN.ZALDETIA_BAYER_GB: return 0;
                    default: return 0;
                }
            }
        }

        /// <summary>
        /// Returns the Y offset of the Bayer matrix, as defined in SensorType(now exposure start position).
        /// </summary>
        public short BayerOffsetY
        {
            // The Y offset is 1 exactly for the patterns whose red pixel sits in the second row,
            // BG and GB.
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                if (CamInfo.IsColorCam == ZALDETIA_BOOL.ZALDETIA_FALSE)
                {
                    throw new ASCOM.PropertyNotImplementedException();
                }
                switch (CamInfo.BayerPattern)
                {
                    case ZALDETIA_BAYER_PATTERN.ZALDETIA_BAYER_RG: return 0;
                    case ZALDETIA_BAYER_PATTERN.ZALDETIA_BAYER_GR: return 0;
                    case ZALDETIA_BAYER_PATTERN.ZALDETIA_BAYER_BG: return 1;
                    case ZALDETIA_BAYER_PATTERN.ZALDETIA_BAYER_GB: return 1;
                    default: return 0;
                }
            }
        }

        /// <summary>
        ///  This method gets or sets the X binning of the sensor.
        /// </summary>
        public short BinX
        {
            // Only stores the binning; the camera receives it in StartExposure. Because MaxBinX
            // throws while disconnected, setting BinX before connecting throws
            // NotConnectedException.
            get
            {
                return binningX;
            }
            set
            {
                if (value < 1 || value > MaxBinX)
                {
                    throw new ASCOM.InvalidValueException();
                }
                binningX = value;
            }
        }

        /// <summary>
        ///  This method gets or sets the Y binning of the sensor.
        /// </summary>
        public short BinY
        {
            get
            {
                return binningY;
            }
            set
            {
                // Same check as BinX. StartExposure rejects the exposure when BinX and BinY
                // differ.
                if (value < 1 || value > MaxBinY)
                {
                    throw new ASCOM.InvalidValueException();
                }
                binningY = value;
            }
        }

        /// <summary>
        ///  This method gets the current temperature of the sensor.
        /// </summary>
        public double CCDTemperature
        {
            get
            {
                double dTmp;

                 // The temperature control is in tenths of a degree, so 215 becomes 21.5. There is
                 // no connection check here.
                 dTmp = ZALDETIACameraDll2.ZALDETIAGetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_TEMPERATURE) / 10.0;
                return dTmp;
            }
        }

        /// <summary>
        ///  This method gets or sets the state of the sensor's cooler (on or off).
        /// </summary>
        public bool CoolerOn
        {
            get
            {
                return bCoolerOn;

            }
            set
            {
                // Convert.ToInt32 turns true into 1 and false into 0, which is the value written
                // to the cooler control.
                int temp = Convert.ToInt32(value);
                ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_COOLER_ON, temp);

                // The linkage flag is re-read from the ini file on each call. When it is "1", the
                // anti-dew heater is switched along with the cooler. On success, the new value is
                // stored in the settings and the ini file, where the setup form and later connects
                // read it.
                Properties.Settings.Default.AntiDewAndCoolerLinkage = (ini.readValue(CamInfo.Name, "AntiDewAndCoolerLinkage") == "1" ? true : false);
                if (Properties.Settings.Default.AntiDewAndCoolerLinkage == true)
                {
                    ZALDETIA_ERROR_CODE err = ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_ANTI_DEW_HEATER, temp);
                    if (err == ZALDETIA_ERROR_CODE.ZALDETIA_SUCCESS)
                    {
                        Properties.Settings.Default.AntiDew = temp;
                        ini.writeValue(CamInfo.Name, "AntiDew", temp.ToString());
                        Properties.Settings.Default.Save();
                    }
                }

                // The cached flag changes even when the SDK rejected the cooler command.
                bCoolerOn = value;
                OutputDbgPrint("bCoolerOn {0}\n", bCoolerOn);
            }
        }

        /// <summary>
        ///  This method gets current state of the camera.
        /// </summary>
        public CameraStates CameraState
        {
            get
            {
                // Only an exposure in progress is polled; an idle camera just returns the stored
                // state.
                if (state == CameraStates.cameraExposing)
                {
                    int buffsize;
                    if (bIsUSB3Cam || CamInfo.Name.ToLower().IndexOf("mini") > -1)
                    {
                        // Snap path: a success or idle status ends the exposure, while a working
                        // status leaves state at exposing.
                        ZALDETIACameraDll2.ZALDETIAGetExpStatus(CamInfo.CameraID, out SnapStatus);
                        if (SnapStatus == ZALDETIA_EXPOSURE_STATUS.ZALDETIA_EXP_SUCCESS || SnapStatus == ZALDETIA_EXPOSURE_STATUS.ZALDETIA_EXP_IDLE)
                        {
                            state = CameraStates.cameraIdle;
                        }
                        else if (SnapStatus == ZALDETIA_EXPOSURE_STATUS.ZALDETIA_EXP_FAILED)
                        {
                            // A failed snap is restarted with the same duration and light flag up
                            // to three times. The fourth consecutive failure gives up, reports
                            // idle and resets the counter. StartExposure runs inside this getter,
                            // so it can throw or show its message box here.
                            m_failedcount++;
                            if (m_failedcount <= 3)
                            {
                                OutputDbgPrint("snap image failed, Retry #{0}!\n", m_failedcount);
                                //restart when an error occurred
                                StartExposure(m_exp, m_light);
                            }
                            else
                            {
                                state = CameraStates.cameraIdle;
                                m_failedcount = 0;
                            }
                        }
                    }
                    else
                    {
                        // Video path: the expected frame size is width x height bytes, doubled for
                        // RAW16, so a 1008 x 602 RAW16 frame asks for 1213632 bytes.
                        buffsize = width * height;
                        if (m_ImageType == ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16)
                        {
                            buffsize *= 2;
                        }
                        if (ZALDETIACameraDll2.ZALDETIAGetVideoData(CamInfo.CameraID, ImageBuf, buffsize, 0) == ZALDETIA_ERROR_CODE.ZALDETIA_SUCCESS)
                        {
                            // The first frame read after the exposure time changed is dropped.
                            // Only the following successful read marks the image ready.
                            if (bFirstFrame == true)
                            {
                                bFirstFrame = false;
                            }
                            else
                            {
                                bImageReady = true;
                                state = CameraStates.cameraIdle;
                            }
                        }
                    }
                    // If the camera has just become idle and stateSKY is still idle, exposing is
                    // reported once more and stateSKY is set to reading. If state is still
                    // exposing, an image already marked ready with stateSKY at reading ends the
                    // exposure for both fields.
                    if (state == CameraStates.cameraIdle)
                    {
                        if (stateSKY == CameraStates.cameraIdle)
                        {
                            stateSKY = CameraStates.cameraReading;
                            state = CameraStates.cameraExposing;
                            return state;
                        }
                    }
                    else
                    {
                        if (bImageReady == true && stateSKY == CameraStates.cameraReading)
                        {
                            state = CameraStates.cameraIdle;
                            stateSKY = CameraStates.cameraIdle;
                        }
                    }
                }
                // Tells the next ImageReady call that the state has already been polled. It then
                // copies the final state into stateSKY, which the next call compares against.
                bCamStateCalled = true;
                stateSKY = state;
                return state;
            }
        }

        /// <summary>
        /// Returns the width of the CCD camera chip in pixels.
        /// </summary>
        public int CameraXSize
        {
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                // Full unbinned sensor width from the camera properties, independent of the
                // current ROI.
                return CamInfo.MaxWidth;
            }
        }

        /// <summary>
        /// Returns the height of the CCD camera chip in pixels.
        /// </summary>
        public int CameraYSize
        {
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                return CamInfo.MaxHeight;
            }
        }

        /// <summary>
        /// Indicates whether the camera can abort exposures.
        /// </summary>
        public bool CanAbortExposure
        {
            get
            {
                // AbortExposure just calls StopExposure, which serves both capture paths.
                return true;
            }
        }

        /// <summary>
        /// Indicates whether the camera supports asymmetric binning.
        /// </summary>
        public bool CanAsymmetricBin
        {
            get
            {
                // Binning is always symmetric: StartExposure throws InvalidOperationException when
                // BinX and BinY differ.
                return false;
            }
        }

        /// <summary>
        /// Indicates whether the camera has a fast readout mode.
        /// </summary>
        public bool CanFastReadout
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Returns a flag indicating whether this camera is capable of returning the CoolerPower property value.
        /// </summary>
        public bool CanGetCoolerPower
        {
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                // Based on the cooler flag in the camera properties. The same flag gates
                // CanSetCCDTemperature and the SetCCDTemperature setter.
                if (CamInfo.IsCoolerCam != ZALDETIA_BOOL.ZALDETIA_TRUE)
                {
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// Indicates whether the camera is capable of pulse guiding.
        /// </summary>
        public bool CanPulseGuide
        {
            get
            {
                // Returned without checking the connection. PulseGuide itself calls the SDK with
                // the current camera ID.
                return true;
            }
        }

        /// <summary>
        /// Indicates whether the camera supports setting the CCD temperature.
        /// </summary>
        public bool CanSetCCDTemperature
        {
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                if (CamInfo.IsCoolerCam != ZALDETIA_BOOL.ZALDETIA_TRUE)
                {
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// Indicates whether the camera can stop an exposure that is in progress.
        /// </summary>
        public bool CanStopExposure
        {
            get
            {
                // Only USB3 cameras report true, except those whose name contains "174" but not
                // "cool" (only the "cool" test ignores case). The value is not tied to bIsUSB3Cam,
                // so "mini" cameras on the snap path can still report false.
                if (CamInfo.IsUSB3Camera == ZALDETIA_BOOL.ZALDETIA_TRUE)
                {
                    if (CamInfo.Name.IndexOf("174") > -1 && CamInfo.Name.ToLower().IndexOf("cool") == -1)//equal -1,not found
                    {
                        return false;
                    }
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Returns the current percentage completion of the cooler when cooling down to a chip temperature target.
        /// </summary>
        public double CoolerPower
        {
            get
            {
                // The SDK control value is returned as the percentage without scaling.
                return ZALDETIACameraDll2.ZALDETIAGetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_COOLER_POWER_PERC);
            }
        }

        /// <summary>
        /// Returns the conversion factor from Adu to electrons.
        /// </summary>
        public double ElectronsPerADU
        {
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                // The cached ElecPerADU only decides whether the property exists. The value
                // returned is read again from the SDK by camera ID on each call.
                if (CamInfo.ElecPerADU > 0)
                {
                    ZALDETIA_CAMERA_INFO cam_info = new ZALDETIA_CAMERA_INFO();
                    ZALDETIACameraDll2.ZALDETIAGetCameraPropertyByID(CamInfo.CameraID, out cam_info);
                    return cam_info.ElecPerADU;
                }
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        /// <summary>
        /// Returns the maximum exposure time supported by StartExposure( in seconds
        /// </summary>
        public double ExposureMax
        {
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                int min, max;
                getControlRange(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_EXPOSURE, out min, out max);
                // max is in microseconds and both divisions are integer, so whole seconds come
                // back: 2000000000 gives 2000.
                return max / 1000 / 1000;
            }
        }

        /// <summary>
        /// Returns the Minimum exposure time supported by StartExposure( in seconds.
        /// </summary>
        public double ExposureMin
        {
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                int min, max;
                getControlRange(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_EXPOSURE, out min, out max);
                // Uses the same whole-second integer arithmetic as ExposureMax, so any minimum
                // under 1000000 microseconds gives 0.
                return min / 1000 / 1000; //us to s
            }
        }

        /// <summary> 
        /// Returns the smallest increment in exposure time supported by StartExposure.
        /// </summary>
        public double ExposureResolution
        {
            get
            {               
                // One microsecond, the unit of the exposure control that StartExposure converts
                // to.
                return 0.000001;
            }
        }

        /// <summary>
        /// Sets or returns whether Fast Readout Mode is enabled.
        /// </summary>
        public bool FastReadout
        {
            get
            {
                // Not supported, in line with CanFastReadout returning false.
                throw new ASCOM.PropertyNotImplementedException();
            }
            set
            {
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        /// <summary> 
        /// Returns the full well capacity of the camera in electrons, at the current camera settings
        /// </summary>
        public double FullWellCapacity
        {
            get
            {
                // ElectronsPerADU times 65536, so 1.5 electrons per ADU gives 98304. Any exception
                // from ElectronsPerADU passes through.
                return this.ElectronsPerADU * 65536;
            }
        }

        /// <summary>
        /// Sets the camera gain.
        /// </summary>
        /// 
        public short Gain
        {
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                // Read live from the camera, so it also reflects values set through the setup
                // form.
                return (short)ZALDETIACameraDll2.ZALDETIAGetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_GAIN);
            }
            set
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                // The range check uses GainMin and GainMax, so on USB3 cameras gains above the
                // SDK's LMH limit are rejected. Accepted values are also stored in the settings.
                if (value >= GainMin && value <= GainMax)
                {
                    ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_GAIN, (int)value);
                    Properties.Settings.Default.Gain = value;
                    Properties.Settings.Default.Save();
                }
                else
                {
                    throw new ASCOM.InvalidValueException();
                }
            }
        }

        /// <summary>
        /// Returns the maximum value of Gain.
        /// </summary>
        public short GainMax
        {
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                int min = 0, max = 0;
                int gain_auto_max = -1;
                int offse_auto_max = -1;
                int gain_lmh_auto_max = -1;
                int offse_lmh_auto_max = -1;

                // Takes the gain limit from the control caps. For USB3 cameras it is clipped by
                // the LMH value when the SDK returned one above -1: a caps maximum of 600 with an
                // LMH value of 400 yields 400.
                ZALDETIACameraDll2.ZALDETIAGetGainOffset(CamInfo.CameraID, out gain_auto_max, out offse_auto_max, out gain_lmh_auto_max, out offse_lmh_auto_max);
                getControlRange(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_GAIN, out min, out max);
                if (CamInfo.IsUSB3Camera == ZALDETIA_BOOL.ZALDETIA_TRUE && gain_lmh_auto_max > -1)
                {
                    max = (gain_lmh_auto_max < max) ? gain_lmh_auto_max : max;
                }
                return (short)max;
            }
        }

        /// <summary>
        /// Returns the Minimum value of Gain.
        /// </summary>
        public short GainMin
        {
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                int min, max;
                getControlRange(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_GAIN, out min, out max);
                return (short)min;
            }
        }

        /// <summary>
        /// Returns the Gains supported by the driver
        /// </summary>
        public ArrayList Gains
        {
            get
            {
                // No gain list is offered; gain is set as a number between GainMin and GainMax.
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        /// <summary>
        /// Indicates whether the camera has a mechanical shutter.
        /// </summary>
        public bool HasShutter
        {
            get
            {
                // With no shutter, the Light flag passed to StartExposure is kept only for retries
                // of a failed snap.
                return false;
            }
        }

        /// <summary>
        /// Returns the current heat sink temperature (called "ambient temperature" by some manufacturers) in deg. Celsius.
        /// </summary>
        public double HeatSinkTemperature
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        /// <summary>
        /// Helpers for the crop rectangle computed in ImageArray and ImageArrayVariant.
        /// </summary>
        private int min(int a, int b)
        {
            return (a < b) ? a : b;
        }

        private int max(int a, int b)
        {
            return (a > b) ? a : b;
        }

        /// <summary>
        /// Returns a safearray of 32bit integers containing the pixel values from the last exposure. This call can return either a 2 dimension (monochrome images) or 3 dimension (color images) safearray. The format of the returned array should be be arranged as [x, y] or [x, y, color] with the.
        /// </summary>
        public Object ImageArray
        {
            // Copies the whole camera frame out of ImageBuf, then crops it to the client's
            // requested size. ImageBuf is allocated only by StartExposure, so an exposure must
            // have been started before this is read.
            get
            {
                if (Connected)
                {
                    //transfer buffer data to array
                    int size = width * height;
                    byte[] rawData = null;
                    if (m_ImageType == ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16)
                    {
                        size *= 2;
                    }
                    rawData = new byte[size];
                    Marshal.Copy(ImageBuf, rawData, 0, size);

                    {
                        // The array is indexed [x, y] and sized to the request. Cells outside the
                        // overlap with the camera frame stay 0.
                        int[,] ret = new int[width_Display, height_Display];
                        int datapos = 0;
                        int diff_x = 0, diff_y = 0;

                        // diff_x/diff_y measure how far the requested start lies inside the camera
                        // frame. For a 100-wide request at start 3 on a 132-wide frame whose start
                        // read back as 0, diff_x is 3 and drawwidth = min(0 + 132, 3 + 100) -
                        // max(0, 3) = 100.
                        if (startX_display > StartX)
                        {
                            diff_x = startX_display - StartX;
                        }
                        if (startY_display > StartY)
                        {
                            diff_y = startY_display - StartY;
                        }
                        int drawwidth = min(startx + width, startX_display + width_Display) - max(startx, startX_display);
                        int drawheight = min(starty + height, startY_display + height_Display) - max(starty, startY_display);

                        if (m_ImageType == ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16)
                        {
                            // RAW16 pixels are two bytes, low byte first: bytes 0x34, 0x12 give
                            // 0x1234 = 4660. The row stride is the full camera width, not
                            // drawwidth.
                            datapos = width * diff_y + diff_x;
                            datapos *= 2;
                            for (int i = 0; i < drawheight; i++)
                            {
                                for (int j = 0; j < drawwidth; j++)
                                {
                                    ret[j, i] = (int)(rawData[datapos + j * 2] + (rawData[datapos + j * 2 + 1] << 8));
                                }
                                datapos += width * 2;
                            }
                        }
                        else
                        {
                            // RAW8 uses one byte per pixel with the same full-width row stride.
                            datapos = width * diff_y + diff_x;
                            for (int i = 0; i < drawheight; i++)
                            {
                                for (int j = 0; j < drawwidth; j++)
                                {
                                    ret[j, i] = (int)(rawData[datapos + j]);
                                }
                                datapos += width;
                            }
                        }
                        rawData = null;
                        return ret;
                    }
                }
                throw new ASCOM.NotConnectedException();
            }
        }

        /// <summary>
        /// Same copy and crop as ImageArray, but each pixel is boxed into an object[,]. Cells
        /// outside the overlap stay null rather than 0.
        /// </summary>
        public Object ImageArrayVariant
        {
            get
            {
                if (Connected)
                {
                    //transfer buffer data to array
                    int size = width * height;
                    byte[] rawData = null;
                    if (m_ImageType == ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16)
                    {
                        size *= 2;
                    }
                    rawData = new byte[size];
                    Marshal.Copy(ImageBuf, rawData, 0, size);

                    {
                        object[,] ret = new object[width_Display, height_Display];
                        int datapos = 0;
                        int diff_x = 0, diff_y = 0;
                        if (startX_display > StartX)
                        {
                            diff_x = startX_display - StartX;
                        }
                        if (startY_display > StartY)
                        {
                            diff_y = startY_display - StartY;
                        }
                        int drawwidth = min(startx + width, startX_display + width_Display) - max(startx, startX_display);
                        int drawheight = min(starty + height, startY_display + height_Display) - max(starty, startY_display);

                        if (m_ImageType == ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16)
                        {
                            datapos = width * diff_y + diff_x;
                            datapos *= 2;
                            for (int i = 0; i < drawheight; i++)
                            {
                                for (int j = 0; j < drawwidth; j++)
                                {
                                    ret[j, i] = (rawData[datapos + j * 2] + (rawData[datapos + j * 2 + 1] << 8));
                                }
                                datapos += width * 2;
                            }
                        }
                        else
                        {
                            datapos = width * diff_y + diff_x;
                            for (int i = 0; i < drawheight; i++)
                            {
                                for (int j = 0; j < drawwidth; j++)
                                {
                                    ret[j, i] = (rawData[datapos + j]);
                                }
                                datapos += width;
                            }
                        }
                        rawData = null;
                        return ret;
                    }
                }
                throw new ASCOM.NotConnectedException();
            }
        }

        /// <summary>
        /// Returns a flag showing whether the image is ready to be downloaded from the camera.
        /// </summary>
        public bool ImageReady
        {
            get
            {
                // Expected frame size in bytes: width x height, doubled for RAW16, the same size
                // StartExposure allocated.
                int buffsize = width * height;
                if (m_ImageType == ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16)
                {
                    buffsize *= 2;
                }
                #region add for usb3.0 camera
                // Snap path: a failed status clears the flag and a working status leaves it
                // unchanged. Success downloads the frame once and sets the flag.
                if (bIsUSB3Cam || CamInfo.Name.ToLower().IndexOf("mini") > -1)
                {
                    ZALDETIACameraDll2.ZALDETIAGetExpStatus(CamInfo.CameraID, out SnapStatus);
                    if (SnapStatus == ZALDETIA_EXPOSURE_STATUS.ZALDETIA_EXP_FAILED)
                    {
                        bImageReady = false;
                    }
                    else if (SnapStatus == ZALDETIA_EXPOSURE_STATUS.ZALDETIA_EXP_SUCCESS)
                    {
                        if (bCanReadData)
                        {
                            if (nSupportGPS == 0)
                            {
                                ZALDETIA_ERROR_CODE ret;
                                // Without GPS support the frame is fetched and the SDK result is
                                // only written to the log.
                                ret = ZALDETIACameraDll2.ZALDETIAGetDataAfterExp(CamInfo.CameraID, ImageBuf, buffsize);
                                OutputDbgPrint("ZALDETIAGetDataAfterExp: " + ret.ToString() + "\n");
                            }
                            else
                            {
                                ZALDETIA_ERROR_CODE ret;
                                ret = ZALDETIACameraDll2.ZALDETIAGetDataAfterExp(CamInfo.CameraID, ImageBuf, buffsize);
                                OutputDbgPrint("ZALDETIAGetDataAfterExp: " + ret.ToString() + "\n");
                                if (ret == ZALDETIA_ERROR_CODE.ZALDETIA_SUCCESS)
                                {
                                    // GPS data is requested only after a successful frame
                                    // download. The new start-line and end-line records replace
                                    // the previous ones.
                                    ret = ZALDETIACameraDll2.ASIGPSGetData(CamInfo.CameraID, out m_GPSStartLineData, out m_GPSEndLineData);
                                    OutputDbgPrint("ASIGPSGetData: " + ret.ToString() + "\n");
                                    if (ret == ZALDETIA_ERROR_CODE.ZALDETIA_SUCCESS)
                                    {
                                        ZALDETIA_DATE_TIME startTime = m_GPSStartLineData.Datetime;
                                        ZALDETIA_DATE_TIME endTime = m_GPSEndLineData.Datetime;

                                        // The exposed time strings come from the Unused bytes,
                                        // while the duration is computed from the numeric date
                                        // fields.
                                        m_lastExpStartTime = Encoding.UTF8.GetString(startTime.Unused);
                                        m_endLineGPSTime = Encoding.UTF8.GetString(endTime.Unused);

                                        // DateTime throws ArgumentOutOfRangeException for
                                        // out-of-range fields such as a zero month. Example: a
                                        // start of 12:00:00.100 and an end of 12:00:00.350 give
                                        // 0.25 seconds.
                                        DateTime StartTime = new DateTime(startTime.Year, startTime.Month, startTime.Day, startTime.Hour, startTime.Minute, startTime.Second, startTime.Msecond);
                                        DateTime EndTime = new DateTime(endTime.Year, endTime.Month, endTime.Day, endTime.Hour, endTime.Minute, endTime.Second, endTime.Msecond);
                                        TimeSpan gpsData = EndTime - StartTime;
                                        m_lastExpDurationTime = gpsData.TotalSeconds;

                                        m_bGPSDataReady = true;
                                    }
                                }
                            }
                            // Cleared even when the download failed, so later polls after success
                            // do not fetch again.
                            bCanReadData = false;
                        }
                        OutputDbgPrint("<ASCOM>getImageAfterExp\n");
                        bImageReady = true;
                        // A successful snap resets the failure counter used by CameraState's
                        // retries.
                        m_failedcount = 0;
                    }
                }
                #endregion
                else
                {
                    // Video path: polls CameraState, which reads frames and sets bImageReady,
                    // unless the client already called CameraState since the previous ImageReady.
                    if (!bCamStateCalled)
                    {
                        state = CameraState;
                    }
                }
                bCamStateCalled = false;
                return bImageReady;
            }
        }

        /// <summary>
        /// Returns whether a pulse guide command is in progress.
        /// </summary>
        public bool IsPulseGuiding
        {
            get
            {
                // Logged on every poll.
                OutputDbgPrint("IsPulseGuiding {0}\n", bGuidstate);
                return bGuidstate;
            }
        }

        /// <summary>
        /// Reports the actual exposure duration in seconds (i.e. shutter open time).
        /// </summary>
        public double LastExposureDuration
        {
            get
            {
                // Only GPS cameras support this. The value is the GPS start-to-end line time, not
                // the requested duration, and stays 0 until a GPS read succeeds.
                if (nSupportGPS == 0)
                {
                    throw new ASCOM.PropertyNotImplementedException();
                }
                return m_lastExpDurationTime;
            }
        }

        /// <summary>
        /// Reports the actual exposure start in the FITS-standard CCYY-MM-DDThh:mm:ss[.sss...] format.
        /// </summary>
        public string LastExposureStartTime
        {
            get
            {
                // Returns the start-line time string decoded from the GPS record, without
                // reformatting it.
                if (nSupportGPS == 0)
                {
                    throw new ASCOM.PropertyNotImplementedException();
                }
                return m_lastExpStartTime;
            }
        }

        /// <summary>
        ///  This method gets the camera's maximum ADU value.
        /// </summary>
        public int MaxADU
        {
            get
            {
                // 16-bit formats give 65535; every other format gives 255.
                if (m_ImageType == ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16)
                {
                    return 65535;
                }
                return 255;
            }
        }

        /// <summary>
        /// Returns the maximum allowed binning for the X camera axis
        /// </summary>
        public short MaxBinX
        {
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                // The same limit applies to both axes; MaxBinY returns this value.
                return (short)m_BinMax;
            }
        }

        /// <summary>
        /// Returns the maximum allowed binning for the Y camera axis
        /// </summary>
        public short MaxBinY
        {
            get
            {
                return MaxBinX;
            }
        }

        /// <summary>
        /// Returns the camera model name. This may contain information about operation modes supported by the camera (e.g. USB2.0/USB3.0)
        /// </summary>
        public string Name
        {
            get
            {
                if (Connected)
                {
                    // Model name when connected, the driver description otherwise.
                    return CamInfo.Name;
                }
                else
                {
                    return Description;
                }
            }
        }
        /// <summary>
        /// Sets the X-dimension size of the camera's region of interest (must be a multiple of BinX)
        /// </summary>
        public int NumX
        {
            get
            {
                return width;
            }
            // Sets both the camera width and the requested width. StartExposure then replaces
            // width with the aligned frame width, so NumX can read back larger than set: 100
            // becomes 128 when StartX is a multiple of 4.
            set
            {
                width = value;
                width_Display = value;
            }
        }

        /// <summary>
        /// Sets the Y-dimension size of the camera's region of interest (must be a multiple of BinY).
        /// </summary>
        public int NumY
        {
            get
            {
                return height;
            }
            set
            {
                // Same as NumX: 100 reads back as 128 after an exposure when StartY is even.
                height = value;
                height_Display = value;
            }
        }

        /// <summary>
        /// Returns the percentage of the current operation that is complete.
        /// </summary>
        public short PercentCompleted
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        /// <summary>
        /// Returns the width of the CCD chip pixels in microns.
        /// </summary>
        public double PixelSizeX
        {
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                // PixelSizeY returns the same value, so pixels are reported as square.
                return CamInfo.PixelSize;
            }
        }

        /// <summary>
        /// Returns the height of the CCD chip pixels in microns.
        /// </summary>
        public double PixelSizeY
        {
            get
            {
                return PixelSizeX;
            }
        }

        /// <summary>
        /// Activates the Camera's mount control sytem to instruct the mount to move in a particular direction for a given period of time
        /// </summary>
        public void PulseGuide(GuideDirections Direction, int Duration)
        {
            // Blocks the caller for Duration milliseconds: the guide output is switched on, the
            // thread sleeps, then the output is switched off. An unknown direction makes no SDK
            // call.
            OutputDbgPrint("PulseGuide {0} time {1}ms\n", Direction, Duration);
            bGuidstate = true;
            //Duration unit ms
            switch (Direction)
            {
                case GuideDirections.guideNorth:
                    ZALDETIACameraDll2.ZALDETIAPulseGuideOn(CamInfo.CameraID, ZALDETIA_GUIDE_DIRECTION.ZALDETIA_GUIDE_NORTH);
                    System.Threading.Thread.Sleep(Duration);
                    ZALDETIACameraDll2.ZALDETIAPulseGuideOff(CamInfo.CameraID, ZALDETIA_GUIDE_DIRECTION.ZALDETIA_GUIDE_NORTH);
                    break;
                case GuideDirections.guideSouth:
                    ZALDETIACameraDll2.ZALDETIAPulseGuideOn(CamInfo.CameraID, ZALDETIA_GUIDE_DIRECTION.ZALDETIA_GUIDE_SOUTH);
                    System.Threading.Thread.Sleep(Duration);
                    ZALDETIACameraDll2.ZALDETIAPulseGuideOff(CamInfo.CameraID, ZALDETIA_GUIDE_DIRECTION.ZALDETIA_GUIDE_SOUTH);
                    break;
                case GuideDirections.guideEast:
                    ZALDETIACameraDll2.ZALDETIAPulseGuideOn(CamInfo.CameraID, ZALDETIA_GUIDE_DIRECTION.ZALDETIA_GUIDE_EAST);
                    System.Threading.Thread.Sleep(Duration);
                    ZALDETIACameraDll2.ZALDETIAPulseGuideOff(CamInfo.CameraID, ZALDETIA_GUIDE_DIRECTION.ZALDETIA_GUIDE_EAST);
                    break;
                case GuideDirections.guideWest:
                    ZALDETIACameraDll2.ZALDETIAPulseGuideOn(CamInfo.CameraID, ZALDETIA_GUIDE_DIRECTION.ZALDETIA_GUIDE_WEST);
                    System.Threading.Thread.Sleep(Duration);
                    ZALDETIACameraDll2.ZALDETIAPulseGuideOff(CamInfo.CameraID, ZALDETIA_GUIDE_DIRECTION.ZALDETIA_GUIDE_WEST);
                    break;
            }
            bGuidstate = false;
        }

        /// <summary>
        /// Returns the current camera readout mode as an index into the array ReadoutModes
        /// </summary>
        public short ReadoutMode
        {
            get
            {
                // There is only one readout mode: the getter always gives index 0 and the setter
                // discards its value.
                return 0;
            }
            set
            {
            }
        }

        /// <summary>
        /// Indicates the canera's readout modes
        /// </summary>
        public ArrayList ReadoutModes
        {
            get
            {
                // A single entry, matching the fixed index 0 of ReadoutMode.
                ArrayList list = new ArrayList();
                list.Add("Mode0");
                return list;
            }
        }

        /// <summary>
        /// Returns the name of the sensor used within the camera.
        /// </summary>
        public string SensorName
        {
            get
            {
                return "";
            }
        }

        /// <summary>
        /// Returns the type of sensor used within the camera.
        /// </summary>
        public SensorType SensorType
        {
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                // Any colour camera reports RGGB. The actual pattern is expressed through
                // BayerOffsetX and BayerOffsetY.
                if (CamInfo.IsColorCam == ZALDETIA_BOOL.ZALDETIA_TRUE)
                {
                    return SensorType.RGGB;
                }
                return SensorType.Monochrome;
            }
        }

        /// <summary>
        /// Returns the current camera cooler setpoint in degrees Celsius.
        /// </summary>
        public double SetCCDTemperature
        {
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                // Returns the target temperature control value as is. The setter writes this
                // control with an integer.
                return ZALDETIACameraDll2.ZALDETIAGetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_TARGET_TEMP);
            }
            set
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }

                if (CamInfo.IsCoolerCam == ZALDETIA_BOOL.ZALDETIA_TRUE)
                {
                    // Values outside -40 to 30 throw. Values inside are clamped to the SDK's
                    // target range, so -35 with a minimum of -20 is written as -20. The cast
                    // truncates toward zero, so -10.7 is written as -10.
                    if (value < -40 || value > 30)
                    {
                        throw new ASCOM.InvalidValueException();
                    }
                    int min, max;
                    getControlRange(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_TARGET_TEMP, out min, out max);
                    if (value < min)
                    {
                        value = min;
                    }
                    else if (value > max)
                    {
                        value = max;
                    }

                    ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_TARGET_TEMP, (int)value);
                }
                else
                {
                    throw new ASCOM.PropertyNotImplementedException();
                }
            }
        }

        /// <summary>
        /// Starts an exposure.
        /// </summary>
        public void StartExposure(double Duration, bool Light)
        {
            // Fails before anything else when not connected.
            CheckConnected("startExposure!");
            // Cleared before validation, so even a rejected call leaves ImageReady false.
            bImageReady = false;
            
            if (Duration < 0.0)
            {
                throw new ASCOM.InvalidValueException();
            }

            m_exp = Duration;
            m_light = Light;
            // Converts seconds to microseconds: 0.5 becomes 500000. The cast to int limits the
            // value to about 2147 seconds.
            int iExposure = (int)(Duration * 1000 * 1000);
            int min, max;
            getControlRange(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_EXPOSURE, out min, out max);
            // The limit is the control maximum in whole seconds, from integer division. With a
            // maximum of 2000000000 microseconds, 2000 s is allowed and 2000.5 s is rejected after
            // a message box.
            if (Duration > max / 1000 / 1000)
            {
                string msg = string.Format("Please input Exposure Duration between 0 and {0}s, and restart exposure!", max / 1000 / 1000);
                MessageBox.Show(msg, "error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                throw new ASCOM.InvalidValueException();
            }
            // Shorter exposures are raised to the control minimum instead of being rejected.
            if (iExposure < min)
            {
                iExposure = min;
            }
            if (BinX != BinY)
            {
                throw new ASCOM.InvalidOperationException();
            }
            OutputDbgPrint("width {0}, height {1}\n", width, height);
            
            int current_start_x,current_start_y, bin;
            ZALDETIA_IMG_TYPE imgtype;
            int binWidth, binHeight, defaultbinWidth;

            // Checks the request against the sensor in unbinned pixels: StartX 100 with width 1000
            // at bin 2 needs 2200 pixels. Here width is still the camera frame width from before
            // this call.
            if (StartX * BinX + width * BinX > CameraXSize || StartY * BinY + height * BinY > CameraYSize)
            {
                throw new ASCOM.InvalidValueException();
            }

            // GetROIFormat fills width, height, bin and type in that order, so current_start_x and
            // current_start_y hold the current frame width and height here.
            ZALDETIACameraDll2.ZALDETIAGetROIFormat(CamInfo.CameraID, out current_start_x, out current_start_y, out bin, out imgtype);

            //suport FPGA bin mode
            defaultbinWidth = 1;
            // When the slot after the bin list's terminating zero is non-zero, the maximum binned
            // size is the sensor size divided by the bin, rounded down to a multiple of 8 in width
            // and of 2 in height: 4144 / 2 gives 2072.
            if (CamInfo.SupportedBins[m_binLastIndex + 1] != 0)
            {
                binWidth = CamInfo.MaxWidth / BinX / 8 * 8;
                binHeight = CamInfo.MaxHeight / BinY / 2 * 2;
                OutputDbgPrint("<ASCOM>FPGA bin\n");
            }
            else
            {
                // Otherwise, the binned width steps down until width x bin is a multiple of 8, and
                // the height until height x bin is even. For a 1937 x 1097 sensor at bin 3 this
                // gives 640 x 364.
                int tempWidth = CamInfo.MaxWidth / BinX;
                for (; tempWidth > 0; tempWidth--)
                {
                    if (tempWidth * BinX % 8 == 0)
                    {
                        break;
                    }
                }
                binWidth = tempWidth;

                int tempHeight = CamInfo.MaxHeight / BinY;
                for (; tempHeight > 0; tempHeight--)
                {
                    if (tempHeight * BinY % 2 == 0)
                    {
                        break;
                    }
                }
                binHeight = tempHeight;

                OutputDbgPrint("not FPGA bin\n");
            }
            // A bin change is applied at the maximum binned size, with StopExposure run before the
            // format is rewritten.
            if (bin != BinX)
            {
                StopExposure();
                ZALDETIACameraDll2.ZALDETIASetROIFormat(CamInfo.CameraID, binWidth, binHeight, BinX, m_ImageType);
            }

            //计算合理的subframe大小
            if (width_Display < 128)
                width = (startX_display % 4 == 0 ? 0 : 4) + 128;
            else
            {
                // A request under 128 wide becomes 128, or 132 when StartX is not a multiple of 4.
                // A wider request gets the same padding of 4 and is then raised to the next
                // multiple of 8 below binWidth: 1000 at start 6 becomes 1004 and then 1008.
                // defaultbinWidth is 1, so the multiplication does not change the test.
                width = (startX_display % 4 == 0 ? 0 : 4) + width_Display;
                int tempLocalWidth = width;
                for (; tempLocalWidth < binWidth; tempLocalWidth++)
                {
                    if (tempLocalWidth * defaultbinWidth % 8 == 0)
                    {
                        width = tempLocalWidth;
                        break;
                    }
                }
            }

            if (height_Display < 128)
                height = (startY_display % 2 == 0 ? 0 : 2) + 128;
            else
            {
                // Heights follow the same rule with 2. A request under 128 gives 128, or 130 for
                // an odd start. Otherwise the height, plus 2 for an odd start, is raised to the
                // next even value: 601 at start 0 becomes 602.
                height = (startY_display % 2 == 0 ? 0 : 2) + height_Display;
                int tempLocalHeight = height;
                for (; tempLocalHeight < binHeight; tempLocalHeight++)
                {
                    if (tempLocalHeight * defaultbinWidth % 2 == 0)
                    {
                        height = tempLocalHeight;
                        break;
                    }
                }
            }

            // Both sizes are then capped at the maximum binned size. This also covers the case
            // where the search found no aligned value below it.
            if (width > binWidth)
            {
                width = binWidth;
            }
            if (height > binHeight)
            {
                height = binHeight;
            }

            // The format is rewritten only when size or type changed, with capture stopped first.
            if (width != current_start_x || height != current_start_y || imgtype != m_ImageType)
            {
                StopExposure();
                ZALDETIACameraDll2.ZALDETIASetROIFormat(CamInfo.CameraID, width, height, BinX, m_ImageType);
            }
            // The start position is compared with the camera's and written only when it differs.
            ZALDETIACameraDll2.ZALDETIAGetStartPos(CamInfo.CameraID, out current_start_x, out current_start_y);
            if (StartX != current_start_x || StartY != current_start_y)
            {
                ZALDETIACameraDll2.ZALDETIASetStartPos(CamInfo.CameraID, StartX, StartY);
            }
            // Reads back the format, bin and start the camera accepted. From here on, StartX and
            // StartY return the camera's start, not the request.
            ZALDETIACameraDll2.ZALDETIAGetROIFormat(CamInfo.CameraID, out width, out height, out bin, out m_ImageType);
            BinY = BinX = (short)bin;
            ZALDETIACameraDll2.ZALDETIAGetStartPos(CamInfo.CameraID, out startx, out starty);

            // The same sensor bound is checked again on the values the camera accepted.
            if (StartX * BinX + width * BinX > CameraXSize || StartY * BinY + height * BinY > CameraYSize)
            {
                throw new ASCOM.InvalidValueException();
            }
            
            // Buffer bytes for the frame: 1008 x 602 at RAW16 needs 1213632.
            int buffsize = width * height;
            int maxbuffsize = CameraXSize * CameraYSize;
            if (m_ImageType == ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16)
            {
                buffsize *= 2;
                maxbuffsize *= 2;
            }

            // The buffer is allocated on first use and replaced only when too small. It is kept
            // across exposures and freed on disconnect.
            if (ImageBuf == IntPtr.Zero)
            {

                ImageBuf = Marshal.AllocCoTaskMem(buffsize);
                ul_buffLen = buffsize;
            }
            else if (ul_buffLen < buffsize)
            {
                Marshal.FreeCoTaskMem(ImageBuf);
                ImageBuf = Marshal.AllocCoTaskMem(buffsize);
                ul_buffLen = buffsize;
            }

            OutputDbgPrint("Start Exp:{0} start ({1} {2}) WH ({3} {4})\n", Duration, StartX, StartY, width, height);
            // The exposure time is written only when it changed. A change marks the next video
            // frame as one to discard.
            if (iExposure != ZALDETIACameraDll2.ZALDETIAGetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_EXPOSURE))
            {
                ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_EXPOSURE, iExposure);
                bFirstFrame = true;
            }
            // The snap path starts a single exposure. The video path starts streaming and reads
            // two frames right away.
            if (bIsUSB3Cam || CamInfo.Name.ToLower().IndexOf("mini") > -1)
            {
                ZALDETIACameraDll2.ZALDETIAStartExposure(CamInfo.CameraID, ZALDETIA_BOOL.ZALDETIA_FALSE);
            }
            else
            {
                ZALDETIACameraDll2.ZALDETIAStartVideoCapture(CamInfo.CameraID);
                //re-order of params is important for snap wp
                ZALDETIACameraDll2.ZALDETIAGetVideoData(CamInfo.CameraID, ImageBuf, buffsize, 0);
                ZALDETIACameraDll2.ZALDETIAGetVideoData(CamInfo.CameraID, ImageBuf, buffsize, 0);
            }
            // Lets ImageReady download the snap data once. Marks both state fields as exposing, so
            // CameraState polls the camera.
            bCanReadData = true;
            state = CameraStates.cameraExposing;
            stateSKY = CameraStates.cameraExposing;
        }

        /// <summary>
        /// Returns the X offset of the Region of Interest
        /// </summary>
        public int StartX
        {
            get
            {
                return startx;
            }
            set
            {
                // Both the camera start and the requested start take the value. StartExposure
                // sends it to the camera, then overwrites startx with the position the camera
                // reports.
                startx = value;
                startX_display = value;
            }
        }

        /// <summary>
        /// Returns the Y offset of the Region of Interest 
        /// </summary>
        public int StartY
        {
            get
            {
                return starty;
            }
            set
            {
                // Same as StartX, for the vertical axis.
                starty = value;
                startY_display = value;
            }
        }

        /// <summary>
        /// Stops the current exposure, if any.
        /// </summary>
        public void StopExposure()
        {
            // Throws when not connected. Stops capture with the API of the current path, resets
            // the retry counter and marks state idle. bImageReady and stateSKY are left as they
            // are.
            CheckConnected("stop exposure");
            OutputDbgPrint("stop exposure\n");
            if (bIsUSB3Cam || CamInfo.Name.ToLower().IndexOf("mini") > -1)
            {
                ZALDETIACameraDll2.ZALDETIAStopExposure(CamInfo.CameraID);
            }
            else
            {
                ZALDETIACameraDll2.ZALDETIAStopVideoCapture(CamInfo.CameraID);
            }
            m_failedcount = 0;
            state = CameraStates.cameraIdle;
        }

        /// <summary>
        /// Sets the current value of Offset.
        /// </summary>
        public int Offset
        {
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                // A saved offset of -1 means no fixed value, so the SDK's fourth LMH output is
                // returned instead. Otherwise the saved setting is returned, not a value read from
                // the camera.
                if (-1 == Properties.Settings.Default.Offset)
                {
                    int gain_auto = 0;
                    int offse_auto = 0;
                    int gain_lmh_auto = 0;
                    int offse_lmh_auto = 0;
                    ZALDETIACameraDll2.ZALDETIAGetLMHGainOffset(CamInfo.CameraID, out gain_auto, out offse_auto, out gain_lmh_auto, out offse_lmh_auto);
                    return offse_lmh_auto;
                }
                return Properties.Settings.Default.Offset;
            }
            set
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                // The valid range comes from OffsetMin and OffsetMax. Accepted values go to the
                // brightness control and are saved in the settings.
                if (value >= OffsetMin && value <= OffsetMax)
                {
                    ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_BRIGHTNESS, (int)value);
                    Properties.Settings.Default.Offset = value;
                    Properties.Settings.Default.Save();
                }
                else
                {
                    throw new ASCOM.InvalidValueException();
                }
            }
        }

        /// <summary>
        /// Returns the maximum value of Offset.
        /// </summary>
        public int OffsetMax
        {
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                int min, max;
                int gain_auto_max = -1;
                int offse_auto_max = -1;
                int gain_lmh_auto_max = -1;
                int offse_lmh_auto_max = -1;

                // Same clipping as GainMax, using the LMH offset value: a caps maximum of 100 with
                // an LMH value of 50 gives 50.
                ZALDETIACameraDll2.ZALDETIAGetGainOffset(CamInfo.CameraID, out gain_auto_max, out offse_auto_max, out gain_lmh_auto_max, out offse_lmh_auto_max);
                getControlRange(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_BRIGHTNESS, out min, out max);
                if (CamInfo.IsUSB3Camera == ZALDETIA_BOOL.ZALDETIA_TRUE && offse_lmh_auto_max > -1)
                {
                    max = (offse_lmh_auto_max < max) ? offse_lmh_auto_max : max;
                }
                return max;
            }
        }

        /// <summary>
        /// Returns the Minimum value of Offset.
        /// </summary>
        public int OffsetMin
        {
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                int min, max;
                getControlRange(CamInfo.CameraID, ZALDETIA_CONTROL_TYPE.ZALDETIA_BRIGHTNESS, out min, out max);
                // The brightness control is what the driver treats as offset, so its caps give the
                // minimum.
                return min;
            }
        }

        /// <summary>
        /// Returns the offsets supported by the driver.
        /// </summary>
        public ArrayList Offsets
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        /// <summary>
        /// Sets or returns the exposure time of each sub-frame (in seconds) when taking a sub-sampled exposure
        /// </summary>
        public double SubExposureDuration
        {
            get
            {
                // Not supported; both accessors throw.
                throw new ASCOM.PropertyNotImplementedException();
            }
            set
            {
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        #endregion

    }
}
