/*
 * Drives the camera setup dialog in one of two modes, chosen by whether the driver's Camera object
 * is already connected; comboBox_Cameras.Enabled records the mode for every handler. When not
 * connected, the dialog lists cameras from the SDK, opens whichever one is selected, fills the
 * controls from the device and then from the ASCOM Profile, and closes that camera again in
 * FormClosing. When connected, the list holds the driver's single camera, the controls show its
 * live state, and each slider, box or combo change is sent to the camera at once through
 * POASetConfig. In both modes the OK button writes the chosen values to the application settings
 * and to the Profile, under a subkey named after the camera model. Gain and offset are linked to a
 * preset combo, and each track bar is mirrored by a numeric box.
 */
using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.MelreLia;
using ASCOM.MelreLia.Properties;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;
using POA.PlayerOneSDK;
using static POA.PlayerOneSDK.PlayerOneCameraDLL;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.MelreLia
{
	[ComVisible(false)]					// Form not registered for COM!
	public partial class SetupDialogForm : Form
	{
		TraceLogger tl; // Holder for a reference to the driver's trace logger

		/// <summary>
		/// The driver's Camera object: it supplies the connection state, the properties of the
		/// connected camera, the version shown in the title, the GetConfigRange call and logging.
		/// </summary>
		Camera playerOneCamera;
        /// <summary>
        /// Lower-cased UI culture name, for example "zh-CN" becomes "zh-cn", so the Chinese checks
        /// in InitUI and the message boxes can use one exact string comparison.
        /// </summary>
        string strLang = CultureInfo.CurrentUICulture.Name.ToLower();

        /// <summary>
        /// Kept parallel to comboBox_Cameras.Items: entry i describes combo item i. Every handler
        /// indexes it with comboBox_Cameras.SelectedIndex, so both lists must be added to, replaced
        /// and cleared together.
        /// </summary>
        private List<POACameraProperties> camPropList = new List<POACameraProperties>();
        /// <summary>
        /// ID of the camera the dialog last dealt with, or -1.
        /// comboBox_Cameras_SelectedValueChanged returns early when the new selection has this ID,
        /// and FormClosing closes a camera only when it is above -1.
        /// </summary>
        private int previousCameraID = -1;

        /// <summary>
        /// The SDK's preset gain and offset pairs, filled by POAGetGainsAndOffsets in
        /// RefreshCurrentCameraInfo. Preset matching compares the gain and offset controls against
        /// them pair by pair: HighestDR with index 0, HCG with index 1, Standard/UnityGain with
        /// index 2 and LowestRN with index 3.
        /// </summary>
        private int gainHighestDR;
        private int offsetHighestDR = -1;
        private int gainHCG;
        private int offsetHCGain = -1;
        private int gainStandard;
        private int offsetUnityGain = -1;
        private int gainLowestRN;
        private int offsetLowestRN = -1;

        // only do some operations after finished construct
        private bool isFinishedConstruct = false;

        /// <summary>
        /// English UI text, the default. InitUI replaces these strings for a zh-cn culture before
        /// any of them reach a control, so they must be set at field initialisation, ahead of the
        /// constructor body.
        /// </summary>
        string strHost = "Connection: ";
        string strTemp = "Temp: ";
        string strCameraShow = "Camera:";
        string strSNShow = "SN:";
        string strCustomIDShow = "Custom ID";
        string strBitDepthShow = "Bit Depth:";
        string strResolutionShow = "Resolution: ";
        string strBayerPatternShow = "Bayer Pattern: ";
        string strSettingsShow = "Settings";
        string strCoolerSettingsShow = "Cooler";
        string strPresettingsShow = "Presettings:";
        string strLensHeaterShow = "Lens Heater On";
        string strGainShow = "Gain:";
        string strOffsetShow = "Offset:";
        string strUSBBandwidthShow = "USB BW (%):";
        string strOKShow = "OK";
        string strCancelShow = "Cancel";

        /// <summary>
        /// Names of the preset combo items, added in this order so that indices 0 to 4 line up with
        /// the branches in comboBox_PreSettings_SelectedValueChanged and AdjustPresettingIndex.
        /// strManually is index 4.
        /// </summary>
        string strZeroGain = "Zero Gain";
        string strLowGain = "Low Gain(Open HCG Mode)";
        string strStandardGain = "Standard Gain";
        string strHAGain = "Highest Analog Gain";
        string strManually = "Manually";

        string strBinSum = "Pixels Bin Sum";
        string strSensorMode = "Sensor Mode:";

        /// <summary>
        /// Tooltip texts for the preset combo, the USB bandwidth controls, the bin-sum box and the
        /// sensor-mode combo, swapped in as the selection changes.
        /// </summary>
        string strZeroGainTip = "Set Gain to 0 for getting highest dynamic range";
        string strLowGainTip = " High Conversion Gain: can get a better SNR, compared to the Gain of Ramp ADC, HCGain of some cameras is 0";
        string strStandardGainTip = "Sensor output at 1e/ADU, standard gain of some cameras is 0";
        string strHAGainTip = "Suitable for Lucky Imaging";
        string strUsbBandwidthTip = "USB Bandwidth limit, When get the image failed, please try reducing the USB bandwidth";
        string strBinSumTip = "Check this for taking the sum of pixels after binning, default is average";
        string strSenModeTip = "Changing this will interrupt exposure, please stop exposure before changing";

        string strIsCoolCameraTip = "This camera is not Cooled Camera!";
        string strCoolerPowerShow = "Cooler Power: ";
        string strCoolerOnShow = "Cooler: ON";
        string strCoolerOffShow = "Cooler: OFF";
        string strTargetTempShow = "Target Temp: ";
        string strFanPowerShow = "Fan Power(%):";
        string strLensHeaterOnShow = "Lens Heater On";
        string strHeaterPowerShow = "Anti-dew Power(%):";

        /// <summary>
        /// Builds the controls, localises them, then fills the camera list. isFinishedConstruct
        /// stays false until the end, so the numeric-box handlers ignore the values that the first
        /// refresh writes into them.
        /// </summary>
        public SetupDialogForm(Camera cameraObj, TraceLogger tlDriver)
		{
            isFinishedConstruct = false;
            // Must run before InitUI and RefreshCurrentCameraInfo, because both write to controls
            // created here.
            InitializeComponent();
            tl = tlDriver;
            playerOneCamera = cameraObj;
            // The temperature timer stays off until RefreshCurrentCameraInfo has a selected camera
            // to read from. With no camera found it never starts.
            timerTemp.Enabled = false;
            // Appends " V" and the driver version to the title set in InitializeComponent.
            this.Text = this.Text + " V" + cameraObj.DriverVersion;

            // Localises the strings before RefreshCurrentCameraInfo, which joins them with values
            // from the camera.
            InitUI();

            this.comboBox_Cameras.Items.Clear();
            camPropList.Clear();
            // Connected mode: the only choice offered is the camera the driver already holds.
            if (cameraObj.Connected)
            {
                // A disabled camera combo is the flag every handler tests: disabled means
                // connected and live, so changes go straight to the device.
                comboBox_Cameras.Enabled = false;
                // Set before SelectedIndex, because that assignment raises SelectedValueChanged.
                // The handler then sees the same ID and returns without opening the camera a
                // second time, and the refresh is done explicitly on the next lines.
                previousCameraID = cameraObj.CameraProp.cameraID;
                camPropList.Add(cameraObj.CameraProp);
                this.comboBox_Cameras.Items.Add(cameraObj.CameraProp.cameraModelName);
                comboBox_Cameras.SelectedIndex = 0;
                RefreshCurrentCameraInfo();
            }
            else
            {
                // Not-connected mode: every camera the SDK reports is queried, and cameras whose
                // properties cannot be read are logged and left out.
                int camCount = PlayerOneCameraDLL.POAGetCameraCount();
                int index_Select = 0;
                for (int i = 0; i < camCount; i++)
                {
                    POACameraProperties camPro = new POACameraProperties();
                    POAErrors er = PlayerOneCameraDLL.POAGetCameraProperties(i, out camPro);
                    if (er != POAErrors.POA_OK)
                    {
                        cameraObj.LogMessage("SetupDialogForm Constructor", "Get camera properties failed, index: {0}, error code: {1}", i, PlayerOneCameraDLL.POAGetErrorString(er));
                        // The skipped camera adds nothing to either list, so combo indices can
                        // differ from SDK indices. The cameraID stored in each properties entry is
                        // what later calls use.
                        continue;
                    }
                    // Preselects the camera whose serial matches the one saved by the last OK. If
                    // several match, the last one wins; if none matches, the first camera listed
                    // is used.
                    if (camPro.SN == Properties.Settings.Default.SN)
                    {
                        index_Select = camPropList.Count;
                    }
                    this.comboBox_Cameras.Items.Add(camPro.cameraModelName);
                    camPropList.Add(camPro);
                }
                // With no cameras, SelectedIndex stays -1 and the other controls keep their
                // designer values. Of the handlers, only cmdOK_Click checks for -1 before indexing
                // camPropList.
                if (camPropList.Count > 0)
                {
                    // Raises comboBox_Cameras_SelectedValueChanged. previousCameraID is still -1,
                    // so that handler opens the camera and calls RefreshCurrentCameraInfo.
                    comboBox_Cameras.SelectedIndex = index_Select;
                }
            }
            // From here on, a change to a numeric box re-evaluates the preset combo and, in
            // connected mode, is sent to the camera.
            isFinishedConstruct = true;
        }

        /// <summary>
        /// The designer gives this button DialogResult.OK, so the form closes with OK after this
        /// handler returns, whether or not it saved anything.
        /// </summary>
        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            // Nothing is saved when no camera is selected, for example when the SDK found none.
            if (comboBox_Cameras.SelectedIndex < 0)
                return;

            //
            // Persist new values of user settings to the app's user settings store. 
            //
            Settings.Default.CameraName = this.camPropList[comboBox_Cameras.SelectedIndex].cameraModelName;
            // The ID, serial and name of the chosen camera are saved. The constructor matches on
            // the saved serial to preselect it next time.
            Settings.Default.SelectedCameraID = this.camPropList[comboBox_Cameras.SelectedIndex].cameraID;
            Settings.Default.SN = this.camPropList[comboBox_Cameras.SelectedIndex].SN;
            // Values are taken from the track bars. The numeric boxes are kept in step with them
            // by the Scroll and ValueChanged handlers.
            Settings.Default.Gain = (int)this.trackBar_gain.Value;                      // Gain
            Settings.Default.Offset = (int)this.track_offset.Value;                        // Offset
            Settings.Default.USBBandwidth = (int)this.track_usbBandwidth.Value;    // USB Bandwidth
            Settings.Default.ImageFormat = comboBox_imgFormat.SelectedIndex;			// Image format
            Settings.Default.PixelsBinSum = checkBox_BinSum.Checked;


            // The sensor-mode count is read again from the SDK. The mode index is saved only for
            // cameras that have modes, so a camera without modes leaves the earlier value
            // unchanged.
            int sensorModeCount = 0;
            PlayerOneCameraDLL.POAGetSensorModeCount(this.camPropList[comboBox_Cameras.SelectedIndex].cameraID, out sensorModeCount);
            if (sensorModeCount > 0)
            {
                Settings.Default.SensorModeIndex = comboBox_SenMode.SelectedIndex;
            }
            // Fan and heater power are saved only for cameras with a cooler. For others the cooler
            // controls are disabled and hold defaults.
            if (camPropList[comboBox_Cameras.SelectedIndex].isHasCooler == POABool.POA_TRUE)
            {
                Settings.Default.FanPower = (int)trackBar_FanPower.Value;
                Settings.Default.HeaterPower = (int)trackBar_HeaterPower.Value;
            }
            // Saves the application user settings before the Profile writes below.
            Settings.Default.Save();

            // The Profile values are stored per camera model: the model name is the subkey, and
            // RefreshCurrentCameraInfo reads the same keys back as defaults when the dialog is
            // next opened unconnected.
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Camera";
                // The index of the bit-depth combo is stored, not a format code, so it only means
                // something against the RAW8/RAW16 item order built in RefreshCurrentCameraInfo.
                driverProfile.WriteValue(Camera.driverID, Camera.strImgFmtKey, this.comboBox_imgFormat.SelectedIndex.ToString(), this.camPropList[comboBox_Cameras.SelectedIndex].cameraModelName);
                driverProfile.WriteValue(Camera.driverID, Camera.strGainKey, this.trackBar_gain.Value.ToString(), this.camPropList[comboBox_Cameras.SelectedIndex].cameraModelName);
                driverProfile.WriteValue(Camera.driverID, Camera.strOffsetKey, this.track_offset.Value.ToString(), this.camPropList[comboBox_Cameras.SelectedIndex].cameraModelName);
                driverProfile.WriteValue(Camera.driverID, Camera.strUsbBandwidthKey, this.track_usbBandwidth.Value.ToString(), this.camPropList[comboBox_Cameras.SelectedIndex].cameraModelName);
                driverProfile.WriteValue(Camera.driverID, Camera.strPixBinSumKey, this.checkBox_BinSum.Checked.ToString(), this.camPropList[comboBox_Cameras.SelectedIndex].cameraModelName);

                if (camPropList[comboBox_Cameras.SelectedIndex].isHasCooler == POABool.POA_TRUE)
                {
                    driverProfile.WriteValue(Camera.driverID, Camera.strFanPowerKey, trackBar_FanPower.Value.ToString(), this.camPropList[comboBox_Cameras.SelectedIndex].cameraModelName);
                    driverProfile.WriteValue(Camera.driverID, Camera.strHeaterPowerKey, trackBar_HeaterPower.Value.ToString(), this.camPropList[comboBox_Cameras.SelectedIndex].cameraModelName);
                }
                if (sensorModeCount > 0)
                {
                    driverProfile.WriteValue(Camera.driverID, Camera.strSensorModeIndexKey, comboBox_SenMode.SelectedIndex.ToString(), this.camPropList[comboBox_Cameras.SelectedIndex].cameraModelName);
                }
            }

            // Hands the selected combo text, the camera model name, to the driver through the
            // static Camera.comPort field.
            Camera.comPort = (string)this.comboBox_Cameras.SelectedItem;
        }

        /// <summary>
        /// The button already carries DialogResult.Cancel. Close() also ends the dialog, and
        /// FormClosing then runs its cleanup.
        /// </summary>
        private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
		{
			Close();
		}

		/// <summary>
		/// Opens the vendor site in the default browser when the logo is clicked or double-clicked.
		/// A zh-cn culture gets a different site than all others.
		/// </summary>
		private void BrowseToAscom(object sender, EventArgs e) // Click on ASCOM logo event handler
		{
            string siteUrl;
            if (strLang == "zh-cn")
            {
                siteUrl = "http://cn.stellar-optics.example/";
            }
            else
            {
                siteUrl = "http://stellar-optics.example";
            }

            try
			{
				System.Diagnostics.Process.Start(siteUrl);
			}
			catch (System.ComponentModel.Win32Exception noBrowser)
			{
				// Of the Win32Exception errors, only this error code shows a message. Any other
				// one is swallowed without feedback.
				if (noBrowser.ErrorCode == -2147467259)
					MessageBox.Show(noBrowser.Message);
			}
			catch (System.Exception other)
			{
				MessageBox.Show(other.Message);
			}
		}

        /// <summary>
        /// Replaces the English strings with Chinese ones for a zh-cn culture, then writes the
        /// result into the static labels. The labels filled by RefreshCurrentCameraInfo get
        /// placeholder text here.
        /// </summary>
        private void InitUI()
        {
            if (strLang == "zh-cn")
            {
                strHost = "连接方式: ";
                strTemp = "温度: ";
                strCameraShow = "可用相机:";
                strSNShow = "序列号:";
                strCustomIDShow = "自定义名称";
                strBitDepthShow = "图像位深:";
                strResolutionShow = "分辨率: ";
                strBayerPatternShow = "拜耳矩阵: ";
                strSettingsShow = "相机设置";
                strCoolerSettingsShow = "制冷设置";
                strPresettingsShow = "预设值:";
                strLensHeaterShow = "玻璃窗加热";
                strGainShow = "增益:";
                strOffsetShow = "偏移:";
                strUSBBandwidthShow = "USB带宽 (%):";
                strOKShow = "确定";
                strCancelShow = "取消";

                strZeroGain = "0 增益";
                strLowGain = "低增益(HCG开启)";
                strStandardGain = "标准增益";
                strHAGain = "最大模拟增益";
                strManually = "手动";

                strBinSum = "像素合并(bin)取和";
                strSensorMode = "传感器模式:";

                strZeroGainTip = "把增益设置为0以获得最高的动态范围";
                strLowGainTip = "HCG模式: 相比RAMP ADC的增益，有更好的信噪比, 某些相机的此值为0";
                strStandardGainTip = "芯片电子增益1e/ADU,ADC最大分辨率, 某些相机的此值为0";
                strHAGainTip = "适合拍摄短曝光目标细节";
                strUsbBandwidthTip = "USB带宽限制，当获取图像失败时，请尝试调小USB带宽";
                strBinSumTip = "勾选后使能bin像素之后取和，默认是平均值";
                strSenModeTip = "更改此项将中断曝光，所以更改之前请停止曝光";

                strIsCoolCameraTip = "此相机不是制冷相机！";
                strCoolerPowerShow = "制冷功率: ";
                strCoolerOnShow = "制冷: 已开启";
                strCoolerOffShow = "制冷: 已关闭";
                strTargetTempShow = "目标温度: ";
                strFanPowerShow = "风扇功率(%):";
                strLensHeaterOnShow = "开启玻璃窗加热";
                strHeaterPowerShow = "除雾功率(%):";
            }

            // This part runs for every culture, so the English defaults from the field
            // initialisers reach the controls as well.
            this.label_cameras.Text = strCameraShow;
            this.label_SNShow.Text = strSNShow;
            this.label_imgFormat.Text = strBitDepthShow;
            this.button_customID.Text = strCustomIDShow;
            // Placeholders shown until RefreshCurrentCameraInfo writes the real connection type
            // and temperature. With no camera they stay as they are.
            this.label_USBHost.Text = strHost + "USBx.0";
            this.label_T.Text = strTemp + "x.x C";

            this.tabPage_Settings.Text = strSettingsShow;
            this.tabPage_Cooler.Text = strCoolerSettingsShow;
 
            this.label_preset.Text = strPresettingsShow;
            this.label_gain.Text = strGainShow;
            this.label_offset.Text = strOffsetShow;
            this.label_usbBandwidth.Text = strUSBBandwidthShow;
            this.cmdOK.Text = strOKShow;
            this.cmdCancel.Text = strCancelShow;

            this.label_SenMode.Text = strSensorMode;
            this.checkBox_BinSum.Text = strBinSum;

            this.label_IsCoolCameraTip.Text = strIsCoolCameraTip;
            this.label_CoolerPower.Text = strCoolerPowerShow + "0%";
            // Only the prefix is shown until a cooled camera is refreshed, which appends the
            // target temperature.
            this.label_TargetTemp.Text = strTargetTempShow;
            this.label_FanPower.Text = strFanPowerShow;
            this.label_HeaterPower.Text = strHeaterPowerShow;
            this.label_CoolerState.Text = strCoolerOffShow;

            // Fixed tooltips. The tooltips for the preset and sensor-mode combos depend on the
            // selection and are set in the refresh and change handlers.
            this.toolTip2.SetToolTip(this.track_usbBandwidth, strUsbBandwidthTip);
            this.toolTip2.SetToolTip(this.numericUpDown_usbBandwidth, strUsbBandwidthTip);
            this.toolTip3.SetToolTip(this.checkBox_BinSum, strBinSumTip);
        }

        /// <summary>
        /// Fills every camera-dependent control for the selected camera, then puts profile values
        /// on top in unconnected mode. It needs a valid SelectedIndex, and in unconnected mode a
        /// camera already opened by comboBox_Cameras_SelectedValueChanged. It also reloads the
        /// preset pairs and track-bar ranges that the other handlers rely on.
        /// </summary>
        private void RefreshCurrentCameraInfo()
        {
            label_SN.Text = this.camPropList[comboBox_Cameras.SelectedIndex].SN;
            // The connection label comes from the properties snapshot: USB3.0 when isUSB3Speed is
            // POA_TRUE, USB2.0 otherwise.
            string strUsbSpeed = camPropList[comboBox_Cameras.SelectedIndex].isUSB3Speed == POABool.POA_TRUE ? "USB3.0" : "USB2.0";
            label_USBHost.Text = strHost + strUsbSpeed;

            double value;
            bool isAuto;

            POAImgFormat img_format;


            // Unconnected mode reads the sensor temperature through POAGetSenTEMP. Connected mode
            // reads the POA_TEMPERATURE config of the open camera. timerTemp_Tick makes the same
            // choice.
            if (comboBox_Cameras.Enabled)
            {
                float temprature = 0;
                PlayerOneCameraDLL.POAGetSenTEMP(camPropList[comboBox_Cameras.SelectedIndex].cameraID, out temprature);
                value = temprature;
            }
            else
            {
                PlayerOneCameraDLL.POAGetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_TEMPERATURE, out value, out isAuto);
            }

            // Rounds to one decimal, so -9.96 is shown as "Temp: -10.0 C".
            label_T.Text = strTemp + String.Format("{0:0.0} C", value);
            // Starts polling. The designer sets a 2000 ms interval, so the temperature refreshes
            // about every two seconds until the camera changes or the form closes.
            timerTemp.Enabled = true;

            // Shown as width*height from the properties, for example "Resolution: 4656*3520".
            label_Resolution.Text = strResolutionShow + String.Format("{0}*{1}", camPropList[comboBox_Cameras.SelectedIndex].maxWidth, camPropList[comboBox_Cameras.SelectedIndex].maxHeight);
            label_bayerPattern.Text = strBayerPatternShow + BayerPatternToString(camPropList[comboBox_Cameras.SelectedIndex].bayerPattern);

            // The camera's current format is read so that connected mode can show what is active.
            PlayerOneCameraDLL.POAGetImageFormat(camPropList[comboBox_Cameras.SelectedIndex].cameraID, out img_format);

            this.comboBox_imgFormat.Items.Clear();
            byte index_select = 0;
            byte index_select16 = 0;
            // imgFormats ends with POA_END, and the loop stops there. index_select is the array
            // position of the current format, and index_select16 is the position of RAW16. For
            // {RAW8, RAW16, END} with RAW8 active, they are 0 and 1.
            for (int i = 0; camPropList[comboBox_Cameras.SelectedIndex].imgFormats[i] != POAImgFormat.POA_END; i++)
            {
                if (img_format == camPropList[comboBox_Cameras.SelectedIndex].imgFormats[i])
                {
                    index_select = (byte)i;
                }
                switch (camPropList[comboBox_Cameras.SelectedIndex].imgFormats[i])
                {
                    case POAImgFormat.POA_RAW8:
                        this.comboBox_imgFormat.Items.Add("RAW8");
                        break;
                    case POAImgFormat.POA_RAW16:
                        this.comboBox_imgFormat.Items.Add("RAW16");
                        index_select16 = (byte)i;
                        break;
                    // Formats other than RAW8 and RAW16 get no combo item.
                    default:
                        continue;
                }
            }
            // Unconnected mode preselects RAW16, which the saved profile value may replace later.
            // Connected mode shows the active format and locks the combo, so it can't be changed
            // while the driver holds the camera.
            if (comboBox_Cameras.Enabled)
            {
                comboBox_imgFormat.Enabled = true;
                comboBox_imgFormat.SelectedIndex = (int)index_select16;
            }
            else
            {
                comboBox_imgFormat.SelectedIndex = (int)index_select;
                comboBox_imgFormat.Enabled = false;
            }

            // cooler settings
            if (camPropList[comboBox_Cameras.SelectedIndex].isHasCooler == POABool.POA_FALSE)
            {
                // For a camera without a cooler, the warning label is shown and the cooler
                // controls are greyed out. Their values are left as they are, and OK does not save
                // them.
                this.label_IsCoolCameraTip.Visible = true;
                this.label_CoolerPower.Enabled = false;
                this.label_FanPower.Enabled = false;
                this.trackBar_FanPower.Enabled = false;
                this.numericUpDown_FanPower.Enabled = false;
                this.label_TargetTemp.Enabled = false;
                this.label_CoolerState.Enabled = false;

                this.label_HeaterPower.Enabled = false;
                this.trackBar_HeaterPower.Enabled = false;
                this.numericUpDown_HeaterPower.Enabled = false;
            }
            else
            {
                this.label_IsCoolCameraTip.Visible = false;
                this.label_CoolerPower.Enabled = true;
                this.label_FanPower.Enabled = true;
                this.trackBar_FanPower.Enabled = true;
                this.numericUpDown_FanPower.Enabled = true;
                this.label_TargetTemp.Enabled = true;
                this.label_HeaterPower.Enabled = true;
                this.trackBar_HeaterPower.Enabled = true;
                this.numericUpDown_HeaterPower.Enabled = true;

                // The cooler state is read only in connected mode. An unconnected camera always
                // shows Cooler: OFF.
                bool bOn = false;
                if (!comboBox_Cameras.Enabled)
                {
                    POAErrors err = PlayerOneCameraDLL.POAGetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_COOLER, out bOn);
                }
                label_CoolerState.Text = bOn ? strCoolerOnShow : strCoolerOffShow;

                // cooler target configuration
                int iTarTemp = 0;
                // Without a connection, the target temperature is shown as 0 C.
                bool bAuto = false;
                if (!comboBox_Cameras.Enabled)
                {
                    POAErrors err = PlayerOneCameraDLL.POAGetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_TARGET_TEMP, out iTarTemp, out bAuto);
                }
                label_TargetTemp.Text = strTargetTempShow + String.Format("{0} C", iTarTemp);

                // Fan power configuration
                int iFanp = 70;
                // The unconnected default of 70 stands until the profile value is applied further
                // down. Connected mode shows the camera's current fan power. The designer range of
                // both controls is 0 to 100.
                if (!comboBox_Cameras.Enabled)
                {
                    POAErrors err = PlayerOneCameraDLL.POAGetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_FAN_POWER, out iFanp, out bAuto);
                }
                trackBar_FanPower.Value = iFanp;
                numericUpDown_FanPower.Value = iFanp;

                // Heater power configuration
                int iDewp = 10;
                // The same pattern for the anti-dew heater, with an unconnected default of 10.
                if (!comboBox_Cameras.Enabled)
                {
                    POAErrors err = PlayerOneCameraDLL.POAGetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_HEATER_POWER, out iDewp, out bAuto);
                }
                trackBar_HeaterPower.Value = iDewp;
                numericUpDown_HeaterPower.Value = iDewp;
            }

            //  bin sum
            bool bBin;
            // The bin-sum state is read in both modes. Setting Checked raises CheckStateChanged,
            // which writes the value back to the camera only in connected mode.
            PlayerOneCameraDLL.POAGetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_PIXEL_BIN_SUM, out bBin);
            checkBox_BinSum.Checked = bBin;

            // The sensor-mode combo is rebuilt from the SDK. A camera that reports no modes gets a
            // disabled combo and an empty tooltip.
            this.comboBox_SenMode.Items.Clear();
            int scount = 0;
            PlayerOneCameraDLL.POAGetSensorModeCount(camPropList[comboBox_Cameras.SelectedIndex].cameraID, out scount);
            if (scount <= 0)
            {
                comboBox_SenMode.Enabled = false;
                this.toolTip4.SetToolTip(comboBox_SenMode, "");
            }
            else
            {
                comboBox_SenMode.Enabled = true;
                for (int i = 0; i < scount; i++)
                {
                    POASensorModeInfo info = new POASensorModeInfo();
                    POAErrors err = PlayerOneCameraDLL.POAGetSensorModeInfo(camPropList[comboBox_Cameras.SelectedIndex].cameraID, i, out info);
                    // A mode whose info cannot be read gets no item, so later items move down one
                    // index.
                    if (err != POAErrors.POA_OK)
                    {
                        continue;
                    }
                    this.comboBox_SenMode.Items.Add(info.name);
                }
                // Unconnected mode preselects the second mode, and the saved profile value may
                // replace it later. Connected mode shows the mode the camera reports. Each
                // assignment raises comboBox_SenMode_SelectedValueChanged.
                if (comboBox_Cameras.Enabled)
                {
                    comboBox_SenMode.SelectedIndex = 1;
                }
                else
                {
                    int index = 0;
                    PlayerOneCameraDLL.POAGetSensorMode(camPropList[comboBox_Cameras.SelectedIndex].cameraID, out index);
                    comboBox_SenMode.SelectedIndex = index;
                }

                POASensorModeInfo modeInfo = new POASensorModeInfo();
                PlayerOneCameraDLL.POAGetSensorModeInfo(camPropList[comboBox_Cameras.SelectedIndex].cameraID, comboBox_SenMode.SelectedIndex, out modeInfo);

                this.toolTip4.SetToolTip(comboBox_SenMode, strSenModeTip);
            }


            // Loads the four preset gain and offset pairs for this camera. The preset combo
            // matches against them, and a LowestRN gain above -1 also caps the gain slider below.
            PlayerOneCameraDLL.POAGetGainsAndOffsets(camPropList[comboBox_Cameras.SelectedIndex].cameraID,
                out gainHighestDR, out gainHCG, out gainStandard,
                out gainLowestRN, out offsetHighestDR, out offsetHCGain, out offsetUnityGain, out offsetLowestRN);

            int gainMin = 0;
            int gainMax = 0;
            int gainMaxHardware = 0;
            // The gain slider's range starts with the camera's full hardware range from the
            // driver's GetConfigRange.
            playerOneCamera.GetConfigRange(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_GAIN, out gainMin, out gainMaxHardware);
            POAConfigValue controlValue = new POAConfigValue();
            bool controlAuto;
            PlayerOneCameraDLL.POAGetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_GAIN, out controlValue, out controlAuto);
            gainMax = gainMaxHardware;
            // A LowestRN gain above -1 caps the slider. For example, a hardware maximum of 700
            // with gainLowestRN 450 gives a maximum of 450.
            if (gainLowestRN > -1)
            {
                gainMax = gainLowestRN < gainMaxHardware ? gainLowestRN : gainMaxHardware;
            }
            trackBar_gain.Minimum = gainMin;
            trackBar_gain.Maximum = gainMax;
            // The current gain is clamped into the reduced range: a camera at gain 500 with a
            // maximum of 450 shows 450. TrackBar rejects values outside Minimum and Maximum.
            if (controlValue.intValue > gainMax)
            {
                trackBar_gain.Value = gainMax;
            }
            else
            {
                trackBar_gain.Value = controlValue.intValue;
            }


            gainMin = 0;
            gainMax = 0;
            // The offset slider takes its range and its current value from the camera, with no
            // cap.
            PlayerOneCameraDLL.POAGetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_OFFSET, out controlValue, out controlAuto);
            playerOneCamera.GetConfigRange(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_OFFSET, out gainMin, out gainMax);
            track_offset.Minimum = gainMin;
            track_offset.Maximum = gainMax;
            track_offset.Value = controlValue.intValue;

            gainMin = 0;
            gainMax = 0;
            // The USB bandwidth slider also takes its range and its current value from the camera.
            PlayerOneCameraDLL.POAGetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_USB_BANDWIDTH_LIMIT, out controlValue, out controlAuto);
            playerOneCamera.GetConfigRange(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_USB_BANDWIDTH_LIMIT, out gainMin, out gainMax);
            track_usbBandwidth.Minimum = gainMin;
            track_usbBandwidth.Maximum = gainMax;
            track_usbBandwidth.Value = controlValue.intValue;

            // Unconnected mode only: the values saved for this camera model replace the device
            // values. Each value read from the camera is passed in as the default, so a model with
            // no saved value keeps what the camera reported.
            if (this.comboBox_Cameras.Enabled)
            {
                using (Profile driverProfile = new Profile())
                {
                    driverProfile.DeviceType = "Camera";
                    // A stored value must still fit the current item list or slider range, because
                    // ComboBox.SelectedIndex and TrackBar.Value throw on out-of-range input.
                    comboBox_imgFormat.SelectedIndex = Convert.ToInt32(driverProfile.GetValue(Camera.driverID, Camera.strImgFmtKey, this.camPropList[comboBox_Cameras.SelectedIndex].cameraModelName, comboBox_imgFormat.SelectedIndex.ToString()));
                    trackBar_gain.Value = Convert.ToInt32(driverProfile.GetValue(Camera.driverID, Camera.strGainKey, this.camPropList[comboBox_Cameras.SelectedIndex].cameraModelName, this.trackBar_gain.Value.ToString()));
                    track_offset.Value = Convert.ToInt32(driverProfile.GetValue(Camera.driverID, Camera.strOffsetKey, this.camPropList[comboBox_Cameras.SelectedIndex].cameraModelName, this.track_offset.Value.ToString()));

                    track_usbBandwidth.Value = Convert.ToInt32(driverProfile.GetValue(Camera.driverID, Camera.strUsbBandwidthKey, this.camPropList[comboBox_Cameras.SelectedIndex].cameraModelName, this.track_usbBandwidth.Value.ToString()));
                    checkBox_BinSum.Checked = Convert.ToBoolean(driverProfile.GetValue(Camera.driverID, Camera.strPixBinSumKey, this.camPropList[comboBox_Cameras.SelectedIndex].cameraModelName, this.checkBox_BinSum.Checked.ToString()));

                    // A saved sensor-mode index is applied only when the camera reports modes, as
                    // cmdOK_Click does when it saves one.
                    if (scount > 0)
                    {
                        comboBox_SenMode.SelectedIndex = Convert.ToInt32(driverProfile.GetValue(Camera.driverID, Camera.strSensorModeIndexKey, this.camPropList[comboBox_Cameras.SelectedIndex].cameraModelName, this.comboBox_SenMode.SelectedIndex.ToString()));
                    }

                    // Fan and heater values are restored only for cooled cameras. The numeric
                    // boxes are updated by hand because track-bar Scroll events don't fire on code
                    // changes.
                    if (camPropList[comboBox_Cameras.SelectedIndex].isHasCooler == POABool.POA_TRUE)
                    {
                        trackBar_FanPower.Value = Convert.ToInt32(driverProfile.GetValue(Camera.driverID, Camera.strFanPowerKey, this.camPropList[comboBox_Cameras.SelectedIndex].cameraModelName, trackBar_FanPower.Value.ToString()));
                        numericUpDown_FanPower.Value = trackBar_FanPower.Value;

                        trackBar_HeaterPower.Value = Convert.ToInt32(driverProfile.GetValue(Camera.driverID, Camera.strHeaterPowerKey, this.camPropList[comboBox_Cameras.SelectedIndex].cameraModelName, this.trackBar_HeaterPower.Value.ToString()));
                        numericUpDown_HeaterPower.Value = trackBar_HeaterPower.Value;
                    }
                }
            }

            // The numeric boxes take the sliders' final range and value. Minimum and Maximum are
            // set before Value, so the value is checked against the new range.
            this.numericUpDown_gain.Minimum = trackBar_gain.Minimum;
            this.numericUpDown_gain.Maximum = trackBar_gain.Maximum;
            this.numericUpDown_gain.Value = trackBar_gain.Value;

            this.numericUpDown_offset.Minimum = track_offset.Minimum;
            this.numericUpDown_offset.Maximum = track_offset.Maximum;
            this.numericUpDown_offset.Value = track_offset.Value;

            this.numericUpDown_usbBandwidth.Minimum = track_usbBandwidth.Minimum;
            this.numericUpDown_usbBandwidth.Maximum = track_usbBandwidth.Maximum;
            this.numericUpDown_usbBandwidth.Value = track_usbBandwidth.Value;

            // The preset items are rebuilt on each refresh in the fixed order 0 to 4 that the
            // preset handlers depend on.
            this.comboBox_PreSettings.Items.Clear();
            this.comboBox_PreSettings.Items.Add(strZeroGain);
            this.comboBox_PreSettings.Items.Add(strLowGain);
            this.comboBox_PreSettings.Items.Add(strStandardGain);
            this.comboBox_PreSettings.Items.Add(strHAGain);
            this.comboBox_PreSettings.Items.Add(strManually);

            // The first pair that matches both gain and offset wins. If two presets share the same
            // pair, the lower index is shown. With no match, the combo shows index 4, Manually,
            // with no tooltip.
            if (trackBar_gain.Value == gainHighestDR && track_offset.Value == offsetHighestDR)
            {
                comboBox_PreSettings.SelectedIndex = 0;
                this.toolTip1.SetToolTip(comboBox_PreSettings, strZeroGainTip);
            }
            else if (trackBar_gain.Value == gainHCG && track_offset.Value == offsetHCGain)
            {
                comboBox_PreSettings.SelectedIndex = 1;
                this.toolTip1.SetToolTip(comboBox_PreSettings, strLowGainTip);
            }
            else if (trackBar_gain.Value == gainStandard && track_offset.Value == offsetUnityGain)
            {
                comboBox_PreSettings.SelectedIndex = 2;
                this.toolTip1.SetToolTip(comboBox_PreSettings, strStandardGainTip);
            }
            else if (trackBar_gain.Value == gainLowestRN && track_offset.Value == offsetLowestRN)
            {
                comboBox_PreSettings.SelectedIndex = 3;
                this.toolTip1.SetToolTip(comboBox_PreSettings, strHAGainTip);
            }
            else
            {
                comboBox_PreSettings.SelectedIndex = 4;
                this.toolTip1.SetToolTip(comboBox_PreSettings, "");
            }
        }

        /// <summary>
        /// Handles a change of camera selection. It is also raised by the SelectedIndex assignments
        /// in the constructor.
        /// </summary>
        private void comboBox_Cameras_SelectedValueChanged(object sender, EventArgs e)
        {
            // Reselecting the camera already handled is a no-op. In connected mode this stops the
            // constructor's own assignment from opening the camera.
            if (previousCameraID == this.camPropList[comboBox_Cameras.SelectedIndex].cameraID)
            {
                return;
            }
            // Polling stops while cameras are switched, and RefreshCurrentCameraInfo starts it
            // again. If the open fails, it stays off.
            timerTemp.Enabled = false;

            // Unconnected mode only: the dialog itself closes the previous camera and opens the
            // new one.
            if (comboBox_Cameras.Enabled)
            {
                if (previousCameraID > -1)
                {
                    POAErrors er_close = PlayerOneCameraDLL.POACloseCamera(previousCameraID);
                }
                // previousCameraID becomes -1 if POAGetConfigsCount succeeds for the new camera
                // before it is opened, and the new camera's ID otherwise. The early-return check
                // and FormClosing both read this field.
                int iConfigAttripCount = 0;
                POAErrors er_getAttrCount = PlayerOneCameraDLL.POAGetConfigsCount(this.camPropList[comboBox_Cameras.SelectedIndex].cameraID, out iConfigAttripCount);
                if (er_getAttrCount == POAErrors.POA_OK)
                {
                    previousCameraID = -1;
                }
                else
                {
                    previousCameraID = this.camPropList[comboBox_Cameras.SelectedIndex].cameraID;
                }
                POAErrors er_open = PlayerOneCameraDLL.POAOpenCamera(this.camPropList[comboBox_Cameras.SelectedIndex].cameraID);
                // On a failed open, a localised warning is shown and the handler returns. The
                // controls keep showing the previous camera's values.
                if (er_open != POAErrors.POA_OK)
                {
                    if (strLang == "zh-cn")
                    {
                        MessageBox.Show(String.Format("打开{0}失败", this.camPropList[comboBox_Cameras.SelectedIndex].cameraModelName), "错误", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                    else
                    {
                        MessageBox.Show(String.Format("open {0} failed", this.camPropList[comboBox_Cameras.SelectedIndex].cameraModelName), "error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                    return;
                }
            }
            // Both modes end here. In connected mode no camera is opened or closed.
            RefreshCurrentCameraInfo();
        }

        /// <summary>
        /// Runs every timer interval and refreshes the temperature label. In connected mode it also
        /// refreshes the cooler power of a cooled camera.
        /// </summary>
        private void timerTemp_Tick(object sender, EventArgs e)
        {
            double value = 0;
            bool isAuto;
            if (comboBox_Cameras.Enabled)
            {
                float temp = 0;
                PlayerOneCameraDLL.POAGetSenTEMP(camPropList[comboBox_Cameras.SelectedIndex].cameraID, out temp);
                value = temp;
            }
            else
            {
                PlayerOneCameraDLL.POAGetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_TEMPERATURE, out value, out isAuto);

                // Cooler power is polled only for a connected, cooled camera, so unconnected
                // cameras keep the "0%" set in InitUI.
                if (camPropList[comboBox_Cameras.SelectedIndex].isHasCooler == POABool.POA_TRUE)
                {
                    bool bOn = false;
                    PlayerOneCameraDLL.POAGetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_COOLER, out bOn);

                    // While the cooler is off, the label is forced to 0%, whatever power value the
                    // camera holds.
                    if (bOn)
                    {
                        int iCoolerPower = 0;
                        PlayerOneCameraDLL.POAGetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_COOLER_POWER, out iCoolerPower, out isAuto);
                        label_CoolerPower.Text = strCoolerPowerShow + String.Format("{0}%", iCoolerPower);
                    }
                    else
                    {
                        label_CoolerPower.Text = strCoolerPowerShow + "0%";
                    }
                }
            }
            // Uses the same one-decimal format as RefreshCurrentCameraInfo. value starts at 0, so
            // a failed read shows 0.0 C.
            label_T.Text = strTemp + String.Format("{0:0.0} C", value);
        }

        internal void LogMessage(string identifier, string message, params object[] args)
        {
            // string.Format fills {0}-style placeholders from args, so braces meant literally in
            // the message must be doubled or the call throws.
            var msg = string.Format(message, args);
            tl.LogMessage(identifier,msg);
        }

        /// <summary>
        /// Maps the SDK's Bayer enum to the four-letter label shown in the dialog. Mono cameras
        /// show "NONE".
        /// </summary>
        private string BayerPatternToString(POABayerPattern bayerPattern)
        {
            // A value not covered by the cases falls back to "RGGB".
            string sBayer = "RGGB";
            switch (bayerPattern)
            {
                case POABayerPattern.POA_BAYER_RG:
                    sBayer = "RGGB";
                    break;
                case POABayerPattern.POA_BAYER_BG:
                    sBayer = "BGGR";
                    break;
                case POABayerPattern.POA_BAYER_GR:
                    sBayer = "GRBG";
                    break;
                case POABayerPattern.POA_BAYER_GB:
                    sBayer = "GBRG";
                    break;
                case POABayerPattern.POA_BAYER_MONO:
                    sBayer = "NONE";
                    break;
            }
            return sBayer;
        }

        /// <summary>
        /// Cleanup runs for OK, Cancel and the close box alike. In unconnected mode a camera opened
        /// by the dialog is closed when previousCameraID is above -1.
        /// </summary>
        private void SetupDialogForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (comboBox_Cameras.Enabled)
            {
                if (previousCameraID > -1)
                {
                    POAErrors er_close = PlayerOneCameraDLL.POACloseCamera(camPropList[comboBox_Cameras.SelectedIndex].cameraID);
                }
            }

            // The timer is stopped and disposed here, so no tick can touch the controls after the
            // form begins closing.
            timerTemp.Stop();
            timerTemp.Dispose();
        }

        /// <summary>
        /// Keeps the gain slider in step with the box, updates the preset combo, and in connected
        /// mode sends the gain to the camera. It also runs when trackBar_gain_Scroll or the preset
        /// handler assigns the box a new value.
        /// </summary>
        private void numericUpDown_gain_ValueChanged(object sender, EventArgs e)
        {
            // Ignored during construction, so values written by the first refresh neither move the
            // preset combo nor reach the camera.
            if (!isFinishedConstruct)
                return;

            // The comparison stops the box and slider from updating each other in a loop.
            // TrackBar.Value assignments raise no Scroll event.
            if (numericUpDown_gain.Value != trackBar_gain.Value)
            {
                trackBar_gain.Value = (int)numericUpDown_gain.Value;
            }
            // The preset is re-evaluated from both boxes after every gain change, so the combo
            // switches to Manually or to a matching preset.
            AdjustPresettingIndex();
            // In unconnected mode the value only changes the UI, and it takes effect when OK saves
            // it.
            if (!comboBox_Cameras.Enabled)
            {
                PlayerOneCameraDLL.POASetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_GAIN, trackBar_gain.Value, false);
            }
        }

        /// <summary>
        /// Offset counterpart of the gain-box handler, with the same guard, sync, preset update and
        /// live write.
        /// </summary>
        private void numericUpDown_offset_ValueChanged(object sender, EventArgs e)
        {
            if (!isFinishedConstruct)
                return;

            if (numericUpDown_offset.Value != track_offset.Value)
            {
                track_offset.Value = (int)numericUpDown_offset.Value;
            }
            AdjustPresettingIndex();
            if (!comboBox_Cameras.Enabled)
            {
                PlayerOneCameraDLL.POASetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_OFFSET, track_offset.Value, false);
            }
        }

        /// <summary>
        /// USB bandwidth is not part of any preset, so unlike gain and offset this handler doesn't
        /// call AdjustPresettingIndex.
        /// </summary>
        private void numericUpDown_usbBandwidth_ValueChanged(object sender, EventArgs e)
        {
            if (!isFinishedConstruct)
                return;

            if (numericUpDown_usbBandwidth.Value != track_usbBandwidth.Value)
            {
                track_usbBandwidth.Value = (int)numericUpDown_usbBandwidth.Value;
            }
            if (!comboBox_Cameras.Enabled)
            {
                PlayerOneCameraDLL.POASetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_USB_BANDWIDTH_LIMIT, track_usbBandwidth.Value, false);
            }
        }
        /// <summary>
        /// Scroll fires only on user drags and key presses. Assigning the box raises its
        /// ValueChanged, which is guarded by isFinishedConstruct.
        /// </summary>
        private void track_usbBandwidth_Scroll(object sender, EventArgs e)
        {
            if (numericUpDown_usbBandwidth.Value != track_usbBandwidth.Value)
            {
                numericUpDown_usbBandwidth.Value = track_usbBandwidth.Value;
            }
            if (!comboBox_Cameras.Enabled)
            {
                PlayerOneCameraDLL.POASetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_USB_BANDWIDTH_LIMIT, track_usbBandwidth.Value, false);
            }
        }

        /// <summary>
        /// Applies the chosen preset pair to the sliders and boxes, and in connected mode to the
        /// camera. Each preset value must lie inside the slider's range, or TrackBar.Value throws.
        /// </summary>
        private void comboBox_PreSettings_SelectedValueChanged(object sender, EventArgs e)
        {
            if (comboBox_PreSettings.SelectedIndex == 0)
            {
                this.trackBar_gain.Value = gainHighestDR;
                this.track_offset.Value = offsetHighestDR;
                this.toolTip1.SetToolTip(comboBox_PreSettings, strZeroGainTip);
            }
            else if (comboBox_PreSettings.SelectedIndex == 1)
            {
                this.trackBar_gain.Value = gainHCG;
                this.track_offset.Value = offsetHCGain;
                this.toolTip1.SetToolTip(comboBox_PreSettings, strLowGainTip);
            }
            else if (comboBox_PreSettings.SelectedIndex == 2)
            {
                this.trackBar_gain.Value = gainStandard;
                this.track_offset.Value = offsetUnityGain;
                this.toolTip1.SetToolTip(comboBox_PreSettings, strStandardGainTip);
            }
            else if (comboBox_PreSettings.SelectedIndex == 3)
            {
                this.trackBar_gain.Value = gainLowestRN;
                this.track_offset.Value = offsetLowestRN;
                this.toolTip1.SetToolTip(comboBox_PreSettings, strHAGainTip);
            }
            else
            {
                // Manually leaves the current gain and offset alone and only clears the tooltip.
                this.toolTip1.SetToolTip(comboBox_PreSettings, "");
                return;
            }
            // Setting the boxes raises their ValueChanged handlers, which run
            // AdjustPresettingIndex. That method writes the combo only when the index differs,
            // which ends the re-entry into this handler.
            this.numericUpDown_gain.Value = trackBar_gain.Value;
            this.numericUpDown_offset.Value = track_offset.Value;

            // Gain is sent before offset, and the camera gets the pair only in connected mode.
            if (!comboBox_Cameras.Enabled)
            {
                PlayerOneCameraDLL.POASetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_GAIN, trackBar_gain.Value, false);

                PlayerOneCameraDLL.POASetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_OFFSET, track_offset.Value, false);
            }
        }

        /// <summary>
        /// In connected mode, changes the camera's sensor mode unless an exposure is running. In
        /// both modes it refreshes the tooltip.
        /// </summary>
        private void comboBox_SenMode_SelectedValueChanged(object sender, EventArgs e)
        {
            if (!comboBox_Cameras.Enabled)
            {
                int index = 0;
                PlayerOneCameraDLL.POAGetSensorMode(camPropList[comboBox_Cameras.SelectedIndex].cameraID, out index);
                // Selecting the camera's current mode does nothing. This also ends the re-entry
                // caused by the revert below.
                if (index == comboBox_SenMode.SelectedIndex)
                {
                    return;
                }
                POACameraState state = POACameraState.STATE_OPENED;
                PlayerOneCameraDLL.POAGetCameraState(camPropList[comboBox_Cameras.SelectedIndex].cameraID, out state);
                // The mode is refused while the camera is exposing. The state defaults to
                // STATE_OPENED, so a failed state query lets the change go ahead.
                if (state == POACameraState.STATE_EXPOSING)
                {
                    if (strLang == "zh-cn")
                    {
                        MessageBox.Show(String.Format("{0}正在曝光，请先停止曝光！", camPropList[comboBox_Cameras.SelectedIndex].cameraModelName), "错误", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                    else
                    {
                        MessageBox.Show(String.Format("{0} is exposuring, please stop exposure first!", camPropList[comboBox_Cameras.SelectedIndex].cameraModelName), "error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                    // Putting back the camera's current mode raises this handler again, and it
                    // returns at the equality check above.
                    comboBox_SenMode.SelectedIndex = index;
                    return;
                }
                // The SDK's mode index is the combo index, which assumes no mode was skipped when
                // the combo was filled.
                PlayerOneCameraDLL.POASetSensorMode(camPropList[comboBox_Cameras.SelectedIndex].cameraID, comboBox_SenMode.SelectedIndex);
            }

            POASensorModeInfo modeInfo = new POASensorModeInfo();
            PlayerOneCameraDLL.POAGetSensorModeInfo(camPropList[comboBox_Cameras.SelectedIndex].cameraID, comboBox_SenMode.SelectedIndex, out modeInfo);
            this.toolTip4.SetToolTip(comboBox_SenMode, strSenModeTip);
        }

        /// <summary>
        /// Bin-sum is sent live in connected mode only. In unconnected mode the value is saved by
        /// OK.
        /// </summary>
        private void checkBox_BinSum_CheckStateChanged(object sender, EventArgs e)
        {
            if (!comboBox_Cameras.Enabled)
            {
                PlayerOneCameraDLL.POASetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_PIXEL_BIN_SUM, checkBox_BinSum.Checked);
            }
        }

        /// <summary>
        /// Mirrors the fan slider into the box and, for a connected cooled camera, sends fan power
        /// with auto off.
        /// </summary>
        private void trackBar_FanPower_Scroll(object sender, EventArgs e)
        {
            if (numericUpDown_FanPower.Value != trackBar_FanPower.Value)
            {
                numericUpDown_FanPower.Value = trackBar_FanPower.Value;
            }

            // Both conditions are needed: an uncooled camera has no fan setting, and in
            // unconnected mode the value waits for OK.
            if (camPropList[comboBox_Cameras.SelectedIndex].isHasCooler == POABool.POA_TRUE && !comboBox_Cameras.Enabled)
            {
                bool bAuto = false;
                PlayerOneCameraDLL.POASetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_FAN_POWER, trackBar_FanPower.Value, bAuto);
            }
        }

        /// <summary>
        /// Box-side counterpart of the fan slider handler. It skips construction, syncs the slider
        /// when they differ and sends the box value live.
        /// </summary>
        private void numericUpDown_FanPower_ValueChanged(object sender, EventArgs e)
        {
            if (!isFinishedConstruct)
                return;

            if (trackBar_FanPower.Value != (int)numericUpDown_FanPower.Value)
            {
                trackBar_FanPower.Value = (int)numericUpDown_FanPower.Value;
            }
            if (camPropList[comboBox_Cameras.SelectedIndex].isHasCooler == POABool.POA_TRUE && !comboBox_Cameras.Enabled)
            {
                bool bAuto = false;
                PlayerOneCameraDLL.POASetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_FAN_POWER, (int)numericUpDown_FanPower.Value, bAuto);
            }
        }

        /// <summary>
        /// Heater counterpart of trackBar_FanPower_Scroll, with the same mirror-then-send steps and
        /// the same cooler and connection conditions.
        /// </summary>
        private void trackBar_HeaterPower_Scroll(object sender, EventArgs e)
        {
            if (numericUpDown_HeaterPower.Value != trackBar_HeaterPower.Value)
            {
                numericUpDown_HeaterPower.Value = trackBar_HeaterPower.Value;
            }

            if (camPropList[comboBox_Cameras.SelectedIndex].isHasCooler == POABool.POA_TRUE && !comboBox_Cameras.Enabled)
            {
                bool bAuto = false;
                PlayerOneCameraDLL.POASetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_HEATER_POWER, trackBar_HeaterPower.Value, bAuto);
            }
        }

        /// <summary>
        /// Box-side heater handler. Like the fan box, it does nothing during construction.
        /// </summary>
        private void numericUpDown_HeaterPower_ValueChanged(object sender, EventArgs e)
        {
            if (!isFinishedConstruct)
                return;

            if (trackBar_HeaterPower.Value != (int)numericUpDown_HeaterPower.Value)
            {
                trackBar_HeaterPower.Value = (int)numericUpDown_HeaterPower.Value;
            }
            if (camPropList[comboBox_Cameras.SelectedIndex].isHasCooler == POABool.POA_TRUE && !comboBox_Cameras.Enabled)
            {
                bool bAuto = false;
                PlayerOneCameraDLL.POASetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_HEATER_POWER, (int)numericUpDown_HeaterPower.Value, bAuto);
            }
        }

        /// <summary>
        /// Asks for a new custom ID, sends it to the selected camera, and on success reloads that
        /// camera's properties so the list and combo show the name the SDK now reports.
        /// </summary>
        private void button_customID_Click(object sender, EventArgs e)
        {
            string id = "StellarOptics";
            string tip = "Set Custom ID";
            string hint = "Please input camera custom ID (max length 16)(Note: will interrupt expoing!):";
            if (strLang == "zh-cn")
            {
                tip = "设置相机自定义名字";
                hint = "请输入相机自定义名字(最大长度16)(注意: 会中断相机曝光!):";
            }

            // id is passed by ref. It supplies the default text and returns what was typed, and
            // only an OK result sends it.
            if (InputDialog.InputBox(tip, hint, ref id) == System.Windows.Forms.DialogResult.OK)
            {
                // The prompt warns that setting the ID interrupts an exposure. Failures are only
                // logged, not shown.
                POAErrors er = PlayerOneCameraDLL.POASetUserCustomID(camPropList[comboBox_Cameras.SelectedIndex].cameraID, id);
                if (er == POAErrors.POA_OK)
                {
                    POACameraProperties camPro = new POACameraProperties();
                    // The properties are fetched by camera ID and replace the list entry and the
                    // combo item at the same index, keeping the two lists parallel.
                    PlayerOneCameraDLL.POAGetCameraPropertiesByID(camPropList[comboBox_Cameras.SelectedIndex].cameraID, out camPro);
                    camPropList[comboBox_Cameras.SelectedIndex] = camPro;
                    this.comboBox_Cameras.Items[comboBox_Cameras.SelectedIndex] = camPro.cameraModelName;
                    this.comboBox_Cameras.Text = camPro.cameraModelName;
                    playerOneCamera.LogMessage("Set Custom ID", "Set Custom ID Success: " + id);
                }
                else
                {
                    playerOneCamera.LogMessage("Set Custom ID", "Set Custom ID Failed: " + id);
                }
            }
        }

        /// <summary>
        /// Mirrors the gain slider into the box and sends gain live in connected mode. The preset
        /// combo is updated by the box's ValueChanged handler that this assignment raises.
        /// </summary>
        private void trackBar_gain_Scroll(object sender, EventArgs e)
        {
            if (numericUpDown_gain.Value != trackBar_gain.Value)
            {
                numericUpDown_gain.Value = trackBar_gain.Value;
            }
            if (!comboBox_Cameras.Enabled)
            {
                PlayerOneCameraDLL.POASetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_GAIN, trackBar_gain.Value, false);
            }
        }

        /// <summary>
        /// Offset counterpart of trackBar_gain_Scroll, with the same steps.
        /// </summary>
        private void track_offset_Scroll(object sender, EventArgs e)
        {
            if (numericUpDown_offset.Value != track_offset.Value)
            {
                numericUpDown_offset.Value = track_offset.Value;
            }
            if (!comboBox_Cameras.Enabled)
            {
                PlayerOneCameraDLL.POASetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_OFFSET, track_offset.Value, false);
            }
        }

        /// <summary>
        /// Computes the gain at which e/ADU would reach 1 from the camera's current gain and e/ADU.
        /// A failed gain read counts as gain 0. A failed e/ADU read falls back to the attribute
        /// default, with gain 0.
        /// </summary>
        private int GetStandardGain()
        {
            int stgain = -1;
            bool isAuto;
            double ePerADU = -1;
            POAErrors err = PlayerOneCameraDLL.POAGetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_GAIN, out stgain, out isAuto);
            if(err != POAErrors.POA_OK)
            {
                stgain = 0;
            }
            err = PlayerOneCameraDLL.POAGetConfig(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_EGAIN, out ePerADU, out isAuto);
            if(err != POAErrors.POA_OK)
            {
                POAConfigAttributes attr = new POAConfigAttributes();
                PlayerOneCameraDLL.POAGetConfigAttributesByConfigID(camPropList[comboBox_Cameras.SelectedIndex].cameraID, POAConfig.POA_EGAIN, out attr);
                ePerADU = attr.defaultValue.floatValue;
                stgain = 0;
            }

            int gain_standard = -1;
            // Scales the e/ADU value back to gain 0 by 10^(gain/200). With gain 100 and e/ADU 2.0:
            // 10^0.5 is about 3.162, giving about 6.325.
            double powVal = (float)Math.Pow(10, stgain / 200.0); // (10 ^ x)
            float minERD = (float)(ePerADU * powVal);
            // A value of 1 or less keeps -1, which becomes 0 below. Otherwise the gain is
            // 200*log10, so 6.325 gives 160.2, truncated to 160.
            if (minERD > 1)
            {
                gain_standard = (int)(200 * Math.Log10(minERD));
            }

            // Negative results are clamped to 0, so the method never returns less than 0.
            if (gain_standard < 0)
            {
                gain_standard = 0;
            }
            return gain_standard;
        }
        /// <summary>
        /// Finds which preset, if any, matches the gain and offset boxes, and selects it with its
        /// tooltip. It reads the boxes, not the sliders, because the box handlers call it after
        /// syncing.
        /// </summary>
        private void AdjustPresettingIndex()
        {
            int index;
            string strTip;

            int gainTemp = (int)numericUpDown_gain.Value;
            int offsetTemp = (int)numericUpDown_offset.Value;
            // The checks run in index order and the first pair matching both values wins. A gain
            // that matches but an offset that doesn't falls through to Manually.
            if (gainTemp ==  gainHighestDR && offsetTemp == offsetHighestDR)
            {
                index = 0;
                strTip = strZeroGainTip;
            }
            else if (gainTemp == gainHCG && offsetTemp == offsetHCGain)
            {
                index = 1;
                strTip = strLowGainTip;
            }
            else if (gainTemp == gainStandard && offsetTemp == offsetUnityGain)
            {
                index = 2;
                strTip = strStandardGainTip;
            }
            else if (gainTemp == gainLowestRN && offsetTemp == offsetLowestRN)
            {
                index = 3;
                strTip = strHAGainTip;
            }
            else
            {
                index = 4;
                strTip = "";
            }

            // The combo is written only when the index changes. That assignment raises
            // comboBox_PreSettings_SelectedValueChanged, so the check limits re-entry, and the
            // tooltip is updated only together with the index.
            if (comboBox_PreSettings.SelectedIndex != index)
            {
                comboBox_PreSettings.SelectedIndex = index;
                this.toolTip1.SetToolTip(comboBox_PreSettings, strTip);
            }
        }
    }
}
