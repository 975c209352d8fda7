/*
 * Drives the setup dialog of a camera driver: it lists the cameras the SDK reports, opens the
 * chosen one, and maps that camera's control ranges onto sliders, combo boxes and check boxes.
 * Their values go into Properties.Settings.Default and into an IniFile keyed by camera name or
 * serial number. Setting comboBox_Cameras.SelectedIndex in the constructor fires
 * comboBox_Cameras_SelectedValueChanged, which reads the camera's state, rebuilds the image-type
 * list and loads the XML presets. A preset choice flows through button_preSetting_Click into
 * Lgain, Hgain, LowestRN or a user row, which end in RefreshCtrlVal when they apply values. All
 * handlers share CamInfo, the preset gain and offset fields and the manual* backups.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.Diagnostics;
using System.Xml;
using System.IO;
using System.Threading;
using System.Globalization;
using System.Runtime.InteropServices;
using ASCOM.Utilities;
using AlvaRa.ASISDK;

namespace ASCOM.ZALDETIACamera2
{
    [ComVisibleAttribute(false)]
    public partial class SetupDialogForm : Form
    {
        /// <summary>
        /// Lowercased culture name; every language branch compares it with "zh-cn" and uses the
        /// English texts for any other value.
        /// </summary>
        string Lang = System.Globalization.CultureInfo.CurrentCulture.Name.ToLower();
        /// <summary>
        /// Maps a comboBox_Ctrl index to the byte value of a control type. The camera handler
        /// writes at position cCtrlCount as it adds each list entry, and RefreshCtrlVal reads it
        /// back with the list's SelectedIndex, so both must be filled in the same order.
        /// </summary>
        byte[] szCtrlArray = new byte[16];
        /// <summary>
        /// Maps an image-type combo position to the image-type value shown there; RefreshImgType
        /// fills it and comboBox_ImageType_SelectedValueChanged reads it, so it holds at most four
        /// listed formats.
        /// </summary>
        byte[] Index_ImgType = new byte[4];
        /// <summary>
        /// Per-camera storage beside the settings: sections named after CamInfo.Name hold Gain,
        /// Offset, USBLimit, Mono, AntiDew and the linkage flag, while sections named after the
        /// serial string SN hold FanSpeed and LedOn.
        /// </summary>
        IniFile ini = new IniFile();
        /// <summary>
        /// Built-in preset names, English here and Chinese on the next line. Positions 0 to 3 must
        /// line up with HIGHEST_DR, UNITY_GAIN, LOWEST_RN and PRE_DEF_MANUAL, because
        /// getSelectedPredefineSetting returns the position of the matching text.
        /// </summary>
        private string[] StrArrayEn = new string[4];
        private string[] StrArrayCn = new string[4];
        /// <summary>
        /// Tooltip texts for the same four positions, picked in
        /// comboBox_PreSetting_SelectedIndexChanged by the index getSelectedPredefineSetting
        /// returns.
        /// </summary>
        private string[] StrToolTipsEn = new string[4];
        private string[] StrToolTipsCn = new string[4];
        /// <summary>
        /// Designer Top values of the control rows, captured in the constructor. The first index is
        /// a layout slot from 0 to 5; column 0 is the label or check box, column 1 the slider or
        /// log button, column 2 the value label, and column 3 is filled only for the delete-log
        /// button of slot 5. RefreshCtrlVal moves each shown row into the next free slot.
        /// </summary>
        int[,] iCtrlTop = new int[6, 5];
        /// <summary>
        /// Values saved when the user leaves the manual preset for another one and restored by
        /// button_preSetting_Click when manual is picked again; -1 means nothing was saved and the
        /// current value is kept.
        /// </summary>
        private int manualImgtype = -1;
        private int manualUsbtraffic = -1;
        private int manualGain = -1;
        private int manualOffset = -1;
        /// <summary>
        /// Offsets and gain for the built-in presets, read with ZALDETIAGetGainOffset only for
        /// cameras reporting ElecPerADU above 0; -1 marks a value never read, which LowestRN and
        /// RefreshCtrlVal test before using it.
        /// </summary>
        private int Offset_HighestDR = -1;
        private int Offset_UnityGain = -1;
        private int Gain_LowestRN = -1;
        private int Offset_LowestRN = -1;
        /// <summary>
        /// ID of a camera this dialog opened itself, or -1 when the camera was already open
        /// elsewhere. Only this ID is closed again, on the next camera switch and in
        /// SetupDialogForm_FormClosing.
        /// </summary>
        private int oldCamID = -1;
        private int FanSpeed = 55;
        /// <summary>
        /// Fan values sent to the camera: 128 for half speed and 255 for full speed. The INI entry
        /// "128" is what marks the half-speed box as checked on the next start.
        /// </summary>
        private int minFanSpeed = 128;
        private int maxFanSpeed = 255;
        private int LED = 55;
        /// <summary>
        /// LED brightness written when the "Turn Off LED" box is cleared; the same 255 goes into
        /// the INI as LedOn.
        /// </summary>
        private int maxLED = 255;
        /// <summary>
        /// Positions of the built-in presets in StrArrayEn and StrArrayCn. They are compared with
        /// getSelectedPredefineSetting's result rather than with the combo index, which shifts when
        /// the unity-gain entry is left out.
        /// </summary>
        private const byte HIGHEST_DR = 0;
        private const byte UNITY_GAIN = 1;
        private const byte LOWEST_RN = 2;
        private const byte PRE_DEF_MANUAL = 3;
        /// <summary>
        /// Preset document shared with SetPreSettingForm, which edits it in place; it is written to
        /// strXMLfile only after that form returns OK.
        /// </summary>
        private XmlDocument xmlDoc = new XmlDocument();
        private string strGuidWarning = "Guiding won't work under RAW16 output";
        private string strUSBWarning = "Please turn down \"USB Limit\" if no image was obtained";
        /// <summary>
        /// Tells SetPreSettingForm whether the offset row is shown; RefreshCtrlVal keeps it equal
        /// to the offset row's visibility.
        /// </summary>
        private bool bOffsetVisual = true;
        private bool bFanSpeed = true;

        /// <summary>
        /// Path of the preset XML file, given by the caller.
        /// </summary>
        private string strXMLfile;
        /// <summary>
        /// Name of the XML element under preSetting that holds this camera model's presets; the
        /// camera handler derives it from CamInfo.Name.
        /// </summary>
        private string strCameraModule;
        /// <summary>
        /// INI section read by combineIniFanSpeed and combineIniLedOn.
        /// </summary>
        private string m_Name;
        /// <summary>
        /// Number of entries written to szCtrlArray; reset to 0 on each camera pass before the list
        /// is rebuilt.
        /// </summary>
        private byte cCtrlCount;
        /// <summary>
        /// Designer positions and sizes captured once in the constructor. RefreshCtrlVal adds its
        /// height change to these baselines instead of to the current values, so repeated refreshes
        /// do not pile up shifts.
        /// </summary>
        private int text_tips_Top;
        private int This_Height;
        private int groupboxHeight;
        private int buttonOKTop;
        private int buttonCancelTop;
        /// <summary>
        /// Unity gain from ZALDETIAGetLMHGainOffset: it places the marker on the gain slider, is
        /// the gain Hgain applies, and decides whether the middle preset is listed.
        /// </summary>
        private int UGain;
        /// <summary>
        /// Gain and electrons per ADU read when the camera is selected; CalcUnityGain derives a
        /// gain step from the pair.
        /// </summary>
        private int OldGain;
        private double OldElecPerADU;
        /// <summary>
        /// Number of built-in entries at the head of the preset combo, 1 to 4; a user preset's row
        /// in setting is its combo index minus this count.
        /// </summary>
        private int iFixedSettingCnt;
        /// <summary>
        /// LED value for "Turn Off LED"; nothing here assigns it, so it keeps the int default 0,
        /// which matches the INI test LedOn == "0".
        /// </summary>
        private int minLED;
        private AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CAMERA_INFO CamInfo;
        private Camera cam;
        private XmlNode xn;
        /// <summary>
        /// One row per child of the model's XML element, with the columns Comment, Gain and Offset
        /// as strings; a missing element leaves null in its cell.
        /// </summary>
        private string[,] setting;
        /// <summary>
        /// Set once an in-memory document has been built for a missing file, so a later load does
        /// not append a second declaration and root to it.
        /// </summary>
        private bool bXmlDocCreated;
        /// <summary>
        /// Polls the temperature once per second while the camera reports a temperature range.
        /// </summary>
        private System.Windows.Forms.Timer tmr;
        /// <summary>
        /// True while the Advanced box is cleared. It hides the offset, USB limit, anti-dew
        /// linkage, fan and log rows, and makes the camera handler force the image type, offset and
        /// USB limit.
        /// </summary>
        private bool bHideAdvance;
        /// <summary>
        /// Conditions behind the two red tip texts; bUSBWaring is set by the camera handler and
        /// both are read by comboBox_ImageType_SelectedValueChanged.
        /// </summary>
        private bool bGuidWarning;
        private bool bUSBWaring;
        /// <summary>
        /// Whether the preset selected before the current change was manual.
        /// comboBox_PreSetting_SelectedIndexChanged updates it only after applying the new preset,
        /// so Lgain, Hgain, LowestRN and PreSetting can back up the manual values first.
        /// </summary>
        private bool bPreSelectManual;
        private TraceLogger m_logger;
        private AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_SN sn;
        private string SN;

        //构造函数
        public SetupDialogForm(AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CAMERA_INFO CamInfoObj, int CamNum, bool bComboEnabled, string FileVer, string sXMLfile, Camera camObj)
        {
            // Builds the dialog for the camera list the caller describes: with bComboEnabled false
            // the list is locked to CamInfoObj's camera, otherwise the user may pick any of CamNum
            // cameras and the dialog opens them itself. Most camera-specific work happens in
            // comboBox_Cameras_SelectedValueChanged, which the SelectedIndex assignment below
            // triggers before the constructor goes on.
            ini.writeValue("ZALDETIACamera", "", "");
            // A folder under the per-user local application data directory is created when it does
            // not exist yet; CreateDirectory is reached only on the first run.
            string path = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) +
                "\\GARRINIX";
            if (!System.IO.Directory.Exists(path))
            {
                System.IO.Directory.CreateDirectory(path);

            }

            //初始化界面组件
            InitializeComponent();
            //获取驱动程序日志输出目录
            m_logger = new TraceLogger("", "ZALDETIACamera");
            // Logs are placed in an "ZALDETIACamera" subfolder beside the default trace logger path.
            string dir = Path.GetDirectoryName(m_logger.LogFilePath);
            m_logger.LogFilePath = dir + "\\ZALDETIACamera";

            // The tip starts empty; comboBox_ImageType_SelectedValueChanged fills it once a format
            // is selected.
            text_tips.Text = "";
            // Restored before the camera list gets its selection, because the camera handler reads
            // bHideAdvance. Assigning Checked fires checkBox_advance_CheckedChanged, which returns
            // at once since the box has no focus.
            checkBox_advance.Checked = Properties.Settings.Default.Advance;
            bHideAdvance = !(Properties.Settings.Default.Advance);

            //初始化自定义变量
            CamInfo = CamInfoObj;
            strXMLfile = sXMLfile;
            cam = camObj;
            this.Text = this.Text + " " + FileVer;

            /* ColorSlider特殊处理 */
            System.Drawing.Drawing2D.GraphicsPath pEndPoint = new System.Drawing.Drawing2D.GraphicsPath();
            // Thumb outline for the colour slider: with ThumbSize 10 and the designer height of
            // 30, THUMB_SIZE is 10 by 27 (30 * 9 / 10), the sides run down to 27 * 4 / 5 - 1 = 20
            // and the point sits at (5, 25), giving a downward-pointing marker.
            Size THUMB_SIZE = new Size(trackBarGain.ThumbSize, trackBarGain.Height * 9 / 10);

            pEndPoint.AddPolygon(new Point[]
            {
                new Point(0, 0),
                new Point(THUMB_SIZE.Width, 0),
                new Point(THUMB_SIZE.Width, THUMB_SIZE.Height * 4 / 5 - 1),
                new Point(THUMB_SIZE.Width/2, THUMB_SIZE.Height - 2),
                new Point(0, THUMB_SIZE.Height * 4 / 5 - 1),
            });
            trackBarGain.ThumbCustomShape = pEndPoint;


            //记录界面各控件的初始位置Top,用于动态改变界面布局
            iCtrlTop[0, 0] = label_gain.Top;
            // Row index is the layout slot (gain, offset, control slider, anti-dew linkage, fan
            // and LED, log) and the column the part of the row; slots 3 and 4 store the same check
            // box Top in both columns.
            iCtrlTop[1, 0] = label_offset.Top;
            iCtrlTop[2, 0] = comboBox_Ctrl.Top;
            iCtrlTop[3, 0] = checkBox_AntiDewAndCoolerLinkage.Top;
            iCtrlTop[4, 0] = checkBoxFanHalfSpeed.Top;
            iCtrlTop[5, 0] = lbLog.Top;
            iCtrlTop[0, 1] = trackBarGain.Top;
            iCtrlTop[1, 1] = trackBarOffset.Top;
            iCtrlTop[2, 1] = trackBar_Ctrl.Top;
            iCtrlTop[3, 1] = checkBox_AntiDewAndCoolerLinkage.Top;
            iCtrlTop[4, 1] = checkBoxFanHalfSpeed.Top;
            iCtrlTop[5, 1] = btnOpenLog.Top;
            iCtrlTop[0, 2] = labelValGain.Top;
            iCtrlTop[1, 2] = labelValOffset.Top;
            iCtrlTop[2, 2] = labelVal_Ctrl.Top;
            iCtrlTop[5, 3] = btnDelLog.Top;

            // Baselines for RefreshCtrlVal, which adds one height change to each of them.
            groupboxHeight = groupBox1.Height;

            buttonOKTop = cmdOK.Top;
            buttonCancelTop = cmdCancel.Top;

            This_Height = this.Height;
            text_tips_Top = text_tips.Top;

            //温度显示实例
            tmr = new System.Windows.Forms.Timer();
            // The timer stays off until the camera handler finds a temperature range.
            tmr.Tick += new EventHandler(TimerEvent);
            tmr.Interval = 1000; // in miliseconds
            tmr.Enabled = false;
            #region
            //程序启动时，相机列表初始化
            comboBox_Cameras.Items.Clear();
            // Candidate list positions, all -1 until found: iCamIndex_ord is the first camera
            // matching both saved name and saved ID, iCamIndex_ini the first matching the saved
            // name, iCamIndex_open the first camera not yet open, and iCamIndex the caller's
            // camera when the list is locked.
            int iCamIndex = -1;
            int iCamIndex_ini = -1;
            int iCamIndex_ord = -1;
            int iCamIndex_open = -1;
            int iCam;
            for (iCam = 0; iCam < CamNum; iCam++)
            {
                //读取相机的基本信息
                AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CAMERA_INFO camInfoItem;
                AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetCameraProperty(out camInfoItem, iCam);

                // The list text is the name, "(ID", the ID, optionally " opened", then ")", e.g.
                // "Cam(ID0 opened)"; the camera handler later replaces the selected entry with its
                // own label.
                string strcol = camInfoItem.Name + "(ID" + camInfoItem.CameraID;
                // With the list locked, only the position of the caller's camera is looked for; no
                // camera is queried for its open state.
                if (!bComboEnabled)
                {
                    if (camInfoItem.CameraID == CamInfo.CameraID)
                    {
                        iCamIndex = iCam;
                    }
                }
                else
                {
                    int iCtlCount;
                    // The control count can be read for a camera that is already open, which earns
                    // the " opened" mark; the first camera failing this test is kept as a fallback
                    // choice.
                    if (AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetNumOfControls(camInfoItem.CameraID, out iCtlCount) == AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_ERROR_CODE.ZALDETIA_SUCCESS)
                    {
                        strcol = strcol + " opened";
                    }
                    else
                    {
                        if (iCamIndex_open < 0)
                        {
                            iCamIndex_open = iCam;
                        }
                    }

                    if (camInfoItem.Name == Properties.Settings.Default.CamName)
                    {
                        if (iCamIndex_ini < 0)
                        {
                            iCamIndex_ini = iCam;
                        }
                        if (iCamIndex_ord < 0 && camInfoItem.CameraID == Properties.Settings.Default.SelectedCamID)
                        {
                            iCamIndex_ord = iCam;
                        }
                    }
                }
                strcol = strcol + ")";
                comboBox_Cameras.Items.Add(strcol);

            }
            //确定此次驱动打开后需要默认显示的相机
            if (bComboEnabled)
            {
                // Preference order: saved name and ID, then saved name, then the first unopened
                // camera. Each test needs an index above 0, so a candidate at position 0 is passed
                // over, and when none qualifies iCamIndex stays -1 and is set to 0 below.
                if (iCamIndex_ord > 0)
                {
                    iCamIndex = iCamIndex_ord;
                }
                else if (iCamIndex_ini > 0)
                {
                    iCamIndex = iCamIndex_ini;
                }
                else if (iCamIndex_open > 0)
                {
                    iCamIndex = iCamIndex_open;
                }
            }
            if (iCamIndex < 0)
            {
                iCamIndex = 0;
            }
            //个性化设置
            if (comboBox_Cameras.Items.Count > iCamIndex && iCamIndex >= 0)
            {
                // Preset names and tooltips are filled before SelectedIndex is set, because the
                // camera handler it triggers lists them through refreshPreSetting.
                StrArrayEn[0] = "Low Gain";
                StrArrayEn[1] = "Middle Gain";
                StrArrayEn[2] = "High Gain";

                //预设置数组初始化
                StrArrayCn[0] = "低增益";
                StrArrayCn[1] = "中增益";
                StrArrayCn[2] = "高增益";
                StrArrayCn[3] = "手动";
                StrArrayEn[3] = "manual";

                //提示语
                StrToolTipsCn[0] = "此设置提供最大的动态范围，适合对高对比度目标长曝光拍摄";
                StrToolTipsCn[1] = "此设置为1e/ADU, 提供最大的ADC分辨率";
                StrToolTipsCn[2] = "此设置为最低的读出噪声，适合短曝光拍摄目标细节";
                StrToolTipsCn[3] = "手动";

                StrToolTipsEn[0] = "Current setting provide best dynamic range, suitable for very long exposure imaging";
                StrToolTipsEn[1] = "This is the Unity Gain, sensor output at 1e/ADU";
                StrToolTipsEn[2] = "Lowest read noise output, very suitable for Lucky Imaging";
                StrToolTipsEn[3] = "Manually";

                //中文
                if (Lang == "zh-cn")
                {
                    // Chinese texts replace the designer's English captions and both tip messages;
                    // any other culture keeps English.
                    button_cameraID.Text = "编辑";
                    button_presetting_more.Text = "编辑";

                    label_predefined_settings.Text = "预定义设置";
                    label_cameras.Text = "已连接的相机";
                    label_imgType.Text = "图像格式";
                    checkBox_advance.Text = "高级设置";
                    groupBox1.Text = "相机设置";
                    cmdOK.Text = "确定";
                    cmdCancel.Text = "取消";

                    strGuidWarning = "RAW16时导星不可用";
                    strUSBWarning = "没图像时请调小USB带宽";
                    checkBox_AntiDewAndCoolerLinkage.Text = "玻璃窗加热和制冷联动";
                }
                // Enabled is set before SelectedIndex because the handler fired by the index
                // change branches on it: an enabled list opens and resets the camera, a disabled
                // one only reads its current state.
                comboBox_Cameras.Enabled = bComboEnabled;
                comboBox_Cameras.SelectedIndex = iCamIndex;
            }
            else
            {
                // Reached when the list has no entry at iCamIndex, e.g. with CamNum 0; returning
                // skips the control and INI setup below.
                MessageBox.Show("No ZALDETIA camera detected");
                return;
            }
            #endregion
            // Assigning Checked runs checkBox_AntiDewAndCoolerLinkage_CheckedChanged, which has no
            // focus test, so the restored value is also written to the INI section of the selected
            // camera.
            checkBox_AntiDewAndCoolerLinkage.Checked = Properties.Settings.Default.AntiDewAndCoolerLinkage;
            AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_CAPS ctlCap = new AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_CAPS();
            int iNumCtlType;
            // If the control count cannot be read, the constructor ends here, before the fan and
            // LED sync and the INI defaults.
            if (AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetNumOfControls(CamInfo.CameraID, out iNumCtlType) != AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_ERROR_CODE.ZALDETIA_SUCCESS)
            {
                return;
            }
            // Walks the camera's control capabilities; the fan and LED sync runs only for the
            // fan-adjust control.
            for (int j = 0; j < iNumCtlType; j++)
            {
                AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetControlCaps(CamInfo.CameraID, j, out ctlCap);
                // 相机风扇控制
                if (ctlCap.ControlType == AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_FAN_ADJUST)
                {
                    // 读取配置文件中的信息
                    string strSN = SN;
                    // SN was set by the camera handler triggered above. FanSpeed "128" means half
                    // speed and LedOn "0" means LED off; when Checked changes, the box handlers
                    // also send the value to the camera and write the INI, since they have no
                    // focus test.
                    checkBoxFanHalfSpeed.Checked = ini.readValue(strSN, "FanSpeed") == "128";
                    checkBoxTurnLED.Checked = ini.readValue(strSN, "LedOn") == "0";
                    //更改风扇状态
                    if (!checkBoxFanHalfSpeed.Checked)
                    {
                        // Any state other than half speed or LED off is normalised to 255 in the
                        // INI, so the reads below find either the stored value or 255.
                        ini.writeValue(SN, "FanSpeed", "255");
                    }
                    if (!checkBoxTurnLED.Checked)
                    {
                        ini.writeValue(SN, "LedOn", "255");
                    }
                    string strFanSpeed = ini.readValue(strSN, "FanSpeed");
                    string strLedOn = ini.readValue(strSN, "LedOn");
                    // Both values are pushed to the camera, so the hardware matches the INI each
                    // time the dialog opens.
                    AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_FAN_ADJUST, Convert.ToInt32(strFanSpeed));
                    AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_PWRLED_BRIGNT, Convert.ToInt32(strLedOn));
                }
            }

            //ini配置
            string strGain = ini.readValue(CamInfo.Name, "Gain");
            // Missing INI entries get defaults for this camera name: Gain 0, Offset 0, USBLimit
            // 40; existing values are left alone. The Mono entry, by contrast, is overwritten from
            // the check box on every run.
            if (strGain == string.Empty)
            {
                ini.writeValue(CamInfo.Name, "Gain", "0");
            }
            string strOffst = ini.readValue(CamInfo.Name, "Offset");
            if (strOffst == string.Empty)
            {
                ini.writeValue(CamInfo.Name, "Offset", "0");
            }
            string strUSB = ini.readValue(CamInfo.Name, "USBLimit");
            if (strUSB == string.Empty)
            {
                ini.writeValue(CamInfo.Name, "USBLimit", "40");
            }
            string strMono = checkBox_monoBin.Checked ? "1" : "0";
            ini.writeValue(CamInfo.Name, "Mono", strMono);
            // Mono stacks the controls' windows as it creates them: once shown, each is raised in the order of
            // Controls (last first), so that none stays hidden under the group box.
            this.Shown += (s, e) => { for (int i = Controls.Count - 1; i >= 0; i--) Controls[Controls.Count - 1].BringToFront(); };
        }


        #region
        /// <summary>
        /// Shows the sensor temperature on each tick; the SDK value is in tenths of a degree, e.g.
        /// 253 becomes "T: 25.3". Nothing is read while label_T is hidden, which the camera handler
        /// does for cameras without a temperature control.
        /// </summary>
        private void TimerEvent(object sender, System.EventArgs e)
        {
            if (label_T.Visible)
            {
                int iValue = AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetControlValue(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_TEMPERATURE);
                float fTemp = (float)iValue / 10.0f;
                this.label_T.Text = "T: " + fTemp.ToString();
            }
        }

        /// <summary>
        /// Points xn at this model's element inside the preset file, appending the element when the
        /// file lacks it. A missing file or folder builds a fresh document in memory instead;
        /// nothing is written to disk here, as only button_presetting_more_Click saves. Other read
        /// or parse errors are not caught.
        /// </summary>
        private void loadXMLsetting()
        {
            // parse preset parameters
            XmlReaderSettings settings = new XmlReaderSettings();
            settings.IgnoreComments = true;

            bool bCreateNode = false;
            // check if the xml file exist.
            try
            {
                XmlReader reader = XmlReader.Create(strXMLfile, settings);
                // Load replaces whatever xmlDoc held, so a call after switching camera starts from
                // the file again.
                xmlDoc.Load(reader);
                reader.Close();
                System.Xml.XmlNode root_node = xmlDoc.SelectSingleNode("preSetting");


                string strName;

                bool bFindNode = false;
                // The first child whose element name equals strCameraModule is used; later
                // duplicates are ignored.
                foreach (XmlNode xn_child in root_node)
                {
                    strName = xn_child.Name;
                    if (strName == strCameraModule)
                    {
                        xn = xn_child;
                        bFindNode = true;
                        break;
                    }
                }
                // The new element exists only in memory and gives refreshPreSetting an empty list
                // of user presets.
                if (!bFindNode)
                {
                    System.Xml.XmlElement item;
                    item = xmlDoc.CreateElement(strCameraModule);
                    xn = root_node.AppendChild(item);
                }
            }
            catch (FileNotFoundException)
            {
                bCreateNode = true;
            }
            catch (DirectoryNotFoundException)
            {
                bCreateNode = true;
            }
            // A new document gets a declaration, a preSetting root and the model element; the flag
            // keeps later calls from appending a second declaration and root to the same document.
            if (bCreateNode && bXmlDocCreated == false)
            {
                System.Xml.XmlDeclaration XmlDec;
                System.Xml.XmlElement root;
                System.Xml.XmlElement item;
                XmlDec = xmlDoc.CreateXmlDeclaration("1.0", "utf-8", null);
                xmlDoc.AppendChild(XmlDec);
                root = xmlDoc.CreateElement("preSetting");
                xn = xmlDoc.AppendChild(root);
                item = xmlDoc.CreateElement(strCameraModule);
                xn = xn.AppendChild(item);
                bXmlDocCreated = true;
            }
        }

        /// <summary>
        /// Rebuilds the preset combo: built-in entries come first, followed by one entry per "item"
        /// child of xn, and setting receives the Comment, Gain and Offset text of each item in the
        /// same order.
        /// </summary>
        private void refreshPreSetting()
        {
            //设置预设置框
            setting = new string[xn.ChildNodes.Count, 3];
            // setting is sized by all children, but only "item" elements take a row and advance
            // idx, so trailing rows may stay null.
            XmlNodeList xn_subList = xn.ChildNodes;
            string strName;
            string strX;
            int idx = 0;


            foreach (XmlNode xn1 in xn_subList)
            {
                XmlElement xe = (XmlElement)xn1;
                if (xe.Name != "item")
                {
                    continue;
                }
                // Each child element fills one column by its name; other names are ignored and a
                // repeated name overwrites the earlier value.
                foreach (XmlNode xn2 in xe)
                {
                    strName = xn2.Name;
                    strX = xn2.InnerText;
                    if (strName == "Comment")
                    {
                        setting[idx, 0] = strX;
                    }
                    else if (strName == "Gain")
                    {
                        setting[idx, 1] = strX;
                    }
                    else if (strName == "Offset")
                    {
                        setting[idx, 2] = strX;
                    }
                }
                idx++;
            }
            comboBox_PreSetting.Items.Clear();
            // Built-in gain presets are offered only for cameras reporting ElecPerADU above 0;
            // others get just the manual entry and iFixedSettingCnt 1.
            if (CamInfo.ElecPerADU > 0)
            {
                int i;
                if (Lang == "zh-cn")
                {
                    for (i = 0; i < StrArrayCn.Length; i++)
                    {
                        // The unity-gain entry is listed only when UGain lies strictly between 0
                        // and Gain_LowestRN: with UGain 139 and Gain_LowestRN 252 four entries
                        // appear, with UGain 0 only Low Gain, High Gain and manual. This is why
                        // later code matches built-in presets by text rather than by index.
                        if (i == 1 && !(UGain > 0 && UGain < Gain_LowestRN))
                        {
                            continue;
                        }

                        comboBox_PreSetting.Items.Add(StrArrayCn[i]);
                    }
                }
                else
                {
                    for (i = 0; i < StrArrayEn.Length; i++)
                    {
                        if (i == 1 && !(UGain > 0 && UGain < Gain_LowestRN))
                        {
                            continue;
                        }

                        comboBox_PreSetting.Items.Add(StrArrayEn[i]);
                    }
                }
                // Counts the built-in entries actually added, 3 or 4, so button_preSetting_Click
                // can turn a combo index into a setting row.
                iFixedSettingCnt = comboBox_PreSetting.Items.Count;
            }
            else
            {
                if (Lang == "zh-cn")
                {
                    comboBox_PreSetting.Items.Add(StrArrayCn[(int)PRE_DEF_MANUAL]);
                }
                else
                {
                    comboBox_PreSetting.Items.Add(StrArrayEn[(int)PRE_DEF_MANUAL]);
                }

                iFixedSettingCnt = 1;
            }

            // User items are named by their Comment text, or "setting" plus their 1-based number
            // when the Comment is empty or absent, e.g. an unnamed second item shows as
            // "setting2".
            for (int i = 0; i < Math.Min(idx, setting.GetLength(0)); i++)
            {
                if (setting[i, 0] != null && setting[i, 0].Length > 0)
                {
                    comboBox_PreSetting.Items.Add(setting[i, 0]);
                }
                else
                {
                    comboBox_PreSetting.Items.Add("setting" + (i + 1));
                }
            }
            // Clearing the items removed the selection, so this puts one back; the
            // SelectedIndexChanged event that follows applies no preset unless the combo has
            // focus.
            refreshPreSettingSelectedIndex();
        }
        #endregion
        /// <summary>
        /// Opens a web page chosen by language through the shell. A Win32Exception with the tested
        /// error code and any other exception show their message; other Win32Exceptions are
        /// dropped.
        /// </summary>
        private void pictureBox1_Click(object sender, EventArgs e)
        {
            try
            {
                if (Lang == "zh-cn")
                {
                    System.Diagnostics.Process.Start("http://www.camera-maker.example/");
                }
                else
                {
                    System.Diagnostics.Process.Start("http://imaging-shop.example/");
                }
            }
            catch (System.ComponentModel.Win32Exception noBrowser)
            {
                if (noBrowser.ErrorCode == -2147467259)
                    MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other)
            {
                MessageBox.Show(other.Message);
            }
        }
        /// <summary>
        /// OK and Cancel both just close the form; the designer sets their DialogResult so the
        /// caller can tell them apart, and SetupDialogForm_FormClosing releases the camera and
        /// timer in both cases.
        /// </summary>
        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            Close();
        }
        private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
        {
            Close();
        }
        #region
        /// <summary>
        /// Manual offset change: the value goes to the label, the settings and the INI, and the
        /// preset combo switches to manual since the values no longer match a preset.
        /// </summary>
        private void trackBarOffset_Scroll(object sender, EventArgs e)
        {
            labelValOffset.Text = trackBarOffset.Value.ToString();

            Properties.Settings.Default.Offset = trackBarOffset.Value;
            PreDefineSelectManual();

            ini.writeValue(CamInfo.Name, "Offset", trackBarOffset.Value.ToString());
        }

        /// <summary>
        /// Rebuilds the image-type list from the camera's supported formats. The list stops at
        /// ZALDETIA_IMG_END.
        /// </summary>
        private void RefreshImgType()
        {
            // Index_VCC maps an image-type value to its combo position; it is local and
            // zero-filled, so a type the camera does not list maps to position 0.
            byte[] Index_VCC = new byte[4];
            byte Index_CmbCnt = 0;
            comboBox_ImageType.Items.Clear();
            // Example: formats RAW8, RAW16 and the end marker give the items "RAW8" and "RAW16",
            // Index_ImgType holding the RAW8 and RAW16 values at 0 and 1, and Index_VCC mapping
            // RAW16 to 1. Formats other than the three handled take no position.
            for (byte i = 0; CamInfo.SupportedVideoFormat[i] != AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_END; i++)
            {
                AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE type = CamInfo.SupportedVideoFormat[i];
                switch (type)
                {
                    case AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW8:
                        comboBox_ImageType.Items.Add("RAW8");
                        Index_ImgType[Index_CmbCnt] = (byte)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW8;
                        Index_VCC[(int)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW8] = Index_CmbCnt++;
                        break;
                    case AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16:
                        comboBox_ImageType.Items.Add("RAW16");
                        Index_ImgType[Index_CmbCnt] = (byte)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16;
                        Index_VCC[(int)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16] = Index_CmbCnt++;
                        break;
                    case AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_Y8:
                        comboBox_ImageType.Items.Add("Y8");
                        Index_ImgType[Index_CmbCnt] = (byte)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_Y8;
                        Index_VCC[(int)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_Y8] = Index_CmbCnt++;
                        break;
                }
            }
            // The saved type picks the initial item; setting SelectedIndex fires
            // comboBox_ImageType_SelectedValueChanged, which stores the type again and refreshes
            // the tip text.
            AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE ImgType = (AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE)Properties.Settings.Default.ImageType;
            if (comboBox_ImageType.Items.Count > Index_VCC[(int)ImgType] && Index_VCC[(int)ImgType] >= 0)
            {
                comboBox_ImageType.SelectedIndex = Index_VCC[(int)ImgType];
            }
        }

        /// <summary>
        /// Runs on each camera selection and whenever the Advanced box is toggled. It brings
        /// CamInfo, SN, the preset gain and offset fields and the settings in line with the
        /// selected camera, rebuilds the anti-dew and control lists, then calls RefreshImgType, the
        /// XML preset loading, and comboBox_Ctrl's selection or RefreshCtrlVal to lay out the rows.
        /// </summary>
        private void comboBox_Cameras_SelectedValueChanged(object sender, EventArgs e)
        {
            // Range holders reused as out parameters by every getControlRange call below; their
            // starting values are overwritten before use.
            int iMin = 0;
            int iMax = 65535;

            // Reload discards unsaved changes and restarts from the stored settings, so each pass,
            // including the one checkBox_advance_CheckedChanged triggers, begins from persisted
            // values.
            Properties.Settings.Default.Reload();
            // Enabled list: the dialog manages the camera itself, closing the one it opened last
            // time and opening the new one. Disabled list: the caller owns the open camera, so
            // only its current state is read.
            if (comboBox_Cameras.Enabled)
            {
                //关闭之前打开的相机
                if (oldCamID > -1)
                {
                    AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIACloseCamera(oldCamID);
                }

                AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetCameraProperty(out CamInfo, comboBox_Cameras.SelectedIndex);

                // Read by the constructor's list rules on a later start to prefer this camera.
                Properties.Settings.Default.SelectedCamID = CamInfo.CameraID;

                //检测相机是否被打开
                int iCtlCount;
                // ZALDETIAGetNumOfControls succeeds only for an already opened camera. This tells
                // whether the dialog or the driver owns the open handle.
                if (AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetNumOfControls(CamInfo.CameraID, out iCtlCount) == AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_ERROR_CODE.ZALDETIA_SUCCESS)
                {
                    //已被打开
                    oldCamID = -1;
                }
                else
                {
                    //未被打开
                    oldCamID = CamInfo.CameraID;
                }


                // OpenCamera is called whether or not the camera was already open; a failure shows
                // a message and leaves everything below undone for this selection.
                if (AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAOpenCamera(CamInfo.CameraID) != AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_ERROR_CODE.ZALDETIA_SUCCESS)
                {
                    if (Lang == "zh-cn")
                    {
                        MessageBox.Show("打开相机失败", "错误",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                    else
                    {
                        MessageBox.Show("Failed to open camera", "error",
                              MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                    return;
                }


                // A model different from the one last saved gets fresh defaults: RAW16 when
                // supported, else RAW8, the camera's default USB value, and anti-dew level 1,
                // which is also written to the INI.
                if (CamInfo.Name != Properties.Settings.Default.CamName)
                {
                    Properties.Settings.Default.ImageType = cam.isImgTypeSupported(CamInfo, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16) ? (int)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16 : (int)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW8;
                    //USB带宽重置
                    Properties.Settings.Default.USBTraffic = cam.getDefaultUSBValue(CamInfo);
                    Properties.Settings.Default.AntiDew = 1;
                    ini.writeValue(CamInfo.Name, "AntiDew", "1");
                }
            }
            else
            {
                // With the list locked, the settings follow the running camera: image type from
                // its ROI format, USB limit and anti-dew level from their current control values.
                int CurWidth, CurHeight, CurBin;
                AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE curImaType;
                AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetROIFormat(CamInfo.CameraID, out CurWidth, out CurHeight, out CurBin, out curImaType);
                Properties.Settings.Default.ImageType = (int)curImaType;

                Properties.Settings.Default.USBTraffic = AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetControlValue(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_BANDWIDTHOVERLOAD);

                Properties.Settings.Default.AntiDew = AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetControlValue(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_ANTI_DEW_HEATER);
                ini.writeValue(CamInfo.Name, "AntiDew", AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetControlValue(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_ANTI_DEW_HEATER).ToString());
            }
            AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_ID gainOffset;
            AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetSerialNumber(CamInfo.CameraID, out sn);
            // SN is the serial bytes as hex without separators: BitConverter gives "1A-2B" for the
            // bytes 0x1A, 0x2B and Replace turns it into "1A2B", the INI section used for fan and
            // LED.
            SN = BitConverter.ToString(sn.value.id).Replace("-", "");

            AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CAMERA_INFO CamInfoManual;
            // A second property read by list position supplies the display name and OldElecPerADU.
            AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetCameraProperty(out CamInfoManual, comboBox_Cameras.SelectedIndex);
            //临时保存当前Gain 和 Offset
            OldGain = AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetControlValue(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_GAIN);
            OldElecPerADU = (double)CamInfoManual.ElecPerADU;
            int iLowOffset = 0;
            int iUnityGain = 0;
            int iHighGain = 0;
            int iHighOffset = 0;
            // Only the unity gain from this call is kept, in UGain; the other outputs are
            // discarded.
            AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetLMHGainOffset(CamInfo.CameraID, out iLowOffset, out iUnityGain, out iHighGain, out iHighOffset);
            UGain = iUnityGain;

            // With Advanced hidden, the image type is forced as for a new model and the type combo
            // is disabled.
            if (bHideAdvance)
            {
                Properties.Settings.Default.ImageType = cam.isImgTypeSupported(CamInfo, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16) ? (int)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16 : (int)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW8;
                comboBox_ImageType.Enabled = false;
            }
            else
            {
                comboBox_ImageType.Enabled = true;
            }

            // The temperature display restarts per camera: the label is cleared, and the timer
            // runs again only when the camera reports a temperature range, with label_T and
            // label_C hidden otherwise.
            label_T.Text = String.Empty;
            tmr.Enabled = false;
            // 温度
            bool bTemperature = cam.getControlRange(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_TEMPERATURE, out iMin, out iMax);
            label_T.Visible = bTemperature;
            label_C.Visible = bTemperature;
            if (bTemperature)
            {
                tmr.Enabled = true;
            }

            // Unity Gain = no gain, 1e/ADU
            if (CamInfo.ElecPerADU > 0)
            {
                // Preset gain and offsets are refreshed only for cameras with ElecPerADU above 0;
                // otherwise the fields keep what they held, -1 on the first pass.
                AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetGainOffset(CamInfo.CameraID, out Offset_HighestDR,
                    out Offset_UnityGain, out Gain_LowestRN, out Offset_LowestRN);
            }
            //是正常切换相机 还是 用Settings打开驱动
            bool bSameCam = false;
            // The same model as last saved, with a selectable list, keeps the stored gain, offset
            // and mono bin; otherwise they are taken from the camera's live values below.
            if (comboBox_Cameras.Enabled && CamInfo.Name == Properties.Settings.Default.CamName)
            {
                bSameCam = true;
            }

            // 无滚轮框
            comboBox_Ctrl.Items.Clear();
            // szCtrlArray is rewritten from position 0 in step with the cleared comboBox_Ctrl.
            cCtrlCount = 0;
            // Gain
            if (cam.getControlRange(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_GAIN, out iMin, out iMax) && !bSameCam)
            {
                Properties.Settings.Default.Gain = AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetControlValue(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_GAIN);
            }
            // Brightness
            if (cam.getControlRange(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_BRIGHTNESS, out iMin, out iMax) && !bSameCam)
            {
                Properties.Settings.Default.Offset = AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetControlValue(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_BRIGHTNESS);
            }
            // Mono Bin setting
            if (cam.getControlRange(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_MONO_BIN, out iMin, out iMax))
            {
                if (!bSameCam)
                {
                    // Live mono-bin state: any value above 0 counts as on.
                    Properties.Settings.Default.MonoBin = AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetControlValue(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_MONO_BIN) > 0 ? true : false;
                }

                checkBox_monoBin.Visible = true;
                checkBox_monoBin.Checked = Properties.Settings.Default.MonoBin;

                // The INI Mono entry, when present, overrides the settings value; changing Checked
                // here writes nothing back because checkBox_monoBin_CheckedChanged needs focus.
                string strMono = ini.readValue(CamInfo.Name, "Mono");
                if (strMono != string.Empty)
                {
                    checkBox_monoBin.Checked = Convert.ToInt32(strMono) == 1;
                }
            }
            else
            {
                checkBox_monoBin.Visible = false;
            }

            // ini配置
            string strGain = ini.readValue(CamInfo.Name, "Gain");
            // Same defaults as in the constructor, now for the newly selected camera name.
            if (strGain == string.Empty)
            {
                ini.writeValue(CamInfo.Name, "Gain", "0");
            }
            string strOffst = ini.readValue(CamInfo.Name, "Offset");
            if (strOffst == string.Empty)
            {
                ini.writeValue(CamInfo.Name, "Offset", "0");
            }
            string strUSB = ini.readValue(CamInfo.Name, "USBLimit");
            if (strUSB == string.Empty)
            {
                ini.writeValue(CamInfo.Name, "USBLimit", "40");
            }
            string strMono1 = checkBox_monoBin.Checked ? "1" : "0";
            ini.writeValue(CamInfo.Name, "Mono", strMono1);

            // 控制区域
            // Anti_Dew_Heater
            if (cam.getControlRange(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_ANTI_DEW_HEATER, out iMin, out iMax))
            {
                label_antiDew.Visible = true;
                comboBox_antiDew.Visible = true;
                checkBox_AntiDewAndCoolerLinkage.Visible = true;

                comboBox_antiDew.Items.Clear();
                // The list length follows the control's maximum: 1 gives Off/On and 2 gives
                // Off/Low/High, so an item's index equals the heater level. Any other maximum
                // leaves the list empty.
                if (iMax == 1)
                {
                    if (Lang == "zh-cn")
                    {
                        comboBox_antiDew.Items.Add("关");
                        comboBox_antiDew.Items.Add("开");
                    }
                    else
                    {
                        comboBox_antiDew.Items.Add("Off");
                        comboBox_antiDew.Items.Add("On");
                    }
                }
                else if (iMax == 2)
                {
                    if (Lang == "zh-cn")
                    {
                        comboBox_antiDew.Items.Add("关");
                        comboBox_antiDew.Items.Add("低");
                        comboBox_antiDew.Items.Add("高");
                    }
                    else
                    {
                        comboBox_antiDew.Items.Add("Off");
                        comboBox_antiDew.Items.Add("Low");
                        comboBox_antiDew.Items.Add("High");
                    }
                }

                // The saved level is capped at the control's maximum before it becomes the combo
                // index, e.g. a stored 2 on an Off/On camera becomes 1.
                Properties.Settings.Default.AntiDew = Math.Min(Properties.Settings.Default.AntiDew, iMax);

                int iAntiDew;
                string StrAntiDewValue = ini.readValue(CamInfo.Name, "AntiDew");
                // The INI entry reduces to 0 for "0" and to 1 for anything else, including a
                // missing entry, and is written back capped at iMax.
                iAntiDew = (StrAntiDewValue == "0") ? 0 : 1;

                if (iAntiDew == 0 || iAntiDew == 1)
                {
                    ini.writeValue(CamInfo.Name, "AntiDew", Math.Min(iAntiDew, iMax).ToString());
                }

                // The index change runs comboBox_antiDew_SelectedIndexChanged, which returns
                // without writing because the combo has no focus.
                comboBox_antiDew.SelectedIndex = Properties.Settings.Default.AntiDew;
            }
            else
            {
                label_antiDew.Visible = false;
                comboBox_antiDew.Visible = false;
                checkBox_AntiDewAndCoolerLinkage.Visible = false;
            }

            // USB Traffic
            if (cam.getControlRange(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_BANDWIDTHOVERLOAD, out iMin, out iMax) && (!bHideAdvance))
            {
                // USB limit is the only entry this handler adds to comboBox_Ctrl, and only when
                // Advanced is shown; bUSBWaring then adds the USB hint to the tip text.
                bUSBWaring = true;

                if (Lang == "zh-cn")
                {
                    comboBox_Ctrl.Items.Add("USB带宽");
                    label_USBLimit.Text = "USB带宽";
                }
                else
                {
                    comboBox_Ctrl.Items.Add("USB Limit");
                    label_USBLimit.Text = "USB Limit";
                }
                szCtrlArray[cCtrlCount++] = (byte)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_BANDWIDTHOVERLOAD;
            }
            else
            {
                bUSBWaring = false;
            }

            // 相机风扇控制
            if (cam.getControlRange(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_FAN_ADJUST, out iMin, out iMax) && (!bHideAdvance))
            {
                // The same fan and LED sync as in the constructor, now for the selected camera's
                // serial and only with Advanced shown.
                string strSN = SN;
                checkBoxFanHalfSpeed.Checked = ini.readValue(strSN, "FanSpeed") == "128";
                checkBoxTurnLED.Checked = ini.readValue(strSN, "LedOn") == "0";
                //更改风扇状态
                if (!checkBoxFanHalfSpeed.Checked)
                {
                    ini.writeValue(SN, "FanSpeed", "255");
                }
                if (!checkBoxTurnLED.Checked)
                {
                    ini.writeValue(SN, "LedOn", "255");
                }
                string strFanSpeed = ini.readValue(strSN, "FanSpeed");
                string strLedOn = ini.readValue(strSN, "LedOn");
                AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_FAN_ADJUST, Convert.ToInt32(strFanSpeed));
                AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_PWRLED_BRIGNT, Convert.ToInt32(strLedOn));
            }

            //相机列表中显示的名称
            string strCtrlTypeName = string.Empty;
            // The list label prefers the ID stored in the camera and falls back to "(IDn)";
            // rewriting the item also drops any " opened" mark.
            if (AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetID(CamInfo.CameraID, out gainOffset) == AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_ERROR_CODE.ZALDETIA_SUCCESS //有此特性
                    && gainOffset.ID != string.Empty)
            {
                strCtrlTypeName = CamInfoManual.Name + "(" + gainOffset.ID + ")";
            }
            else
            {
                strCtrlTypeName = CamInfoManual.Name + "(ID" +
                    CamInfoManual.CameraID + ")";
            }
            if (comboBox_Cameras.Text != strCtrlTypeName)
            {
                comboBox_Cameras.Items[comboBox_Cameras.SelectedIndex] = strCtrlTypeName;
                comboBox_Cameras.Text = strCtrlTypeName;
            }

            // With Advanced hidden, the offset is forced to the lowest-read-noise offset when
            // known and the USB limit to the bottom of its range.
            if (bHideAdvance)
            {
                if (CamInfo.ElecPerADU > 0)
                {
                    AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetGainOffset(CamInfo.CameraID, out Offset_HighestDR,
                    out Offset_UnityGain, out Gain_LowestRN, out Offset_LowestRN);

                    if (Offset_LowestRN > -1)
                    {
                        Properties.Settings.Default.Offset = Offset_LowestRN;//自动刷新slide状态
                    }

                }
                // USB Traffic
                if (cam.getControlRange(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_BANDWIDTHOVERLOAD, out iMin, out iMax))
                {
                    Properties.Settings.Default.USBTraffic = iMin;//最低带宽
                }
            }
            //通过语言改变标题栏 和 增益偏移
            if (Lang == "zh-cn")
            {
                label_gain.Text = "增益";
                label_offset.Text = "偏移";
                label_FanSpeed.Text = "风扇转速";
                label_LED.Text = "LED亮度";
                checkBoxFanHalfSpeed.Text = "风扇半速";
                checkBoxTurnLED.Text = "关闭LED";
            }
            else
            {
                label_gain.Text = "Gain";
                label_offset.Text = "Offset";
                label_FanSpeed.Text = "FanSpeed";
                label_LED.Text = "LED";
                checkBoxFanHalfSpeed.Text = "Fan Half Speed";
                checkBoxTurnLED.Text = "Turn Off LED";
            }
            // Called after every ImageType change above, so the combo selection matches the final
            // value.
            RefreshImgType();

            // Gain or other slider ctrl
            if (comboBox_Ctrl.Items.Count > 0)
            {
                // Selecting entry 0 of the freshly filled list fires
                // comboBox_Ctrl_SelectedIndexChanged, which runs RefreshCtrlVal; without entries
                // RefreshCtrlVal is called directly, so every pass that reaches here refreshes the
                // layout.
                trackBar_Ctrl.Visible = true;
                labelVal_Ctrl.Visible = true;
                label_USBLimit.Visible = true;
                comboBox_Ctrl.SelectedIndex = 0;
            }
            else
            {
                comboBox_Ctrl.Visible = false;
                trackBar_Ctrl.Visible = false;
                labelVal_Ctrl.Visible = false;
                label_USBLimit.Visible = false;
                RefreshCtrlVal();
            }

            // Bayer Pattern
            if (CamInfo.IsColorCam == AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_BOOL.ZALDETIA_TRUE)
            {
                // The Bayer order is shown only for colour cameras; a pattern outside the four
                // cases leaves just the prefix.
                label_bayerPattern.Visible = true;
                label_bayerPattern.Text = "Bayer Pattern: ";
                switch (CamInfo.BayerPattern)
                {
                    case AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_BAYER_PATTERN.ZALDETIA_BAYER_BG:
                        label_bayerPattern.Text += "BGGR";
                        break;
                    case AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_BAYER_PATTERN.ZALDETIA_BAYER_RG:
                        label_bayerPattern.Text += "RGGB";
                        break;
                    case AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_BAYER_PATTERN.ZALDETIA_BAYER_GB:
                        label_bayerPattern.Text += "GBRG";
                        break;
                    case AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_BAYER_PATTERN.ZALDETIA_BAYER_GR:
                        label_bayerPattern.Text += "GRBG";
                        break;
                }
            }
            else
            {
                label_bayerPattern.Visible = false;
            }

            // Camera ID
            button_cameraID.Visible = CamInfo.IsUSB3Camera == AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_BOOL.ZALDETIA_TRUE ||
                    CamInfo.Name.Contains("Mini");

            //预设置
            string[] strarrayCameraInfo = CamInfo.Name.Split(new string[] { "ZALDETIA", "M" },
                StringSplitOptions.RemoveEmptyEntries);
            // The model element name is "ZALDETIA" plus the second non-empty piece of CamInfo.Name
            // after splitting on "ZALDETIA" and "M"; a name giving fewer than two pieces throws
            // here.
            strCameraModule = "ZALDETIA" + strarrayCameraInfo[1];

            // The XML must be loaded first: refreshPreSetting reads xn and fills setting, and the
            // saved preset name is then looked up among the rebuilt items.
            loadXMLsetting();
            refreshPreSetting();

            //数据保存处理
            if (CamInfo.Name == Properties.Settings.Default.CamName)
            {
                // A saved name that is not listed leaves the selection as it is (as .NET does; Mono would clear it).
                if (comboBox_PreSetting.Items.Contains(Properties.Settings.Default.PreDefine))
                    comboBox_PreSetting.SelectedItem = Properties.Settings.Default.PreDefine;
            }
            else
            {
                // A different model starts on the manual preset.
                PreDefineSelectManual();
            }

            //USB Type
            if (CamInfo.IsUSB3Host == AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_BOOL.ZALDETIA_TRUE)
            {
                label_USBHost.Text = "via USB3";
            }
            else
            {
                label_USBHost.Text = "via USB2";
            }

            // Recording the name makes the next pass for this model count as the same camera.
            Properties.Settings.Default.CamName = CamInfo.Name;

            toolTip1.SetToolTip(comboBox_Cameras, comboBox_Cameras.Text);
        }
        #endregion
        /// <summary>
        /// Selects the manual entry by its localized text and stores the resulting combo text as
        /// the saved preset. The selection change runs comboBox_PreSetting_SelectedIndexChanged,
        /// which, with focus on another control, only marks the manual state without applying
        /// anything.
        /// </summary>
        private void PreDefineSelectManual()
        {
            /* 默认为manual调 */
            if (Lang == "zh-cn")
            {
                comboBox_PreSetting.SelectedItem = StrArrayCn[3];
            }
            else
            {
                comboBox_PreSetting.SelectedItem = StrArrayEn[3];
            }

            Properties.Settings.Default.PreDefine = comboBox_PreSetting.Text;
        }

        private void comboBox_ImageType_SelectedValueChanged(object sender, EventArgs e)
        {
            // The combo position is turned back into an image-type value through Index_ImgType.
            Properties.Settings.Default.ImageType = Index_ImgType[comboBox_ImageType.SelectedIndex];
            // The guide warning applies when the name lacks "mini", the type is RAW16 and the
            // camera is not USB3; the tip box is hidden when neither warning applies.
            bGuidWarning = (CamInfo.Name.ToLower().IndexOf("mini") < 0 &&
                Properties.Settings.Default.ImageType == (int)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16 &&
                CamInfo.IsUSB3Camera == AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_BOOL.ZALDETIA_FALSE);
            text_tips.Visible = (bGuidWarning || bUSBWaring);
            // Both warnings are joined with "| ", giving "Tip: <guide text>| <USB text>".
            text_tips.Text = "Tip: ";
            if (bGuidWarning)
            {
                // guiding won't work in RAW16 mode under USB2
                text_tips.Text += strGuidWarning;
            }
            if (bUSBWaring)
            {
                if (bGuidWarning)
                {
                    text_tips.Text += "| ";
                }
                // if you can't get image then turn down the "USB Limit"
                text_tips.Text += strUSBWarning;
            }
        }

        #region
        /// <summary>
        /// Shows or hides each control row for the current camera and mode, loads slider values
        /// from the INI, then re-stacks the shown rows into the designer slots and resizes the
        /// form, group box, buttons and tip box. It runs after each preset application and camera
        /// pass; all positions are computed from the stored baselines, so repeated calls give the
        /// same layout.
        /// </summary>
        private void RefreshCtrlVal()
        {
            int iValue = 0;
            int Min, Max;
            int iSelChkCnt, iRowSpace, iTextTipsTopHeight;
            int UnityGain = 0;
            // One flag per layout slot: gain, offset, control slider, anti-dew linkage, fan and
            // LED, log; a true flag claims the next free slot.
            Boolean[] bCtrlSelectChecked_arry = new Boolean[6] { false, false, false, false, false, false };
            int CtrlNum;

            bool[] bCtrlSelectChecked = bCtrlSelectChecked_arry;
            AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetNumOfControls(CamInfo.CameraID, out CtrlNum);
            // Gain
            if (cam.getControlRange(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_GAIN, out Min, out Max))
            {
                bCtrlSelectChecked[0] = true;
                label_gain.Visible = true;
                trackBarGain.Visible = true;
                labelValGain.Visible = true;

                if (CamInfo.IsUSB3Camera == AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_BOOL.ZALDETIA_TRUE && Gain_LowestRN > -1)
                {
                    // USB3 cameras with a known lowest-read-noise gain get that gain as the slider
                    // maximum, e.g. a range of 0 to 570 with Gain_LowestRN 252 becomes 0 to 252.
                    Max = Gain_LowestRN;
                }

                trackBarGain.Minimum = Min;
                trackBarGain.Maximum = Max;

                UnityGain = UGain;
                // The marker goes to UGain, including 0; a negative UGain puts it at 0 and clears
                // the tooltip.
                if (UnityGain > -1)
                {
                    trackBarGain.MarkerPosition = UnityGain;
                    // Unity gain (Toolips提示)
                    String str = String.Format("unity gain: {0}", UnityGain);
                    toolTip1.SetToolTip(trackBarGain, str);
                }
                else
                {
                    trackBarGain.MarkerPosition = 0;
                    toolTip1.SetToolTip(trackBarGain, String.Empty);
                }

                // 如果设置中保存的参数超过了本相机的范围，那么就将参数设置为最小值
                Properties.Settings.Default.Gain = Properties.Settings.Default.Gain > Max ? Max : Properties.Settings.Default.Gain;
                // The settings gain is clamped to the slider range, so the in-range test below
                // passes whenever Min is not above Max.
                Properties.Settings.Default.Gain = Properties.Settings.Default.Gain < Min ? Min : Properties.Settings.Default.Gain;

                if (Properties.Settings.Default.Gain >= Min && Properties.Settings.Default.Gain <= Max)
                {
                    string strGain = ini.readValue(CamInfo.Name, "Gain");
                    int gainValue = 0;
                    // The slider shows the INI gain, held within the slider's range, rather than
                    // the settings value. An unreadable entry parses to 0.
                    int.TryParse(strGain, out gainValue);//文件损坏返回0
                    // Example: INI "600" with a range of 0 to 252 shows 252; an unreadable entry
                    // parses to 0 and shows Min when Min is above 0.
                    gainValue = Math.Max(Min, Math.Min(Max, gainValue));
                    trackBarGain.Value = gainValue;
                    labelValGain.Text = gainValue.ToString();//刷新
                }

            }
            else
            {
                label_gain.Visible = false;
                trackBarGain.Visible = false;
                labelValGain.Visible = false;
            }

            // Offset = Brightness
            if (cam.getControlRange(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_BRIGHTNESS, out Min, out Max) &&
                !bHideAdvance)
            {
                bCtrlSelectChecked[1] = true;
                label_offset.Visible = true;
                trackBarOffset.Visible = true;
                labelValOffset.Visible = true;
                bOffsetVisual = true;

                // The offset slider takes the control's range; its value comes from the INI Offset
                // entry.
                trackBarOffset.SetRange(Min, Max);

                iValue = Properties.Settings.Default.Offset;
                string strOffset = ini.readValue(CamInfo.Name, "Offset");
                // TryParse replaces the settings value read above in every case, with 0 when the
                // INI text is not a number, and the result is then clamped to the range.
                int.TryParse(strOffset, out iValue);

                iValue = iValue > Max ? Max : iValue;
                iValue = iValue < Min ? Min : iValue;
                if (iValue >= Min && iValue <= Max)
                {
                    trackBarOffset.Value = iValue;
                    labelValOffset.Text = iValue.ToString();
                }

            }
            else
            {
                label_offset.Visible = false;
                trackBarOffset.Visible = false;
                labelValOffset.Visible = false;
                bOffsetVisual = false;
            }

            // The linkage check box gets a slot only with Advanced shown; the anti-dew combo
            // itself sits outside the group and is handled by the camera handler.
            if (cam.getControlRange(CamInfo.CameraID,
                AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_ANTI_DEW_HEATER, out Min, out Max)
                && (!bHideAdvance))
            {
                bCtrlSelectChecked[3] = true;
                checkBox_AntiDewAndCoolerLinkage.Visible = true;

            }
            else
            {
                checkBox_AntiDewAndCoolerLinkage.Visible = false;
            }
            // 风扇控制
            if (cam.getControlRange(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_FAN_ADJUST, out Min, out Max)
                && (!bHideAdvance))
            {

                // Fan and LED share one slot: the half-speed and LED-off check boxes are shown
                // while the sliders and their value labels stay hidden in both branches.
                checkBoxFanHalfSpeed.Visible = true;
                label_FanSpeed.Visible = false;
                trackBar_FanSpeed.Visible = false;
                labelValFanSpeed.Visible = false;

                bCtrlSelectChecked[4] = true;
                checkBoxTurnLED.Visible = true;
                label_LED.Visible = false;
                trackBar_LED.Visible = false;
                labelValLED.Visible = false;
            }
            else
            {
                checkBoxFanHalfSpeed.Visible = false;
                label_FanSpeed.Visible = false;
                trackBar_FanSpeed.Visible = false;
                labelValFanSpeed.Visible = false;
                checkBoxTurnLED.Visible = false;
                label_LED.Visible = false;
                trackBar_LED.Visible = false;
                labelValLED.Visible = false;
            }
            //日志
            if (!bHideAdvance)
            {
                bCtrlSelectChecked[5] = true;
                lbLog.Visible = true;
                btnDelLog.Visible = true;
                btnOpenLog.Visible = true;
            }
            else
            {
                bCtrlSelectChecked[5] = false;
                lbLog.Visible = false;
                btnDelLog.Visible = false;
                btnOpenLog.Visible = false;
            }


            AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE ctrlType = AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_GAIN;

            // 特殊设置区
            int index = comboBox_Ctrl.SelectedIndex;

            // Only the control-slider slot depends on comboBox_Ctrl; its selected index picks the
            // control type out of szCtrlArray.
            if (index > -1)
            {
                bCtrlSelectChecked[2] = true;
                ctrlType = (AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE)szCtrlArray[index];
                switch (ctrlType)
                {
                    case AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_GAIN:
                        iValue = Properties.Settings.Default.Gain; break;
                    case AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_GAMMA:
                        iValue = Properties.Settings.Default.Gamma; break;
                    case AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_WB_R:
                        iValue = Properties.Settings.Default.Red; break;
                    case AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_WB_B:
                        iValue = Properties.Settings.Default.Blue; break;
                    case AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_BRIGHTNESS:
                        iValue = Properties.Settings.Default.Offset; break;
                    case AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_BANDWIDTHOVERLOAD:
                        iValue = Properties.Settings.Default.USBTraffic; break;
                    case AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_OVERCLOCK:
                        iValue = Properties.Settings.Default.OverCLK; break;
                    case AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_HARDWARE_BIN:
                        iValue = Properties.Settings.Default.HardBin; break;
                    case AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_HIGH_SPEED_MODE:
                        iValue = Properties.Settings.Default.HighSpeedMode; break;
                    default:
                        break;
                }

                // Stored so trackBar_Ctrl_Scroll routes slider moves to the matching setting.
                Properties.Settings.Default.CtrlType = (int)ctrlType;

                cam.getControlRange(CamInfo.CameraID, ctrlType, out Min, out Max);

                trackBar_Ctrl.SetRange(Min, Max);
                // Whatever value the switch chose, the slider shows the INI USBLimit entry, 0 when
                // unreadable, clamped to the control's range.
                string strUSBLimit = ini.readValue(CamInfo.Name, "USBLimit");
                int.TryParse(strUSBLimit, out iValue);

                iValue = iValue > Max ? Max : iValue;
                iValue = iValue < Min ? Min : iValue;

                if (iValue >= Min && iValue <= Max)
                {
                    trackBar_Ctrl.Value = iValue;
                    labelVal_Ctrl.Text = iValue.ToString();
                }
            }

            // Gain或者Brightness需要调整空间
            iRowSpace = 0;
            // Layout: gain keeps slot 0, and each later shown row moves to slot iSelChkCnt, the
            // next free one. iRowSpace adds 20 pixels after a slider row, and a later check box
            // row resets it to 0.
            iSelChkCnt = 0;
            iTextTipsTopHeight = 0;
            if (bCtrlSelectChecked[0])
            {
                iSelChkCnt++;
            }
            // Offset takes slot 1 when gain is shown and slot 0 otherwise, e.g. with gain hidden
            // it moves up to label_gain's designer Top of 181.
            if (bCtrlSelectChecked[1])
            {
                label_offset.Top = iCtrlTop[iSelChkCnt, 0];
                trackBarOffset.Top = iCtrlTop[iSelChkCnt, 1];
                labelValOffset.Top = iCtrlTop[iSelChkCnt, 2];
                iSelChkCnt++;
                iRowSpace = 20;
            }
            if (bCtrlSelectChecked[2])
            {
                comboBox_Ctrl.Top = iCtrlTop[iSelChkCnt, 0];
                trackBar_Ctrl.Top = iCtrlTop[iSelChkCnt, 1];
                labelVal_Ctrl.Top = iCtrlTop[iSelChkCnt, 2];
                iSelChkCnt++;
                iRowSpace = 20;
            }
            if (bCtrlSelectChecked[3])
            {
                checkBox_AntiDewAndCoolerLinkage.Top = iCtrlTop[iSelChkCnt, 0];
                iSelChkCnt++;
                iRowSpace = 0;
            }
            // The fan and LED check boxes sit side by side, so both take column 0 of the same
            // slot.
            if (bCtrlSelectChecked[4])
            {
                checkBoxFanHalfSpeed.Top = iCtrlTop[iSelChkCnt, 0];
                checkBoxTurnLED.Top = iCtrlTop[iSelChkCnt, 0];
                iSelChkCnt++;
                iRowSpace = 0;
            }
            // The log label takes column 0, and both log buttons take column 1 of the same slot.
            if (bCtrlSelectChecked[5])
            {
                lbLog.Top = iCtrlTop[iSelChkCnt, 0];
                btnOpenLog.Top = iCtrlTop[iSelChkCnt, 1];
                btnDelLog.Top = iCtrlTop[iSelChkCnt, 1];
                iSelChkCnt++;
            }
            //设置相对位置
            if (iSelChkCnt != 0)
            {
                // The height change is the Top of the last used slot minus the Top of the log
                // slot: with all six rows it is 0, with gain alone it is 181 - 345 = -164, which
                // shrinks the form and group box and moves the buttons and tip up by that amount.
                iTextTipsTopHeight = iCtrlTop[iSelChkCnt - 1, 0] - iCtrlTop[5, 0];
                this.Height = This_Height + iTextTipsTopHeight + iRowSpace;
                groupBox1.Height = groupboxHeight + iTextTipsTopHeight + iRowSpace;
                cmdOK.Top = buttonOKTop + iTextTipsTopHeight + iRowSpace;
                cmdCancel.Top = buttonCancelTop + iTextTipsTopHeight + iRowSpace;
                groupBox1.Visible = true;
                text_tips.Top = text_tips_Top + iTextTipsTopHeight + iRowSpace;
            }
            else if (iSelChkCnt == 0)
            {
                // With no rows at all, the group box is hidden and everything below moves up by
                // its full designer height of 226.
                groupBox1.Visible = false;
                iTextTipsTopHeight = -groupboxHeight;
                this.Height = This_Height + iTextTipsTopHeight;
                groupBox1.Height = groupboxHeight + iTextTipsTopHeight;
                cmdOK.Top = buttonOKTop + iTextTipsTopHeight;
                cmdCancel.Top = buttonCancelTop + iTextTipsTopHeight;
                text_tips.Top = text_tips_Top + iTextTipsTopHeight;
            }



        }

        /// <summary>
        /// Any selection in the control list, including the programmatic one from the camera
        /// handler, rebuilds the rows.
        /// </summary>
        private void comboBox_Ctrl_SelectedIndexChanged(object sender, EventArgs e)
        {
            RefreshCtrlVal();
        }
        #endregion
        /// <summary>
        /// Routes the slider value to the setting of the control type RefreshCtrlVal stored; a type
        /// outside the cases changes no setting. The INI USBLimit entry is written on every move
        /// whatever the type.
        /// </summary>
        private void trackBar_Ctrl_Scroll(object sender, EventArgs e)
        {
            int CtrlType = Properties.Settings.Default.CtrlType;
            switch (CtrlType)
            {
                case (int)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_GAIN:
                    Properties.Settings.Default.Gain = trackBar_Ctrl.Value;
                    break;
                case (int)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_GAMMA:
                    Properties.Settings.Default.Gamma = trackBar_Ctrl.Value;
                    break;
                case (int)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_WB_R:
                    Properties.Settings.Default.Red = trackBar_Ctrl.Value;
                    break;
                case (int)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_WB_B:
                    Properties.Settings.Default.Blue = trackBar_Ctrl.Value;
                    break;
                case (int)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_BRIGHTNESS:
                    Properties.Settings.Default.Offset = trackBar_Ctrl.Value;
                    break;
                case (int)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_BANDWIDTHOVERLOAD:
                    Properties.Settings.Default.USBTraffic = trackBar_Ctrl.Value;
                    break;
                case (int)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_OVERCLOCK:
                    Properties.Settings.Default.OverCLK = trackBar_Ctrl.Value;
                    break;
                case (int)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_HARDWARE_BIN:
                    Properties.Settings.Default.HardBin = trackBar_Ctrl.Value;
                    break;
                case (int)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_HIGH_SPEED_MODE:
                    Properties.Settings.Default.HighSpeedMode = trackBar_Ctrl.Value;
                    break;
                default:
                    break;
            }
            labelVal_Ctrl.Text = trackBar_Ctrl.Value.ToString();
            ini.writeValue(CamInfo.Name, "USBLimit", trackBar_Ctrl.Value.ToString());
        }

        /// <summary>
        /// Closes the camera only when the dialog opened it itself (enabled list and oldCamID set),
        /// then stops and disposes the temperature timer; this handler saves no settings.
        /// </summary>
        private void SetupDialogForm_FormClosing(object sender, FormClosingEventArgs e)
        {

            if (comboBox_Cameras.Enabled && oldCamID > -1)
            {
                AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIACloseCamera(oldCamID);
            }

            if (tmr != null)
            {
                tmr.Stop();
                tmr.Dispose();
            }
        }

        /// <summary>
        /// Shared step of the built-in presets: when the previous preset was manual, its USB limit
        /// and image type are saved first, then both are reset to the camera's default USB value
        /// and RAW16, or RAW8 without RAW16 support.
        /// </summary>
        private void PreSetting()
        {
            if (bPreSelectManual)
            {
                manualUsbtraffic = Properties.Settings.Default.USBTraffic;
                manualImgtype = Properties.Settings.Default.ImageType;
            }
            Properties.Settings.Default.USBTraffic = cam.getDefaultUSBValue(CamInfo);
            if (cam.isImgTypeSupported(CamInfo, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16))
            {
                Properties.Settings.Default.ImageType = (int)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW16;
            }
            else
            {
                Properties.Settings.Default.ImageType = (int)AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_IMG_TYPE.ZALDETIA_IMG_RAW8;
            }
        }
        /// <summary>
        /// Highest-dynamic-range preset: offset from Offset_HighestDR and gain 0. Manual values are
        /// saved first when leaving the manual preset; cameras without ElecPerADU return right
        /// after that, with nothing applied.
        /// </summary>
        private void Lgain()
        {
            if (bPreSelectManual)
            {
                manualGain = Properties.Settings.Default.Gain;
                manualOffset = Properties.Settings.Default.Offset;
            }
            if (CamInfo.ElecPerADU > 0)
            {
                Properties.Settings.Default.Offset = Offset_HighestDR;
            }
            else
            {
                return;
            }
            int Max; int Min;
            cam.getControlRange(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_BRIGHTNESS, out Min, out Max);
            if (Properties.Settings.Default.Offset < Min || Properties.Settings.Default.Offset > Max)
            {
                // An offset outside the control range is replaced by a point one eighth of the way
                // up, e.g. a range of 0 to 80 gives 10, written to settings and INI.
                Properties.Settings.Default.Offset = Min + (Max - Min) / 8;
                ini.writeValue(CamInfo.Name, "Offset", (Min + (Max - Min) / 8).ToString());
            }


            // Gain 0 goes into settings and INI; PreSetting, RefreshImgType and RefreshCtrlVal
            // then apply the image type and USB defaults and redraw the rows.
            Properties.Settings.Default.Gain = 0;
            ini.writeValue(CamInfo.Name, "Gain", "0");

            PreSetting();
            RefreshImgType();
            RefreshCtrlVal();
        }
        /// <summary>
        /// Converts OldGain into a linear multiplier, multiplies it by OldElecPerADU and maps the
        /// product back to a gain step, returning -1 when the product falls outside the handled
        /// range. Names containing "120" use a piecewise scale where each block of 16 steps doubles
        /// the multiplier; other names use 10 to the power gain / 200.
        /// </summary>
        private int CalcUnityGain(String CCDName)
        {
            int new_Gain = -1;
            double dCalcVal;
            //120系列 增益和面阵转换公式不同
            if (CCDName.IndexOf("120") > -1)
            {
                if (OldGain >= 0 && OldGain < 16)
                {
                    // Example: OldGain 40 lies in 32 to 47, giving 4 + 8 * 4 / 16 = 6; with
                    // OldElecPerADU 3.0 the product is 18, which the inverse ladder below maps to
                    // (18 - 16) / 16 * 16 + 64 = 66.
                    dCalcVal = 1.0 + (double)OldGain / 16.0;
                }
                else if (OldGain >= 16 && OldGain < 32)
                {
                    dCalcVal = 2.0 + (double)(OldGain - 16) * 2.0 / 16.0;
                }
                else if (OldGain >= 32 && OldGain < 48)
                {
                    dCalcVal = 4.0 + (double)(OldGain - 32) * 4.0 / 16.0;
                }
                else if (OldGain >= 48 && OldGain < 64)
                {
                    dCalcVal = 8.0 + (double)(OldGain - 48) * 8.0 / 16.0;
                }
                else if (OldGain >= 64 && OldGain < 80)
                {
                    dCalcVal = OldGain - 48;
                }
                else
                {
                    // Steps from 80 up add 32 per 20 steps, e.g. 90 gives 32 + 10 * 32 / 20 = 48.
                    dCalcVal = 32.0 + (double)(OldGain - 80) * 32.0 / 20.0;
                }
                float fUnityGain = (float)(OldElecPerADU * dCalcVal);
                // Inverse of the ladder above; products below 1.0 or from 64.0 up leave -1.
                if (fUnityGain >= 1.0 && fUnityGain < 2.0)
                {
                    new_Gain = (int)((fUnityGain - 1.0) * 16.0);
                }
                else if (fUnityGain >= 2.0 && fUnityGain < 4.0)
                {
                    new_Gain = (int)((fUnityGain - 2.0) / 2.0 * 16.0) + 16;
                }
                else if (fUnityGain >= 4.0 && fUnityGain < 8.0)
                {
                    new_Gain = (int)((fUnityGain - 4.0) / 4.0 * 16.0) + 32;
                }
                else if (fUnityGain >= 8.0 && fUnityGain < 16.0)
                {
                    new_Gain = (int)((fUnityGain - 8.0) / 8.0 * 16.0) + 48;
                }
                else if (fUnityGain >= 16.0 && fUnityGain < 32.0)
                {
                    new_Gain = (int)((fUnityGain - 16.0) / 16.0 * 16.0) + 64;
                }
                else if (fUnityGain >= 32.0 && fUnityGain < 64.0)
                {
                    new_Gain = (int)((fUnityGain - 32.0) / 32.0 * 20.0) + 80;
                }
            }
            else
            {
                // Example: OldGain 0 gives multiplier 1; with OldElecPerADU 3.2 the product is 3.2
                // and 200 * log10(3.2) = 101.03 truncates to 101. A product of 1.0 or less returns
                // -1.
                dCalcVal = (float)Math.Pow(10, (double)(OldGain / 200.0));
                float fUnityGain = (float)(OldElecPerADU * dCalcVal);
                if (fUnityGain > 1.0)
                    new_Gain = (int)(200.0 * Math.Log10((double)fUnityGain));
            }
            return new_Gain;
        }

        /// <summary>
        /// Unity-gain preset: offset from Offset_UnityGain and gain UGain clamped to the gain
        /// range, both written to settings and INI. Like Lgain it saves manual values first and
        /// returns early for cameras without ElecPerADU.
        /// </summary>
        private void Hgain()
        {
            if (bPreSelectManual)
            {
                manualGain = Properties.Settings.Default.Gain;
                manualOffset = Properties.Settings.Default.Offset;
            }
            if (CamInfo.ElecPerADU > 0)
            {
                Properties.Settings.Default.Offset = Offset_UnityGain;
            }
            else
            {
                return;
            }
            int Max; int Min;
            cam.getControlRange(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_BRIGHTNESS, out Min, out Max);
            if (Properties.Settings.Default.Offset < Min || Properties.Settings.Default.Offset > Max)
            {
                // An out-of-range offset falls back to one sixth of the range, e.g. 0 to 120 gives
                // 20.
                Properties.Settings.Default.Offset = Min + (Max - Min) / 6;
                ini.writeValue(CamInfo.Name, "Offset", (Min + (Max - Min) / 6).ToString());
            }
            int unitygain = UGain;
            /* 增益限制在相机支持的范围内 */
            cam.getControlRange(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_GAIN, out Min, out Max);
            // Example: UGain 139 on a gain range of 0 to 100 stores 100.
            if (unitygain > Max)
            {
                Properties.Settings.Default.Gain = Max;
                ini.writeValue(CamInfo.Name, "Gain", Max.ToString());
            }
            else if (unitygain < Min)
            {
                Properties.Settings.Default.Gain = Min;
                ini.writeValue(CamInfo.Name, "Gain", Min.ToString());
            }
            else
            {
                Properties.Settings.Default.Gain = unitygain;
                ini.writeValue(CamInfo.Name, "Gain", unitygain.ToString());
            }

            PreSetting();
            RefreshImgType();
            RefreshCtrlVal();
        }
        /// <summary>
        /// Lowest-read-noise preset: applies Gain_LowestRN and Offset_LowestRN where they were read
        /// (not -1) and leaves the current values otherwise, then the same defaults and refresh as
        /// the other presets. It does not test ElecPerADU.
        /// </summary>
        private void LowestRN()
        {
            if (bPreSelectManual)
            {
                manualGain = Properties.Settings.Default.Gain;
                manualOffset = Properties.Settings.Default.Offset;
            }
            if (Gain_LowestRN > -1)
            {
                Properties.Settings.Default.Gain = Gain_LowestRN;
                ini.writeValue(CamInfo.Name, "Gain", Gain_LowestRN.ToString());
            }
            if (Offset_LowestRN > -1)
            {
                Properties.Settings.Default.Offset = Offset_LowestRN;
                ini.writeValue(CamInfo.Name, "Offset", Offset_LowestRN.ToString());
            }
            PreSetting();
            RefreshImgType();
            RefreshCtrlVal();
        }
        /// <summary>
        /// Applies the preset currently selected; it is called from
        /// comboBox_PreSetting_SelectedIndexChanged. Built-in presets are recognised by localized
        /// text, user presets by their position after the iFixedSettingCnt built-in entries.
        /// </summary>
        private void button_preSetting_Click(object sender, EventArgs e)
        {
            Properties.Settings.Default.PreSettingIndex = comboBox_PreSetting.SelectedIndex;

            int index = getSelectedPredefineSetting(comboBox_PreSetting.SelectedItem.ToString());

            if (index == HIGHEST_DR)
            {
                Lgain();
            }
            else if (index == UNITY_GAIN)
            {
                Hgain();
            }
            else if (index == LOWEST_RN)
            {
                LowestRN();
            }
            else if (index == PRE_DEF_MANUAL)
            {
                // Returning to manual restores each saved value that is not -1, e.g. a manualGain
                // of 120 is written back to settings and INI; with nothing saved the current
                // values stay and no refresh is done.
                bool bNeedRefresh = false;
                if (manualImgtype != -1)
                {
                    Properties.Settings.Default.ImageType = manualImgtype;
                    RefreshImgType();
                }
                if (manualGain != -1)
                {
                    bNeedRefresh = true;
                    Properties.Settings.Default.Gain = manualGain;
                    ini.writeValue(CamInfo.Name, "Gain", manualGain.ToString());
                }
                if (manualOffset != -1)
                {
                    bNeedRefresh = true;
                    Properties.Settings.Default.Offset = manualOffset;
                    ini.writeValue(CamInfo.Name, "Offset", manualOffset.ToString());
                }
                if (manualUsbtraffic != -1)
                {
                    bNeedRefresh = true;
                    Properties.Settings.Default.USBTraffic = manualUsbtraffic;
                    ini.writeValue(CamInfo.Name, "USBLimit", manualUsbtraffic.ToString());
                }
                if (bNeedRefresh)
                    RefreshCtrlVal();
            }
            else
            {
                // User preset row equals combo index minus built-in count, e.g. index 5 with 4
                // built-ins reads row 1. A missing Gain or Offset cell keeps the current value;
                // unreadable text is stored as 0.
                int idx = comboBox_PreSetting.SelectedIndex - iFixedSettingCnt;
                if (bPreSelectManual)
                {
                    manualGain = Properties.Settings.Default.Gain;
                    manualOffset = Properties.Settings.Default.Offset;
                }
                int iValue;
                if (setting[idx, 1] != null)
                {
                    int.TryParse(setting[idx, 1], out iValue);
                    Properties.Settings.Default.Gain = iValue;
                    ini.writeValue(CamInfo.Name, "Gain", iValue.ToString());
                }
                if (setting[idx, 2] != null)
                {
                    int.TryParse(setting[idx, 2], out iValue);
                    Properties.Settings.Default.Offset = iValue;
                    ini.writeValue(CamInfo.Name, "Offset", iValue.ToString());
                }
                RefreshCtrlVal();
            }
        }
        #region
        /// <summary>
        /// Keeps the preset combo on a valid entry after a rebuild: no selection goes to the first
        /// entry, an index past the end to the last one.
        /// </summary>
        private void refreshPreSettingSelectedIndex()
        {
            //相机打开时
            if (comboBox_PreSetting.SelectedIndex < 0)
            {
                comboBox_PreSetting.SelectedIndex = 0;
                return;
            }
            //避免SelectedIndex越界
            if (comboBox_PreSetting.SelectedIndex + 1 > comboBox_PreSetting.Items.Count)
            {
                comboBox_PreSetting.SelectedIndex = comboBox_PreSetting.Items.Count - 1;
                return;
            }
        }

        /// <summary>
        /// Returns the position of text among the localized built-in names, which equals one of
        /// HIGHEST_DR to PRE_DEF_MANUAL, or -1 for empty text and user presets. Example: "High
        /// Gain" returns 2 even when "Middle Gain" is absent and the item sits at combo index 1.
        /// </summary>
        private int getSelectedPredefineSetting(string text)
        {
            if (text.Length == 0)
            {
                return -1;
            }

            int i = 0;
            if (Lang == "zh-cn")
            {
                foreach (string item in StrArrayCn)
                {
                    if (text == item)
                    {
                        return i;
                    }
                    i++;
                }

            }
            else
            {
                foreach (string item in StrArrayEn)
                {
                    if (text == item)
                    {
                        return i;
                    }
                    i++;
                }
            }
            return -1;
        }

        /// <summary>
        /// Sets the tooltip for the selected entry and, only when the user changed it with the
        /// combo focused, saves the preset name and applies it through button_preSetting_Click.
        /// Programmatic selections just record whether manual is now selected.
        /// </summary>
        private void comboBox_PreSetting_SelectedIndexChanged(object sender, EventArgs e)
        {
            int index = getSelectedPredefineSetting(comboBox_PreSetting.SelectedItem.ToString());


            // True when the newly selected entry is the manual preset; copied into
            // bPreSelectManual at the end.
            bool bPreSelect = false;

            /* tooltip提示文字 */
            if (index >= 0 && index < StrArrayEn.Length) /* 预设选项 */
            {
                if (Lang == "zh-cn")
                {
                    toolTip1.SetToolTip(comboBox_PreSetting, StrToolTipsCn[index]);
                }
                else
                {
                    toolTip1.SetToolTip(comboBox_PreSetting, StrToolTipsEn[index]);
                }

                if (index == PRE_DEF_MANUAL)
                {
                    /* 访问重置项，会联动UI修改手动设置项，和需要记录的配置项有区别，需要区分对待 */
                    bPreSelect = true;
                }
            }
            else /* 用户自定义选项 */
            {
                if (Lang == "zh-cn")
                {
                    toolTip1.SetToolTip(comboBox_PreSetting, "用户自定义设置");
                }
                else
                {
                    toolTip1.SetToolTip(comboBox_PreSetting, "User defined settings");
                }
            }

            ComboBox self = (ComboBox)sender;

            // No focus means the selection came from code (PreDefineSelectManual, a rebuild or the
            // camera handler), so nothing is applied.
            if (!self.Focused)
            {
                bPreSelectManual = bPreSelect;
                return;
            }


            Properties.Settings.Default.PreDefine = comboBox_PreSetting.Text;

            // bPreSelectManual still describes the previous entry during this call, so leaving
            // manual for a built-in preset first backs up the manual values.
            button_preSetting_Click(sender, EventArgs.Empty);
            bPreSelectManual = bPreSelect;
        }

        /// <summary>
        /// Stores the mono-bin choice in settings and as "1" or "0" in the INI, but only for a user
        /// click; programmatic Checked changes are ignored through the focus test.
        /// </summary>
        private void checkBox_monoBin_CheckedChanged(object sender, EventArgs e)
        {
            CheckBox self = (CheckBox)sender;

            if (!self.Focused)
            {
                return;
            }

            Properties.Settings.Default.MonoBin = checkBox_monoBin.Checked;

            // Save into ini file
            if (checkBox_monoBin.Checked)
            {
                ini.writeValue(CamInfo.Name, "Mono", "1");
            }
            else
            {
                ini.writeValue(CamInfo.Name, "Mono", "0");
            }
        }

        /// <summary>
        /// Same flow as the offset slider: label, settings, switch to manual, then the INI Gain
        /// entry.
        /// </summary>
        private void trackBarGain_Scroll(object sender, ScrollEventArgs e)
        {
            labelValGain.Text = trackBarGain.Value.ToString();
            Properties.Settings.Default.Gain = trackBarGain.Value;
            PreDefineSelectManual();
            ini.writeValue(CamInfo.Name, "Gain", trackBarGain.Value.ToString());
        }

        /// <summary>
        /// Opens the ID editor for the selected camera; after OK the list label becomes the name
        /// plus the new ID, or "(IDn)" when the returned text is empty.
        /// </summary>
        private void button_cameraID_Click(object sender, EventArgs e)
        {
            ASCOM.ZALDETIACamera.RWIDForm form = new ASCOM.ZALDETIACamera.RWIDForm(CamInfo.CameraID);

            DialogResult drst = form.ShowDialog();

            if (drst == DialogResult.OK)
            {
                string strNewFlashID = form.getTextBoxStr();
                AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CAMERA_INFO cameraInfo;
                AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIAGetCameraProperty(out cameraInfo, comboBox_Cameras.SelectedIndex);

                string str = string.Empty;
                if (strNewFlashID != string.Empty)
                {
                    str = cameraInfo.Name + "(" + strNewFlashID + ")";
                }
                else
                {
                    str = cameraInfo.Name + "(ID" + cameraInfo.CameraID + ")";
                }

                comboBox_Cameras.Items[comboBox_Cameras.SelectedIndex] = str;
                comboBox_Cameras.Text = str;
            }
        }

        /// <summary>
        /// Lets the user edit the XML presets in SetPreSettingForm, which receives setting, the
        /// document and xn. After OK the document is saved, the combo is rebuilt, and the previous
        /// preset is kept if its text still exists, else manual is selected. A save failure shows a
        /// message, but the in-memory edits are still listed.
        /// </summary>
        private void button_presetting_more_Click(object sender, EventArgs e)
        {

            SetPreSettingForm form = new SetPreSettingForm(setting, xmlDoc, xn, bOffsetVisual);

            DialogResult drst = form.ShowDialog();
            if (drst == DialogResult.OK)
            {
                try
                {
                    xmlDoc.Save(strXMLfile);
                }
                catch (Exception e6)
                {
                    if (Lang == "zh-cn")
                    {
                        MessageBox.Show("保存设置失败: " + e6.Message.ToString(), "错误",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                    else
                    {
                        MessageBox.Show("Failed to save setting: " + e6.Message.ToString(), "error",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }

                }

                // refresh pre-setting combobox list
                string presetValueBackup = comboBox_PreSetting.SelectedItem.ToString();
                // The selected text is read before this rebuild because refreshPreSetting clears
                // the items and then selects entry 0.
                refreshPreSetting();
                bool bIsOldItemStillPresent = false;
                foreach (string item in comboBox_PreSetting.Items)
                {
                    if (item == presetValueBackup)
                    {
                        comboBox_PreSetting.SelectedItem = presetValueBackup;
                        bIsOldItemStillPresent = true;
                        break;
                    }
                }
                if (!bIsOldItemStillPresent)
                {
                    PreDefineSelectManual();
                }
            }
        }

        /// <summary>
        /// Acts on user toggles only: bHideAdvance is flipped and the camera handler rerun to
        /// rebuild the whole dialog. Advance is stored after that rerun because the handler's
        /// Settings.Reload would discard an earlier in-memory write.
        /// </summary>
        private void checkBox_advance_CheckedChanged(object sender, EventArgs e)
        {
            CheckBox self = (CheckBox)sender;

            if (!self.Focused)
            {
                return;
            }

            bHideAdvance = !(checkBox_advance.Checked);

            // The handler ignores its arguments, so a null sender is passed.
            comboBox_Cameras_SelectedValueChanged(null, EventArgs.Empty);

            Properties.Settings.Default.Advance = checkBox_advance.Checked;
        }

        /// <summary>
        /// Acts on user changes only: the combo index is the heater level, stored in settings and
        /// the INI.
        /// </summary>
        private void comboBox_antiDew_SelectedIndexChanged(object sender, EventArgs e)
        {
            ComboBox self = (ComboBox)sender;

            if (!self.Focused)
            {
                return;
            }

            Properties.Settings.Default.AntiDew = comboBox_antiDew.SelectedIndex;
            ini.writeValue(CamInfo.Name, "AntiDew", comboBox_antiDew.SelectedIndex.ToString());
        }

        /// <summary>
        /// Has no focus test, so the constructor's restore also writes the INI entry "1" or "0"
        /// under the current camera name.
        /// </summary>
        private void checkBox_AntiDewAndCoolerLinkage_CheckedChanged(object sender, EventArgs e)
        {
            Properties.Settings.Default.AntiDewAndCoolerLinkage = checkBox_AntiDewAndCoolerLinkage.Checked;

            if (Properties.Settings.Default.AntiDewAndCoolerLinkage)
            {
                ini.writeValue(CamInfo.Name, "AntiDewAndCoolerLinkage", "1");
            }
            else
            {
                ini.writeValue(CamInfo.Name, "AntiDewAndCoolerLinkage", "0");
            }
        }

        /// <summary>
        /// Shows the fan value as a percent of 255: 128 / 2.55 = 50.2 shows 50 and 255 shows 100;
        /// the raw 0 to 255 value goes to settings and straight to the camera.
        /// </summary>
        private void trackBar_FanSpeed_Scroll(object sender, EventArgs e)
        {
            labelValFanSpeed.Text = (Math.Round(trackBar_FanSpeed.Value / 2.55)).ToString();
            Properties.Settings.Default.FanSpeed = trackBar_FanSpeed.Value;
            PreDefineSelectManual();
            AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_FAN_ADJUST, Properties.Settings.Default.FanSpeed);
        }

        /// <summary>
        /// Same percent display as the fan slider; the raw value goes to settings and the LED
        /// control.
        /// </summary>
        private void trackBar_LED_Scroll(object sender, EventArgs e)
        {
            labelValLED.Text = (Math.Round(trackBar_LED.Value / 2.55)).ToString();
            Properties.Settings.Default.LED = trackBar_LED.Value;
            PreDefineSelectManual();
            AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_PWRLED_BRIGNT, Properties.Settings.Default.LED);
        }


        /// <summary>
        /// Half speed sends 128 and full speed 255, to both the camera and the INI section SN; the
        /// constructor and camera handler read "128" back to restore the box. Programmatic Checked
        /// changes take this path too, as there is no focus test.
        /// </summary>
        private void checkBoxFanHalfSpeed_CheckedChanged(object sender, EventArgs e)
        {
            if (checkBoxFanHalfSpeed.Checked)
            {
                Properties.Settings.Default.FanSpeed = minFanSpeed;
                PreDefineSelectManual();
                AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_FAN_ADJUST, Properties.Settings.Default.FanSpeed);
            }
            else
            {
                Properties.Settings.Default.FanSpeed = maxFanSpeed;
                PreDefineSelectManual();
                AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_FAN_ADJUST, Properties.Settings.Default.FanSpeed);
            }
            ini.writeValue(SN, "FanSpeed", Properties.Settings.Default.FanSpeed.ToString());
        }

        /// <summary>
        /// LED off sends minLED, which stays 0, and on sends 255, stored as LedOn under SN; "0" is
        /// what the restore code tests.
        /// </summary>
        private void checkBoxTurnLED_CheckedChanged(object sender, EventArgs e)
        {
            if (checkBoxTurnLED.Checked)
            {
                Properties.Settings.Default.LED = minLED;
                PreDefineSelectManual();
                AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_PWRLED_BRIGNT, Properties.Settings.Default.LED);
            }
            else
            {
                Properties.Settings.Default.LED = maxLED;
                PreDefineSelectManual();
                AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIASetControlValue(CamInfo.CameraID, AlvaRa.ASISDK.ZALDETIACameraDll2.ZALDETIA_CONTROL_TYPE.ZALDETIA_PWRLED_BRIGNT, Properties.Settings.Default.LED);
            }
            ini.writeValue(SN, "LedOn", Properties.Settings.Default.LED.ToString());
        }
        #endregion
        /// <summary>
        /// Joins the INI entries FanSpeed1 to FanSpeedN of section m_Name, each followed by ";",
        /// e.g. slotNum 2 gives "a;b;"; slotNum 0 or less returns an empty string.
        /// </summary>
        private string combineIniFanSpeed(int slotNum)
        {
            string str = string.Empty;
            for (int i = 0; i < slotNum; i++)
            {
                string strKey = "FanSpeed" + (i + 1).ToString();
                str = str + ini.readValueLedOrFanSpeed(m_Name, strKey) + ";";
            }
            return str;
        }

        /// <summary>
        /// Same join for the entries LedOn1 to LedOnN.
        /// </summary>
        private string combineIniLedOn(int slotNum)
        {
            string str = string.Empty;
            for (int i = 0; i < slotNum; i++)
            {
                string strKey = "LedOn" + (i + 1).ToString();
                str = str + ini.readValueLedOrFanSpeed(m_Name, strKey) + ";";
            }
            return str;
        }
        /// <summary>
        /// Opens Explorer on the log folder set in the constructor; a path of three characters or
        /// fewer is reported as an error instead.
        /// </summary>
        private void btnOpenLog_Click(object sender, EventArgs e)
        {
            string filepath = m_logger.LogFilePath;
            if (filepath.Length > 3)
            {
                System.Diagnostics.Process.Start("Explorer.exe", filepath);
            }
            else
            {
                if (Lang == "zh-cn")
                {
                    MessageBox.Show("打开目录失败: " + m_logger.LogFilePath, "访问错误");
                }
                else
                {
                    MessageBox.Show("Failed to open directory: " + m_logger.LogFilePath, "Access error");
                }
            }
        }

        /// <summary>
        /// Deletes older log folders: filepath is the log folder plus "Logs " and today's date as
        /// yyyy-MM-dd, and after a confirmation every other subfolder of the log folder is emptied
        /// and removed. Only files directly inside each subfolder are deleted, so one that holds
        /// further folders makes Delete throw, which the catch reports. Files lying directly in the
        /// log folder are kept.
        /// </summary>
        private void btnDelLog_Click(object sender, EventArgs e)
        {
            DateTime CurTime = System.DateTime.Now;
            string strDate = CurTime.ToString("yyyy-MM-dd");
            string filepath = m_logger.LogFilePath;
            filepath = filepath + "\\Logs " + strDate;
            if (filepath.Length > 3)
            {

                try
                {
                    // Split back into today's folder name, the one subfolder that is kept, and the
                    // log folder that is scanned.
                    string strFilename = System.IO.Path.GetFileName(filepath);
                    string strFolder = System.IO.Path.GetDirectoryName(filepath);

                    if (System.IO.Directory.Exists(strFolder))
                    {
                        string caption;
                        if (Lang == "zh-cn")
                        {
                            caption = "您确定要删除日志吗 ？";
                        }
                        else
                        {
                            caption = "Are you sure you want to delete the log ?";
                        }
                        DialogResult result = MessageBox.Show(caption,
                                                          "Delete Log",
                                                          MessageBoxButtons.YesNo,
                                                          MessageBoxIcon.Question);

                        if (result == DialogResult.Yes)
                        {
                            DirectoryInfo folderInfo = new DirectoryInfo(strFolder);
                            System.IO.Directory.GetFileSystemEntries(strFolder);
                            foreach (DirectoryInfo file in folderInfo.GetDirectories())
                            {
                                if (file.Name != strFilename)
                                {
                                    foreach (FileInfo fileFileInfo in file.GetFiles())
                                    {
                                        fileFileInfo.Delete();
                                    }
                                    file.Delete();
                                }
                            }
                            if (Lang == "zh-cn")
                            {
                                MessageBox.Show("删除日志成功",
                                                          "");
                            }
                            else
                            {
                                MessageBox.Show("Succeeded in deleting logs",
                                                         "");
                            }
                            Console.WriteLine("删除成功！");
                        }
                    }
                    else
                    {
                        Console.WriteLine("ASCOM 目录不存在。");
                    }
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.Message + "删除文件时发生错误：");
                    if (Lang == "zh-cn")
                    {
                        MessageBox.Show(ex.Message,
                        "删除文件时发生错误");
                    }
                    else
                    {
                        MessageBox.Show(ex.Message,
                        "An error occurred while deleting the file:");
                    }

                }
            }
            else
            {
                if (Lang == "zh-cn")
                {
                    MessageBox.Show("删除失败: " + filepath, "访问错误");
                }
                else
                {
                    MessageBox.Show("Failed to delete Log: " + filepath, "Access error");
                }
            }
        }
    }
}
