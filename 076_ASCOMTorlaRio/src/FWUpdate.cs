/*
 * Runs a dialog that updates the mount or hand-controller firmware from a local .bin file or from
 * a file downloaded from a web endpoint. Picking a firmware type calls ShowFirmwareVer. That
 * method reads the device's version through TelescopeHardware, queries the endpoint for the latest
 * version and keeps the reply's data in m_dataJsonObj for btnOnlineUpdate_Click. Both update
 * buttons put the file path in strFilePath, start UpdateFWThread on a worker thread and start
 * timer1, which polls progress on the UI thread. The worker's result reaches UpdateFinished
 * through Invoke, which stops the timer and clears m_bIsUpdating so the form can close again.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Net;
using System.Text;
using System.Threading;
using System.IO;
using Newtonsoft.Json;
using System.Text.RegularExpressions;

namespace ASCOM.TorlaRio
{
    public partial class FWUpdate : Form
    {
        /// <summary>
        /// Progress poll period in milliseconds for timer1; UpdateFinished also uses its value,
        /// 100, to fill the bar on success.
        /// </summary>
        const int TIMER_INTERVAL = 100;
        const string FW_VER_TEXT = "Firmware Ver: ";

        /// <summary>
        /// Taken from the driver's settings object when the type is initialized; read for the
        /// serial-or-network choice and the port or address named in connection messages.
        /// </summary>
        public static UserSettings userSettings = TelescopeHardware.userSettings_Driver;

        /// <summary>
        /// Static, so whichever update button ran last decides the path UpdateFWThread reads,
        /// shared by every FWUpdate instance.
        /// </summary>
        static string strFilePath;
        /// <summary>
        /// Cast from the combo box's selected index, so the enum's numeric order has to match the
        /// item order added in InitUI.
        /// </summary>
        DataProc.FIRMWARE_TYPE m_firmwareType;

        /// <summary>
        /// Set from the start of an update until UpdateFinished; FWUpdate_FormClosing refuses to
        /// close while it is true.
        /// </summary>
        volatile bool m_bIsUpdating;
        /// <summary>
        /// UpdateFWThread reads it only after UpdateFirmware returns false, to tell a cancellation
        /// from a failure.
        /// </summary>
        bool m_bIsCancelUpdateFirmware;

        public enum UpdateResult
        {
            SUCCESSFUL,
            FAILED,
            CANCELLED,
        }
        /// <summary>
        /// Lets UpdateFinished re-run itself on the UI thread through Control.Invoke.
        /// </summary>
        public delegate void UpdateFinishCallBack(UpdateResult updateResult);

        /// <summary>
        /// Parsed "data" object from the last successful version query; btnOnlineUpdate_Click reads
        /// its "fileUrl" and "filename" keys, so it stays null until ShowFirmwareVer gets that far.
        /// </summary>
        private Dictionary<string, object> m_dataJsonObj;

        public FWUpdate()
        {
            InitializeComponent();
            // InitUI has to follow InitializeComponent because it fills in controls that method
            // creates.
            InitUI();
        }

        void InitUI()
        {
            lbInfoShow.Text = "";
            lbFWType.Text = SharedResources.FirmwareTypeText;
            cbFWType.Items.AddRange(new string[] { 
                SharedResources.MountFwUpdateText
                , SharedResources.HandleFwUpdateText
                , SharedResources.HandleWebFwUpdateText
            }); 
            // Setting the selection raises cbFWType_SelectedIndexChanged, so building the form
            // already reads the device version and queries the web endpoint.
            cbFWType.SelectedItem = SharedResources.MountFwUpdateText;
            lbCurrentFwVerText.Text = SharedResources.lbCurrentFwVerText;
            lbLastestFwVerText.Text = SharedResources.lbLastestFwVerText;
            btnOpenFile.Text = SharedResources.BtnOpenFileText;
            btnOnlineUpdate.Text = SharedResources.BtnOnlineUpdateText;
            // The combo box is disabled, so the first entry selected above stays the type in use
            // unless code changes the selection.
            cbFWType.Enabled = false;

            timer1.Interval = TIMER_INTERVAL;
            this.Text = GetTitle();
        }

        string GetTitle()
        {
            string strTitle;
            if (TelescopeHardware.m_bIsChinese)
            {
                strTitle = "固件更新";
            }
            else
            {
                strTitle = "FWUpdate";
            }
            return strTitle;
        }

        void ShowMsg(string strMsg)
        {
            MessageBox.Show(strMsg);
        }

        /// <summary>
        /// The parameter is the 1-based type index (SelectedIndex + 1) that picks the query URL.
        /// The device version comes from m_firmwareType instead and stays empty for any type other
        /// than AM5Mount or Handle.
        /// </summary>
        void ShowFirmwareVer(int indexFwType)
        {
            string strFwVer = "";
            if (m_firmwareType == DataProc.FIRMWARE_TYPE.AM5Mount)
            {
                strFwVer = TelescopeHardware.GetFirmwareVer();
            }
            else if (m_firmwareType == DataProc.FIRMWARE_TYPE.Handle)
            {
                strFwVer = TelescopeHardware.GetHandleFirmwareVer();
            }
            // Strips '#' characters from the device reply, so "1.4.4#" becomes "1.4.4" and can be
            // compared as text with the server's version.
            strFwVer = strFwVer.Replace("#", "");
            WriteToLog("ShowFirmwareVer strFwVer: ", strFwVer);
            lbCurrentFwVer.Text = strFwVer;

            // A null result means the endpoint could not be reached, because getHttpResponse then
            // deserializes an empty string.
            Dictionary<string, object> retObj = getHttpResponse(indexFwType);
            // retObj为空，代表无网络链接或者出错
            if (retObj == null)
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    lbInfoShow.Text = "无网络连接或获取Http响应失败";
                }
                else
                {
                    lbInfoShow.Text = "No network connection or get http response fail";
                }
                btnOnlineUpdate.Enabled = false;
                return;

            }
            // A non-200 code returns before m_dataJsonObj, the latest-version label and the
            // online-update button are touched, so they keep their earlier state.
            if (retObj["code"].ToString() != "200")
            {
                MessageBox.Show("retJson statusCode != 200!");
                return;
            }

            // The "data" value is turned back into JSON text and parsed a second time into a flat
            // dictionary.
            string dataJson = retObj["data"].ToString();
            m_dataJsonObj = JsonConvert.DeserializeObject<Dictionary<string, object>>(dataJson);
            string latestFwVer = m_dataJsonObj["versionNumber"].ToString();
            
            // The comparison is exact string equality. "1.4.4" against "1.4.4" disables online
            // update, and any difference enables it, including an older server version.
            if (strFwVer == latestFwVer)
            {
                btnOnlineUpdate.Enabled = false;
            }
            else
            {
                btnOnlineUpdate.Enabled = true;

            }
                
            lbLastestFwVer.Text = latestFwVer;
        }

        private void btnOpenFile_Click(object sender, EventArgs e)
        {
            // Clears any cancel request left from an earlier run before a new one can start.
            m_bIsCancelUpdateFirmware = false;

            OpenFileDialog fileDialog = new OpenFileDialog();
            if (fileDialog.ShowDialog() == DialogResult.Cancel)
            {
                return;
            }

            tbFilePath.Text = fileDialog.FileName;
            // The check below is case-sensitive on the last three characters. "fw.bin" passes,
            // while "fw.BIN" is rejected, as is any path shorter than three characters.
            strFilePath = tbFilePath.Text;
            
            // 检查文件名字：
            // 1、文件名带AM5：且赤道仪为AM5，就允许升级
            // 2、文件名带AM3：且赤道仪为AM3，就允许升级
            if (strFilePath.Length < 3 || !strFilePath.EndsWith("bin"))
            {
                
                if (TelescopeHardware.m_bIsChinese)
                {
                    ShowMsg("未选择可用文件");
                }
                else
                {
                    ShowMsg("No available file selected");
                }
                return;
            }

            // A file whose project name names the other mount model is rejected. If the model and
            // project name match but the file name lacks the model tag, the user is asked Yes/No
            // and No stops the update. Names with neither tag pass all four branches.
            FwInformation fwInformation = new FwInformation();
            string fwfileNmae = fwInformation.getProjectName(strFilePath);
            string amMountType = TelescopeHardware.MountType;
            string strFileName = Path.GetFileName(strFilePath);
            if (amMountType.Contains("AM5")&& fwfileNmae.Contains("AM3"))
            {
                if (TelescopeHardware.m_bIsChinese)
                {
                    ShowMsg("未选择可用文件(赤道仪为AM5,您选择了AM3固件)");
                }
                else
                {
                    ShowMsg("No available files selected (Equatorial is AM5, you selected AM3 firmware)");
                }
                return;

            } else if(amMountType.Contains("AM3") && fwfileNmae.Contains("AM5")){
                if (TelescopeHardware.m_bIsChinese)
                {
                    ShowMsg("未选择可用文件(赤道仪为AM3,您选择了AM5固件)");
                }
                else
                {
                    ShowMsg("No available files selected (Equatorial is AM3, you selected AM5 firmware)");
                }
                return;
            }else if (amMountType.Contains("AM5") && fwfileNmae.Contains("AM5")&& !strFileName.Contains("AM5"))
            {
                //提示
                if (TelescopeHardware.m_bIsChinese)
                {
                    DialogResult result = MessageBox.Show("赤道仪为AM5,选择的固件为AM5,但是固件文件名不一致,\n您确定要继续吗？", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                    if (result == DialogResult.No)
                    {
                        return;
                    }
                }
                else
                {
                    DialogResult result = MessageBox.Show("The equator is AM5, the selected firmware is AM5, but the firmware file name is inconsistent,\n are you sure you want to continue?", "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                    if (result == DialogResult.No) {
                        return;
                    }
                }

            }
            else if (amMountType.Contains("AM3") && fwfileNmae.Contains("AM3") && !strFileName.Contains("AM3"))
            {
                //提示
                if (TelescopeHardware.m_bIsChinese)
                {
                    DialogResult result = MessageBox.Show("赤道仪为AM3,选择的固件为AM3,但是固件文件名不一致,\n您确定要继续吗？", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                    if (result == DialogResult.No)
                    {
                        return;
                    }
                }
                else
                {
                    DialogResult result = MessageBox.Show("The equator is AM3, the selected firmware is AM3, but the firmware file name is inconsistent,\n are you sure you want to continue?", "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                    if (result == DialogResult.No) {
                        return;
                    }
                }

            }

            // For the first firmware type, "fw_1.4.3.bin" gives "1.4.3", then "143", then 143,
            // which is below 144 and is rejected; "1.4.4" gives 144 and passes. A path with no
            // x.y.z version leaves allVer at 0 and is rejected. The gate is skipped when MountGp08
            // contains "1".
            if (cbFWType.SelectedIndex == 0)
            {
                    int allVer;
                    int.TryParse(ExtractVersion(strFilePath).Replace(".", ""), out allVer);
                    if (!(TelescopeHardware.MountGp08.Contains("1"))&&(allVer < 144))
                    {

                        if (TelescopeHardware.m_bIsChinese)
                        {
                            MessageBox.Show("当前赤道仪最小支持固件为1.4.4，请选择正确文件!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        }
                        else
                        {
                            MessageBox.Show("The minimum supported firmware for the equator is 1.4.4. Please select the correct file!", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        }
                        return;
                    }
            }

            bool useSerialPort = userSettings.IsUseSerialPort;
            string portName = userSettings.ComPort;
            string ipAdrr = userSettings.IPAddr;
            // No update starts without a live connection. The message names the serial port or the
            // IP address from the settings, depending on IsUseSerialPort.
            if (TelescopeHardware.GetConnectionStatus() == false)
            {
                if (useSerialPort == true) //use com port
                {
                    if (TelescopeHardware.m_bIsChinese)
                    {
                        ShowMsg("打开串口" + portName + "失败");
                    }
                    else
                    {
                        ShowMsg("Failed to open serial port: " + portName);
                    }
                }
                else
                {
                    if (TelescopeHardware.m_bIsChinese)
                    {
                        ShowMsg("连接" + ipAdrr + "失败");
                    }
                    else
                    {
                        ShowMsg("Failed to connect " + ipAdrr);
                    }
                }
                return;
            }

            int indexFwType = cbFWType.SelectedIndex;
            // The type is read again here from the current selection, replacing any value left by
            // the selection handler.
            m_firmwareType = (DataProc.FIRMWARE_TYPE)indexFwType;

            // UpdateFirmware blocks, so it runs on its own thread to keep the UI and timer1
            // responsive.
            Thread threadUpdateFW = new Thread(new ThreadStart(UpdateFWThread));
            threadUpdateFW.Start();

            timer1.Start();

            // These controls stay disabled until UpdateFinished; that method re-enables only
            // btnOpenFile, and only when the update does not succeed.
            cbFWType.Enabled = false;
            btnOpenFile.Enabled = false;
            btnOnlineUpdate.Enabled = false;
            lbInfoShow.Text = "";
            m_bIsUpdating = true;
        }

        /// <summary>
        /// Searches the whole path, folders included, and returns the first x.y.z digit group, so
        /// "C:\fw\AM5_1.4.4.bin" gives "1.4.4". With no match it returns text that later fails
        /// int.TryParse.
        /// </summary>
        private string ExtractVersion(string fileName)
        {
            Regex versionRegex = new Regex(@"(\d+\.\d+\.\d+)");
            Match match = versionRegex.Match(fileName);

            if (match.Success)
            {
                return match.Groups[1].Value;
            }

            return "No version found";
        }

        /// <summary>
        /// Runs on the worker thread. A false return counts as CANCELLED only if the cancel flag
        /// was set, and as FAILED otherwise.
        /// </summary>
        void UpdateFWThread()
        {
            if (TelescopeHardware.UpdateFirmware(strFilePath,m_firmwareType))
            {
                UpdateFinished(UpdateResult.SUCCESSFUL);
            }
            else if (m_bIsCancelUpdateFirmware)
            {
                UpdateFinished(UpdateResult.CANCELLED);
            }
            else
            {
                UpdateFinished(UpdateResult.FAILED);
            }
           
        }

        /// <summary>
        /// Called from the worker thread; Invoke re-runs it on the UI thread and blocks the worker
        /// until the UI changes are done.
        /// </summary>
        void UpdateFinished(UpdateResult updateResult)
        {
            if (this.InvokeRequired == true)
            {
                UpdateFinishCallBack callback = new UpdateFinishCallBack(UpdateFinished);
                this.Invoke(callback, new object[] { updateResult });
                return;
            }

            // Polling stops first so that no later tick can overwrite the final bar value and
            // text.
            timer1.Stop();
            if (updateResult == UpdateResult.SUCCESSFUL)
            {
                pbUpdate.Value = TIMER_INTERVAL;
                lbInfoShow.Text = SharedResources.FirmwareUpdateSuccessText;
                // After a success btnOpenFile stays disabled along with the other inputs, so
                // another update has to start from a new dialog.
                btnOpenFile.Enabled = false;
            }
            else if (updateResult == UpdateResult.CANCELLED)
            {
                pbUpdate.Value = 0;
                lbInfoShow.Text = SharedResources.FirmwareUpdateCancelText;
                btnOpenFile.Enabled = true;
            }
            else
            {
                // On failure the bar keeps the last value that timer1 polled.
                lbInfoShow.Text = SharedResources.FirmwareUpdateFailText;
                btnOpenFile.Enabled = true;
            }

            // The flag is cleared last, which lets FWUpdate_FormClosing allow the form to close.
            m_bIsUpdating = false;           
        }

        private void timer1_Tick(object sender, EventArgs e)
        {
            // Runs every TIMER_INTERVAL milliseconds on the UI thread. The value has to fall
            // within the bar's default 0 to 100 range, or setting Value throws.
            int progTemp = (int)TelescopeHardware.GetUpdateFirmwareProgress();
            pbUpdate.Value = progTemp;
            lbInfoShow.Text = progTemp.ToString() + "%";
        }

        private void cbFWType_SelectedIndexChanged(object sender, EventArgs e)
        {
            m_firmwareType = (DataProc.FIRMWARE_TYPE)cbFWType.SelectedIndex ;
            // Shifts to the 1-based index that getHttpResponse expects: item 0 becomes 1 (mount)
            // and item 1 becomes 2 (handle). Item 2 becomes 3, which also hides the version
            // labels.
            int indexFwType = cbFWType.SelectedIndex + 1;
            // 如果是手柄自定义的不显示
            if (indexFwType == 3)
            {
                lbCurrentFwVerText.Visible = false;
                lbCurrentFwVer.Visible = false;
                lbLastestFwVerText.Visible = false;
                lbLastestFwVer.Visible = false;
            }
            else
            {
                lbCurrentFwVerText.Visible = true;
                lbCurrentFwVer.Visible = true;
                lbLastestFwVerText.Visible = true;
                lbLastestFwVer.Visible = true;
            }

            ShowFirmwareVer(indexFwType);

        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // The flag is set before the hardware layer is asked to cancel, so UpdateFWThread
            // reports CANCELLED when UpdateFirmware then returns false.
            m_bIsCancelUpdateFirmware = true;
            TelescopeHardware.CancelUpdateFirmware();
        }

        private void FWUpdate_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Refuses to close the form while an update is running and tells the user why.
            if (m_bIsUpdating == true)
            {
                e.Cancel = true;
                MessageBox.Show(SharedResources.CloseFirmwareUpdateDialogText);
            }
        }

        /// <summary>
        /// Sends a GET and closes the reply without reading it. Any exception, including the
        /// WebException that GetResponse raises for HTTP error statuses, gives false.
        /// </summary>
        public static bool tryGetHttpResponse(string url)
        {
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
            request.ContentType = "text/html;chartset=UTF-8";
            request.UserAgent = "Mozilla / 5.0(Windows NT 10.0; Win64; x64; rv: 48.0) Gecko / 20100101 Firefox / 48.0"; // 这里设置代理，意思一下，写其他的也可以！
            request.Method = "GET";

            string result = "OK";

            try
            {
                request.GetResponse().Close();
            }
            catch (System.Exception e)
            {
                result = e.ToString();
            }

            if (result!="OK")
            {
                return false;
            }

            return true;
        }

            /// <summary>
            /// 创建GET方式的HTTP请求
            /// </summary>
            public static HttpWebResponse CreateGetHttpResponse( string url)
        {

            // Repeats the same GET as tryGetHttpResponse; the caller reads the body from this
            // second response.
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
            request.ContentType = "text/html;chartset=UTF-8";
            request.UserAgent = "Mozilla / 5.0(Windows NT 10.0; Win64; x64; rv: 48.0) Gecko / 20100101 Firefox / 48.0"; // 这里设置代理，意思一下，写其他的也可以！
            request.Method = "GET";

            return (HttpWebResponse)request.GetResponse();
        }

        /// <summary>
        /// Picks the query by the 1-based type index. Index 1 asks for type 4 when GetMountType
        /// returns "AM3" and type 5 otherwise, 2 and 3 pass straight through, and any other index
        /// keeps type 1. It returns null when the probe fails and the top-level JSON object
        /// otherwise.
        /// </summary>
        public Dictionary<string, object> getHttpResponse(int indexFwType)
        {
           
            string url = "https://api.firmware.example/api/v1/mount/handle-latest?firmwareType=1";
            // 赤道仪固件改为： 赤道仪返回所对应固件类型的最新固件版本
            if (indexFwType == 1)
            {
                if (TelescopeHardware.GetMountType() == "AM3")
                {
                    url= "https://api.firmware.example/api/v1/mount/handle-latest?firmwareType=4";
                }
                else
                {
                    url = "https://api.firmware.example/api/v1/mount/handle-latest?firmwareType=5";
                }
             
            }
            // 手柄主固件
            else if (indexFwType == 2)
            {
                url = "https://api.firmware.example/api/v1/mount/handle-latest?firmwareType=2";
            }
            // 手柄广告固件
            else if(indexFwType == 3)
            {
                url = "https://api.firmware.example/api/v1/mount/handle-latest?firmwareType=3";
            }
            
          

            // The probe comes first, so each successful query costs two GET requests.
            if (tryGetHttpResponse(url) == false)
            {
                // Deserializing an empty string yields null, the no-network signal that
                // ShowFirmwareVer checks for.
                return JsonConvert.DeserializeObject<Dictionary<string, object>>("");
            }
            else
            {
                using (StreamReader reader = new StreamReader(
               CreateGetHttpResponse(url).GetResponseStream(), Encoding.UTF8))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, object>>(reader.ReadToEnd());
                }
            }

        }

        private void btnOnlineUpdate_Click(object sender, EventArgs e)
        {


            // Needs a prior successful ShowFirmwareVer, the only code that enables this button,
            // and only after m_dataJsonObj has been filled.
            string fileUrl = m_dataJsonObj["fileUrl"].ToString();
            string fileName = m_dataJsonObj["filename"].ToString();
            // The download goes to the user's Personal (Documents) folder.
            string desPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
            string desFolder;
            try
            {
                desFolder = Path.GetFullPath(desPath).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
                // GetFileName drops any folder part of the server's name, so "../x/fw.bin" becomes
                // "fw.bin" and the file lands directly in desFolder.
                desPath = Path.GetFullPath(Path.Combine(desFolder, Path.GetFileName(fileName)));
            }
            catch (ArgumentException)
            {
                MessageBox.Show("DownloadFile fail!");
                return;
            }
            // Rejects a result outside the folder or equal to the folder itself, such as one built
            // from an empty name.
            if (!desPath.StartsWith(desFolder, StringComparison.OrdinalIgnoreCase) || desPath.Length <= desFolder.Length)
            {
                MessageBox.Show("DownloadFile fail!");
                return;
            }
            // SetDownloadFile returns "1" on success and the exception text otherwise.
            if (SetDownloadFile(fileUrl, desPath)!="1")
            {
                MessageBox.Show("DownloadFile fail!");
                return;
            }

            // Unlike the local-file button, this path runs no file-name, version or connection
            // checks before the update starts.
            strFilePath = desPath;
            int indexFwType = cbFWType.SelectedIndex;
            m_firmwareType = (DataProc.FIRMWARE_TYPE)indexFwType;
            Thread threadUpdateFW = new Thread(new ThreadStart(UpdateFWThread));
            threadUpdateFW.Start();

            timer1.Start();

            cbFWType.Enabled = false;
            btnOpenFile.Enabled = false;
            btnOnlineUpdate.Enabled = false;
            lbInfoShow.Text = "";
            m_bIsUpdating = true;

        }



        /// <summary>
        /// Copies the response body to str_filename in 1024-byte chunks until Read returns 0, and
        /// FileMode.Create overwrites any existing file. It returns "1" on success or the caught
        /// exception's text.
        /// </summary>
        public string SetDownloadFile(string str_url, string str_filename)
        {
            string Datastatus = string.Empty;
            try
            {
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(str_url);

                HttpWebResponse response = (HttpWebResponse)request.GetResponse();
                System.IO.Stream pReadStream = response.GetResponseStream();

                //创建本地文件写入流    

                System.IO.Stream pWriteFileStream = new FileStream(str_filename, FileMode.Create);

                byte[] bArray = new byte[1024];

                int size = pReadStream.Read(bArray, 0, (int)bArray.Length);

                while (size > 0)
                {

                    pWriteFileStream.Write(bArray, 0, size);

                    size = pReadStream.Read(bArray, 0, (int)bArray.Length);



                }

                pWriteFileStream.Close();

                pReadStream.Close();

                response.Close();

                request.Abort();

                Datastatus = "1";


            }
            catch (Exception ex)
            {

                Datastatus = ex.ToString();
            }
            return Datastatus;
        }

        void WriteToLog(string strToDo,string strLog)
        {
            // Forwards to the hardware layer's log so dialog messages land in the driver's log.
            TelescopeHardware.WriteToLog(strToDo,strLog);
        }

    }

}
