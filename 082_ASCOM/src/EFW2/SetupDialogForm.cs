/*
 * Shows a setup dialog that lists the connected filter wheels, opens the chosen one, and displays
 * its slot names, current position, serial number and firmware version. The constructor fills the
 * wheel list and sets its selection, which runs comboBox_filters_SelectedIndexChanged; that opens
 * the wheel, calls refreshUI to load the per-serial slot names and focus offsets from the ini
 * store into the user settings, and then calls refreshPosStatus. While the wheel is moving, a
 * background thread (MoveFunction or GetSlotsNumFunc) polls it every 200 ms and calls back into
 * refreshPosStatus or refreshUI, and the Set* helpers move control updates onto the UI thread.
 * EFWInfo, m_SN, oldEFWID and the two running flags are shared between the UI thread and these
 * pollers.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

using ASCOM.Utilities;

using System.Threading;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Reflection;
using System.Globalization;

using AlvaRa.EFWSDK;

using ASCOM.EFW_MSGBOX;

namespace ASCOM.EFW2
{
    [System.Runtime.InteropServices.ComVisible(false)]
    public partial class SetupDialogForm : Form
    {
        /// <summary>
        /// Only "zh-cn" switches the labels and messages to Chinese; every other culture gets
        /// English.
        /// </summary>
        string Lang = System.Globalization.CultureInfo.CurrentCulture.Name.ToLowerInvariant();

        /// <summary>
        /// Used by the Set* helpers to re-invoke themselves on the control's owning thread when a
        /// polling thread calls them.
        /// </summary>
        private delegate void ControlString(Control control, String text);
        private delegate void ControlAdd(ComboBox control, String text);
        private delegate void ControlClear(ComboBox control);
        private delegate void ControlIndex(ComboBox control, int index);
        private delegate void ControlEnable(Control control, bool enable);

        Thread Thr_getSlotNum;
        Thread Thr_getPos;

        /// <summary>
        /// Each flag is checked before its poller is started and is also that poller's loop
        /// condition, so clearing it ends the loop at its next check.
        /// </summary>
        bool bThrGetSlotNumRun = false;
        bool bThrGetPosRun = false;

        /// <summary>
        /// ID of a wheel this dialog opened itself and must close again; -1 when there is none or
        /// when the wheel was already open before it was selected.
        /// </summary>
        int oldEFWID = -1;

        /// <summary>
        /// Title with the file version, kept so refreshUI can append the firmware version again
        /// without adding it twice.
        /// </summary>
        string strTitleBase;

        /// <summary>
        /// Info for the selected wheel; refreshUI, the selection handler and GetSlotsNumFunc
        /// overwrite it through GetProperty.
        /// </summary>
        EFWdll.EFW_INFO EFWInfo;

        IniFile ini = new IniFile();
        /// <summary>
        /// Serial number as 16 hex digits; it names the ini section for slot names, focus offsets
        /// and direction, and is set in refreshUI.
        /// </summary>
        string m_SN;

        /// <summary>
        /// EFWInfoObj supplies the ID to preselect; when bComboEnabled is false, the list is locked
        /// to that wheel.
        /// </summary>
        public SetupDialogForm(EFWdll.EFW_INFO EFWInfoObj, int EFWNum, bool bComboEnabled, string FileVer)
        {
            InitializeComponent();
            EFWInfo = EFWInfoObj;
            this.Text += " " + FileVer;

            strTitleBase = this.Text;

            int selectedIndex = -1;
            comboBox_filters.Items.Clear();
            for (int id = 0; id < EFWNum; id++) {
                EFWdll.EFW_ERROR_CODE err;
                EFWdll.EFW_INFO temp = new EFWdll.EFW_INFO();
                EFWdll.GetID(id, out temp.ID);
                int prePos;
                // A successful GetPosition before Open is taken to mean the wheel is already open.
                // Such wheels are left open afterwards, while wheels opened here only to read
                // their properties are closed again at the end of the loop.
                bool bWasOpen = EFWdll.GetPosition(temp.ID, out prePos) == EFWdll.EFW_ERROR_CODE.EFW_SUCCESS;
                err = EFWdll.Open(temp.ID);
                err = EFWdll.GetProperty(temp.ID, out temp);
                // refreshUI reads the selected wheel's properties again, including slotNum.
                EFWInfo.slotNum = temp.slotNum;

                string strName;
                int pos;
                // A name that already ends in a bracketed suffix is shown unchanged; otherwise the
                // ID is appended, e.g. name "EFW" with ID 3 becomes "EFW(ID3)".
                if (err == EFWdll.EFW_ERROR_CODE.EFW_SUCCESS && temp.Name.Contains("(") && temp.Name.Contains(")") && temp.Name.EndsWith(")")) {
                    strName = temp.Name;
                }
                else {
                    strName = temp.Name + "(ID" + temp.ID + ')';
                }

                // Locked list: only the wheel passed in is selected and marked as opened.
                if (!bComboEnabled) {
                    if (temp.ID == EFWInfo.ID) {
                        selectedIndex = id;
                        strName += " opened";
                    }
                }
                else {
                    // Open list: wheels that are already open are marked and never preselected;
                    // the first wheel that is not open and has the requested ID is selected.
                    if (bWasOpen) {
                        strName += " opened";
                    }
                    else {
                        if (selectedIndex < 0 && temp.ID == EFWInfo.ID) {
                            selectedIndex = id;
                        }
                    }
                }
                comboBox_filters.Items.Add(strName);
                if (!bWasOpen) {
                    EFWdll.Close(temp.ID);
                }
            }

            // With no match, the first entry is used. The range check below skips selection when
            // EFWNum is 0 and the list is empty.
            if (selectedIndex < 0) {
                selectedIndex = 0;
            }

            if (comboBox_filters.Items.Count > selectedIndex && selectedIndex >= 0) {
                // Enabled is set before SelectedIndex because setting the index fires
                // comboBox_filters_SelectedIndexChanged, which opens a device only when the list
                // is enabled.
                comboBox_filters.Enabled = bComboEnabled;
                comboBox_filters.SelectedIndex = selectedIndex;
            }

            if (Lang == "zh-cn") {
                checkBox_unidirection.Text = "单向移动";
                button_setName.Text = "编辑滤镜";
                button_calibrate.Text = "重新校准";
                button_set_alias.Text = "编辑名称";
            }
        }

        /// <summary>
        /// Off the UI thread, Invoke blocks until the UI thread runs this same method, where
        /// InvokeRequired is false and the text is set.
        /// </summary>
        private void SetText(Control control, String text)
        {
            if (control.InvokeRequired) {
                control.Invoke(new ControlString(SetText), control, text);
            }
            else {
                control.Text = text;
            }
        }

        private void SetClear(ComboBox control)
        {
            if (control.InvokeRequired) {
                control.Invoke(new ControlClear(SetClear), control);
            }
            else {
                control.Items.Clear();
            }
        }

        private void SetAdd(ComboBox control, string text)
        {
            if (control.InvokeRequired) {
                control.Invoke(new ControlAdd(SetAdd), control, text);
            }
            else {
                control.Items.Add(text);
            }
        }


        private void SetIndex(ComboBox control, int index)
        {
            if (control.InvokeRequired) {
                control.Invoke(new ControlIndex(SetIndex), control, index);
            }
            else {
                control.SelectedIndex = index;
            }

        }


        private void SetEnable(Control control, bool enable)
        {
            if (control.InvokeRequired) {
                control.Invoke(new ControlEnable(SetEnable), control, enable);
            }
            else {
                control.Enabled = enable;
            }
        }

        /// <summary>
        /// Joins Slot1..SlotN from this serial's section, with ';' after each value, e.g. three
        /// slots "R","G","B" give "R;G;B;". Empty values still get their separator.
        /// </summary>
        private string combineIniSlots(int slotNum)
        {
            string strIniSlots = "";
            for (int i = 0; i < slotNum; i++) {
                string key = "Slot" + (i + 1).ToString();
                strIniSlots = strIniSlots + ini.readValue(m_SN, key) + ';';
            }
            return strIniSlots;
        }

        /// <summary>
        /// Builds the same joined form from FocusOffset1..FocusOffsetN.
        /// </summary>
        private string combineIniFocusOffsets(int slotNum)
        {
            string strIniFocusOffsets = "";
            for (int i = 0; i < slotNum; i++) {
                string key = "FocusOffset" + (i + 1).ToString();
                strIniFocusOffsets = strIniFocusOffsets + ini.readValue(m_SN, key) + ';';
            }
            return strIniFocusOffsets;
        }


        private void refreshUI()
        {
            // When called from a poller, this re-runs the whole method on the UI thread, and the
            // return skips the rest on the calling thread.
            if (this.InvokeRequired) {
                this.Invoke(new MethodInvoker(refreshUI));
                return;
            }

            EFWdll.EFW_ERROR_CODE err;
            string str;
            byte fw_major, fw_minor, fw_build;
            int fw_ver;

            err = EFWdll.GetProperty(EFWInfo.ID, out EFWInfo);

            EFWdll.EFW_ID id;
            // err now holds the serial-number result, and that result chooses the branch below.
            err = EFWdll.GetSerialNumber(EFWInfo.ID, out id);

            str = "";

            // Each of the eight ID bytes becomes two lowercase hex digits, so bytes 0x1a, 0x02, …
            // give "1a02…".
            for (int i = 0; i < 8; i++) {
                str += string.Format("{0:x2}", id.id[i]);
            }
            // With no serial reported, the SN labels are hidden, but the all-zero string is still
            // used as m_SN.
            if (str == "0000000000000000") {
                labelSN.Visible = false;
                labelSNNum.Visible = false;
                m_SN = "0000000000000000";
            }
            else {
                labelSNNum.Text = str;
                labelSN.Visible = true;
                labelSNNum.Visible = true;
                m_SN = str;
            }

            // Runs before the slot names and offsets are read from this serial's section.
            ini.writeDefaultIni(m_SN, EFWInfo.slotNum);

            if (err == EFWdll.EFW_ERROR_CODE.EFW_SUCCESS || err == EFWdll.EFW_ERROR_CODE.EFW_ERROR_NOT_SUPPORTED) {
                SetClear(comboBox_slots);
                string strIniSlots = combineIniSlots(EFWInfo.slotNum);
                // TrimEnd removes every trailing ';', so empty trailing names are dropped, e.g.
                // "R;G;;" gives two entries. The slot list can therefore be shorter than slotNum.
                string[] slotsArray = strIniSlots.TrimEnd(';').Split(';');
                // The settings keep the joined strings with their separators; button_setName_Click
                // parses them through getSlotName and getFocusOffset.
                Properties.Settings.Default.SlotName = combineIniSlots(EFWInfo.slotNum);
                Properties.Settings.Default.FocusOffsets = combineIniFocusOffsets(EFWInfo.slotNum);
                foreach (string slotName in slotsArray) {
                    SetAdd(comboBox_slots, slotName);
                }
                refreshPosStatus(false, 0);
            }
            else if (err == EFWdll.EFW_ERROR_CODE.EFW_ERROR_MOVING) {
                // While the wheel is moving, GetSlotsNumFunc polls until it stops and then calls
                // refreshUI again.
                if (Lang == "zh-cn")
                    SetText(StatusLabel, "移动中...");
                else
                    SetText(StatusLabel, "moving...");

                if (bThrGetSlotNumRun == false) {
                    bThrGetSlotNumRun = true;
                    Thr_getSlotNum = new Thread(GetSlotsNumFunc);
                    Thr_getSlotNum.Start();
                }
            }

            EFWdll.GetFWVer(EFWInfo.ID, out fw_major, out fw_minor, out fw_build);
            this.Text = strTitleBase + string.Format(" (FW: {0}.{1}.{2})", fw_major, fw_minor, fw_build);

            // Packs the version into one number, e.g. 3.0.9 gives 300 + 0 + 9 = 309, the lowest
            // value that shows the alias button.
            fw_ver = fw_major * 100 + fw_minor * 10 + fw_build;
            if (fw_ver >= 309) {
                button_set_alias.Visible = true;
            }
            else {
                button_set_alias.Visible = false;
            }

        }

        private void showHWerr(int hwErr)
        {
            // Codes 3, 4 and 5 get their own message; any other code shows English "ready"
            // whatever the culture.
            string str = "ready";

            if (hwErr == 3) {
                if (Lang == "zh-cn")
                    str = "初始化失败，滤镜盘打滑或者堵转，有可能电机轴和滤镜盘之间太松或太紧，O圈损坏，或者滤镜盘中央固定螺丝过紧。";
                else
                    str = "Initialization failed. The carousel is slipping or blocked. There is a possibility that the space between motor shaft/stalk and carousel might too loose or too tight, or the O-ring is damaged, or the central fixing screw of the carousel is too tight.";
            }
            else if (hwErr == 4) {
                if (Lang == "zh-cn")
                    str = "检测到滤镜盘打滑或者堵转，有可能电机轴和滤镜盘之间太松或太紧，O圈损坏，或者滤镜盘中央固定螺丝过紧。";
                else
                    str = "It is detected that the carousel is slipping or blocked. There is a possibility that the space between motor shaft/stalk and carousel might too loose or too tight, or the O-ring is damaged, or the central fixing screw of the carousel is too tight.";
            }
            else if (hwErr == 5) {
                if (Lang == "zh-cn")
                    str = "运行到指定位置失败，可能是滤镜轮被阻挡或打滑，请确保安装正确。";
                else
                    str = "Failed to run to the specified position. The filter wheel may be blocked or slipping. Please make sure it is installed correctly.";
            }
            SetText(StatusLabel, str);
        }

        private void refreshPosStatus(bool bCalibrate, int hwErr)
        {
            // A positive hardware code, passed in by MoveFunction after a failed move, is shown
            // directly without querying the position.
            if (hwErr > 0) {
                showHWerr(hwErr);
                return;
            }

            int currentSlotNum;
            EFWdll.EFW_ERROR_CODE err;

            err = EFWdll.GetPosition(EFWInfo.ID, out currentSlotNum);
            if (err == EFWdll.EFW_ERROR_CODE.EFW_SUCCESS || err == EFWdll.EFW_ERROR_CODE.EFW_ERROR_ERROR_STATE) {
                // Success with position -1 means the wheel is still turning; MoveFunction then
                // tracks it and refreshes the status when it stops.
                if (currentSlotNum == -1 && err == EFWdll.EFW_ERROR_CODE.EFW_SUCCESS) {   //moving
                    if (bCalibrate == true) {
                        if (Lang == "zh-cn")
                            SetText(StatusLabel, "校准中");
                        else
                            SetText(StatusLabel, "calibrating");
                    }
                    else {
                        if (Lang == "zh-cn")
                            SetText(StatusLabel, "移动中");
                        else
                            SetText(StatusLabel, "moving");
                    }

                    // Starts a position poller only while the running flag is clear.
                    if (bThrGetPosRun == false && bThrGetPosRun == false) {
                        bThrGetPosRun = true;
                        Thr_getPos = new Thread(MoveFunction);
                        Thr_getPos.Start();
                    }
                }
                else {
                    // In the error state the hardware code is fetched and shown, and the slot list
                    // is still synced when the position is valid.
                    if (err == EFWdll.EFW_ERROR_CODE.EFW_ERROR_ERROR_STATE) {
                        int HWErrorCode;

                        if (EFWdll.GetHWErrorCode(EFWInfo.ID, out HWErrorCode) == EFWdll.EFW_ERROR_CODE.EFW_SUCCESS) {
                            showHWerr(HWErrorCode);
                        }
                    }
                    else {
                        if (Lang == "zh-cn")
                            SetText(StatusLabel, "就绪");
                        else
                            SetText(StatusLabel, "ready");
                    }

                    // The range check is needed because the slot list can hold fewer entries than
                    // slots when trailing names are empty.
                    if (currentSlotNum >= 0 && currentSlotNum < comboBox_slots.Items.Count) {
                        SetIndex(comboBox_slots, currentSlotNum);
                    }
                }
            }
        }


        /// <summary>
        /// Runs on its own thread and polls every 200 ms while GetProperty reports moving. Any
        /// other result ends the loop, clears the flag and rebuilds the dialog through refreshUI's
        /// Invoke path.
        /// </summary>
        private void GetSlotsNumFunc()
        {
            EFWdll.EFW_ERROR_CODE err;

            while (bThrGetSlotNumRun) {
                err = EFWdll.GetProperty(EFWInfo.ID, out EFWInfo);
                if (err != EFWdll.EFW_ERROR_CODE.EFW_ERROR_MOVING || err == EFWdll.EFW_ERROR_CODE.EFW_ERROR_INVALID_ID) {
                    break;
                }
                Thread.Sleep(200);
            }
            bThrGetSlotNumRun = false;
            refreshUI();
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            this.Close();
        }

        private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
        {
            this.Close();
        }


        /// <summary>
        /// Opens the standards site in the default browser. A Win32Exception is shown only for one
        /// specific error code and is otherwise ignored; any other exception is shown.
        /// </summary>
        private void BrowseToAscom(object sender, EventArgs e) // Click on ASCOM logo event handler
        {
            try {
                System.Diagnostics.Process.Start("http://ascom-standards.org/");
            }
            catch (System.ComponentModel.Win32Exception noBrowser) {
                if (noBrowser.ErrorCode == -2147467259)
                    MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other) {
                MessageBox.Show(other.Message);
            }
        }

        /// <summary>
        /// Opens the vendor site, with the same error handling as BrowseToAscom.
        /// </summary>
        private void pictureBox1_Click(object sender, EventArgs e)
        {
            try {
                System.Diagnostics.Process.Start("http://www.alvara.example/");
            }
            catch (System.ComponentModel.Win32Exception noBrowser) {
                if (noBrowser.ErrorCode == -2147467259)
                    MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other) {
                MessageBox.Show(other.Message);
            }
        }

        private void SetupDialogForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Stops both pollers before the form goes away, so neither calls back into disposed
            // controls.
            if (Thr_getPos != null)
                Thr_getPos.Abort();

            if (Thr_getSlotNum != null)
                Thr_getSlotNum.Abort();

            // Closes the wheel only when the list was user-selectable and this dialog opened the
            // wheel itself.
            if (comboBox_filters.Enabled && oldEFWID > -1) {
                EFWdll.Close(oldEFWID);
            }
        }

        private void comboBox_slots_SelectedIndexChanged(object sender, EventArgs e)
        {
            ComboBox cb = (ComboBox)sender;
            // Ignores changes made in code, such as SetIndex from refreshPosStatus, so only a
            // user's choice moves the wheel.
            if (!cb.Focused)
                return;

            int targetSlotNum = comboBox_slots.SelectedIndex;

            if (targetSlotNum < 0)
                return;

            EFWdll.EFW_ERROR_CODE error;

            if ((error = EFWdll.SetPosition(EFWInfo.ID, targetSlotNum)) != EFWdll.EFW_ERROR_CODE.EFW_SUCCESS) {
                string message;
                if (Lang == "zh-cn")
                    message = "设置位置失败!";
                else
                    message = "Fail to set position!";

                // The error state gets an extra hint that the wheel may be stuck.
                if (error == EFWdll.EFW_ERROR_CODE.EFW_ERROR_ERROR_STATE) {
                    if (Lang == "zh-cn")
                        message += " 请检查转盘是否被卡住";
                    else
                        message += " Please check if the wheel is stuck";
                }

                MessageBox.Show(message);
                return;
            }

            // After the move command succeeds, the position reads -1, so this call shows "moving"
            // and starts MoveFunction.
            refreshPosStatus(false, 0);
        }

        /// <summary>
        /// Commands a move and blocks, polling every 100 ms, until the position is no longer -1. If
        /// an exception is thrown, it shows "not connected" and leaves currentSlot at -1.
        /// </summary>
        private void StepMove(int targetSlot, out int currentSlot)
        {
            currentSlot = -1;

            try {

                EFWdll.SetPosition(EFWInfo.ID, targetSlot);
                EFWdll.GetPosition(EFWInfo.ID, out currentSlot);
                while (currentSlot == -1) {
                    Thread.Sleep(100);
                    EFWdll.GetPosition(EFWInfo.ID, out currentSlot);
                }
            }
            catch (Exception) {
                if (Lang == "zh-cn")
                    MessageBox.Show(String.Format("没有连接!"));
                else
                    MessageBox.Show(String.Format("not connected!"));
            }
        }

        private void MoveFunction()
        {
            EFWdll.EFW_ERROR_CODE err = EFWdll.EFW_ERROR_CODE.EFW_SUCCESS;

            int currentSlot = 0;
            // The loop ends when the position is valid or the call fails; the hardware code is
            // read only in the error state, otherwise 0 is passed on.
            while (bThrGetPosRun) {
                err = EFWdll.GetPosition(EFWInfo.ID, out currentSlot);
                if (currentSlot != -1 || err != EFWdll.EFW_ERROR_CODE.EFW_SUCCESS)
                    break;
                Thread.Sleep(200);
            }

            int hwErrCode = 0;
            bThrGetPosRun = false;
            if(err == EFWdll.EFW_ERROR_CODE.EFW_ERROR_ERROR_STATE) {
                EFWdll.GetHWErrorCode(EFWInfo.ID, out hwErrCode);
            }

            refreshPosStatus(false, hwErrCode);

            // Re-enables the calibrate button, which button_calibrate_Click disabled, once the
            // tracked movement has ended.
            if (!button_calibrate.Enabled)
                SetEnable(button_calibrate, true);
        }

        private void comboBox_filters_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Reload discards settings changes that were not saved before another wheel is shown.
            Properties.Settings.Default.Reload();

            if (comboBox_filters.Enabled) {
                int currentSlotNum;

                // Closes the wheel this dialog opened before it switches to another one.
                if (oldEFWID > -1) {
                    EFWdll.Close(oldEFWID);
                }

                EFWdll.GetID(comboBox_filters.SelectedIndex, out EFWInfo.ID);

                // Success before Open means the wheel is already open, so it is not recorded for
                // closing; otherwise this dialog owns it.
                if (EFWdll.GetPosition(EFWInfo.ID, out currentSlotNum) == EFWdll.EFW_ERROR_CODE.EFW_SUCCESS) {
                    oldEFWID = -1;
                }
                else {
                    oldEFWID = EFWInfo.ID;
                }

                // If Open fails, the handler returns before refreshUI, so the rest of the dialog
                // keeps its old contents.
                if (EFWdll.Open(EFWInfo.ID) != EFWdll.EFW_ERROR_CODE.EFW_SUCCESS)
                    return;
                
                EFWdll.GetProperty(EFWInfo.ID, out EFWInfo);
            }

            refreshUI();

            // Needs m_SN, which refreshUI has just set. Convert.ToBoolean accepts "True" or
            // "False" in any case and returns false for null.
            bool bUnidirectional = Convert.ToBoolean(ini.readValue(m_SN, "Unidirectional"));

            // The checkbox and setting change only when the device accepts the direction. Setting
            // Checked here fires CheckedChanged, which returns early because the box has no focus.
            if(EFWdll.SetDirection(EFWInfo.ID, bUnidirectional) == EFWdll.EFW_ERROR_CODE.EFW_SUCCESS) {
                checkBox_unidirection.Checked = bUnidirectional;
                Properties.Settings.Default.Unidirectional = bUnidirectional;
            }

            Properties.Settings.Default.EFWID = EFWInfo.ID;
        }

        private void checkBox_unidirection_CheckedChanged(object sender, EventArgs e)
        {
            CheckBox cb = (CheckBox)sender;
            // Reacts only to user clicks; the ini value and the setting are written only after the
            // device accepts the new direction.
            if (!cb.Focused)
                return;

            if (EFWdll.SetDirection(EFWInfo.ID, checkBox_unidirection.Checked) == EFWdll.EFW_ERROR_CODE.EFW_SUCCESS) {
                ini.writeValue(m_SN, "Unidirectional", checkBox_unidirection.Checked.ToString());
                Properties.Settings.Default.Unidirectional = checkBox_unidirection.Checked;
            }
        }

        private void button_setName_Click(object sender, EventArgs e)
        {

            // Passes the parsed slot names, the focus offsets and the serial to the edit form.
            // After the form closes, the settings are saved and refreshUI re-reads the ini, so the
            // edits show in the slot list.
            SetNameForm setnameForm = new SetNameForm(EFWdll.getSlotName(EFWInfo.slotNum, ASCOM.EFW2.Properties.Settings.Default.SlotName),
                                                      EFWdll.getFocusOffset(EFWInfo.slotNum, ASCOM.EFW2.Properties.Settings.Default.FocusOffsets),
                                                      m_SN);

            setnameForm.ShowDialog();
            Properties.Settings.Default.Save();

            refreshUI();
        }

        private void button_calibrate_Click(object sender, EventArgs e)
        {
            string str_calibrate_cont;
            if (Lang == "zh-cn")
                str_calibrate_cont = "滤镜轮可以正常工作的情况下不需要校准.仍要校准吗?";
            else
                str_calibrate_cont = "Don't need to calibrate if wheel is able to rotate normally. Do you still want to calibrate?";

            // Calibration runs only after the user confirms.
            if (MessageBox.Show(str_calibrate_cont, "Question", System.Windows.Forms.MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == System.Windows.Forms.DialogResult.Yes) {
                EFWdll.EFW_ERROR_CODE err = EFWdll.Calibrate(EFWInfo.ID);

                if (err != EFWdll.EFW_ERROR_CODE.EFW_SUCCESS) {
                    if (Lang == "zh-cn")
                        MessageBox.Show(String.Format("校准失败!"));
                    else
                        MessageBox.Show(String.Format("fail to calibrate!"));
                }
                else {
                    // The button stays disabled while refreshPosStatus(true) shows "calibrating"
                    // and starts MoveFunction, which enables it again when the wheel stops.
                    button_calibrate.Enabled = false;
                    refreshPosStatus(true, 0);
                }

            }
        }

        private void button_set_alias_Click(object sender, EventArgs e)
        {
            RWIDForm setRWID_form = new RWIDForm(EFWInfo.ID);

            System.Windows.Forms.DialogResult diaRetOK = setRWID_form.ShowDialog();

            if (diaRetOK == System.Windows.Forms.DialogResult.OK) {
                string str_userDef = setRWID_form.getTextBoxStr();
                EFWdll.EFW_INFO tempEFWInfo; string EFWName;

                EFWdll.GetProperty(EFWInfo.ID, out tempEFWInfo); /* refresh EW Name */
                // A non-empty alias is shown as the device's name unchanged; an empty one gets the
                // same "(IDn)" suffix the constructor uses.
                if (str_userDef != string.Empty) {
                    EFWName = tempEFWInfo.Name;
                }
                else {
                    EFWName = tempEFWInfo.Name + "(ID" + tempEFWInfo.ID + ')';
                }

                // Replacing the item text in place keeps the current selection index.
                comboBox_filters.Items[comboBox_filters.SelectedIndex] = EFWName;
                comboBox_filters.Text = EFWName;
            }
        }
    }
}
