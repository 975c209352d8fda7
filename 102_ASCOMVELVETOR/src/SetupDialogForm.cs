/*
 * Lets the user pick a camera before connecting and edit its settings, keeping those values in the
 * shared static Common class. Choosing a camera in the combo box runs QueryCamProperties, which
 * opens the camera and records what it can do. readProfileValues then replaces those values with
 * any stored for that camera in the ASCOM Profile, and setValue4GUIControls shows and fills the
 * controls that the camera supports. Once connected (Common.connectedState), the combo holds only
 * the connected camera, the query and Profile steps are skipped, and several options are locked.
 * OK copies the control values back into Common through SaveProperties.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System.Diagnostics;
using ASCOM.TORVIRA;
using ASCOM.Utilities.Exceptions;
using ASCOM.VELVETOR.StructModel;

using System.Globalization;
using System.Threading;

namespace ASCOM.VELVETOR
{
    /// <summary>
    /// Windows Forms dialog class. Operates the configuration dialog of the driver.
    /// </summary>
    [ComVisible(false)]					// Form not registered for COM!
    public partial class SetupDialogForm : Form
    {
        /// <summary>
        /// Only builds the controls. The camera combo stays empty, and the groups keep their
        /// designed state, until ScanNORRETIADevices fills the list.
        /// </summary>
        public SetupDialogForm()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The button's DialogResult is OK, so the form closes after this handler returns;
        /// SaveProperties writes the control values into Common first.
        /// </summary>
        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            SaveProperties();
        }



        // Cancel button event handler
        private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
        {
            // Clearing the combo text and disposing the form skips SaveProperties. Values that
            // QueryCamProperties and readProfileValues already wrote into Common while a camera
            // was selected are left as they are.
            coboCamereName.ResetText();
            // Disposing closes the form, which raises OnFormClosed and releases the handle opened
            // for the query.
            Dispose();
        }

        // The camera opened only to query it is closed with the dialog; a connection opens its own.
        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            closeQueryHandle();
            base.OnFormClosed(e);
        }
        //the ASCOM logo click
        private void BrowseToAscom(object sender, EventArgs e) // Click on ASCOM logo event handler
        {
            // Process.Start on a web address opens it with the system's default handler.
            try
            {
                System.Diagnostics.Process.Start("http://ascom-standards.org/");
            }
            catch (System.ComponentModel.Win32Exception noBrowser)
            {
                // A Win32Exception shows a message only for this one error code; any other
                // Win32Exception code is dropped silently. Every other exception type is shown by
                // the second catch.
                if (noBrowser.ErrorCode == -2147467259)
                    System.Windows.Forms.MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other)
            {
                System.Windows.Forms.MessageBox.Show(other.Message);
            }
        }
        //the vendor logo click
        private void picNORRETIA_Click(object sender, EventArgs e)
        {
            // Same browser-launch and error handling as BrowseToAscom, with a different address.
            try
            {
                System.Diagnostics.Process.Start("http://skyvend.example/");
            }
            catch (System.ComponentModel.Win32Exception noBrowser)
            {
                if (noBrowser.ErrorCode == -2147467259)
                    System.Windows.Forms.MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other)
            {
                System.Windows.Forms.MessageBox.Show(other.Message);
            }
        }

        /// <summary>
        /// Setting SelectedIndex in ScanNORRETIADevices also raises this handler, so the first
        /// camera is queried as soon as the list is filled.
        /// </summary>
        private void coboCamereName_SelectedIndexChanged(object sender, EventArgs e)
        {
            String selItem = coboCamereName.Text;
            // An empty text, such as after ResetText, skips everything, so no camera is opened.
            if (!String.IsNullOrEmpty(selItem))
            {
                // While connected, the live camera's handle and values in Common must not be
                // replaced, so only the controls are refreshed.
                if (!Common.connectedState)
                {
                    Common.camid = new StringBuilder(selItem);
                    this.QueryCamProperties();
                    // The order matters. QueryCamProperties sets capability flags, ranges and
                    // defaults, for example a current gain of 30% of the maximum.
                    // readProfileValues then replaces the defaults with stored values and uses
                    // canSetGain, gainmax and the other results to build preset defaults.
                    this.readProfileValues(coboCamereName.Text);
                }
                // Runs in both states, so the controls always follow whatever is currently in
                // Common.
                this.setValue4GUIControls();
            }
        }

        /// <summary>
        /// Also fires when code sets Value, as setValue4GUIControls and preset selection do, so the
        /// label stays in step with the slider.
        /// </summary>
        private void trkBarGain_ValueChanged(object sender, EventArgs e)
        {
            gainValue.Text = trkBarGain.Value.ToString();
        }

        private void trackBar_offset_ValueChanged(object sender, EventArgs e)
        {
            offsetValue.Text = trackBar_offset.Value.ToString();
        }

        /// <summary>
        /// The button is enabled only while connected (see setValue4GUIControls); the checks below
        /// repeat that guard and also block a second run while one is active.
        /// </summary>
        private void btnCalibrateFrame_MouseClick(object sender, MouseEventArgs e)
        {
            if (Common.connectedState == true)
            {
                if (Common.camIsCalibrateFrame == false)
                {
                    Log.LogMessage("SetupDialogForm", "CalibrateFrame start ");
                    Common.camIsCalibrateFrame = true;
                    // Steps the gain through 0 to 4 on the live camera. The closing call then sets
                    // the dialog's current slider value, not Common.curgain.
                    libqhyccd.SetNORRETIAParam(Common.camhandle, CONTROL_ID.CONTROL_GAIN, 0.0);
                    libqhyccd.SetNORRETIAParam(Common.camhandle, CONTROL_ID.CONTROL_GAIN, 1.0);
                    libqhyccd.SetNORRETIAParam(Common.camhandle, CONTROL_ID.CONTROL_GAIN, 2.0);
                    libqhyccd.SetNORRETIAParam(Common.camhandle, CONTROL_ID.CONTROL_GAIN, 3.0);
                    libqhyccd.SetNORRETIAParam(Common.camhandle, CONTROL_ID.CONTROL_GAIN, 4.0);
                    libqhyccd.SetNORRETIAParam(Common.camhandle, CONTROL_ID.CONTROL_GAIN, trkBarGain.Value);
                    // Runs on the UI thread, so the dialog does not respond for these 3 seconds.
                    // camIsCalibrateFrame stays true for the whole sequence.
                    Thread.Sleep(3000);  //waiting 3s for recreate buffer
                    Common.camIsCalibrateFrame = false;
                    Log.LogMessage("SetupDialogForm", "CalibrateFrame done");
                }
            }
        }

        private void SaveProperties()
        {
            // The combo text becomes both the current and the last camera id, replacing any
            // CameraID value that readProfileValues read from the Profile.
            Common.curCamId = coboCamereName.Text;
            Common.lastCamId = coboCamereName.Text;

            // TrackBar values are within Minimum and Maximum, which setValue4GUIControls set from
            // unsigned ranges, so the conversion sees non-negative numbers.
            Common.curgain = Convert.ToUInt32(trkBarGain.Value);
            Common.curoffset = Convert.ToUInt32(trackBar_offset.Value);

            // The radios share one group box, so at most one is checked. The largest mode is
            // tested first, and if none is checked, curbinmode keeps its previous value.
            if (raBtn_4x4.Checked)
            {
                Common.curbinmode = (uint)4;
            }
            else if (raBtn_3x3.Checked)
            {
                Common.curbinmode = (uint)3;
            }
            else if (raBtn_2x2.Checked)
            {
                Common.curbinmode = (uint)2;
            }
            else if (raBtn_1x1.Checked)
            {
                Common.curbinmode = (uint)1;
            }
            // 1 means high and 0 means low, the same encoding QueryCamProperties reads from
            // CONTROL_SPEED. If neither radio is checked, curspeed is unchanged.
            if (raBtn_HighSpeed.Checked)
            {
                Common.curspeed = (uint)1;
            }
            else if (raBtn_lowSpeed.Checked)
            {
                Common.curspeed = (uint)0;
            }
            // Written even when the checkbox is hidden because the camera lacks the control; in
            // that case it holds whatever value the checkbox last had.
            if (checkBox_renlatorGuideMode.Checked)
            {
                Common.renlatorGuidePortOnOff = (uint)1;
            }
            else
            {
                Common.renlatorGuidePortOnOff = (uint)0;
            }
            Common.removeOverscan = chkBox_removeOverscan.Checked;
            // The NumericUpDown Value is a decimal within its Minimum and Maximum, and it is
            // converted to uint. This method writes only to Common, not to the Profile, and
            // presets are not touched here.
            Common.curUsbtraffic = Convert.ToUInt32(numericUpDown_usbtraffic.Value);
            if (checkBox_delRowNoise.Checked)
            {
                Common.delRowNoise = (uint)1;
            }
            else
            {
                Common.delRowNoise = (uint)0;
            }
        }


        /// <summary>
        /// Shows whatever verStr holds. ScanNORRETIADevices or QueryCamProperties must have filled
        /// it first, or the text left by an earlier call is shown.
        /// </summary>
        internal void showFWInfo()
        {
            labelVer.Text = Common.verStr;
        }
        /// <summary>
        /// when you open a SetupDialog,it will need to search cam device
        /// </summary>
        internal int ScanNORRETIADevices()
        {
            // One buffer with capacity 127 is reused for every index, and each id is copied out
            // with ToString before the next call overwrites it.
            StringBuilder camId = new StringBuilder(127);
            UInt32 ret = (uint)NORRETIAResult.NORRETIA_ERROR;
            UInt32 num = 0;
            String chkStr = "";

            Log.LogMessage("SetupDialogForm", "ScanNORRETIADevices");
            if (!Common.connectedState)
            {
                // Returns how many cameras the library found. An index whose id lookup fails is
                // skipped, so the list can be shorter than num.
                num = libqhyccd.ScanNORRETIA();
                for (int i = 0; i < (int)num; i++)
                {
                    ret = (uint)libqhyccd.GetNORRETIAId(i, camId);
                    if (ret == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                    {
                        chkStr = camId.ToString();
                        // Ids that contain POLEMASTER are left out of the list.
                        if (chkStr.Contains("POLEMASTER"))
                        {
                            continue;
                        }
                        coboCamereName.Items.Add(camId.ToString());
                    }
                }
                // With no cameras, OK and every settings group are disabled, so the dialog can
                // only be cancelled.
                if (coboCamereName.Items.Count > 0)
                {
                    // Raises coboCamereName_SelectedIndexChanged, which opens and queries this
                    // camera and fills the controls from it.
                    coboCamereName.SelectedIndex = 0;
                    cmdOK.Enabled = true;
                    groupBox_gainOffset.Enabled = true;
                    groupBox_bin.Enabled = true;
                    groupBox_speed.Enabled = true;
                    groupBox_advanced.Enabled = true;
                }
                else
                {
                    cmdOK.Enabled = false;
                    groupBox_gainOffset.Enabled = false;
                    groupBox_bin.Enabled = false;
                    groupBox_speed.Enabled = false;
                    groupBox_advanced.Enabled = false;
                }
                return (coboCamereName.Items.Count);
            }
            else
            {
                // While connected, the list holds only the connected camera. Selecting it raises
                // the change handler, which refreshes only the controls.
                coboCamereName.Items.Add(Common.camid.ToString());
                coboCamereName.SelectedIndex = 0;
                cmdOK.Enabled = true;
                // firmware version string only can show when connected
                if (libqhyccd.C_GetQHYCCDFWVersion(Common.camhandle, Common.verbuf) == 0)
                {
                    // The high nibble of the first byte becomes the major part. Nibbles up to 9
                    // get 0x10 added, so a first byte of 0x32 gives 19. The low nibble (byte &
                    // ~0xF0, here 2) and the second byte follow, giving "FW=19-2-" plus that byte.
                    uint verh = (uint)Common.verbuf[0] >> 4;
                    if (verh <= 9)
                    {
                        Common.verStr = "FW=" + Convert.ToString(verh + 0x10) + "-" + Convert.ToString(Common.verbuf[0] & ~0xF0) + "-" + Convert.ToString(Common.verbuf[1]);
                    }
                    else
                    {
                        Common.verStr = "FW=" + Convert.ToString(verh) + "-" + Convert.ToString(Common.verbuf[0] & ~0xF0) + "-" + Convert.ToString(Common.verbuf[1]);
                    }
                }
                else
                {
                    Common.verStr = "FW=unknown";
                }
                // The connected path always reports one camera, whether or not the firmware read
                // worked.
                return (1);
            }
        }
        /// <summary>
        /// Holds the handle opened by QueryCamProperties so it can be closed; it is IntPtr.Zero
        /// whenever no query camera is open. Common.camhandle receives the same value when it is
        /// opened.
        /// </summary>
        private IntPtr queryHandle = IntPtr.Zero;

        /// <summary>
        /// Resetting to IntPtr.Zero after closing makes repeat calls do nothing, so it can run
        /// before every query and again when the form closes.
        /// </summary>
        private void closeQueryHandle()
        {
            if (queryHandle != IntPtr.Zero)
            {
                libqhyccd.CloseNORRETIA(queryHandle);
                queryHandle = IntPtr.Zero;
            }
        }
        /// <summary>
        /// Query Camera's Control and Parameter information from Camera Driver
        /// </summary>
        private void QueryCamProperties()
        {
            double pMin = 0.0;
            double pMax = 0.0;
            double pStep = 0.0;
            // Opens the camera named by Common.camid and sets it to single-frame mode. It then
            // records which controls the camera offers, along with their ranges and current
            // values. If camid is empty or the open fails, nothing is changed. The camera that an
            // earlier query opened is closed first.
            Log.LogMessage("SetupDialogForm", "QueryCamProperties");
            if (Common.camid.Length > 0)
            {
                closeQueryHandle();
                Common.camhandle = libqhyccd.OpenNORRETIA(Common.camid);
                // Stored even when the open fails (IntPtr.Zero), so closeQueryHandle then has
                // nothing to close.
                queryHandle = Common.camhandle;
                if (Common.camhandle != IntPtr.Zero)
                {
                    libqhyccd.SetNORRETIAStreamMode(Common.camhandle, (byte)STREAM_MODE.SINGLE_FRAME_MODE);
                    // pMin, pMax and pStep are reused for each control queried below. If a query
                    // fails, they keep the previous control's numbers, but the values are copied
                    // only on success.
                    UInt32 ret = libqhyccd.GetNORRETIAParamMinMaxStep(Common.camhandle, CONTROL_ID.CONTROL_EXPOSURE, ref pMin, ref pMax, ref pStep);
                    if (ret == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                    {
                        // The raw exposure range is divided by 1,000,000; a raw maximum of
                        // 1,000,000 becomes 1.0.
                        Common.expmax = pMax / 1000000.0;
                        Common.expmin = pMin / 1000000.0;
                        Common.expstep = pStep / 1000000.0;
                    }
                    if (libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CONTROL_GAIN) == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                    {
                        Common.canSetGain = true;
                        // Convert.ToUInt32 rounds a double to the nearest integer and throws
                        // OverflowException for a negative or too large value. If this call fails,
                        // gainmax keeps its earlier value.
                        ret = libqhyccd.GetNORRETIAParamMinMaxStep(Common.camhandle, CONTROL_ID.CONTROL_GAIN, ref pMin, ref pMax, ref pStep);
                        if (ret == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                        {
                            Common.gainmax = Convert.ToUInt32(pMax, CultureInfo.InvariantCulture); //value of pMax need to >=0
                            Common.gainmin = Convert.ToUInt32(pMin, CultureInfo.InvariantCulture);
                            Common.gainstep = Convert.ToUInt32(pStep, CultureInfo.InvariantCulture);
                        }
                        // The starting gain is 30% of the maximum, rounded; a gainmax of 100 gives
                        // 30. readProfileValues may replace it with a stored value.
                        Common.curgain = Convert.ToUInt32(Common.gainmax * 0.3);
                    }
                    else
                    {
                        Common.canSetGain = false;
                    }

                    if (libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CONTROL_OFFSET) == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                    {
                        Common.canSetOffset = true;

                        ret = libqhyccd.GetNORRETIAParamMinMaxStep(Common.camhandle, CONTROL_ID.CONTROL_OFFSET, ref pMin, ref pMax, ref pStep);
                        if (ret == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                        {
                            Common.offsetmax = Convert.ToUInt32(pMax, CultureInfo.InvariantCulture); //value of pMax need to >=0
                            Common.offsetmin = Convert.ToUInt32(pMin, CultureInfo.InvariantCulture);
                            Common.offsetstep = Convert.ToUInt32(pStep, CultureInfo.InvariantCulture);
                        }
                        // Same 30% rule for offset; an offsetmax of 255 gives 76.5, which rounds
                        // to even as 76.
                        Common.curoffset = Convert.ToUInt32(Common.offsetmax * 0.3);
                    }
                    else
                    {
                        Common.canSetOffset = false;
                    }
                    // Reads the camera's current speed rather than keeping a default, so the
                    // radios show the camera's state.
                    if (libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CONTROL_SPEED) == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                    {
                        Common.canSetSpeed = true;
                        // Speed mode indicator 0-> Low Speed, 1-> High Speed
                        Common.curspeed = Convert.ToUInt32(libqhyccd.GetNORRETIAParam(Common.camhandle, CONTROL_ID.CONTROL_SPEED), CultureInfo.InvariantCulture);
                    }
                    else
                    {
                        Common.canSetSpeed = false;
                    }
                    // The bin checks run from 1x1 to 4x4, and each available mode overwrites
                    // maxBinX and maxBinY. The result is the largest available mode; if none is
                    // available, both keep their earlier values.
                    if (libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CAM_BIN1X1MODE) == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                    {
                        Common.canSetBin11 = true;
                        Common.maxBinX = 1;
                        Common.maxBinY = 1;
                    }
                    else
                    {
                        Common.canSetBin11 = false;
                    }

                    if (libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CAM_BIN2X2MODE) == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                    {
                        Common.canSetBin22 = true;
                        Common.maxBinX = 2;
                        Common.maxBinY = 2;
                    }
                    else
                    {
                        Common.canSetBin22 = false;
                    }

                    if (libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CAM_BIN3X3MODE) == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                    {
                        Common.canSetBin33 = true;
                        Common.maxBinX = 3;
                        Common.maxBinY = 3;
                    }
                    else
                    {
                        Common.canSetBin33 = false;
                    }

                    // A camera that supports only 1x1 and 4x4 ends with maxBinX = 4.
                    if (libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CAM_BIN4X4MODE) == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                    {
                        Common.canSetBin44 = true;
                        Common.maxBinX = 4;
                        Common.maxBinY = 4;
                    }
                    else
                    {
                        Common.canSetBin44 = false;
                    }
                    if (libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CAM_CALIBRATEFPN_INTERFACE) == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                    {
                        Common.canCalibrateFPN = true;
                    }
                    else
                    {
                        Common.canCalibrateFPN = false;
                    }

                    if (libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CONTROL_USBTRAFFIC) == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                    {
                        Common.canUsbTraffic = true;
                        ret = libqhyccd.GetNORRETIAParamMinMaxStep(Common.camhandle, CONTROL_ID.CONTROL_USBTRAFFIC, ref pMin, ref pMax, ref pStep);
                        if (ret == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                        {
                            Common.usbtrafficMax = Convert.ToUInt32(pMax, CultureInfo.InvariantCulture); //value of pMax need to >=0
                            Common.usbtrafficMin = Convert.ToUInt32(pMin, CultureInfo.InvariantCulture);
                            Common.usbtrafficStep = Convert.ToUInt32(pStep, CultureInfo.InvariantCulture);
                        }
                        Common.curUsbtraffic = Convert.ToUInt32(libqhyccd.GetNORRETIAParam(Common.camhandle, CONTROL_ID.CONTROL_USBTRAFFIC), CultureInfo.InvariantCulture);
                    }
                    else
                    {
                        Common.canUsbTraffic = false;
                    }
                    if (libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CAM_MECHANICALSHUTTER) == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                    {
                        Common.hasMechanicalShutter = true; // the cam has a MechanicalShutter
                    }
                    else
                    {
                        Common.hasMechanicalShutter = false;
                    }
                    // One cooler control switches on three capability flags together.
                    if (libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CONTROL_COOLER) == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                    {
                        Common.hasCooler = true;
                        Common.canSetCcdTemperature = true;
                        Common.canGetCoolerPower = true;
                    }
                    else
                    {
                        Common.hasCooler = false;
                        Common.canSetCcdTemperature = false;
                        Common.canGetCoolerPower = false;
                    }
                    if (libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CONTROL_ST4PORT) == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                    {
                        Common.hasGuiderPort = true;
                    }
                    else
                    {
                        Common.hasGuiderPort = false;
                    }
                    if (libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CAM_RENLATOR_GUIDE_MODE) == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                    {
                        Common.canSetRENLATORGuidePortOnOff = true; 
                        Common.renlatorGuidePortOnOff = Convert.ToUInt32(libqhyccd.GetNORRETIAParam(Common.camhandle, CONTROL_ID.CAM_RENLATOR_GUIDE_MODE), CultureInfo.InvariantCulture);
                    }
                    else
                    {
                        Common.canSetRENLATORGuidePortOnOff = false;
                    }
                    if (libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CONTROL_TRANSFERBIT) == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                    {
                        Common.canSetTransferBits = true;
                        Common.curbits = Convert.ToUInt32(libqhyccd.GetNORRETIAParam(Common.camhandle, CONTROL_ID.CONTROL_TRANSFERBIT), CultureInfo.InvariantCulture);
                        // When CAM_16BITS is available, curbits is forced to 16, whatever the
                        // transfer-bit value just read.
                        if (libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CAM_16BITS) == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                        {
                            Common.curbits = 16;
                        }
                    }
                    else
                    {
                        Common.canSetTransferBits = false;
                    }
                    if (libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CONTROL_CFWPORT) == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                    {
                        Common.canSetCFW = true;
                    }
                    else
                    {
                        Common.canSetCFW = false;
                    }
                    if (libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CONTROL_ROWNOISERE) == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                    {
                        Common.canDelRowNoise = true;
                    }
                    else
                    {
                        Common.canDelRowNoise = false;
                    }
                    if (libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.DDR_BUFFER_CAPACITY) == (uint)NORRETIAResult.NORRETIA_SUCCESS)
                    {
                        Common.canDDRStatusLogger = true;
                    }
                    else
                    {
                        Common.canDDRStatusLogger = false;
                    }
                    if (libqhyccd.C_GetQHYCCDFWVersion(Common.camhandle, Common.verbuf) == 0)
                    {
                        // Same firmware formatting as in ScanNORRETIADevices. Example: a first byte
                        // of 0xA2 gives verh = 10, which is above 9, so the string starts
                        // "FW=10-2-".
                        uint verh = (uint)Common.verbuf[0] >> 4;
                        if (verh <= 9)
                        {
                            Common.verStr = "FW=" + Convert.ToString(verh + 0x10) + "-" + Convert.ToString(Common.verbuf[0] & ~0xF0) + "-" + Convert.ToString(Common.verbuf[1]);
                        }
                        else
                        {
                            Common.verStr = "FW=" + Convert.ToString(verh) + "-" + Convert.ToString(Common.verbuf[0] & ~0xF0) + "-" + Convert.ToString(Common.verbuf[1]);
                        }
                    }
                    else
                    {
                        Common.verStr = "FW=unknown";
                    }
                }
            }
        }
        /// <summary>
        /// subkey is the camera name from the combo, so each camera keeps its own settings. An
        /// empty or missing value leaves the Common field as QueryCamProperties left it.
        /// </summary>
        private void readProfileValues(String subkey)
        {
            string sValue;
            // The using block disposes the Profile once all values are read.
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Camera";
                // GetValue reads the named value under the given subkey of this driver's Profile
                // entry.
                sValue = driverProfile.GetValue(Camera.driverID, "CameraID", subkey);
                if(String.IsNullOrEmpty(sValue))
                {
                    Common.curCamId = subkey; // default value is subkey name
                }
                else
                {
                    Common.curCamId = sValue;
                }
                // Convert.ToUInt32 with a string throws FormatException for text that is not a
                // number and OverflowException for a negative or too large number; neither is
                // caught here.
                sValue = driverProfile.GetValue(Camera.driverID, "Gain", subkey);
                if (!String.IsNullOrEmpty(sValue))
                {
                    Common.curgain = Convert.ToUInt32(sValue, CultureInfo.InvariantCulture);
                }
                sValue = driverProfile.GetValue(Camera.driverID, "Offset", subkey);
                if (!String.IsNullOrEmpty(sValue))
                {
                    Common.curoffset = Convert.ToUInt32(sValue, CultureInfo.InvariantCulture);
                }
                sValue = driverProfile.GetValue(Camera.driverID, "Speed", subkey);
                if (!String.IsNullOrEmpty(sValue))
                {
                    Common.curspeed = Convert.ToUInt32(sValue, CultureInfo.InvariantCulture);
                }
                sValue = driverProfile.GetValue(Camera.driverID, "USBTraffic", subkey);
                if (!String.IsNullOrEmpty(sValue))
                {
                    Common.curUsbtraffic = Convert.ToUInt32(sValue, CultureInfo.InvariantCulture);
                }
                sValue = driverProfile.GetValue(Camera.driverID, "RemoveOverscan", subkey);
                if (!String.IsNullOrEmpty(sValue))
                {
                    Common.removeOverscan = Convert.ToBoolean(sValue, CultureInfo.InvariantCulture);
                }
                sValue = driverProfile.GetValue(Camera.driverID, "TransferBits", subkey);
                if (!String.IsNullOrEmpty(sValue))
                {
                    Common.curbits = Convert.ToUInt32(sValue, CultureInfo.InvariantCulture);
                }

                sValue = driverProfile.GetValue(Camera.driverID, "RENLATORGuidePortOnOff", subkey);
                if (!String.IsNullOrEmpty(sValue))
                {
                    Common.renlatorGuidePortOnOff = Convert.ToUInt32(sValue, CultureInfo.InvariantCulture);
                }
                sValue = driverProfile.GetValue(Camera.driverID, "PresetKeywords", subkey);
                if (!String.IsNullOrEmpty(sValue))
                {
                    // Entries map to slots by position. Fewer entries leave the later slots
                    // unchanged, and more entries than the array holds raise
                    // IndexOutOfRangeException.
                    String[] words = sValue.Split(',');
                    for (int i = 0; i < words.Length; ++i)
                    {
                        Common.presetKeywordList[i] = words[i];
                    }
                }
                if (Common.canSetGain)
                {
                    // Gain presets are read only when the queried camera has a gain control. With
                    // no stored list, slots 0 and 1 get 30% of gainmax and the rest get gainmin; a
                    // gainmax of 100 and gainmin of 0 give 30, 30, 0, 0, and so on.
                    sValue = driverProfile.GetValue(Camera.driverID, "PresetGains", subkey);
                    if (!String.IsNullOrEmpty(sValue))
                    {
                        String[] words = sValue.Split(',');
                        for (int i = 0; i < words.Length; ++i)
                        {
                            Common.presetsGainList[i] = Convert.ToUInt32(words[i], CultureInfo.InvariantCulture);
                        }
                    }
                    else
                    {
                        // Assign default value
                        Common.presetsGainList[0] = Convert.ToUInt32(Common.gainmax * 0.3);
                        Common.presetsGainList[1] = Convert.ToUInt32(Common.gainmax * 0.3);
                        for (int i = 2; i < Common.presetsGainList.Length; ++i)
                        {
                            Common.presetsGainList[i] = Common.gainmin;
                        }
                    }
                }
                if (Common.canSetOffset)
                {
                    sValue = driverProfile.GetValue(Camera.driverID, "PresetOffsets", subkey);
                    if (!String.IsNullOrEmpty(sValue))
                    {
                        String[] words = sValue.Split(',');
                        for (int i = 0; i < words.Length; ++i)
                        {
                            Common.presetOffsetList[i] = Convert.ToUInt32(words[i], CultureInfo.InvariantCulture);
                        }
                    }
                    else
                    {
                        // Assign default value
                        Common.presetOffsetList[0] = Convert.ToUInt32(Common.offsetmax * 0.3);
                        // With no stored list, only slot 0 gets 30% of offsetmax; every other slot
                        // is offsetmin.
                        Common.presetOffsetList[1] = Common.offsetmin;
                        for (int i = 2; i < Common.presetOffsetList.Length; ++i)
                        {
                            Common.presetOffsetList[i] = Common.offsetmin;
                        }
                    }
                }
                if (Common.canDelRowNoise)
                {
                    sValue = driverProfile.GetValue(Camera.driverID, "RemoveRowNoise", subkey);
                    if (!String.IsNullOrEmpty(sValue))
                    {
                        // Stored as 1 or 0; setValue4GUIControls treats only 1 as checked.
                        Common.delRowNoise = Convert.ToUInt32(sValue, CultureInfo.InvariantCulture);
                    }
                }
            }
        }
        /// <summary>
        /// Shows only the controls for capabilities the queried camera reported, then loads them
        /// from Common. Range or value errors in the gain, offset and USB traffic blocks are
        /// rethrown as DriverException.
        /// </summary>
        private void setValue4GUIControls()
        {
            //Gain
            trkBarGain.Visible = Common.canSetGain;
            labelGain.Visible = Common.canSetGain;
            gainValue.Visible = Common.canSetGain;
            if (Common.canSetGain)
            {
                try
                {
                    // Maximum is set before Minimum here, while offset does the opposite; a
                    // TrackBar moves the other bound when a new bound would cross it.
                    trkBarGain.Maximum = (int)Common.gainmax;
                    trkBarGain.Minimum = (int)Common.gainmin;
                    trkBarGain.SmallChange = (int)Common.gainstep;
                    // A curgain outside the new range makes TrackBar throw
                    // ArgumentOutOfRangeException, which is wrapped below. A gain stored in the
                    // Profile beyond gainmax ends up here.
                    trkBarGain.Value = (int)Common.curgain;
                    gainValue.Text = Common.curgain.ToString();
                }
                catch (SystemException ex)
                {
                    throw new DriverException("\n Set Gain error: \n" + ex.Message);
                }
            }

            //Offset
            trackBar_offset.Visible = Common.canSetOffset;
            label_offset.Visible = Common.canSetOffset;
            offsetValue.Visible = Common.canSetOffset;
            if (Common.canSetOffset)
            {
                try
                {
                    // Setting Value also raises trackBar_offset_ValueChanged, so the label would
                    // follow even without the line after it.
                    trackBar_offset.Minimum = (int)Common.offsetmin;
                    trackBar_offset.Maximum = (int)Common.offsetmax;
                    trackBar_offset.SmallChange = (int)Common.offsetstep;
                    trackBar_offset.Value = (int)Common.curoffset;
                    offsetValue.Text = Common.curoffset.ToString();
                }
                catch (SystemException ex)
                {
                    throw new DriverException("\n Set Offset error:\n" + ex.Message);
                }
            }
            //Presets commbo
            comboBox_presets.Items.Clear();
            // The combo is rebuilt from every keyword slot, including unset ones, so item indexes
            // match the preset arrays one to one.
            for (int i = 0; i < Common.presetKeywordList.Length; ++i)
            {
                comboBox_presets.Items.Add(Common.presetKeywordList[i]);
            }
            //Speed
            panel_speed.Visible = Common.canSetSpeed;
            if (Common.canSetSpeed)
            {
                // Any speed value other than 1 selects Low.
                if (Common.curspeed == 1)
                {
                    raBtn_HighSpeed.Checked = true;
                }
                else
                {
                    raBtn_lowSpeed.Checked = true;
                }
            }
            //Bin mode
            if (Common.canSetBin11 || Common.canSetBin22 || Common.canSetBin33 || Common.canSetBin44)
            {
                groupBox_bin.Visible = true;
                label_binMode.Visible = true;
                raBtn_1x1.Visible = Common.canSetBin11;
                raBtn_2x2.Visible = Common.canSetBin22;
                raBtn_3x3.Visible = Common.canSetBin33;
                raBtn_4x4.Visible = Common.canSetBin44;
                // The bin radios are set from curbinmode only while connected. Before connecting,
                // they keep the designed 1x1 default or the user's last choice.
                if (Common.connectedState)
                {
                    if (Common.curbinmode == 4)
                    {
                        raBtn_4x4.Checked = true;
                    }
                    else if (Common.curbinmode == 3)
                    {
                        raBtn_3x3.Checked = true;
                    }
                    else if (Common.curbinmode == 2)
                    {
                        raBtn_2x2.Checked = true;
                    }
                    else
                    {
                        // Every value other than 2, 3 or 4, including 0, selects 1x1, even when
                        // that radio is hidden.
                        raBtn_1x1.Checked = true;
                    }
                }
            }
            else
            {
                groupBox_bin.Visible = false;
                label_binMode.Visible = false;
            }

            //USB Traffic
            numericUpDown_usbtraffic.Visible = Common.canUsbTraffic;
            label_usbtraffic.Visible = Common.canUsbTraffic;
            if (Common.canUsbTraffic)
            {
                try
                {
                    // The minimum, maximum and step are set before Value. A Value outside that
                    // range throws ArgumentOutOfRangeException, which is a SystemException and is
                    // wrapped below.
                    numericUpDown_usbtraffic.Minimum = Convert.ToDecimal(Common.usbtrafficMin);
                    numericUpDown_usbtraffic.Maximum = Convert.ToDecimal(Common.usbtrafficMax);
                    numericUpDown_usbtraffic.Increment = Convert.ToDecimal(Common.usbtrafficStep);
                    numericUpDown_usbtraffic.Value = Convert.ToDecimal(Common.curUsbtraffic);
                }
                catch (SystemException ex)
                {
                    throw new DriverException("\n Set USBTraffic error:\n" + ex.Message);
                }
            }
            checkBox_renlatorGuideMode.Visible = Common.canSetRENLATORGuidePortOnOff;
            if (Common.canSetRENLATORGuidePortOnOff)
            {
                if (Common.renlatorGuidePortOnOff == 1)
                {
                    checkBox_renlatorGuideMode.Checked = true;
                }
                else
                {
                    checkBox_renlatorGuideMode.Checked = false;
                }
                // Guide mode, overscan removal and row-noise reduction can be changed only before
                // connecting; once connected they show their state but are disabled.
                checkBox_renlatorGuideMode.Enabled = (!Common.connectedState);
            }

            //Calibrate FrameButton
            if (Common.canCalibrateFPN)
            {
                btnCalibrateFrame.Visible = true;
                // Calibration works on a live camera, so the button is visible when supported but
                // enabled only while connected.
                btnCalibrateFrame.Enabled = Common.connectedState;
            }
            else
            {
                btnCalibrateFrame.Visible = false;
            }

            chkBox_removeOverscan.Checked = Common.removeOverscan;
            chkBox_removeOverscan.Enabled = (!Common.connectedState);

            checkBox_delRowNoise.Visible = Common.canDelRowNoise;
            if (Common.canDelRowNoise)
            {
                if (Common.delRowNoise == 1)
                {
                    checkBox_delRowNoise.Checked = true;
                }
                else
                {
                    checkBox_delRowNoise.Checked = false;
                }
                checkBox_delRowNoise.Enabled = (!Common.connectedState);
            }

            checkBox_debugLog.Visible = Common.canDDRStatusLogger;
            if (Common.canDDRStatusLogger)
            {
                // Setting Checked raises checkBox_debugLog_CheckedChanged when the value actually
                // changes, so filling the controls can call Camera.SetDDRStatusLoggerEnabled.
                checkBox_debugLog.Checked = Common.ddrStatusLoggerEnabled;
            }
        }

        private void btnEditPresets_Click(object sender, EventArgs e)
        {
            DialogResult res;
            using (PresetsSettingForm f = new PresetsSettingForm())
            {
                // The editor is modal and owned by this form. The using block disposes it
                // whichever button closes it.
                res = f.ShowDialog(this);
                if (res == DialogResult.OK)
                {
                    // Only the keyword names are reloaded here. The gain and offset values for a
                    // preset are read from Common when it is selected.
                    comboBox_presets.Items.Clear();
                    for (int i = 0; i < Common.presetKeywordList.Length; ++i)
                    {
                        comboBox_presets.Items.Add(Common.presetKeywordList[i]);
                    }
                }
            }
        }

        /// <summary>
        /// Applies a preset by moving the sliders. Their ValueChanged handlers update the labels,
        /// and SaveProperties later takes the values from the sliders.
        /// </summary>
        private void comboBox_presets_SelectedIndexChanged(object sender, EventArgs e)
        {
            int setIndex = comboBox_presets.SelectedIndex;
            // SelectedIndex is -1 when nothing is selected, for example after Items.Clear.
            if (setIndex < 0)
            {
                return;
            }
            // Slots named "-Undefined-" hold no usable preset, so choosing one leaves both sliders
            // as they are.
            if (String.Compare("-Undefined-",Common.presetKeywordList[setIndex]) == 0)
            {
                return;
            }

            if (Common.canSetGain)  //gain set
            {
                // A stored preset outside the slider's range makes TrackBar throw
                // ArgumentOutOfRangeException, and nothing here catches it.
                trkBarGain.Value = Convert.ToInt32(Common.presetsGainList[setIndex]);
            }
            if (Common.canSetOffset) //Offset set
            {
                trackBar_offset.Value = Convert.ToInt32(Common.presetOffsetList[setIndex]);
            }
        }

        /// <summary>
        /// Passes the state on at once rather than waiting for OK, so the change applies even if
        /// the dialog is then cancelled.
        /// </summary>
        private void checkBox_debugLog_CheckedChanged(object sender, EventArgs e)
        {
            bool dbgLogEnabled = checkBox_debugLog.Checked;
            if (Common.canDDRStatusLogger)
            {
                Camera.SetDDRStatusLoggerEnabled(dbgLogEnabled);
            }
        }
    }
}
