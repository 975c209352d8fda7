/*
 * A Windows Forms dialog that lists the focuser devices reported by the EAFdll wrapper, opens the
 * chosen one, and lets the user move, stop and zero it and edit its reverse, beep, backlash and
 * maximum-step settings. The constructor fills the combo box and selects an entry. That selection
 * runs comboBox_focuser_SelectedIndexChanged, which opens the device and loads its values into the
 * controls, and later edits are written straight to the device from the controls' event handlers.
 * A one-second UI timer polls movement and temperature through refreshPosStatus, which starts a
 * worker thread running MoveFunction while the device moves; that thread reaches the controls only
 * through the Invoke-based Set helpers. EAFInfo.ID is the handle every handler uses, and oldEAFID
 * records whether this dialog opened the device and must close it in FormClosing, where user
 * settings are also saved.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using AlvaRa.EAFSDK;
using System.Threading;
using System.Globalization;

namespace ASCOM.EAF
{
    [ComVisible(false)]					// Form not registered for COM!
    public partial class SetupDialogForm : Form
    {
        /// <summary>
        /// Prefix put in front of every log line written by writeLog.
        /// </summary>
        static string driverDescription = "GARRINIX SetUpDialogForm";
        /// <summary>
        /// Static, so one trace logger is shared by every instance of the dialog; the constructor
        /// creates it only on first use.
        /// </summary>
        static ASCOM.Utilities.TraceLogger m_logger = null;

        /// <summary>
        /// Aborted in FormClosing if it has been set; nothing in this class starts it.
        /// </summary>
        Thread Thr_getSlotNum;
        /// <summary>
        /// Worker thread running MoveFunction while the device moves; bThrGetPosRun is true for as
        /// long as it is meant to run, and refreshPosStatus skips its own polling while it is set.
        /// </summary>
        Thread Thr_getPos;
        bool bThrGetPosRun;

        /// <summary>
        /// Lower-cased culture name; every localized text in this class is picked by comparing it
        /// with "zh-cn".
        /// </summary>
        String Lang = CultureInfo.CurrentCulture.Name.ToLower();
        EAFdll.EAF_INFO EAFInfo;
        /// <summary>
        /// Text shown on the move button when no move is running; refreshPosStatus and the stop
        /// path put it back.
        /// </summary>
        string strLabelStopped;
        string strTitleBase;
        /// <summary>
        /// Handle of a device that this dialog opened itself and must close, or -1 when it owns no
        /// open handle.
        /// </summary>
        int oldEAFID = -1;
        /// <summary>
        /// Firmware version packed as major*100 + minor*10 + build; it gates the alias button and
        /// the max-step range.
        /// </summary>
        int m_nFWVer;
        System.Windows.Forms.Timer tmr;

        /// <summary>
        /// infoObj supplies the device ID used when the combo box is disabled, EAFNum is how many
        /// devices to list, bComboEnabled decides whether the user may switch and open devices
        /// here, and FileVer is appended to the window title.
        /// </summary>
        public SetupDialogForm(EAFdll.EAF_INFO infoObj, int EAFNum, bool bComboEnabled, string FileVer)
        {
            InitializeComponent();
            EAFInfo = infoObj;
            strTitleBase = this.Text + " " + FileVer;
            this.Text = strTitleBase;

            // The logger is static, so a second dialog reuses the one made by the first.
            if (null == m_logger)
            {
                m_logger = new ASCOM.Utilities.TraceLogger("", "ASIEAF");
                m_logger.Enabled = true;
            }

            int i;
            int ID;
            string strItemName;
            int seletedIndex = -1;

            comboBox_focuser.Items.Clear();

            // Builds one combo entry per device index, in index order, so an entry's position
            // equals the index later passed to EAFdll.GetID.
            for (i = 0; i < EAFNum; i++)
            {
                EAFdll.GetID(i, out ID);
                EAFdll.EAF_INFO info1;
                EAFdll.EAF_ERROR_CODE err = EAFdll.GetProperty(ID, out info1);
                // A name that already holds brackets and ends with ')' is used as it is; otherwise
                // the ID is appended, so a device named EAF with ID 2 is listed as "EAF(ID2)".
                if (err == EAFdll.EAF_ERROR_CODE.EAF_ERROR_NO_ERROR
                    && info1.Name.Contains("(") && info1.Name.Contains(")") &&
                   info1.Name.EndsWith(")"))
                    strItemName = info1.Name;
                else
                    strItemName = info1.Name + "(ID" + ID + ')';

                // With the combo disabled the dialog was handed an already open device: only the
                // entry whose ID matches infoObj is marked and selected.
                if (!bComboEnabled)
                {
                    if (EAFInfo.ID == ID)
                    {
                        seletedIndex = i;
                        strItemName += " opened";
                    }
                }
                else
                {
                    bool bIsOpen;

                    // A successful GetBeep is taken to mean the device is already open elsewhere,
                    // so it is marked " opened"; the first device where it fails becomes the
                    // default selection.
                    if (EAFdll.EAF_ERROR_CODE.EAF_ERROR_NO_ERROR == EAFdll.GetBeep(ID, out bIsOpen))
                        strItemName += " opened";
                    else if (seletedIndex < 0)
                        seletedIndex = i;
                }

                comboBox_focuser.Items.Add(strItemName);
            }

            // When no entry qualified, the first one is chosen.
            if (seletedIndex < 0)
                seletedIndex = 0;

            if (comboBox_focuser.Items.Count > seletedIndex && seletedIndex >= 0)
            {
                // Enabled must be set before SelectedIndex, because setting SelectedIndex runs
                // comboBox_focuser_SelectedIndexChanged, and that handler opens a device only when
                // the combo box is enabled.
                comboBox_focuser.Enabled = bComboEnabled;

                // The entry saved on the last close wins when an item with exactly that text is
                // still listed.
                string strLastName = Properties.Settings.Default.EAFRname;
                int nNameIdx = comboBox_focuser.FindStringExact(strLastName);
                if (-1 != nNameIdx)
                    comboBox_focuser.SelectedIndex = nNameIdx;
                else
                    comboBox_focuser.SelectedIndex = seletedIndex;
            }
            // Only the Chinese culture gets translated captions; every other culture keeps the
            // designer's English texts.
            if (Lang == "zh-cn")
            {
                label_current_pos.Text = "    当前位置:";
                label_target_pos.Text = "    目标位置:";
                checkBox_direction.Text = "反向";
                checkBox_beep.Text = "蜂鸣器";
                checkBox_advanced.Text = "高级设置";
                checkBox_reconncet.Text = "重连";
                strLabelStopped = "移动";
                cmdOK.Text = "确定";
                label_backlash.Text = "空程:";
                label_maxstep.Text = "最大步数:";
                button_set_zero.Text = "设置零位";
                label_temperature.Text = "";
                button_move_left.Text = "向内";
                button_move_right.Text = "向外";
                button_set_alias.Text = "编辑";
            }
            else
            {
                strLabelStopped = "Move";
            }

            button_move.Text = strLabelStopped;

            // One-second UI timer; TimerEvent runs on the UI thread and drives the status and
            // temperature polling.
            tmr = new System.Windows.Forms.Timer();
            tmr.Tick += TimerEvent;
            tmr.Interval = 1000; // in miliseconds
            tmr.Enabled = true;

            // The designer positions and form height are saved before the first collapse, because
            // checkBox_advanced_CheckedChanged restores these values and subtracts from them.
            AddvancedShowArray[0] = label_maxstep.Top;
            AddvancedShowArray[1] = textBox_maxstep.Top;
            AddvancedShowArray[2] = label_backlash.Top;
            AddvancedShowArray[3] = textBox_backlash.Top;
            AddvancedShowArray[4] = checkBox_beep.Top;

            // Indexes 5 to 7 hold the controls below the advanced block and the form height, which
            // shift up when that block is hidden.
            AddvancedShowArray[5] = StatusLabel.Top;
            AddvancedShowArray[6] = cmdOK.Top;
            AddvancedShowArray[7] = this.Height;
            // Checked may already be false, in which case no CheckedChanged event fires, so the
            // handler is called directly to collapse the advanced controls.
            checkBox_advanced.Checked = false;
            checkBox_advanced_CheckedChanged(null, EventArgs.Empty);

            byte major, minor, build;
            // On failure only a log line is written; major, minor and build still come back from
            // the out parameters and are used as they are.
            EAFdll.EAF_ERROR_CODE errorCode = EAFdll.GetFWVer(EAFInfo.ID, out major, out minor, out build);
            if (errorCode != EAFdll.EAF_ERROR_CODE.EAF_ERROR_NO_ERROR)
            {
                writeLog("Get FW Version Error:" + errorCode.ToString());
            }
            writeLog("FW Version: " + major.ToString() + "." + minor.ToString() + "." + build.ToString());

            // Firmware 3.2.2 packs to 3*100 + 2*10 + 2 = 322; anything below that hides the
            // alias-editing button.
            int nfw = major * 100 + minor * 10 + build;
            if (nfw < 322)
            {
                button_set_alias.Visible = false;
            }

            m_nFWVer = nfw;

            // Setting Checked fires checkBox_reconncet_CheckedChanged, which writes the same value
            // back to the settings.
            checkBox_reconncet.Checked = Properties.Settings.Default.Reconnect;
        }

        /// <summary>
        /// Every log line carries the driverDescription prefix as its identifier.
        /// </summary>
        void writeLog(string strLog)
        {
            m_logger.LogMessage(driverDescription + ":", strLog);
        }

        /// <summary>
        /// Each Set helper below re-invokes itself on the control's UI thread when called from
        /// another thread and otherwise sets the property directly; MoveFunction and
        /// refreshPosStatus rely on this because they also run on the worker thread.
        /// </summary>
        private delegate void ControlString(Control control, String text);
        private void SetText(Control control, String text)
        {
            if (control.InvokeRequired)
            {

                control.Invoke(new ControlString(SetText), control, text);
            }
            else
                control.Text = text;
        }

        private delegate void ControlCheck(CheckBox control, bool check);
        /// <summary>
        /// Setting Checked this way still fires the checkbox's CheckedChanged handler, so the value
        /// is written back to the device.
        /// </summary>
        private void SetCheck(CheckBox control, bool check)
        {
            if (control.InvokeRequired)
            {
                control.Invoke(new ControlCheck(SetCheck), control, check);
            }
            else
                control.Checked = check;
        }

        private delegate void ControlClear(ComboBox control);
        private void SetClear(ComboBox control)
        {
            if (control.InvokeRequired)
            {
                control.Invoke(new ControlClear(SetClear), control);
            }
            else
                control.Items.Clear();
        }
        private delegate void ControlAdd(ComboBox control, String text);
        private void SetAdd(ComboBox control, String text)
        {
            if (control.InvokeRequired)
            {
                control.Invoke(new ControlAdd(SetAdd), control, text);
            }
            else
                control.Items.Add(text);
        }

        private delegate void ControlIndex(ComboBox control, int index);
        /// <summary>
        /// Setting SelectedIndex runs comboBox_focuser_SelectedIndexChanged.
        /// </summary>
        private void SetIndex(ComboBox control, int index)
        {
            if (control.InvokeRequired)
            {
                control.Invoke(new ControlIndex(SetIndex), control, index);
            }
            else
                control.SelectedIndex = index;
        }
        private delegate void ControlEnable(Control control, bool enable);
        private void SetEnable(Control control, bool enable)
        {
            if (control.InvokeRequired)
            {
                control.Invoke(new ControlEnable(SetEnable), control, enable);
            }
            else
                control.Enabled = enable;
        }

        /// <summary>
        /// Reads the moving state once and sets the status text and control enablement to match.
        /// While a move runs, the buttons and edits that would change the device are disabled and
        /// MoveFunction is started to follow the position. When idle, the position and move button
        /// are restored. If IsMoving returns an error, nothing is changed.
        /// </summary>
        private void refreshPosStatus()
        {
            // While MoveFunction runs it owns the position updates, so timer ticks do nothing
            // until it finishes.
            if (bThrGetPosRun)
                return;
            EAFdll.EAF_ERROR_CODE errorCode;
            bool isMoving;
            bool beHalt = false;

            errorCode = EAFdll.IsMoving(EAFInfo.ID, out isMoving, out beHalt);
            if (errorCode == EAFdll.EAF_ERROR_CODE.EAF_ERROR_NO_ERROR)
            {
                if (isMoving == true)
                {
                    if (Lang == "zh-cn")
                        SetText(StatusLabel, "移动中");
                    else
                        SetText(StatusLabel, "moving");

                    // When IsMoving's third output is true the move button is disabled; otherwise
                    // it becomes a Stop button, which button_move_Click handles while
                    // bThrGetPosRun is set.
                    if (beHalt)
                        SetEnable(button_move, false);
                    else
                    {
                        if (Lang == "zh-cn")
                            SetText(button_move, "停止");
                        else
                            SetText(button_move, "Stop");

                    }

                    bool isReverse;
                    EAFdll.GetReverse(EAFInfo.ID, out isReverse);
                    SetCheck(checkBox_direction, isReverse);

                    SetEnable(button_move_left, false);
                    SetEnable(button_move_right, false);
                    SetEnable(checkBox_beep, false);
                    SetEnable(checkBox_direction, false);
                    SetEnable(button_set_zero, false);
                    SetEnable(textBox_maxstep, false);
                    SetEnable(textBox_backlash, false);
                    if (!bThrGetPosRun)
                    {
                        // The flag is set before Start so that the next timer tick already returns
                        // early.
                        bThrGetPosRun = true;
                        Thr_getPos = new Thread(MoveFunction);
                        Thr_getPos.Start();
                    }
                }
                else
                {
                    if (Lang == "zh-cn")
                        SetText(StatusLabel, "就绪");
                    else
                        SetText(StatusLabel, "ready");


                    int steps;
                    EAFdll.GetPostion(EAFInfo.ID, out steps);
                    // The position is shown as its absolute value; the IN/OUT handlers read this
                    // label back as the current position.
                    SetText(label_currentStep,Math.Abs(steps).ToString());
                    // The target box is filled only when empty, so a target the user typed is not
                    // overwritten by the poll.
                    if(textBox_target_step.Text.Length==0)
                        SetText(textBox_target_step, Math.Abs(steps).ToString());
                    SetText(button_move, strLabelStopped);
                    SetEnable(button_move, true);
                    SetEnable(button_move_left, true);
                    SetEnable(button_move_right, true);
                    SetEnable(checkBox_beep, true);
                    SetEnable(checkBox_direction, true);
                    SetEnable(button_set_zero, true);
                    SetEnable(textBox_maxstep, true);
                    SetEnable(textBox_backlash, true);
                }
                return;
            }
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            // Close also raises FormClosing, which stores this name again and saves the settings.
            Properties.Settings.Default.EAFRname = comboBox_focuser.Text.ToString();
            this.Close();
        }

        private void cmdCancel_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        private void BrowseToAscom(object sender, EventArgs e)
        {
            // Opens the standards web site with the default shell handler.
            try
            {
                System.Diagnostics.Process.Start("http://ascom-standards.org/");
            }
            catch (System.ComponentModel.Win32Exception noBrowser)
            {
                // A Win32Exception carrying this one error code shows its message; other
                // Win32Exceptions are ignored, and any other exception is shown.
                if (noBrowser.ErrorCode == -2147467259)
                    MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other)
            {
                MessageBox.Show(other.Message);
            }
            
        }

        private void pictureBox1_Click(object sender, EventArgs e)
        {
            try
            {
                // Same pattern as BrowseToAscom, with a different web address.
                System.Diagnostics.Process.Start("http://www.focuser-vendor.example/");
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
        /// Stops the worker threads, releases the device only if this dialog opened it, stops the
        /// timer and saves the settings gathered during the session.
        /// </summary>
        private void SetupDialogForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (Thr_getPos != null)
                Thr_getPos.Abort();
            if (Thr_getSlotNum != null)
                Thr_getSlotNum.Abort();

            // With the combo disabled the device belongs to the caller and stays open.
            if (comboBox_focuser.Enabled)
            {
                if (oldEAFID > -1)
                    EAFdll.Close(oldEAFID);		// Close device
            }

            if (null != tmr)
            {
                tmr.Stop();
                tmr.Dispose();
            }
            Properties.Settings.Default.EAFRname = comboBox_focuser.Text.ToString();
            // Save persists every setting changed in this session, such as StepInc, Reconnect,
            // EAFID and EAFRname.
            Properties.Settings.Default.Save();
        }

        /// <summary>
        /// Worker-thread loop: every 200 ms it updates the position label until the device reports
        /// not moving or an invalid ID, then clears the flag and runs refreshPosStatus once more to
        /// restore the idle controls.
        /// </summary>
        private void MoveFunction()
        {
            while (bThrGetPosRun)
            {
                EAFdll.EAF_ERROR_CODE errorCode;
                bool isMoving;
                bool IsHandControl;
                errorCode = EAFdll.IsMoving(EAFInfo.ID, out isMoving, out IsHandControl);
                // If IsMoving fails with any error other than an invalid ID, the loop keeps going
                // on whatever isMoving holds.
                if (!isMoving || errorCode == EAFdll.EAF_ERROR_CODE.EAF_ERROR_INVALID_ID)
                    break;

                int steps;
                EAFdll.GetPostion(EAFInfo.ID, out steps);
                SetText(label_currentStep, Math.Abs(steps).ToString());
                Thread.Sleep(200);
            }
            // Clearing the flag first is required, because refreshPosStatus returns at once while
            // it is set.
            bThrGetPosRun = false;
            refreshPosStatus();
        }

        /// <summary>
        /// Switches the dialog to the selected device and loads its state into the controls. With
        /// the combo enabled it first closes any device this dialog had opened, then opens the new
        /// one. If Open fails, the controls keep the previous device's values.
        /// </summary>
        private void comboBox_focuser_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Reload discards setting changes not yet saved, so StepInc and other values come back
            // from the last saved state.
            Properties.Settings.Default.Reload();
            if (comboBox_focuser.Enabled)
            {
                if (oldEAFID > -1)
                    EAFdll.Close(oldEAFID);		// Close device

                // The combo position is used as the device index, which matches how the
                // constructor filled the list.
                EAFdll.GetID(comboBox_focuser.SelectedIndex, out EAFInfo.ID);
                bool bIsOpen = false;

                // A successful GetBeep is taken as "already open elsewhere": then this dialog does
                // not record the ID and will not close it; otherwise it records the ID as its own
                // to close.
                if (EAFdll.EAF_ERROR_CODE.EAF_ERROR_NO_ERROR == EAFdll.GetBeep(EAFInfo.ID, out bIsOpen))
                    oldEAFID = -1;
                else
                    oldEAFID = EAFInfo.ID;


                if (EAFdll.EAF_ERROR_CODE.EAF_ERROR_NO_ERROR != EAFdll.Open(EAFInfo.ID))
                    return;

                // Refreshes the whole info struct, including MaxStep used by the IN/OUT clamping
                // and the range warning.
                EAFdll.GetProperty(EAFInfo.ID, out EAFInfo);
            }

            refreshPosStatus();

            // Setting these texts and check states fires their Changed handlers, which write the
            // just-read values straight back to the device and settings.
            textBox_move_step.Text = Properties.Settings.Default.StepInc.ToString();

            int back_lash;
            EAFdll.GetBacklash(EAFInfo.ID, out back_lash);
            textBox_backlash.Text = back_lash.ToString();

            bool isReverse;
            EAFdll.GetReverse(EAFInfo.ID, out isReverse);
            SetCheck(checkBox_direction, isReverse);

            bool isBeep= false;
            EAFdll.GetBeep(EAFInfo.ID, out isBeep);
            checkBox_beep.Checked = isBeep;

            Properties.Settings.Default.EAFID = EAFInfo.ID;
            Properties.Settings.Default.EAFRname = comboBox_focuser.Text.ToString();
            EAFdll.EAF_ERROR_CODE errorCode;
            byte major, minor, build;
            errorCode = EAFdll.GetFWVer(EAFInfo.ID, out major, out minor, out build);
            if (errorCode != EAFdll.EAF_ERROR_CODE.EAF_ERROR_NO_ERROR)
            {
                writeLog("Get FW Version Error:" + errorCode.ToString());
            }
            writeLog("FW Version: " + major.ToString() + "." + minor.ToString() + "." + build.ToString());
            // The title is rebuilt from strTitleBase each time, so firmware text does not pile up
            // when the selection changes.
            this.Text = strTitleBase + string.Format(" (FW: {0}.{1}.{2})", major, minor, build);
            int nfw = major * 100 + minor * 10 + build;
            if (nfw < 322)
            {
                // The temperature label moves left into the place of the hidden button.
                button_set_alias.Hide();
                label_temperature.Left = 225;
            }
            m_nFWVer = nfw;

            // This assignment also runs textBox_maxstep_TextChanged, which uses the m_nFWVer value
            // set just above for its range check.
            int maxStep;
            EAFdll.GetMaxStep(EAFInfo.ID, out maxStep);
            textBox_maxstep.Text = maxStep.ToString();
        }

        /// <summary>
        /// Acts as Stop while a move is being followed, otherwise starts a move to the target box
        /// value. The IN/OUT handlers call it with a null sender to skip the focus test; a real
        /// click runs only when the button holds focus.
        /// </summary>
        private void button_move_Click(object sender, EventArgs e)
        {
			if (sender != null)
            {
                Button btn = (Button)sender;
                if (!btn.Focused)
                    return;
            }

            if (bThrGetPosRun)
            {
                // A failed stop shows a message, yet the caption is still reset; the next poll
                // sets the real state.
                if(EAFdll.EAF_ERROR_CODE.EAF_ERROR_NO_ERROR!=EAFdll.Stop(EAFInfo.ID))
                {
                    string strInfo1;
                    if (Lang == "zh-cn")
                        strInfo1 = "停止移动失败!";
                    else
                        strInfo1 = "Fail to stop move!";
                    MessageBox.Show(strInfo1);
                }
                    

                button_move.Text = strLabelStopped;
                return;
            }

            // Non-numeric or out-of-range text shows the valid range and nothing moves.
            Int32 target_stepps;
            if (!Int32.TryParse(textBox_target_step.Text, out target_stepps))
            {
                WarnExceedStepLimit();
                return;
            }
            // A negative entry such as -50 is turned into 50, and the box is corrected to show it.
            if (target_stepps < 0)
            {
                target_stepps = Math.Abs(target_stepps);
                textBox_target_step.Text = target_stepps.ToString();
            }

            string strInfo = "";
            EAFdll.EAF_ERROR_CODE errorCode;
            if (EAFdll.EAF_ERROR_CODE.EAF_ERROR_NO_ERROR != (errorCode = EAFdll.Move(EAFInfo.ID, target_stepps)))
            {
                if (Lang == "zh-cn")
                    strInfo = "移动失败!";
                else
                    strInfo = "Fail to move!";

                // The error-state code adds a hint to check the hardware; all other failures show
                // only the generic message.
                if (errorCode == EAFdll.EAF_ERROR_CODE.EAF_ERROR_ERROR_STATE)
                {
                    if (Lang == "zh-cn")
                        strInfo += " 请检查硬件";
                    else
                        strInfo+=" Please check hardware";
                }
                MessageBox.Show(strInfo);
                return;
            }
            // Polls at once so the button turns into Stop and MoveFunction starts without waiting
            // for the next timer tick.
            refreshPosStatus();
        }

        private void button_stop_Click(object sender, EventArgs e)
        {
            string strInfo;
            if (EAFdll.EAF_ERROR_CODE.EAF_ERROR_NO_ERROR != EAFdll.Stop(EAFInfo.ID))
            {
                if (Lang == "zh-cn")
                    strInfo = "停止移动失败!";
                else
                    strInfo = "Fail to stop move!";
                MessageBox.Show(strInfo);
            }
        }

        /// <summary>
        /// The upper bound comes from EAFInfo.MaxStep as last read by GetProperty.
        /// </summary>
        private void WarnExceedStepLimit()
        {
            string strInfo;
            if (Lang == "zh-cn")
                strInfo = "位置范围是 [0, " + EAFInfo.MaxStep + "]";
            else
                strInfo = "Step scale is [0, " + EAFInfo.MaxStep + "]";
            MessageBox.Show(strInfo);

        }

        /// <summary>
        /// Maps an EAF error code to a localized message and shows it; codes not listed show
        /// "undefined error" in either language.
        /// </summary>
        private void HandleErr(EAFdll.EAF_ERROR_CODE errco)
        {
            string str = "undefined error"; 
            if (Lang == "zh-cn")
            {
                if (errco == EAFdll.EAF_ERROR_CODE.EAF_ERROR_MOVING)
                    str = "移动中不能操作";
                else if (errco == EAFdll.EAF_ERROR_CODE.EAF_ERROR_ERROR_STATE)
                    str = "错误状态";
                else if (errco == EAFdll.EAF_ERROR_CODE.EAF_ERROR_GENERAL_ERROR)
                    str = "操作失败";
                else if (errco == EAFdll.EAF_ERROR_CODE.EAF_ERROR_INVALID_ID)
                    str = "ID错误";
                else if (errco == EAFdll.EAF_ERROR_CODE.EAF_ERROR_INVALID_INDEX)
                    str = "Index错误";
                else if (errco == EAFdll.EAF_ERROR_CODE.EAF_ERROR_INVALID_VALUE)
                    str = "错误的值";
                else if (errco == EAFdll.EAF_ERROR_CODE.EAF_ERROR_NOT_SUPPORTED)
                    str = "操作不支持";
                else if (errco == EAFdll.EAF_ERROR_CODE.EAF_ERROR_REMOVED)
                    str = "设备已经移除";
            }
            else
            {
                if (errco == EAFdll.EAF_ERROR_CODE.EAF_ERROR_MOVING)
                    str = "can't operate when moving";
                else if (errco == EAFdll.EAF_ERROR_CODE.EAF_ERROR_ERROR_STATE)
                    str = "error state";
                else if (errco == EAFdll.EAF_ERROR_CODE.EAF_ERROR_GENERAL_ERROR)
                    str = "operate failed";
                else if (errco == EAFdll.EAF_ERROR_CODE.EAF_ERROR_INVALID_ID)
                    str = "ID error";
                else if (errco == EAFdll.EAF_ERROR_CODE.EAF_ERROR_INVALID_INDEX)
                    str = "Index error";
                else if (errco == EAFdll.EAF_ERROR_CODE.EAF_ERROR_INVALID_VALUE)
                    str = "invalid value";
                else if (errco == EAFdll.EAF_ERROR_CODE.EAF_ERROR_NOT_SUPPORTED)
                    str = "not supported";
                else if (errco == EAFdll.EAF_ERROR_CODE.EAF_ERROR_REMOVED)
                    str = "device is removed";
            }
            MessageBox.Show(str);
        }

        /// <summary>
        /// Asks for confirmation and resets the device position counter to 0. The position label is
        /// re-read whether the user agreed or not.
        /// </summary>
        private void button_set_zero_Click(object sender, EventArgs e)
        {
            string strInfo;
            if (Lang == "zh-cn")
                strInfo = "确定要把当前位置设置成零位?";
            else
                strInfo = "Do you want to set current position as zero?";

            DialogResult res;
            res=MessageBox.Show(strInfo, "Important Query", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
            if (DialogResult.Yes == res)
            {
                if (EAFdll.EAF_ERROR_CODE.EAF_ERROR_NO_ERROR != EAFdll.ResetPostion(EAFInfo.ID, 0))
                {
                    if (Lang == "zh-cn")
                        strInfo = "reset失败!";
                    else
                        strInfo = "Fail to reset!";
                    MessageBox.Show(strInfo);
                }
            }

            int position;
            EAFdll.GetPostion(EAFInfo.ID, out position);
            label_currentStep.Text = Math.Abs(position).ToString();
        }

        /// <summary>
        /// Any change of Checked, including the programmatic one from SetCheck, writes the reverse
        /// flag to the device.
        /// </summary>
        private void checkBox_direction_CheckedChanged(object sender, EventArgs e)
        {
            CheckBox obox = (CheckBox)sender;
            EAFdll.SetReverse(EAFInfo.ID, obox.Checked);
        }

        /// <summary>
        /// Moves in by the step count: the target is the shown position minus the step, clamped to
        /// [0, MaxStep], then button_move_Click does the move. The warning appears only when the
        /// device already sits at the limit, so from 5 with step 10 it moves to 0 silently, and
        /// from 0 it warns.
        /// </summary>
        private void button_move_left_Click(object sender, EventArgs e)
        {
            if (label_currentStep.Text.Length > 0 && textBox_move_step.Text.Length> 0)
            {
                Int32 steps_cur = Math.Abs(Convert.ToInt32(label_currentStep.Text));

                Int32 target_stepps;
                if (!Int32.TryParse(textBox_move_step.Text, out target_stepps))
                    return;
                if (target_stepps < 0)
                {
                    target_stepps = Math.Abs(target_stepps);
                    textBox_move_step.Text = target_stepps.ToString();
                }

                // A zero step returns without moving.
                if (target_stepps == 0)
                    return;

                // Example: current 1200, step 10 gives target 1190.
                Int32 target_pos = steps_cur - target_stepps;
                if (target_pos < 0)
                {
                    target_pos = 0;
                    if (steps_cur == target_pos)
                        WarnExceedStepLimit();
                }

                if (target_pos > EAFInfo.MaxStep)
                {
                    target_pos = EAFInfo.MaxStep;
                    if (steps_cur == target_pos)
                        WarnExceedStepLimit();
                }

                textBox_target_step.Text = target_pos.ToString();
                button_move_Click(null, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Mirror of the IN handler, adding the step instead of subtracting it.
        /// </summary>
        private void button_move_right_Click(object sender, EventArgs e)
        {
            if (label_currentStep.Text.Length > 0 && textBox_move_step.Text.Length > 0)
            {
                Int32 steps_cur = Math.Abs(Convert.ToInt32(label_currentStep.Text));
                Int32 target_stepps;
                if (!Int32.TryParse(textBox_move_step.Text, out target_stepps))
                    return;
                if (target_stepps < 0)
                {
                    target_stepps = Math.Abs(target_stepps);
                    textBox_move_step.Text = target_stepps.ToString();
                }

                if (target_stepps == 0)
                    return;

                // Example: current 59995, step 10 and MaxStep 60000 give 60005, which is clamped
                // to 60000 below.
                Int32 target_pos = steps_cur + target_stepps;
                if (target_pos < 0)
                {
                    target_pos = 0;
                    if (steps_cur == target_pos)
                        WarnExceedStepLimit();

                }

                if (target_pos > EAFInfo.MaxStep)
                {
                    target_pos = EAFInfo.MaxStep;
                    if (steps_cur == target_pos)
                        WarnExceedStepLimit();
                }

                textBox_target_step.Text = target_pos.ToString();
                button_move_Click(null, EventArgs.Empty);

            }
        }

        /// <summary>
        /// Also runs when comboBox_focuser_SelectedIndexChanged loads the device value.
        /// </summary>
        private void checkBox_beep_CheckedChanged(object sender, EventArgs e)
        {
            EAFdll.SetBeep(EAFInfo.ID, checkBox_beep.Checked);
        }

        /// <summary>
        /// Any parseable integer, negative or zero included, is stored; the IN/OUT handlers take
        /// its absolute value and ignore zero.
        /// </summary>
        private void textBox_move_step_TextChanged(object sender, EventArgs e)
        {
            Int32 stepInc;
            if (Int32.TryParse(textBox_move_step.Text, out stepInc))
                Properties.Settings.Default.StepInc = stepInc;
        }


		/// <summary>
		/// Holds the last parse result; on a failed parse TryParse leaves it at 0, and the handler
		/// returns before using it.
		/// </summary>
		int iMaxStep = -1;
		/// <summary>
		/// Checks the typed max step against the firmware-dependent range and sends it to the
		/// device only when valid. Invalid values show the range and are not sent. Example: with
		/// firmware 335, a value of 70000 is refused with the 1~60000 range; with firmware 336 it
		/// is sent.
		/// </summary>
		private void textBox_maxstep_TextChanged(object sender, EventArgs e)
		{
			if (!Int32.TryParse(textBox_maxstep.Text, out iMaxStep))
				return;
			// 20201206,当版本不大于3.3.5的时，最大值为60000

			// 20210625EAF版本是322位级（3.2.2）
			string strTips = "";
			// Values below 1 are refused, and the message shows the range that fits the firmware.
			if (iMaxStep < 1)
			{
				if (m_nFWVer < 336)
				{
					if (Lang == "zh-cn")
						strTips = "最大步数的正确范围是：1~60000";
					else
						strTips = "The correct range of the max step is: 1~60000";
				}
				else
				{
					if (Lang == "zh-cn")
						strTips = "最大步数的正确范围是：1~600000";
					else
						strTips = "The correct range of the max step is: 1~600000";
				}
				MessageBox.Show(strTips);
				return;
			}
			// The 60000 cap applies only when a firmware version is known, that is, when it is
			// above 0.
			if (m_nFWVer > 0 && m_nFWVer < 336 && iMaxStep > 60000)
			{
				if (Lang == "zh-cn")
					strTips = "最大步数的正确范围是：1~60000";
				else
					strTips = "The correct range of the max step is: 1~60000";
				MessageBox.Show(strTips);
				return;
			}

			// 600000 is the upper bound for every firmware.
			if (iMaxStep > 600000)
			{
				if (Lang == "zh-cn")
					strTips = "最大步数的正确范围是：1~600000";
				else
					strTips = "The correct range of the max step is: 1~600000";
				MessageBox.Show(strTips);
				return;
			}

			EAFdll.SetMaxStep(EAFInfo.ID, iMaxStep);
		}

        /// <summary>
        /// Values from 0 to 255 go straight to the device. Out-of-range values show a message, and
        /// the box is reset to the nearest bound; that text change runs this handler again, so 300
        /// ends with 255 being sent.
        /// </summary>
        private void textBox_backlash_TextChanged(object sender, EventArgs e)
        {
            Int32 backlash;
            if (!Int32.TryParse(textBox_backlash.Text, out backlash))
                return;
            if (backlash >= 0 && backlash <= 255)
            {
                EAFdll.SetBacklash(EAFInfo.ID, backlash);
            }
            else
            {
                string strInfo;
                if (Lang == "zh-cn")
                    strInfo = "回差值的范围须在0~255之间!";
                else
                    strInfo = "Please set the backlash between 0~255!";
                MessageBox.Show(strInfo);
                if (backlash < 0)
                    textBox_backlash.Text = "0";
                if (backlash > 255)
                    textBox_backlash.Text = "255";
            }
        }
     
        /// <summary>
        /// Runs every second on the UI thread, but only while the temperature label is visible: it
        /// updates the move status, then the temperature.
        /// </summary>
        void TimerEvent(object sender, EventArgs e)
        {
            if (label_temperature.Visible)
            {
                refreshPosStatus();
                float temp = -273.0f;
                // A failed read, or a value not above -273, clears the label instead of showing a
                // reading.
                if (EAFdll.EAF_ERROR_CODE.EAF_ERROR_NO_ERROR == EAFdll.EAFGetTemp(EAFInfo.ID, out temp) && temp > -273.0f)
                {
                    // Example: 23.46 is shown as "T: 23.5C".
                    label_temperature.Text = "T: " + temp.ToString("0.0") + "C";
                }
                else
                {
                    if (label_temperature.Text.Length > 0)
                        label_temperature.Text = "";
                }
            }
        }

        /// <summary>
        /// Takes effect only when FormClosing saves the settings.
        /// </summary>
        private void checkBox_reconncet_CheckedChanged(object sender, EventArgs e)
        {
            Properties.Settings.Default.Reconnect = checkBox_reconncet.Checked;
		}

        /// <summary>
        /// Saved layout used by checkBox_advanced_CheckedChanged; indexes 0 to 7 are filled by the
        /// constructor.
        /// </summary>
        int[] AddvancedShowArray = new int[10];

        /// <summary>
        /// Shows or hides the max-step, backlash and beep controls. Collapsing moves the status
        /// label, OK button and form height up by the gap between the advanced checkbox and the
        /// max-step label; expanding puts back the saved positions. With the designer layout the
        /// gap is 135 - 99 = 36, so the status label moves from 172 to 136.
        /// </summary>
        private void checkBox_advanced_CheckedChanged(object sender, EventArgs e)
        {
            // Both controls keep their Top when collapsed, so this gap stays the same on every
            // toggle.
            int startTop = label_maxstep.Top - checkBox_advanced.Top;
            if (checkBox_advanced.Checked)
            {
                label_maxstep.Visible = true;
                textBox_maxstep.Visible = true;

                label_backlash.Visible = true;
                textBox_backlash.Visible = true;

                checkBox_beep.Visible = true;

                label_maxstep.Top = AddvancedShowArray[0];
                textBox_maxstep.Top = AddvancedShowArray[1];

                label_backlash.Top = AddvancedShowArray[2];
                textBox_backlash.Top = AddvancedShowArray[3];

                checkBox_beep.Top = AddvancedShowArray[4];

                StatusLabel.Top = AddvancedShowArray[5];
                cmdOK.Top = AddvancedShowArray[6];
                this.Height = AddvancedShowArray[7];

            }
            else
            {
                label_maxstep.Visible = false;
                textBox_maxstep.Visible = false;

                label_backlash.Visible = false;
                textBox_backlash.Visible = false;

                checkBox_beep.Visible = false;

                StatusLabel.Top = AddvancedShowArray[5] - startTop;
                cmdOK.Top = AddvancedShowArray[6] - startTop;
                this.Height = AddvancedShowArray[7] - startTop;
            }
        }

        /// <summary>
        /// Opens the alias editor for the current device and, on OK, relabels the selected combo
        /// entry from the device's freshly read Name.
        /// </summary>
        private void button_set_alias_Click(object sender, EventArgs e)
        {
            ASCOM.EAF_MSGBOX.RWIDForm edtForm = new ASCOM.EAF_MSGBOX.RWIDForm(EAFInfo.ID);
            DialogResult ret = edtForm.ShowDialog();
            if (ret == DialogResult.OK)
            {
                string strAlias = edtForm.getTextBoxStr();
                EAFdll.EAF_INFO EAFinfo;
                EAFdll.GetProperty(EAFInfo.ID, out EAFinfo);
                string strOldAlias;
                // A non-empty alias uses the device Name as it is; an empty one gets the same "(ID
                // n)" suffix the constructor adds to plain names.
                if (strAlias != String.Empty)
                {
                    strOldAlias = EAFinfo.Name;
                }
                else
                {
                    strOldAlias = EAFinfo.Name + "(ID" + EAFinfo.ID + ')';
                }

                // Only the selected entry's text changes; the device behind that index stays the
                // same.
                comboBox_focuser.Items[comboBox_focuser.SelectedIndex] = strOldAlias;
                comboBox_focuser.Text = strOldAlias;
            }
		}
	}
}
